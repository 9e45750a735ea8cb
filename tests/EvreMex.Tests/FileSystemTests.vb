''' <summary>
''' Checks that file names are validated and that part, assembly and drawing extensions map to
''' document types regardless of case, with -1 for any other extension.
''' </summary>
Public Class FileSystemTests

    <Fact>
    Public Sub IsValidFileName_RejectsEmptyAndInvalidCharacters()
        Assert.True(CTFileSystem.IsValidFileName("/tmp/part.sldprt"))
        Assert.False(CTFileSystem.IsValidFileName(""))
        ' An embedded NUL character makes the name invalid, even with a known extension.
        Assert.False(CTFileSystem.IsValidFileName("a" & ChrW(0) & "b.sldprt"))
    End Sub

    <Fact>
    Public Sub GetSolidWorksDocType_ReadsExtensionIgnoringCase()
        Assert.Equal(swDocumentTypes_e.swDocPART, CTFileSystem.GetSolidWorksDocType("a.SLDPRT"))
        Assert.Equal(swDocumentTypes_e.swDocASSEMBLY, CTFileSystem.GetSolidWorksDocType("a.sldasm"))
        Assert.Equal(swDocumentTypes_e.swDocDRAWING, CTFileSystem.GetSolidWorksDocType("a.SldDrw"))
        Assert.Equal(-1, CInt(CTFileSystem.GetSolidWorksDocType("a.txt")))
    End Sub

End Class
