' Runs the game's event scripts as sequences of counted steps, and draws the map view and menus
' that those steps drive. Each command calls EStart, which counts the step in EveCount and lets it
' act only while no wait is pending. A step that needs the player (a message, a menu, an
' animation, a shop) sets EveWait to the next count, so the rest of that run does nothing. The
' script is then run again from its first step, and with EveAgain set the steps before EveWait are
' skipped and the rest carry on. Every run of a script must therefore call the same steps in the
' same order, which is why some branches add bare EStart calls and why statics keep values read in
' one run for later runs.
Option Strict Off
Option Explicit On
Namespace Rpg
Partial Module mdlEvent
    ''' <summary>
    ''' Fill colour painted over the whole picture box before a dark map is drawn; tiles are then
    ''' ANDed onto it with SRCAND instead of copied, so every tile comes out tinted by this value.
    ''' </summary>
    Private Const DARK_COLOR As Integer = &HC0B0A0

    ''' <summary>
    ''' Set by MapMove from mapdat.IsDark for the destination map on every move that executes, and
    ''' read by the hdc ShowMap overload to choose the dark drawing path; the stretched overload
    ''' ignores it.
    ''' </summary>
    Public mapdark As Boolean

    '==========================================================================================
    '　　イベント処理
    '==========================================================================================
    Public Sub EveAddHero(ByVal charanum As Integer, ByVal lvnum As Integer)
        If EStart() = True Then
            AddHero(charanum, lvnum)
        End If
    End Sub
    ''' <summary>
    ''' One step that places a person at (x, y); the arguments are reordered for Map.AddPeople,
    ''' which takes the data first.
    ''' </summary>
    Public Sub EveAddPeople(ByVal x As Integer, ByVal y As Integer, ByVal data As Integer)
        If EStart() = True Then
            Map.AddPeople(data, x, y)
        End If
    End Sub
    ''' <summary>
    ''' Three steps in all: the move, then MapMove with WAIT at the player's own place, which starts
    ''' the WAIT animation and pauses, plus MapMove's second step. The MapMove call sits outside the
    ''' If because it counts its own steps.
    ''' </summary>
    Public Sub EveMovePeople(ByVal x As Integer, ByVal y As Integer, ByVal xmove As Integer, ByVal ymove As Integer)
        If EStart() = True Then
            '移動して
            Map.MovePeople(x, y, xmove, ymove)
        End If
        MapMove(EMANI.WAIT, PPlace.M, PPlace.X, PPlace.Y)
    End Sub
    ''' <summary>
    ''' Two steps through MapMove with NONE, so the player moves by the offset and the view is
    ''' redrawn with no pause; at (10, 4) with xmove = -1 and ymove = 0 the target is (9, 4).
    ''' </summary>
    Public Sub EveMoveMyPlace(ByVal xmove As Integer, ByVal ymove As Integer)
        MapMove(EMANI.NONE, PPlace.M, PPlace.X + xmove, PPlace.Y + ymove)
    End Sub
    Public Sub EveAddItem(ByVal index As Integer)
        If EStart() = True Then
            Heroes.AddItem(index)
        End If
    End Sub
    Public Sub EveAddMagic(ByVal indexC As Integer, ByVal index As Integer)
        If EStart() = True Then
            Heroes.Hero(indexC).AddLearnedMagic(index)
        End If
    End Sub
    ''' <summary>
    ''' Two steps per hero, HP then MP, each set to that hero's maximum; a party of three uses six
    ''' steps.
    ''' </summary>
    Public Sub EveRecoverAll()
        For i As Integer = 0 To Heroes.HeroLen - 1
            EveSetStatus(i, StatusInfo.STATUSKIND.HP, Heroes.Hero(i).MHP)
            EveSetStatus(i, StatusInfo.STATUSKIND.MP, Heroes.Hero(i).MMP)
        Next i
    End Sub
    '鍵
    Public Sub EveDoorKey(ByVal x As Byte, ByVal y As Byte, ByVal mdata As Byte, ByVal indexB As Integer)
        ' The two branches call different numbers of steps, so reruns stay in line only while
        ' SwitchB(indexB) keeps its value between the run that pauses and the runs that resume.
        If SwitchB(indexB) = True Then
            ' The chip is replaced by MapData.MDungeon and made passable.
            EveBreakMap(x, y, MapData.MDungeon, "鍵が開いた。")
        Else
            MsgSet("鍵が厳重にかかっている。")
        End If
    End Sub
    '入れ物を割る
    Public Sub EveBreakMap(ByVal x As Byte, ByVal y As Byte, ByVal mdata As Byte, ByVal msg As String)
        ' On a fresh run the message shows only while the chip still blocks, so an object already
        ' opened stays silent. While resuming (EveAgain set) the MsgSet step is always called, so
        ' the step count matches the run that paused on that message even after the chip has
        ' become passable.
        If Map.Chip(x, y).Through = False Or EveAgain = True Then
            MsgSet(msg)
        End If
        EveChangeMap(x, y, mdata, True)
    End Sub
    ''' <summary>
    ''' Two steps: writing the chip, then EveRefreshMap, which redraws in its own step and is
    ''' therefore called outside the If.
    ''' </summary>
    Public Sub EveChangeMap(ByVal x As Byte, ByVal y As Byte, ByVal mdata As Byte, ByVal through As Boolean)
        If EStart() = True Then
            Map.Chip(x, y).Ref = mdata
            Map.Chip(x, y).Through = through
        End If
        EveRefreshMap()
    End Sub
    ''' <summary>
    ''' One step; the player's sprite turns by setting PPlace.Drc and the view is redrawn at once
    ''' with StepNum + 1 as the frame mode.
    ''' </summary>
    Public Sub EveChangeMyDirection(ByVal drc As Byte)
        If EStart() = True Then
            PPlace.Drc = drc
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' One step that turns every person standing on (XNum, YNum), not only the first; with nobody
    ''' there only the redraw happens.
    ''' </summary>
    Public Sub DrcChange(ByVal XNum As Byte, ByVal YNum As Byte, ByVal Drc As Byte)
        If EStart() = True Then
            Dim j As Integer
            For j = 0 To Map.GetPeopleLen() - 1
                If Map.GetPeople(j).Location.X = XNum And Map.GetPeople(j).Location.Y = YNum Then
                    Map.SetPeopleDirection(Map.GetPeople(j).Ref, Drc, j)
                End If
            Next j
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub DrcChangeB(ByVal Drc As Byte)
        ' PlaceStr holds three two-digit hex numbers (map, X, Y), as MsgSet builds them with
        ' TwoHex, so characters 3–4 and 5–6 give X and Y: "0A1F03" gives X = 31, Y = 3. Any other
        ' length skips the call and no step is counted.
        If Len(PlaceStr) = 6 Then
            DrcChange(UnHex(Mid(PlaceStr, 3, 2)), UnHex(Mid(PlaceStr, 5, 2)), Drc)
        End If
    End Sub
    ''' <summary>
    ''' Counts one step and tells whether it may act. While a wait is pending (EveWait ≠ 0) it
    ''' returns False; when the count reaches EveWait on a rerun with EveAgain set, both are cleared
    ''' and this and every later step act. A message at step 4 sets EveWait = 5: on the rerun steps
    ''' 1–4 return False and step 5 returns True. Without EveAgain, reaching the count clears
    ''' nothing, so the run that set the wait stays idle to its end.
    ''' </summary>
    Public Function EStart() As Boolean
        EveCount = EveCount + 1
        If EveWait = EveCount And EveAgain = True Then
            EveWait = 0
            EveAgain = False
        End If
        Return (EveWait = 0)
    End Function
    ''' <summary>
    ''' Acts only when its own step is reached. It loads the count stored by EveRepeatSet into
    ''' EveWait and raises EveRes; a negative stored value becomes 0, meaning no wait at all. A
    ''' rerun with EveAgain set then resumes at the stored step, so the steps between it and here
    ''' run again, which is how item and magic use loop for another target.
    ''' </summary>
    Public Sub EveRepeat(ByVal IndexStack As Integer)
        If EStart() = True Then
            EveWait = EveStack(IndexStack)
            If EveWait < 0 Then
                EveWait = 0
            End If
            EveRes = True
        End If
    End Sub
    ''' <summary>
    ''' Records this step's own count, so a later EveRepeat resumes exactly here and the steps after
    ''' it (the choice check in ItemEvent and MagicEvent) run again.
    ''' </summary>
    Public Sub EveRepeatSet(ByVal IndexStack As Integer)
        If EStart() = True Then
            EveStack(IndexStack) = EveCount
        End If
    End Sub
    Public Sub EveExchangeHero(ByVal ch1 As Integer, ByVal ch2 As Integer)
        If EStart() = True Then
            ExchangeHero(ch1, ch2)
        End If
    End Sub
    ''' <summary>
    ''' Not a step itself, so EveExchangeHero wraps it; both swapped frames are redrawn, and equal
    ''' indices just redraw one frame twice.
    ''' </summary>
    Public Sub ExchangeHero(ByVal ch1 As Integer, ByVal ch2 As Integer)
        Heroes.ExchangeHero(ch1, ch2)
        heroespanel.ShowAll(ch1)
        heroespanel.ShowAll(ch2)
    End Sub
    ''' <summary>
    ''' The new hero shows in the next frame.
    ''' </summary>
    Public Sub AddHero(ByVal charanum As Integer, ByVal lvnum As Integer)
        Heroes.AddHero(charanum, lvnum)
        heroespanel(Heroes.HeroLen - 1) = True
        heroespanel.ShowAll(Heroes.HeroLen - 1)
    End Sub
    ''' <summary>
    ''' The last frame hides, and the frames from index on show who now stands in them.
    ''' </summary>
    Public Sub RemoveHero(ByVal index As Integer)
        Heroes.RemoveHero(index)
        heroespanel(Heroes.HeroLen) = False
        For i As Integer = index To Heroes.HeroLen - 1
            heroespanel.ShowAll(i)
        Next i
    End Sub
    '戦闘生成
    Public Sub EveGenerateFight(ByVal epartynum As Integer)
        If EStart() = True Then
            GenerateFight(epartynum, True)
        End If
    End Sub
    ''' <summary>
    ''' Starts a battle with enemy party epartynum: after EParty(epartynum, Not evebool), each of
    ''' the first FEnemyNum entries of FEnemy gets full HP and MP from its Enemy template, then the
    ''' fight flag, EveNum = 1 and the APPEAR animation are set.
    ''' </summary>
    Public Sub GenerateFight(ByVal epartynum As Integer, ByVal evebool As Boolean)
        Dim i As Integer
        FPartyNum = epartynum
        EFightBool = evebool
        EParty(epartynum, Not evebool)
        For i = 0 To FEnemyNum - 1
            FEnemy(i).HP = Enemy(FEnemy(i).Ref).MHP
            FEnemy(i).MP = Enemy(FEnemy(i).Ref).MMP
        Next i
        FightBool = True
        EveNum = 1
        MAni = EMANI.APPEAR
        ' Only a fight started from a script pauses it: the wait points at the next step, so the
        ' script's following steps stay idle in this run.
        If evebool = True Then
            EveWait = EveCount + 1
        End If
        ' The music comes from GetMidiByFParty for this party.
        mci.PlayFile(GetMidiByFParty(epartynum), True)
    End Sub
    Public Sub GetItem(ByVal index As Integer, ByVal num As Integer, ByVal switchBNum As Integer)
        ' Once SwitchB(switchBNum) is set the pickup only says that nothing is left. For num = 3
        ' the empty branch calls MsgSet plus four bare EStart steps (i = 0 to 3), the same five
        ' steps as the full branch's message, three EveAddItem steps and SwitchSetB.
        If SwitchB(switchBNum) = True Then
            MsgSet("もう何もない。")
            ' A step for each item and one for the flag, as the other branch takes.
            For i As Integer = 0 To num
                EStart()
            Next i
        Else
            GetItem(index, num)
            SwitchSetB(switchBNum, True)
        End If
    End Sub
    Public Sub GetItem(ByVal index As Integer, ByVal num As Integer)
        ' The message comes first, then one EveAddItem step per item; num = 1 uses the plain
        ' phrasing, other counts include the number, and num = 0 still shows the message but adds
        ' nothing.
        If num = 1 Then
            MsgSet(Item(index).Name & "を手に入れた!!")
        Else
            MsgSet(Item(index).Name & "を" & num & "個手に入れた!!")
        End If
        Dim i As Integer
        For i = 1 To num
            EveAddItem(index)
        Next i
    End Sub
    Public Function GetPChosen() As Integer
        ' Latest choice: the last element of PChosen, or -1 when the array is empty.
        Return GetPChosen(PChosen.Length - 1)
    End Function
    Public Function GetPChosen(ByVal index As Integer) As Integer
        ' An out-of-range index returns -1, which the callers here treat as no choice, since their
        ' checks for 0 or for >= 0 fail.
        If index >= 0 And index < PChosen.Length Then
            Return PChosen(index)
        Else
            Return -1
        End If
    End Function
    Public Function GetM(ByVal Num As Integer, ByVal SwitchBNum As Integer) As Integer
        If SwitchB(SwitchBNum) = True Then
            MsgSet("もう何もない。")
            ' The money and the flag take a step each in the other branch.
            EStart()
            EStart()
        Else
            ' Num is shown, MoneySet adds it in its own step, and then the flag is set, so a
            ' second visit finds SwitchB set.
            MsgSet(Num & "サニーを手に入れた!!")
            MoneySet(Num)
            SwitchSetB(SwitchBNum, True)
        End If
    End Function
    Public Sub InnSet(ByVal InnName As String, ByVal MoneyNum As Integer)
        MsgSet("宿の人「" & InnName & "へようこそ!!")
        ' A party short of MoneyNum never sees the offer. On yes (choice 0) the CHECK animation
        ' plays at the player's current place (MapMove to the same spot, two steps), then the
        ' price is taken and every hero's HP and MP are set to their maximum.
        If Heroes.HMoney < MoneyNum Then
            MsgSet("しかしどうやら金が足りないようなので泊まれません。」")
        Else
            PChoose("一泊" & MoneyNum & "サニーです。泊まりますか？」" & Chr(13) & Chr(10) & "（現在の所持金 " & Heroes.HMoney & "サニー）", New String() {"はい", "いいえ"})
            ' Whichever branch the first run takes here, all of its steps are skipped because the
            ' menu step set a wait; the answer is acted on by the rerun that resumes after the
            ' menu.
            If GetPChosen() = 0 Then
                MapMove(EMANI.CHECK, PPlace.M, PPlace.X, PPlace.Y)
                MoneySet(-MoneyNum)
                EveRecoverAll()
                MsgSet("全員のステータスが回復した!!")
            Else
                MsgSet("宿の人「それは残念です。またのお越しをお待ちしております。」")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow and price check as InnSet; only the wording of the messages differs.
    ''' </summary>
    Public Sub InnSet_Enemy(ByVal InnName As String, ByVal MoneyNum As Integer)
        MsgSet("宿の人「" & InnName & "へヨウコツ!!")
        If Heroes.HMoney < MoneyNum Then
            MsgSet("シカシどうやら金ガ足りナイようナノデ泊まれマセン。」")
        Else
            PChoose("一泊" & MoneyNum & "サニーデス。泊まりマスカ？」" & Chr(13) & Chr(10) & "（現在の所持金 " & Heroes.HMoney & "サニー）", New String() {"はい", "いいえ"})
            If GetPChosen() = 0 Then
                MapMove(EMANI.CHECK, PPlace.M, PPlace.X, PPlace.Y)
                MoneySet(-MoneyNum)
                EveRecoverAll()
                MsgSet("全員のステータスが回復した!!")
            Else
                MsgSet("宿の人「それは残念デス。マタノお越しをオ待ちしてオリマス。」")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Item use from the map as a rerunnable script: the target menu is a PChoose, EveRepeatSet
    ''' marks the step that reads the choice, and after the item is removed PChooseB with EveRepeat
    ''' offers another target while more of the stack remains. Kinds other than HP and MP recovery
    ''' only print that they cannot be used here.
    ''' </summary>
    Public Sub ItemEvent(ByVal IndexI As Integer)
        Dim i As Integer
        Static numBeforeUse As Integer
        Dim cancelled As Boolean
        ' One name per hero plus a final cancel entry, so choice HeroLen is the cancel, and the
        ' target checks below accept only 0 to HeroLen - 1.
        Dim strC(Heroes.HeroLen) As String
        For i = 0 To Heroes.HeroLen - 1
            strC(i) = Heroes.Hero(i).Name
        Next i
        strC(Heroes.HeroLen) = "キャンセル"
        ' Every call replays the script from step 0.
        EveCount = 0
        ' The item slot is fixed only on a fresh start; reruns keep the slot picked when the use
        ' began.
        If EveAgain = False Then
            EveItem = IndexI
        End If
        Select Case Item(Heroes.HItem(EveItem).Index).Kind
            Case ITEMKIND.RECOVER_HP
                PChoose("誰を回復させますか？", strC)
                ' Counting from 0: the PChoose message is step 1 and its menu step 2 (wait set to
                ' 3), EveRepeatSet is step 3, the heal step 4 and its message step 5.
                EveRepeatSet(0)
                If GetPChosen() >= 0 And GetPChosen() < Heroes.HeroLen Then
                    ' The amount is RndDmg of the item's Num.
                    EveAddStatus(GetPChosen(), StatusInfo.STATUSKIND.HP, RndDmg(Item(Heroes.HItem(EveItem).Index).Num))
                    MsgSet(strC(GetPChosen()) & "のHPが回復した!!")
                Else
                    cancelled = True
                End If
            Case ITEMKIND.RECOVER_SP
                PChoose("誰を回復させますか？", strC)
                EveRepeatSet(0)
                If GetPChosen() >= 0 And GetPChosen() < Heroes.HeroLen Then
                    EveAddStatus(GetPChosen(), StatusInfo.STATUSKIND.MP, RndDmg(Item(Heroes.HItem(EveItem).Index).Num))
                    MsgSet(strC(GetPChosen()) & "のMPが回復した!!")
                Else
                    cancelled = True
                End If
            Case Else
                MsgSet("このアイテムは移動中は使えません。")
                cancelled = True
        End Select
        If cancelled = False Then
            ' numBeforeUse is static so the stack size read before removal survives the reruns
            ' that follow the next pause.
            If EStart() = True Then
                numBeforeUse = Heroes.HItem(EveItem).Num
            End If
            ' The removal step comes right after the count is read, so numBeforeUse holds the
            ' stack size before this use: a stack of 3 leads on to the repeat menu, while a single
            ' item ends the use with no wait left.
            EveRemoveItem(EveItem)
            If numBeforeUse > 1 Then
                Select Case Item(Heroes.HItem(EveItem).Index).Kind
                    Case ITEMKIND.RECOVER_HP, ITEMKIND.RECOVER_SP
                        ' PChooseB writes its prompt straight to lblMain; EveRepeat then sends the
                        ' next rerun back to the EveRepeatSet step, where the new choice is read.
                        PChooseB("誰を回復させますか？", strC)
                        EveRepeat(0)
                End Select
            End If
        End If
        If cancelled Then
            cancelled = False
        End If
        ' If EveAgain is still set here, no step in this run reached the stored resume point, and
        ' the pending wait is dropped.
        If EveAgain = True Then
            EveAgain = False
            EveWait = 0
        End If
        ' EveMode returns to 0 only when this run ended with no wait pending.
        If EveWait = 0 Then
            EveMode = 0
        End If
    End Sub
    ''' <summary>
    ''' Spell use from the map by hero indexP, with the same rerun and repeat shape as ItemEvent.
    ''' Recovery heals one chosen hero (Mode 0) or the whole party by RndDmg of the spell's Num plus
    ''' the caster's MStr, so Num 20 with MStr 5 gives RndDmg(25); teleport moves to a fixed place,
    ''' and other kinds cannot be used here.
    ''' </summary>
    Public Sub MagicEvent(ByVal indexP As Integer, ByVal indexM As Integer)
        Dim i As Integer
        Dim cancelled As Boolean
        Dim strC(Heroes.HeroLen) As String
        For i = 0 To Heroes.HeroLen - 1
            strC(i) = Heroes.Hero(i).Name
        Next i
        strC(Heroes.HeroLen) = "キャンセル"
        EveCount = 0
        ' The spell slot is fixed only on a fresh start; reruns keep the one chosen when the cast
        ' began.
        If EveAgain = False Then
            EveMagic = indexM
        End If
        ' The MP check comes before any choice. A failure jumps straight to EndSelect, where
        ' cancelled keeps the MP from being spent.
        If Heroes.Hero(indexP).MP < Magic(Heroes.Hero(indexP).HMagic(EveMagic)).UseMP Then
            MsgSet("MPが足りません。")
            cancelled = True
            GoTo EndSelect
        End If
        Select Case Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Kind
            Case EMAGICKIND.RECOVER
                If Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Mode = 0 Then
                    PChoose("誰を回復させますか？", strC)
                    EveRepeatSet(0)
                    If GetPChosen() >= 0 And GetPChosen() < Heroes.HeroLen Then
                        EveAddStatus(GetPChosen(), StatusInfo.STATUSKIND.HP, RndDmg(Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Num + Heroes.Hero(indexP).MStr))
                        MsgSet(strC(GetPChosen()) & "のHPが回復した!!")
                    Else
                        cancelled = True
                    End If
                Else
                    ' With Mode other than 0 the menu offers only all or cancel, and choice 0
                    ' heals each hero in a step of its own, so the step count grows with the party
                    ' size.
                    PChoose("誰を回復させますか？", New String() {"全員", "キャンセル"})
                    EveRepeatSet(0)
                    If GetPChosen() = 0 Then
                        For i = 0 To Heroes.HeroLen - 1
                            EveAddStatus(i, StatusInfo.STATUSKIND.HP, RndDmg(Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Num + Heroes.Hero(indexP).MStr))
                        Next i
                        MsgSet("全員のHPが回復した!!")
                    Else
                        cancelled = True
                    End If
                End If

            Case EMAGICKIND.TELEPORT
                ' Teleport takes MapMove's two steps with the GRIND animation to map 28 at (5, 7),
                ' wherever the caster stands.
                MapMove(EMANI.GRIND, 28, 5, 7)
            Case Else
                MsgSet("この魔法は移動中は使えません。")
                cancelled = True
        End Select
EndSelect:
        If cancelled = False Then
            ' The MP cost is paid in its own step after the effect, and only when nothing was
            ' cancelled.
            EveAddStatus(indexP, StatusInfo.STATUSKIND.MP, -Magic(Heroes.Hero(indexP).HMagic(EveMagic)).UseMP)
            Select Case Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Kind
                Case EMAGICKIND.RECOVER
                    ' The repeat prompt appears only while the caster can still afford another
                    ' cast: 12 MP left against a cost of 5 allows it, 4 left does not.
                    If Heroes.Hero(indexP).MP >= Magic(Heroes.Hero(indexP).HMagic(EveMagic)).UseMP Then
                        If Magic(Heroes.Hero(indexP).HMagic(EveMagic)).Mode = 0 Then
                            PChooseB("誰を回復させますか？", strC)
                            EveRepeat(0)
                        Else
                            PChooseB("誰を回復させますか？", New String() {"全員", "キャンセル"})
                            EveRepeat(0)
                        End If
                    End If
            End Select
        End If
        If cancelled Then
            cancelled = False
        End If
        If EveAgain = True Then
            EveAgain = False
            EveWait = 0
        End If
        If EveWait = 0 Then
            EveMode = 0
        End If
    End Sub
    ''' <summary>
    ''' Draws a 9×9 grid of 32-pixel tiles, 288 pixels square, centred on map cell (xnum, ynum):
    ''' screen column i shows map x = xnum + i - 4, so xnum = 10 covers x = 6 to 14. Cells outside
    ''' the map use ChipBase, people are masked onto their cells, and the player is drawn last in
    ''' the centre cell.
    ''' </summary>
    Public Sub ShowMap(ByVal hdc As IntPtr, ByVal xnum As Integer, ByVal ynum As Integer, ByVal mode As Integer)
        Dim i As Integer, j As Integer
        Dim x As Integer, y As Integer, h As Integer
        Dim chipRop As Integer

        ' On a dark map the whole picture is filled with DARK_COLOR first and tiles are ANDed onto
        ' it; on a light map tiles are copied directly.
        If mapdark = True Then
            chipRop = SRCAND
            gra.APILine(hdc, DARK_COLOR, 0, 0, frmMain.picMain.Width, frmMain.picMain.Height)
        Else
            chipRop = SRCCOPY
        End If
        For j = 0 To 8
            y = j + ynum - 4
            For i = 0 To 8
                x = i + xnum - 4
                If Map.IsIn(x, y) = True Then
                    ' The map-chip sheet holds 16 chips per row: Ref 35 is read from column 3, row
                    ' 2, at source (96, 64).
                    GraphicsInfo.BitBlt(hdc, i * 32, j * 32, 32, 32, gra.hMapchipS, (Map.Chip(x, y).Ref Mod 16) * 32, (Map.Chip(x, y).Ref \ 16) * 32, chipRop)
                Else
                    GraphicsInfo.BitBlt(hdc, i * 32, j * 32, 32, 32, gra.hMapchipS, (Map.ChipBase.Ref Mod 16) * 32, (Map.ChipBase.Ref \ 16) * 32, chipRop)
                End If
                'プレイヤーを表示
                For h = 0 To Map.GetPeopleLen() - 1
                    ' Every person is checked against each of the 81 cells. The person sheet holds
                    ' 8 masks per row, with the matching colour images 8 columns (256 pixels) to
                    ' the right; SRCAND with the mask followed by SRCPAINT with the colour image
                    ' leaves the background showing around the figure. Ref 10 takes its mask from
                    ' (64, 32) and its colour from (320, 32).
                    If x = Map.GetPeople(h).Location.X And y = Map.GetPeople(h).Location.Y Then
                        GraphicsInfo.BitBlt(hdc, i * 32, j * 32, 32, 32, gra.hPBaseS, (Map.GetPeople(h).Ref Mod 8) * 32, (Map.GetPeople(h).Ref \ 8) * 32, SRCAND)
                        GraphicsInfo.BitBlt(hdc, i * 32, j * 32, 32, 32, gra.hPBaseS, (Map.GetPeople(h).Ref Mod 8 + 8) * 32, (Map.GetPeople(h).Ref \ 8) * 32, SRCPAINT)
                    End If
                Next h
            Next i
        Next j
        ' mode selects the player frame: 1 and 2 draw the two frames and any other value draws no
        ' player; NPlayer forces 0, which hides the player.
        h = mode
        If NPlayer = True Then
            h = 0
        End If
        If h = 1 Then
            ' The player sits in cell (4, 4), at pixel (128, 128). Each direction owns 64 pixels
            ' of the sheet's top row: frame 1 at Drc * 64, frame 2 32 further on, and the colour
            ' images 256 further right, so Drc = 2 in frame 2 uses the mask at (160, 0) and the
            ' colour at (416, 0).
            GraphicsInfo.BitBlt(hdc, 128, 128, 32, 32, gra.hPBaseS, PPlace.Drc * 64, 0, SRCAND)
            GraphicsInfo.BitBlt(hdc, 128, 128, 32, 32, gra.hPBaseS, PPlace.Drc * 64 + 256, 0, SRCPAINT)
        ElseIf h = 2 Then
            GraphicsInfo.BitBlt(hdc, 128, 128, 32, 32, gra.hPBaseS, PPlace.Drc * 64 + 32, 0, SRCAND)
            GraphicsInfo.BitBlt(hdc, 128, 128, 32, 32, gra.hPBaseS, PPlace.Drc * 64 + 288, 0, SRCPAINT)
        End If
    End Sub
    ''' <summary>
    ''' Draws onto the picture box's backing image through a device context taken from a Graphics on
    ''' that image; the caller still has to Refresh picMain to show it, as every caller here does.
    ''' The Finally releases the context and disposes the Graphics even when drawing throws.
    ''' </summary>
    Public Sub ShowMap(ByVal xnum As Integer, ByVal ynum As Integer, ByVal mode As Integer)
        Dim g As Graphics = Nothing
        Dim hdc As IntPtr

        Try
            g = Graphics.FromImage(frmMain.picMain.Image)
            hdc = g.GetHdc()
            ShowMap(hdc, xnum, ynum, mode)
        Finally
            g.ReleaseHdc(hdc)
            If Not (g Is Nothing) Then g.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same grid, people and player frames as the hdc overload, but every tile goes through
    ''' gra.StretchBitBlt together with nDD and nDS, and tiles are always copied with SRCCOPY, so
    ''' mapdark has no effect here.
    ''' </summary>
    Public Sub ShowMap(ByVal hdc As IntPtr, ByRef nDD As Rectangle, ByRef nDS As Rectangle, ByVal xnum As Integer, ByVal ynum As Integer, ByVal mode As Integer)
        Dim i As Integer, j As Integer
        Dim x As Integer, y As Integer, h As Integer
        For j = 0 To 8
            y = j + ynum - 4
            For i = 0 To 8
                x = i + xnum - 4
                If Map.IsIn(x, y) = True Then
                    gra.StretchBitBlt(hdc, gra.hMapchipS, nDD, nDS, New Rectangle(i * 32, j * 32, 32, 32), New Point((Map.Chip(x, y).Ref Mod 16) * 32, (Map.Chip(x, y).Ref \ 16) * 32), SRCCOPY)
                Else
                    gra.StretchBitBlt(hdc, gra.hMapchipS, nDD, nDS, New Rectangle(i * 32, j * 32, 32, 32), New Point((Map.ChipBase.Ref Mod 16) * 32, (Map.ChipBase.Ref \ 16) * 32), SRCCOPY)
                End If
                'プレイヤーを表示
                For h = 0 To Map.GetPeopleLen() - 1
                    If x = Map.GetPeople(h).Location.X And y = Map.GetPeople(h).Location.Y Then
                        gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(i * 32, j * 32, 32, 32), New Point((Map.GetPeople(h).Ref Mod 8) * 32, (Map.GetPeople(h).Ref \ 8) * 32), SRCAND)
                        gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(i * 32, j * 32, 32, 32), New Point((Map.GetPeople(h).Ref Mod 8 + 8) * 32, (Map.GetPeople(h).Ref \ 8) * 32), SRCPAINT)
                    End If
                Next h
            Next i
        Next j
        h = mode
        If NPlayer = True Then
            h = 0
        End If
        If h = 1 Then
            gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(128, 128, 32, 32), New Point(PPlace.Drc * 64, 0), SRCAND)
            gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(128, 128, 32, 32), New Point(PPlace.Drc * 64 + 256, 0), SRCPAINT)
        ElseIf h = 2 Then
            gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(128, 128, 32, 32), New Point(PPlace.Drc * 64 + 32, 0), SRCAND)
            gra.StretchBitBlt(hdc, gra.hPBaseS, nDD, nDS, New Rectangle(128, 128, 32, 32), New Point(PPlace.Drc * 64 + 288, 0), SRCPAINT)
        End If
    End Sub

    Public Sub EveMapAnimation(ByVal mode As EMANI)
        ' Two steps; plays the animation at the player's own place without moving.
        MapMove(mode, PPlace.M, PPlace.X, PPlace.Y)
    End Sub

    '能力点強化
    Public Sub EveReinforceStatusAll(ByVal rate As Double)
        ' One step for the whole party; each hero's ReinforceStatus gets the same rate.
        If EStart() = True Then
            For i As Integer = 0 To Heroes.HeroLen - 1
                Heroes.Hero(i).ReinforceStatus(rate)
            Next i
        End If
    End Sub

    Public Sub EveBlinkPeople(ByVal listB() As Point, ByVal listD() As Integer, ByVal count As Integer)
        ' Each round adds all the listed people, waits, redraws, removes them, waits and redraws
        ' again: ten steps, since each MapMove call takes two, so count = 3 uses 30 steps and
        ' count = 0 does nothing. listD is read at listB's indices, so it needs at least as many
        ' entries.
        For i As Integer = 0 To count - 1
AddPeople:
            If EStart() = True Then
                For j As Integer = 0 To listB.Length - 1
                    Map.AddPeople(listD(j), listB(j).X, listB(j).Y)
                Next j
            End If
            EveMapAnimation(EMANI.WAIT)
            EveMapAnimation(EMANI.NONE)
RemovePeople:
            If EStart() = True Then
                For j As Integer = 0 To listB.Length - 1
                    Map.RemovePeople(listB(j).X, listB(j).Y)
                Next j
            End If
            EveMapAnimation(EMANI.WAIT)
            EveMapAnimation(EMANI.NONE)
        Next i
    End Sub

    Private Sub MapMoveP(ByVal mnum As Byte, ByVal xnum As Byte, ByVal ynum As Byte)
        ' Byte parameters, so MapMove's Integer values are narrowed on this call. The map data is
        ' reloaded through FileLoad only when the map number changes, with a loading text and a
        ' wait cursor shown meanwhile.
        PPlace.X = xnum
        PPlace.Y = ynum
        If mnum <> PPlace.M Then
            PPlace.M = mnum
            frmMain.lblMain.Text = "マップを読み込み中です・・・。"
            frmMain.lblMain.Refresh()
            frmMain.Cursor = System.Windows.Forms.Cursors.WaitCursor
            FileLoad(mnum)
            frmMain.Cursor = System.Windows.Forms.Cursors.Default
            frmMain.lblMain.Text = ""
        End If
    End Sub
    Public Sub MapMove(ByVal mode As EMANI, ByVal mnum As Integer, ByVal xnum As Integer, ByVal ynum As Integer)
        ' Always two steps. Step one records whether the destination is dark and moves at once for
        ' every mode except FALLING and EXTEND; NONE redraws immediately, while other modes start
        ' animation MAni and pause on the next step. Step two performs the move for FALLING and
        ' EXTEND, so for those two the player changes place only after the pause.
        If EStart() = True Then
            mapdark = mapdat.IsDark(mnum)
            Select Case mode
                Case EMANI.FALLING, EMANI.EXTEND
                Case Else
                    MapMoveP(mnum, xnum, ynum)
            End Select
            If mode = EMANI.NONE Then
                ShowMap(xnum, ynum, StepNum + 1)
                frmMain.picMain.Refresh()
            Else
                MAni = mode
                EveNum = 1
                EveWait = EveCount + 1
            End If
        End If
        If EStart() = True Then
            Select Case mode
                Case EMANI.FALLING, EMANI.EXTEND
                    MapMoveP(mnum, xnum, ynum)
                    ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
                    frmMain.picMain.Refresh()
            End Select
        End If
    End Sub
    Public Sub MapMoveB(ByVal jnum As Integer)
        ' The map number is relative: from map 5, jnum = -1 moves to map 4 at the same position,
        ' with GRIND unless another mode is given.
        MapMoveB(EMANI.GRIND, jnum)
    End Sub
    Public Sub MapMoveB(ByVal mode As EMANI, ByVal jnum As Integer)
        MapMove(mode, PPlace.M + jnum, PPlace.X, PPlace.Y)
    End Sub
    'フレームをリセットする
    Private Sub MenuLabel(ByVal indexM As Integer)
        ' Matches the label array of frame indexM (0 is fraMenu with lblMenu, anything else
        ' fraMenuS with lblMenuS) to the item count of menu level indexM: missing labels are
        ' created 16 pixels apart with label 0's width, extras are removed and disposed, and the
        ' array is cut down. At least one label always stays, even for an empty menu, so label 0,
        ' whose width sizes new labels, is never removed.
        Dim i As Integer, iMax As Integer
        Dim FrameP As Panel
        Dim MItemNumMin As Integer
        MItemNumMin = Mnu(indexM).MItemNum
        If Mnu(indexM).MItemNum = 0 Then
            MItemNumMin = 1
        End If
        Dim labelm As Integer
        If indexM = 0 Then
            FrameP = frmMain.fraMenu
            iMax = frmMain.lblMenu.GetUpperBound(0) + 1
            labelm = frmMain.lblMenu(0).Width
        Else
            FrameP = frmMain.fraMenuS
            iMax = frmMain.lblMenuS.GetUpperBound(0) + 1
            labelm = frmMain.lblMenuS(0).Width
        End If

        ' Runs only when the array is short: going from 2 labels to 5 items creates labels 2, 3
        ' and 4 at y = 32, 48 and 64.
        For i = iMax To MItemNumMin - 1
            If indexM = 0 Then
                'コントロールをメモリ上に追加
                ReDim Preserve frmMain.lblMenu(i)
                frmMain.lblMenu(i) = New System.Windows.Forms.Label
                'コントロールのサイズと表示位置決定
                frmMain.lblMenu(i).SetBounds(0, i * 16, labelm, 16)
                frmMain.lblMenu(i).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                'フォームにコントロールを追加
                frmMain.fraMenu.Controls.Add(frmMain.lblMenu(i))
            Else
                'コントロールをメモリ上に追加
                ReDim Preserve frmMain.lblMenuS(i)
                frmMain.lblMenuS(i) = New System.Windows.Forms.Label
                'コントロールのサイズと表示位置決定
                frmMain.lblMenuS(i).SetBounds(0, i * 16, labelm, 16)
                frmMain.lblMenuS(i).TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                'フォームにコントロールを追加
                frmMain.fraMenuS.Controls.Add(frmMain.lblMenuS(i))
            End If
        Next i
        For i = MItemNumMin To iMax - 1
            If indexM = 0 Then
                If Not (frmMain.lblMenu(i) Is Nothing) Then
                    frmMain.fraMenu.Controls.Remove(frmMain.lblMenu(i))
                    frmMain.lblMenu(i).Dispose()
                End If
            Else
                If Not (frmMain.lblMenuS(i) Is Nothing) Then
                    frmMain.fraMenu.Controls.Remove(frmMain.lblMenuS(i))
                    frmMain.lblMenuS(i).Dispose()
                End If
            End If
        Next i
        If MItemNumMin < iMax Then
            ' The first MItemNumMin labels are copied into a new array; 6 labels and 3 items leave
            ' labels 0–2.
            Dim lblmenuT(MItemNumMin - 1) As System.Windows.Forms.Label
            For i = 0 To MItemNumMin - 1
                If indexM = 0 Then
                    lblmenuT(i) = frmMain.lblMenu(i)
                Else
                    lblmenuT(i) = frmMain.lblMenuS(i)
                End If
            Next i
            If indexM = 0 Then
                frmMain.lblMenu = lblmenuT
            Else
                frmMain.lblMenuS = lblmenuT
            End If
        End If
    End Sub
    Public Sub MenuReset(ByVal Mode As Boolean)
        Dim Mnu2() As TMenu
        ' Mode True, or only one level open, clears the whole menu stack; otherwise the top level
        ' is dropped by copying the rest out and back. ShowMenu then hides any frame that no
        ' longer has a level.
        If Mode = True Or MnuNum <= 1 Then
            Mnu = Nothing
            MnuNum = 0
        Else
            Dim i As Integer
            'メニューを一階層消去
            MnuNum = MnuNum - 1
            ReDim Mnu2(MnuNum - 1)
            For i = 0 To MnuNum - 1
                Mnu2(i) = Mnu(i)
            Next i
            ReDim Mnu(MnuNum - 1)
            For i = 0 To MnuNum - 1
                Mnu(i) = Mnu2(i)
            Next i
        End If
        ShowMenu()
    End Sub
    Public Sub MenuSet(ByVal str As String())
        Dim i As Integer
        Dim j As Integer
        ' Pushes a new level holding str. The first level rests on the bottom of the picture box;
        ' a deeper level's bottom lines up with the bottom of the parent's chosen row, so a parent
        ' with Bottom 288, 5 items and row 1 chosen gives 288 - (5 - 1 - 1) * 16 = 240. The new
        ' level starts on row 0, and MenuSData is reset whenever the first level opens.
        j = MnuNum
        ReDim Preserve Mnu(j)
        'メニュー項目格納
        For i = 0 To UBound(str)
            ReDim Preserve Mnu(j).MItem(i)
            Mnu(j).MItem(i) = str(i)
            Mnu(j).MItemNum = Mnu(j).MItemNum + 1
        Next i
        If j = 0 Then
            Mnu(j).Bottom = frmMain.picMain.Height
        Else
            Mnu(j).Bottom = Mnu(j - 1).Bottom - ((Mnu(j - 1).MItemNum - 1 - MChosen(j - 1)) * 16)
        End If
        MChosen(j) = 0
        If MnuNum = 0 Then
            ReDim MenuSData(MENUS_LEN_MAX - 1)
        End If
        MnuNum = j + 1
        ShowMenu()
    End Sub
    Public Sub MenuSetS(ByVal Str1 As String, ByVal Str2 As String, ByVal Str3 As String, ByVal Str4 As String)
        Dim i As Integer
        ' Fills the four fixed sub-menu labels directly, outside the Mnu stack: label 0 is always
        ' shown and highlighted, labels 1–3 show only when their text is not empty, and ChosenS
        ' starts at 0. lblMenuS must already hold at least four labels.
        frmMain.lblMenuS(0).Text = Str1
        frmMain.lblMenuS(1).Text = Str2
        frmMain.lblMenuS(2).Text = Str3
        frmMain.lblMenuS(3).Text = Str4
        frmMain.lblMenuS(0).BackColor = System.Drawing.ColorTranslator.FromWin32(ChosenColor)
        frmMain.lblMenuS(0).ForeColor = System.Drawing.Color.FromArgb(255, 255, 255)
        For i = 1 To 3
            frmMain.lblMenuS(i).BackColor = System.Drawing.ColorTranslator.FromWin32(NotChosenColor)
            frmMain.lblMenuS(i).ForeColor = System.Drawing.Color.FromArgb(0, 0, 0)
            If frmMain.lblMenuS(i).Text = "" Then
                frmMain.lblMenuS(i).Visible = False
            Else
                frmMain.lblMenuS(i).Visible = True
            End If
        Next i
        frmMain.fraMenuS.Visible = True
        ChosenS = 0
    End Sub
    Public Sub MoneySet(ByVal Num As Integer)
        ' One step; a negative Num charges money.
        If EStart() = True Then
            Heroes.AddMoney(Num)
        End If
    End Sub
    Public Sub MsgSet(ByVal Str As String)
        ' One step that starts a message: the text goes to MsgStr with lblMain cleared and EveNum
        ' = 1, and the script pauses on the next step. On a map (M > 0), the person whose place
        ' matches PlaceStr is turned, unless their Ref \ 16 is 10 or a fight is on.
        If EStart() = True Then
            Dim h As Integer
            If PPlace.M > 0 Then
                For h = 0 To Map.GetPeopleLen() - 1
                    If PlaceStr = TwoHex(PPlace.M) & TwoHex(Map.GetPeople(h).Location.X) & TwoHex(Map.GetPeople(h).Location.Y) Then
                        If Map.GetPeople(h).Ref \ 16 <> 10 And FightBool = False Then
                            ' The new direction comes from the player's: Drc 0, 1, 2 and 3 give 1,
                            ' 0, 3 and 2.
                            Map.SetPeopleDirection(Map.GetPeople(h).Ref, (PPlace.Drc \ 2) * 4 + 1 - PPlace.Drc Mod 4, h)
                            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
                            frmMain.picMain.Refresh()
                        End If
                    End If
                Next h
            End If
            frmMain.lblMain.Text = ""
            MsgStr = Str
            EveNum = 1
            EveWait = EveCount + 1
        End If
    End Sub
    Public Sub MsgSetB(ByVal Str As String)
        ' Like MsgSet, but the text is written straight into lblMain with EveNum = 2, people with
        ' Ref \ 16 = 9 are skipped instead of 10, and the turn rewrites the person's Ref itself
        ' within its group of four.
        If EStart() = True Then
            Dim h As Integer
            If PPlace.M > 0 Then
                For h = 0 To Map.GetPeopleLen() - 1
                    If PlaceStr = TwoHex(PPlace.M) & TwoHex(Map.GetPeople(h).Location.X) & TwoHex(Map.GetPeople(h).Location.Y) Then
                        If Map.GetPeople(h).Ref \ 16 <> 9 And FightBool = False Then
                            ' Ref 13 with Drc 2 gives 12 + 4 + 1 - 2 = 15; with Drc 1 it gives 12.
                            Map.SetPeople((Map.GetPeople(h).Ref \ 4) * 4 + (PPlace.Drc \ 2) * 4 + 1 - PPlace.Drc Mod 4, h)
                            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
                            frmMain.picMain.Refresh()
                        End If
                    End If
                Next h
            End If
            frmMain.lblMain.Text = Str
            EveNum = 2
            EveWait = EveCount + 1
        End If
    End Sub
    ''' <summary>
    ''' sellStep is static so the pass after each sale can set EveWait back to the step that opened
    ''' the sell screen, keeping the script paused on that step.
    ''' </summary>
    Public Sub OpenSell(ByVal ShopName As String)
        Static sellStep As Integer
        If Heroes.HItemLen > 0 Then
            If EStart() = True Then
                PageNum = 0
                mdlStatus.ShowSell(PageNum)
                EveWait = EveCount + 1
                sellStep = EveWait
            End If
            ' A pick on the sell screen (StaCount > 0, PChosenSta >= 0) is handled by the rerun
            ' that resumes after the screen step; PChosenSta + PageNum is the item's index in the
            ' bag.
            If StaCount > 0 And PChosenSta >= 0 Then
                If Item(Heroes.HItem(PChosenSta + PageNum).Index).Price = 0 Then
                    MsgSetB(ShopName & "の人「そのアイテムは売ることができません。」")
                Else
                    ' The buying price is half the item's Price, rounded down by Int, so 75
                    ' becomes 37.
                    PChooseB(ShopName & "の人「" & Item(Heroes.HItem(PChosenSta + PageNum).Index).Name & "ですね。このアイテムは、" & Int(Item(Heroes.HItem(PChosenSta + PageNum).Index).Price / 2) & "サニーで買い取ります。本当に売りますか？」", New String() {"はい", "いいえ"})
                    If GetPChosen() = 0 Then
                        MoneySet(Int(Item(Heroes.HItem(PChosenSta + PageNum).Index).Price / 2))
                        MsgSetB(ShopName & "の人「ありがとうございます。」")
                        EveRemoveItem(PChosenSta + PageNum)
                        If EStart() = True Then
                            ' If the page start now lies past the last item, as when the only item
                            ' on the last page was sold, the view moves back by one page of
                            ' SHOP_ITEM_NUM_MAX.
                            If PageNum > 0 And PageNum > Heroes.HItemLen - 1 Then
                                PageNum = PageNum - SHOP_ITEM_NUM_MAX
                            End If
                        End If
                    Else
                        MsgSetB(ShopName & "の人「それは残念です。他に売りたいアイテムはございませんか？」")
                    End If
                End If
            End If
            ' With the bag empty the event ends on a message; otherwise the screen is redrawn and
            ' the wait is set back to sellStep.
            If Heroes.HItemLen = 0 Then
                MsgSet(ShopName & "の人「現在アイテムを持っていないのでこれ以上売ることができません。」")
            ElseIf StaCount > 0 And PChosenSta >= 0 Then
                If EStart() = True Then
                    mdlStatus.ShowSell(PageNum)
                    EveWait = sellStep
                End If
            End If
        Else
            MsgSet(ShopName & "の人「現在アイテムを持っていないので売ることができません。」")
        End If
    End Sub
    Public Sub OpenShop(ByVal IndexS As Integer, ByVal ShopName As String)
        ' shopStep keeps the step that opened the shop, so every purchase returns the wait to it and
        ' the script stays paused on the shop.
        Static shopStep As Integer
        ' The first step shows shop IndexS and pauses. Each later rerun with a pick (ShopItemNum >
        ' 0, PChosenSta >= 0) prices ShopItem(PChosenSta): equipment kinds are sold one at a time
        ' after a yes or no, other kinds in lots of 1, 5 or 10.
        If EStart() = True Then
            ShopIndex = IndexS
            mdlStatus.ShowShop(ShopIndex)
            EveWait = EveCount + 1
            shopStep = EveWait
        End If
        If ShopItemNum > 0 And PChosenSta >= 0 Then
            Dim i As Integer
            Dim BuyNum As Integer = 0
            Select Case Item(ShopItem(PChosenSta)).Kind
                Case ITEMKIND.WEAPON, ITEMKIND.SHIELD, ITEMKIND.PROTECTOR, ITEMKIND.ACCESSORY1, ITEMKIND.ACCESSORY2
                    PChooseB(ShopName & "の人「" & Item(ShopItem(PChosenSta)).Name & "は1個" & Item(ShopItem(PChosenSta)).Price & "サニーです。パワーは、" & Item(ShopItem(PChosenSta)).Num & "です。買いますか？」" & Chr(13) & Chr(10) & "（所持金" & Heroes.HMoney & "サニー）", New String() {"はい", "いいえ"})
                    If GetPChosen() = 0 Then
                        BuyNum = 1
                    End If
                Case Else
                    PChooseB(ShopName & "の人「" & Item(ShopItem(PChosenSta)).Name & "は1個" & Item(ShopItem(PChosenSta)).Price & "サニーです。何個買いますか？」" & Chr(13) & Chr(10) & "（所持金" & Heroes.HMoney & "サニー）", New String() {"1個", "5個", "10個", "買わない"})
                    If GetPChosen() <= 2 Then
                        Select Case GetPChosen()
                            Case 0
                                BuyNum = 1
                            Case 1
                                BuyNum = 5
                            Case 2
                                BuyNum = 10
                        End Select
                    End If
            End Select
            If BuyNum > 0 Then
                ' The total is price times count, so a price of 30 for 10 pieces needs 300 in
                ' HMoney.
                If Heroes.HMoney < Item(ShopItem(PChosenSta)).Price * BuyNum Then
                    MsgSetB(ShopName & "の人「どうやらお金が足りないようですね。」")
                Else
                    MsgSetB(ShopName & "の人「ありがとうございます。」")
                    MoneySet(-Item(ShopItem(PChosenSta)).Price * BuyNum)
                    ' One EveAddItem step per piece, so a lot of 10 adds ten steps.
                    For i = 1 To BuyNum
                        If ShopItemNum > 0 Then
                            EveAddItem(ShopItem(PChosenSta))
                        End If
                    Next i
                End If
            End If
            ' Redraws the shop and returns the wait to shopStep, so the next pick is handled on
            ' the following rerun.
            If EStart() = True Then
                mdlStatus.ShowShop(ShopIndex)
                EveWait = shopStep
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as OpenShop, with its own static wait point shopStep.
    ''' </summary>
    Public Sub OpenShop_Enemy(ByVal IndexS As Integer, ByVal ShopName As String)
        Static shopStep As Integer
        If EStart() = True Then
            ShopIndex = IndexS
            mdlStatus.ShowShop(ShopIndex)
            EveWait = EveCount + 1
            shopStep = EveWait
        End If
        If ShopItemNum > 0 And PChosenSta >= 0 Then
            Dim i As Integer
            Dim BuyNum As Integer = 0
            Select Case Item(ShopItem(PChosenSta)).Kind
                Case ITEMKIND.WEAPON, ITEMKIND.SHIELD, ITEMKIND.PROTECTOR, ITEMKIND.ACCESSORY1, ITEMKIND.ACCESSORY2
                    PChooseB(ShopName & "の人「" & Item(ShopItem(PChosenSta)).Name & "ハ1個" & Item(ShopItem(PChosenSta)).Price & "サニーです。パワーは、" & Item(ShopItem(PChosenSta)).Num & "デス。買いマスカ？」" & Chr(13) & Chr(10) & "（所持金" & Heroes.HMoney & "サニー）", New String() {"はい", "いいえ"})
                    If GetPChosen() = 0 Then
                        BuyNum = 1
                    End If
                Case Else
                    PChooseB(ShopName & "の人「" & Item(ShopItem(PChosenSta)).Name & "ハ1個" & Item(ShopItem(PChosenSta)).Price & "サニーです。何個買いマスカ？」" & Chr(13) & Chr(10) & "（所持金" & Heroes.HMoney & "サニー）", New String() {"1個", "5個", "10個", "買わない"})
                    If GetPChosen() <= 2 Then
                        Select Case GetPChosen()
                            Case 0
                                BuyNum = 1
                            Case 1
                                BuyNum = 5
                            Case 2
                                BuyNum = 10
                        End Select
                    End If
            End Select
            If BuyNum > 0 Then
                If Heroes.HMoney < Item(ShopItem(PChosenSta)).Price * BuyNum Then
                    MsgSetB(ShopName & "の人「ドウやらお金が足りナイようデスネ。」")
                Else
                    MsgSetB(ShopName & "の人「ありがとうゴザイます。」")
                    MoneySet(-Item(ShopItem(PChosenSta)).Price * BuyNum)
                    For i = 1 To BuyNum
                        If ShopItemNum > 0 Then
                            EveAddItem(ShopItem(PChosenSta))
                        End If
                    Next i
                End If
            End If
            If EStart() = True Then
                mdlStatus.ShowShop(ShopIndex)
                EveWait = shopStep
            End If
        End If
    End Sub
    Public Sub EveSetVisible(ByVal Mode As Boolean)
        ' One step; Mode False hides the player, and the view is redrawn at once.
        If EStart() = True Then
            NPlayer = Not Mode
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub PChoose(ByVal Str As String, ByVal StrA() As String)
        ' Two steps follow: the prompt through MsgSet, then a step that pushes StrA as a menu and
        ' pauses. MsgSet's own pause points at the menu step, so the menu appears on the next
        ' rerun, and code after PChoose acts on the rerun after that. When this prompt is the
        ' resume point, the wait is cleared here rather than inside MsgSet's EStart, so the
        ' NMsgErs line below sees EveWait = 0.
        If EveWait = EveCount + 1 And EveAgain = True Then
            EveWait = 0
            EveAgain = False
        End If
        If EveWait = 0 Then
            NMsgErs = True
        End If
        MsgSet(Str)
        If EStart() = True Then
            MenuSet(StrA)
            EveWait = EveCount + 1
        End If
    End Sub
    Public Sub PChooseB(ByVal Str As String, ByVal StrA() As String)
        ' Same as PChoose, but the prompt goes through MsgSetB and appears in lblMain at once.
        If EveWait = EveCount + 1 And EveAgain = True Then
            EveWait = 0
            EveAgain = False
        End If
        If EveWait = 0 Then
            NMsgErs = True
        End If
        MsgSetB(Str)
        If EStart() = True Then
            MenuSet(StrA)
            EveWait = EveCount + 1
        End If
    End Sub
    Public Sub PSound(ByVal DataStr As String)
        ' Not a step: EStart is never called. The sound plays only while SetWaveBool has turned
        ' sound on; the resource name is built from the assembly name and the lowercased DataStr,
        ' so "Door" becomes "<assembly>.w_door.wav", and the bytes are played from memory with
        ' SND_MEMORY.
        If SoundBool = True Then
            Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim waveB() As Byte
            Dim assname As String = ass.GetName().Name + ".w_" + DataStr.ToLower() + ".wav"
            Dim st As System.IO.Stream = ass.GetManifestResourceStream(assname)
            ' The bound is inclusive, so the buffer is Length + 1 bytes and its last byte stays 0.
            ReDim waveB(st.Length)
            st.Read(waveB, 0, waveB.Length)
            st.Close()
            PlaySound(waveB, IntPtr.Zero, PlaySoundFlags.SND_MEMORY)
        End If
    End Sub
    Public Sub EveRefreshMap()
        If EStart() = True Then
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub EveRemoveHero(ByVal index As Integer)
        If EStart() = True Then
            RemoveHero(index)
        End If
    End Sub
    Public Sub EveRemoveItem(ByVal IndexH As Integer)
        If EStart() = True Then
            Heroes.RemoveItem(IndexH)
        End If
    End Sub
    '座標範囲外に出たら
    Public Sub RetOver()
        ' Brings the player back inside the map, X first and then Y, each through a NONE move: X =
        ' Width on a 20-wide map becomes 19. A last step then redraws the view.
        If PPlace.X < 0 Then
            MapMove(EMANI.NONE, PPlace.M, 0, PPlace.Y)
        ElseIf PPlace.X >= Map.MapSize.Width Then
            MapMove(EMANI.NONE, PPlace.M, Map.MapSize.Width - 1, PPlace.Y)
        Else
            EStart()
        End If
        If PPlace.Y < 0 Then
            MapMove(EMANI.NONE, PPlace.M, PPlace.X, 0)
        ElseIf PPlace.Y >= Map.MapSize.Height Then
            MapMove(EMANI.NONE, PPlace.M, PPlace.X, Map.MapSize.Height - 1)
        Else
            EStart()
        End If
        If EStart() = True Then
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub RLeaveChara(ByVal LNum As Integer)
        Dim j As Integer
        ' Removes heroes 3, 2 and 1 in that order, one step each, keeping only hero 0, and then
        ' redraws frame 0 in a fourth step; going downwards keeps the lower indices that are still
        ' to be removed in their places.
        For j = 3 To 1 Step -1
            EveRemoveHero(j)
        Next j
        If EStart() = True Then
            heroespanel.ShowAll(0)
        End If
    End Sub
    'メニューを表示する
    Public Sub ShowMenu()
        Dim i As Integer
        Dim j As Integer
        Dim FrameP As Panel
        Dim LabelP As Label
        ' Only the first two levels have frames: level 0 in fraMenu at left 0 and level 1 in
        ' fraMenuS at left 96, and a frame without a level is hidden. Each frame is MItemNum × 16
        ' pixels tall and hangs up from the level's Bottom, so 4 items with Bottom 288 give a
        ' height of 64 and a top of 224.
        For j = 0 To 1
            If j = 0 Then
                FrameP = frmMain.fraMenu
            Else
                FrameP = frmMain.fraMenuS
            End If
            If j < MnuNum Then
                If j = 0 Then
                    frmMain.fraMenu.Height = Mnu(j).MItemNum * 16
                    frmMain.fraMenu.Top = Mnu(j).Bottom - frmMain.fraMenu.Height
                    frmMain.fraMenu.Left = 0
                Else
                    frmMain.fraMenuS.Height = Mnu(j).MItemNum * 16
                    frmMain.fraMenuS.Top = Mnu(j).Bottom - frmMain.fraMenuS.Height
                    frmMain.fraMenuS.Left = 96
                End If
                MenuLabel(j)
                Dim iMax As Integer
                If j = 0 Then
                    iMax = frmMain.lblMenu.GetUpperBound(0)
                Else
                    iMax = frmMain.lblMenuS.GetUpperBound(0)
                End If
                For i = 0 To iMax
                    If j = 0 Then
                        LabelP = frmMain.lblMenu(i)
                    Else
                        LabelP = frmMain.lblMenuS(i)
                    End If
                    If i < Mnu(j).MItemNum Then
                        LabelP.Text = Mnu(j).MItem(i)
                        LabelP.Visible = True
                        ' Only the chosen row of the top level is highlighted, so with three or
                        ' more levels open no row in these two frames is highlighted.
                        If i = MChosen(j) And j = MnuNum - 1 Then
                            LabelP.BackColor = System.Drawing.ColorTranslator.FromWin32(ChosenColor)
                            LabelP.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255)
                        Else
                            LabelP.BackColor = System.Drawing.ColorTranslator.FromWin32(NotChosenColor)
                            LabelP.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0)
                        End If
                    Else
                        LabelP.Visible = False
                    End If
                    LabelP = Nothing
                Next i
                FrameP.Visible = True
            Else
                FrameP.Visible = False
            End If
            FrameP = Nothing
        Next j
    End Sub
    Public Sub EveSetStatus(ByVal indexC As Integer, ByVal sk As StatusInfo.STATUSKIND, ByVal num As Integer)
        ' One step; the HP and MP display of that hero is refreshed right after the change.
        If EStart() Then
            Heroes.Hero(indexC).SetStatus(sk, num)
            heroespanel.ShowHPMP(indexC)
        End If
    End Sub
    Public Sub EveAddStatus(ByVal indexC As Integer, ByVal sk As StatusInfo.STATUSKIND, ByVal num As Integer)
        If EStart() Then
            Heroes.Hero(indexC).AddStatus(sk, num)
            heroespanel.ShowHPMP(indexC)
        End If
    End Sub
    Public Sub EveSetStatusAll(ByVal sk As StatusInfo.STATUSKIND, ByVal num As Integer)
        ' One step per hero.
        For j As Integer = 0 To Heroes.HeroLen - 1
            EveSetStatus(j, sk, num)
        Next j
    End Sub
    Public Sub SwitchEvent(ByVal switchBnum As Integer)
        ' Both state messages are single MsgSet steps, so flipping the flag at the end does not
        ' shift the step count. Choice 0 prints a message and flips SwitchB in a step of its own,
        ' which also rewrites the map from the switches.
        If SwitchB(switchBnum) = True Then
            MsgSet("スイッチが押されている。")
        Else
            MsgSet("スイッチがある。")
        End If
        PChoose("押しますか？", New String() {"押す", "押さない"})
        If GetPChosen() = 0 Then
            MsgSet("スイッチを押した。何かが動く音がした。")
            SwitchSetB(switchBnum, Not (SwitchB(switchBnum)))
        End If
    End Sub
    Public Sub SwitchSet(ByVal SwitchNum As Integer, ByVal Num As Integer)
        ' VB's And evaluates both sides, so EStart always runs and the step is counted even for an
        ' out-of-range Num such as 300, which changes nothing. A valid value rewrites the map of
        ' PPlace.M from the switches and redraws the view.
        If EStart() = True And Num >= 0 And Num < 256 Then
            Switch(SwitchNum) = Num
            mapdat.RewriteMapInfoBySwitch(PPlace.M)
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub SwitchSetB(ByVal SwitchNum As Integer, ByVal Bool As Boolean)
        ' One step; as with SwitchSet, the current map is rewritten from the switches and redrawn.
        If EStart() = True Then
            SwitchB(SwitchNum) = Bool
            mapdat.RewriteMapInfoBySwitch(PPlace.M)
            ShowMap(PPlace.X, PPlace.Y, StepNum + 1)
            frmMain.picMain.Refresh()
        End If
    End Sub
    Public Sub SetMidiBool(ByVal ibool As Boolean)
        ' Stores the flag and enables or disables .mid playback in mci to match.
        MidiBool = ibool
        mci.SetExtensionEnabled(".mid", ibool)
    End Sub
    Public Sub SetWaveBool(ByVal ibool As Boolean)
        SoundBool = ibool
    End Sub
    Public Function TwoHex(ByVal Num As Byte) As String
        Dim Str As String
        ' Two uppercase hex digits: 10 gives "0A" and 255 gives "FF"; a Byte never needs more.
        Str = Hex(Num)
        If Len(Str) = 1 Then
            Str = "0" & Str
        End If
        TwoHex = Str
    End Function
    '16進数変換
    Public Function UnHex(ByVal Str As String) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        ' Reads only the first two characters as a hex number, so "1F" gives 1 × 16 + 15 = 31.
        ' Letters must be uppercase A–F, because every other character goes through CInt;
        ' lowercase letters or a string shorter than two characters raise an exception there.
        For i = 1 To 2
            Select Case Mid(Str, i, 1)
                Case "A"
                    j = 10
                Case "B"
                    j = 11
                Case "C"
                    j = 12
                Case "D"
                    j = 13
                Case "E"
                    j = 14
                Case "F"
                    j = 15
                Case Else
                    j = CInt(Mid(Str, i, 1))
            End Select
            k = k + j * 16 ^ (2 - i)
        Next i
        Return k
    End Function
End Module
End Namespace
