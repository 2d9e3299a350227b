Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports GetWcfDataSetVerChecker
Imports MidaviaShared
Imports WcfClientClassVerCheck
Imports WcfVerCherker.MyWcf
Imports Xunit

' The service hosts on fixed ports: one started service at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test here starts its own service rather than sharing one.
''' </summary>
Public Class ProgramTests

    <Fact>
    Public Sub Start_WritesItsFolderAndLogsStart_KillOnLockFileStops()
        ' Using stops the service and deletes its temporary folder even when an assert fails.
        Using svc As New StartedService()
            Dim sLog As String = svc.WaitForLog("开始更新版本进程-> verchecker!!")
            ' The service gets windir pointing into the test folder, so its INI is written there.
            Dim sIni As String = IO.Path.Combine(svc.Windir, "Midavia", "Midavia.Ini")
            ' Starting must record the app folder under [Path] VERCHECKER.
            Assert.Equal(svc.App, MidaviaStrIoClass.GetS.RIni(sIni, "Path", "VERCHECKER", ""))
            Assert.Contains("+300000", sLog)
            ' A kill on the pid in the lock file has to end the process within 15 seconds.
            Assert.True(svc.StopService())
        End Using
    End Sub

    <Fact>
    Public Sub Install_MonoInstallUtilRunsProjectInstaller()
        ' Runs Mono's installutil on the built exe from the test output folder.
        Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe VerChecker.exe")
        info.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim installer As Process = Process.Start(info)
        ' Reads all output before WaitForExit, so a full pipe cannot block the installer while the
        ' test waits on it.
        Dim sOut As String = installer.StandardOutput.ReadToEnd()
        installer.WaitForExit()
        Assert.Equal(0, installer.ExitCode)
        Assert.Contains("OnAfterInstall", sOut)
    End Sub

End Class

''' <summary>
''' xUnit creates one StartedService for the whole class and disposes it after the last test, so
''' these tests share one running host and its folders.
''' </summary>
Public Class HostedServiceTests
    Implements IClassFixture(Of StartedService)

    Private ReadOnly svc As StartedService
    ''' <summary>
    ''' Also written as RemoteServer in the download test, so AccWcfData there fetches from this
    ''' host.
    ''' </summary>
    Private Const TcpUri As String = "net.tcp://localhost:42222/WcfVerCherker"

    Public Sub New(ByVal fixture As StartedService)
        svc = fixture
        ' Every test instance waits, but once the success line is in the log the wait returns at
        ' its first poll.
        svc.WaitForLog("【HostMeWcf】HostWcf Vercher !!成功")
    End Sub

    Private Function Upstream(ByVal sName As String) As String
        ' A file here is served by the host, not by the test process.
        Return IO.Path.Combine(svc.App, "Update", sName)
    End Function

    <Fact>
    Public Sub Host_AnswersOverTcpAndHttp_WithTheUpdateFolder()
        IO.File.WriteAllText(Upstream("host.txt"), "host")
        ' Matches the stub binding on the host: SOAP 1.2 with WS-Addressing 1.0, as UTF-8 text
        ' over plain HTTP.
        Dim http As New CustomBinding(New TextMessageEncodingBindingElement(MessageVersion.Soap12WSAddressing10, Text.Encoding.UTF8), New HttpTransportBindingElement())
        Dim clients As Service1Client() = {
            New Service1Client(New NetTcpBinding(SecurityMode.None), New EndpointAddress(TcpUri)),
            New Service1Client(http, New EndpointAddress("http://localhost:42223/WcfVerCherker"))}
        For Each client As Service1Client In clients
            ' The filter picks host.txt out of whatever other tests left in the shared Update
            ' folder.
            Dim rows As DataRow() = client.GetVerList().Tables(0).Select("FileName = 'host.txt'")
            Assert.Equal(IO.File.GetLastWriteTime(Upstream("host.txt")), CDate(rows.Single()("FileTime")))
            Assert.Equal("host", Text.Encoding.UTF8.GetString(client.DownLoadFile("host.txt")))
            client.Close()
        Next
    End Sub

    <Fact>
    Public Sub Host_RefusesTcpRequestsBeyondItsQuotas()
        IO.File.WriteAllText(Upstream("host.txt"), "host")
        Dim tcp As New NetTcpBinding(SecurityMode.None)
        tcp.SendTimeout = TimeSpan.FromSeconds(5)
        Dim client As New Service1Client(tcp, New EndpointAddress(TcpUri))
        ' A name of 9009 characters must fail; any exception counts, including the 5-second send
        ' timeout.
        Assert.ThrowsAny(Of Exception)(Function() client.DownLoadFile(New String("a"c, 9000) & "/host.txt"))
        client.Abort()
    End Sub

    <Fact>
    Public Sub VerCheck_LogsEachCheckAgainstRemoteServer()
        ' Waits for the end marker of one check, then the start marker must be there and
        ' "CheckVer!!" must not.
        Dim sLog As String = svc.WaitForLog("##########---->检测升级结束(")
        Assert.Contains("##########---->开始检测升级(", sLog)
        Assert.DoesNotContain("CheckVer!!", sLog)
    End Sub

    <Fact>
    Public Sub AccWcfData_DownloadsMissingOrOlderFiles_WithTheirTimes()
        Dim sSetup As String = IO.Path.Combine(svc.Root, "Setup.Ini")
        IO.File.WriteAllText(sSetup, "[wcf]" & vbCrLf & "RemoteServer=" & TcpUri & vbCrLf)
        ' The target is the test process's own Update folder, distinct from the host's.
        Dim sLocal As String = IO.Path.Combine(WcfVerChecker.UpdateFolder(), "acc.bin")
        If IO.File.Exists(sLocal) Then IO.File.Delete(sLocal)
        ' An hour back, so rewriting the upstream file later gives it a clearly newer time.
        Dim dTime As Date = Date.Now.AddHours(-1)
        IO.File.WriteAllText(Upstream("acc.bin"), "v1")
        IO.File.SetLastWriteTime(Upstream("acc.bin"), dTime)

        ' Local file missing: downloaded and stamped with dTime.
        Update(sSetup)
        Assert.Equal("v1", IO.File.ReadAllText(sLocal))
        Assert.Equal(dTime, IO.File.GetLastWriteTime(sLocal))

        ' not older here: left alone
        IO.File.WriteAllText(sLocal, "local")
        ' Equal times count as not older, so the local content must survive.
        IO.File.SetLastWriteTime(sLocal, dTime)
        Update(sSetup)
        Assert.Equal("local", IO.File.ReadAllText(sLocal))

        ' changed upstream: downloaded again
        IO.File.WriteAllText(Upstream("acc.bin"), "v2")
        ' The rewrite gave upstream the current time, later than dTime, so it is fetched again.
        Update(sSetup)
        Assert.Equal("v2", IO.File.ReadAllText(sLocal))
    End Sub

    ''' <summary>
    ''' One full client lifetime per round, each on a fresh connection.
    ''' </summary>
    Private Shared Sub Update(ByVal sSetup As String)
        Dim acc As New AccWcfData(sSetup)
        acc.GetUpdate()
        acc.CloseClient()
        acc.Dispose()
    End Sub

    <Fact>
    Public Sub AccWcfData_ThrowsForEmptyRemoteServer()
        Dim sSetup As String = IO.Path.Combine(svc.Root, "Empty.Ini")
        IO.File.WriteAllText(sSetup, "[wcf]" & vbCrLf & "RemoteServer=" & vbCrLf)
        ' Constructing inside the lambda lets a failure in either the constructor or GetUpdate
        ' count.
        Assert.ThrowsAny(Of Exception)(Sub() Call New AccWcfData(sSetup).GetUpdate())
    End Sub

End Class
