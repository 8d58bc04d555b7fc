''' <summary>
''' Starts the program once before any test in these fixtures runs.
''' </summary>
<SetUpFixture>
Public Class Setup
    <OneTimeSetUp>
    Public Sub StartProgram()
        Game.Start()
    End Sub
End Class
