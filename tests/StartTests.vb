''' <summary>
''' Starts the program with no device linked and waits for its main window and buttons.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowOpensWithItsButtons()
        Using h As New Harness()
            h.StartProgram()
            h.WaitWindow("^Z-Troller Updater$")
            h.WaitWindow("^Get Version$")
            h.WaitWindow("^Update Now$")
        End Using
    End Sub
End Class
