Imports System.ServiceModel

Namespace Global.WcfVerCherker.MyWcf

    ''' <summary>
    ''' Both sides build on this contract: WcfVerChecker serves it and Service1Client calls it.
    ''' </summary>
    <ServiceContract()>
    Public Interface IService1
        ''' <summary>One row for each file in the update folder: FileName and FileTime (last write time)</summary>
        <OperationContract()>
        Function GetVerList() As DataSet

        ''' <summary>
        ''' Bytes of one file from the update folder, named as GetVerList lists it.
        ''' </summary>
        <OperationContract()>
        Function DownLoadFile(ByVal sFileName As String) As Byte()
    End Interface

    Public Class WcfVerChecker
        Implements IService1

        ''' <summary>The update folder that this VerChecker serves and downloads into</summary>
        Public Shared Function UpdateFolder() As String
            ' Under the application base; nothing here creates it.
            Return IO.Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "Update")
        End Function

        Public Function GetVerList() As DataSet Implements IService1.GetVerList
            Dim ds As New DataSet("VerList")
            Dim dt As DataTable = ds.Tables.Add("VerList")
            dt.Columns.Add("FileName", GetType(String))
            dt.Columns.Add("FileTime", GetType(Date))
            ' With no folder the table still has both columns and no rows, so a client loop over
            ' it runs zero times.
            If IO.Directory.Exists(UpdateFolder()) Then
                For Each sFile As String In IO.Directory.GetFiles(UpdateFolder())
                    ' FileTime is local last-write time; the client compares it with its own
                    ' files' times.
                    dt.Rows.Add(IO.Path.GetFileName(sFile), IO.File.GetLastWriteTime(sFile))
                Next
            End If
            Return ds
        End Function

        Public Function DownLoadFile(ByVal sFileName As String) As Byte() Implements IService1.DownLoadFile
            ' GetFileName drops any directory part, so a name such as "x/host.txt" reads host.txt
            ' from the update folder; a missing file throws and the call fails on the client.
            Return IO.File.ReadAllBytes(IO.Path.Combine(UpdateFolder(), IO.Path.GetFileName(sFileName)))
        End Function
    End Class

End Namespace
