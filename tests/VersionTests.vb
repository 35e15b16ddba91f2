Public Class VersionTests
    <Fact>
    Public Sub GetVersionShowsTheDevicesVersionAndTheRollbackButton()
        Using h As New Harness()
            h.StartDevice("1.17")
            h.StartProgram()
            h.Click("^Get Version$")
            h.WaitWindow("^Loaded version: 1.17$")
            h.WaitWindow("^Back to 1.12$")
            Assert.Equal({"frame 01 03 00 07 FB", "ACK"}, h.WaitLog("ACK"))
        End Using
    End Sub

    <Fact>
    Public Sub RollbackButtonStaysHiddenOnADeviceAt1_12()
        Using h As New Harness()
            h.StartDevice("1.12")
            h.StartProgram()
            h.Click("^Get Version$")
            h.WaitWindow("^Loaded version: 1.12$")
            h.WaitLog("ACK")
            ' IsShown looks once without waiting, so the exchange must be finished first, as the
            ' ACK shows.
            Assert.False(h.IsShown("^Back to 1.12$"))
        End Using
    End Sub

    <Fact>
    Public Sub APortThatCantBeOpenedEndsTheProgram()
        Using h As New Harness()
            ' No peer is started, so the folder holds no COM1 link.
            h.StartProgram()
            h.Click("^Get Version$")
            ' "Unable to open COM port ..." is the one message box of Get Version without a title
            ' of its own, so it shows the program's name.
            h.WaitWindow("^ZTrollerUpdater$")
            h.Click("^OK$")
            h.AssertEnds()
        End Using
    End Sub

    <Fact>
    Public Sub NoAnswerEndsTheProgram()
        Using h As New Harness()
            h.StartPeer("SYSTEM:cat >/dev/null")
            h.StartProgram()
            h.Click("^Get Version$")
            h.WaitWindow("^No Response$", 20)
            h.Click("^OK$")
            h.AssertEnds()
        End Using
    End Sub
End Class
