' Stands in for the Z-Troller controller, which can't be had here. socat joins a pseudo-terminal,
' linked as COM<n> in the program's folder, to this program's standard input and output. It answers
' what the program sends as the device would and writes each frame, record and ACK it receives, and
' each NAK it sends, to device.log in its folder.
' Usage: DeviceStandIn MAJOR.MINOR [--nak K]
'   MAJOR.MINOR: the firmware version it reports; --nak K: answer NAK to the K-th record once.
Module Device
    Const ACK As Byte = 6
    Const NAK As Byte = &H15

    ReadOnly input As Stream = Console.OpenStandardInput()
    ReadOnly output As Stream = Console.OpenStandardOutput()
    ReadOnly log As New StreamWriter("device.log", True) With {.AutoFlush = True}

    Sub Main(ByVal args() As String)
        Dim version() As String = args(0).Split("."c)
        Dim nakRecord As Integer = If(args.Length > 2 AndAlso args(1) = "--nak", CInt(args(2)), 0)
        Dim records As Integer = 0
        Dim downloading As Boolean = False
        Do
            Dim b As Integer = input.ReadByte()
            If b = -1 Then Exit Do
            If downloading Then
                ' Intel HEX records arrive without line ends: ":LLAAAATT", then LL data bytes and
                ' the checksum, two hex digits each.
                If b = Asc(":") Then
                    Dim record As String = ":" & ReadText(8)
                    record &= ReadText(Convert.ToInt32(record.Substring(1, 2), 16) * 2 + 2)
                    records += 1
                    log.WriteLine("record " & record)
                    If records = nakRecord OrElse Not RecordIsGood(record) Then
                        SendNak()
                    Else
                        Send(ACK)
                        ' The end-of-file record ends the download.
                        If record.Substring(7, 2) = "01" Then downloading = False
                    End If
                End If
            ElseIf b = 1 Then
                ' A frame: 0x01, a length byte, then that many bytes, the last a checksum.
                Dim length As Integer = input.ReadByte()
                Dim frame(length) As Byte
                frame(0) = CByte(length)
                For i As Integer = 1 To length
                    frame(i) = CByte(input.ReadByte())
                Next
                log.WriteLine("frame 01 " & BitConverter.ToString(frame).Replace("-", " "))
                If Checksum(frame, 0, length - 1) <> frame(length) Then
                    SendNak()
                Else
                    Send(ACK)
                    Select Case frame(2)
                        Case &H7
                            Dim reply() As Byte = {1, 5, 1, 7, CByte(version(0)), CByte(version(1)), 0}
                            reply(6) = Checksum(reply, 1, 5)
                            output.Write(reply, 0, reply.Length)
                            output.Flush()
                        Case &HF7
                            downloading = True
                    End Select
                End If
            ElseIf b = ACK Then
                log.WriteLine("ACK")
            End If
        Loop
    End Sub

    ''' <summary>0xFF xor each byte from buf(first) to buf(last).</summary>
    Function Checksum(ByVal buf() As Byte, ByVal first As Integer, ByVal last As Integer) As Byte
        Dim cs As Byte = &HFF
        For i As Integer = first To last
            cs = cs Xor buf(i)
        Next
        Return cs
    End Function

    ''' <summary>A record is good when all its bytes, the checksum with them, add up to 0 mod 256.</summary>
    Function RecordIsGood(ByVal record As String) As Boolean
        Dim sum As Integer = 0
        Try
            For i As Integer = 1 To record.Length - 2 Step 2
                sum += Convert.ToInt32(record.Substring(i, 2), 16)
            Next
        Catch ex As FormatException
            Return False
        End Try
        Return sum Mod 256 = 0
    End Function

    Function ReadText(ByVal count As Integer) As String
        Dim text As New System.Text.StringBuilder()
        For i As Integer = 1 To count
            text.Append(ChrW(input.ReadByte()))
        Next
        Return text.ToString()
    End Function

    Sub Send(ByVal b As Byte)
        output.WriteByte(b)
        output.Flush()
    End Sub

    Sub SendNak()
        log.WriteLine("sent NAK")
        Send(NAK)
    End Sub
End Module
