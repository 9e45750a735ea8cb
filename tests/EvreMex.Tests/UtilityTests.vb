Imports System.ComponentModel
Imports System.Reflection.Emit
Imports EvreMex.CTUtility

Public Class UtilityTests

    ''' <summary>
    ''' The logs subfolder and the written-out icons are both under
    ''' LocalApplicationData\EvreMex.Tests\EvreMex.Tests.
    ''' </summary>
    Private Shared ReadOnly AppData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EvreMex.Tests", "EvreMex.Tests")

    ''' <summary>
    ''' The field-list test expects Folder (the backing field of the auto property), _count and
    ''' note. The public field Skipped is left out.
    ''' </summary>
    Private Class Inputs
        Public Property Folder As String = "C:\parts"
        Private _count As Integer = 5
        Private note As String
        Public Skipped As Integer = 1
    End Class

    Private Enum Shade
        <Description("Light red")> Pink = 1
        Plain = 2
    End Enum

    ' The log lines from the one holding the marker on.
    Private Shared Function LogLines(marker As String) As String()
        ' Single() requires exactly one log file holding the marker and throws otherwise. A fresh
        ' GUID marker in each test keeps it unique.
        Dim lines = Directory.GetFiles(Path.Combine(AppData, "logs")).Select(AddressOf File.ReadAllLines).Single(Function(l) l.Any(Function(s) s.Contains(marker)))
        ' Lines before the marker come from earlier writes to the same file and are dropped.
        Return lines.SkipWhile(Function(s) Not s.Contains(marker)).ToArray()
    End Function

    Private Shared Function TempFile(name As String, text As String) As String
        ' Each call makes a new GUID folder, so tests that use the same file name, such as c.xml,
        ' do not collide.
        Dim p = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName, name)
        File.WriteAllText(p, text)
        Return p
    End Function

    <Fact>
    Public Sub Print_WritesLineToLogUnderLocalAppData()
        Dim m = Guid.NewGuid().ToString()
        ' Print returns the text it logged.
        Assert.Equal(m, New CTLogger().Print(m))
        Assert.Equal(m, LogLines(m)(0))
    End Sub

    <Fact>
    Public Sub Print_PrefixesByType_AddsExceptionTabsAndTimeStamp()
        ' Passing True adds a [hh:mm:ss] stamp to each logged line.
        Dim log As New CTLogger(True), m = Guid.NewGuid().ToString()
        ' The tabs go into the logged line only; the returned string carries just the prefix.
        Assert.Equal("WARNING: " & m, log.Print(m, CTLogger.MessageType.Warning, tabCount:=2))
        ' The exception message is appended on its own line, and each line ends in CRLF.
        Assert.Equal("ERROR: e" & vbCrLf & "boom" & vbCrLf, log.Print("e", CTLogger.MessageType.ProgramError, New Exception("boom")))
        ' ReadAllLines splits the lines, so they are joined again with LF to match the pattern.
        Assert.Matches("^\[\d\d:\d\d:\d\d\] \t\tWARNING: " & m & "\n\[\d\d:\d\d:\d\d\] ERROR: e\nboom\n", String.Join(vbLf, LogLines(m)))
    End Sub

    <Fact>
    Public Sub PrintStartAndEndInfo_LogProductRevisionInputsAndWarnings()
        Dim log As New CTLogger(), m = Guid.NewGuid().ToString(), app As New SldWorks()
        log.Print(m) : log.PrintStartInfo(app, New Inputs()) : log.PrintEndInfo(True, 3) : log.PrintEndInfo(False)
        Dim l = LogLines(m)
        ' l(0) is the marker. Start info writes the product and version, the start time, the
        ' application revision, then one "name: value" line for each field of Inputs.
        Assert.Equal({"EvreMex.Tests v1.0.0.0", "SolidWorks version: " & app.RevisionNumber(), "Folder: C:\parts", "count: 5", "note: "}, {l(1), l(3), l(4), l(5), l(6)})
        ' With 3 warnings the count is reported; the call given False writes the plain completion
        ' line.
        Assert.Equal({"Processing completed with 3 warnings.", "Processing completed."}, {l(8), l(10)})
        Assert.All({l(2), l(7), l(9)}, Sub(s) Assert.Matches("^Processing (start|finish) time: \S", s))
    End Sub

    <Fact>
    Public Sub IsNull_LogsAndReturnsTrueOnlyForNothing()
        Dim log As New CTLogger(), m = Guid.NewGuid().ToString()
        ' Nothing logs the message as a warning and returns True.
        Assert.True(CTExtensions.IsNull(Nothing, log, m))
        ' A non-null object logs nothing and returns False.
        Assert.False(CTExtensions.IsNull(New Object(), log, "not logged"))
        ' Without a message, the default "Object is null" is logged. The Information type adds no
        ' prefix, and the line gets one tab.
        Assert.True(CTExtensions.IsNull(Nothing, log, type:=CTLogger.MessageType.Information, tabCount:=1))
        Assert.Equal({"WARNING: " & m, vbTab & "Object is null"}, LogLines(m).Take(2))
    End Sub

    <Fact>
    Public Sub GetAssemblyInfo_ReadsCallerOrGivenAssembly()
        Dim own = GetType(UtilityTests).Assembly
        ' With no assembly given, the calling assembly is read, which is the test assembly here.
        Assert.Equal("EvreMex.Tests", GetAssemblyInfo(AssemblyInfo.ProductName))
        ' A missing description reads as "Unknown".
        Assert.Equal({"EvreMex.Tests", "1.0.0.0", "Unknown"}, {GetAssemblyInfo(AssemblyInfo.CompanyName, own), GetAssemblyInfo(AssemblyInfo.FileVersion, own), GetAssemblyInfo(AssemblyInfo.Description, own)})
    End Sub

    <Fact>
    Public Sub GetAssemblyInfo_DefaultsWhenVersionInfoEmpty()
        ' An assembly saved without version resource or description.
        Dim dir = Path.GetDirectoryName(TempFile("x", "")), ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("Bare"), AssemblyBuilderAccess.Save, dir)
        ab.DefineDynamicModule("Bare", "Bare.dll") : ab.Save("Bare.dll")
        Dim bare = Reflection.Assembly.LoadFrom(Path.Combine(dir, "Bare.dll"))
        ' Every AssemblyInfo value falls back to "Unknown".
        Assert.All([Enum].GetValues(GetType(AssemblyInfo)).Cast(Of AssemblyInfo)(), Sub(i) Assert.Equal("Unknown", GetAssemblyInfo(i, bare)))
    End Sub

    <Fact>
    Public Sub GetIconPath_WritesCallersResourceOut_EmptyWhenNoneMatches()
        Dim expected As New MemoryStream()
        ' The expected bytes come straight from the embedded resource.
        GetType(UtilityTests).Assembly.GetManifestResourceStream("EvreMex.Tests.about.ico").CopyTo(expected)
        ' The resource is written under AppData, and its path is returned.
        Assert.True(File.Exists(GetIconPath("about.ico")))
        Assert.Equal(expected.ToArray(), File.ReadAllBytes(Path.Combine(AppData, "about.ico")))
        ' When no resource name matches, the result is an empty string.
        Assert.Equal("", GetIconPath("missing.png"))
    End Sub

    <Fact>
    Public Sub AnalyzeStringComposition_DigitsTextOrMix()
        ' "ab-c" still counts as Alphabetic despite the hyphen, while the empty string counts as
        ' Mix.
        Assert.Equal(New StringComposition() {StringComposition.Numeric, StringComposition.Alphabetic, StringComposition.Mix, StringComposition.Mix},
                     {"123", "ab-c", "12a", ""}.Select(AddressOf AnalyzeStringComposition).ToArray())
    End Sub

    <Fact>
    Public Sub Enum_NameByValueAndDescription()
        ' 9 is not a DayOfWeek value, so the result is "UNKNOWN".
        Assert.Equal({"Tuesday", "UNKNOWN"}, {ConvertEnumToString(Of DayOfWeek)(2), ConvertEnumToString(Of DayOfWeek)(9)})
        Assert.Equal("swInsertDimensionsMarkedForDrawing", ConvertEnumToString(Of swInsertAnnotation_e)(32768))
        ' The Description attribute text is returned, or Nothing when the attribute is absent or
        ' the value is undefined.
        Assert.Equal({"Light red", Nothing, Nothing}, {GetEnumDescription(Shade.Pink), GetEnumDescription(Shade.Plain), GetEnumDescription(CType(3, Shade))})
    End Sub

    <Fact>
    Public Sub GetFieldInfoList_NonPublicFieldsUnderPropertyNames()
        Dim fields = GetFieldInfoList(New Inputs())
        ' Leading underscores are dropped from the names, and the Nothing value of note shows as
        ' empty in the concatenation.
        Assert.Equal({"Folder=C:\parts", "count=5", "note="}, fields.Select(Function(f) f.Name & "=" & f.Value))
        ' note was never assigned, so its Value stays Nothing.
        Assert.Null(fields(2).Value)
        Assert.Null(GetFieldInfoList(Nothing))
    End Sub

    <Fact>
    Public Sub CreateBlankDataTable_SizedWithEmptyCells_NothingWhenNotPositive()
        Dim t = CreateBlankDataTable(2, 3)
        Assert.Equal({"Column1", "Column2"}, t.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(3, t.Rows.Count)
        ' Every cell of the new table holds DBNull.
        Assert.All(t.Rows.Cast(Of DataRow)().SelectMany(Function(r) r.ItemArray), Sub(v) Assert.Equal(DBNull.Value, v))
        ' Zero in either dimension gives Nothing instead of a table.
        Assert.Equal({Nothing, Nothing}, {CreateBlankDataTable(0, 1), CreateBlankDataTable(1, 0)})
    End Sub

    <Fact>
    Public Sub StringCollection_ToAndFromList()
        ' The round trip keeps the item order.
        Assert.Equal({"b", "a"}, ConvertStringCollectionToList(ConvertListToStringCollection(New List(Of String) From {"b", "a"})))
        ' Nothing in gives Nothing out, in both directions.
        Assert.True(ConvertListToStringCollection(Nothing) Is Nothing AndAlso ConvertStringCollectionToList(Nothing) Is Nothing)
    End Sub

    <Fact>
    Public Sub Xml_ReadReadAllAndUpdate()
        ' err starts as "x" so the final check can show that successful calls clear it to Nothing.
        Dim p = TempFile("c.xml", "<cfg><name>old</name><item>1</item><item>2</item></cfg>"), err As String = "x"
        Assert.Equal("old", CTXmlHandler.ReadXmlNodeText(p, "/cfg/name", err))
        Assert.Equal({"1", "2"}, CTXmlHandler.ReadXmlNodeTexts(p, "/cfg/item", err))
        ' A path that matches no node gives an empty list, not Nothing.
        Assert.Empty(CTXmlHandler.ReadXmlNodeTexts(p, "/cfg/none", err))
        ' The update is written to the file, and the read that follows confirms it.
        Assert.True(CTXmlHandler.UpdateXmlNodeText(p, "/cfg/name", "new", err))
        Assert.Equal("new", CTXmlHandler.ReadXmlNodeText(p, "/cfg/name", err))
        Assert.Null(err)
    End Sub

    <Fact>
    Public Sub Xml_MissingFileOrNode_SetsErrMsg()
        ' err is reset to Nothing after each call, so each NotNull shows that the call itself set
        ' the message.
        Dim p = TempFile("c.xml", "<cfg/>"), missing = p & ".gone", err As String = Nothing
        Assert.Null(CTXmlHandler.ReadXmlNodeText(p, "/cfg/name", err)) : Assert.NotNull(err) : err = Nothing
        Assert.False(CTXmlHandler.UpdateXmlNodeText(p, "/cfg/name", "v", err)) : Assert.NotNull(err) : err = Nothing
        Assert.Null(CTXmlHandler.ReadXmlNodeText(missing, "/cfg", err)) : Assert.NotNull(err) : err = Nothing
        Assert.Null(CTXmlHandler.ReadXmlNodeTexts(missing, "/cfg", err)) : Assert.NotNull(err) : err = Nothing
        ' A missing material file gives Nothing and an error message.
        Assert.Null(CTXmlHandler.GetMaterialList(missing, err)) : Assert.NotNull(err)
    End Sub

    <Fact>
    Public Sub GetMaterialList_ReadsMaterialNames()
        Dim p = TempFile("m.sldmat", "<mstns:materials xmlns:mstns=""http://www.solidworks.com/sldmaterials"" version=""2008.03""><classification name=""Steel"">" &
                         "<material name=""AISI 304"" matid=""1""><physicalproperties/></material><material matid=""2"" name=""Plain Carbon Steel""/></classification></mstns:materials>"), err As String = "x"
        ' Names are taken from the name attribute whatever its position among the attributes.
        Assert.Equal({"AISI 304", "Plain Carbon Steel"}, CTXmlHandler.GetMaterialList(p, err))
        Assert.Null(err)
    End Sub

End Class
