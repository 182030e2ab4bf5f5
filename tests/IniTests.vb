''' <summary>
''' Exercises clsIni against real temporary files: IniFile writes the given text to a new temp file,
''' LoadFile reads it, Find looks up a section and key, and Change with Save writes edits back. Find
''' returns the stored value, the caller's default when only the key is missing, and "NOT FOUND"
''' when the section is missing or nothing is loaded. Section and key names match regardless of
''' case, and spaces around "=" are dropped.
''' </summary>
Public Class IniTests

    ''' <summary>
    ''' Each call makes a new uniquely named file, so no two tests share INI contents.
    ''' </summary>
    Private Function IniFile(ByVal pText As String) As String
        Dim lFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(lFile, pText)
        Return lFile
    End Function

    <Fact>
    Public Sub Find_GivesValueDefaultOrNotFound()
        Dim lIni As New clsIni
        Assert.Equal("NOT FOUND", lIni.Find("MELLAFEN", "LOCALBIN", "", False))
        Assert.True(lIni.LoadFile(IniFile("[Mellafen]" & vbCrLf & "LocalBin = /tmp/bin/" & vbCrLf), False))
        Assert.Equal("/tmp/bin/", lIni.Find("MELLAFEN", "LOCALBIN", "", False))
        Assert.Equal("x", lIni.Find("MELLAFEN", "CNN", "x", False))
        Assert.Equal("NOT FOUND", lIni.Find("OTHER", "CNN", "x", False))
    End Sub

    <Fact>
    Public Sub ChangeSaveLoad_KeepsOtherSections()
        Dim lFile As String = IniFile("[MELLAFEN]" & vbCrLf & "CNN=a" & vbCrLf & "[TEST]" & vbCrLf & "CNN=b" & vbCrLf)
        Dim lIni As New clsIni
        lIni.LoadFile(lFile, False)
        lIni.Change("MELLAFEN", "CNN", "c")
        ' The NEW section isn't in the file, so Change has to add it for the reload to find WAN.
        lIni.Change("NEW", "WAN", "d")
        lIni.Save("")
        Dim lRead As New clsIni
        Assert.True(lRead.LoadFile(lFile, False))
        Assert.Equal("c", lRead.Find("MELLAFEN", "CNN", "", False))
        Assert.Equal("b", lRead.Find("TEST", "CNN", "", False))
        Assert.Equal("d", lRead.Find("NEW", "WAN", "", False))
    End Sub

    <Fact>
    Public Sub LoadFile_MissingFileIsFalse()
        ' The "none" folder is taken as absent; LoadFile reports False instead of throwing.
        Assert.False(New clsIni().LoadFile(IO.Path.Combine(IO.Path.GetTempPath(), "none", "Mellafen.ini"), False))
    End Sub

End Class
