''' <summary>
''' Tests the title flow: starting a new game, saving to and loading from numbered rows, falling
''' back to the start choice from an empty row, Escape, a reset or a lost fight. RemoveSaves runs
''' both before and after each test, so every test starts and ends with no save files. SaveTo and
''' LoadFrom drive the system menu by key presses and check each row's status text first, so they
''' only succeed on an empty row and a filled row respectively.
''' </summary>
<TestFixture>
Public Class TitleTests

    Private Shared Function SaveFile(ByVal row As Integer) As String
        ' Row 3 gives "d03.dat" in the data folder under the startup path; the "00" format pads
        ' the row to two digits.
        Return IO.Path.Combine(Application.StartupPath, "data", "d" & row.ToString("00") & ".dat")
    End Function

    <SetUp>
    <TearDown>
    Public Sub RemoveSaves()
        ' Clears rows 0 to 14, the same rows SaveTo and LoadFrom read through Status(15 + row).
        ' File.Delete raises no error for a row whose file does not exist.
        For row As Integer = 0 To 14
            IO.File.Delete(SaveFile(row))
        Next row
    End Sub

    <Test>
    Public Sub AtTheStartChoice最初からStartsWithSewdiAtLevelOneInTheTown()
        ' Settle is called before reading the message so the screen shows the start message.
        ResetGame()
        Settle()
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        Press(Keys.Space, Keys.Space)
        Assert.That(Heroes.HeroLen, [Is].EqualTo(1))
        Assert.That(Heroes.Hero(0).Name, [Is].EqualTo(Chara1))
        Assert.That(Heroes.Hero(0).Level, [Is].EqualTo(1))
        Assert.That(Frame(0).Visible)
        Assert.That(Frame(0).Text, [Is].EqualTo(Chara1))
        Assert.That(PPlace.M, [Is].EqualTo(2))
        ' 最初から starts on map 2, which is 26 by 20.
        Assert.That(Map.MapSize, [Is].EqualTo(New Size(26, 20)))
    End Sub

    ''' <summary>Saves through システム → ゲームセーブ into row.</summary>
    Private Sub SaveTo(ByVal row As Integer)
        Menu(4, 0)
        ' Status(15 + row) is the row's status text, so row 1 is read from Status(16); the check
        ' fails if the row was already saved in this test.
        Assert.That(Status(15 + row), [Is].EqualTo("データなし"))
        For i As Integer = 1 To row
            Press(Keys.Down)
        Next i
        Press(Keys.Space)
    End Sub

    ''' <summary>システム → メニューへ, then 途中から and row.</summary>
    Private Sub LoadFrom(ByVal row As Integer)
        Menu(4, 1)
        Press(Keys.Space, Keys.Down, Keys.Space)
        ' Loading needs the row to show データあり; an empty row is covered by a separate test.
        Assert.That(Status(15 + row), [Is].EqualTo("データあり"))
        For i As Integer = 1 To row
            Press(Keys.Down)
        Next i
        Press(Keys.Space)
    End Sub

    <Test>
    Public Sub EachSavedRowBringsBackItsOwnGame()
        NewGame()
        AddHero(2, 3)
        Heroes.Hero(0).Exp = 70000
        Heroes.Hero(0).HP = 12
        Heroes.Hero(0).IArm = 1
        Heroes.Hero(0).IOrnament2 = 7
        Heroes.Hero(0).SetEquipValue()
        Heroes.AddItem(8)
        Heroes.AddItem(8)
        Heroes.AddItem(17)
        Heroes.HMoney = 70000
        mdlMain.Switch(1) = 3
        SwitchB(2) = True
        SwitchB(13) = True
        SetWaveBool(False)
        SpeedNum = 2
        SpeedSet()
        ' Row 1 gets map 1 at (30, 20), 70000 money and speed 2; row 0 then gets different values,
        ' so loading row 1 must not return the most recent state.
        Place(1, 30, 20)
        SaveTo(1)
        Place(2, 12, 9)
        Heroes.HMoney = 5
        SpeedNum = 0
        SpeedSet()
        SaveTo(0)

        LoadFrom(1)
        Assert.That(Heroes.HeroLen, [Is].EqualTo(2))
        Assert.That(Frame(1).Text, [Is].EqualTo(Chara3))
        Assert.That(Frame(1).Visible)
        With Heroes.Hero(0)
            ' Level is still 1 after loading although Exp is 70000, and MP comes back as 15.
            Assert.That(New Object() {.Ref, .Level, .Exp, .HP, .MP, .IArm, .IOrnament2, .EStr, .HMagicLen},
                        [Is].EqualTo(New Object() {0, 1, 70000, 12, 15, 1, 7, Item(0).Num, 0}))
        End With
        Assert.That(Heroes.Hero(1).HMagicLen, [Is].EqualTo(2))
        Assert.That(Heroes.CountHItem(8), [Is].EqualTo(2))
        Assert.That(Heroes.CountHItem(17), [Is].EqualTo(1))
        Assert.That(Heroes.HMoney, [Is].EqualTo(70000))
        Assert.That(New Object() {mdlMain.Switch(1), SwitchB(2), SwitchB(13), SwitchB(3)}, [Is].EqualTo(New Object() {3, True, True, False}))
        ' After loading, speed 2 gives a timer interval of 50, and SetWaveBool(False) comes back
        ' as SoundBool False with MidiBool True.
        Assert.That(New Object() {SoundBool, MidiBool, SpeedNum, frmMain.tmrMain.Interval}, [Is].EqualTo(New Object() {False, True, 2, 50}))
        ' Map 1 is 40 wide, which shows that the saved map was loaded and not only the position.
        Assert.That(New Object() {PPlace.M, PPlace.X, PPlace.Y, Map.MapSize.Width}, [Is].EqualTo(New Object() {1, 30, 20, 40}))

        LoadFrom(0)
        Assert.That(New Object() {PPlace.M, PPlace.X, PPlace.Y, Heroes.HMoney, SpeedNum}, [Is].EqualTo(New Object() {2, 12, 9, 5, 0}))
    End Sub

    <Test>
    Public Sub AnEmptyRowOrEscapeInTheLoadListBringsBackTheStartChoice()
        NewGame()
        Menu(4, 1)
        Press(Keys.Space, Keys.Down, Keys.Space)
        ' StaMode 8 means the load list is open; row 0 is empty here, so the Space that follows
        ' returns to the start message.
        Assert.That(StaMode, [Is].EqualTo(8))
        Press(Keys.Space)
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        Assert.That(Heroes.HeroLen, [Is].EqualTo(0))

        Press(Keys.Space, Keys.Down, Keys.Space)
        ' Escape closes the list and hides the status frame.
        Press(Keys.Escape)
        Assert.That(frmMain.fraStatus.Visible, [Is].False)
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        Press(Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"最初から", "途中から"}))
    End Sub

    <Test>
    Public Sub ResetGameInTheMiddleOfAFightClearsTheGameAndTheStartChoiceWorks()
        NewGame()
        AddHero(1, 1)
        Heroes.AddItem(8)
        Heroes.HMoney = 100
        mdlMain.Switch(1) = 3
        SwitchB(4) = True
        Encounter()
        Fight([until]:=Function() MnuNum = 1)
        ' These flags are set by hand during the fight so the reset must clear them too.
        mapdark = True
        MapOver = True

        ResetGame()
        Assert.That(New Object() {Heroes.HeroLen, Heroes.HItemLen, Heroes.HMoney, mdlMain.Switch(1), SwitchB(4), PPlace.M},
                    [Is].EqualTo(New Object() {0, 0, 0L, 0, False, 0}))
        Assert.That(New Boolean() {MapOver, mapdark, FightBool, Frame(0).Visible, Frame(1).Visible, frmMain.fraMenu.Visible, frmMain.fraStatus.Visible},
                    [Has].All.False)
        Assert.That(EveMode, [Is].EqualTo(0))
        Settle()
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        Press(Keys.Space, Keys.Space)
        Assert.That(PPlace.M, [Is].EqualTo(2))
        Assert.That(Heroes.HeroLen, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub LosingAFightBringsBackTheStartChoice()
        NewGame()
        mdlMain.Switch(1) = 3
        Heroes.Hero(0).HP = 1
        Heroes.Hero(0).Def = 0
        ' Seed(4) fixes the random rolls so that, with HP 1 and Def 0, the fight always ends in a
        ' loss.
        Seed(4)
        Encounter()
        Fight(Sub() Press(Keys.Down, Keys.Down, Keys.Down, Keys.Space))
        Assert.That(FightResult, [Is].EqualTo(mdlFight.FIGHT_RESULT.LOST))
        Settle()
        Assert.That(Message(), [Is].EqualTo(StartMsg))
        Assert.That(Heroes.HeroLen, [Is].EqualTo(0))
        Press(Keys.Space)
        Assert.That(MenuItems(), [Is].EqualTo(New String() {"最初から", "途中から"}))
    End Sub

End Class
