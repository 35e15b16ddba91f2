Public Class FlashTests
    ''' <summary>
    ''' Download request frame as logged: length 03, 00, command F7, checksum 0B, since FF xor 03
    ''' xor 00 xor F7 = 0B.
    ''' </summary>
    Const DownloadRequest As String = "frame 01 03 00 F7 0B"
    ''' <summary>
    ''' Command 07, so the checksum is FB.
    ''' </summary>
    Const VersionRequest As String = "frame 01 03 00 07 FB"

    Private Shared Function Records(ByVal image As String) As String()
        Return File.ReadAllLines(Path.Combine(Harness.Root, "src", image)).Select(Function(l) "record " & l).ToArray()
    End Function

    Private Shared Sub Confirm(ByVal h As Harness, ByVal button As String)
        h.Click(button)
        h.WaitWindow("^Confirm Upgrade$")
        h.Click("^OK$")
    End Sub

    ''' <summary>Clicks the rollback button while a flash runs: no second flash may be offered.</summary>
    Private Shared Sub AssertRollbackIgnored(ByVal h As Harness)
        ' Lets the flash get under way before the click; the later sleep gives any confirmation
        ' box time to appear.
        Threading.Thread.Sleep(300)
        h.Click("^Back to 1.12$")
        Threading.Thread.Sleep(700)
        Assert.False(h.IsShown("^Confirm Upgrade$"), "a second flash was offered")
    End Sub

    <Fact>
    Public Sub UpdateNowSendsThe1_17ImageAndReadsTheVersionBack()
        Using h As New Harness()
            h.StartDevice("1.17")
            h.StartProgram()
            h.Click("^Get Version$")
            ' The program's ACK of the version reply marks Get Version as finished.
            h.WaitLog("ACK")
            Confirm(h, "^Update Now$")
            AssertRollbackIgnored(h)
            h.WaitWindow("^Done$", 60)
            h.Click("^OK$")
            h.WaitWindow("^Please Note$")
            h.Click("^OK$")
            h.AssertEnds(20)
            Dim expected = {VersionRequest, "ACK", DownloadRequest}.Concat(Records("ezctl1_17-5_03.hex")).Concat({VersionRequest, "ACK"})
            Assert.Equal(expected, h.WaitLog(":00000001FF"))
        End Using
    End Sub

    <Fact>
    Public Sub BackTo1_12SendsThe1_12Image()
        Using h As New Harness()
            h.StartDevice("1.17")
            h.StartProgram()
            h.Click("^Get Version$")
            h.WaitLog("ACK")
            Confirm(h, "^Back to 1.12$")
            AssertRollbackIgnored(h)
            h.WaitWindow("^Done$", 60)
            h.Click("^OK$")
            h.AssertEnds(20)
            Dim expected = {VersionRequest, "ACK", DownloadRequest}.Concat(Records("ztroller_1_12.hex")).Concat({VersionRequest, "ACK"})
            Assert.Equal(expected, h.WaitLog(":00000001FF"))
        End Using
    End Sub

    <Fact>
    Public Sub ANakedRecordIsSentAgain()
        Using h As New Harness()
            h.StartDevice("1.12 --nak 2")
            h.StartProgram()
            Confirm(h, "^Update Now$")
            h.WaitWindow("^Done$", 60)
            Dim image() As String = Records("ezctl1_17-5_03.hex")
            ' image(1) appears twice: NAKed, then sent again before the rest.
            Dim expected = {DownloadRequest, image(0), image(1), "sent NAK"}.Concat(image.Skip(1))
            Assert.Equal(expected, h.WaitLog(":00000001FF"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelEndsWithoutADownload()
        Using h As New Harness()
            h.StartDevice("1.12")
            h.StartProgram()
            h.Click("^Update Now$")
            h.WaitWindow("^Confirm Upgrade$")
            h.Click("^Cancel$")
            h.AssertEnds()
            ' Gives late bytes time to reach the log; a missing log also reads as empty.
            Threading.Thread.Sleep(500)
            Assert.Equal("", h.Log())
        End Using
    End Sub

    <Fact>
    Public Sub NoAnswerToARecordEndsTheFlash()
        Using h As New Harness()
            ' A device that acknowledges the download request, then stays silent.
            h.StartPeer("SYSTEM:head -c 5 >/dev/null; perl -e print+chr+6 2>/dev/null; exec cat >/dev/null")
            h.StartProgram()
            Confirm(h, "^Update Now$")
            h.WaitWindow("^Timeout$", 30)
            h.Click("^OK$")
            h.AssertEnds()
        End Using
    End Sub
End Class
