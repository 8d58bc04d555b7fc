''' <summary>
''' Drives the field menu through Game.Menu and Press and checks what its screens show and change:
''' the status page, backing out with Escape or X, using and paging items, field magic, changing
''' equipment, the settings, and closing the game. Menu picks entries by position. Entry 0 is
''' status, 1 items, 2 magic, 3 equipment and 4 system, with a hero or system command as the second
''' argument where the entry needs one. Each test starts from NewGame in town.
''' </summary>
<TestFixture>
Public Class MenuTests

    <SetUp>
    Public Sub NewTown()
        NewGame()
    End Sub

    <Test>
    Public Sub StatusShowsLevelExperienceStatsWithBonusesEquipmentAndMoney()
        Heroes.Hero(0).IArm = 1
        ' SetEquipValue must follow the direct IArm change so that the derived stats include it.
        Heroes.Hero(0).SetEquipValue()
        Heroes.Hero(0).Exp = 5
        Heroes.HMoney = 42
        Menu(0, 0)
        Assert.That(frmMain.fraStatus.Text, [Is].EqualTo(Chara1 & "(レベル 1)"))
        Assert.That(Status(0), [Is].EqualTo("経験値 5"))
        ' With 5 experience, "あと11" means that level 2 lies at 5 + 11 = 16 points.
        Assert.That(Status(1), [Is].EqualTo("あと11"))
        Assert.That(Status(4), [Is].EqualTo("体力 30 / 30"))
        Assert.That(Status(6), [Is].EqualTo("攻撃 14 + " & Item(0).Num))
        Assert.That(Status(13), [Is].EqualTo("武器 " & Item(0).Name))
        Assert.That(Status(20), [Is].EqualTo("金 42 サニー"))
    End Sub

    <Test>
    Public Sub EscapeOrXBacksOutOfEachLevel()
        Menu(0, 0)
        ' Escape closes the status page and leaves the hero list. X backs out one level more to
        ' the main menu (MnuNum 1), and Escape closes that (MnuNum 0).
        Press(Keys.Escape)
        Assert.That(frmMain.fraStatus.Visible, [Is].False)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {Chara1}))
        Press(Keys.X)
        Assert.That(MnuNum, [Is].EqualTo(1))
        Press(Keys.Escape)
        Assert.That(MnuNum, [Is].EqualTo(0))
        ' With no menu open, Down walks the player from y 9 to 10.
        Press(Keys.Down)
        Assert.That(PPlace.Y, [Is].EqualTo(10))
    End Sub

    <Test>
    Public Sub ARecoveryItemHealsTheChosenHeroAndIsOfferedWhileSomeAreLeft()
        AddHero(1, 1)
        Heroes.AddItem(8)
        Heroes.AddItem(8)
        Heroes.AddItem(0)
        Heroes.Hero(1).HP = 1
        ' Opening the item list shows the highlighted item's comment as the message.
        Menu(1)
        Assert.That(Message(), [Is].EqualTo(Item(8).Comment))
        Press(Keys.Space, Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {Chara1, Chara2, "キャンセル"}))
        ' Down picks the second hero, the one at 1 HP.
        Press(Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo(Chara2 & "のHPが回復した!!"))
        Assert.That(Heroes.Hero(1).HP, [Is].GreaterThan(1))
        Assert.That(Frame(1).Controls.Cast(Of Control).Select(Function(c) c.Text), Has.Member(CStr(Heroes.Hero(1).HP)))
        ' Because a second item 8 is left, the game asks again whom to heal.
        Press(Keys.Space)
        Assert.That(Heroes.CountHItem(8), [Is].EqualTo(1))
        Assert.That(Message(), [Is].EqualTo("誰を回復させますか？"))
        ' Picks キャンセル, third in the list, so the remaining item is not used.
        Press(Keys.Space, Keys.Down, Keys.Down, Keys.Space)
        Assert.That(EveMode, [Is].EqualTo(0))
        Assert.That(Heroes.CountHItem(8), [Is].EqualTo(1))

        Menu(1)
        Press(Keys.Down)
        Assert.That(Message(), [Is].EqualTo(Item(0).Comment))
        Press(Keys.Space)
        ' Item 0 cannot be used outside a fight, and the refusal leaves the stock unchanged.
        Assert.That(Message(), [Is].EqualTo("このアイテムは移動中は使えません。"))
        Ack()
        Assert.That(Heroes.CountHItem(0), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub TheItemListPagesByFourteen()
        ' Fifteen items overflow a 14-entry page. Page 1 holds items 0 to 13 with 戻る in slot 14,
        ' and page 2 starts with item 14.
        For i As Integer = 0 To 14
            Heroes.AddItem(i)
        Next i
        Menu(1)
        Assert.That(frmMain.fraStatus.Text, [Is].EqualTo("アイテム(1/2)"))
        Assert.That(Status(14), [Is].EqualTo("戻る"))
        Press(Keys.Right)
        Assert.That(frmMain.fraStatus.Text, [Is].EqualTo("アイテム(2/2)"))
        Assert.That(Status(0), [Is].EqualTo(Item(14).Name))
        Press(Keys.Left)
        Assert.That(Status(0), [Is].EqualTo(Item(0).Name))
    End Sub

    <Test>
    Public Sub MagicHealsWhileMPLastsTeleportsAndRefusesTheRest()
        AddHero(1, 1)
        Heroes.Hero(1).HP = 1
        Heroes.Hero(0).AddLearnedMagic(8)
        Heroes.Hero(0).AddLearnedMagic(0)
        Heroes.Hero(0).AddLearnedMagic(25)
        Menu(2, 0)
        ' Three spells fill slots 0 to 2, so 戻る lands in slot 3, and slot 4 shows the first
        ' spell's MP cost.
        Assert.That(Status(3), [Is].EqualTo("戻る"))
        Assert.That(Status(4), [Is].EqualTo(CStr(Magic(8).UseMP)))
        Press(Keys.Space, Keys.Space, Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo(Chara2 & "のHPが回復した!!"))
        Press(Keys.Space)
        ' The check assumes the new hero starts with 15 MP.
        Assert.That(Heroes.Hero(0).MP, [Is].EqualTo(15 - Magic(8).UseMP))
        Assert.That(Message(), [Is].EqualTo("誰を回復させますか？"))
        Press(Keys.Space, Keys.Down, Keys.Down, Keys.Space)

        Menu(2, 0)
        ' Spell 0 is refused outside fights.
        Press(Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo("この魔法は移動中は使えません。"))
        Ack()

        ' One MP short of spell 25's cost is refused, while exactly its cost is accepted and
        ' leaves 0 MP.
        Heroes.Hero(0).MP = Magic(25).UseMP - 1
        Menu(2, 0)
        Press(Keys.Down, Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo("MPが足りません。"))
        Ack()
        Heroes.Hero(0).MP = Magic(25).UseMP
        Menu(2, 0)
        Press(Keys.Down, Keys.Down, Keys.Space)
        ' Spell 25 moves the party to map 28 at (5,7) and closes the menu (EveMode 0).
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y, Heroes.Hero(0).MP, EveMode}, [Is].EqualTo(New Integer() {28, 5, 7, 0, 0}))
    End Sub

    <Test>
    Public Sub EquipmentChangesAmongThePartysItemsAndTheStatsFollow()
        Heroes.AddItem(0)
        Heroes.AddItem(10)
        Heroes.AddItem(1)
        Menu(3, 0)
        Assert.That(Status(0), [Is].EqualTo("なし"))
        ' Right steps the weapon slot from なし to item 10 and then to item 0. Equipping takes the
        ' item out of the stock and puts the previous weapon back.
        Press(Keys.Right)
        Assert.That(Status(0), [Is].EqualTo(Item(10).Name))
        Assert.That(Heroes.Hero(0).EStr, [Is].EqualTo(Item(10).Num))
        Press(Keys.Right)
        Assert.That(Status(0), [Is].EqualTo(Item(0).Name))
        Assert.That(Heroes.CountHItem(10), [Is].EqualTo(1))
        Assert.That(Heroes.CountHItem(0), [Is].EqualTo(0))
        ' Down moves to the second slot, where Right puts on item 1 and sets EDef.
        Press(Keys.Down, Keys.Right)
        Assert.That(Status(1), [Is].EqualTo(Item(1).Name))
        Assert.That(Heroes.Hero(0).EDef, [Is].EqualTo(Item(1).Num))
        Press(Keys.Escape, Keys.Escape, Keys.Escape)
        Menu(0, 0)
        ' The status page shows base defence 7 plus the worn item's Num.
        Assert.That(Status(7), [Is].EqualTo("防御 7 + " & Item(1).Num))
    End Sub

    <Test>
    Public Sub TakingTheWeaponOffTakesItsPowerOff()
        Heroes.AddItem(0)
        Menu(3, 0)
        Press(Keys.Right)
        Assert.That(Heroes.Hero(0).EStr, [Is].EqualTo(Item(0).Num))
        ' Left from the only weapon returns to なし, clearing EStr and putting the weapon back in
        ' the stock.
        Press(Keys.Left)
        Assert.That(Status(0), [Is].EqualTo("なし"))
        Assert.That(Heroes.Hero(0).EStr, [Is].EqualTo(0))
        Assert.That(Heroes.CountHItem(0), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub SettingsTurnSoundAndMusicAndSetTheSpeed()
        ' Fixed starting values keep the test free of earlier tests' settings, and the same values
        ' are restored at the end.
        SetWaveBool(True)
        SetMidiBool(True)
        SpeedNum = 1
        SpeedSet()
        Menu(4, 2)
        Assert.That(New String() {Status(0), Status(1), Status(2)}, [Is].EqualTo(New String() {"ON", "ON", "普通"}))
        ' Right on sound and Left on music both switch them OFF, and Right on speed gives 速い.
        Press(Keys.Right, Keys.Down, Keys.Left, Keys.Down, Keys.Right)
        Assert.That(New String() {Status(0), Status(1), Status(2)}, [Is].EqualTo(New String() {"OFF", "OFF", "速い"}))
        ' 速い sets the timer interval to 50 ms, and two Left presses from there give 150.
        Assert.That(New Object() {SoundBool, MidiBool, frmMain.tmrMain.Interval}, [Is].EqualTo(New Object() {False, False, 50}))
        Press(Keys.Left, Keys.Left)
        Assert.That(frmMain.tmrMain.Interval, [Is].EqualTo(150))
        Press(Keys.Escape, Keys.Escape, Keys.Escape)
        SetWaveBool(True)
        SetMidiBool(True)
    End Sub

    <Test>
    Public Sub ゲーム終了AndF5CloseTheGame()
        ' Both ways of closing dispose the main window, so Start runs again between them and in
        ' Finally to leave a live game for later tests.
        Try
            Menu(4, 3)
            Assert.That(frmMain.IsDisposed)
            Game.Start()
            Press(Keys.Space)
            Press(Keys.F5)
            Assert.That(frmMain.IsDisposed)
        Finally
            Game.Start()
        End Try
    End Sub

End Class
