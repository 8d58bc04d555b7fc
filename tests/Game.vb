Imports System.Reflection

''' <summary>
''' Starts the program as mdlMain.Main does, except that the main window is shown without blocking,
''' and plays it through clsfrmMain's own key handler and timer tick, one tick at a time.
''' </summary>
Public Module Game

    Private ReadOnly KeyDownMethod As MethodInfo = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private ReadOnly KeyUpMethod As MethodInfo = GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private ReadOnly TimerMethod As MethodInfo = GetType(clsfrmMain).GetMethod("tmrMain_Timer", BindingFlags.NonPublic Or BindingFlags.Instance)

    ''' <summary>The splash loads the data and builds the main window, which then loads and resets the game.</summary>
    Public Sub Start()
        If frmMain IsNot Nothing AndAlso Not frmMain.IsDisposed Then frmMain.Close()
        frmO = New frmOpen
        frmO.Show()
        Do While frmO.Visible
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        frmMain.Show()
        frmMain.tmrMain.Stop()
        Seed(1)
        Settle()
    End Sub

    Public Sub Seed(ByVal value As Integer)
        Rnd(-1)
        Randomize(value)
    End Sub

    Public Sub Tick()
        TimerMethod.Invoke(frmMain, New Object() {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>Ticks until no message is being typed and no animation runs.</summary>
    Public Sub Settle()
        For i As Integer = 1 To 20000
            If MsgStr = "" AndAlso MAni = EMANI.NONE AndAlso FAni = EFANI.NONE AndAlso Not EveRes Then Exit Sub
            Tick()
        Next i
        Throw New TimeoutException("the game did not settle")
    End Sub

    ''' <summary>Presses and releases a key, then lets the game run until it waits again.</summary>
    Public Sub Press(ByVal ParamArray keys() As Keys)
        For Each k As Keys In keys
            KeyDownMethod.Invoke(frmMain, New Object() {New KeyEventArgs(k)})
            If frmMain.IsDisposed Then Exit Sub
            KeyUpMethod.Invoke(frmMain, New Object() {New KeyEventArgs(k)})
            Tick()
            Settle()
        Next k
    End Sub

    ''' <summary>Acknowledges messages until the game waits for something else.</summary>
    Public Sub Ack()
        Do While EveNum = 2
            Press(Keys.Space)
        Loop
    End Sub

    ''' <summary>最初から: セウディ stands in 西サニー at (12,9).</summary>
    Public Sub NewGame()
        ResetGame()
        Settle()
        Press(Keys.Space, Keys.Space)
    End Sub

    ''' <summary>Moves the player without walking, as a loaded game places him.</summary>
    Public Sub Place(ByVal m As Integer, ByVal x As Integer, ByVal y As Integer)
        MapMove(EMANI.NONE, m, x, y)
    End Sub

    ''' <summary>Opens the menu and picks entry, then sub (a hero or a system command) where it has one.</summary>
    Public Sub Menu(ByVal entry As Integer, Optional ByVal sub_ As Integer = -1)
        Press(Keys.Space)
        For i As Integer = 1 To entry
            Press(Keys.Down)
        Next i
        Press(Keys.Space)
        If sub_ < 0 Then Exit Sub
        For i As Integer = 1 To sub_
            Press(Keys.Down)
        Next i
        Press(Keys.Space)
    End Sub

    ''' <summary>Walks to and fro on the field's area 1 until enemies appear.</summary>
    Public Sub Encounter()
        Place(1, 4, 16)
        For i As Integer = 1 To 1000
            Press(If(i Mod 2 = 0, Keys.Up, Keys.Down))
            If FightBool Then Exit Sub
        Next i
        Throw New TimeoutException("no enemies appeared")
    End Sub

    ''' <summary>
    ''' Plays the fight: messages are acknowledged and each hero's turn is chosen by choose (by
    ''' default 攻撃 on the first enemy), until the fight is over or until says so.
    ''' </summary>
    Public Sub Fight(Optional ByVal choose As Action = Nothing, Optional ByVal [until] As Func(Of Boolean) = Nothing)
        For i As Integer = 1 To 500
            If Not FightBool OrElse ([until] IsNot Nothing AndAlso [until]()) Then Exit Sub
            If EveNum = 2 Then
                Press(Keys.Space)
            ElseIf MnuNum = 1 AndAlso Message().EndsWith("はどうする？") Then
                If choose Is Nothing Then Press(Keys.Space, Keys.Space) Else choose()
            Else
                Throw New InvalidOperationException("the fight waits for nothing: " & Message())
            End If
        Next i
        Throw New TimeoutException("the fight did not end")
    End Sub

    Public Function MenuItems() As String()
        Return Mnu(MnuNum - 1).MItem
    End Function

    Public Function Frame(ByVal index As Integer) As GroupBox
        Return DirectCast(frmMain.fraCharaBox.Controls(index), GroupBox)
    End Function

    Public Function Status(ByVal index As Integer) As String
        Return frmMain.lblStatus(index).Text
    End Function

    Public Function Message() As String
        Return frmMain.lblMain.Text
    End Function

End Module
