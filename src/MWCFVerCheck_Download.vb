Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GetWcfDataSetVerChecker
Imports WcfClientClassVerCheck
Imports WcfVerCherker.MyWcf


''' <summary>
''' Windows service that hosts the WcfVerChecker WCF service on this machine over HTTP, TCP and
''' named pipe, then runs update checks at intervals. OnStart loads settings and starts only
''' tmrHostWcf. Its handler hosts the service, and only after hosting succeeds does it start
''' tmrVerCheck, whose handler runs AccWcfData.GetUpdate and then re-arms itself.
''' </summary>
Public Class MWCFVerCheck_Download
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' LoadSetup replaces this with the upper-cased Gateway key from the setup file.
    ''' </summary>
    Dim GateWay As String = "END"
    ''' <summary>
    ''' Created once in New, so the handler wiring in OnStart always targets the same timer objects.
    ''' It stays stopped after a successful hosting attempt.
    ''' </summary>
    Protected tmrHostWcf As System.Timers.Timer
    Protected tmrVerCheck As System.Timers.Timer
    ''' <summary>
    ''' HostMeWcf overwrites this with "Localhost" before it builds any address, so this default is
    ''' never used for hosting.
    ''' </summary>
    Dim EndUseIp As String = "127.0.0.1"
    Dim nSleep As Int16 = 5
    Dim GetServerFromInternet As String = "N"
    Dim En As String = "EVLETEC"
    Private Declare Function InternetCheckConnection Lib "wininet.dll" Alias "InternetCheckConnectionA" (ByVal lpszUrl As String, ByVal dwFlags As Int32, ByVal dwReserved As Int32) As Int32


    ''' <summary>
    ''' LoadSetup reloads this from the RemoteServer key, with an empty default.
    ''' </summary>
    Dim RemoteServer As String = "net.tcp://192.168.1.188:4222/MWCFVerCheck_Download"
    Dim WcfPort As String = "42222"
    Dim httpPort As String = "42223"
    ''' <summary>
    ''' Interval in milliseconds for tmrHostWcf. If the HostTime key is not numeric, Val gives 0,
    ''' and setting a Timers.Timer interval of 0 in OnStart raises ArgumentException, which makes
    ''' the start fail.
    ''' </summary>
    Dim HostTime As Integer = 1000
    Dim httpCallBackPort As String = "42224"
    Dim ServerIp As String = "192.168.1.188"
    Dim WcfInstance As String = "WcfVerCherker"
    ''' <summary>
    ''' Holds the single live ServiceHost. HostMeWcf closes and drops any previous instance before
    ''' it builds a new one.
    ''' </summary>
    Dim myHost As ServiceHost = Nothing
    ''' <summary>
    ''' A value of "END" in any letter case turns off version checking. LoadSetup's default is
    ''' "Local", not this initial value.
    ''' </summary>
    Dim WcfMode As String = "LANEND"
    Dim P_MarketId As String = ""
    Dim CheckInterNetAddress As String = "Http://www.baidu.com"
    Dim sLogPath As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "Log"
    ''' <summary>
    ''' Used only until MakeLogFile runs. Anything WriteFile logs before then goes to this path.
    ''' </summary>
    Dim sLogFile As String = "d:\Zip\Log.txt"
    ''' <summary>
    ''' Loaded from the setup file but only written to the start log. tmrVerCheck's interval is
    ''' chosen in OnStart from GetServerFromInternet instead.
    ''' </summary>
    Dim VerCheckTime As Integer = 1000*30
    ''' <summary>
    ''' Passed to every RIni/WIni call in LoadSetup and to each AccWcfData, so all settings come
    ''' from one file.
    ''' </summary>
    Dim sSetupFile As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "\Setup.Ini"

#Region "Component Designer generated code"


    'REQUIRED by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MWCFVerCheck_Download}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
        ' Both timers are built here, not in OnStart, so the RemoveHandler/AddHandler pairs there
        ' never attach a handler twice to one timer.
        CanPauseAndContinue = True
        tmrVerCheck = New Timers.Timer
        tmrHostWcf = New Timers.Timer
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub MakeLogFile()
        ' Builds a per-day folder and file, such as Log\yyyyMMdd\yyyyMMdd_VerChecker.Log. In this
        ' class it is called only from OnStart, so the file keeps the start day's name for as long
        ' as the service runs.
        If Not My.Computer.FileSystem.DirectoryExists(sLogPath + "\" + Format(Date.Now, "yyyyMMdd")) Then
            My.Computer.FileSystem.CreateDirectory(sLogPath + "\" + Format(Date.Now, "yyyyMMdd"))
        End If
        sLogFile = sLogPath + "\" + Format(Date.Now, "yyyyMMdd") + "\" + Format(Date.Now, "yyyyMMdd") + "_VerChecker.Log"
    End Sub

    ''' <summary>
    ''' Reads the wcf section of the setup file. WcfPort, WcfInstance, httpPort and httpCallBackPort
    ''' are fixed here whatever the file holds.
    ''' </summary>
    Private Sub LoadSetup()
       
        En = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "en", "EVLETEC")
        RemoteServer = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "RemoteServer", "")
        WcfPort = "42222"
        ServerIp = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "ServerIp", "192.168.0.1")

        WcfInstance = "WcfVerCherker"
        ' Val turns text such as "2000" into 2000. Text that is not numeric gives 0.
        HostTime = Val(MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "HostTime", "1000"))
        GateWay = UCase(MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "Gateway", "End"))
        GetServerFromInternet = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "GetServerFromInternet", "N")
        WcfMode = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "WcfMode", "Local")
        P_MarketId = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "P_MarketId", "")
        CheckInterNetAddress = MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "InterNetAddress", "www.baidu.com")
        MidaviaShared.MidaviaStrIoClass.GetS.WIni(sSetupFile, "wcf", "VerCheckTime", MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "VerCheckTime", "300000"))
        VerCheckTime = Val(MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "VerCheckTime", "1200000"))
        httpPort = "42223"
        httpCallBackPort = "42224"
        ' Must run before MakeLogFile, which builds the dated folder under this path.
        sLogPath = ReplPath("@Path/Log")

    End Sub

    Private Function ReplPath(ByVal sFile As String, Optional ByVal bReplSystemPath As Boolean = True) As String
        Dim sRunFile As String = sFile
        If bReplSystemPath = True Then
            sRunFile = ReplaceExp(sRunFile, "@path/", AppDomain.CurrentDomain.SetupInformation.ApplicationBase)
        End If
        Return sRunFile
    End Function

    ''' <summary>
    ''' Stops both timers so no new hosting attempt or version check is scheduled.
    ''' </summary>
    Protected Overrides Sub OnStop()
        tmrHostWcf.Stop()
        tmrVerCheck.Stop()
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        Dim sSetupDir As String
        Dim sSetupIniFile As String
        Try

            ' Records this service's application folder under key VERCHECKER in section Path of
            ' %windir%\Midavia\Midavia.Ini, creating the folder first if it is missing.
            sSetupDir = Environment.GetEnvironmentVariable("windir") + "\Midavia"
            If Not My.Computer.FileSystem.DirectoryExists(sSetupDir) Then
                My.Computer.FileSystem.CreateDirectory(sSetupDir)
            End If

            sSetupIniFile = sSetupDir + "\Midavia.Ini"
            MidaviaShared.MidaviaStrIoClass.GetS.WIni(sSetupIniFile, "Path", "VERCHECKER", AppDomain.CurrentDomain.SetupInformation.ApplicationBase)

            ' LoadSetup sets sLogPath, so it must come before MakeLogFile.
            LoadSetup()
            MakeLogFile()


            ' RemoveHandler first means a repeated OnStart still leaves exactly one handler.
            ' Removing a handler that is not attached does nothing.
            RemoveHandler tmrVerCheck.Elapsed, AddressOf tmrVerCheck_Elapsed
            AddHandler tmrVerCheck.Elapsed, AddressOf tmrVerCheck_Elapsed

            RemoveHandler tmrHostWcf.Elapsed, AddressOf tmrHostWcf_Elapsed
            AddHandler tmrHostWcf.Elapsed, AddressOf tmrHostWcf_Elapsed

            tmrHostWcf.Interval = HostTime

            ' "Y" in either case gives 300000 ms (5 minutes); anything else gives 10000 ms (10
            ' seconds). The interval is only set here; the timer is started from
            ' tmrHostWcf_Elapsed.
            If UCase(GetServerFromInternet) = "Y" Then
                tmrVerCheck.Interval = 1000 * 60 * 5
            Else
                tmrVerCheck.Interval = 1000 * 10
            End If

            WriteFile(sLogFile, "开始更新版本进程-> verchecker!!+" + VerCheckTime.ToString)

            ' Only the hosting timer runs at first, so the first hosting attempt happens HostTime
            ' milliseconds after start.
            tmrHostWcf.Start()
        Catch ex As Exception
            WriteFile(sLogFile, ex.Message)
            ' Rethrowing after logging lets the service controller see that the start failed.
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' The timer is stopped while a check runs and restarted in Finally, so checks never overlap on
    ''' thread-pool threads and each interval counts from the end of the previous check. The GUID
    ''' ties each check's start and end log lines together.
    ''' </summary>
    Protected Sub tmrVerCheck_Elapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        If UCase(WcfMode) = "END" Then
            WriteFile(sLogFile, "tmrVerCheck stop!")
            tmrVerCheck.Stop()
            Exit Sub
        End If
        ' Starting as Nothing lets Finally skip cleanup when the AccWcfData constructor threw.
        Dim acc As AccWcfData = Nothing
        Dim sCheckId As String = Guid.NewGuid.ToString
        Try
            tmrVerCheck.Stop()
            WriteFile(sLogFile, "##########---->开始检测升级(" + sCheckId + ")")
            acc = New AccWcfData(sSetupFile)
            acc.GetUpdate()

            WriteFile(sLogFile, "##########---->检测升级结束(" + sCheckId + ")")
        Catch ex As Exception
            WriteFile(sLogFile, "CheckVer!!" + vbCrLf + ex.Message)

            ' Only one level of inner exception is logged.
            If Not ex.InnerException Is Nothing Then
                WriteFile(sLogFile, "【Inner】" + vbCrLf + ex.InnerException.Message)
            End If


        Finally
            If Not acc Is Nothing Then
                acc.CloseClient()
                acc.Dispose()
            End If
            tmrVerCheck.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Both timers are stopped before hosting. An exception leaves bHostRst False, so the failure
    ''' branch below logs and re-arms the host timer for another try.
    ''' </summary>
    Protected Sub tmrHostWcf_Elapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim bHostRst As Boolean
        tmrHostWcf.Stop()
        tmrVerCheck.Stop()
        bHostRst = False
        Try
            bHostRst = HostMeWcf()
        Catch ex As Exception
            WriteFile(sLogFile, ex.Message)
            tmrHostWcf.Start()
        End Try

        ' On success the host timer stays stopped, so hosting happens once per successful start.
        ' The check timer is started unless WcfMode is END.
        If bHostRst = True Then
            WriteFile(sLogFile, "Wcf宿主进程成功开启,开始启动【客户端状态检测】定时器 verchecker!!")
            If UCase(WcfMode) = "END" Then
                WriteFile(sLogFile, "verchecker stop:->" + WcfMode)
            Else
                tmrVerCheck.Start()
            End If

        Else
            WriteFile(sLogFile, "【宿主】失败！重新启动【宿主】定时器希望下次能启动【登陆】定时器.verchecker!!")
            tmrHostWcf.Start()
        End If


    End Sub

    ''' <summary>
    ''' patrn is used as a regular expression, not literal text, and "$" sequences in replStr are
    ''' treated as substitutions. Matching ignores letter case.
    ''' </summary>
    Private Function ReplaceExp(ByVal srcstr, ByVal patrn, ByVal replStr) As String
        ReplaceExp = Regex.Replace(srcstr, patrn, replStr, RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' Returns True only after myHost.Open succeeds. Any failure, such as a port already in use,
    ''' surfaces as an exception to tmrHostWcf_Elapsed.
    ''' </summary>
    Private Function HostMeWcf() As Boolean

        Dim HttpUri As Uri
        Dim binding As NetTcpBinding
        Dim httpBinding As WSDualHttpBinding
        Dim TcpUri As Uri
        Dim PipeUri As Uri

        ' Close is followed by Abort, and if either throws the reference is still dropped, so a
        ' new host is always built.
        If Not myHost Is Nothing Then
            Try
                myHost.ChannelDispatchers.Clear()
                myHost.Close()
                myHost.Abort()
                myHost = Nothing
            Catch ex As Exception
                WriteFile(sLogFile, "【HostMeWcf】" + vbCrLf + ex.Message)

                If Not ex.InnerException Is Nothing Then
                    WriteFile(sLogFile, "【Inner】" + vbCrLf + ex.InnerException.Message)
                End If
                myHost = Nothing
            End Try
        End If

        ' This gives three base addresses: HTTP on port 42223, TCP on port 42222, and a named
        ' pipe, each with path WcfVerCherker.
        EndUseIp = "Localhost"
        HttpUri = New Uri("http://" + EndUseIp + ":" + httpPort + "/" + WcfInstance)
        TcpUri = New Uri("net.tcp://" + EndUseIp + ":" + WcfPort + "/" + WcfInstance)
        PipeUri = New Uri("net.pipe://localhost/" + WcfInstance)

        WriteFile(sLogFile, "【HostMeWcf】开始HostWcf ")
        WriteFile(sLogFile, "HtmlUri(本地Ip宿主使用):" + HttpUri.ToString)
        WriteFile(sLogFile, "TcpUri(本地Ip宿主使用):" + TcpUri.ToString)
        WriteFile(sLogFile, "PipeUri(本地Ip宿主使用):" + PipeUri.ToString)

        Dim smb As New ServiceMetadataBehavior()


        ' One base address per scheme. Each endpoint added below uses the base address that
        ' matches its binding's scheme.
        myHost = New ServiceHost(GetType(WcfVerChecker), HttpUri, TcpUri, PipeUri)

        httpBinding = New WSDualHttpBinding
        With httpBinding
            ' New TimeSpan(0, 30, 10) is 30 minutes 10 seconds for send and receive. New
            ' TimeSpan(0, 1, 10) is 1 minute 10 seconds for open and close.
            .SendTimeout = New TimeSpan(0, 30, 10)
            .ReceiveTimeout = New TimeSpan(0, 30, 10)
            .OpenTimeout = New TimeSpan(0, 1, 10)
            .CloseTimeout = New TimeSpan(0, 1, 10)

            .Security.Mode = WSDualHttpSecurityMode.None
            .ReaderQuotas.MaxArrayLength = Integer.MaxValue
            .ReaderQuotas.MaxStringContentLength = Integer.MaxValue
            .ReaderQuotas.MaxNameTableCharCount = Integer.MaxValue
            .ReaderQuotas.MaxDepth = 64
            .ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
            .TransactionFlow = True
        End With

        binding = New NetTcpBinding
        binding.TransactionFlow = True
        ' Clients must use matching transaction flow and protocol settings to call the TCP
        ' endpoint.
        binding.TransactionProtocol = TransactionProtocol.WSAtomicTransactionOctober2004
        binding.Security.Mode = SecurityMode.None

        With binding
            .SendTimeout = New TimeSpan(0, 30, 10)
            .ReceiveTimeout = New TimeSpan(0, 30, 10)
            .OpenTimeout = New TimeSpan(0, 1, 10)
            .CloseTimeout = New TimeSpan(0, 1, 10)

            .ReaderQuotas.MaxArrayLength = Integer.MaxValue
            ' Caps on the TCP endpoint: strings up to 8192 characters and messages up to 65536
            ' bytes. MaxBufferSize equals MaxReceivedMessageSize, as buffered transfer requires.
            .ReaderQuotas.MaxStringContentLength = 8192
            .ReaderQuotas.MaxNameTableCharCount = Integer.MaxValue
            .ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
            .MaxReceivedMessageSize = 65536
            .MaxBufferPoolSize = Integer.MaxValue
            .MaxBufferSize = 65536
            .MaxConnections = Integer.MaxValue
            .ListenBacklog = Integer.MaxValue
            .ReaderQuotas.MaxDepth = 64
        End With

        Dim PipeBinding As New NetNamedPipeBinding

        With PipeBinding
            .SendTimeout = New TimeSpan(0, 30, 10)
            .ReceiveTimeout = New TimeSpan(0, 30, 10)
            .OpenTimeout = New TimeSpan(0, 1, 10)
            .MaxReceivedMessageSize = Integer.MaxValue
            .Security.Mode = NetNamedPipeSecurityMode.None
            .ReaderQuotas.MaxArrayLength = Integer.MaxValue
            .ReaderQuotas.MaxStringContentLength = Integer.MaxValue
            .ReaderQuotas.MaxNameTableCharCount = Integer.MaxValue
            .ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
            .ReaderQuotas.MaxDepth = 64
            .TransactionFlow = True
            .TransactionProtocol = TransactionProtocol.WSAtomicTransactionOctober2004
        End With

        myHost.Description.Behaviors.Add(smb)

        ' An empty relative address makes each of the three IService1 endpoints listen directly at
        ' its scheme's base address.
        myHost.AddServiceEndpoint(GetType(IService1), httpBinding, "")
        myHost.AddServiceEndpoint(GetType(IService1), binding, "")
        myHost.AddServiceEndpoint(GetType(IService1), PipeBinding, "")

        myHost.Open()

        WriteFile(sLogFile, "【HostMeWcf】HostWcf Vercher !!成功 ")
        Return True
    End Function

    Private Sub RunCommand(ByVal sId As String, ByVal sCommand As String, ByVal sMode As String)
        If UCase(sCommand) = "MSGBOX" Then
        End If
    End Sub

    ''' <summary>
    ''' The comparison is case-sensitive, so only the exact text "LABEL" returns the fixed string.
    ''' Anything else returns Nothing.
    ''' </summary>
    Private Function MonitorGetValue(ByVal sId As String, ByVal sGet As String, ByVal sMode As String) As Object
        If sGet = "LABEL" Then
            Return "返回值!必须可以序列化"
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Runs the file without the shell or a window, in its own folder. It returns 1 after killing a
    ''' process still running after 15000 ms, and otherwise 0 whatever the exit code.
    ''' </summary>
    Public Function ProcessBatchFile(ByVal sBatFile As String) As Integer
        Using myProcess As New Process
            Dim myProcessStartInfo As New ProcessStartInfo
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.CreateNoWindow = True
            myProcess.StartInfo = myProcessStartInfo
            myProcess.StartInfo.FileName = sBatFile
            myProcess.StartInfo.WorkingDirectory = My.Computer.FileSystem.GetParentPath(sBatFile)
            myProcess.Start()
            myProcess.WaitForExit(15000)

            If Not myProcess.HasExited Then
                myProcess.Kill()
                Return 1
            End If

            Return 0
        End Using
    End Function

    ''' <summary>
    ''' "APP" appends; any other mode overwrites the file. Each line is prefixed with the current
    ''' time and a colon. The file is opened and closed on every call, and any exception is
    ''' swallowed, so logging never reaches callers.
    ''' </summary>
    Private Sub WriteFile(ByVal sFile As String, ByVal sString As String, Optional ByVal sMode As String = "APP")
        Dim sw As IO.StreamWriter = Nothing
        Try
            If sMode = "APP" Then
                sw = New IO.StreamWriter(sFile, True, System.Text.Encoding.Default)
            Else
                sw = New IO.StreamWriter(sFile, False, System.Text.Encoding.Default)
            End If
            sw.WriteLine(Date.Now.ToString + ":" + sString)
        Catch ex As Exception
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw.Dispose()
                sw = Nothing
            End If
        End Try
    End Sub

End Class
