''' <summary>A copy of the built VerChecker.exe in a folder of its own, started as the README starts it</summary>
Public Class StartedService
    Implements IDisposable

    ''' <summary>
    ''' A fresh GUID root per instance keeps runs apart; Dispose deletes it whole.
    ''' </summary>
    Public ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "VerCheckerTest" & Guid.NewGuid().ToString("N"))
    Public ReadOnly App As String = IO.Path.Combine(Root, "app")
    Public ReadOnly Windir As String = IO.Path.Combine(Root, "win")
    Public ReadOnly Service As Process

    Public Sub New()
        Dim sBuilt As String = AppDomain.CurrentDomain.BaseDirectory
        ' The Update folder exists before start, so the host serves it from the first request.
        IO.Directory.CreateDirectory(IO.Path.Combine(App, "Update"))
        For Each sName As String In {"VerChecker.exe", "Setup.Ini"}
            IO.File.Copy(IO.Path.Combine(sBuilt, sName), IO.Path.Combine(App, sName))
        Next
        ' Runs in the foreground with App as working directory and the lock file in Root, where
        ' StopService reads the pid.
        Dim info As New ProcessStartInfo("mono-service", String.Format("--no-daemon -d:{0} -l:{1}/lock {0}/VerChecker.exe", App, Root))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' MONO_IOMAP=all lets Mono match file paths case-insensitively and with backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("windir") = Windir
        Service = Process.Start(info)
        ' Reading the redirected output asynchronously keeps the pipe from filling and stalling
        ' the service.
        Service.BeginOutputReadLine()
    End Sub

    ''' <summary>The day's log, once it holds sText</summary>
    Public Function WaitForLog(ByVal sText As String, Optional ByVal nSeconds As Integer = 30) As String
        Dim sLog As String = ""
        ' Four polls a second: the default 30 seconds gives 120 tries.
        For i As Integer = 1 To nSeconds * 4
            ' App & "Log" has no separator, so this looks in a folder next to App, not inside it.
            If IO.Directory.Exists(App & "Log") Then
                For Each sFile As String In IO.Directory.GetFiles(App & "Log", "*_VerChecker.Log", IO.SearchOption.AllDirectories)
                    ' With several matching files, the last one enumerated is the one checked.
                    sLog = IO.File.ReadAllText(sFile)
                Next
                If sLog.Contains(sText) Then Return sLog
            End If
            Threading.Thread.Sleep(250)
        Next
        Throw New TimeoutException("no """ & sText & """ in the log: " & sLog)
    End Function

    ''' <summary>Stops it as the README does, with a kill on its lock file; True when it ended</summary>
    Public Function StopService() As Boolean
        If Service.HasExited Then Return True
        ' The lock file holds the service's pid; kill with no signal sends TERM.
        Process.Start("kill", IO.File.ReadAllText(IO.Path.Combine(Root, "lock")).Trim()).WaitForExit()
        Return Service.WaitForExit(15000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Falls back to a hard kill when the lock-file kill does not end it within 15 seconds.
        If Not StopService() Then Service.Kill()
        IO.Directory.Delete(Root, True)
    End Sub
End Class
