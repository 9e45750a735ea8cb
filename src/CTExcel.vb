' Moves cell data between Excel worksheets and DataTables through COM automation. The public
' Get/SetWorksheetData overloads take a workbook path or an open Workbook, and a sheet name or
' index. They all funnel into two workers, which pick the sheet and copy the data. Failures come
' back as Nothing or False, with any caught exception placed in the ByRef ex argument. QuitExcel
' is always called on the shared _app, so it acts on the instance CreateApplication started last,
' not necessarily the one owning a passed-in Workbook.
Imports System.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Shared helpers that drive the Excel instance held in _app. Each read or write opens the workbook
''' and works on one sheet; it then quits Excel when asked to (quit, saveAndQuit).
''' </summary>
Public Class CTExcel

	Private Const ProcessName_Excel = "EXCEL"

	''' <summary>
	''' Holds the application from the latest CreateApplication call; each call replaces it without
	''' quitting the earlier instance.
	''' </summary>
	Private Shared _app As Excel.Application

	Public Shared Function GetWorksheetData(workbookPath As String, sheetName As String,
	quit As Boolean, ByRef ex As Exception) As DataTable

		Return GetWorksheetDataWorker(workbookPath, Nothing, sheetName, quit, ex)

	End Function

	Public Shared Function GetWorksheetData(workbookPath As String, sheetIndex As Integer,
	quit As Boolean, ByRef ex As Exception) As DataTable

		Return GetWorksheetDataWorker(workbookPath, Nothing, Convert.ToString(sheetIndex), quit, ex)

	End Function

	Public Shared Function GetWorksheetData(wb As Workbook, sheetName As String,
	quit As Boolean, ByRef ex As Exception) As DataTable

		Return GetWorksheetDataWorker(Nothing, wb, sheetName, quit, ex)

	End Function

	Public Shared Function GetWorksheetData(wb As Workbook, sheetIndex As Integer,
	quit As Boolean, ByRef ex As Exception) As DataTable

		Return GetWorksheetDataWorker(Nothing, wb, Convert.ToString(sheetIndex), quit, ex)

	End Function

	Private Shared Function GetWorksheetDataWorker(workbookPath As String, wb As Workbook,
	sheetIndexOrSheetName As String, quit As Boolean, ByRef ex As Exception) As DataTable

		If wb Is Nothing Then
			'create or get the open workbook

			wb = GetWorkbook(workbookPath, False, ex)
			If wb Is Nothing Then QuitExcel(_app, Nothing) : Return Nothing
		End If

		'get the worksheet by name or index
		Dim ws As Excel.Worksheet
		' Index overloads pass the number as text, so the choice is made again here. A sheet whose
		' name is all digits, such as "3", is looked up as the third sheet, and numbers outside
		' the Int16 range make Convert.ToInt16 throw instead of filling ex.
		If Integer.TryParse(sheetIndexOrSheetName, Nothing) Then
			ws = GetWorksheet(wb, Convert.ToInt16(sheetIndexOrSheetName), ex)
		Else
			ws = GetWorksheet(wb, sheetIndexOrSheetName, ex)
		End If

		If ws Is Nothing Then QuitExcel(_app, Nothing) : Return Nothing

		'get the bottom-most row and right-most column of the used range
		Dim lastRow As Integer = ws.UsedRange().Row() + ws.UsedRange().Rows().Count - 1
		' UsedRange may start below row 1 or right of column A. A used range of B3:D10 gives 3 + 8
		' - 1 = 10 rows and 2 + 3 - 1 = 4 columns, and the table is filled from A1 up to that
		' corner.
		Dim lastColumn As Integer = ws.UsedRange().Column() + ws.UsedRange().Columns().Count - 1

		'create output table
		Dim oTbl As DataTable = CTUtility.CreateBlankDataTable(lastColumn, lastRow)
		'write values to datatable
		For i As Integer = 0 To lastRow - 1
			For n As Integer = 0 To lastColumn - 1

				Dim value = ws.Cells(i + 1, n + 1).value2
				' Empty cells are stored as the text "0", so a blank cannot be told apart from a
				' real zero.
				If value Is Nothing Then value = 0
				oTbl.Rows(i).Item(n) = value.ToString

			Next
		Next

		' When quit is False, Excel and the workbook stay open.
		If quit Then QuitExcel(_app, Nothing)

		'return the datatable
		Return oTbl

	End Function

	Public Shared Function SetWorksheetData(workbookPath As String, sheetName As String, dt As DataTable,
	saveAndQuit As Boolean, ByRef ex As Exception) As Boolean

		Return SetWorksheetDataWorker(workbookPath, Nothing, sheetName, dt, saveAndQuit, ex)

	End Function

	Public Shared Function SetWorksheetData(wb As Workbook, sheetName As String, dt As DataTable,
	saveAndQuit As Boolean, ByRef ex As Exception) As Boolean

		Return SetWorksheetDataWorker(Nothing, wb, sheetName, dt, saveAndQuit, ex)

	End Function

	Public Shared Function SetWorksheetData(workbookPath As String, sheetIndex As Integer, dt As DataTable,
	saveAndQuit As Boolean, ByRef ex As Exception) As Boolean

		Return SetWorksheetDataWorker(workbookPath, Nothing, Convert.ToString(sheetIndex), dt, saveAndQuit, ex)

	End Function

	Public Shared Function SetWorksheetData(wb As Workbook, sheetIndex As Integer, dt As DataTable,
	saveAndQuit As Boolean, ByRef ex As Exception) As Boolean

		Return SetWorksheetDataWorker(Nothing, wb, Convert.ToString(sheetIndex), dt, saveAndQuit, ex)

	End Function

	Private Shared Function SetWorksheetDataWorker(workbookPath As String, wb As Workbook,
	sheetIndexOrSheetName As String, dt As DataTable, saveAndQuit As Boolean, ByRef ex As Exception) As Boolean

		If wb Is Nothing Then
			'create or get the open workbook

			wb = GetWorkbook(workbookPath, False, ex)
			If wb Is Nothing Then QuitExcel(_app, Nothing) : Return False
		End If

		'get the worksheet by name or index
		Dim ws As Excel.Worksheet
		If Integer.TryParse(sheetIndexOrSheetName, Nothing) Then
			ws = GetWorksheet(wb, Convert.ToInt16(sheetIndexOrSheetName), ex)
		Else
			ws = GetWorksheet(wb, sheetIndexOrSheetName, ex)
		End If

		If ws Is Nothing Then QuitExcel(_app, Nothing) : Return False

		For i As Integer = 0 To dt.Rows.Count - 1
			' Each DataTable row i goes to sheet row i + 1, starting at column A and as wide as
			' that row's item count; column names are not written.
			Dim pastedRng As Excel.Range = ws.Range(ws.Cells(i + 1, 1), ws.Cells(i + 1, dt.Rows(i).ItemArray.Count))
			pastedRng.Value2 = dt.Rows(i).ItemArray
		Next

		If saveAndQuit = True Then
			' A failed save returns False before QuitExcel runs, so Excel stays running with the
			' unsaved workbook.
			If SaveWorkbook(wb, ex) = False Then Return False
			QuitExcel(_app, Nothing)
		End If

		Return True

	End Function

	Public Shared Function GetWorksheet(wb As Workbook, sheetIndex As Integer, ByRef ex As Exception) As Worksheet
		Try
			' Excel numbers worksheets from 1, so index 1 is the first sheet.
			Return CType(wb.Worksheets(sheetIndex), Worksheet)
		Catch ex1 As Exception
			ex = ex1
			Return Nothing
		End Try

	End Function

	Public Shared Function GetWorksheet(wb As Workbook, sheetName As String, ByRef ex As Exception) As Worksheet
		Try
			Return CType(wb.Worksheets(sheetName), Worksheet)
		Catch ex1 As Exception
			ex = ex1
			Return Nothing
		End Try

	End Function

	Public Shared Function GetWorkbook(path As String, visible As Boolean, ByRef ex As Exception) As Object
		Dim app = CreateApplication(visible, ex)
		If app Is Nothing Then Return Nothing

		Try
			' Each call starts a new Excel instance through CreateApplication before opening path.
			Return app.Workbooks.Open(path)
		Catch exc As Exception
			ex = exc
			Return Nothing
		End Try

	End Function

	Public Shared Function CreateApplication(visible As Boolean, ByRef ex As Exception) As Excel.Application
		System.Threading.Thread.Sleep(500)
		Try
			Dim app As Excel.Application = CreateObject("Excel.Application")
			app.Visible() = visible
			_app = app
			Return app
		Catch exc As Exception
			ex = exc
			Return Nothing
		End Try

	End Function

	Public Shared Function QuitExcel(app As Excel.Application, ByRef ex As Exception) As Boolean
		Try
			' Alerts are off while workbooks close with SaveChanges False, so unsaved changes are
			' dropped without a prompt.
			app.DisplayAlerts = False
			For Each wb As Workbook In app.Workbooks : wb.Close(False) : Next
			app.DisplayAlerts = True
			app.Visible = True
			app.Quit()
			' After Quit, every process named EXCEL is killed, including Excel instances this
			' class did not start.
			IsRunning(True)
			Return True
		Catch exc As Exception
			ex = exc
			Return False
		End Try
	End Function

	Public Shared Function SaveWorkbook(wb As Workbook, ByRef ex As Exception) As Boolean
		Try
			wb.Save()
			Return True
		Catch ex1 As Exception
			ex = ex1
			Return False
		End Try
	End Function

	Public Shared Function SaveWorkbookAs(filePath As String, wb As Workbook, ByRef ex As Exception) As Boolean
		Try
			wb.SaveAs(filePath)
			Return True
		Catch ex1 As Exception
			ex = ex1
			Return False
		End Try
	End Function

	Public Shared Function CreateWorkbook(app As Excel.Application, Optional filePath As String = Nothing) As Workbook
		Try
			Dim ex As Exception = Nothing
			Dim wb As Workbook = app.Workbooks.Add
			' In VB, comparing a string with = Nothing is also True for an empty string, so ""
			' returns an unsaved workbook too.
			If filePath = Nothing Then Return wb
			If SaveWorkbookAs(filePath, wb, ex) Then Return wb Else Return Nothing
		Catch exc As Exception
			Return Nothing
		End Try
	End Function

	Public Shared Function IsRunning(killAll As Boolean) As Boolean
		Dim processes = Process.GetProcessesByName(ProcessName_Excel)
		' The result tells whether Excel processes existed when called; it is still True after
		' killAll has ended them.
		If processes.Length = 0 Then Return False
		If killAll Then
			For Each proc In processes : proc.Kill() : Next
		End If
		Return True
	End Function

End Class
