Namespace Global.MidaviaShared

    ''' <summary>Reads and writes Windows INI files, in managed code</summary>
    Public Class MidaviaStrIoClass
        Public Shared ReadOnly GetS As New MidaviaStrIoClass

        ''' <summary>The value of sKey in [sSection], or sDefault where the file, the section or the key is missing</summary>
        Public Function RIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Dim lines As List(Of String) = ReadLines(sFile)
            Dim i As Integer = FindKey(lines, sSection, sKey, 0)
            If i < 0 Then Return sDefault
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
        End Function

        ''' <summary>Sets sKey in [sSection], creating the file or the section where missing; other lines stay</summary>
        Public Sub WIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
            Dim lines As List(Of String) = ReadLines(sFile)
            Dim iEnd As Integer
            Dim i As Integer = FindKey(lines, sSection, sKey, iEnd)
            If i >= 0 Then
                lines(i) = sKey + "=" + sValue
            ElseIf iEnd >= 0 Then
                lines.Insert(iEnd, sKey + "=" + sValue)
            Else
                lines.Add("[" + sSection + "]")
                lines.Add(sKey + "=" + sValue)
            End If
            IO.File.WriteAllLines(sFile, lines, Text.Encoding.Default)
        End Sub

        Private Function ReadLines(ByVal sFile As String) As List(Of String)
            If Not IO.File.Exists(sFile) Then Return New List(Of String)
            Return New List(Of String)(IO.File.ReadAllLines(sFile, Text.Encoding.Default))
        End Function

        ' The key's line, or -1; iEnd is the line after the section's last non-empty line, or -1 where the section is missing
        Private Function FindKey(ByVal lines As List(Of String), ByVal sSection As String, ByVal sKey As String, ByRef iEnd As Integer) As Integer
            Dim bInSection As Boolean = False
            iEnd = -1
            For i As Integer = 0 To lines.Count - 1
                Dim s As String = lines(i).Trim()
                If s.StartsWith("[") Then
                    bInSection = String.Equals(s.Trim("["c, "]"c).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bInSection AndAlso s.Contains("=") Then
                    If String.Equals(s.Substring(0, s.IndexOf("="c)).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
                If bInSection AndAlso s <> "" Then iEnd = i + 1
            Next
            Return -1
        End Function
    End Class

End Namespace
