Imports System.Xml.Linq
Imports SolidWorks.Interop.swdocumentmgr

' CTDocManager against the Document Manager stand-in, whose documents are XML files written here.
Public Class DocManagerTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "dm-" & Guid.NewGuid().ToString("N"))
    ' Every key is refused; the jobs run on that same instance, as the issue asks.
    Private ReadOnly dm As New CTDocManager("any key")
    Private errorMsg As String

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function Doc(name As String, Optional content As XElement = Nothing) As String
        Dim file As String = Path.Combine(dir, name)
        If content Is Nothing Then
            content = <document>
                          <property name="Author" type="30">Ann</property>
                          <property name="Mass" type="3">2.5</property>
                          <configuration name="Default">
                              <property name="PartNo" type="30">P-1</property>
                          </configuration>
                          <configuration name="Long"/>
                      </document>
        End If
        content.Save(file)
        Return file
    End Function

    ' A document left open for writing holds its file, so this open fails.
    Private Shared Sub AssertClosed(file As String)
        Using New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceKey_IsAlwaysRefused()
        Assert.True(dm.Failed)
        Assert.Equal("Invalid Document Manager license key.", dm.FailureMessage)
    End Sub

    <Fact>
    Public Sub DocumentProperties_ListReadSetDelete()
        Dim file As String = Doc("a.sldprt")
        Dim names As List(Of String) = Nothing, value As String = Nothing
        Assert.True(dm.GetCustomPropertyNames(file, Nothing, names, errorMsg))
        Assert.Equal({"Author", "Mass"}, names.ToArray())
        Assert.True(dm.GetCustomPropertyValue(file, "MASS", Nothing, value, errorMsg))
        Assert.Equal("2.5", value)
        Assert.True(dm.SetCustomPropertyValue(file, Nothing, "Author", "Bob", errorMsg))
        Assert.True(dm.DeleteCustomProperty(file, Nothing, "mass", errorMsg))
        Assert.True(dm.GetCustomPropertyValue(file, "author", Nothing, value, errorMsg))
        Assert.Equal("Bob", value)
        Assert.True(dm.GetCustomPropertyNames(file, Nothing, names, errorMsg))
        Assert.Equal({"Author"}, names.ToArray())
    End Sub

    <Fact>
    Public Sub ConfigurationProperties_ListReadSetDelete()
        Dim file As String = Doc("a.SLDASM")
        Dim names As List(Of String) = Nothing, value As String = Nothing
        Assert.True(dm.SetCustomPropertyValue(file, "Default", "Finish", "Paint", errorMsg))
        Assert.True(dm.GetCustomPropertyNames(file, "Default", names, errorMsg))
        Assert.Equal({"PartNo", "Finish"}, names.ToArray())
        Assert.True(dm.GetCustomPropertyValue(file, "finish", "Default", value, errorMsg))
        Assert.Equal("Paint", value)
        Assert.True(dm.DeleteCustomProperty(file, "Default", "PartNo", errorMsg))
        Assert.True(dm.GetCustomPropertyNames(file, "Default", names, errorMsg))
        Assert.Equal({"Finish"}, names.ToArray())
        Assert.True(dm.GetCustomPropertyNames(file, "Long", names, errorMsg))
        Assert.Empty(names)
    End Sub

    <Fact>
    Public Sub PropertyErrors_NameMissingPropertyOrConfiguration()
        Dim file As String = Doc("a.sldprt")
        Dim names As List(Of String) = Nothing, value As String = "old"
        Assert.False(dm.GetCustomPropertyValue(file, "Colour", Nothing, value, errorMsg))
        Assert.Null(value)
        Assert.Equal("Custom property Colour does not exist at document level in this document: " & file, errorMsg)
        Assert.False(dm.GetCustomPropertyValue(file, "Colour", "Long", value, errorMsg))
        Assert.Equal("Custom property Colour does not exist in configuration Long in this document: " & file, errorMsg)
        Assert.False(dm.GetCustomPropertyNames(file, "default", names, errorMsg))
        Assert.Equal("Configuration default does not exist.", errorMsg)
        Assert.False(dm.SetCustomPropertyValue(file, "Big", "Finish", "Paint", errorMsg))
        Assert.Equal("Failed to get configuration Big in this document: " & file, errorMsg)
        Assert.False(dm.DeleteCustomProperty(file, Nothing, "Colour", errorMsg))
        Assert.False(dm.DeleteCustomProperty(file, "Big", "PartNo", errorMsg))
        AssertClosed(file)
    End Sub

    <Fact>
    Public Sub FileErrors_NotSolidWorksOrUnreadable()
        Dim names As List(Of String) = Nothing
        Assert.False(dm.GetConfigurationNames(Doc("a.txt"), names, errorMsg))
        Assert.Equal("Not a SolidWorks file.", errorMsg)
        Dim junk As String = Path.Combine(dir, "junk.slddrw")
        File.WriteAllText(junk, "not a drawing")
        Assert.False(dm.GetConfigurationNames(junk, names, errorMsg))
        Assert.Equal("Could not be accessed (error code swDmDocumentOpenErrorNonSW).", errorMsg)
        Assert.Null(names)
    End Sub

    <Fact>
    Public Sub GetConfigurationNames_ListsInFileOrder()
        Dim names As List(Of String) = Nothing
        Assert.True(dm.GetConfigurationNames(Doc("a.sldprt"), names, errorMsg))
        Assert.Equal({"Default", "Long"}, names.ToArray())
    End Sub

    <Fact>
    Public Sub GetDocuments_OpensAllOrStopsAtFirstFailure()
        Dim a As String = Doc("a.sldprt"), b As String = Doc("b.sldasm")
        Dim docs = dm.GetDocuments({a, b}, errorMsg, True)
        Assert.Equal({a, b}, docs.Select(Function(d) d.FullName).ToArray())
        Assert.Null(dm.GetDocuments({a, Path.Combine(dir, "missing.sldprt"), "x.txt"}, errorMsg))
        Assert.Equal("Could not be accessed (error code swDmDocumentOpenErrorFileNotFound).", errorMsg)
        AssertClosed(a)
    End Sub

    <Fact>
    Public Sub Storage_SaveAndLoadStopAtComRelease()
        ' The storage cleanup's Marshal.ReleaseComObject refuses a non-COM stream (design.md).
        Dim comError As String = Assert.Throws(Of ArgumentException)(Sub() Runtime.InteropServices.Marshal.ReleaseComObject(New Object())).Message
        Dim data As New MemoryStream()
        CTSerialization.SerializeObject(data, New List(Of String) From {"x"}, Nothing)
        Dim file As String = Doc("s.sldprt", <document><storage name="Kept"><%= Convert.ToBase64String(data.ToArray()) %></storage></document>)
        Assert.False(dm.SaveObjectToStorage(file, "value", "New", errorMsg))
        Assert.Equal(comError, errorMsg)
        errorMsg = Nothing
        Assert.Null(dm.LoadObjectFromStorage(file, "New", errorMsg))
        Assert.Null(errorMsg)
        Assert.Null(dm.LoadObjectFromStorage(file, "Kept", errorMsg))
        Assert.Equal(comError, errorMsg)
    End Sub

    <Fact>
    Public Sub DeleteStorage_RemovesAndSaves()
        Dim file As String = Doc("s.sldprt", <document><storage name="Kept">AAEC</storage></document>)
        Assert.True(dm.DeleteStorage(file, "kept", errorMsg))
        Assert.False(dm.DeleteStorage(file, "Kept", errorMsg))
        Assert.Null(errorMsg)
        AssertClosed(file)
    End Sub

    <Fact>
    Public Sub DeleteStorage_FailsOnReadOnlyFile()
        Dim file As String = Doc("s.sldprt", <document><storage name="Kept">AAEC</storage></document>)
        IO.File.SetAttributes(file, FileAttributes.ReadOnly)
        Assert.False(dm.DeleteStorage(file, "Kept", errorMsg))
        Assert.Equal("Could not be accessed (error code swDmDocumentOpenErrorFileReadOnly).", errorMsg)
    End Sub

    <Fact>
    Public Sub Serialization_RoundTripsThroughComStream()
        Dim result As SwDmDocumentOpenError
        Dim dmDoc = CType(New SwDMClassFactory().GetApplication("").GetDocument(Doc("o.sldprt"), 1, False, result), SwDMDocument19)
        Dim writer As New CTSerialization.CTComStream(dmDoc.Get3rdPartyStorage("s", True), True, False)
        Assert.True(CTSerialization.SerializeObject(writer, New List(Of String) From {"a", "b"}, Nothing))
        dmDoc.Release3rdPartyStorage("s")
        Dim reader As New CTSerialization.CTComStream(dmDoc.Get3rdPartyStorage("s", False), False, True)
        reader.Seek(0, SeekOrigin.Begin)
        Assert.Equal({"a", "b"}, CType(CTSerialization.DeserializeObject(reader, Nothing), List(Of String)))
        Dim ex As Exception = Nothing
        Assert.Null(CTSerialization.DeserializeObject(New MemoryStream(New Byte() {1, 2}), ex))
        Assert.NotNull(ex)
    End Sub

End Class
