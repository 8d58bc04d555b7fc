<TestFixture>
Public Class BattleTests

    <SetUp>
    Public Sub NewField()
        NewGame()
        mdlMain.Switch(1) = 3
        Heroes.Hero(0).MHP = 999
        Heroes.Hero(0).HP = 999
    End Sub

    <Test>
    Public Sub EscapingAfterAKillPaysNothingIntoTheNextVictory()
        Seed(3)
        Encounter()
        FEnemy(0).HP = 1
        ' The first turn kills enemy 0; then 逃げる until it works.
        Fight(Sub()
                  If FEnemy(0).Death Then
                      Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Space)
                  Else
                      Press(Keys.Space, Keys.Space)
                  End If
              End Sub)
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.ESCAPED))
        Encounter()
        Dim expected As Integer = 0
        For Each e As FightInfo In FEnemy
            expected += Enemy(e.Ref).GetExp
        Next e
        Fight([until]:=Function() Message().EndsWith("を獲得した。"))
        Dim reward As String = Message()
        Fight()
        Assert.That(reward, Does.StartWith(expected & "の経験値と"))
    End Sub

    <Test>
    Public Sub TheEscapeSpellLeavesTheFightInsteadOfLockingIt()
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
        Heroes.Hero(0).HP = 10
        Seed(2)
        Encounter()
        For Each e As FightInfo In FEnemy
            e.Str = 0
        Next e
        ' Both heroes use the one 薬草 on セウディ in the same turn.
        Fight(Sub() Press(Keys.Down, Keys.Space, Keys.Space, Keys.Space, Keys.Space),
              Function() Heroes.HItemLen = 0 AndAlso MnuNum = 1)
        Dim healed As Integer = Heroes.Hero(0).HP - 10
        Fight()
        ' One heal is at most 1.2 times Num and one more; two would be far above it.
        Assert.That(healed, [Is].AtMost(Item(8).Num * 1.2 + 1))
    End Sub

End Class
