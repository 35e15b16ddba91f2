<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program in a folder of its own, as its users start it, and watches its windows
''' from outside with xdotool.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
    Public Program As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub StartProgram()
        Dim info As New ProcessStartInfo("mono", Quote(Path.Combine(Root, "src", "bin", Configuration, "net48", "ZTrollerUpdater.exe")))
        info.WorkingDirectory = Folder
        info.UseShellExecute = False
        Program = Process.Start(info)
    End Sub

    ''' <summary>Returns the id of the first X window whose name matches the pattern, or fails.</summary>
    Public Function WaitWindow(ByVal pattern As String, Optional ByVal seconds As Integer = 20) As String
        Dim found As String = Run("timeout", seconds & " xdotool search --sync --name " & Quote(pattern)).Trim()
        Assert.False(found = "", "no window named " & pattern)
        Return found.Split(ControlChars.Lf)(0)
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
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
    End Sub
End Class
