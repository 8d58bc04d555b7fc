''' <summary>
''' Plays whole fights through the Game module's Encounter and Fight helpers and checks what they
''' lead to: rewards and level-ups after a win, items and spells used from the battle menu, poison,
''' backing out of a hero's choice, escaping by command or by spell, and the item stock within one
''' turn. Each test seeds the random numbers before Encounter so the same enemies and rolls come up
''' on every run. Key sequences passed to Fight walk the battle menu. The until function halts Fight
''' once the awaited effect shows and the hero menu waits again, so state can be checked mid-fight
''' before a final Fight() plays the rest.
''' </summary>
<TestFixture>
Public Class BattleTests

    <SetUp>
    Public Sub NewField()
        NewGame()
        ' Switch(1) at 3 is the value that hearing the elder leaves in PlaceEventTests, after
        ' which the guard no longer blocks the way out of town.
        mdlMain.Switch(1) = 3
        ' 999 HP keeps ordinary enemy hits from ending a fight in defeat before the checked effect
        ' happens.
        Heroes.Hero(0).MHP = 999
        Heroes.Hero(0).HP = 999
    End Sub

    <Test>
    Public Sub AWonFightSharesExperienceAndMoneyRaisesLevelsAndTeachesSpells()
        ' One point short of LVExp(0, 2), so any experience from the win is enough to reach level
        ' 2.
        Heroes.Hero(0).Exp = herodat.LVExp(0, 2) - 1
        Heroes.HMoney = 0
        Seed(7)
        Encounter()
        Dim exp As Integer = 0
        Dim money As Integer = 0
        ' The totals are summed before the fight because the victory message reports them as one
        ' sum over FEnemy.
        For Each e As FightInfo In FEnemy
            exp += Enemy(e.Ref).GetExp
            money += Enemy(e.Ref).GetMoney
        Next e
        Dim seen As New List(Of String)
        ' until never stops the fight. It only records each message shown while EveNum is 2, which
        ' is the state Ack and Fight acknowledge with Space, giving the full message sequence.
        Fight([until]:=Function()
                           If EveNum = 2 Then seen.Add(Message())
                           Return False
                       End Function)
        ' Comparing the whole list checks the order and that no further message, such as a second
        ' level-up or spell, appears.
        Assert.That(seen, [Is].EqualTo(New String() {"敵が現れた!!", "戦いに勝利した!!", exp & "の経験値と" & money & "サニーを獲得した。",
                                                     Chara1 & "はレベルアップ!!", Chara1 & "は" & Magic(0).Name & "を覚えた!!"}))
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.WON))
        Assert.That(Heroes.Hero(0).Level, [Is].EqualTo(2))
        ' The level-up recomputes MHP from the level data, overwriting the 999 set in SetUp.
        Assert.That(Heroes.Hero(0).MHP, [Is].EqualTo(33))
        Assert.That(Heroes.Hero(0).HMagic, [Is].EqualTo(New Integer() {0}))
        Assert.That(Heroes.HMoney, [Is].EqualTo(money))
        ' Control index 3 of the first character frame is the level label, and it must already
        ' show the new level.
        Assert.That(DirectCast(Frame(0).Controls(3), Label).Text, [Is].EqualTo("2"))
    End Sub

    <Test>
    Public Sub AnItemUsedInAFightHealsAndIsUsedUp()
        Heroes.AddItem(8)
        Heroes.Hero(0).HP = 500
        Seed(8)
        Encounter()
        ' Down and four Spaces use the only item on the first hero. Fight stops once the stock is
        ' empty and the hero menu is back.
        Fight(Sub() Press(Keys.Down, Keys.Space, Keys.Space, Keys.Space, Keys.Space), Function() Heroes.HItemLen = 0 AndAlso MnuNum = 1)
        Dim hp As Integer = Heroes.Hero(0).HP
        Fight()
        ' HP is read after the whole turn, so the check is against half of Num (integer division),
        ' leaving room for damage taken that turn.
        Assert.That(hp, [Is].GreaterThan(500 + Item(8).Num \ 2))
    End Sub

    <Test>
    Public Sub ASpellHitsTheChosenEnemyOrAllOfThemAndCostsMP()
        Heroes.Hero(0).AddLearnedMagic(0)
        Heroes.Hero(0).AddLearnedMagic(4)
        Heroes.Hero(0).MP = 15
        Seed(9)
        Encounter()
        ' ファイア on the second enemy.
        Fight(Sub() Press(Keys.Down, Keys.Down, Keys.Space, Keys.Space, Keys.Space, Keys.Down, Keys.Space), Function() Heroes.Hero(0).MP < 15 AndAlso MnuNum = 1)
        Assert.That(Heroes.Hero(0).MP, [Is].EqualTo(15 - Magic(0).UseMP))
        Assert.That(FEnemy(1).HP, [Is].LessThan(FEnemy(1).MHP))
        ' Enemy 0 still at full HP shows that the spell struck only the chosen target.
        Assert.That(FEnemy(0).HP, [Is].EqualTo(FEnemy(0).MHP))
        Fight()

        ' A won fight rebuilds the spells from the level.
        Heroes.Hero(0).AddLearnedMagic(4)
        ' MP is refilled because the first cast spent part of it.
        Heroes.Hero(0).MP = 15
        Encounter()
        ' ファイアオール: 全員.
        Dim offered As String() = Nothing
        Fight(Sub()
                  Press(Keys.Down, Keys.Down, Keys.Space, Keys.Space, Keys.Space)
                  ' The menu is captured while the target choice is showing, before the last Space
                  ' confirms it.
                  offered = MenuItems()
                  Press(Keys.Space)
              End Sub, Function() Heroes.Hero(0).MP < 15 AndAlso MnuNum = 1)
        ' An all-enemy spell offers only 全員 and キャンセル, not single enemies.
        Assert.That(offered, [Is].EqualTo(New String() {"全員", "キャンセル"}))
        Assert.That(Heroes.Hero(0).MP, [Is].EqualTo(15 - Magic(4).UseMP))
        ' No enemy left at full HP means every enemy took damage from the one cast.
        Assert.That(FEnemy.Where(Function(e) e.HP = e.MHP), [Is].Empty)
        Fight()
    End Sub

    <Test>
    Public Sub PoisonHurtsAtTheEndOfEachTurnUntil毒消しCuresIt()
        Heroes.AddItem(16)
        Seed(12)
        Encounter()
        ' With zero strength the enemies deal no damage, so poison is the only thing that lowers
        ' HP.
        For Each e As FightInfo In FEnemy
            e.Str = 0
        Next e
        ' Poison is set on the fight's record FChara, not on the hero.
        FChara(0).Poison = True
        ' The hero takes the fourth command, and Fight stops as soon as HP first falls below 999.
        Fight(Sub() Press(Keys.Down, Keys.Down, Keys.Down, Keys.Space), Function() Heroes.Hero(0).HP < 999 AndAlso MnuNum = 1)
        ' One end-of-turn poison strike must take at least 100.
        Assert.That(Heroes.Hero(0).HP, [Is].AtMost(999 - 100))
        Dim hp As Integer = Heroes.Hero(0).HP
        Fight(Sub() Press(Keys.Down, Keys.Space, Keys.Space, Keys.Space, Keys.Space), Function() Heroes.HItemLen = 0 AndAlso MnuNum = 1)
        Assert.That(FChara(0).Poison, [Is].False)
        ' A loss under 100 this turn shows that poison did not strike again once item 16 was used.
        Assert.That(Heroes.Hero(0).HP, [Is].GreaterThan(hp - 100))
        Fight()
    End Sub

    <Test>
    Public Sub EscapeInTheHeroMenuGoesBackToThePreviousHero()
        AddHero(1, 1)
        Seed(10)
        Encounter()
        ' Stops at the first hero's menu.
        Fight([until]:=Function() MnuNum = 1)
        ' The first hero picks the fourth command, which passes the choice on to the second hero.
        Press(Keys.Down, Keys.Down, Keys.Down, Keys.Space)
        Assert.That(Message(), [Is].EqualTo(Chara2 & "はどうする？"))
        Press(Keys.Escape)
        Assert.That(Message(), [Is].EqualTo(Chara1 & "はどうする？"))
        ' A second Escape at the first hero has no earlier hero to return to, so the same prompt
        ' stays.
        Press(Keys.Escape)
        Assert.That(Message(), [Is].EqualTo(Chara1 & "はどうする？"))
        Fight()
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.WON))
    End Sub

    <Test>
    Public Sub 逃げるSometimesFailsAndNeverLeavesAScriptedFight()
        Seed(11)
        Dim turns As Integer = 0
        ' Each of up to ten fights counts the hero turns that 逃げる needed. A count above one means
        ' an attempt failed, and the loop stops at the first such fight.
        For i As Integer = 1 To 10
            Encounter()
            turns = 0
            Fight(Sub()
                      turns += 1
                      Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Space)
                  End Sub)
            Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.ESCAPED))
            If turns > 1 Then Exit For
        Next i
        Assert.That(turns, [Is].GreaterThan(1), "しかし逃げられなかった。 never came")

        ' Str 300 lets the default attack win the scripted fight.
        Heroes.Hero(0).Str = 300
        ' Stepping right from (42,14) on map 4 starts the boss event, as in PlaceEventTests, and
        ' Space acknowledges its opening message.
        Place(4, 42, 14)
        Press(Keys.Right, Keys.Space)
        turns = 0
        Fight(Sub()
                  turns += 1
                  ' The first three turns try 逃げる and later turns attack. A count above 3 shows
                  ' that the scripted fight did not end by escape.
                  If turns <= 3 Then Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Space) Else Press(Keys.Space, Keys.Space)
              End Sub)
        Assert.That(turns, [Is].GreaterThan(3))
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.WON))
        Ack()
    End Sub

    <Test>
    Public Sub EscapingAfterAKillPaysNothingIntoTheNextVictory()
        Seed(3)
        Encounter()
        ' At 1 HP, enemy 0 dies to the first default attack.
        FEnemy(0).HP = 1
        ' The first turn kills enemy 0; then 逃げる until it works.
        Fight(Sub()
                  ' Once enemy 0 is dead, every later turn tries 逃げる until the party gets away.
                  If FEnemy(0).Death Then
                      Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Space)
                  Else
                      Press(Keys.Space, Keys.Space)
                  End If
              End Sub)
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.ESCAPED))
        ' The next fight's reward must equal only its own enemies' experience, with nothing
        ' carried over from the enemy killed before the escape.
        Encounter()
        Dim expected As Integer = 0
        For Each e As FightInfo In FEnemy
            expected += Enemy(e.Ref).GetExp
        Next e
        ' Stops on the reward message so that it can be read before it is acknowledged.
        Fight([until]:=Function() Message().EndsWith("を獲得した。"))
        Dim reward As String = Message()
        Fight()
        Assert.That(reward, Does.StartWith(expected & "の経験値と"))
    End Sub

    <Test>
    Public Sub TheEscapeSpellLeavesTheFightInsteadOfLockingIt()
        ' Spell 24 is of kind ESCAPE, as StartTests checks.
        Heroes.Hero(0).AddLearnedMagic(24)
        Seed(5)
        Encounter()
        ' 魔法, then the only spell: from then on the game must go on until the party gets away.
        Fight(Sub() Press(Keys.Down, Keys.Down, Keys.Space, Keys.Space))
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.ESCAPED))
    End Sub

    <Test>
    Public Sub TheLastItemCannotBeUsedTwiceInOneTurn()
        AddHero(1, 1)
        Heroes.Hero(1).MHP = 999
        Heroes.Hero(1).HP = 999
        Heroes.AddItem(8)
        ' HP 10 leaves room below 999 to measure the whole heal.
        Heroes.Hero(0).HP = 10
        Seed(2)
        Encounter()
        ' Zero strength keeps enemy hits from shrinking the measured heal.
        For Each e As FightInfo In FEnemy
            e.Str = 0
        Next e
        ' Both heroes use the one 薬草 on セウディ in the same turn.
        Fight(Sub() Press(Keys.Down, Keys.Space, Keys.Space, Keys.Space, Keys.Space),
              Function() Heroes.HItemLen = 0 AndAlso MnuNum = 1)
        ' healed counts all healing the first hero got during that turn.
        Dim healed As Integer = Heroes.Hero(0).HP - 10
        Fight()
        ' One heal is at most 1.2 times Num and one more; two would be far above it.
        Assert.That(healed, [Is].AtMost(Item(8).Num * 1.2 + 1))
    End Sub

End Class
