<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program in a folder of its own as the README's start command does: the device
''' stand-in on COM1 through socat, the program with the modem-line preload library. Watches the
''' program's windows from outside with xdotool and reads the stand-in's log.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
    Public Program As Process
    Private socat As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Private Shared Function Built(ByVal project As String, ByVal file As String) As String
        Return Path.Combine(Root, project, "bin", Configuration, "net48", file)
    End Function

    ''' <summary>Links COM1 to a pseudo-terminal joined to the device stand-in, run with the arguments.</summary>
    Public Sub StartDevice(ByVal args As String)
        StartPeer("EXEC:mono '" & Built("stubs", "DeviceStandIn.exe") & "' " & args)
    End Sub

    ''' <summary>Links COM1 to a pseudo-terminal joined to the socat address.</summary>
    Public Sub StartPeer(ByVal address As String)
        Dim info As New ProcessStartInfo("socat", "PTY,link=COM1,rawer " & Quote(address))
        info.WorkingDirectory = Folder
        info.UseShellExecute = False
        socat = Process.Start(info)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not File.Exists(Path.Combine(Folder, "COM1")) AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub StartProgram()
        Dim info As New ProcessStartInfo("mono", Quote(Built("src", "ZTrollerUpdater.exe")))
        info.WorkingDirectory = Folder
        info.UseShellExecute = False
        info.EnvironmentVariables("LD_PRELOAD") = Built("stubs", "modemlines.so")
        Program = Process.Start(info)
    End Sub

    Public Function Log() As String
        Dim logFile As String = Path.Combine(Folder, "device.log")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    ''' <summary>Waits until the stand-in's log holds the text, and returns its lines.</summary>
    Public Function WaitLog(ByVal text As String, Optional ByVal seconds As Integer = 20) As String()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim log As String
        Do
            Threading.Thread.Sleep(100)
            log = Me.Log()
        Loop Until log.Contains(text) OrElse sw.ElapsedMilliseconds > seconds * 1000
        Assert.Contains(text, log)
        Return log.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Returns the id of the first X window whose name matches the pattern, or fails.</summary>
    Public Function WaitWindow(ByVal pattern As String, Optional ByVal seconds As Integer = 20) As String
        Dim found As String = Run("timeout", seconds & " xdotool search --sync --onlyvisible --name " & Quote(pattern)).Trim()
        Assert.False(found = "", "no window named " & pattern)
        Return found.Split(ControlChars.Lf)(0)
    End Function

    Public Function IsShown(ByVal pattern As String) As Boolean
        Return Run("xdotool", "search --onlyvisible --name " & Quote(pattern)).Trim() <> ""
    End Function

    Public Sub Click(ByVal pattern As String)
        Run("xdotool", "mousemove --window " & WaitWindow(pattern) & " 5 5 click 1")
    End Sub

    Public Sub AssertEnds(Optional ByVal seconds As Integer = 10)
        Assert.True(Program.WaitForExit(seconds * 1000), "the program did not end")
    End Sub

    Public Shared Function Run(ByVal file As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(file, args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Shared Function Quote(ByVal s As String) As String
        Return """" & s & """"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The next test must not find this program's windows.
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill() : Program.WaitForExit()
        ' The stand-in ends when socat closes its input.
        If socat IsNot Nothing AndAlso Not socat.HasExited Then Run("kill", socat.Id.ToString())
        If socat IsNot Nothing Then socat.WaitForExit(5000)
        Directory.Delete(Folder, True)
    End Sub
End Class
