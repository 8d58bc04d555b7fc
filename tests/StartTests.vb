''' <summary>
''' Checks the program's start-up state, the shipped data tables that the code and tests rely on,
''' and how the character frames follow a hero's removal. The first test restarts the program itself
''' so that it sees a fresh window. The data test loads the tables directly, and the last test
''' begins its own game.
''' </summary>
<TestFixture>
Public Class StartTests

    <Test>
    Public Sub TheProgramStartsWithItsWindowItsPartsAndTheStartChoice()
        ' A restart shows the window as it is before any game begins, with all four frames hidden.
        Game.Start()
        Assert.That(frmMain.Visible)
        Assert.That(New Object() {Heroes, heroespanel, gra, mci, herodat, mapdat, enemydat, shd}, [Has].None.Null)
        For i As Integer = 0 To 3
            Assert.That(Frame(i).Visible, [Is].False)
        Next i
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        ' Space past the start message offers the two start choices.
        Press(Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"最初から", "途中から"}))
    End Sub

    <Test>
    Public Sub TheShippedDataHasTheCountsAndKindsTheCodeReliesOn()
        EnemyLoad()
        ItemLoad()
        MagicLoad()
        ' UBound is the highest index, so the tables hold 60 enemies, 74 items and 41 spells.
        Assert.That(UBound(Enemy), [Is].EqualTo(59))
        Assert.That(UBound(Item), [Is].EqualTo(73))
        Assert.That(UBound(Magic), [Is].EqualTo(40))
        Assert.That(Enemy(40).Name, [Is].EqualTo("アシッドスライム"))

        For Each weapon As Integer In New Integer() {0, 15, 25, 32, 33, 34, 41, 47, 62, 73}
            Assert.That(CType(Item(weapon).Kind, ITEMKIND), [Is].EqualTo(ITEMKIND.WEAPON), Item(weapon).Name)
        Next weapon
        Assert.That(CType(Item(61).Kind, ITEMKIND), [Is].EqualTo(ITEMKIND.PROTECTOR))
        For Each ornament As Integer In New Integer() {6, 7, 23, 30, 42, 53, 67}
            Assert.That(Item(ornament).Kind, [Is].EqualTo(4), Item(ornament).Name)
        Next ornament
        For Each cure As Integer In New Integer() {16, 18, 24}
            Assert.That(Item(cure).Kind, [Is].EqualTo(8), Item(cure).Name)
        Next cure
        For Each it As TItem In Item
            ' No weapon costs less than item 0, and no protector costs less than item 1.
            If it.Kind = ITEMKIND.WEAPON Then Assert.That(it.Price, [Is].AtLeast(Item(0).Price))
            If it.Kind = ITEMKIND.PROTECTOR Then Assert.That(it.Price, [Is].AtLeast(Item(1).Price))
        Next it
        Assert.That(Item.Where(Function(it) it.Kind = ITEMKIND.RECOVER_HP AndAlso it.Price <= 10), [Is].Not.Empty)
        Assert.That(Item.Where(Function(it) it.Kind = ITEMKIND.RECOVER_SP AndAlso it.Price <= 30), [Is].Not.Empty)

        Assert.That(Magic(8).Kind, [Is].EqualTo(EMAGICKIND.RECOVER))
        Assert.That(Magic(24).Kind, [Is].EqualTo(EMAGICKIND.ESCAPE))
        Assert.That(Magic(25).Kind, [Is].EqualTo(EMAGICKIND.TELEPORT))
        ' Every spell can be paid for at the level where HeroData teaches it.
        For ref As Integer = 0 To 3
            For lv As Integer = 1 To 25
                Dim spell As Integer = herodat.GetLearnedMagic(ref, lv)
                If spell < 0 Then Continue For
                ' A new hero built for each level gets its stats from SetHeroStatusByLevel, so MMP
                ' is that level's maximum MP.
                Dim hero As New HeroInfo(herodat)
                hero.Ref = ref
                hero.Level = lv
                hero.SetHeroStatusByLevel(True)
                Assert.That(Magic(spell).UseMP, [Is].AtMost(hero.MMP), Magic(spell).Name)
            Next lv
        Next ref
    End Sub

    <Test>
    Public Sub ARemovedHerosFrameHidesAndTheOthersShowWhoNowStandsThere()
        NewGame()
        AddHero(1, 1)
        AddHero(2, 1)
        Assert.That(Frame(2).Visible)
        Assert.That(Frame(2).Text, [Is].EqualTo(Chara3))
        ' Removing hero 0 shifts the others down one frame, and the third frame, now unused,
        ' hides.
        RemoveHero(0)
        Assert.That(Frame(0).Text, [Is].EqualTo(Chara2))
        Assert.That(Frame(1).Text, [Is].EqualTo(Chara3))
        Assert.That(Frame(2).Visible, [Is].False)
    End Sub

End Class
