' Stand-in for the SolidWorks application, its command manager and math utility (SolidWorks.Interop.sldworks).
Imports System.Globalization

Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        ' Host data a test fills.
        Public Revision As String
        ' What the add-in registered and built.
        Public AddinCallbacks As Object
        Public AddinCookie As Integer = -1
        Public ReadOnly Menus As New List(Of (DocType As Integer, Name As String, Position As Integer))
        Public ReadOnly MenuItems As New List(Of (DocType As Integer, Path As String, Callback As String, EnableMethod As String, Hint As String, BitmapPath As String))
        Public ReadOnly UserPreferenceToggles As New Dictionary(Of Integer, Boolean)
        Private ReadOnly _mathUtility As New MathUtility()

        ''' <summary>
        ''' Gives back whatever a test stored in Revision, so it is Nothing until one does, unlike
        ''' SolidWorks, where the call reports the revision of the running application.
        ''' </summary>
        Public Function RevisionNumber() As String
            Return Revision
        End Function

        Public Function GetMathUtility() As MathUtility
            Return _mathUtility
        End Function

        Public Function GetUserUnit(unitType As Integer) As UserUnit
            Return New UserUnit(unitType)
        End Function

        ''' <summary>
        ''' Only records the toggle in UserPreferenceToggles and changes no behaviour, unlike
        ''' SolidWorks, where the call sets the host's system option.
        ''' </summary>
        Public Sub SetUserPreferenceToggle(userPreferenceValue As Integer, onFlag As Boolean)
            UserPreferenceToggles(userPreferenceValue) = onFlag
        End Sub

        Public Function SetAddinCallbackInfo2(moduleHandle As Long, addinCallbacks As Object, cookie As Integer) As Boolean
            If addinCallbacks Is Nothing Then Return False
            Me.AddinCallbacks = addinCallbacks
            AddinCookie = cookie
            Return True
        End Function

        ' 1 on success, 0 on failure (host). Adding a menu that exists already keeps the one record.
        Public Function AddMenu(docType As Integer, menu As String, position As Integer) As Integer
            If String.IsNullOrEmpty(menu) Then Return 0
            If Not HasMenu(docType, menu) Then Menus.Add((docType, menu, position))
            Return 1
        End Function

        ' The item path is "item@menu": the menu must exist for the document type and the cookie must be the
        ' registered one. Returns the item's id (1-based), 0 on failure.
        Public Function AddMenuItem4(documentType As Integer, cookie As Integer, menuItem As String, position As Integer,
                                     menuCallback As String, menuEnableMethod As String, hintString As String,
                                     bitmapFilePath As String) As Integer
            If cookie <> AddinCookie OrElse String.IsNullOrEmpty(menuItem) Then Return 0
            Dim at = menuItem.IndexOf("@"c)
            If at <= 0 OrElse Not HasMenu(documentType, menuItem.Substring(at + 1)) Then Return 0
            MenuItems.Add((documentType, menuItem, menuCallback, menuEnableMethod, hintString, bitmapFilePath))
            Return MenuItems.Count
        End Function

        ' Removes the menu and its items for the document type; False when there is no such menu.
        Public Function RemoveMenu(docType As Integer, menuItemString As String, callbackFcnAndModule As String) As Boolean
            Dim i = Menus.FindIndex(Function(m) m.DocType = docType AndAlso m.Name = menuItemString)
            If i < 0 Then Return False
            Menus.RemoveAt(i)
            MenuItems.RemoveAll(Function(m) m.DocType = docType AndAlso m.Path.EndsWith("@" & menuItemString))
            Return True
        End Function

        Private Function HasMenu(docType As Integer, name As String) As Boolean
            Return Menus.Exists(Function(m) m.DocType = docType AndAlso m.Name = name)
        End Function
    End Class

    Public Class CommandManager
        Public ReadOnly Groups As New List(Of CommandGroup)
        Public ReadOnly Tabs As New List(Of CommandTab)
        Private _lastCommandId As Integer

        ' The tabs of a document type as an Object() array, Nothing when there is none.
        Public ReadOnly Property CommandTabs(documentType As Integer) As Object
            Get
                Dim found = Tabs.Where(Function(t) t.DocType = documentType).Cast(Of Object)().ToArray()
                If found.Length = 0 Then Return Nothing
                Return found
            End Get
        End Property

        Public Function RemoveCommandTab(tab As CommandTab) As Boolean
            Return Tabs.Remove(tab)
        End Function

        ' errors: 1 success, 0 failed (swCreateCommandGroupErrors); a user ID in use fails.
        Public Function CreateCommandGroup2(userID As Integer, title As String, toolTip As String, hint As String,
                                            position As Integer, ignorePreviousVersion As Boolean,
                                            ByRef errors As Integer) As CommandGroup
            ' Only the user ID and title are used here, and toolTip, hint, position and
            ' ignorePreviousVersion are ignored; in SolidWorks ignorePreviousVersion decides
            ' whether a group saved by an earlier session is reused.
            If Groups.Exists(Function(g) g.UserID = userID) Then
                errors = 0
                Return Nothing
            End If
            Dim group As New CommandGroup(Me, userID, title)
            Groups.Add(group)
            errors = 1
            Return group
        End Function

        ' Nothing when the document type has a tab of that name already.
        Public Function AddCommandTab(documentType As Integer, name As String) As CommandTab
            If Tabs.Exists(Function(t) t.DocType = documentType AndAlso t.Name = name) Then Return Nothing
            Dim tab As New CommandTab With {.DocType = documentType, .Name = name}
            Tabs.Add(tab)
            Return tab
        End Function

        ' 1 removed, 0 no such group (swRemoveCommandGroupErrors).
        Public Function RemoveCommandGroup2(userID As Integer, runtimeOnly As Boolean) As Integer
            ' runtimeOnly is ignored here, so removal is the same either way; in SolidWorks, False
            ' also clears the group's saved data so that it does not come back in a later session.
            Return If(Groups.RemoveAll(Function(g) g.UserID = userID) > 0, 1, 0)
        End Function

        Friend Function NextCommandId() As Integer
            _lastCommandId += 1
            Return _lastCommandId
        End Function
    End Class

    Public Class CommandGroup
        Public ReadOnly Manager As CommandManager
        Public ReadOnly UserID As Integer
        Public ReadOnly Name As String
        Public ShowInDocumentType As Integer
        Public IconList As Object
        Public MainIconList As Object
        Public HasToolbar As Boolean
        Public HasMenu As Boolean
        Public Activated As Boolean
        Public ReadOnly Items As New List(Of (Name As String, Position As Integer, Hint As String, ToolTip As String, ImageListIndex As Integer, Callback As String, EnableMethod As String, UserID As Integer, MenuTBOption As Integer))
        Private ReadOnly _ids As New List(Of Integer)

        Public Sub New(manager As CommandManager, userID As Integer, name As String)
            Me.Manager = manager
            Me.UserID = userID
            Me.Name = name
        End Sub

        ' The item's index, -1 once the group is activated.
        Public Function AddCommandItem2(name As String, position As Integer, hintString As String, toolTip As String,
                                        imageListIndex As Integer, callbackFunction As String, enableMethod As String,
                                        userID As Integer, menuTBOption As Integer) As Integer
            If Activated Then Return -1
            Items.Add((name, position, hintString, toolTip, imageListIndex, callbackFunction, enableMethod, userID, menuTBOption))
            Return Items.Count - 1
        End Function

        ' Gives each item its command ID; False when already activated.
        Public Function Activate() As Boolean
            If Activated Then Return False
            For Each item In Items
                _ids.Add(Manager.NextCommandId())
            Next
            Activated = True
            Return True
        End Function

        ' -1 before Activate or for an unknown index.
        Default Public ReadOnly Property CommandID(index As Integer) As Integer
            Get
                If index < 0 OrElse index >= _ids.Count Then Return -1
                Return _ids(index)
            End Get
        End Property
    End Class

    Public Class CommandTab
        Public DocType As Integer
        Public Name As String
        Public ReadOnly Boxes As New List(Of CommandTabBox)

        Public Function AddCommandTabBox() As CommandTabBox
            Dim box As New CommandTabBox()
            Boxes.Add(box)
            Return box
        End Function
    End Class

    Public Class CommandTabBox
        Public ReadOnly CommandIDs As New List(Of Integer)
        Public ReadOnly TextTypes As New List(Of Integer)

        Public Function AddCommands(commandIDs As Integer(), textType As Integer()) As Boolean
            If commandIDs Is Nothing OrElse textType Is Nothing OrElse commandIDs.Length <> textType.Length Then Return False
            Me.CommandIDs.AddRange(commandIDs)
            TextTypes.AddRange(textType)
            Return True
        End Function
    End Class

    ' A unit template (SldWorks.GetUserUnit): values in the unit of SpecificUnitType (swLengthUnit_e), system values
    ' in metres. Feet-inch text is the host's form 3'-3 3/8"; a bare number in feet-inches counts as inches.
    Public Class UserUnit
        Private Shared ReadOnly Factors As Double() = {0.001, 0.01, 1, 0.0254, 0.3048, 0.0254, 0.0000000001, 0.000000001, 0.000001, 0.0000254, 0.0000000254}
        Private Shared ReadOnly Names As String() = {"mm", "cm", "m", "in", "ft", "", "A", "nm", "um", "mil", "uin"}
        Private Const FeetInches As Integer = 5, Inches As Integer = 3

        Public ReadOnly UnitType As Integer
        Public SpecificUnitType As Integer
        Public SignificantDigits As Integer = 2
        Public FractionBase As Integer = 1
        Public FractionValue As Integer
        Public RoundToFraction As Boolean

        Public Sub New(unitType As Integer)
            Me.UnitType = unitType
        End Sub

        Public Function ConvertDoubleToSystemValue(valueIn As Double) As Double
            Return valueIn * Factors(SpecificUnitType)
        End Function

        ' Decimals to SignificantDigits; inches and feet-inches (the host's fractional units) round to the nearest
        ' 1/FractionValue when RoundToFraction is set.
        Public Function ConvertToUserUnit(valueIn As Double, showUsernames As Boolean, nameInEnglish As Boolean) As String
            ' nameInEnglish is ignored and the abbreviations in Names are always used, unlike
            ' SolidWorks, which picks English or localised unit names by this flag.
            Dim value = valueIn / Factors(SpecificUnitType)
            Dim useFraction = RoundToFraction AndAlso FractionValue > 0 AndAlso
                (SpecificUnitType = Inches OrElse SpecificUnitType = FeetInches)
            If SpecificUnitType <> FeetInches Then
                Dim text = If(useFraction, FractionText(value), RoundOff(value).ToString("F" & SignificantDigits, CultureInfo.CurrentCulture))
                Return If(showUsernames, text & Names(SpecificUnitType), text)
            End If
            Dim sign = If(value < 0, "-", "")
            value = Math.Abs(value)
            Dim feet As Double, inchText As String
            If useFraction Then
                Dim steps = Math.Round(value * FractionValue, MidpointRounding.AwayFromZero)
                feet = Math.Floor(steps / (12 * FractionValue))
                inchText = FractionText((steps - feet * 12 * FractionValue) / FractionValue)
            Else
                Dim rounded = RoundOff(value)
                feet = Math.Floor(rounded / 12)
                inchText = RoundOff(rounded - feet * 12).ToString("F" & SignificantDigits, CultureInfo.CurrentCulture)
            End If
            Return sign & feet.ToString(CultureInfo.CurrentCulture) & "'-" & inchText & """"
        End Function

        ' Reads a number, "a b/c" or "b/c" in the current unit, or feet and inches marked ' and " (3'-3 3/8", 3', 5");
        ' the result is in metres.
        Public Function ConvertToSystemValue(unitText As String, ByRef computedValue As Double) As Boolean
            If unitText Is Nothing Then Return False
            Dim text = unitText.Trim()
            Dim negative = text.StartsWith("-")
            If negative Then text = text.Substring(1).Trim()
            Dim result As Double
            Dim feetMark = text.IndexOf("'"c)
            If feetMark >= 0 Then
                Dim feet, inch As Double
                Dim rest = text.Substring(feetMark + 1).Trim().TrimStart("-"c).Trim()
                If rest.EndsWith("""") Then rest = rest.Substring(0, rest.Length - 1).Trim()
                If Not ParseNumber(text.Substring(0, feetMark), feet) Then Return False
                If rest.Length > 0 AndAlso Not ParseNumber(rest, inch) Then Return False
                result = (feet * 12 + inch) * 0.0254
            ElseIf text.EndsWith("""") Then
                Dim inch As Double
                If Not ParseNumber(text.Substring(0, text.Length - 1), inch) Then Return False
                result = inch * 0.0254
            Else
                Dim value As Double
                If Not ParseNumber(text, value) Then Return False
                result = ConvertDoubleToSystemValue(value)
            End If
            computedValue = If(negative, -result, result)
            Return True
        End Function

        Private Function RoundOff(value As Double) As Double
            Return Math.Round(value, SignificantDigits, MidpointRounding.AwayFromZero)
        End Function

        ' A non-negative value to the nearest 1/FractionValue: "3", "3 3/8" or "3/8".
        Private Function FractionText(value As Double) As String
            Dim sign = If(value < 0, "-", "")
            Dim steps = CLng(Math.Round(Math.Abs(value) * FractionValue, MidpointRounding.AwayFromZero))
            Dim whole = steps \ FractionValue, num = steps Mod FractionValue, den As Long = FractionValue
            If num = 0 Then Return sign & whole.ToString()
            Dim a = num, b = den
            While b <> 0
                Dim t = a Mod b : a = b : b = t
            End While
            Dim frac = (num \ a).ToString() & "/" & (den \ a).ToString()
            Return sign & If(whole = 0, frac, whole.ToString() & " " & frac)
        End Function

        Private Shared Function ParseNumber(text As String, ByRef value As Double) As Boolean
            Dim parts = text.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim whole As Double = 0, frac As Double = 0
            If parts.Length = 0 OrElse parts.Length > 2 Then Return False
            Dim fracPart = parts(parts.Length - 1)
            If fracPart.Contains("/") Then
                Dim nd = fracPart.Split("/"c)
                Dim n, d As Double
                If nd.Length <> 2 OrElse Not Double.TryParse(nd(0), n) OrElse Not Double.TryParse(nd(1), d) OrElse d = 0 Then Return False
                frac = n / d
                If parts.Length = 2 AndAlso Not Double.TryParse(parts(0), whole) Then Return False
            ElseIf parts.Length = 1 Then
                If Not Double.TryParse(parts(0), whole) Then Return False
            Else
                Return False
            End If
            value = whole + frac
            Return True
        End Function
    End Class

    Public Class MathUtility
        ' Nothing unless the array holds three values (host).
        Public Function CreatePoint(arrayDataIn As Double()) As MathPoint
            If arrayDataIn Is Nothing OrElse arrayDataIn.Length <> 3 Then Return Nothing
            Return New MathPoint(arrayDataIn)
        End Function

        Public Function CreateVector(arrayDataIn As Double()) As MathVector
            If arrayDataIn Is Nothing OrElse arrayDataIn.Length <> 3 Then Return Nothing
            Return New MathVector(arrayDataIn)
        End Function
    End Class

    Public Class MathPoint
        Public ArrayData As Double()

        Public Sub New(data As Double())
            ArrayData = {data(0), data(1), data(2)}
        End Sub

        ' Rotated, scaled, then translated.
        Public Function MultiplyTransform(transformObjIn As MathTransform) As MathPoint
            If transformObjIn Is Nothing Then Return Nothing
            Return New MathPoint(transformObjIn.Apply(ArrayData, True))
        End Function
    End Class

    Public Class MathVector
        Public ArrayData As Double()

        Public Sub New(data As Double())
            ArrayData = {data(0), data(1), data(2)}
        End Sub

        ' Rotated and scaled, not translated.
        Public Function MultiplyTransform(transformObjIn As MathTransform) As MathVector
            If transformObjIn Is Nothing Then Return Nothing
            Return New MathVector(transformObjIn.Apply(ArrayData, False))
        End Function

        Public Function Dot(vecIn As MathVector) As Double
            Return ArrayData(0) * vecIn.ArrayData(0) + ArrayData(1) * vecIn.ArrayData(1) + ArrayData(2) * vecIn.ArrayData(2)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(Dot(Me))
        End Function

        ' A new unit vector; Nothing for a zero vector.
        Public Function Normalise() As MathVector
            Dim length = GetLength()
            If length = 0 Then Return Nothing
            Return New MathVector({ArrayData(0) / length, ArrayData(1) / length, ArrayData(2) / length})
        End Function
    End Class

    ' The host's 16 values: 0-8 rotation matrix (row i = where axis i goes), 9-11 translation, 12 scale, 13-15 unused.
    ' A point is a row vector: p' = scale * (p * R) + t.
    Public Class MathTransform
        Public ArrayData As Double()

        Public Sub New(data As Double())
            If data Is Nothing OrElse data.Length <> 16 Then Throw New ArgumentException("A transform takes 16 values.")
            ArrayData = CType(data.Clone(), Double())
        End Sub

        Friend Function Apply(p As Double(), translate As Boolean) As Double()
            Dim d = ArrayData, r(2) As Double
            For j = 0 To 2
                r(j) = d(12) * (p(0) * d(j) + p(1) * d(3 + j) + p(2) * d(6 + j)) + If(translate, d(9 + j), 0)
            Next
            Return r
        End Function

        ' p = ((p' - t) * R^-1) / scale; Nothing for a singular transform.
        Public Function Inverse() As MathTransform
            Dim d = ArrayData
            Dim det = d(0) * (d(4) * d(8) - d(5) * d(7)) - d(1) * (d(3) * d(8) - d(5) * d(6)) + d(2) * (d(3) * d(7) - d(4) * d(6))
            If det = 0 OrElse d(12) = 0 Then Return Nothing
            Dim inv = New Double(15) {}
            inv(0) = (d(4) * d(8) - d(5) * d(7)) / det
            inv(1) = (d(2) * d(7) - d(1) * d(8)) / det
            inv(2) = (d(1) * d(5) - d(2) * d(4)) / det
            inv(3) = (d(5) * d(6) - d(3) * d(8)) / det
            inv(4) = (d(0) * d(8) - d(2) * d(6)) / det
            inv(5) = (d(2) * d(3) - d(0) * d(5)) / det
            inv(6) = (d(3) * d(7) - d(4) * d(6)) / det
            inv(7) = (d(1) * d(6) - d(0) * d(7)) / det
            inv(8) = (d(0) * d(4) - d(1) * d(3)) / det
            inv(12) = 1 / d(12)
            For j = 0 To 2
                inv(9 + j) = -inv(12) * (d(9) * inv(j) + d(10) * inv(3 + j) + d(11) * inv(6 + j))
            Next
            Return New MathTransform(inv)
        End Function
    End Class

End Namespace
