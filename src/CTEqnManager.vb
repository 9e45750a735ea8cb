' Wraps a SolidWorks model's equation manager so that equations can be added, read, replaced and
' deleted as name/value pairs. Each stored equation is text of the form "name"=value.
' CreateEquationString builds that text, and CreateEquation parses it back, giving Nothing when
' the text does not split into exactly two parts. Every lookup by name goes through
' GetEquationIndex, which scans the current entries case-insensitively, so indexes are read fresh
' before each change.
Imports SolidWorks.Interop.sldworks

Public Class CTEqnManager

	Private eqnMgr As SolidWorks.Interop.sldworks.EquationMgr

	Public Sub New(model As ModelDoc2)

		' A model without an equation manager is rejected here, so the other methods can rely on
		' eqnMgr being set.
		If model Is Nothing OrElse model.GetEquationMgr Is Nothing Then Throw New ArgumentNullException
		eqnMgr = model.GetEquationMgr

	End Sub

	Public Sub Evaluate()
		If eqnMgr Is Nothing Then Exit Sub
		eqnMgr.EvaluateAll()
	End Sub

	Public Function AddEquation(eqn As CTEquation, solve As Boolean) As Boolean
		If eqn Is Nothing Then Return False

		Dim item As String = CreateEquationString(eqn)
		' Add2 reports failure by returning -1; any other result counts as success.
		If eqnMgr.Add2(-1, item, solve) = -1 Then Return False Else Return True

	End Function

	''' <summary>
	''' failedEqnList must already exist. The result is True only if that list is empty afterwards,
	''' so entries it held before the call also make the result False.
	''' </summary>
	Public Function AddEquations(eqnList As List(Of CTEquation), solve As Boolean, ByRef failedEqnList As List(Of CTEquation)) As Boolean
		If eqnList Is Nothing Then Return False

		For Each eqn In eqnList
			If AddEquation(eqn, solve) = False Then failedEqnList.Add(eqn)
		Next

		If failedEqnList.Count = 0 Then Return True Else Return False

	End Function

	Public Function DeleteEquation(name As String) As Boolean
		If name Is Nothing Then Return False

		Dim index = GetEquationIndex(name)
		If eqnMgr.Delete(index) = -1 Then Return False Else Return True

	End Function

	Public Function DeleteAllEquations(ByRef failedEqnList As List(Of CTEquation)) As Boolean
		For i = 0 To eqnMgr.GetCount - 1
			Dim item As String = eqnMgr(i)
			If item = String.Empty Then Continue For

			Dim eqn As CTEquation = CreateEquation(item)
			If eqn Is Nothing Then failedEqnList.Add(eqn) : Continue For

			' A deletion shifts later equations down one index, so i steps back to read the same
			' slot again. With A at 0 and B at 1, deleting A sets i to -1, the loop raises it to
			' 0, and B is read there.
			If DeleteEquation(eqn.Name) Then i -= 1 Else failedEqnList.Add(eqn)
		Next

		If failedEqnList.Count = 0 Then Return True Else Return False

	End Function

	Public Function DeleteAllEquationsExcept(eqnList As List(Of CTEquation), ByRef failedEqnList As List(Of CTEquation)) As Boolean
		If eqnList Is Nothing Then Return False

		For i = 0 To eqnMgr.GetCount - 1
			Dim item As String = eqnMgr(i)
			If item = String.Empty Then Continue For

			Dim eqn As CTEquation = CreateEquation(item)
			If eqn Is Nothing Then failedEqnList.Add(eqn) : Continue For

			Dim equal = False
			For Each eq In eqnList
				If eq.Name = eqn.Name Then equal = True : Exit For
			Next

			If equal = False Then If DeleteEquation(eqn.Name) Then i -= 1 Else failedEqnList.Add(eqn)
		Next

		If failedEqnList.Count = 0 Then Return True Else Return False

	End Function

	Public Function GetEquation(name As String) As CTEquation
		If name Is Nothing Then Return Nothing

		Dim index As Integer = GetEquationIndex(name)
		If index = -1 Then Return Nothing

		Dim item As String = eqnMgr(index)
		Return CreateEquation(item)

	End Function

	Public Function GetAllEquations() As List(Of CTEquation)
		Dim eqns As New List(Of CTEquation)

		If eqnMgr Is Nothing Then Return eqns

		For i = 0 To eqnMgr.GetCount - 1
			' Unparseable entries are added as Nothing, so the list has one item per stored
			' equation and its indexes match the manager's.
			Dim eqn As CTEquation = CreateEquation(eqnMgr(i))
			eqns.Add(eqn)
		Next

		Return eqns

	End Function

	Public Function SetEquation(eqn As CTEquation) As Boolean
		If eqn Is Nothing Then Return False

		Dim index = GetEquationIndex(eqn.Name)
		Dim item As String = CreateEquationString(eqn)
		eqnMgr(index) = item

		' Success is judged by reading the equation back by name, which also fails if the new text
		' does not parse.
		If GetEquation(eqn.Name) Is Nothing Then Return False Else Return True

	End Function

	Private Function GetEquationIndex(name As String) As Integer
		For i = 0 To eqnMgr.GetCount - 1
			Dim eq = CreateEquation(eqnMgr(i))
			' Names compare case-insensitively; text that is no equation is skipped; -1 means no
			' equation matched.
			If eq IsNot Nothing AndAlso eq.Name.ToUpper = name.ToUpper Then Return i
		Next

		Return -1
	End Function

	Private Function CreateEquation(eqnString As String) As CTEquation
		' All double quotes are removed before splitting, so "Width" = 20 trims to Width and 20. A
		' value that itself contains "=" gives three parts and is rejected.
		Dim ary = eqnString.Replace("""", String.Empty).Split(New Char() {"="c})
		If Not ary.Length = 2 Then Return Nothing
		Return New CTEquation(ary(0).Trim, ary(1).Trim)
	End Function

	Private Function CreateEquationString(eqn As CTEquation)
		' Produces the text CreateEquation reads back: name Width and value 20 give "Width"=20.
		Return """" & eqn.Name & """" & "=" & eqn.Value
	End Function

	Public Class CTEquation

		Public ReadOnly Property Name As String
		Public ReadOnly Property Value As String

		Public Sub New(name As String, value As String)
			Me.Name = name
			Me.Value = value
		End Sub

	End Class

End Class
