Imports VerChecker
Imports Xunit

Public Class ProcessBatchFileTests

    ''' <summary>
    ''' Writes a uniquely named shell script to the temp folder and waits for chmod, so it is
    ''' executable before it is run.
    ''' </summary>
    Private Shared Function Script(ByVal sBody As String) As String
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".sh")
        IO.File.WriteAllText(sFile, "#!/bin/sh" & vbLf & sBody & vbLf)
        Process.Start("chmod", "+x " & sFile).WaitForExit()
        Return sFile
    End Function

    <Fact>
    Public Sub ScriptThatEnds_RunsInItsFolder_Returns0()
        ' The relative ran.txt lands in the working directory, so its content shows where the
        ' script ran.
        Dim sFile As String = Script("pwd > ran.txt")
        Assert.Equal(0, New MWCFVerCheck_Download().ProcessBatchFile(sFile))
        Dim sRan As String = IO.Path.Combine(IO.Path.GetDirectoryName(sFile), "ran.txt")
        Assert.Equal(IO.Path.GetDirectoryName(sFile), IO.File.ReadAllText(sRan).Trim())
        IO.File.Delete(sRan)
    End Sub

    <Fact>
    Public Sub ScriptPast15Seconds_IsKilled_Returns1()
        ' exec makes sleep replace the shell, so ending the started process ends the sleep too.
        Dim sFile As String = Script("exec sleep 60")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(1, New MWCFVerCheck_Download().ProcessBatchFile(sFile))
        ' A window of 14 to 30 seconds around a 15-second limit: a kill came, but not at once.
        Assert.InRange(watch.Elapsed.TotalSeconds, 14, 30)
    End Sub

End Class
