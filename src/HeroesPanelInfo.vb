Option Strict On
Option Explicit On 
Imports System.Windows.Forms

Namespace Rpg
''' <summary>
''' Lays out four fixed status frames in the given panel. Every index argument must be 0 to 3, or
''' the array lookups throw.
''' </summary>
Public Class HeroesPanelInfo
    Inherits FormInfo

    ''' <summary>
    ''' Holds the party data that the Show methods read afresh on each call, so a label shows the
    ''' hero's values as of the last call for its slot.
    ''' </summary>
    Private hrs As HeroesInfo
    ''' <summary>
    ''' Parent control that receives the four frames created in the constructor.
    ''' </summary>
    Private pnl As Panel
    ''' <summary>
    ''' Starts as an empty array and is replaced in the constructor by a four-element array, as are
    ''' the label arrays below it.
    ''' </summary>
    Private fraChara() As GroupBox = New GroupBox() {}
    Private lblLVCap() As Label = New Label() {}
    Private lblHPCap() As Label = New Label() {}
    Private lblMPCap() As Label = New Label() {}
    ''' <summary>
    ''' The LV, HP, MP, MHP and MMP label arrays hold the numbers, the Cap arrays hold the fixed
    ''' captions, and the Lin arrays hold the slash between current and maximum values.
    ''' </summary>
    Private lblLV() As Label = New Label() {}
    Private lblHP() As Label = New Label() {}
    Private lblHPLin() As Label = New Label() {}
    Private lblMHP() As Label = New Label() {}
    Private lblMP() As Label = New Label() {}
    Private lblMPLin() As Label = New Label() {}
    Private lblMMP() As Label = New Label() {}

    ''' <summary>
    ''' The form goes to the FormInfo base, and the panel gets the four frames. The number labels
    ''' stay blank until ShowAll or ShowHPMP runs for that slot.
    ''' </summary>
    Public Sub New(ByVal ifrm As Form, ByVal ipnl As Panel, ByVal ihrs As HeroesInfo)
        MyBase.New(ifrm)
        Dim i As Integer

        Me.pnl = ipnl
        Me.hrs = ihrs

        'ロード時に最大4人まで設定
        Me.fraChara = New GroupBox(3) {}
        ' A Visual Basic array bound is the upper index, so (3) gives four elements, 0 to 3,
        ' matching the loop below.
        Me.lblLVCap = New Label(3) {}
        Me.lblHPCap = New Label(3) {}
        Me.lblMPCap = New Label(3) {}
        Me.lblLV = New Label(3) {}
        Me.lblHP = New Label(3) {}
        Me.lblHPLin = New Label(3) {}
        Me.lblMHP = New Label(3) {}
        Me.lblMP = New Label(3) {}
        Me.lblMPLin = New Label(3) {}
        Me.lblMMP = New Label(3) {}
        ' Frames are 128x88 and stacked 88 px apart, so frame 3 sits at y 264 and all four need a
        ' panel 352 px tall.
        For i = 0 To 3
            Me.fraChara(i) = New GroupBox
            Me.fraChara(i).Size = New System.Drawing.Size(128, 88)
            Me.fraChara(i).Location = New System.Drawing.Point(0, 88 * i)
            Me.pnl.Controls.Add(Me.fraChara(i))
            Me.lblLVCap(i) = New Label
            Me.lblHPCap(i) = New Label
            Me.lblMPCap(i) = New Label
            Me.lblLV(i) = New Label
            Me.lblHP(i) = New Label
            Me.lblHPLin(i) = New Label
            Me.lblMHP(i) = New Label
            Me.lblMP(i) = New Label
            Me.lblMPLin(i) = New Label
            Me.lblMMP(i) = New Label
            ' Captions fill x 8 to 32 and current values x 32 to 72. The rows sit at y 16, 40 and
            ' 64, 24 px apart.
            Me.lblLVCap(i).Size = New System.Drawing.Size(24, 20)
            Me.lblLVCap(i).Location = New System.Drawing.Point(8, 16)
            Me.lblHPCap(i).Size = New System.Drawing.Size(24, 20)
            Me.lblHPCap(i).Location = New System.Drawing.Point(8, 40)
            Me.lblMPCap(i).Size = New System.Drawing.Size(24, 20)
            Me.lblMPCap(i).Location = New System.Drawing.Point(8, 64)
            Me.lblLVCap(i).Text = "LV"
            Me.lblHPCap(i).Text = "HP"
            Me.lblMPCap(i).Text = "MP"
            Me.lblLV(i).Size = New System.Drawing.Size(40, 20)
            Me.lblLV(i).Location = New System.Drawing.Point(32, 16)
            Me.lblHP(i).Size = New System.Drawing.Size(40, 20)
            Me.lblHP(i).Location = New System.Drawing.Point(32, 40)
            Me.lblMP(i).Size = New System.Drawing.Size(40, 20)
            Me.lblMP(i).Location = New System.Drawing.Point(32, 64)
            ' The slash spans x 68 to 84 and the maximum x 80 to 120, so the row ends 8 px inside
            ' the 128 px frame.
            Me.lblHPLin(i).Size = New System.Drawing.Size(16, 20)
            Me.lblHPLin(i).Location = New System.Drawing.Point(68, 40)
            Me.lblMPLin(i).Size = New System.Drawing.Size(16, 20)
            Me.lblMPLin(i).Location = New System.Drawing.Point(68, 64)
            Me.lblHPLin(i).Text = "/"
            Me.lblMPLin(i).Text = "/"
            Me.lblMHP(i).Size = New System.Drawing.Size(40, 20)
            Me.lblMHP(i).Location = New System.Drawing.Point(80, 40)
            Me.lblMMP(i).Size = New System.Drawing.Size(40, 20)
            Me.lblMMP(i).Location = New System.Drawing.Point(80, 64)
            ' Every label is right-aligned, so numbers of different lengths end at the same edge
            ' just before the slash.
            Me.lblLVCap(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblHPCap(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblMPCap(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblLV(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblHP(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblMP(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblHPLin(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblMPLin(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblMHP(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblMMP(i).TextAlign = System.Drawing.ContentAlignment.MiddleRight
            ' The labels are children of the frame, so setting Visible on the frame below also
            ' hides or shows all ten of them.
            Me.fraChara(i).Controls.Add(Me.lblLVCap(i))
            Me.fraChara(i).Controls.Add(Me.lblHPCap(i))
            Me.fraChara(i).Controls.Add(Me.lblMPCap(i))
            Me.fraChara(i).Controls.Add(Me.lblLV(i))
            Me.fraChara(i).Controls.Add(Me.lblHP(i))
            Me.fraChara(i).Controls.Add(Me.lblHPLin(i))
            Me.fraChara(i).Controls.Add(Me.lblMHP(i))
            Me.fraChara(i).Controls.Add(Me.lblMP(i))
            Me.fraChara(i).Controls.Add(Me.lblMPLin(i))
            Me.fraChara(i).Controls.Add(Me.lblMMP(i))
        Next i

    End Sub

    ''' <summary>
    ''' Refreshes frame caption, level and HP/MP for one slot.
    ''' </summary>
    Public Sub ShowAll(ByVal index As Integer)
        ' ShowHPMP rewrites the level after ShowLV has set it, so the level text ends up written
        ' twice.
        Call ShowLV(index)
        Call ShowName(index)
        Call ShowHPMP(index)
    End Sub
    Public Sub ShowLV(ByVal index As Integer)
        Me.lblLV(index).Text = CStr(hrs.Hero(index).Level)
    End Sub

    Public Sub ShowName(ByVal index As Integer)
        ' The hero's name becomes the frame caption rather than the text of a label.
        Me.fraChara(index).Text = hrs.Hero(index).Name
    End Sub

    ''' <summary>
    ''' Recolours the current HP and MP before writing all five numbers, so colour and text always
    ''' come from the same read of the hero.
    ''' </summary>
    Public Sub ShowHPMP(ByVal index As Integer)
        'HP関連の表示
        If (hrs.Hero(index).HP <= hrs.Hero(index).MHP / 5) Then
            ' The / operator does not truncate, so with MHP 99 the limits are 19.8 and 49.5. HP 19
            ' shows red, HP 20 to 49 shows yellow, and HP 50 or more shows white.
            Me.lblHP(index).ForeColor = Color.FromArgb(255, 0, 0)
        ElseIf (hrs.Hero(index).HP <= hrs.Hero(index).MHP / 2) Then
            Me.lblHP(index).ForeColor = Color.FromArgb(255, 255, 0)
        Else
            Me.lblHP(index).ForeColor = Color.FromArgb(255, 255, 255)
        End If

        ' MP uses the same limits: red at or under a fifth of MMP, yellow at or under half.
        If (hrs.Hero(index).MP <= hrs.Hero(index).MMP / 5) Then
            ' With MMP 0 and MP 0, the first test is 0 <= 0, so a hero with no MP pool shows MP in
            ' red.
            Me.lblMP(index).ForeColor = Color.FromArgb(255, 0, 0)
        ElseIf (hrs.Hero(index).MP <= hrs.Hero(index).MMP / 2) Then
            Me.lblMP(index).ForeColor = Color.FromArgb(255, 255, 0)
        Else
            Me.lblMP(index).ForeColor = Color.FromArgb(255, 255, 255)
        End If
        ' The level is written here too, so ShowHPMP alone also keeps the level current.
        Me.lblLV(index).Text = CStr(hrs.Hero(index).Level)
        ' CStr turns each value into plain text, with no padding or grouping.
        Me.lblHP(index).Text = CStr(hrs.Hero(index).HP)
        Me.lblMHP(index).Text = CStr(hrs.Hero(index).MHP)
        Me.lblMP(index).Text = CStr(hrs.Hero(index).MP)
        Me.lblMMP(index).Text = CStr(hrs.Hero(index).MMP)
    End Sub

    ''' <summary>
    ''' Default property, so panel(i) = False hides frame i. Frames start visible when created, so
    ''' an empty slot stays shown until it is set False.
    ''' </summary>
    Default Public Property Visible(ByVal index As Integer) As Boolean
        Get
            ' Reports the frame's own Visible flag as set through this property or at creation,
            ' not whether the panel itself is shown.
            Return Me.fraChara(index).Visible
        End Get
        Set(ByVal Value As Boolean)
            ' Hiding a frame leaves its labels and their last texts in place, so setting it True
            ' again shows the old values until a Show method runs.
            Me.fraChara(index).Visible = Value
        End Set
    End Property


End Class
End Namespace
