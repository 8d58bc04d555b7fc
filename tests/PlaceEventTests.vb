''' <summary>
''' Moves the player next to town and forest events and checks their effects: people who talk, the
''' inn, shops, chests and pots, the locked door with its switch and key, the barrel, companions
''' joining, the guard, map exits, random encounters and the forest boss. Place sets the player
''' beside an event, and the arrow key facing it triggers it. Ack then clears the remaining messages
''' so that the next step starts from free movement. Some tests set Switch(1), which decides whether
''' the guard still blocks the way out.
''' </summary>
<TestFixture>
Public Class PlaceEventTests

    <SetUp>
    Public Sub NewTown()
        NewGame()
    End Sub

    <Test>
    Public Sub ATownspersonTalksAndTurnsToThePlayer()
        Place(2, 6, 9)
        ' The person above the player shows Ref 41 before talking and 40 after turning toward the
        ' player.
        Assert.That(Map.GetPeople(6, 8).Ref, [Is].EqualTo(41))
        Press(Keys.Up)
        Assert.That(Message(), [Is].EqualTo("町の人「ここは" & City1 & "の町です。」"))
        Assert.That(Map.GetPeople(6, 8).Ref, [Is].EqualTo(40))
        ' Bumping into the person talks instead of moving, so y stays 9.
        Assert.That(PPlace.Y, [Is].EqualTo(9))
    End Sub

    <Test>
    Public Sub TheInnHealsForItsPriceOrTurnsThePlayerAway()
        Heroes.HMoney = 15
        Heroes.Hero(0).HP = 3
        Place(2, 3, 4)
        ' Up faces the innkeeper, and two Spaces reach the yes/no choice.
        Press(Keys.Up, Keys.Space, Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"はい", "いいえ"}))
        Press(Keys.Space)
        Assert.That(Message(), [Is].EqualTo("全員のステータスが回復した!!"))
        Assert.That(Heroes.Hero(0).HP, [Is].EqualTo(Heroes.Hero(0).MHP))
        ' The stay costs 10, so 15 money leaves 5.
        Assert.That(Heroes.HMoney, [Is].EqualTo(5))
        ' The character frame must already show the restored HP.
        Assert.That(Frame(0).Controls.Cast(Of Control).Select(Function(c) c.Text), Has.Member(CStr(Heroes.Hero(0).MHP)).And.Member("30"))
        Ack()

        Heroes.HMoney = 20
        ' With 20 money, choosing いいえ leaves without paying.
        Press(Keys.Up, Keys.Space, Keys.Space, Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo("宿の人「それは残念です。またのお越しをお待ちしております。」"))
        Ack()

        Heroes.HMoney = 9
        ' 9 is below the price of 10, so the innkeeper refuses before any choice and the money
        ' stays 9.
        Press(Keys.Up, Keys.Space)
        Assert.That(Message(), [Is].EqualTo("しかしどうやら金が足りないようなので泊まれません。」"))
        Ack()
        Assert.That(Heroes.HMoney, [Is].EqualTo(9))
    End Sub

    <Test>
    Public Sub ShopsSellEquipmentOneAtATimeAndOthersByOneFiveOrTenWithinTheMoney()
        Heroes.HMoney = 60
        Place(2, 7, 4)
        Press(Keys.Up)
        Assert.That(Status(0), [Is].EqualTo("木剣"))
        Press(Keys.Space, Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"はい", "いいえ"}))
        Press(Keys.Space, Keys.Space)
        Assert.That(Heroes.CountHItem(0), [Is].EqualTo(1))
        ' Item 0 costs 10 of the 60, and the shop stays open (StaMode 3) for more purchases.
        Assert.That(Heroes.HMoney, [Is].EqualTo(50))
        Assert.That(StaMode, [Is].EqualTo(3))
        Press(Keys.Escape)

        Place(2, 11, 4)
        ' Three Downs move to item 16 in the item shop, which offers counts instead of one at a
        ' time.
        Press(Keys.Up, Keys.Down, Keys.Down, Keys.Down)
        Press(Keys.Space, Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"1個", "5個", "10個", "買わない"}))
        Press(Keys.Down, Keys.Space, Keys.Space)
        Assert.That(Heroes.CountHItem(16), [Is].EqualTo(5))
        ' 5個 takes all 50 remaining, so one unit costs 10.
        Assert.That(Heroes.HMoney, [Is].EqualTo(0))
        Press(Keys.Space, Keys.Space, Keys.Space)
        ' Another purchase with no money left is refused, and the count stays at 5.
        Assert.That(Message(), [Is].EqualTo("道具屋の人「どうやらお金が足りないようですね。」"))
        Press(Keys.Space, Keys.Escape)
        Assert.That(Heroes.CountHItem(16), [Is].EqualTo(5))
        Assert.That(frmMain.fraStatus.Visible, [Is].False)
    End Sub

    <Test>
    Public Sub TheRecycleShopBuysAtHalfPriceButNotWhatHasNoPrice()
        Heroes.AddItem(17)
        Heroes.AddItem(8)
        Place(2, 15, 4)
        Press(Keys.Up, Keys.Space)
        ' Item 17 has no price, so the shop refuses it, and Down moves on to item 8.
        Assert.That(Message(), [Is].EqualTo(Sell & "の人「そのアイテムは売ることができません。」"))
        Press(Keys.Space, Keys.Down, Keys.Space, Keys.Space, Keys.Space)
        Assert.That(Message(), [Is].EqualTo(Sell & "の人「ありがとうございます。」"))
        Press(Keys.Space, Keys.Escape)
        ' Item 8 sells for half its price with integer division.
        Assert.That(Heroes.HMoney, [Is].EqualTo(Item(8).Price \ 2))
        Assert.That(Heroes.CountHItem(8), [Is].EqualTo(0))
        Assert.That(Heroes.CountHItem(17), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub AChestGivesOnceAndThePotsNoteIsReadWholeEachTime()
        Place(2, 20, 3)
        Press(Keys.Up)
        ' The chest gives three of item 8 on the first search and nothing after that.
        Assert.That(Message(), [Is].EqualTo("薬草を3個手に入れた!!"))
        Ack()
        Press(Keys.Up)
        Assert.That(Message(), [Is].EqualTo("もう何もない。"))
        Ack()
        Assert.That(Heroes.CountHItem(8), [Is].EqualTo(3))

        Place(2, 22, 3)
        ' The pot gives 50 money only the first time, but its note is shown in full on every
        ' search.
        For Each expected As String In New String() {"50サニーを手に入れた!!", "もう何もない。"}
            Press(Keys.Up)
            Assert.That(Message(), [Is].EqualTo(expected))
            Press(Keys.Space)
            Assert.That(Message(), [Is].EqualTo("壺の底に紙が貼ってある。"))
            Press(Keys.Space)
            Assert.That(Message(), [Is].EqualTo("「" & Dungeon1 & "の奥には恐ろしい花が咲く」"))
            Ack()
        Next expected
        Assert.That(Heroes.HMoney, [Is].EqualTo(50))
    End Sub

    <Test>
    Public Sub TheLockedDoorOpensByTheSwitchOrByTheKey()
        Place(4, 19, 8)
        Press(Keys.Right)
        ' Without the switch or the key, the door to the right of (19,8) stays shut.
        Assert.That(Message(), [Is].EqualTo("鍵が厳重にかかっている。"))
        Ack()
        Place(4, 10, 13)
        ' Down faces the switch below (10,13), and the Spaces press it and acknowledge.
        Press(Keys.Down, Keys.Space, Keys.Space, Keys.Space)
        Assert.That(Message(), [Is].EqualTo("スイッチを押した。何かが動く音がした。"))
        Ack()
        Place(4, 19, 8)
        Press(Keys.Right)
        Assert.That(Message(), [Is].EqualTo("鍵が開いた。"))
        Ack()
        Press(Keys.Right, Keys.Right)
        ' Two steps right pass through the opened door to x 21.
        Assert.That(PPlace.X, [Is].EqualTo(21))

        ' NewGame clears the switch, so in this half the door opens by the key from below (5,13)
        ' alone.
        NewGame()
        Place(4, 5, 13)
        Press(Keys.Down)
        Assert.That(Message(), [Is].EqualTo("森の鍵を手に入れた!!"))
        Ack()
        Place(4, 19, 8)
        Press(Keys.Right)
        Assert.That(Message(), [Is].EqualTo("鍵が開いた。"))
    End Sub

    <Test>
    Public Sub TheBarrelBreaksOpen()
        Place(4, 35, 7)
        ' The barrel below (35,7) blocks the way until it breaks, after which the next Down moves
        ' onto its tile.
        Press(Keys.Down)
        Assert.That(Message(), [Is].EqualTo("樽を壊した。"))
        Ack()
        Press(Keys.Down)
        Assert.That(PPlace.Y, [Is].EqualTo(8))
    End Sub

    <Test>
    Public Sub TheCompanionsJoinOneByOneAndOnlyOnce()
        ' Each companion stands above one of these tiles on map 2 and joins in order. HeroLen
        ' grows by one, and frame i + 1 shows the new name.
        Dim places As Integer()() = {New Integer() {4, 13}, New Integer() {8, 13}, New Integer() {20, 13}}
        Dim names As String() = {Chara2, Chara3, Chara4}
        For i As Integer = 0 To 2
            Place(2, places(i)(0), places(i)(1))
            Press(Keys.Up, Keys.Space)
            Assert.That(Message(), [Is].EqualTo(names(i) & "が仲間になった!!"))
            Ack()
            Assert.That(Heroes.HeroLen, [Is].EqualTo(i + 2))
            Assert.That(Frame(i + 1).Visible)
            Assert.That(Frame(i + 1).Text, [Is].EqualTo(names(i)))
        Next i
        ' Talking to the last companion again gives a plain line and leaves the party at four.
        Press(Keys.Up)
        Assert.That(Message(), [Is].EqualTo(Chara4 & "「一緒にがんばろう!!」"))
        Ack()
        Assert.That(Heroes.HeroLen, [Is].EqualTo(4))
    End Sub

    <Test>
    Public Sub TheGuardBlocksTheWayOutUntilTheElderIsHeard()
        Place(2, 23, 18)
        Press(Keys.Right)
        Assert.That(Message(), Does.StartWith("門番"))
        Ack()
        ' Before the elder is heard, the guard keeps the player at x 23.
        Assert.That(PPlace.X, [Is].EqualTo(23))
        Place(2, 12, 15)
        ' Hearing the elder above (12,15) sets Switch(1) to 3 and removes the guard from (24,18),
        ' so that three steps right reach the field at (4,3).
        Press(Keys.Up, Keys.Space, Keys.Space)
        Assert.That(mdlMain.Switch(1), [Is].EqualTo(3))
        Assert.That(Map.PSearch(24, 18), [Is].EqualTo(-1))
        Place(2, 23, 18)
        Press(Keys.Right, Keys.Right, Keys.Right)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {1, 4, 3}))
    End Sub

    <Test>
    Public Sub EntrancesAndStairsMoveBetweenTheMaps()
        ' Switch(1) is set directly so that the guard is already gone.
        mdlMain.Switch(1) = 3
        Place(1, 4, 3)
        ' Up from field tile (4,3) enters town at (23,18). Down from (24,11) enters map 4 at
        ' (2,2), and Left there leads back to the field at (24,13).
        Press(Keys.Up)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {2, 23, 18}))
        Place(1, 24, 11)
        Press(Keys.Down)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {4, 2, 2}))
        Press(Keys.Left)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {1, 24, 13}))
        Assert.That(EveWait, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub WallsAndTheFieldsEdgeKeepThePlayerAndOtherEdgesLeadToTheField()
        Place(1, 8, 7)
        Press(Keys.Down)
        ' The wall below (8,7) keeps the player in place and only sets the facing direction.
        Assert.That(New Integer() {PPlace.X, PPlace.Y, PPlace.Drc}, [Is].EqualTo(New Integer() {8, 7, 0}))
        Place(1, 0, 2)
        ' The field's own edge holds the player at (0,2) without setting MapOver, while map 28's
        ' edge leads to the field at (4,3).
        Press(Keys.Left)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {1, 0, 2}))
        Assert.That(MapOver, [Is].False)
        Place(28, 9, 5)
        Press(Keys.Right)
        Assert.That(New Integer() {PPlace.M, PPlace.X, PPlace.Y}, [Is].EqualTo(New Integer() {1, 4, 3}))
        Assert.That(MapOver, [Is].False)
    End Sub

    <Test>
    Public Sub EnemiesAppearOnTheFieldButNotInTown()
        Seed(6)
        ' 200 steps in town with seed 6 start no fight. Encounter on the field then meets two
        ' enemies with refs 0 to 3.
        For i As Integer = 1 To 200
            Press(If(i Mod 2 = 0, Keys.Up, Keys.Down))
        Next i
        Assert.That(FightBool, [Is].False)
        Encounter()
        Assert.That(FEnemyNum, [Is].EqualTo(2))
        Assert.That(FEnemy.Select(Function(e) e.Ref), [Has].All.InRange(0, 3))
        Fight()
    End Sub

    <Test>
    Public Sub TheForestBossFightsThenLeavesAndTheTaleEnds()
        For i As Integer = 1 To 3
            AddHero(i, 1)
        Next i
        For Each h As HeroInfo In Heroes.Hero
            ' Str 200 and 999 HP for all four heroes let the default attacks win the boss fight.
            h.Str = 200
            h.MHP = 999
            h.HP = 999
        Next h
        mdlMain.Switch(1) = 3
        Place(4, 42, 14)
        Press(Keys.Right)
        Assert.That(Message(), Does.StartWith("キラーフラワー"))
        ' Space on the boss's message starts a fight with all four heroes, flagged by EFightBool.
        Press(Keys.Space)
        Assert.That(FightBool)
        Assert.That(FPartyNum, [Is].EqualTo(4))
        Assert.That(EFightBool)
        Fight()
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.WON))
        ' Settle lets the after-fight event type its first message.
        Settle()
        Assert.That(Message(), [Is].EqualTo("キラーフラワーは森の奥へ消えていった。"))
        Press(Keys.Space)
        Assert.That(Message(), [Is].EqualTo("こうして" & Dungeon1 & "に平和が戻った。"))
        ' The win moves Switch(1) from 3 to 4 and removes the boss from (43,14).
        Assert.That(mdlMain.Switch(1), [Is].EqualTo(4))
        Assert.That(Map.PSearch(43, 14), [Is].EqualTo(-1))
        Ack()
        Assert.That(EveWait, [Is].EqualTo(0))
    End Sub

End Class
