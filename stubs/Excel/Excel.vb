' Stand-in for Excel's API (Microsoft.Office.Interop.Excel): the workbook work is handed to ClosedXML.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks()

        ' Quitting drops every workbook still open, unsaved.
        Public Sub Quit()
            For Each wb As Workbook In Workbooks : wb.Close(False) : Next
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable(Of Workbook)

        Private ReadOnly _open As New List(Of Workbook)

        Public Function Open(filename As String) As Workbook
            Return Track(New Workbook(Me, New XLWorkbook(filename)))
        End Function

        Public Function Add() As Workbook
            Dim xl As New XLWorkbook()
            xl.AddWorksheet("Sheet1")
            Return Track(New Workbook(Me, xl))
        End Function

        Private Function Track(wb As Workbook) As Workbook
            _open.Add(wb)
            Return wb
        End Function

        Friend Sub Remove(wb As Workbook)
            _open.Remove(wb)
        End Sub

        ' Enumerates a copy, so a workbook may be closed while enumerating.
        Public Function GetEnumerator() As IEnumerator(Of Workbook) Implements IEnumerable(Of Workbook).GetEnumerator
            Return _open.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _owner As Workbooks
        Private ReadOnly _xl As XLWorkbook

        Friend Sub New(owner As Workbooks, xl As XLWorkbook)
            _owner = owner
            _xl = xl
        End Sub

        ' A sheet by its 1-based position or by its name; a missing one throws ArgumentException.
        Public ReadOnly Property Worksheets(index As Object) As Worksheet
            Get
                If TypeOf index Is String Then Return New Worksheet(_xl.Worksheet(CStr(index)))
                Return New Worksheet(_xl.Worksheet(CInt(index)))
            End Get
        End Property

        Public Sub Save()
            _xl.Save()
        End Sub

        Public Sub SaveAs(filename As String)
            _xl.SaveAs(filename)
        End Sub

        Public Sub Close(Optional saveChanges As Boolean = False)
            If saveChanges Then Save()
            _xl.Dispose()
            _owner.Remove(Me)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly _xl As IXLWorksheet

        Friend Sub New(xl As IXLWorksheet)
            _xl = xl
        End Sub

        ' Excel's used range of an empty sheet is A1.
        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(If(_xl.RangeUsed(), _xl.Range(1, 1, 1, 1)))
            End Get
        End Property

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
            Get
                Return New Range(_xl.Range(row, column, row, column))
            End Get
        End Property

        Public ReadOnly Property Range(cell1 As Range, cell2 As Range) As Range
            Get
                Return New Range(_xl.Range(cell1.Row, cell1.Column,
                    cell2.Row + cell2.Rows.Count - 1, cell2.Column + cell2.Columns.Count - 1))
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly _xl As IXLRange

        Friend Sub New(xl As IXLRange)
            _xl = xl
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return _xl.RangeAddress.FirstAddress.RowNumber
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _xl.RangeAddress.FirstAddress.ColumnNumber
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of Range)
            Get
                Return _xl.Rows().Select(Function(r) New Range(r.AsRange())).ToList()
            End Get
        End Property

        Public ReadOnly Property Columns As List(Of Range)
            Get
                Return _xl.Columns().Select(Function(c) New Range(c.AsRange())).ToList()
            End Get
        End Property

        ' Read: the first cell's value (Nothing when blank, numbers and dates as Double).
        ' Write: a one-dimensional array fills each row of the range from its first column; any other value fills every cell.
        Public Property Value2 As Object
            Get
                Dim v As XLCellValue = _xl.FirstCell().Value
                If v.IsBlank Then Return Nothing
                If v.IsText Then Return v.GetText()
                If v.IsBoolean Then Return v.GetBoolean()
                If v.IsError Then Return v.ToString()
                Return v.GetUnifiedNumber()
            End Get
            Set(value As Object)
                Dim values = TryCast(value, Object())
                For r As Integer = 1 To _xl.RowCount()
                    For c As Integer = 1 To _xl.ColumnCount()
                        Dim v = If(values Is Nothing, value, values(c - 1))
                        ' Excel leaves a cell written with "" empty.
                        _xl.Cell(r, c).Value = If("".Equals(v), Blank.Value, XLCellValue.FromObject(v))
                    Next
                Next
            End Set
        End Property
    End Class

End Namespace
