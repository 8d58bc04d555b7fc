' Runs turn-based battles: builds the enemy party from a party number, places and draws every
' fighter, gathers hero commands through menus, picks enemy and confused actions, orders turns by
' speed, then resolves movement, items, spells, damage, deaths and the win, loss or escape. Heroes
' live in FChara and enemies in FEnemy, and most routines reach both through one combined index:
' heroes come first and enemies are offset by Heroes.HeroLen. Nearly every step is guarded by
' EStart(), and branches that do nothing still call it or add to EveCount. Damage moves through
' each fighter's Damage record: FItemMagic and FDamage fill it, and CheckDamage applies it against
' DmgKind.
Imports System.Math
Imports Rpg.mdlMain
Imports Rpg.mdlStatus
Imports Rpg.mdlEvent

Namespace Rpg
Module mdlFight

#Region "Const"

    ''' <summary>
    ''' This is the size of the slot array that EParty fills. Parties 11 and 27 use all 14 slots,
    ''' and when no slot is left at -1 the enemy count falls back to this value.
    ''' </summary>
    Public Const FIGHT_ENEMY_NUM_MAX As Integer = 14
    ''' <summary>
    ''' FDmgAni rolls Int(Rnd() * PARAM_CRITICAL) and marks a critical hit only on 0, so an attack
    ''' is critical once in 20 on average. FDamage then doubles the base damage and skips its own
    ''' 1-in-20 miss roll.
    ''' </summary>
    Public Const PARAM_CRITICAL As Integer = 20

#End Region

#Region "Var."

    ''' <summary>
    ''' StartFight sets this to FIGHTING and EndFight sets it to the final outcome. FCharaLoad reads
    ''' ESCAPED to draw every hero with the running-away sprite column.
    ''' </summary>
    Public FightResult As FIGHT_RESULT

    Public Enum FIGHT_RESULT As Integer
        FIGHTING = 0
        WON = 1
        LOST = 2
        ESCAPED = 3
    End Enum

#End Region

#Region "UI"

    ''' <summary>
    ''' 戦闘用パーティーメンバーの表示を作る
    ''' </summary>
    ''' <param name="Mode">キャンセル表示</param>
    ''' <returns>表示文字列</returns>
    ''' <remarks></remarks>
    Public Function ArrayChara(ByVal Mode As Boolean) As String()
        Dim i As Integer

        ' With Mode True the array has one extra slot, the cancel entry, at index HeroLen, so
        ' callers treat any chosen index of HeroLen or more as cancel. For example, three heroes
        ' give names at 0 to 2 and cancel at 3.
        If Mode Then
            '引き数代入
            Dim ArrayCharaD(Heroes.HeroLen) As String
            ArrayCharaD(Heroes.HeroLen) = "キャンセル"

            'キャラクター名を読込
            For i = 0 To Heroes.HeroLen - 1
                ArrayCharaD(i) = Heroes.Hero(i).Name
            Next i
            '返す
            ArrayChara = ArrayCharaD
        Else
            '引き数代入
            Dim ArrayCharaD(Heroes.HeroLen - 1) As String

            'キャラクター名を読込
            For i = 0 To Heroes.HeroLen - 1
                ArrayCharaD(i) = Heroes.Hero(i).Name
            Next i
            '返す
            ArrayChara = ArrayCharaD
        End If
    End Function

    ''' <summary>
    ''' 戦闘中敵達の表示を作る
    ''' </summary>
    ''' <param name="Mode">キャンセル表示</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArrayEnemy(ByVal Mode As Boolean) As String()
        Dim ArrayEnemyD As String()
        Dim CountN As Integer

        ' Only living enemies are listed, so once one dies the menu positions no longer line up
        ' with FEnemy indices, and GetChosenEnemy converts a position back. For example, if
        ' FEnemy(0) is dead, the list starts with FEnemy(1)'s name at position 0.
        For i As Integer = 0 To FEnemyNum - 1
            If FEnemy(i).Death = False Then
                ReDim Preserve ArrayEnemyD(CountN)
                ArrayEnemyD(CountN) = Enemy(FEnemy(i).Ref).Name
                CountN += 1
            End If
        Next i
        ' Cancel goes after the living names, so its index equals the count of living enemies.
        ' With Mode False and no living enemy, ArrayEnemyD is never allocated and Nothing is
        ' returned.
        If Mode Then
            ReDim Preserve ArrayEnemyD(CountN)
            ArrayEnemyD(CountN) = "キャンセル"
        End If

        Return ArrayEnemyD
    End Function

    ''' <summary>
    ''' 残っている敵をメニューに表示する
    ''' </summary>
    ''' <param name="Mode">キャンセル表示</param>
    Public Sub ShowRestEnemy(ByVal Mode As Boolean)
        If Mode Then
            MenuSet(ArrayEnemy(True))
        Else
            MenuSet(ArrayEnemy(False))
        End If
    End Sub

    ''' <summary>
    ''' アイテムの使い道の選択
    ''' </summary>
    ''' <param name="IndexI"></param>
    ''' <remarks></remarks>
    Public Sub FItemEvent(ByVal IndexI As Integer)
        ' Heroes are offered with a trailing cancel entry at index HeroLen. The item kind and the
        ' item stored by SetAction both come from bag slot EveItem, and the action is recorded for
        ' the hero held in TurnIndex, which StartTurn sets.
        Dim ArrayCharaD As String() = ArrayChara(True)
        EveCount = 0

        Dim EveLoop As Boolean
        Select Case Item(Heroes.HItem(EveItem).Index).Kind
            Case ITEMKIND.RECOVER_HP 'HP回復
                PChoose("誰を回復させますか？", ArrayCharaD)
                ' A chosen index below HeroLen is a hero name. The cancel index HeroLen fails the
                ' test and sets EveLoop, which sends the player back to the command menu further
                ' down.
                If GetPChosen() < Heroes.HeroLen Then
                    'アイテムを使う
                    SetAction(TurnIndex, Heroes.HItem(EveItem).Index, FightInfo.FIGHT_ACT.UseItem, GetPChosen)
                Else
                    EveLoop = True
                End If
            Case ITEMKIND.RECOVER_SP 'MP回復
                PChoose("誰を回復させますか？", ArrayCharaD)
                If GetPChosen() < Heroes.HeroLen Then
                    'アイテムを使う
                    SetAction(TurnIndex, Heroes.HItem(EveItem).Index, FightInfo.FIGHT_ACT.UseItem, GetPChosen)
                Else
                    EveLoop = True
                End If
            Case 8 '状態異常回復
                PChoose("誰を回復させますか？", ArrayCharaD)
                If GetPChosen() < Heroes.HeroLen Then
                    'アイテムを使う
                    SetAction(TurnIndex, Heroes.HItem(EveItem).Index, FightInfo.FIGHT_ACT.UseItem, GetPChosen)
                Else
                    EveLoop = True
                End If
            ' Items of any other kind cannot be used here, so a message is shown and the flow
            ' takes the same path as cancel.
            Case Else
                MsgSet("このアイテムは戦闘中は使えません。")
                EveLoop = True
        End Select

        '「キャンセル」を選んだとき
        If EveLoop Then
            ' On cancel, during the EStart step, the top-level command entry MChosen(0) is
            ' repainted with ChosenColor and white text and FraMode is set, which returns the hero
            ' to the command menu.
            If EStart() Then
                frmMain.lblMenu(MChosen(0)).BackColor = ColorTranslator.FromWin32(ChosenColor)
                frmMain.lblMenu(MChosen(0)).ForeColor = Color.FromArgb(255, 255, 255)
                FraMode = True
            End If
        End If

        '↓再実行時↓
        If EveAgain = True Then
            '↓１回目の実行抑止↓
            EveAgain = False
            ' EveAgain is set True at the end of the block below. On the following call it is
            ' cleared and EveWait is forced to 0, which lets that block run again.
            EveWait = 0
        End If

        If EveWait = 0 Then
            '選んだ後の再実行用
            If EveLoop Then
                ' On cancel, EveWait is placed one step before EveWait2 and ActIndexNum is
                ' lowered, so the same hero's ActIndex slot is filled again when the turn runs
                ' through. Otherwise EveWait resumes at EveWait2.
                EveWait = EveWait2 - 1
                ActIndexNum -= 1
            Else
                EveWait = EveWait2
            End If
            EveLoop = False
            'イベント終了後の初期化処理
            EveWait2 = 0
            '設定変更
            EveMode = 2
            ' The whole turn sequence is re-entered through SFight, which calls StartTurn again;
            ' the EStart checks in those routines decide which steps act this time.
            EveAgain = True
            SFight()
        End If
    End Sub

    ''' <summary>
    ''' 魔法の使い道
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FMagicEvent(ByVal IndexP As Integer, ByVal IndexM As Integer)
        Dim ArrayCharaD As String() = ArrayChara(True)
        Dim ArrayEnemyD As String() = ArrayEnemy(True)
        Dim Decided As Boolean = True
        EveCount = 0

        ' MP is checked against the spell in slot EveMagic of the caster IndexP. When it falls
        ' short, Decided is False and the cancel path below restores the command menu.
        If Heroes.Hero(IndexP).MP < Magic(Heroes.Hero(IndexP).HMagic(EveMagic)).UseMP Then
            'MP不足
            MsgSet("MPが足りません。")

            '「キャンセル」を選んだとき
            Decided = False
        Else
            Dim AskStr As String = ""
            Dim CEnemy As Boolean = False
            Dim CConf As Boolean = True
            Dim ArrayChoose As String()
            'キャラクターを選択
            Select Case Magic(Heroes.Hero(IndexP).HMagic(EveMagic)).Kind
                ' CEnemy decides whether the target list holds the living enemies or the heroes.
                ' Attack and lowering spells aim at enemies, while recovery and raising spells aim
                ' at the party.
                Case EMAGICKIND.ATK_FIRE, EMAGICKIND.ATK_ICE, EMAGICKIND.ATK_THUNDER, EMAGICKIND.ATK_WIND '攻撃魔法
                    AskStr = "誰を攻撃しますか？"
                    CEnemy = True
                Case EMAGICKIND.RECOVER 'HP回復魔法
                    AskStr = "誰を回復させますか？"
                    CEnemy = False
                Case EMAGICKIND.STA_POISON, EMAGICKIND.STA_PARALYSIS, EMAGICKIND.STA_CONFUSION, EMAGICKIND.STA_STOP, EMAGICKIND.STA_DEATH, _
                     EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF '状態異常系魔法
                    AskStr = "誰に魔法をかけますか？"
                    CEnemy = True
                Case EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF '能力アップ系魔法
                    AskStr = "誰に魔法をかけますか？"
                    CEnemy = False
                ' An escape spell needs no target. It records an Escape action with target 0 at
                ' once, and CConf False skips the selection dialog while Decided stays True.
                Case EMAGICKIND.ESCAPE '逃げる魔法
                    CConf = False
                    SetAction(IndexP, Heroes.Hero(IndexP).HMagic(IndexM), FightInfo.FIGHT_ACT.Escape, 0)
                ' These kinds are refused in battle: no dialog is shown, and Decided False takes
                ' the cancel path.
                Case EMAGICKIND.TELEPORT, EMAGICKIND.OTHER 'DQ4市/洞窟からの脱出魔法
                    MsgSet("この魔法は戦闘中は使えません。")
                    CConf = False
                    Decided = False
            End Select

            If CConf Then
                If CEnemy Then
                    ' The window is widened for enemy names before the list is shown; hero lists
                    ' keep the current width.
                    MenuWidthSet(128, True)
                    ArrayChoose = ArrayEnemyD
                Else
                    ArrayChoose = ArrayCharaD
                End If
                ' Mode 0 spells pick one target from the list. Any other Mode hits a whole side,
                ' so the dialog offers only the all-targets entry and cancel.
                If Magic(Heroes.Hero(IndexP).HMagic(EveMagic)).Mode = 0 Then
                    PChoose(AskStr, ArrayChoose)
                Else
                    PChoose(AskStr, New String() {"全員", "キャンセル"})
                End If

                'キャラクターを決定
                If GetPChosen() < UBound(ArrayChoose) Then
                    If Magic(Heroes.Hero(IndexP).HMagic(EveMagic)).Mode = 0 Then
                        If CEnemy Then
                            ' The menu position is turned into an FEnemy index and then into the
                            ' combined fighter index by adding HeroLen. For example, with three
                            ' heroes and FEnemy(0) dead, menu position 0 is FEnemy(1), stored as
                            ' 4.
                            SetAction(IndexP, Heroes.Hero(IndexP).HMagic(IndexM), FightInfo.FIGHT_ACT.UseMagic, GetChosenEnemy(GetPChosen) + Heroes.HeroLen)
                        Else
                            SetAction(IndexP, Heroes.Hero(IndexP).HMagic(IndexM), FightInfo.FIGHT_ACT.UseMagic, GetPChosen)
                        End If
                    Else
                        If GetPChosen() = 0 Then
                            If CEnemy Then
                                ' A whole-side spell stores the first index of that side: HeroLen
                                ' for enemies or 0 for heroes. FItemMagic uses this Obj only to
                                ' pick the side, and uses Mode 1 to hit everyone on it.
                                SetAction(IndexP, Heroes.Hero(IndexP).HMagic(IndexM), FightInfo.FIGHT_ACT.UseMagic, Heroes.HeroLen)
                            Else
                                SetAction(IndexP, Heroes.Hero(IndexP).HMagic(IndexM), FightInfo.FIGHT_ACT.UseMagic, 0)
                            End If
                        Else '「キャンセル」を選んだとき
                            Decided = False
                        End If
                    End If
                Else '「キャンセル」を選んだとき
                    Decided = False
                End If
            End If
        End If

        If Decided = False Then
            If EStart() Then
                frmMain.lblMenu(MChosen(0)).BackColor = ColorTranslator.FromWin32(ChosenColor)
                frmMain.lblMenu(MChosen(0)).ForeColor = Color.FromArgb(255, 255, 255)
                FraMode = True
            End If
        End If

        '↓再実行時↓
        If EveAgain = True Then
            '↓１回目の実行抑止↓
            EveAgain = False
            EveWait = 0
        End If

        If EveWait = 0 Then
            '選んだ後の再実行用
            If Decided = False Then
                ' This is the same replay rule as in FItemEvent: a cancelled choice moves EveWait
                ' back one step and frees the hero's ActIndex slot.
                EveWait = EveWait2 - 1
                ActIndexNum -= 1
            Else
                EveWait = EveWait2
            End If
            Decided = True
            'イベント終了後の初期化処理
            EveWait2 = 0
            '設定変更
            EveMode = 2
            EveAgain = True
            SFight()
        End If
    End Sub

#End Region

#Region "Think"

    ''' <summary>
    ''' 混乱した味方の行動を決める
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub CharaConfThink(ByVal Index As Integer)
        ' A confused hero attacks by default. One time in four it tries a random battle spell,
        ' which is kept only when GetRandomFightMagic returns 0 or more. MP is not checked here,
        ' and FItemMagic subtracts UseMP later.
        FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.Attack
        Dim MagicI As Integer
        If Int(Rnd() * 4) = 0 Then
            MagicI = Heroes.Hero(Index).GetRandomFightMagic()
            If MagicI >= 0 Then
                FightChara(Index).Action.Index = MagicI
                FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.UseMagic
            End If
        End If
        ' RndObj(2) draws from every living fighter on both sides, so the confused hero may hit a
        ' friend or itself. An attack on itself skips the approach move in FFight.
        FightChara(Index).Action.Obj = RndObj(2)
    End Sub

    ''' <summary>
    ''' 敵の行動を決める
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub ComThink(ByVal Index As Integer)
        FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.Attack
        ' Enemies are stored in FEnemy at Index - HeroLen. Their spell is drawn from the enemy
        ' data by the enemy's Ref, and a negative result means no spell.
        Dim MagicI As Integer = enemydat.GetRandomFightMagic(FEnemy(Index - Heroes.HeroLen).Ref)
        Dim ToFriend As Boolean
        If MagicI >= 0 Then
            Select Case Magic(MagicI).Kind
                ' Recovery and raising spells are aimed at the enemy's own side; every other spell
                ' kind goes at the heroes.
                Case EMAGICKIND.RECOVER, EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF '味方にかける魔法
                    ToFriend = True
            End Select
            ' The spell replaces the default attack only when this enemy has at least UseMP points
            ' left; otherwise the enemy attacks.
            If FEnemy(Index - Heroes.HeroLen).MP >= Magic(MagicI).UseMP Then
                FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.UseMagic
                FightChara(Index).Action.Index = MagicI
            End If
        End If

        If FEnemy(Index - Heroes.HeroLen).Confusion Then
            FightChara(Index).Action.Obj = RndObj(2)
        Else
            ' RndObj(1) draws from living enemies, which is the caster's own side, and RndObj(0)
            ' draws from living heroes. The confusion case above overrides both and draws from
            ' everyone.
            If FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.UseMagic And ToFriend Then
                FightChara(Index).Action.Obj = RndObj(1)
            Else
                FightChara(Index).Action.Obj = RndObj(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 生きているキャラクターからランダムに対象を選ぶ
    ''' </summary>
    ''' <param name="RE">0:味方 1:敵 2:全員</param>
    Public Function RndObj(ByVal RE As Integer) As Object
        Dim ObjList() As Integer
        Dim CountN As Integer
        Dim LastI As Integer
        Dim i As Integer
        Dim FirstI As Integer

        ' RE selects a slice of the combined index: 0 for heroes only, 1 for enemies only, 2 for
        ' all fighters. For example, with three heroes and two enemies, RE 1 scans indices 3 to 4.
        Select Case RE
            Case 0
                FirstI = 0
                LastI = Heroes.HeroLen - 1
            Case 1
                FirstI = Heroes.HeroLen
                LastI = Heroes.HeroLen + FEnemyNum - 1
            Case 2
                FirstI = 0
                LastI = Heroes.HeroLen + FEnemyNum - 1
        End Select

        For i = FirstI To LastI
            If Not FightChara(i).Death Then
                ReDim Preserve ObjList(CountN)
                ObjList(CountN) = i
                CountN += 1
            End If
        Next i

        ' Every living fighter in the slice has the same chance. The returned value is a combined
        ' index, not an FEnemy index.
        Return ObjList(Int(Rnd() * CountN))
    End Function

    ''' <summary>
    ''' 選択肢の番号から生きている敵の番号を得る
    ''' </summary>
    ''' <param name="Index">選択肢の番号</param>
    Public Function GetChosenEnemy(ByVal Index As Integer) As Object
        Dim CountN As Integer
        Dim ReturnV As Object

        ' Index counts living enemies from 0, in the same order ArrayEnemy lists them, and the
        ' FEnemy index of the match is returned. With no match the Object result stays Nothing.
        For i As Integer = 0 To FEnemyNum - 1
            If FEnemy(i).Death = False Then
                CountN += 1
                If CountN - 1 = Index Then
                    ReturnV = i
                    Exit For
                End If
            End If
        Next i

        Return ReturnV
    End Function

#End Region

#Region "Start"

    ''' <summary>
    ''' 敵パーティーを作る
    ''' </summary>
    ''' <param name="Num">パーティー番号</param>
    ''' <param name="RndBool">並びを混ぜる</param>
    Public Sub EParty(ByVal Num As Integer, ByVal RndBool As Boolean)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim tmp As Integer
        Dim EnemyI() As Integer
        Dim MaxN As Integer = FIGHT_ENEMY_NUM_MAX

        ' Every slot starts at -1, which marks it empty. The count below is the position of the
        ' first -1, so each party case fills slots from 0 without gaps.
        ReDim EnemyI(MaxN - 1)
        For i = 0 To MaxN - 1
            EnemyI(i) = -1
        Next i

        ' Each party number fills slots with enemy Ref indices, either fixed or drawn as Int(Rnd()
        ' * n) + base, which gives n equally likely values from base upward. A number with no case
        ' leaves slot 0 empty and gives zero enemies.
        Select Case Num
            Case 1
                EnemyI(0) = Int(Rnd() * 4)
                EnemyI(1) = Int(Rnd() * 4)
            Case 2
                EnemyI(0) = Int(Rnd() * 2) + 4
                EnemyI(1) = Int(Rnd() * 6)
                ' Int(Rnd() * 6) gives 0 to 5, and (v \ 4) * 4 + v Mod 2 maps 0, 1, 2, 3, 4, 5 to
                ' 0, 1, 0, 1, 4, 5. So refs 0 and 1 each come up two times in six, and refs 4 and
                ' 5 once in six.
                EnemyI(1) = (EnemyI(1) \ 4) * 4 + EnemyI(1) Mod 2
            Case 3
                EnemyI(0) = 6
            Case 4
                EnemyI(0) = 4
                EnemyI(1) = 7
                EnemyI(2) = 5
            Case 5
                EnemyI(0) = Int(Rnd() * 2) + 8
                EnemyI(1) = Int(Rnd() * 2) + 8
            Case 6
                EnemyI(0) = Int(Rnd() * 4) + 10
                EnemyI(1) = Int(Rnd() * 4) + 10
            Case 7
                EnemyI(0) = 7
                EnemyI(1) = 7
                EnemyI(2) = 7
            Case 8
                EnemyI(0) = Int(Rnd() * 2) + 14
                EnemyI(1) = Int(Rnd() * 2) + 14
            Case 9
                EnemyI(0) = 16
            Case 10
                EnemyI(0) = Int(Rnd() * 3) + 17
                EnemyI(1) = Int(Rnd() * 3) + 17
            Case 11
                EnemyI(0) = 0
                EnemyI(1) = 1
                EnemyI(2) = 2
                EnemyI(3) = 3
                EnemyI(4) = 4
                EnemyI(5) = 5
                EnemyI(6) = 8
                EnemyI(7) = 9
                EnemyI(8) = 10
                EnemyI(9) = 11
                EnemyI(10) = 12
                EnemyI(11) = 13
                EnemyI(12) = 14
                EnemyI(13) = 15
            Case 12
                EnemyI(0) = 20
            Case 13
                EnemyI(0) = Int(Rnd() * 6) + 17
                ' This draws 17 to 22 and replaces 20 with 21 or 22, so ref 20 never appears here
                ' and 21 and 22 are more likely than 17 to 19.
                If EnemyI(0) = 20 Then EnemyI(0) = Int(Rnd() * 2) + 21
                EnemyI(1) = Int(Rnd() * 6) + 17
                If EnemyI(1) = 20 Then EnemyI(1) = Int(Rnd() * 2) + 21
            Case 14
                EnemyI(0) = 23
            Case 15
                EnemyI(0) = Int(Rnd() * 4) + 24
                EnemyI(1) = Int(Rnd() * 4) + 24
            Case 16
                EnemyI(0) = 28
                EnemyI(1) = Int(Rnd() * 4) + 24
                EnemyI(2) = 28
                ' Shuffling is switched off so ref 28 stays at both ends with the random enemy
                ' between them; party 25 does the same.
                RndBool = False
            Case 17
                EnemyI(0) = 26
                EnemyI(1) = 26
                EnemyI(2) = 26
                EnemyI(3) = 26
                EnemyI(4) = 26
                EnemyI(5) = 26
            Case 18
                EnemyI(0) = Int(Rnd() * 4) + 26
                ' This draws 26 to 29 and shifts 28 and 29 up by one, giving 26, 27, 29 or 30 with
                ' equal chance and never ref 28.
                If EnemyI(0) >= 28 Then EnemyI(0) = EnemyI(0) + 1
                EnemyI(1) = Int(Rnd() * 4) + 26
                If EnemyI(1) >= 28 Then EnemyI(1) = EnemyI(1) + 1
            Case 19
                EnemyI(0) = 31
            Case 20
                EnemyI(0) = Int(Rnd() * 4) + 32
                EnemyI(1) = Int(Rnd() * 4) + 32
            Case 21
                EnemyI(0) = Int(Rnd() * 3) + 35
                EnemyI(1) = Int(Rnd() * 3) + 35
            Case 22
                EnemyI(0) = 35
                EnemyI(1) = 38
                EnemyI(2) = 35
            Case 23
                EnemyI(0) = 39
                EnemyI(1) = 39
                EnemyI(2) = 39
                EnemyI(3) = 39
                EnemyI(4) = 39
                EnemyI(5) = 39
                EnemyI(6) = 39
                EnemyI(7) = 39
            Case 24
                EnemyI(0) = Int(Rnd() * 2) + 40
                EnemyI(1) = Int(Rnd() * 2) + 40
            Case 25
                EnemyI(0) = Int(Rnd() * 2) + 40
                EnemyI(1) = Int(Rnd() * 2) + 42
                EnemyI(2) = Int(Rnd() * 2) + 40
                RndBool = False
            Case 26
                EnemyI(0) = 44
                EnemyI(1) = 44
            Case 27
                EnemyI(0) = 17
                EnemyI(1) = 18
                EnemyI(2) = 19
                EnemyI(3) = 21
                EnemyI(4) = 22
                EnemyI(5) = 24
                EnemyI(6) = 25
                EnemyI(7) = 29
                EnemyI(8) = 30
                EnemyI(9) = 32
                EnemyI(10) = 33
                EnemyI(11) = 34
                EnemyI(12) = 36
                EnemyI(13) = 37
            Case 28
                EnemyI(0) = 45
            Case 29
                EnemyI(0) = 49
                EnemyI(1) = 50
            Case 30
                EnemyI(0) = 49
                EnemyI(1) = 51
            Case 31
                EnemyI(0) = 49
                EnemyI(1) = 52
            Case 32
                EnemyI(0) = 50
                EnemyI(1) = 51
            Case 33
                EnemyI(0) = 50
                EnemyI(1) = 52
            Case 34
                EnemyI(0) = 51
                EnemyI(1) = 52
            Case 35
                EnemyI(0) = Int(Rnd() * 2) + 42
                EnemyI(1) = Int(Rnd() * 2) + 42
                EnemyI(2) = Int(Rnd() * 2) + 42
                EnemyI(3) = Int(Rnd() * 2) + 42
            Case 36
                EnemyI(0) = 46
                EnemyI(1) = 47
            Case 37
                EnemyI(0) = 48
            Case 38
                EnemyI(0) = 53
            Case 39
                EnemyI(0) = 39
            Case 40
                EnemyI(0) = 54
            Case 41
                EnemyI(0) = Int(Rnd() * 2) + 55
                EnemyI(1) = Int(Rnd() * 2) + 55
            Case 42
                EnemyI(0) = Int(Rnd() * 4) + 55
                EnemyI(1) = Int(Rnd() * 4) + 55
            Case 43
                EnemyI(0) = Int(Rnd() * 4) + 55
                EnemyI(1) = Int(Rnd() * 4) + 55
                EnemyI(2) = Int(Rnd() * 4) + 55
            Case 44
                EnemyI(0) = 59
            Case 45
                EnemyI(0) = 58
                EnemyI(1) = 59
                EnemyI(2) = 58
        End Select

        '敵の数を数える
        For i = 0 To MaxN - 1
            ' FEnemyNum becomes the index of the first empty slot. For example, party 4 fills
            ' slots 0 to 2 and slot 3 is -1, so there are three enemies. If the last slot is
            ' reached still filled, all MaxN slots are used.
            If EnemyI(i) < 0 Then
                FEnemyNum = i
                Exit For
            End If
            If i = MaxN - 1 Then FEnemyNum = MaxN
        Next i

        '並びを混ぜる
        If RndBool Then
            ' The loop makes fifty swaps of two random filled positions; a swap may pick the same
            ' position twice and change nothing. Only positions below FEnemyNum are touched, so
            ' empty slots stay out.
            For i = 1 To 50
                j = Int(Rnd() * FEnemyNum)
                k = Int(Rnd() * FEnemyNum)
                tmp = EnemyI(j)
                EnemyI(j) = EnemyI(k)
                EnemyI(k) = tmp
            Next i
        End If

        ' FEnemy is rebuilt in battle order, each FightInfo made with True and the enemy Ref.
        ' Default status effects are set in a separate pass after all entries exist.
        ReDim FEnemy(FEnemyNum - 1)
        For i = 0 To FEnemyNum - 1
            FEnemy(i) = New FightInfo(True, EnemyI(i))
        Next i
        For i = 0 To FEnemyNum - 1
            FEnemy(i).SetDefAbnormal()
        Next i
    End Sub

    ''' <summary>
    ''' 戦闘の開始
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartFight()
        Const FSize As Integer = 288

        Dim i As Integer

        ' This needs FEnemyNum from EParty first, because FTurn, the positions and the reset loop
        ' below cover HeroLen + FEnemyNum fighters. FChara is built fresh here from the current
        ' heroes.
        ReDim FTurn(Heroes.HeroLen + FEnemyNum - 1)

        'パーティー変数初期化
        ReDim FChara(Heroes.HeroLen - 1)
        For i = 0 To Heroes.HeroLen - 1
            FChara(i) = New FightInfo(False, i)
        Next i

        '敵味方の行動を初期化
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            ' The loop goes through FightChara, so FEnemy must already hold every enemy. Actions
            ' and damage records start empty for both sides.
            FightChara(i).ResetAction()
            FightChara(i).ResetDamage()
        Next i

        '戦闘地点の初期設定
        DefPlaceSet()

        '影の設定
        SetShadow(20, 10)

        '戦闘終了用変数設定
        FightResult = FIGHT_RESULT.FIGHTING

        'マップデータ読込
        FPicLoad(New Size(FSize, FSize), New Rectangle(0, 0, FSize, FSize))
        ' FPicLoad draws using FPlace, which DefPlaceSet filled just before. The picture box is
        ' refreshed so the first frame shows before the event sequence starts.
        frmMain.picMain.Refresh()

        '縁取り隠す
        MenuWidthSet(128, False)

        'アニメーション初期化
        FAniX = New Integer(1) {0, 0}
        ' Element 0 of each animation array is the current view rectangle and element 1 is its
        ' step per frame. The view starts as the whole 288-pixel field with no movement, and
        ' FAniStart and StartTurn rely on element 0 being the current view.
        FAniY = New Integer(1) {0, 0}
        FAniW = New Integer(1) {FSize, 0}
        FAniH = New Integer(1) {FSize, 0}

        '戦闘開始イベント発生
        SFight()
    End Sub

    ''' <summary>
    ''' 戦闘開始
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SFight()
        EveCount = 0

        ' The encounter message is shown and EveMode is set to 3 before StartTurn. FItemEvent and
        ' FMagicEvent call this again after a choice, so the same step sequence is walked again.
        MsgSet("敵が現れた!!")
        EveMode = 3
        StartTurn()
    End Sub

    ''' <summary>
    ''' 各ターンの開始
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartTurn()
        Const FSize As Integer = 288 '戦闘（フィールド）画面のサイズ

        Dim i As Integer

        '敵味方の行動を初期化
        If EStart() Then
            ' On its step, every fighter's action is cleared and the list of heroes that opened a
            ' command menu is emptied.
            For i = 0 To Heroes.HeroLen + FEnemyNum - 1
                FightChara(i).ResetAction()
            Next i
            ActIndexNum = 0
        End If

        '味方の行動準備
        EveRepeatSet(1)
        '敵の行動イベント選択
        For i = 0 To FEnemyNum - 1
            ' A dead or sleeping enemy is set to Wait, and a living one still makes one EStart
            ' call, so every enemy uses one call whatever its state. Awake enemies choose their
            ' action later, in FFight through ComThink.
            If FEnemy(i).Death = True Or FEnemy(i).Sleep Then
                If EStart() Then FightChara(i + Heroes.HeroLen).Action.Act = FightInfo.FIGHT_ACT.Wait
            Else
                EStart()
            End If
        Next i
        For i = 0 To Heroes.HeroLen - 1
            ' Dead or sleeping heroes wait. The menu branch below makes three EStart calls (two
            ' through FAniStart or the Else, one for the menu), while this branch makes one and
            ' adds 2 to EveCount.
            If FChara(i).Death = True Or FChara(i).Sleep Then
                If EStart() Then FightChara(i).Action.Act = FightInfo.FIGHT_ACT.Wait
                EveCount += 2
            ElseIf FChara(i).Confusion Then
                ' A confused hero gets no menu; its action is drawn in FFight by CharaConfThink.
                ' It uses one EStart call plus 2 on EveCount, the same pattern as the branch
                ' above.
                EStart()
                EveCount += 2
            Else
                GetFPlace(i)
                ' The view zooms onto the hero. The first hero to choose also gets the upper
                ' camera angle; the others get a plain EStart in its place.
                FAniStart(EFANI.ZOOM_UP, i)
                If ActIndexNum = 0 Then
                    FAniStart(EFANI.UPPER_ANGLE, i)
                Else
                    EStart()
                End If
                ' On the menu step the hero is added to ActIndex, and the five commands are shown
                ' with MenuSData(0) holding their count.
                If EStart() Then
                    ActIndex(ActIndexNum) = i
                    ActIndexNum += 1

                    FraMode = True
                    'メニューを開くときはウィンドウを広げる（字数）
                    MenuWidthSet(96, True)
                    'メッセージ
                    frmMain.lblMain.Text = FChara(i).Name & "はどうする？"
                    MenuSet(New String() {"攻撃", "アイテム", "魔法", "待機", "逃げる"})
                    MenuSData(0) = 5

                    ' TurnIndex tells FItemEvent which hero the chosen item action belongs to.
                    TurnIndex = i

                    'レコード保存
                    EveBack(i) = EveCount
                    ' EveBack keeps the step at which this hero's menu opened, and EveWait is set
                    ' to the next step.
                    EveWait = EveCount + 1
                End If
            End If
        Next i

        ' With no hero choosing, 2 is added in place of the two FAniStart calls of the Else
        ' branch. In that branch the camera leaves the angle on the last choosing hero and zooms
        ' out to the whole field (index -1).
        If ActIndexNum = 0 Then
            EveCount += 2
        Else
            FAniStart(EFANI.LOWER_ANGLE, ActIndex(ActIndexNum - 1))
            FAniStart(EFANI.ZOOM_UP, -1)
        End If

        '戦闘の進行
        RndTurnSet()
        ' Each fighter acts in the order RndTurnSet chose. IsMovable sets ActBool; FFight moves
        ' the fighter and picks enemy or confused actions; FItemMagic fills item and spell values;
        ' FDmgAni rolls the critical hit for FDamage; FDamage applies the hit. Deaths are then
        ' handled and heroes aimed at dead enemies are retargeted before the fighter returns home.
        ' FLose is checked before FWin, and once EndFight clears FightBool the loop exits.
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            '攻撃の動き
            If EStart() Then ActBool = FightChara(FTurn(i)).IsMovable()
            'フィールド内の移動
            FFight(FTurn(i))
            'アイテム・魔法の処理
            FItemMagic(FTurn(i))
            '味方/敵ダメージ時の動き
            FDmgAni(FTurn(i))
            'ダメージ計算
            FDamage(FTurn(i))
            '死亡処理
            FDthAni()
            '特殊なアーマー
            FSpecialProtector()
            '行動済みキャラの再設定
            FAdjustObject()
            '戦いの場に戻る
            FBackPlace(FTurn(i))
            '継続ダメージ状態の弱まり処理
            If EStart() Then FightChara(FTurn(i)).WeakenSubStatus()
            'パーティー状態確認
            If FightBool Then FLose()
            If FightBool Then FWin()

            If FightBool Then
                '継続ダメージ
                If EStart() Then
                    ' Lasting HP damage is applied once per round, only after the last fighter in
                    ' FTurn has acted. FDthAni runs again because this damage can kill.
                    If i = Heroes.HeroLen + FEnemyNum - 1 Then
                        AfterDamage(StatusInfo.STATUSKIND.HP)
                    End If
                End If
                '死亡処理
                FDthAni()
            End If
            'パーティー状態確認
            If FightBool Then FLose()
            If FightBool Then FWin()

            '継続ダメージ
            If FightBool Then
                If EStart() Then
                    If i = Heroes.HeroLen + FEnemyNum - 1 Then
                        ' Lasting MP damage follows, also once per round after the last fighter.
                        AfterDamage(StatusInfo.STATUSKIND.MP)
                    End If
                End If
            End If

            '戦闘中マップデータ読込
            If FightBool Then
                ' The field is redrawn after each fighter's actions while the fight goes on.
                If EStart() Then FPicLoad(New Size(FSize, FSize), New Rectangle(0, 0, FSize, FSize))
            End If

            If FightBool = True Then
                ' After the last fighter, the view is reset to the whole field and ActIndexNum is
                ' cleared. EveRepeat(1) pairs with the EveRepeatSet(1) at the start of the turn.
                If i = Heroes.HeroLen + FEnemyNum - 1 Then
                    If EStart() Then
                        'レイアウト変更
                        frmMain.lblMain.Text = ""
                        FAniX(0) = 0
                        FAniY(0) = 0
                        FAniW(0) = FSize
                        FAniH(0) = FSize
                        ActIndexNum = 0
                    End If
                    EveRepeat(1)
                End If
            Else
                Exit For
            End If
        Next i
    End Sub

    ''' <summary>
    ''' 素早さに応じて行動順を決める
    ''' </summary>
    Private Sub RndTurnSet()
        ' The turn order is built as a weighted draw without replacement: each pick chooses among
        ' unused fighters with a chance proportional to FAST. Dead fighters are included and keep
        ' a place in FTurn.
        If EStart() Then
            ReDim FTurn(Heroes.HeroLen + FEnemyNum - 1)
            Dim i As Integer
            Dim j As Integer
            Dim Used(Heroes.HeroLen + FEnemyNum - 1) As Boolean
            Dim SumF As Integer
            Dim RndF As Integer

            For j = 0 To FTurn.Length - 1
                SumF = 0
                For i = 0 To FTurn.Length - 1
                    If Not Used(i) Then SumF += FightChara(i).GetStatus(FightInfo.STATUSKIND.FAST)
                Next i
                If SumF > 0 Then
                    ' For example, FAST values 10, 30 and 60 give SumF 100. RndF 0 to 9 picks
                    ' fighter 0, 10 to 39 picks fighter 1, and 40 to 99 picks fighter 2. The
                    ' picked fighter is left out of the next sum.
                    RndF = Int(Rnd() * SumF)
                    For i = 0 To FTurn.Length - 1
                        If Not Used(i) Then RndF -= FightChara(i).GetStatus(FightInfo.STATUSKIND.FAST)
                        If RndF < 0 Then
                            FTurn(j) = i
                            Used(i) = True
                            Exit For
                        End If
                    Next i
                Else
                    ' With a total FAST of 0 no fighter can be drawn, and the Stop statement
                    ' suspends execution as a breakpoint.
                    Stop
                End If
            Next j
        End If
    End Sub

    ''' <summary>
    ''' 戦闘地点の初期位置を得る
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Function DefPlaceGet(ByVal Index As Integer) As Point
        Dim ReturnV As Point

        ' Heroes 0 to 3 have fixed home spots in the lower part of the field. An index of 4 or
        ' higher falls through the Select and gets (0, 0).
        If Index < Heroes.HeroLen Then
            Select Case Index
                Case 0
                    ReturnV.X = 72
                    ReturnV.Y = 224
                Case 1
                    ReturnV.X = 216
                    ReturnV.Y = 224
                Case 2
                    ReturnV.X = 104
                    ReturnV.Y = 272
                Case 3
                    ReturnV.X = 184
                    ReturnV.Y = 272
            End Select
        Else
            ' Enemies are spread evenly along y 128 between x 32 and 256. For example, three
            ' enemies give 224 / 4 = 56, so x is 88, 144 and 200.
            ReturnV.X = 32 + Int(224 / (FEnemyNum + 1) * (Index - Heroes.HeroLen + 1))
            ReturnV.Y = 128
        End If

        Return ReturnV
    End Function

    ''' <summary>
    ''' 戦闘地点の初期設定
    ''' </summary>
    Public Sub DefPlaceSet()
        ReDim FPlace(Heroes.HeroLen + FEnemyNum - 1)
        Dim PlaceP As Point
        Dim i As Integer

        ' FPlace holds each fighter's current spot, which move animations change. DefPlaceGet
        ' stays the home spot that FBackPlace returns to.
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            PlaceP = DefPlaceGet(i)
            FPlace(i).Left = PlaceP.X
            FPlace(i).Top = PlaceP.Y
        Next i
    End Sub

    ''' <summary>
    ''' 戦闘地点を得る
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Function GetFPlace(ByVal Index As Integer) As Point
        Dim ReturnV As Point

        ' A negative index gives the default (0, 0) instead of reading FPlace.
        If Index >= 0 Then
            ReturnV.X = FPlace(Index).Left
            ReturnV.Y = FPlace(Index).Top
        End If

        Return ReturnV
    End Function

    ''' <summary>
    ''' 戦闘開始用背景設定
    ''' </summary>
    ''' <param name="wh">リアルサイズ</param>
    ''' <param name="src">元サイズ</param>
    ''' <remarks></remarks>
    Public Sub FPicLoad(ByRef wh As Size, ByRef src As Rectangle)
        gra.ErasePic()
        Const FSize As Integer = 288 '戦闘（フィールド）画面のサイズ

        ' The floor is squeezed by the cosine of the view angle VAngle. For example, VAngle 60
        ' gives cos 0.5, a 144-pixel floor band starting 72 pixels from the top.
        Dim FloorH As Integer = Int(FSize * (Cos(VAngle * Math.PI / 180)))
        Dim grp As Graphics
        Dim hDC As IntPtr

        With frmMain
            Try
                ' The tile under the player is stretched over the floor band. Chips sit 16 to a
                ' row at 32 pixels each, so chip Ref 37 is read from x 160, y 64.
                grp = Graphics.FromImage(.picMain.Image)
                hDC = grp.GetHdc()
                '背景貼付
                gra.StretchStretchBlt(hDC, gra.hMapchipS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(0, (FSize - FloorH) / 2, FSize, FloorH), New Rectangle((Map.Chip(PPlace.X, PPlace.Y).Ref Mod 16) * 32, (Map.Chip(PPlace.X, PPlace.Y).Ref \ 16) * 32, 32, 32), SRCCOPY)
            Finally
                ' The device context is released before the Graphics is disposed, including when
                ' the blit throws.
                grp.ReleaseHdc(hDC)
                If Not grp Is Nothing Then grp.Dispose()
            End Try
        End With

        ' This builds an index list sorted by Top from largest to smallest by insertion: each
        ' fighter goes before the first entry whose Num it meets or exceeds, and later entries
        ' shift down. Empty entries have Num 0, so every fighter with a positive Top goes ahead of
        ' them.
        Dim DrawOrder(UBound(FPlace)) As TIndexNum '戦闘地点の順番（番号が大きい方から表示）

        For m As Integer = 0 To UBound(FPlace)
            For i As Integer = 0 To UBound(DrawOrder)
                If FPlace(m).Top >= DrawOrder(i).Num Then
                    For j As Integer = UBound(DrawOrder) - 1 To i Step -1
                        DrawOrder(j + 1).Index = DrawOrder(j).Index
                        DrawOrder(j + 1).Num = DrawOrder(j).Num
                    Next j
                    DrawOrder(i).Index = m
                    DrawOrder(i).Num = FPlace(m).Top
                    Exit For
                End If
            Next i
        Next m

        'すでに配置場所がどうか考慮
        For i As Integer = UBound(DrawOrder) To 0 Step -1
            ' Fighters are drawn from the end of the list, smallest Top first, so those higher on
            ' the field are painted first and nearer ones overlap them. Dead fighters are not
            ' drawn.
            If FightChara(DrawOrder(i).Index).Death = False Then
                FCharaLoad(wh, src, DrawOrder(i).Index)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' キャラクターの描画
    ''' </summary>
    ''' <param name="wh">リアルサイズ</param>
    ''' <param name="src">元サイズ</param>
    ''' <param name="indexE">インデックス</param>
    Private Sub FCharaLoad(ByRef wh As Size, ByRef src As Rectangle, ByVal indexE As Integer)
        Dim ESize As Integer
        Dim PlaceP As Point
        Dim IndexC As Integer = indexE

        PlaceP = GetFPlace(indexE)
        ' The spot is projected toward the field centre line at 144 by the view angle. For
        ' example, Y 224 at cos 0.5 becomes 144 - 40 = 104.
        PlaceP.Y = 144 - Int((144 - PlaceP.Y) * Cos(VAngle * Math.PI / 180))

        Dim CharaRef As Integer
        Dim X As Integer
        Dim SrcX As Integer
        Dim Y As Integer
        Dim grp As Graphics
        Dim hDC As IntPtr
        Dim grpE As Graphics
        Dim hDCE As IntPtr

        If IndexC < Heroes.HeroLen Then
            '味方
            SetShadow(20, 10 * Cos(VAngle * Math.PI / 180))
            ' Hero sprites are 48 by 48, anchored by their feet at the projected spot.
            X = PlaceP.X - 24
            Y = PlaceP.Y - 48
            CharaRef = Heroes.Hero(IndexC).Ref
            ' Two heroes share each sheet row: Ref Mod 2 picks the 96-pixel half, +48 picks the
            ' second frame, and Ref \ 2 picks the row. For example, Ref 3 reads from x 144, y 48.
            SrcX = 2 * (CharaRef Mod 2) * 48 + 48
            ' And binds tighter than Or, so the escaping frame is drawn for the hero running away
            ' in the ESCAPE animation, or for every hero once the fight has ended ESCAPED.
            If FAni = EFANI.ESCAPE And FightIndex - 1 = IndexC Or FightResult = FIGHT_RESULT.ESCAPED Then SrcX = 2 * (CharaRef Mod 2) * 48
            Try
                grp = Graphics.FromImage(frmMain.picMain.Image)
                shd.PaintShadow(grp, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - FShad.Left, PlaceP.Y - FShad.Top, FShad.Left * 2, FShad.Top * 2))
                hDC = grp.GetHdc()
                ' Each sprite is drawn twice: the SRCAND pass cuts the outline with the mask, then
                ' the SRCPAINT pass ORs in the picture stored 192 pixels to the right.
                gra.StretchBitBlt(hDC, gra.hEnemyS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(X, Y, 48, 48), New Point(SrcX, (CharaRef \ 2) * 48), SRCAND)
                gra.StretchBitBlt(hDC, gra.hEnemyS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(X, Y, 48, 48), New Point(SrcX + 192, (CharaRef \ 2) * 48), SRCPAINT)
                '状態異常の表示
                If FChara(IndexC).Poison Then
                    ' Status icons, 18 by 48, sit over the head and come from column 192 of the
                    ' effect sheet. Each status has its own row, and several icons are drawn at
                    ' the same spot.
                    gra.StretchBitBlt(hDC, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 60), SRCPAINT)
                End If
                If FChara(IndexC).Paralysis Then
                    gra.StretchBitBlt(hDC, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 108), SRCPAINT)
                End If
                If FChara(IndexC).Confusion Then
                    gra.StretchBitBlt(hDC, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 156), SRCPAINT)
                End If
                If FChara(IndexC).Sleep Then
                    gra.StretchBitBlt(hDC, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 204), SRCPAINT)
                End If
            Finally
                grp.ReleaseHdc(hDC)
                If Not grp Is Nothing Then grp.Dispose()
            End Try
        Else
            '敵
            IndexC = IndexC - Heroes.HeroLen
            ' Enemy sprites are 24-pixel cells, eight to a row from y 96 of the sheet, stretched
            ' to the size GetSize reports. The shadow scales with that size.
            ESize = FEnemy(IndexC).GetSize()
            SetShadow((ESize - 8) / 2, (ESize - 8) / 4 * Cos(VAngle * Math.PI / 180))
            X = PlaceP.X - ESize / 2
            Y = PlaceP.Y - ESize
            Try
                grpE = Graphics.FromImage(frmMain.picMain.Image)
                shd.PaintShadow(grpE, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - FShad.Left, PlaceP.Y - FShad.Top, FShad.Left * 2, FShad.Top * 2))
                hDCE = grpE.GetHdc()
                ' FightIndex is one-based, so FightIndex - 1 is the enemy being killed. Its sprite
                ' sinks: Y moves down by ESize / FAniCNum for each frame already played, and the
                ' drawn height shrinks to match. For example, ESize 48, FAniCNum 8 and FAniCount 6
                ' move Y down 12 and draw 36 pixels. Only the SRCPAINT pass is used.
                If FAni = EFANI.DYING_ENEMY And FightIndex - 1 = IndexC Then
                    '倒れていく敵
                    Y = Y + ESize / FAniCNum * (FAniCNum - FAniCount)
                    gra.StretchStretchBlt(hDCE, gra.hEnemyS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(X, Y, ESize, PlaceP.Y - Y), New Rectangle((FEnemy(IndexC).Ref Mod 8) * 24 + 192, (FEnemy(IndexC).Ref \ 8) * 24 + 96, 24, 24), SRCPAINT)
                Else
                    gra.StretchStretchBlt(hDCE, gra.hEnemyS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(X, Y, ESize, ESize), New Rectangle((FEnemy(IndexC).Ref Mod 8) * 24, (FEnemy(IndexC).Ref \ 8) * 24 + 96, 24, 24), SRCAND)
                    gra.StretchStretchBlt(hDCE, gra.hEnemyS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(X, Y, ESize, ESize), New Rectangle((FEnemy(IndexC).Ref Mod 8) * 24 + 192, (FEnemy(IndexC).Ref \ 8) * 24 + 96, 24, 24), SRCPAINT)
                End If
                '状態異常の表示
                If FEnemy(IndexC).Poison Then
                    gra.StretchBitBlt(hDCE, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 60), SRCPAINT)
                End If
                If FEnemy(IndexC).Paralysis Then
                    gra.StretchBitBlt(hDCE, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 108), SRCPAINT)
                End If
                If FEnemy(IndexC).Confusion Then
                    gra.StretchBitBlt(hDCE, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 156), SRCPAINT)
                End If
                If FEnemy(IndexC).Sleep Then
                    gra.StretchBitBlt(hDCE, gra.hFAniS, New Rectangle(0, 0, wh.Width, wh.Height), src, New Rectangle(PlaceP.X - 9, Y - 48, 18, 48), New Point(192, 204), SRCPAINT)
                End If
            Finally
                grpE.ReleaseHdc(hDCE)
                If Not grpE Is Nothing Then grpE.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 影の大きさの設定
    ''' </summary>
    ''' <param name="W">幅</param>
    ''' <param name="H">高さ</param>
    ''' <remarks></remarks>
    Public Sub SetShadow(ByVal W As Single, ByVal H As Single)
        ' FShad holds half the width and half the height. The shadow is painted in a rectangle
        ' twice that size, centred on the foot spot.
        FShad.Left = W
        FShad.Top = H
    End Sub

    ''' <summary>
    ''' 敵パーティーに応じた戦闘曲を得る
    ''' </summary>
    ''' <param name="refP">パーティー番号</param>
    Public Function GetMidiByFParty(ByVal refP As Integer) As String
        Dim ReturnV As String

        ' Party numbers choose the battle track name: the listed boss parties get the boss track,
        ' 45 gets the final track, and every other party gets the normal one.
        Select Case refP
            Case 4, 9, 14, 19, 22, 29, 30, 31, 32, 33, 34, 36, 44 'ボス
                ReturnV = "BATTLE_BOSS"
            Case 45 '最終戦
                ReturnV = "BATTLE_FINAL"
            Case Else
                ReturnV = "BATTLE"
        End Select

        Return ReturnV
    End Function

    ''' <summary>
    ''' ランダムエンカウント
    ''' </summary>
    Public Sub RndFight()
        Dim AreaI As Integer = mapdat.GetMapArea()
        If AreaI > 0 Then
            ' Only map areas above 0 have encounters; there, one call in 20 on average starts a
            ' fight with the party for that area.
            If Int(Rnd() * 20) = 0 Then GenerateFight(mapdat.GetPartyByMapArea(AreaI), False)
        End If
    End Sub

#End Region

#Region "Action"

    ''' <summary>
    ''' 戦闘キャラクターを得る（味方→敵の順）
    ''' </summary>
    ''' <param name="index">インデックス</param>
    Public Function FightChara(ByVal index As Integer) As FightInfo
        ' In the combined index, 0 to HeroLen - 1 are heroes and the rest are FEnemy entries
        ' offset by HeroLen. For example, with four heroes, index 4 is FEnemy(0).
        If index < Heroes.HeroLen Then
            Return FChara(index)
        Else
            Return FEnemy(index - Heroes.HeroLen)
        End If
    End Function

    ''' <summary>
    ''' 能力値を得る
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    ''' <param name="Kind">種類</param>
    Public Function GetStatus(ByVal Index As Integer, ByVal Kind As FightInfo.STATUSKIND) As Long
        Dim ReturnV As Long = 0

        If Index < Heroes.HeroLen Then
            ReturnV = FChara(Index).GetStatus(Kind)
        Else
            Dim IndexE As Integer = Index - Heroes.HeroLen
            ReturnV = FEnemy(IndexE).GetStatus(Kind)
        End If

        Return ReturnV
    End Function

    ''' <summary>
    ''' 行動を設定する
    ''' </summary>
    Public Sub SetAction(ByVal IndexP As Integer, ByVal IndexIM As Integer, ByVal ActNum As FightInfo.FIGHT_ACT, ByVal ONum As Integer)
        ' IndexIM is the item or spell index, and ONum is the combined index of the target.
        If EStart() Then FightChara(IndexP).Action.SetAction(IndexIM, ActNum, ONum)
    End Sub

    ''' <summary>
    ''' 状態異常にする（ボスには効かない）
    ''' </summary>
    Public Sub SetAbnormal(ByVal index As Integer, ByVal MKind As EMAGICKIND, Optional ByVal damageonly As Boolean = False)
        ' Bosses are immune. With damageonly True, as in weapon effects, the miss flag is left
        ' alone so the weapon's normal hit still counts; spells leave damageonly False and show a
        ' miss.
        If FightChara(index).IsBoss() Then
            If Not damageonly Then FightChara(index).Damage.IsMissed = True
        Else
            FightChara(index).SetAbnormal(MKind)
        End If
    End Sub

    ''' <summary>
    ''' 画面のズーム・移動アニメーションの開始
    ''' </summary>
    ''' <param name="num">アニメーションの種類</param>
    ''' <param name="index">インデックス（-1で全体）</param>
    Public Sub FAniStart(ByVal num As EFANI, ByVal index As Integer)
        Const FSize As Integer = 288

        ' This computes the target view and a per-frame step from the current view to it, then
        ' stores the target as the new current view. Heroes get a 64 by 64 view and enemies a
        ' square of their sprite size. For example, going from the whole field to a hero at (72,
        ' 224) moves X from 0 to 40 and Y from 0 to 168.
        If EStart() Then
            Dim X As Integer
            Dim Y As Integer
            Dim W As Integer
            Dim H As Integer

            If index = -1 Then
                X = 0
                Y = 0
                W = FSize
                H = FSize
            Else
                X = FPlace(index).Left - 32
                Y = FPlace(index).Top - 56
                If index < Heroes.HeroLen Then
                    W = 64
                    H = 64
                Else
                    W = FightChara(index).GetSize()
                    H = FightChara(index).GetSize()
                End If
            End If

            FAni = num
            ' Each step is (target - current) / FAniCNum; assigning it to an Integer rounds it.
            FAniX(1) = (X - FAniX(0)) / FAniCNum
            FAniX(0) = X
            FAniY(1) = (Y - FAniY(0)) / FAniCNum
            FAniY(0) = Y
            FAniW(1) = (W - FAniW(0)) / FAniCNum
            FAniW(0) = W
            FAniH(1) = (H - FAniH(0)) / FAniCNum
            FAniH(0) = H
            EveNum = 1
            EveWait = EveCount + 1
        End If
    End Sub

    ''' <summary>
    ''' フィールド内の移動
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub FFight(ByVal Index As Integer)
        Dim CName As String
        Dim MoveY As Integer
        Dim PlaceP As Point
        Dim X As Integer
        Dim Y As Integer

        If EStart() Then
            ' Damage records are cleared first so nothing from the previous fighter carries over.
            ResetDamage()
            ' A fighter that cannot move does nothing else this turn. If it is alive and asleep,
            ' it wakes one time in four with a message.
            If Not ActBool Then
                '眠りから覚める
                If Not FightChara(Index).Death And FightChara(Index).Sleep Then
                    If Int(Rnd() * 4) = 0 Then
                        FightChara(Index).Sleep = False
                        frmMain.lblMain.Text = FightChara(Index).Name & "は目を覚ました。"
                        FAni = EFANI.WAIT
                        EveWait = EveCount + 1
                    End If
                End If
                Exit Sub
            End If

            CName = FightChara(Index).Name
            If Index < Heroes.HeroLen Then
                ' Confused heroes redraw their action each turn. Enemies always choose at this
                ' point through ComThink, never earlier.
                If FChara(Index).Confusion Then CharaConfThink(Index)
            Else
                ComThink(Index)
            End If

            Select Case FightChara(Index).Action.Act
                Case FightInfo.FIGHT_ACT.Attack
                    frmMain.lblMain.Text = CName & "の攻撃"
                    ' The attacker moves next to its target: heroes stop 48 pixels below it and
                    ' enemies 48 pixels above, since heroes stand at the bottom of the field and
                    ' enemies at the top.
                    PlaceP = GetFPlace(FightChara(Index).Action.Obj)
                    If Index < Heroes.HeroLen Then
                        MoveY = 48
                    Else
                        MoveY = -48
                    End If
                    ' A fighter attacking itself stays put and gets no move animation.
                    If FightChara(Index).Action.Obj = Index Then MoveY = 0
                    If MoveY <> 0 Then
                        X = PlaceP.X
                        Y = PlaceP.Y + MoveY
                        ' The step per frame is measured from the attacker's current spot to the
                        ' spot beside the target.
                        FAniX(1) = (X - FPlace(Index).Left) / FAniCNum
                        FAniX(0) = X
                        FAniY(1) = (Y - FPlace(Index).Top) / FAniCNum
                        FAniY(0) = Y
                        FAni = EFANI.MOVE_CHARA
                        EveWait = EveCount + 1
                    End If
                ' Only the running animation starts here; FBackPlace decides whether the escape
                ' works.
                Case FightInfo.FIGHT_ACT.Escape
                    frmMain.lblMain.Text = CName & "は逃げ出した"
                    FAni = EFANI.ESCAPE
                    EveWait = EveCount + 1
                Case FightInfo.FIGHT_ACT.UseItem
                    frmMain.lblMain.Text = CName & "は" & Item(FightChara(Index).Action.Index).Name & "を使った!!"
                    FAniX(1) = 0
                    FAniX(0) = FPlace(Index).Left
                    ' Item users hop 16 pixels up. Spellcasters below move 16 pixels up for heroes
                    ' and 16 down for enemies, toward the middle of the field.
                    FAniY(1) = -Int(16 / FAniCNum)
                    FAniY(0) = FPlace(Index).Top - 16
                    FAni = EFANI.MOVE_CHARA
                    EveWait = EveCount + 1
                Case FightInfo.FIGHT_ACT.UseMagic
                    If Index < Heroes.HeroLen Then
                        frmMain.lblMain.Text = CName & "は" & Magic(FightChara(Index).Action.Index).Name & "を唱えた!!"
                        FAniY(1) = -Int(16 / FAniCNum)
                        FAniY(0) = FPlace(Index).Top - 16
                    Else
                        frmMain.lblMain.Text = CName & "は" & Magic(FightChara(Index).Action.Index).Name & "を唱えた!!"
                        FAniY(1) = Int(16 / FAniCNum)
                        FAniY(0) = FPlace(Index).Top + 16
                    End If
                    FAniX(1) = 0
                    FAniX(0) = FPlace(Index).Left
                    FAni = EFANI.MOVE_CHARA
                    EveWait = EveCount + 1
            End Select

            TurnIndex = Index
        End If
    End Sub

    ''' <summary>
    ''' アイテム・魔法の処理
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub FItemMagic(ByVal Index As Integer)
        Dim Resist As Integer
        Dim LastI As Integer
        Dim i As Integer
        Dim MPower As Integer
        Dim ObjI As Integer
        Dim FirstI As Integer
        Dim MKind As EMAGICKIND
        Dim MMode As Integer

        If EStart() And ActBool Then
            ' The side to scan is chosen by whether Obj is a hero index. ObjI is the single target
            ' that items use.
            ObjI = FightChara(Index).Action.Obj
            If FightChara(Index).Action.Obj < Heroes.HeroLen Then
                FirstI = 0
                LastI = Heroes.HeroLen - 1
            Else
                FirstI = Heroes.HeroLen
                LastI = Heroes.HeroLen + FEnemyNum - 1
            End If

            Select Case FightChara(Index).Action.Act
                ' Healing is stored as negative damage, because CheckDamage subtracts Damage.Value
                ' from the stat named by DmgKind.
                Case FightInfo.FIGHT_ACT.UseItem
                    Critical = False
                    Select Case Item(FightChara(Index).Action.Index).Kind
                        Case ITEMKIND.RECOVER_HP 'HP回復
                            FightChara(ObjI).Damage.Value = Item(FightChara(Index).Action.Index).Num
                            FightChara(ObjI).Damage.Value = -FightChara(ObjI).Damage.Value
                            DmgKind = FightInfo.STATUSKIND.HP
                        Case ITEMKIND.RECOVER_SP 'MP回復
                            FightChara(ObjI).Damage.Value = Item(FightChara(Index).Action.Index).Num
                            FightChara(ObjI).Damage.Value = -FightChara(ObjI).Damage.Value
                            DmgKind = FightInfo.STATUSKIND.MP
                        ' Each listed item index clears one status flag on FChara(ObjI), so the
                        ' target must be a hero. Clearing confusion also cancels the target's own
                        ' pending action by setting Wait.
                        Case 8 '状態異常回復
                            Select Case FightChara(Index).Action.Index
                                Case 16
                                    FChara(ObjI).Poison = False
                                Case 18
                                    FChara(ObjI).Sleep = False
                                Case 24
                                    FChara(ObjI).Paralysis = False
                                Case 31
                                    FChara(ObjI).Confusion = False
                                    FightChara(ObjI).Action.Act = FightInfo.FIGHT_ACT.Wait
                            End Select
                    End Select

                    'アイテムを減らす
                    If FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.UseItem Then
                        ' The bag is searched at the moment of use. When two heroes picked the
                        ' same last item, the second finds nothing: the message says so and the
                        ' target gets a zero, missed result.
                        i = Heroes.SearchItem(FightChara(Index).Action.Index)
                        If i >= 0 Then
                            Heroes.RemoveItem(i)
                        Else
                            frmMain.lblMain.Text = Item(FightChara(Index).Action.Index).Name & "はすでに使われてしまった!!"
                            FightChara(ObjI).Damage.Value = 0
                            FightChara(ObjI).Damage.IsMissed = True
                        End If
                    End If

                Case FightInfo.FIGHT_ACT.UseMagic
                    MKind = Magic(FightChara(Index).Action.Index).Kind
                    MMode = Magic(FightChara(Index).Action.Index).Mode
                    Critical = False
                    Select Case MKind
                        Case EMAGICKIND.ATK_FIRE, EMAGICKIND.ATK_ICE, EMAGICKIND.ATK_THUNDER, EMAGICKIND.ATK_WIND '攻撃魔法
                            ' Mode 1 hits every living fighter on the target's side; Mode 0 hits
                            ' only the Obj fighter.
                            For i = FirstI To LastI
                                If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                                    If Not FightChara(i).Death Then
                                        FightChara(i).Damage.Value = Magic(FightChara(Index).Action.Index).Num
                                        If FightChara(Index).Action.Obj < Heroes.HeroLen Then
                                            Resist = 10
                                        Else
                                            Select Case Magic(FightChara(Index).Action.Index).Kind
                                                Case EMAGICKIND.ATK_FIRE
                                                    Resist = Enemy(FEnemy(i - Heroes.HeroLen).Ref).DFire
                                                Case EMAGICKIND.ATK_ICE
                                                    Resist = Enemy(FEnemy(i - Heroes.HeroLen).Ref).DWater
                                                Case EMAGICKIND.ATK_THUNDER
                                                    Resist = Enemy(FEnemy(i - Heroes.HeroLen).Ref).DThunder
                                                Case EMAGICKIND.ATK_WIND
                                                    Resist = Enemy(FEnemy(i - Heroes.HeroLen).Ref).DWind
                                            End Select
                                        End If
                                        ' Damage is scaled by (16 - Resist) / 8, where heroes
                                        ' always use Resist 10 and enemies use their element
                                        ' defence. For example, Num 40 gives 30 against a hero, 80
                                        ' against Resist 0, and 0 against Resist 16.
                                        FightChara(i).Damage.Value = Int(FightChara(i).Damage.Value * (16 - Resist) / 8)
                                    End If
                                End If
                            Next i
                            DmgKind = FightInfo.STATUSKIND.HP
                        Case EMAGICKIND.RECOVER 'HP回復魔法
                            For i = FirstI To LastI
                                If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                                    ' Recovery reaches heroes even when they are dead, but dead
                                    ' enemies are skipped.
                                    If Not FightChara(i).Death Or i < Heroes.HeroLen Then
                                        FightChara(i).Damage.Value = -Magic(FightChara(Index).Action.Index).Num
                                        DmgKind = FightInfo.STATUSKIND.HP
                                    End If
                                End If
                            Next i
                        Case EMAGICKIND.STA_POISON, EMAGICKIND.STA_PARALYSIS, EMAGICKIND.STA_CONFUSION, EMAGICKIND.STA_STOP, EMAGICKIND.STA_DEATH '状態異常系魔法
                            For i = FirstI To LastI
                                If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                                    If Not FightChara(i).Death Then
                                        Select Case MKind
                                            Case EMAGICKIND.STA_DEATH
                                                ' A death spell misses more often on healthier
                                                ' targets: the miss chance is 0.2 + 0.6 * HP / MHP,
                                                ' which is 80 percent at full HP and close to 20
                                                ' percent near zero. Other status spells miss one
                                                ' time in four.
                                                FightChara(i).Damage.IsMissed = Rnd() < FightChara(i).HP / FightChara(i).MHP * 0.6 + 0.2
                                            Case Else
                                                FightChara(i).Damage.IsMissed = Int(Rnd() * 4) = 0
                                        End Select
                                        If Not FightChara(i).Damage.IsMissed Then
                                            SetAbnormal(i, MKind, False)
                                            ' A hero killed by a death spell has their panel
                                            ' redrawn at once.
                                            If MKind = EMAGICKIND.STA_DEATH And i < Heroes.HeroLen Then heroespanel.ShowHPMP(i)
                                        End If
                                    End If
                                End If
                            Next i
                        Case EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF '能力ダウン系魔法
                            For i = FirstI To LastI
                                If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                                    If Not FightChara(i).Death Then
                                        ' Positive values here lower the stat, since CheckDamage
                                        ' subtracts them; the raising spells below store negative
                                        ' values.
                                        FightChara(i).Damage.Value = Magic(FightChara(Index).Action.Index).Num
                                        ' This assumes SDN_STR to SDN_MDEF follow each other in
                                        ' the same order as the status kinds from TSTR upward. The
                                        ' SUP_ spells below use the same mapping from SUP_STR.
                                        DmgKind = FightInfo.STATUSKIND.TSTR + MKind - EMAGICKIND.SDN_STR
                                    End If
                                End If
                            Next i
                        Case EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF '能力アップ系魔法
                            For i = FirstI To LastI
                                If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                                    If Not FightChara(i).Death Then
                                        FightChara(i).Damage.Value = -Magic(FightChara(Index).Action.Index).Num
                                        DmgKind = FightInfo.STATUSKIND.TSTR + MKind - EMAGICKIND.SUP_STR
                                    End If
                                End If
                            Next i
                    End Select

                    'MPを消費
                    FightChara(Index).AddStatus(StatusInfo.STATUSKIND.MP, -Magic(FightChara(Index).Action.Index).UseMP)
                    ' MP is paid after the effects are set, whether or not any target was hit.
                    If Index < Heroes.HeroLen Then heroespanel.ShowHPMP(Index)

                    '魔力による補正
                    For i = 0 To Heroes.HeroLen + FEnemyNum - 1
                        ' Spell power is adjusted here. Non-negative values get the caster's MSTR
                        ' minus the target's MDEF added, floored at 0. Negative healing and
                        ' raising values are pushed further down by the caster's MSTR alone. For
                        ' example, 30 with MSTR 12 and MDEF 5 becomes 37, and -40 becomes -52.
                        If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                            ' A dead target loses any non-negative value. A negative value on a
                            ' dead target still gets the MSTR increase, and FDamage later cuts it
                            ' to a quarter.
                            If FightChara(i).Death And FightChara(i).Damage.Value >= 0 Then
                                FightChara(i).Damage.Value = 0
                            Else
                                MPower = GetStatus(Index, FightInfo.STATUSKIND.MSTR)
                                If FightChara(i).Damage.Value >= 0 Then
                                    MPower = MPower - GetStatus(i, FightInfo.STATUSKIND.MDEF)
                                    FightChara(i).Damage.Value += MPower
                                    If FightChara(i).Damage.Value < 0 Then FightChara(i).Damage.Value = 0
                                Else
                                    FightChara(i).Damage.Value -= MPower
                                End If
                            End If
                        End If
                    Next i
            End Select
        End If
    End Sub

    ''' <summary>
    ''' 味方/敵ダメージ時の動き
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub FDmgAni(ByVal Index As Integer)
        If EStart() And ActBool Then
            Select Case FightChara(Index).Action.Act
                Case FightInfo.FIGHT_ACT.Attack
                    FAni = EFANI.ATTACK
                    Critical = False
                    ' Critical is rolled here, before FDamage reads it, so FDmgAni must run before
                    ' FDamage in StartTurn.
                    If Int(Rnd() * PARAM_CRITICAL) = 0 Then Critical = True
                Case FightInfo.FIGHT_ACT.UseMagic
                    FAni = EFANI.MAGIC
            End Select
            ' A wait step is set only when an animation was chosen; the sound for the action plays
            ' either way.
            If FAni <> EFANI.NONE Then EveWait = EveCount + 1
            FSound(Index)
        End If
    End Sub

    ''' <summary>
    ''' ダメージ計算
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub FDamage(ByVal Index As Integer)
        Dim LastI As Integer
        Dim i As Integer
        Dim FirstI As Integer
        Dim MKind As EMAGICKIND
        Dim MMode As Integer

        ' Fighters on the target's side start as not damaged, and each action kind then decides
        ' which of them show a number.
        If EStart() And ActBool Then
            If FightChara(Index).Action.Obj < Heroes.HeroLen Then
                FirstI = 0
                LastI = Heroes.HeroLen - 1
            Else
                FirstI = Heroes.HeroLen
                LastI = Heroes.HeroLen + FEnemyNum - 1
            End If

            For i = FirstI To LastI
                FightChara(i).Damage.IsDamaged = False
                Select Case FightChara(Index).Action.Act
                    Case FightInfo.FIGHT_ACT.Attack
                        If FightChara(Index).Action.Obj = i Then
                            ' Base damage is STR minus DEF, doubled on a critical; for example,
                            ' STR 50 against DEF 30 is 20, or 40 when critical, and SetRndDamage
                            ' varies it afterward. A non-critical hit misses one time in 20, and a
                            ' paralysed attacker always misses.
                            FightChara(i).Damage.Value = GetStatus(Index, FightInfo.STATUSKIND.STR) - GetStatus(i, FightInfo.STATUSKIND.DEF)
                            If Critical Then
                                FightChara(i).Damage.Value *= 2
                            End If
                            FightChara(i).Damage.IsMissed = False
                            If Not Critical And Int(Rnd() * 20) = 0 Then FightChara(i).Damage.IsMissed = True
                            If FightChara(Index).Paralysis Then
                                FightChara(i).Damage.IsMissed = True
                                frmMain.lblMain.Text = "麻痺しているので攻撃ができない!!"
                            End If
                            If FightChara(i).Damage.Value < 0 Then FightChara(i).Damage.Value = 0
                            DmgKind = FightInfo.STATUSKIND.HP
                            ' Weapon effects run after the base hit is set, so SpecialArm can
                            ' replace the value or read the miss flag. Paralysed heroes get no
                            ' weapon effect.
                            FightChara(i).Damage.IsDamaged = True
                            '特殊な武器
                            If Index < Heroes.HeroLen AndAlso Not FChara(Index).Paralysis Then SpecialArm(Index)
                        End If
                    Case FightInfo.FIGHT_ACT.UseItem
                        If FightChara(Index).Action.Obj = i Then
                            Select Case Item(FightChara(Index).Action.Index).Kind
                                Case 8 '状態異常回復
                                    FightChara(i).Damage.IsDamaged = False
                                Case Else
                                    ' A living target shows its value. A dead one shows only
                                    ' healing, cut to a quarter; for example, -40 on a dead hero
                                    ' becomes -10 before randomising.
                                    FightChara(i).Damage.IsDamaged = Not FightChara(i).Death
                                    If Not FightChara(i).Damage.IsDamaged And FightChara(i).Damage.Value < 0 Then
                                        FightChara(i).Damage.IsDamaged = True
                                        FightChara(i).Damage.Value = Int(FightChara(i).Damage.Value / 4)
                                    End If
                            End Select
                        End If
                    Case FightInfo.FIGHT_ACT.UseMagic
                        MKind = Magic(FightChara(Index).Action.Index).Kind
                        MMode = Magic(FightChara(Index).Action.Index).Mode
                        If FightChara(Index).Action.Obj = i Or MMode = 1 Then
                            Select Case MKind
                                Case EMAGICKIND.STA_POISON, EMAGICKIND.STA_PARALYSIS, EMAGICKIND.STA_CONFUSION, EMAGICKIND.STA_STOP, EMAGICKIND.STA_DEATH
                                    FightChara(i).Damage.IsDamaged = False
                                    ' Status spells show a number only on a miss. CheckDamage
                                    ' turns a missed value into 0, so the target shows 0 and no
                                    ' stat changes.
                                    If FightChara(i).Damage.IsMissed Then
                                        FightChara(i).Damage.IsDamaged = True
                                        DmgKind = FightInfo.STATUSKIND.HP
                                    End If
                                Case EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF, _
                                     EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF
                                    ' Stat spells call SetStatus with DmgKind and 0 before
                                    ' CheckDamage applies the value below.
                                    FightChara(i).Damage.IsDamaged = Not FightChara(i).Death
                                    FightChara(i).SetStatus(DmgKind, 0)
                                Case Else
                                    FightChara(i).Damage.IsDamaged = Not FightChara(i).Death
                                    If Not FightChara(i).Damage.IsDamaged And FightChara(i).Damage.Value < 0 Then
                                        FightChara(i).Damage.IsDamaged = True
                                        FightChara(i).Damage.Value = Int(FightChara(i).Damage.Value / 4)
                                    End If
                            End Select
                        End If
                End Select
            Next i

            ' Values are varied first, then applied to DmgKind for every damaged fighter.
            SetRndDamage()
            CheckDamage()
            If FightChara(Index).Action.Act = FightInfo.FIGHT_ACT.Attack Then PSound("ATTACK")
        End If
    End Sub

    ''' <summary>
    ''' 戦いの場に戻る
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Public Sub FBackPlace(ByVal Index As Integer)
        Dim BackBool As Boolean
        Dim X As Integer
        Dim Y As Integer
        Dim PlaceP As Point

        If EStart() And ActBool Then
            Select Case FightChara(Index).Action.Act
                Case FightInfo.FIGHT_ACT.Attack, FightInfo.FIGHT_ACT.UseItem, FightInfo.FIGHT_ACT.UseMagic
                    BackBool = True
                Case FightInfo.FIGHT_ACT.Escape
                    ' Event battles cannot be escaped; otherwise escape works one time in two. A
                    ' failed escape walks back home like any other action.
                    If EFightBool Then
                        BackBool = True
                        frmMain.lblMain.Text = "イベント戦闘なので逃げられない!!"
                    ElseIf Int(Rnd() * 2) = 0 Then
                        BackBool = True
                        frmMain.lblMain.Text = "しかし逃げられなかった。"
                    Else
                        ' A successful escape ends the fight here, and no return move is set.
                        EndFight(FIGHT_RESULT.ESCAPED)
                    End If
            End Select

            If BackBool Then
                ' The return target is the home spot from DefPlaceGet, not the spot the fighter
                ' stood on before moving.
                PlaceP = DefPlaceGet(Index)
                X = PlaceP.X
                Y = PlaceP.Y
                FAniX(1) = (X - FPlace(Index).Left) / FAniCNum
                FAniX(0) = X
                FAniY(1) = (Y - FPlace(Index).Top) / FAniCNum
                FAniY(0) = Y
                FAni = EFANI.MOVE_CHARA
                EveWait = EveCount + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' 特殊な武器の効果
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    Private Sub SpecialArm(ByVal Index As Integer)
        Dim ObjI As Integer = FightChara(Index).Action.Obj
        Dim Dmg As Integer

        ' The weapon is matched by IArm - 1. Status chances use SetAbnormal with damageonly True,
        ' so a boss's immunity does not turn the hit into a miss.
        Select Case Heroes.Hero(Index).IArm - 1
            Case 15
                ' One hit in five also applies the status.
                If Int(Rnd() * 5) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_POISON, True)
            Case 25
                If Int(Rnd() * 5) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_STOP, True)
            Case 32
                If Int(Rnd() * 5) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_PARALYSIS, True)
            Case 33
                ' One time in two, and never on a boss, the damage is half the target's current
                ' HP, and NRndDmg stops SetRndDamage from varying it. For example, a target with
                ' 90 HP takes exactly 45. Otherwise the hit misses.
                If Int(Rnd() * 2) = 0 And Not FightChara(ObjI).IsBoss() Then
                    FightChara(ObjI).Damage.Value = Int(GetStatus(ObjI, FightInfo.STATUSKIND.HP) / 2)
                    NRndDmg = True
                Else
                    FightChara(ObjI).Damage.IsMissed = True
                End If
            Case 34
                ' This is recoil: when the hit lands, the attacker takes half of its own STR minus
                ' its own DEF, floored at 0, and it is applied in the same DmgKind pass.
                If Not FightChara(ObjI).Damage.IsMissed Then
                    FightChara(Index).Damage.Value = (FightChara(Index).GetStatus(FightInfo.STATUSKIND.STR) - FightChara(Index).GetStatus(FightInfo.STATUSKIND.DEF)) / 2
                    If FightChara(Index).Damage.Value < 0 Then FightChara(Index).Damage.Value = 0
                    FightChara(Index).Damage.IsDamaged = True
                End If
            Case 41
                If Int(Rnd() * 5) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_CONFUSION, True)
            Case 47
                ' Damage is rebuilt from STR plus EStr times a random factor in [-0.7, 0.7). For
                ' example, STR 40 and EStr 10 give 33 to 46 before DEF is subtracted.
                Dmg = FightChara(Index).GetStatus(FightInfo.STATUSKIND.STR) + Int(Heroes.Hero(FightChara(Index).Ref).EStr * (Rnd() * 1.4 - 0.7))
                If Dmg < 0 Then Dmg = 0
                FightChara(ObjI).Damage.Value = Dmg - GetStatus(ObjI, FightInfo.STATUSKIND.DEF)
                If FightChara(ObjI).Damage.Value < 0 Then FightChara(ObjI).Damage.Value = 0
            Case 62
                If Not FightChara(ObjI).Damage.IsMissed Then
                    ' This is a drain: the attacker heals two thirds of the damage dealt, stored
                    ' as a negative value. For example, 30 dealt gives -20; with nothing dealt,
                    ' the value is set to 0.
                    FightChara(Index).Damage.Value = -FightChara(ObjI).Damage.Value * 2 / 3
                    If FightChara(Index).Damage.Value < 0 Then
                        FightChara(Index).Damage.IsDamaged = True
                    Else
                        FightChara(Index).Damage.Value = 0
                    End If
                End If
            Case 73
                ' Four separate one-in-eight rolls are made, so several statuses can land from one
                ' hit.
                If Int(Rnd() * 8) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_POISON, True)
                If Int(Rnd() * 8) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_STOP, True)
                If Int(Rnd() * 8) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_PARALYSIS, True)
                If Int(Rnd() * 8) = 0 Then SetAbnormal(ObjI, EMAGICKIND.STA_CONFUSION, True)
        End Select
    End Sub

    ''' <summary>
    ''' ダメージ前の使用済みキャラの再設定
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FSpecialProtector()
        If EStart() Then
            ' This runs after FDamage's values have been applied. ResetDamage comes first, and
            ' SpecialProtector reads Damage_Prev for the hit each hero took. CheckDamage then
            ' applies the armour effect without SetRndDamage, so the value is not varied.
            ResetDamage()

            Dim i As Integer

            For i = 0 To Heroes.HeroLen - 1
                SpecialProtector(i)
            Next i

            CheckDamage()
        End If
    End Sub

    ''' <summary>
    ''' ダメージ前のキャラの再設定
    ''' </summary>
    ''' <param name="index">インデックス</param>
    ''' <remarks></remarks>
    Private Sub SpecialProtector(ByVal index As Integer)
        Dim IDmg As Integer = 0
        If FightChara(index).Death = False Then
            ' Only a living hero whose previous hit counted as damage and was not missed
            ' qualifies.
            If FightChara(index).Damage_Prev.IsDamaged = True AndAlso FightChara(index).Damage_Prev.IsMissed = False Then
                IDmg = FightChara(index).Damage_Prev.Value
            End If
        End If
        Select Case Heroes.Hero(index).IArmor - 1
            Case 61 '身代わりの盾
                ' Armour matched by IArmor - 1 turns half the damage taken into MP recovery,
                ' stored as negative MP damage. For example, losing 30 HP gives 15 MP back.
                If IDmg > 0 Then
                    FightChara(index).Damage.Value = -IDmg / 2
                    FightChara(index).Damage.IsDamaged = True
                    DmgKind = FightInfo.STATUSKIND.MP
                End If
        End Select
    End Sub

    ''' <summary>
    ''' 継続ダメージ
    ''' </summary>
    ''' <param name="knd">HP/MP</param>
    Public Sub AfterDamage(ByVal knd As StatusInfo.STATUSKIND)
        ' Each fighter's lasting HP or MP change comes from GetAfterDamageHP or GetAfterDamageMP.
        ' It is applied at once through AddStatus rather than CheckDamage, so DmgKind is untouched
        ' and no variation is added.
        ResetDamage()
        Dim Damaged As Boolean
        Dim i As Integer

        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            Select Case knd
                Case StatusInfo.STATUSKIND.HP
                    FightChara(i).Damage.Value = FightChara(i).GetAfterDamageHP()
                Case StatusInfo.STATUSKIND.MP
                    FightChara(i).Damage.Value = FightChara(i).GetAfterDamageMP()
            End Select
            If FightChara(i).Damage.Value <> 0 Then
                FightChara(i).Damage.IsDamaged = True
                Damaged = True
                FightChara(i).AddStatus(knd, -FightChara(i).Damage.Value)
                If i < Heroes.HeroLen Then heroespanel.ShowHPMP(i)
            End If
        Next i

        ' The number animation plays only when at least one fighter changed.
        If Damaged Then
            Critical = False
            FAni = EFANI.NUMBER
            EveWait = EveCount + 1
        End If
    End Sub

    ''' <summary>
    ''' ダメージにばらつきを付ける
    ''' </summary>
    ''' <param name="Num">元のダメージ</param>
    Public Function RndDmg(ByVal Num As Double) As Integer
        ' The value is varied by a factor from 0.8 up to under 1.2, then by -1, 0 or +1. For
        ' example, 20 gives 16 to 23, then 15 to 24. Negative values for healing are varied the
        ' same way.
        Dim ReturnV As Integer = Int((Rnd() * 0.4 + 0.8) * Num)
        ' A value that comes out as 0 becomes 0 or 1, so a weak hit still does 1 point half the
        ' time.
        If ReturnV = 0 Then
            ReturnV = Int(Rnd() * 2)
        Else
            ReturnV = ReturnV + Int(Rnd() * 3) - 1
        End If
        Return ReturnV
    End Function

    ''' <summary>
    ''' ダメージの初期化
    ''' </summary>
    Private Sub ResetDamage()
        Dim i As Integer
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            FightChara(i).ResetDamage()
        Next i
    End Sub

    ''' <summary>
    ''' ダメージにばらつきを付ける（全員）
    ''' </summary>
    Private Sub SetRndDamage()
        Dim i As Integer
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            If FightChara(i).Damage.IsDamaged Then
                ' NRndDmg skips the variation for every fighter in this pass and is then cleared,
                ' so it lasts for only one action.
                If Not NRndDmg Then FightChara(i).Damage.Value = RndDmg(FightChara(i).Damage.Value)
            End If
        Next i
        NRndDmg = False
    End Sub

    ''' <summary>
    ''' ダメージを反映する
    ''' </summary>
    Private Sub CheckDamage()
        Dim i As Integer
        For i = 0 To Heroes.HeroLen + FEnemyNum - 1
            If FightChara(i).Damage.IsDamaged Then
                ' A missed fighter still counts as damaged so its number is shown, but as 0. All
                ' fighters share one DmgKind, so one pass changes one stat.
                If FightChara(i).Damage.IsMissed Then FightChara(i).Damage.Value = 0
                FightChara(i).AddStatus(DmgKind, -FightChara(i).Damage.Value)
                If i < Heroes.HeroLen Then heroespanel.ShowHPMP(i)
                FAni = EFANI.NUMBER
                EveWait = EveCount + 1
            End If
        Next i
    End Sub

#End Region

#Region "Finish"

    ''' <summary>
    ''' 戦闘終了
    ''' </summary>
    ''' <param name="fr">結果</param>
    ''' <remarks></remarks>
    Public Sub EndFight(ByVal fr As FIGHT_RESULT)
        'プレイ中のパーティーが生き返らないものの場合
        If IsEndedWithDeathParty(FPartyNum) = False Then
            'すこしだけ生かす
            For i As Integer = 0 To Heroes.HeroLen - 1
                ' Unless the party keeps its dead, heroes at 0 HP or less are brought back with 1
                ' HP.
                If Heroes.Hero(i).HP <= 0 Then
                    Heroes.Hero(i).HP = 1
                    heroespanel.ShowHPMP(i)
                End If
            Next i
        End If

        FightResult = fr
        ' Experience and money of enemies felled in a fight that was not won are lost with it.
        GExp = 0
        GMoney = 0

        ' FightBool False makes StartTurn's loop stop after the current fighter.
        FightBool = False
        EveMode = 0
        'メニューを開くときはウィンドウを広げる（字数）
        MenuWidthSet(96, False)
        MenuWidthSet(96, True)
        '速度を定常に
        SpeedSet()

        '背景をやや隠す
        frmMain.lblMain.Text = ""

        mci.PlayFile(mapdat.GetMidiByMap(PPlace.M), True)
        EveNum = 1
        ' The map's music restarts on a loop. For an event battle, EveWait is then set from
        ' EveStack(0) and the event flag is cleared, so escape is possible again in later fights.
        MAni = EMANI.CHECK

        '戦闘時は常に物語進行用ストックデータをリセットする
        If EFightBool Then
            '物語進行用ストックデータをイベントリスナーに送る
            EveWait = EveStack(0)
            '物語進行用フラグをリセット
            EFightBool = False
        End If
    End Sub

    ''' <summary>
    ''' アイテムを落とす
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FallItem()
        Dim ItemI As Integer = -1

        ' On its EStart step, the drop is chosen from the party number and added to the bag.
        If EStart() Then
            ItemI = -1
            'アイテムを落としていく
            Select Case FPartyNum
                Case 3 '毒蛾数匹
                    ItemI = 10 '毒針で攻撃
                Case 40 'スライムベス、ブラッドハンドの複合パーティー
                    ' Of the three outcomes, two drop an item and one drops nothing.
                    Select Case Int(Rnd() * 3)
                        Case 0 'スライムベスのモンスター格闘場
                            ItemI = 68 'スライムボール
                        Case 1 '闇の商人（メルキドへ）
                            ItemI = 69 '闇の装飾品
                    End Select
            End Select

            If ItemI >= 0 Then
                Heroes.AddItem(ItemI)
            End If
        End If

        ' Either the message or a bare EStart call follows, so the number of steps does not depend
        ' on a drop. ItemI stays -1 unless the EStart step above picked an item.
        If ItemI >= 0 Then
            MsgSet("敵は" & Item(ItemI).Name & "を落としていった。")
        Else
            EStart()
        End If
    End Sub

#End Region

#Region "Death"

    ''' <summary>
    ''' 敵の死亡処理
    ''' </summary>
    Public Sub FDthAni()
        Dim i As Integer

        If EStart() Then
            For i = 0 To FEnemyNum - 1
                ' FightIndex is one-based so that 0 can mean none; FCharaLoad compares against
                ' FightIndex - 1.
                FightIndex = i + 1
                ' One newly dead enemy is handled per call: its experience and money are added and
                ' its fall animation starts. The Not Death test keeps an enemy from being counted
                ' twice once its Death flag is set, and other dead enemies wait for the next
                ' FDthAni call.
                If Not FEnemy(i).Death And FEnemy(i).HP <= 0 Then
                    GExp += Enemy(FEnemy(i).Ref).GetExp
                    GMoney += Enemy(FEnemy(i).Ref).GetMoney
                    frmMain.lblMain.Text = Enemy(FEnemy(i).Ref).Name & "を倒した!!"
                    FAni = EFANI.DYING_ENEMY
                    EveWait = EveCount
                    Exit For
                End If
            Next i
            ' When no animation was chosen, no enemy is marked as falling.
            If FAni = EFANI.NONE Then FightIndex = 0
        End If

        ' This is called outside the EStart block; FCheckDeath makes its own EStart check.
        FCheckDeath()
    End Sub

    ''' <summary>
    ''' 死亡確認
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FCheckDeath()
        If EStart() Then
            For i As Integer = 0 To Heroes.HeroLen + FEnemyNum - 1
                FightChara(i).CheckDeath()
            Next i
        End If
    End Sub

    ''' <summary>
    ''' 次の敵を見る
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FAdjustObject()
        If EStart() Then
            ' Heroes aimed at a dead enemy are moved to the first living enemy in index order.
            ' FirstLiving stays -1 when no enemy is left.
            Dim FirstLiving As Integer = -1
            For i As Integer = Heroes.HeroLen To Heroes.HeroLen + FEnemyNum - 1
                If FightChara(i).Death = False Then
                    FirstLiving = i
                    Exit For
                End If
            Next i
            For i As Integer = 0 To Heroes.HeroLen - 1
                '生きている敵にターゲット指定しているとき
                If FightChara(i).Action.Obj >= Heroes.HeroLen Then
                    '対象の敵が見つかっていて死んだとき
                    If FightChara(FightChara(i).Action.Obj).Death = True Then
                        FightChara(i).Action.Obj = FirstLiving
                    End If
                End If
            Next i
        End If
    End Sub

#End Region

#Region "Lose"

    ''' <summary>
    ''' 負け処理に移るかを決める
    ''' </summary>
    ''' <param name="index">対象パーティー（既に定数から変換している）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLoseableParty(ByVal index As Integer) As Boolean
        ' Returns True for parties whose loss does not call ResetGame in FLose.
        Dim ReturnV As Boolean = False
        Select Case index
            'とりあえずデフォルトは無視
            Case 36, 39, 44 'ジャイアントバット 3匹以上, オーク 2匹, ドラゴンキラー 3匹
                ReturnV = True
        End Select
        IsLoseableParty = ReturnV
    End Function

    ''' <summary>
    ''' 負け後、死が維持されるかを決める
    ''' </summary>
    ''' <param name="index">対象パーティー（既に定数から変換している）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsEndedWithDeathParty(ByVal index As Integer) As Boolean
        ' Returns True to keep heroes at 0 HP after the fight; otherwise EndFight revives them
        ' with 1 HP.
        Dim ReturnV As Boolean = False
        Select Case index
            Case 44 'ドラゴンキラー 3匹
                '(DQ4では、負け後、再びドラクエ4住人のパーティーで旅を再開する。全滅する場合と所持金総額がマイナスの時同じイベント。死が維持されるかで条件分岐をする)
                ReturnV = True
        End Select
        IsEndedWithDeathParty = ReturnV
    End Function

    ''' <summary>
    ''' 戦闘中に負けたとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FLose()
        If EStart() Then
            Dim i As Integer
            ' The loss fires only when the loop reaches the last hero without finding one alive.
            For i = 0 To Heroes.HeroLen - 1
                If FChara(i).Death = False Then
                    Exit For
                ElseIf i = Heroes.HeroLen - 1 Then
                    EndFight(FIGHT_RESULT.LOST)
                    If IsLoseableParty(FPartyNum) = False Then ResetGame()
                End If
            Next
        End If
    End Sub

#End Region

#Region "Win"

    ''' <summary>
    ''' 戦闘に勝利したとき
    ''' </summary>
    Public Sub FWin()
        '戦闘に勝利した瞬間を判定する
        Static FEnemy_WinBool As Boolean
        ' Both values are Static, so they last across calls. The win flag stays set until the
        ' final step of the win sequence clears it, and memLID carries the learned spell from the
        ' step that finds it to the step that shows it.
        Static memLID As Integer

        ' The win flag is set only when the scan reaches the last enemy and all are dead.
        If EStart() Then
            '敵がすべて死んでいる場合のみ
            For i As Integer = 0 To FEnemyNum - 1
                If FEnemy(i).Death = False Then
                    Exit For
                ElseIf i = FEnemyNum - 1 Then
                    FEnemy_WinBool = True
                End If
            Next i
        End If

        '勝利したとき
        If FEnemy_WinBool Then
            ' Gains are reported before they are handed out.
            MsgSet("戦いに勝利した!!")
            MsgSet(GExp & "の経験値と" & GMoney & "サニーを獲得した。")

            FallItem()

            'パーティーの経験値・お金を生存者に割り振る
            For i As Integer = 0 To Heroes.HeroLen - 1
                ' Only living heroes get experience, on its EStart step, and each survivor gets
                ' the full amount rather than a share.
                If EStart() And Not FChara(i).Death Then
                    Heroes.Hero(i).Exp += GExp
                End If
                ' Level still holds the old value here and is updated at the end of the loop, so
                ' this comparison finds whether the new experience reaches a higher level. The
                ' Else branch keeps the same number of steps without a message.
                If Heroes.Hero(i).Level < herodat.ExpLV(Heroes.Hero(i).Ref, Heroes.Hero(i).Exp) Then
                    MsgSet(Heroes.Hero(i).Name & "はレベルアップ!!")
                Else
                    EStart()
                End If
                '魔法を学ぶ
                If EStart() Then
                    ' memLID is the spell for the level reached, or -1 when the level did not
                    ' change.
                    memLID = Heroes.Hero(i).InitLearnedMagic(herodat.ExpLV(Heroes.Hero(i).Ref, Heroes.Hero(i).Exp))
                    '現在より前のレベルなら学ばない
                    If Heroes.Hero(i).Level = herodat.ExpLV(Heroes.Hero(i).Ref, Heroes.Hero(i).Exp) Then
                        memLID = -1
                    End If
                End If
                If memLID >= 0 Then
                    MsgSet(Heroes.Hero(i).Name & "は" & Magic(memLID).Name & "を覚えた!!")
                Else
                    EStart()
                End If
                '経験値的なレベルアップ
                If EStart() Then
                    ' The level and stats are updated, and the hero panel is redrawn.
                    Heroes.Hero(i).Level = herodat.ExpLV(Heroes.Hero(i).Ref, Heroes.Hero(i).Exp)
                    Heroes.Hero(i).SetHeroStatusByLevel(False)
                    heroespanel.ShowAll(i)
                End If
            Next i

            If EStart() Then
                Heroes.HMoney += GMoney

                GExp = 0
                GMoney = 0

                '戦闘終了用変数設定
                FEnemy_WinBool = False

                ' Totals and the win flag are cleared before EndFight ends the fight.
                EndFight(FIGHT_RESULT.WON)
            End If
        Else
            ' Without a win, EveCount is advanced by the steps the win branch would take: five
            ' outside the hero loop (two messages, two from FallItem and the final EStart) and
            ' five per hero.
            EveCount += 5 + Heroes.HeroLen * 5
        End If
    End Sub

#End Region

#Region "Sound"

    ''' <summary>
    ''' 効果音を鳴らす（基本的に戦闘効果音）
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    ''' <remarks></remarks>
    Public Sub FSound(ByVal Index As Integer)
        ' Only spells have sounds here; FDamage plays the attack sound.
        Select Case FightChara(Index).Action.Act
            Case FightInfo.FIGHT_ACT.UseMagic '魔法使用
                Select Case Magic(FightChara(Index).Action.Index).Kind
                    Case EMAGICKIND.ATK_FIRE '火
                        PSound("FIRE")
                    Case EMAGICKIND.ATK_ICE '氷
                        PSound("ICE")
                    Case EMAGICKIND.ATK_THUNDER '雷
                        PSound("THUNDER")
                    Case EMAGICKIND.ATK_WIND '風
                        PSound("WIND")
                    Case EMAGICKIND.RECOVER '回復
                        PSound("RECOVER")
                    Case EMAGICKIND.SDN_STR, EMAGICKIND.SDN_DEF, EMAGICKIND.SDN_FAST, EMAGICKIND.SDN_MSTR, EMAGICKIND.SDN_MDEF '効果低下
                        PSound("DOWN")
                    Case EMAGICKIND.SUP_STR, EMAGICKIND.SUP_DEF, EMAGICKIND.SUP_FAST, EMAGICKIND.SUP_MSTR, EMAGICKIND.SUP_MDEF '効果上昇
                        PSound("UP")
                    Case Else
                        PSound("ELSE")
                End Select
        End Select
    End Sub

#End Region

#Region "Test"

    ''' <summary>
    ''' 状態異常の表示テスト
    ''' </summary>
    Public Sub StatusTest()
        Dim i As Integer
        ' Sets poison on every hero, for checking the status icons that FCharaLoad draws.
        For i = 0 To UBound(FChara)
            FChara(i).Poison = True
        Next i
    End Sub

#End Region

End Module
End Namespace
