Imports MidaviaShared
Imports Xunit

''' <summary>
''' Runs the INI reader and writer against real temporary files.
''' </summary>
Public Class IniTests

    <Fact>
    Public Sub RIni_ReadsKeyOfSectionWhateverTheCase_ElseDefault()
        Dim sFile As String = IO.Path.GetTempFileName()
        ' Includes a comment line and spaces around key and value, which RIni must step over and
        ' trim.
        IO.File.WriteAllText(sFile, "[Path]" & vbCrLf & "; note" & vbCrLf & " VerChecker = /app " & vbCrLf & "[Other]" & vbCrLf & "Key=o" & vbCrLf)
        Dim ini As MidaviaStrIoClass = MidaviaStrIoClass.GetS
        ' Section and key match whatever their case, and the value comes back trimmed.
        Assert.Equal("/app", ini.RIni(sFile, "path", "VERCHECKER", "d"))
        ' Key exists only in [Other], so the lookup stays within [Path] and falls back to the
        ' default.
        Assert.Equal("d", ini.RIni(sFile, "Path", "Key", "d"))
        Assert.Equal("d", ini.RIni(sFile, "None", "Key", "d"))
        Assert.Equal("d", ini.RIni(sFile & ".missing", "Path", "VerChecker", "d"))
    End Sub

    <Fact>
    Public Sub WIni_CreatesFileAndSection_ReplacesOrAddsKey_KeepsOtherLines()
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".Ini")
        Dim ini As MidaviaStrIoClass = MidaviaStrIoClass.GetS
        ' The file does not exist yet, so this creates it with a new [wcf] section.
        ini.WIni(sFile, "wcf", "k", "v")
        Assert.Equal("v", ini.RIni(sFile, "wcf", "k", "d"))

        IO.File.WriteAllLines(sFile, {"[a]", "x=1", "; note", "", "[b]", "y=2"})
        ini.WIni(sFile, "A", "x", "9")
        ini.WIni(sFile, "a", "z", "3")
        ini.WIni(sFile, "c", "w", "4")
        ' x is replaced in place, z goes after "; note" (the last non-empty line of [a]) and
        ' before the blank line, and [c] is appended at the end.
        Assert.Equal({"[a]", "x=9", "; note", "z=3", "", "[b]", "y=2", "[c]", "w=4"}, IO.File.ReadAllLines(sFile))
        IO.File.Delete(sFile)
    End Sub

End Class
