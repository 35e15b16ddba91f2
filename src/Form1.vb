' Updates firmware on a serial-attached device, or rolls it back to an older image, from a
' WinForms form. Every operation lazily opens the COM port through OpenCom and sends command
' frames built by Transmit, with a checksum from ComputeCheckSum. The firmware text comes from an
' embedded resource via GetResourceToString and is streamed line by line, each line awaiting a
' one-byte ACK or NAK reply. Waits are busy loops that pump Application.DoEvents, so each handler
' first disables the buttons that could start another exchange on the shared port. Timeouts and
' most failures end the whole process with End rather than returning.
Imports System.IO
Imports System.IO.Ports

Public Class Form1
    ''' <summary>
    ''' Single-byte replies from the device: ACK means accepted, and NAK during an upload means the
    ''' current hex line must be re-sent.
    ''' </summary>
    Const CHAR_ACK As Integer = 6
    Const CHAR_NAK As Integer = 21
    ''' <summary>
    ''' Running counts of ACK and NAK replies to uploaded lines, shared by both upload handlers and
    ''' never reset.
    ''' </summary>
    Dim naks As Integer
    Dim acks As Integer
    ''' <summary>
    ''' Guards against opening the port twice, because every click handler calls OpenCom only when
    ''' this is False.
    ''' </summary>
    Dim COMIsOpen As Boolean
    Private WithEvents rs232 As SerialPort

    ''' <summary>
    ''' Pauses for ms milliseconds while pumping the message loop, so the form keeps repainting; it
    ''' spins the CPU instead of sleeping.
    ''' </summary>
    Private Sub Wait(ByVal ms As Integer)

        Dim sw As Stopwatch

        sw = New Stopwatch()
        sw.Reset()
        sw.Start()

        Do
            Application.DoEvents()
        Loop While (sw.ElapsedMilliseconds < (ms))
        sw.Stop()
    End Sub

    ''' <summary>
    ''' Sends the version request and shows the reply's version bytes, enabling the rollback button
    ''' when the version differs.
    ''' </summary>
    Private Sub ButVer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButVer.Click
        ButVer.Enabled = False
        ButUpdate.Enabled = False

        If (COMIsOpen = False) Then OpenCom()

        Dim buf(2) As Byte
        Dim inbuf(10000) As Byte
        Try
            buf(0) = 3
            buf(1) = 0
            ' Transmit frames these three bytes as 1, 3, 0, 7 and checksum 251: 255 Xor 3 = 252,
            ' Xor 0 = 252, Xor 7 = 251.
            buf(2) = &H7
            Transmit(buf, 3)
            Dim sw As Stopwatch
            sw = New Stopwatch()
            sw.Reset()
            sw.Start()
            While True
                ' Bytes other than ACK are read and dropped one at a time until an ACK arrives or
                ' 10 seconds pass.
                If rs232.BytesToRead > 0 Then
                    rs232.Read(inbuf, 0, 1)
                    If inbuf(0) = CHAR_ACK Then
                        ' Gives the device half a second to send the rest of its reply, which is
                        ' then read over inbuf from index 0, so inbuf(4) and inbuf(5) are the
                        ' fifth and sixth bytes after the ACK.
                        Wait(500)

                        Dim numbytes As Integer = rs232.BytesToRead
                        If (numbytes > 0) Then
                            rs232.Read(inbuf, 0, numbytes)
                        End If
                        LblVer.Text = "Loaded version: " & inbuf(4) & "." & inbuf(5)
                        ' The rollback button is shown unless the device already runs 1.12.
                        If (inbuf(4) <> 1) Or (inbuf(5) <> 12) Then
                            ButGoBack.Enabled = True
                            ButGoBack.Visible = True
                            Application.DoEvents()
                        Else
                            ButGoBack.Enabled = False
                            ButGoBack.Visible = False
                            Application.DoEvents()
                        End If
                        ' Acknowledges the version reply, reusing buf as a one-byte send buffer.
                        buf(0) = CHAR_ACK
                        rs232.Write(buf, 0, 1)
                        Exit While
                    End If
                End If
                If sw.ElapsedMilliseconds >= 10000 Then
                    MsgBox("Device did not respond to version request, aborting", MsgBoxStyle.Critical, "No Response")
                    End
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        Catch ex As Exception
        End Try
        ' Reached both after a reply and after a swallowed exception, so the buttons are always
        ' re-enabled unless the timeout ended the program.
        ButVer.Enabled = True
        ButUpdate.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens COM&lt;n&gt; at 115200 baud, 8 data bits, no parity, one stop bit, with RTS and DTR
    ''' raised and no handshaking. Failure to open ends the program, so COMIsOpen is set only after
    ''' success.
    ''' </summary>
    Private Sub OpenCom()
        Try
            rs232 = New SerialPort("COM" + TxtComPort.Text, 115200, Parity.None, 8, StopBits.One)
            rs232.WriteBufferSize = 500
            rs232.Open()
            ' String writes during the upload are encoded with this system default encoding.
            rs232.Encoding = System.Text.Encoding.Default
            rs232.RtsEnable = True
            rs232.DtrEnable = True
            rs232.Handshake = Ports.Handshake.None
        Catch ex As Exception
            MsgBox("Unable to open COM port, make sure BravoBex is NOT running: " & ex.Message)
            End
        End Try
        COMIsOpen = True
    End Sub

    ''' <summary>
    ''' Puts the device into download mode, then streams the bundled new firmware hex file and
    ''' re-reads the version at the end; the process always terminates when it finishes.
    ''' </summary>
    Private Sub ButUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButUpdate.Click

        ButUpdate.Enabled = False
        ButVer.Enabled = False
        ButGoBack.Enabled = False
        Dim buf(2) As Byte
        Dim inbuf(10000) As Byte


        If (COMIsOpen = False) Then OpenCom()
        Dim MR As MsgBoxResult

        MR = MsgBox("Are you sure you want to update the firmware in your Z-Troller? Do not remove power from the device until this update is finished or the device will be damaged!", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Confirm Upgrade")

        ' Cancel exits the application rather than just aborting the update.
        If MR = MsgBoxResult.Cancel Then End

        Try
            buf(0) = 3
            buf(1) = 0
            ' Same frame layout as the version request; the checksum for 3, 0, &HF7 is 11.
            buf(2) = &HF7
            Transmit(buf, 3)
            Dim sw As Stopwatch
            sw = New Stopwatch()
            sw.Reset()
            sw.Start()
            While True
                If rs232.BytesToRead > 0 Then
                    rs232.Read(inbuf, 0, 1)
                    If inbuf(0) = CHAR_ACK Then
                        Dim numbytes As Integer

                        ' After the ACK, keeps reading in 500 ms windows until one window brings
                        ' no bytes, so the device's whole download-mode reply is drained.
                        Do
                            Wait(500)

                            numbytes = rs232.BytesToRead
                            If (numbytes > 0) Then
                                rs232.Read(inbuf, 0, numbytes)
                            End If
                        Loop While (numbytes > 0)


                        Exit While
                    End If
                End If
                If sw.ElapsedMilliseconds >= 10000 Then
                    MsgBox("Device did not respond to download request, aborting", MsgBoxStyle.Critical, "No Response")
                    End
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        Catch ex As Exception

        End Try
        ' A further one-second settle, then any bytes still pending are discarded so they cannot
        ' be mistaken for a line ACK.
        Wait(1000)
        If rs232.BytesToRead > 0 Then rs232.Read(inbuf, 0, rs232.BytesToRead) ' make sure buffer is clear

        Try


            Dim firmware As String = GetResourceToString("ezctl1_17-5_03.hex")

            Dim lines() As String

            Dim i As Integer
            ' Splits on CR LF; the last element, whatever follows the final line break, is never
            ' sent because the loop stops one short of UBound.
            lines = Split(firmware, vbNewLine)
            ProgressBar1.Maximum = UBound(lines)
            Dim sw As Stopwatch
            sw = New Stopwatch()
            Dim lineout As String
            For i = 0 To UBound(lines) - 1
                If lines(i) <> "" Then
                    Try
                        ' Setting Value can throw if it leaves the bar's range; such errors are
                        ' ignored so the upload continues.
                        ProgressBar1.Value = i
                    Catch ex As Exception
                    End Try
                    ' Each line goes out as its first nine characters, a 10 ms pause, then the
                    ' remainder.
                    lineout = Mid(lines(i), 1, 9)
                    rs232.Write(lineout)
                    Wait(10)
                    lineout = Mid(lines(i), 10)
                    rs232.Write(lineout)
                    sw.Reset()
                    sw.Start()
                    ' Waits up to 10 seconds for ACK or NAK; any other byte is ignored, and the
                    ' stopwatch restarts for every line.
                    Do
                        If sw.ElapsedMilliseconds >= 10000 Then
                            MsgBox("Timeout waiting for device to respond, aborting update, flash may be corrupted!", MsgBoxStyle.Critical, "Timeout")
                            End
                        End If
                        If rs232.BytesToRead > 0 Then
                            rs232.Read(inbuf, 0, 1)
                            If inbuf(0) = CHAR_ACK Then
                                sw.Reset()
                                acks = acks + 1
                                Exit Do
                            ElseIf (inbuf(0) = CHAR_NAK) Then
                                sw.Reset()
                                ' Decrementing i makes the For loop's Next land on the same index,
                                ' so a NAKed line is re-sent without limit.
                                i = i - 1
                                naks = naks + 1
                                Exit Do
                            End If
                        End If

                    Loop


                End If

            Next
            MsgBox("Device update completed successfully", MsgBoxStyle.Information, "Done")
            MsgBox("The update may erase the routing table in the Z-Wave controller. If you have communication issues please re-optimize all your devices. In BravoBex, you can do this from the Z-Wave manage page.", MsgBoxStyle.Exclamation, "Please Note")
            Wait(2000)
            ButVer.Enabled = True
            ' ButVer is re-enabled first because PerformClick raises Click only on an enabled
            ' button; the version is then re-read before the program ends.
            ButVer.PerformClick()
        Catch ex As Exception
            MsgBox("Program Error updating device: " & ex.Message)
            End
        End Try

        End
    End Sub

    ''' <summary>
    ''' Same download sequence as ButUpdate_Click, but with the bundled 1.12 image and without the
    ''' routing-table notice.
    ''' </summary>
    Private Sub ButGoBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButGoBack.Click
        ButUpdate.Enabled = False
        ButVer.Enabled = False
        ButGoBack.Enabled = False
        Dim buf(2) As Byte
        Dim inbuf(10000) As Byte

        If (COMIsOpen = False) Then OpenCom()
        Dim MR As MsgBoxResult

        MR = MsgBox("Are you sure you want to go back to the 1.12 firmware in your Z-Troller? Do not remove power from the device until this update is finished or the device will be damaged!", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Confirm Upgrade")

        If MR = MsgBoxResult.Cancel Then End

        Try
            buf(0) = 3
            buf(1) = 0
            buf(2) = &HF7
            Transmit(buf, 3)
            Dim sw As Stopwatch
            sw = New Stopwatch()
            sw.Reset()
            sw.Start()
            While True
                If rs232.BytesToRead > 0 Then
                    rs232.Read(inbuf, 0, 1)
                    If inbuf(0) = CHAR_ACK Then
                        Dim numbytes As Integer

                        Do
                            Wait(500)

                            numbytes = rs232.BytesToRead
                            If (numbytes > 0) Then
                                rs232.Read(inbuf, 0, numbytes)
                            End If
                        Loop While (numbytes > 0)


                        Exit While
                    End If
                End If
                If sw.ElapsedMilliseconds >= 10000 Then
                    MsgBox("Device did not respond to download request, aborting", MsgBoxStyle.Critical, "No Response")
                    End
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        Catch ex As Exception

        End Try
        Wait(1000)
        If rs232.BytesToRead > 0 Then rs232.Read(inbuf, 0, rs232.BytesToRead) ' make sure buffer is clear

        Try


            Dim firmware As String = GetResourceToString("ztroller_1_12.hex")

            Dim lines() As String

            Dim i As Integer
            lines = Split(firmware, vbNewLine)
            ProgressBar1.Maximum = UBound(lines)
            Dim sw As Stopwatch
            sw = New Stopwatch()
            Dim lineout As String
            For i = 0 To UBound(lines) - 1
                If lines(i) <> "" Then
                    Try
                        ProgressBar1.Value = i
                    Catch ex As Exception
                    End Try
                    lineout = Mid(lines(i), 1, 9)
                    rs232.Write(lineout)
                    Wait(10)
                    lineout = Mid(lines(i), 10)
                    rs232.Write(lineout)
                    sw.Reset()
                    sw.Start()
                    Do
                        If sw.ElapsedMilliseconds >= 10000 Then
                            MsgBox("Timeout waiting for device to respond, aborting update, flash may be corrupted!", MsgBoxStyle.Critical, "Timeout")
                            End
                        End If
                        If rs232.BytesToRead > 0 Then
                            rs232.Read(inbuf, 0, 1)
                            If inbuf(0) = CHAR_ACK Then
                                sw.Reset()
                                acks = acks + 1
                                Exit Do
                            ElseIf (inbuf(0) = CHAR_NAK) Then
                                sw.Reset()
                                i = i - 1
                                naks = naks + 1
                                Exit Do
                            End If
                        End If

                    Loop


                End If

            Next
            MsgBox("Device update completed successfully", MsgBoxStyle.Information, "Done")
            Wait(2000)
            ButVer.Enabled = True
            ButVer.PerformClick()
        Catch ex As Exception
            MsgBox("Program Error updating device: " & ex.Message)
            End
        End Try

        End
    End Sub

    ''' <summary>
    ''' Wraps count payload bytes as a 1 byte, the payload, then the checksum, writing count + 2
    ''' bytes. Errors, including a closed port, are swallowed.
    ''' </summary>
    Private Sub Transmit(ByVal buf() As Byte, ByVal count As Integer)

        Dim sendBuf(0) As Byte

        Try

            ' ReDim takes an upper bound, so sendBuf has count + 3 elements; the last one is never
            ' written.
            ReDim sendBuf(count + 2)
            sendBuf(0) = 1
            buf.CopyTo(sendBuf, 1)

            sendBuf(count + 1) = ComputeCheckSum(buf, 0, count)

            rs232.Write(sendBuf, 0, count + 2)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts from 255 and XORs each byte in turn. With start_offset 0 it covers buf(0) through
    ''' buf(count - 1); with any other offset it covers start_offset through buf(count) inclusive.
    ''' </summary>
    Private Function ComputeCheckSum(ByVal buf() As Byte, ByVal start_offset As Integer, ByVal count As Integer) As Byte
        Dim i As Integer
        Dim CS As Byte = 255
        Dim ccount As Integer = count

        If start_offset = 0 Then
            ccount = ccount - 1
        End If
        ' An index past the end of buf leaves the XOR accumulated so far as the result.
        Try
            For i = start_offset To ccount
                CS = CS Xor buf(i)
            Next
        Catch ex As Exception

        End Try

        Return CS
    End Function

    ''' <summary>
    ''' Loads an embedded resource under the ZTrollerUpdater. prefix and decodes it as UTF-7 text.
    ''' On a stream error it returns an error message string in place of the content, which callers
    ''' would treat as firmware text.
    ''' </summary>
    Public Function GetResourceToString(ByVal resname As String) As String

        Dim resbytes() As Byte
        Dim resdata As Stream
        Dim retval As String
        Dim bytesread As Integer
        Dim strText As String
        Dim asm As System.Reflection.Assembly
        Dim encoder As System.Text.UTF7Encoding = New System.Text.UTF7Encoding()
        retval = ""
        asm = System.Reflection.Assembly.GetExecutingAssembly()


        Try
            resdata = asm.GetManifestResourceStream("ZTrollerUpdater." & resname)
        Catch ex As Exception
            retval = "Creating resource file stream for " & resname & _
     ", Error returned is " & ex.Message
            Return retval
        End Try

        ' The array gets Length + 1 elements, so the decoded text ends with one extra zero
        ' character after the file's own bytes.
        ReDim resbytes(resdata.Length)

        Try
            bytesread = resdata.Read(resbytes, 0, resdata.Length)
        Catch ex As Exception
            retval = "Reading resource stream from " & resname & _
     ", Error returned is " & ex.Message
            Return retval
        Finally
            resdata.Close()
        End Try

        strText = encoder.GetString(resbytes)
        Return strText

    End Function
End Class
