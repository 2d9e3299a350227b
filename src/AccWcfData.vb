Imports System.ServiceModel
Imports WcfClientClassVerCheck
Imports WcfVerCherker.MyWcf

Namespace Global.GetWcfDataSetVerChecker

    ''' <summary>Asks the upstream VerChecker (RemoteServer in the setup file) for its update files and downloads the newer ones</summary>
    Public Class AccWcfData
        Implements IDisposable
        ''' <summary>
        ''' The one client, built in the constructor; GetUpdate uses it for both the list and each
        ''' download, and CloseClient or Dispose ends it.
        ''' </summary>
        Dim client As Service1Client

        Public Sub New(ByVal sSetupFile As String)
            Dim binding As New NetTcpBinding
            With binding
                ' Security None and the Integer.MaxValue quotas below must fit what the remote
                ' host accepts; the raised limits let a whole file come back as one byte array and
                ' a large DataSet, where the default sizes would refuse them.
                .TransactionFlow = True
                .TransactionProtocol = TransactionProtocol.WSAtomicTransactionOctober2004
                .Security.Mode = SecurityMode.None
                .ReaderQuotas.MaxArrayLength = Integer.MaxValue
                .ReaderQuotas.MaxStringContentLength = Integer.MaxValue
                .ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
                .MaxReceivedMessageSize = Integer.MaxValue
                .MaxBufferSize = Integer.MaxValue
            End With
            ' The endpoint is the RemoteServer key of [wcf]; RIni gives "" when the key, section
            ' or file is missing, and the test with an empty RemoteServer expects an exception
            ' from constructing or from GetUpdate.
            client = New Service1Client(binding, New EndpointAddress(MidaviaShared.MidaviaStrIoClass.GetS.RIni(sSetupFile, "wcf", "RemoteServer", "")))
        End Sub

        ''' <summary>Downloads each remote file that is missing here or older here, and gives it the remote's time</summary>
        Public Sub GetUpdate()
            ' Downloads land in the same Update folder this process lists in GetVerList, so a file
            ' fetched here is then offered to this service's own clients.
            Dim sDir As String = WcfVerChecker.UpdateFolder()
            For Each row As DataRow In client.GetVerList().Tables(0).Rows
                Dim sFile As String = IO.Path.Combine(sDir, row("FileName"))
                Dim dTime As Date = row("FileTime")
                ' Example: local written 10:00 and remote 11:00 means download; equal times or a
                ' newer local file mean skip.
                If Not IO.File.Exists(sFile) OrElse IO.File.GetLastWriteTime(sFile) < dTime Then
                    ' Does nothing when the folder exists; needed for the first download into a
                    ' folder that is not there yet.
                    IO.Directory.CreateDirectory(sDir)
                    IO.File.WriteAllBytes(sFile, client.DownLoadFile(row("FileName")))
                    ' Stamping the remote time makes the next run see equal times and skip the
                    ' file, even though it was just written.
                    IO.File.SetLastWriteTime(sFile, dTime)
                End If
            Next
        End Sub

        Public Sub CloseClient()
            Try
                ' Close ends the session politely but throws on a faulted channel, so Abort is the
                ' fallback.
                client.Close()
            Catch ex As Exception
                client.Abort()
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Aborts without a polite close.
            client.Abort()
        End Sub
    End Class

End Namespace

Namespace Global.WcfClientClassVerCheck

    ''' <summary>
    ''' Each method forwards to the ClientBase Channel, built from the binding and address given,
    ''' with no configuration file.
    ''' </summary>
    Public Class Service1Client
        Inherits ClientBase(Of IService1)
        Implements IService1

        Public Sub New(ByVal binding As Channels.Binding, ByVal remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function GetVerList() As DataSet Implements IService1.GetVerList
            Return Channel.GetVerList()
        End Function

        Public Function DownLoadFile(ByVal sFileName As String) As Byte() Implements IService1.DownLoadFile
            Return Channel.DownLoadFile(sFileName)
        End Function
    End Class

End Namespace
