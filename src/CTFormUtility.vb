' Shared Windows Forms helpers. The folder and file browse dialogs start from a path typed in a
' TextBox and write the user's choice back to it. Two helpers move a list of strings into a
' RichTextBox and read its lines back out. A ListView comparer sorts one column as numbers, dates
' or text, in either order.
Imports System.IO
Imports System.Windows.Forms

Public Class CTFormUtility


	''' <summary>
	''' The dialog starts at the typed folder only when that folder exists, so a stale or partial
	''' path leaves the dialog's own default. The text box changes only on OK, so Cancel keeps its
	''' old text.
	''' </summary>
	Public Shared Sub CreateBrowseFolderDialog(textBoxControl As TextBox, browserDialog As FolderBrowserDialog)
		If Directory.Exists(textBoxControl.Text) Then
			browserDialog.SelectedPath = textBoxControl.Text
		End If
		If browserDialog.ShowDialog() = DialogResult.OK Then
			textBoxControl.Text = browserDialog.SelectedPath
		End If
	End Sub


	''' <summary>
	''' FileName is cleared so an earlier choice doesn't show. InitialDirectory is set only when the
	''' text is not blank, passes CTFileSystem.IsValidFileName, and its folder exists: for example,
	''' "C:\work\a.txt" opens in C:\work when that folder is there.
	''' </summary>
	Public Shared Sub CreateBrowseFileDialog(textBoxControl As TextBox, filter As String, browserDialog As OpenFileDialog)
		browserDialog.Multiselect = False
		browserDialog.Filter = filter
		browserDialog.FileName = String.Empty
		If Not String.IsNullOrWhiteSpace(textBoxControl.Text) AndAlso CTFileSystem.IsValidFileName(textBoxControl.Text) AndAlso Directory.Exists(Path.GetDirectoryName(textBoxControl.Text)) Then
			browserDialog.InitialDirectory = Path.GetDirectoryName(textBoxControl.Text)
		End If
		If browserDialog.ShowDialog() = DialogResult.OK Then
			textBoxControl.Text = browserDialog.FileName
		End If
	End Sub


	''' <summary>
	''' Each item is followed by a CRLF, so the text ends with a line break. With append True, the
	''' items go after the existing text.
	''' </summary>
	Public Shared Sub ListToRichTextBox(rtb As RichTextBox, stringList As List(Of String), append As Boolean)
		If Not append Then
			rtb.Clear()
		End If
		For Each item As String In stringList
			rtb.Text = rtb.Text & item & vbCrLf
		Next
	End Sub


	''' <summary>
	''' The lines are copied into a new list, so changing the list does not change the control.
	''' </summary>
	Public Shared Function RichTextBoxToList(rtb As RichTextBox) As List(Of String)
		Dim uiStringList As New List(Of String)
		uiStringList.AddRange(rtb.Lines)
		Return uiStringList
	End Function


	Public Class ListViewComparer
		Implements System.Collections.IComparer

		Private _columnNumber As Integer
		Private _sortOrder As SortOrder


		Public Sub New(colIndex As Integer, sortingOrder As SortOrder)
			_columnNumber = colIndex
			_sortOrder = sortingOrder
		End Sub


		Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim lviX As ListViewItem = CType(x, ListViewItem)
			Dim lviY As ListViewItem = CType(y, ListViewItem)

			Dim itemX As String = ""
			Dim itemY As String = ""

			' A row with fewer subitems than the column index is treated as an empty string, which
			' sorts before any text when ascending.
			If lviX.SubItems.Count > _columnNumber Then itemX = lviX.SubItems(_columnNumber).Text
			If lviY.SubItems.Count > _columnNumber Then itemY = lviY.SubItems(_columnNumber).Text

			' Descending order swaps the operands instead of negating the result. Numbers are
			' tried before dates, so "10" and "9" compare as 10 > 9, not as text, where "10" comes
			' first.
			If _sortOrder = SortOrder.Ascending Then
				' Both values must qualify for a numeric or date compare.
				If IsNumeric(itemX) And IsNumeric(itemY) Then
					Return CDbl(itemX).CompareTo(CDbl(itemY))
				ElseIf IsDate(itemX) And IsDate(itemY) Then
					Return DateTime.Parse(itemX).CompareTo(DateTime.Parse(itemY))
				Else
					Return String.Compare(itemX, itemY)
				End If
			Else
				If IsNumeric(itemX) And IsNumeric(itemY) Then
					Return CDbl(itemY).CompareTo(CDbl(itemX))
				ElseIf IsDate(itemX) And IsDate(itemY) Then
					Return DateTime.Parse(itemY).CompareTo(DateTime.Parse(itemX))
				Else
					Return String.Compare(itemY, itemX)
				End If
			End If
		End Function
	End Class
End Class
