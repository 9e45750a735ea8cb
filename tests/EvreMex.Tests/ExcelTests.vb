Imports System.Data

Public Class ExcelTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temporary folder under a fresh GUID; xUnit builds a new instance
    ''' for every test, so no two tests share files such as in.xlsx.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "xl" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder recursively, together with every workbook the test saved.
        Directory.Delete(_dir, True)
    End Sub

    Private Shared Function Table(ParamArray rows As String()()) As DataTable
        Dim dt As New DataTable
        ' The column count comes from the first row alone, and each row array fills the columns in
        ' order, so Table({"a", "", "3"}, {"b", "x", "4"}) gives three columns and two rows.
        For Each c In rows(0) : dt.Columns.Add() : Next
        For Each r In rows : dt.Rows.Add(r) : Next
        Return dt
    End Function

    Private Shared Function Text(dt As DataTable) As String
        ' Cells are joined with commas and rows with "|", so two rows of three cells read as
        ' "a,0,3|b,x,4"; a Nothing table would throw here, which is why the failure tests assert
        ' Nothing directly.
        Return String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    ' A saved workbook at name holding a, blank, 3 / b, x, 4 on Sheet1.
    Private Function MakeBook(name As String) As String
        Dim ex As Exception = Nothing
        Dim book = Path.Combine(_dir, name)
        Dim wb = CTExcel.CreateWorkbook(CTExcel.CreateApplication(False, ex), book)
        Assert.True(CTExcel.SetWorksheetData(wb, "Sheet1", Table({"a", "", "3"}, {"b", "x", "4"}), True, ex))
        Return book
    End Function

    <Fact>
    Public Sub GetWorksheetData_ReadsByNameAndIndexFromPathOrOpenWorkbook()
        Dim ex As Exception = Nothing
        Dim book = MakeBook("in.xlsx")
        ' MakeBook wrote a blank middle cell, and every read returns it as 0.
        Const expected = "a,0,3|b,x,4"
        Assert.Equal(expected, Text(CTExcel.GetWorksheetData(book, "Sheet1", True, ex)))
        ' Index 1 reaches the same sheet as "Sheet1", so sheet indexes start at 1.
        Assert.Equal(expected, Text(CTExcel.GetWorksheetData(book, 1, True, ex)))
        Assert.Equal(expected, Text(CTExcel.GetWorksheetData(CTExcel.GetWorkbook(book, False, ex), "Sheet1", True, ex)))
        Assert.Equal(expected, Text(CTExcel.GetWorksheetData(CTExcel.GetWorkbook(book, False, ex), 1, True, ex)))
        ' ex is checked only once, after all four reads, so it must have stayed Nothing through
        ' each of them.
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub GetWorksheetData_WithoutQuitLeavesTheWorkbookOpen()
        Dim ex As Exception = Nothing
        Dim wb = CTExcel.GetWorkbook(MakeBook("in.xlsx"), False, ex)
        ' The first read passes False so wb stays open for the second read on the same object,
        ' which passes True.
        Assert.Equal("a,0,3|b,x,4", Text(CTExcel.GetWorksheetData(wb, "Sheet1", False, ex)))
        Assert.Equal("a,0,3|b,x,4", Text(CTExcel.GetWorksheetData(wb, 1, True, ex)))
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub GetWorksheetData_MissingFileGivesNothingAndError()
        Dim ex As Exception = Nothing
        Assert.Null(CTExcel.GetWorksheetData(Path.Combine(_dir, "none.xlsx"), "Sheet1", True, ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub GetWorksheetData_MissingSheetGivesNothingAndError()
        Dim book = MakeBook("in.xlsx")
        Dim ex As Exception = Nothing
        Assert.Null(CTExcel.GetWorksheetData(book, "Other", True, ex))
        Assert.NotNull(ex)
        ' Cleared so that the next assertion proves the index lookup sets an error of its own.
        ex = Nothing
        ' Index 2 fails, so the saved workbook holds only the one sheet.
        Assert.Null(CTExcel.GetWorksheetData(book, 2, True, ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub SetWorksheetData_WritesRowsFromColumnAAndSaves()
        Dim ex As Exception = Nothing
        Dim book = MakeBook("in.xlsx")
        Assert.True(CTExcel.SetWorksheetData(book, 1, Table({"p", "q"}), True, ex))
        ' The one-row table overwrites only A1 and B1; C1 keeps 3 and row 2 is untouched, so
        ' writing starts at column A of row 1 without clearing anything.
        Assert.Equal("p,q,3|b,x,4", Text(CTExcel.GetWorksheetData(book, 1, True, ex)))
    End Sub

    <Fact>
    Public Sub CreateWorkbook_UnsavedOrSavedAtPath()
        Dim ex As Exception = Nothing
        Dim app = CTExcel.CreateApplication(False, ex)
        Assert.NotNull(CTExcel.CreateWorkbook(app))
        ' Creating a workbook without a path leaves nothing on disk.
        Assert.Empty(Directory.GetFiles(_dir))
        Dim book = Path.Combine(_dir, "new.xlsx")
        Assert.NotNull(CTExcel.CreateWorkbook(app, book))
        Assert.True(File.Exists(book))
        Assert.True(CTExcel.QuitExcel(app, ex))
    End Sub

    <Fact>
    Public Sub SaveWorkbookAndSaveWorkbookAs_WriteTheChanges()
        Dim ex As Exception = Nothing
        Dim book = Path.Combine(_dir, "a.xlsx"), copy = Path.Combine(_dir, "b.xlsx")
        Dim app = CTExcel.CreateApplication(False, ex)
        Dim wb = CTExcel.CreateWorkbook(app, book)
        Assert.True(CTExcel.SetWorksheetData(wb, 1, Table({"s"}), False, ex))
        Assert.True(CTExcel.SaveWorkbook(wb, ex))
        Assert.True(CTExcel.SetWorksheetData(wb, 1, Table({"t"}), False, ex))
        ' The second write ("t") was never saved to a.xlsx, so only the copy carries it, as the
        ' two reads below confirm.
        Assert.True(CTExcel.SaveWorkbookAs(copy, wb, ex))
        CTExcel.QuitExcel(app, ex)
        Assert.Equal("s", Text(CTExcel.GetWorksheetData(book, 1, True, ex)))
        Assert.Equal("t", Text(CTExcel.GetWorksheetData(copy, 1, True, ex)))
    End Sub

    <Fact>
    Public Sub QuitExcel_ClosesEveryWorkbookUnsaved()
        Dim ex As Exception = Nothing
        Dim book = MakeBook("in.xlsx")
        Dim app = CTExcel.CreateApplication(False, ex)
        ' The workbook is opened straight from app.Workbooks and changed to "z" without saving; a
        ' second, new workbook is also left unsaved.
        CTExcel.SetWorksheetData(app.Workbooks.Open(book), 1, Table({"z"}), False, ex)
        CTExcel.CreateWorkbook(app)
        Assert.True(CTExcel.QuitExcel(app, ex))
        Assert.Empty(app.Workbooks)
        ' The file still holds MakeBook's data, so quitting discarded the "z" edit rather than
        ' saving it.
        Assert.Equal("a,0,3|b,x,4", Text(CTExcel.GetWorksheetData(book, 1, True, ex)))
    End Sub

    <Fact>
    Public Sub IsRunning_FalseWithoutExcelProcess()
        ' Passes only if no such process is running when it executes, including any process
        ' another test left behind.
        Assert.False(CTExcel.IsRunning(False))
    End Sub

End Class
