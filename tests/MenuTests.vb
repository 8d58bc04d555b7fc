<TestFixture>
Public Class MenuTests

    <SetUp>
    Public Sub NewTown()
        NewGame()
    End Sub

    <Test>
    Public Sub TakingTheWeaponOffTakesItsPowerOff()
        Heroes.AddItem(0)
        Menu(3, 0)
        Press(Keys.Right)
        Assert.That(Heroes.Hero(0).EStr, [Is].EqualTo(Item(0).Num))
        Press(Keys.Left)
        Assert.That(Status(0), [Is].EqualTo("なし"))
        Assert.That(Heroes.Hero(0).EStr, [Is].EqualTo(0))
        Assert.That(Heroes.CountHItem(0), [Is].EqualTo(1))
    End Sub

End Class
