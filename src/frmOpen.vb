' Startup form that builds the program's shared objects one second after it loads. The Load
' handler starts a one-second timer. The first tick fills the module-level variables with the
' data, shadow, main-form, panel, graphics and MCI objects, loads MIDI, and closes this form. The
' Closed handler then stops the timer, so the load runs once.
Option Strict On
Option Explicit On 
Imports System.Windows.Forms
Imports System.Resources
Imports Microsoft.VisualBasic


Namespace Rpg
Public Class frmOpen

    Public Sub New()
        MyBase.New()

        '          この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        '          InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public tmrMain As System.Windows.Forms.Timer

    Private Sub frmOpen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tmrMain = New System.Windows.Forms.Timer

        ' Timerコントロールのインターバルの値に 1000(1秒) を設定
        tmrMain.Interval = 1000
        ' Tickイベントにイベントハンドラを追加
        AddHandler tmrMain.Tick, AddressOf tmrMain_Timer
        ' Timerコントロールを開始する
        tmrMain.Start()
    End Sub

    Private Sub tmrMain_Timer(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs)
        'データのロード
        herodat = New HeroData
        mapdat = New MapData
        enemydat = New EnemyData
        Heroes = New HeroesInfo
        shd = New clsShadow
        frmMain = New clsfrmMain
        ' This must follow the frmMain and Heroes assignments because it takes both, plus
        ' frmMain's fraCharaBox.
        heroespanel = New HeroesPanelInfo(frmMain, frmMain.fraCharaBox, Heroes)

        gra = New GraphicsInfo(frmMain.picMain)
        mci = New mciInfo(frmMain, False)

        LoadMidi()

        ' Closing raises Closed, which stops the timer before another tick can rebuild everything.
        Me.Close()
    End Sub

    Private Sub frmOpen_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Timerコントロールを停止する
        tmrMain.Stop()
        ' Tickイベントからイベントハンドラを削除
        RemoveHandler tmrMain.Tick, AddressOf tmrMain_Timer
    End Sub

End Class
End Namespace
