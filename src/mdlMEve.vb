Namespace Rpg
''' <summary>
''' The event dispatcher and the place events of the world. Scripts pause and are rerun from the
''' top, so every run starts with EveCount 0; a fresh run keeps the event's place in PlaceStr and
''' a rerun goes back to it.
''' </summary>
Module mdlMEve

    ''' <summary>
    ''' Puts the program back at its start and runs the start choice, the place event of map 0.
    ''' </summary>
    Public Sub ResetGame()
        Heroes.InitializeHeroes()
        ReDim Switch(SWITCH_LEN_MAX - 1)
        ReDim SwitchB(SWITCHB_LEN_MAX - 1)
        PPlace = New TPlace
        MapOver = False
        mapdark = False
        For i As Integer = 0 To 3
            heroespanel(i) = False
        Next i
        MenuReset(True)
        FraMode = False
        frmMain.fraStatus.Visible = False
        StaMode = 0
        FightBool = False : EFightBool = False : MAni = EMANI.NONE : FAni = EFANI.NONE
        EveNum = 0 : EveMode = 0 : EveWait = 0 : EveAgain = False : EveRes = False
        MsgStr = "" : MsgCount = 0 : NMsgErs = False
        ReDim PChosen(-1)
        gra.ErasePic()
        frmMain.picMain.Refresh()
        mci.StopFile()
        MapEvent(0, 0, 0)
    End Sub

    ''' <summary>
    ''' EveMode picks the script under way: 1 an item, 2 a spell, 3 a fight, otherwise the event of
    ''' the place. A fresh step onto a place with no event, where the player really moved, may meet
    ''' enemies.
    ''' </summary>
    Public Sub MapEvent(ByVal m As Integer, ByVal x As Integer, ByVal y As Integer)
        EveCount = 0
        Select Case EveMode
            Case 1
                If FightBool Then FItemEvent(EveItem) Else ItemEvent(EveItem)
                Exit Sub
            Case 2
                If FightBool Then FMagicEvent(TurnIndex, EveMagic) Else MagicEvent(MChosen(1), EveMagic)
                Exit Sub
            Case 3
                SFight()
                Exit Sub
        End Select

        If EveAgain Then
            m = UnHex(Mid(PlaceStr, 1, 2))
            x = UnHex(Mid(PlaceStr, 3, 2))
            y = UnHex(Mid(PlaceStr, 5, 2))
        Else
            PlaceStr = TwoHex(m) & TwoHex(x) & TwoHex(y)
            ReDim PChosen(-1)
        End If

        If MapOver Then
            LeaveMap(m)
        ElseIf Not PlaceEvent(m, x, y) AndAlso Not EveAgain AndAlso PPlace.X = x AndAlso PPlace.Y = y Then
            RndFight()
        End If

        ' No step of this run reached the resume point.
        If EveAgain Then
            EveAgain = False
            EveWait = 0
        End If
        If EveWait = 0 Then MapOver = False
    End Sub

    Private Sub LeaveMap(ByVal m As Integer)
        Select Case m
            Case 1
                RetOver()
            Case 4
                MapMove(EMANI.GRIND, 1, 24, 13)
            Case Else
                MapMove(EMANI.GRIND, 1, 4, 3)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the script of the place and returns False where the place has none.
    ''' </summary>
    Private Function PlaceEvent(ByVal m As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Select Case m & ":" & x & "," & y
            Case "0:0,0"
                PChoose(StartMsg, New String() {"最初から", "途中から"})
                Select Case GetPChosen()
                    Case 0
                        EveAddHero(0, 1)
                        MapMove(EMANI.NONE, 2, 12, 9)
                    Case 1
                        If EStart() Then ShowData(False)
                End Select

            '---- フィールド ----
            Case "1:4,2"
                MapMove(EMANI.GRIND, 2, 23, 18)
            Case "1:24,12"
                MapMove(EMANI.GRIND, 4, 2, 2)

            '---- 西サニー ----
            Case "2:3,3"
                InnSet(Inn, 10)
            Case "2:7,3"
                OpenShop(0, "武器屋")
            Case "2:11,3"
                OpenShop(2, "道具屋")
            Case "2:15,3"
                OpenSell(Sell)
            Case "2:20,2"
                GetItem(8, 3, 0)
            Case "2:22,2"
                GetM(50, 1)
                MsgSet("壺の底に紙が貼ってある。")
                MsgSet("「" & Dungeon1 & "の奥には恐ろしい花が咲く」")
            Case "2:6,8"
                MsgSet("町の人「ここは" & City1 & "の町です。」")
            Case "2:18,8"
                MsgSet("町の人「東の" & Dungeon1 & "には魔物が住んでいるそうよ。」")
            Case "2:12,14"
                If Switch(1) < 3 Then
                    MsgSet("長老「" & Dungeon1 & "の魔物を退治してくれんか。」")
                    MsgSet("長老「門番には話しておこう。」")
                    SwitchSet(1, 3)
                Else
                    MsgSet("長老「頼んだぞ、" & Chara1 & "。」")
                End If
            Case "2:24,18"
                If Switch(1) < 3 Then MsgSet("門番「長老の許しがなければ町の外へは出せない。」")
            Case "2:4,12"
                JoinEvent(1, Chara2, 4)
            Case "2:8,12"
                JoinEvent(2, Chara3, 5)
            Case "2:20,12"
                JoinEvent(3, Chara4, 6)

            '---- スライムの森 ----
            Case "4:1,2"
                MapMove(EMANI.GRIND, 1, 24, 13)
            Case "4:10,14"
                SwitchEvent(2)
            Case "4:5,14"
                GetItem(17, 1, 2)
                MsgSet("宝箱の底に扉の絵が彫られている。")
                MsgSet("この森のどこかに扉があるようだ。")
            Case "4:20,8"
                EveDoorKey(20, 8, MapData.MDungeon, 2)
            Case "4:30,2"
                GetItem(9, 2, 3)
            Case "4:35,8"
                EveBreakMap(35, 8, MapData.MDungeon, "樽を壊した。")
            Case "4:43,14"
                If Switch(1) < 4 Then
                    MsgSet("キラーフラワー「森を荒らす者は許さない!!」")
                    EveGenerateFight(4)
                    MsgSet("キラーフラワーは森の奥へ消えていった。")
                    SwitchSet(1, 4)
                    MsgSet("こうして" & Dungeon1 & "に平和が戻った。")
                End If

            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A companion joins once; SwitchB(switchBNum) remembers it.
    ''' </summary>
    Private Sub JoinEvent(ByVal charanum As Integer, ByVal name As String, ByVal switchBNum As Integer)
        If SwitchB(switchBNum) Then
            MsgSet(name & "「一緒にがんばろう!!」")
        Else
            MsgSet(name & "「" & Chara1 & "、私も連れて行って!!」")
            EveAddHero(charanum, 1)
            SwitchSetB(switchBNum, True)
            MsgSet(name & "が仲間になった!!")
        End If
    End Sub

End Module
End Namespace
