''' <summary>
''' Checks starting, killing and looking up processes and environment variables on a Unix-like
''' system, using executable shell scripts and a copy of /bin/sleep in fresh temp folders. Started
''' scripts prove they ran by creating a marker file, which Appears polls for since the start
''' returns before the script acts.
''' </summary>
Public Class ProcessTests
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Writes a shell script that touches AMarker in its working directory.
    Private Shared Function WriteScript(ByVal AFolder As String, ByVal AName As String, ByVal AMarker As String) As String
        Dim fileName As String = Path.Combine(AFolder, AName)
        File.WriteAllText(fileName, "#!/bin/sh" & vbLf & "touch " & AMarker & vbLf)
        Process.Start("chmod", "+x " & fileName).WaitForExit()
        Return fileName
    End Function

    Private Shared Function Appears(ByVal AFileName As String) As Boolean
        Dim i As Integer
        ' Polls up to 50 times at 100 ms, about 5 seconds, before giving up.
        For i = 1 To 50
            If File.Exists(AFileName) Then
                Return True
            End If
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub StartApplicationStartsProgramOrReportsError()
        Dim folder As String = NewFolder()
        Dim script As String = WriteScript(folder, "start.sh", Path.Combine(folder, "started"))
        ' An empty string means success; a missing file must give a non-empty message.
        Assert.Equal("", Win32Utils.StartApplication(script))
        Assert.True(Appears(Path.Combine(folder, "started")))
        Assert.NotEqual("", Win32Utils.StartApplication(Path.Combine(folder, "missing")))
    End Sub

    <Fact>
    Public Sub StartApplicationOskStartsKeyboardInAppPath()
        Dim bin As String = NewFolder(), app As String = NewFolder()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        WriteScript(bin, "osk.exe", "osk-started")
        ' The fake osk.exe goes first on PATH so it is found before any other; its marker name is
        ' relative, so it lands in the working directory, which must be app.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Assert.Equal("", Win32Utils.StartApplicationOsk(0, app))
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Assert.True(Appears(Path.Combine(app, "osk-started")))
    End Sub

    <Fact>
    Public Sub Is64bitIsFalseInA64BitProcess()
        Assert.False(Win32Utils.Is64bit())
    End Sub

    <Fact>
    Public Sub KillApplicationEndsProgramByName()
        ' A uniquely named copy of sleep lets the kill by name match only this process.
        Dim copy As String = Path.Combine(NewFolder(), "w32ukill")
        Dim proc As Process
        File.Copy("/bin/sleep", copy)
        Process.Start("chmod", "+x " & copy).WaitForExit()
        proc = Process.Start(copy, "30")
        Threading.Thread.Sleep(200)
        Win32Utils.KillApplication("w32ukill")
        ' Exiting within 5 seconds of a 30-second sleep shows the kill worked.
        Assert.True(proc.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub GetSystemVariableReadsEnvironment()
        Environment.SetEnvironmentVariable("W32U_TEST", "value")
        Assert.Equal("value", Win32Utils.GetSystemVariable("W32U_TEST"))
        Assert.Null(Win32Utils.GetSystemVariable("W32U_UNSET"))
    End Sub
End Class
