' Stand-in for SolidWorks documents and what they hold (SolidWorks.Interop.sldworks).
Option Strict Off

Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    Public Class ModelDoc2
        Public PathName As String = ""
        Public OpenedReadOnly As Boolean
        Public LengthUnit As Integer
        ' Document settings by swUserPreferenceIntegerValue_e number; an unset one reads 0.
        Public ReadOnly UserPreferences As New Dictionary(Of Integer, Integer)
        Public SelectionManager As New SelectionMgr()
        Public ReadOnly Features As New List(Of Feature)
        Public ReadOnly Configurations As New List(Of Configuration)
        Public ActiveConfiguration As Configuration
        Public ReadOnly Annotations As New List(Of Annotation)
        Public ReadOnly SelectionSets As New List(Of SelectionSet)
        Public EquationManager As New EquationMgr()
        Public ActiveView As New ModelView()
        ' Named views: the direction each one looks from.
        Public ReadOnly NamedViews As New Dictionary(Of String, Double())
        ' Mass data: GetMassProperties gives mass as Volume * Density.
        Public Volume As Double
        Public SurfaceArea As Double
        Public Density As Double = 1000
        Public CenterOfMass As Double() = {0, 0, 0}
        Public ReadOnly Extension As ModelDocExtension
        Friend ReadOnly Properties As New CustomPropertyManager()

        Private Shared ReadOnly StandardViews As New Dictionary(Of String, Double()) From {
            {"*Front", {0, 0, 1}}, {"*Back", {0, 0, -1}}, {"*Right", {1, 0, 0}},
            {"*Left", {-1, 0, 0}}, {"*Top", {0, 1, 0}}, {"*Bottom", {0, -1, 0}}}

        Public Sub New()
            Extension = New ModelDocExtension(Me)
        End Sub

        Public Shadows Function [GetType]() As Integer
            If TypeOf Me Is PartDoc Then Return swDocumentTypes_e.swDocPART
            If TypeOf Me Is AssemblyDoc Then Return swDocumentTypes_e.swDocASSEMBLY
            If TypeOf Me Is DrawingDoc Then Return swDocumentTypes_e.swDocDRAWING
            Return swDocumentTypes_e.swDocNONE
        End Function

        Public Function GetPathName() As String
            Return If(PathName, "")
        End Function

        Public Function FirstFeature() As Feature
            Return Feature.Chain(Features)
        End Function

        Public Function GetActiveConfiguration() As Configuration
            Return If(ActiveConfiguration, Configurations.FirstOrDefault())
        End Function

        Public Function GetEquationMgr() As EquationMgr
            Return EquationManager
        End Function

        Public Function IsOpenedReadOnly() As Boolean
            Return OpenedReadOnly
        End Function

        ' As the host: a never-saved document cannot become read-only, and write access needs a file writable on disk.
        Public Function SetReadOnlyState(SetReadOnly As Boolean) As Boolean
            If SetReadOnly AndAlso GetPathName() = "" Then Return False
            If Not SetReadOnly AndAlso OpenedReadOnly Then
                If Not File.Exists(PathName) OrElse (File.GetAttributes(PathName) And FileAttributes.ReadOnly) <> 0 Then Return False
            End If
            OpenedReadOnly = SetReadOnly
            Return True
        End Function

        ''' <summary>
        ''' Options is ignored here, and Warnings always comes back 0. In SolidWorks, Options
        ''' carries swSaveAsOptions_e flags, such as a silent save or also saving referenced
        ''' documents.
        ''' </summary>
        Public Function Save3(Options As Integer, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
            Warnings = 0
            Errors = WriteTo(GetPathName())
            Return Errors = 0
        End Function

        ' Writes the stand-in's own plain-text form of the document; gives a swFileSaveError_e value, 0 when written.
        Friend Function WriteTo(target As String) As Integer
            If String.IsNullOrEmpty(target) Then Return swFileSaveError_e.swFileNameEmpty
            If OpenedReadOnly AndAlso String.Equals(target, PathName, StringComparison.OrdinalIgnoreCase) Then
                Return swFileSaveError_e.swReadOnlySaveError
            End If
            Try
                File.WriteAllText(target, "SolidWorks stand-in document" & vbLf & "Type=" & [GetType]() & vbLf)
                Return 0
            Catch ex As UnauthorizedAccessException
                Return swFileSaveError_e.swReadOnlySaveError
            Catch ex As Exception
                Return swFileSaveError_e.swGenericSaveError
            End Try
        End Function

        Public Function ClearSelection2(All As Boolean) As Boolean
            SelectionManager.Clear()
            Return True
        End Function

        ' "*Normal To" looks along the normal of the selected face; other names are named or standard views.
        Public Sub ShowNamedView2(VName As String, ViewId As Integer)
            ' ViewId is ignored, so only VName picks the view, and an empty name changes nothing.
            ' In SolidWorks, ShowNamedView2 takes a swStandardViews_e id in ViewId when the name
            ' is empty, and -1 there to go by the name.
            Dim dir As Double() = Nothing
            If VName = "*Normal To" Then
                Dim sel As Object = SelectionManager.GetSelectedObject6(1, -1)
                If TypeOf sel Is Face2 Then dir = CType(sel.Normal, Double())
            ElseIf Not NamedViews.TryGetValue(VName, dir) Then
                StandardViews.TryGetValue(VName, dir)
            End If
            If dir IsNot Nothing Then ActiveView.Direction = CType(dir.Clone(), Double())
        End Sub

        Public Sub NameView(VName As String)
            NamedViews(VName) = CType(ActiveView.Direction.Clone(), Double())
        End Sub
    End Class

    Public Class PartDoc
        Inherits ModelDoc2
        Public ReadOnly SolidBodies As New List(Of Body2)
        Public ReadOnly SheetBodies As New List(Of Body2)
        Public ReadOnly HiddenBodies As New List(Of Body2)

        Public Function GetBodies2(BodyType As Integer, BVisibleOnly As Boolean) As Object
            Dim all As New List(Of Body2)
            If BodyType = swBodyType_e.swSolidBody OrElse BodyType = swBodyType_e.swAllBodies Then all.AddRange(SolidBodies)
            If BodyType = swBodyType_e.swSheetBody OrElse BodyType = swBodyType_e.swAllBodies Then all.AddRange(SheetBodies)
            Dim res = all.Where(Function(b) Not (BVisibleOnly AndAlso HiddenBodies.Contains(b))).Cast(Of Object)().ToArray()
            Return If(res.Length = 0, Nothing, res)
        End Function
    End Class

    Public Class AssemblyDoc
        Inherits ModelDoc2
        Public ReadOnly Components As New List(Of Component2)

        ' Lightweight components here and in sub-assemblies become fully resolved; gives swComponentResolveStatus_e
        ' (0 ok, 3 error when one cannot be resolved).
        Public Function ResolveAllLightWeightComponents(WarnUser As Boolean) As Integer
            Dim status = 0
            For Each c In Components
                If c.Suppression = swComponentSuppressionState_e.swComponentLightweight OrElse
                   c.Suppression = swComponentSuppressionState_e.swComponentFullyLightweight Then
                    If c.SetSuppression2(swComponentSuppressionState_e.swComponentFullyResolved) <> swSuppressionError_e.swSuppressionChangeOk Then status = 3
                End If
                If TypeOf c.ModelDoc Is AssemblyDoc AndAlso CType(c.ModelDoc, AssemblyDoc).ResolveAllLightWeightComponents(WarnUser) <> 0 Then status = 3
            Next
            Return status
        End Function
    End Class

    Public Class ModelDocExtension
        Private ReadOnly model As ModelDoc2
        Private ReadOnly persisted As New List(Of Object)

        Friend Sub New(model As ModelDoc2)
            Me.model = model
        End Sub

        ' The custom property set of a configuration, or of the document itself for "".
        Public Function Item(configName As String) As CustomPropertyManager
            Dim mgr As CustomPropertyManager = model.Properties
            If Not String.IsNullOrEmpty(configName) Then
                Dim cfg = model.Configurations.Find(Function(c) c.Name = configName)
                If cfg Is Nothing Then Return Nothing
                mgr = cfg.CustomPropertyManager
            End If
            mgr.Model = model
            mgr.ConfigName = configName
            Return mgr
        End Function

        ''' <summary>
        ''' UserPreferenceOption is ignored, so one stored number answers for every option. In
        ''' SolidWorks, some document settings read differently per swUserPreferenceOption_e, for
        ''' instance per dimension type.
        ''' </summary>
        Public Function GetUserPreferenceInteger(UserPreferenceValue As Integer, UserPreferenceOption As Integer) As Integer
            Dim v As Integer
            model.UserPreferences.TryGetValue(UserPreferenceValue, v)
            Return v
        End Function

        ' The host's first six positions: centre of mass x, y, z, volume, surface area, mass (moments are not kept).
        Public Function GetMassProperties(Accuracy As Integer, ByRef Status As Integer) As Object
            Status = 0
            Dim c = model.CenterOfMass
            Return New Double() {c(0), c(1), c(2), model.Volume, model.SurfaceArea, model.Volume * model.Density}
        End Function

        Public Function GetAnnotations() As Object
            If model.Annotations.Count = 0 Then Return Nothing
            Return model.Annotations.Cast(Of Object)().ToArray()
        End Function

        ' Native extensions by document type; exports write the stand-in's file too.
        Private Shared ReadOnly Native As String() = {"", ".SLDPRT", ".SLDASM", ".SLDDRW"}
        Private Shared ReadOnly Exports3D As String() = {".STEP", ".STP", ".IGS", ".IGES", ".STL", ".X_T"}
        Private Shared ReadOnly Exports2D As String() = {".DXF", ".DWG"}

        ''' <summary>
        ''' Version and ExportData are ignored, so no export setting changes what is written. In
        ''' SolidWorks, ExportData carries format settings, such as which drawing sheets go into a
        ''' PDF.
        ''' </summary>
        Public Function SaveAs(Name As String, Version As Integer, Options As Integer, ExportData As Object,
                               ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
            Warnings = 0
            Dim docType = model.GetType()
            Dim ext = Path.GetExtension(If(Name, "")).ToUpperInvariant()
            Dim isDrawing = docType = swDocumentTypes_e.swDocDRAWING
            If String.IsNullOrEmpty(Name) Then
                Errors = swFileSaveError_e.swFileNameEmpty
            ElseIf ext = Native(docType) OrElse ext = ".PDF" Then
                Errors = model.WriteTo(Name)
            ElseIf Exports3D.Contains(ext) OrElse Exports2D.Contains(ext) Then
                Errors = If(isDrawing = Exports2D.Contains(ext), model.WriteTo(Name), swFileSaveError_e.swFileSaveFormatNotAvailable)
            Else
                Errors = swFileSaveError_e.swFileSaveAsInvalidFileExtension
            End If
            ' A plain Save As moves the document to its new file; a copy or an export leaves it where it was.
            If Errors = 0 AndAlso ext = Native(docType) AndAlso (Options And swSaveAsOptions_e.swSaveAsOptions_Copy) = 0 Then
                model.PathName = Name
            End If
            Return Errors = 0
        End Function

        Public Function GetPackAndGo() As PackAndGo
            Return New PackAndGo(model)
        End Function

        Public Function SavePackAndGo(pag As PackAndGo) As swPackAndGoSaveStatus_e()
            Return pag.Save()
        End Function

        ' Status 1 when a set is made of the current selection, 0 (and Nothing) when nothing is selected.
        Public Function SaveSelection(ByRef Status As Integer) As SelectionSet
            Dim sel = model.SelectionManager
            Dim n = sel.GetSelectedObjectCount2(-1)
            Status = If(n = 0, 0, 1)
            If n = 0 Then Return Nothing
            Dim s As New SelectionSet()
            For i = 1 To n
                s.Items.Add(New SelectionSetItem(sel.GetSelectedObject6(i, -1)))
                s.Types.Add(sel.GetSelectedObjectType3(i, -1))
            Next
            model.SelectionSets.Add(s)
            Return s
        End Function

        ' One id per object of this document, so two handles of the same object give equal arrays.
        Public Function GetPersistReference3(DispObj As Object) As Object
            ' These ids live only in this object's in-memory list, so they mean nothing once the
            ' document object is gone. SolidWorks persistent references stay valid after the
            ' document is saved and reopened.
            If DispObj Is Nothing Then Return Nothing
            Dim i = persisted.FindIndex(Function(o) o Is DispObj)
            If i < 0 Then
                persisted.Add(DispObj)
                i = persisted.Count - 1
            End If
            Return BitConverter.GetBytes(i + 1)
        End Function

        ' swObjectEquality: 0 not same, 1 same, 2 unsupported.
        Public Function IsSamePersistentID(PersistentID1 As Object, PersistentID2 As Object) As Integer
            Dim a = TryCast(PersistentID1, Byte()), b = TryCast(PersistentID2, Byte())
            If a Is Nothing OrElse b Is Nothing Then Return 2
            Return If(a.SequenceEqual(b), 1, 0)
        End Function

        ' Finds a drawing view (DRAWINGVIEW), a component (COMPONENT, "Name-1@Assembly") or a feature by name.
        Public Function SelectByID2(Name As String, Type As String, X As Double, Y As Double, Z As Double,
                                    Append As Boolean, Mark As Integer, Callout As Object, SelectOption As Integer) As Boolean
            ' X, Y, Z, Callout and SelectOption are ignored, and every type but DRAWINGVIEW and
            ' COMPONENT is looked up among features by name. SolidWorks also selects by position,
            ' for example a face given an empty name and a point on it.
            Dim found As Object = Nothing
            Select Case Type
                Case "DRAWINGVIEW"
                    If TypeOf model Is DrawingDoc Then
                        For Each sheetViews As Object In CObj(model).GetViews()
                            For Each v As Object In sheetViews
                                If found Is Nothing AndAlso v.Name = Name Then found = v
                            Next
                        Next
                    End If
                Case "COMPONENT"
                    If TypeOf model Is AssemblyDoc Then
                        found = CType(model, AssemblyDoc).Components.Find(Function(c) c.Name2 = Name.Split("@"c)(0))
                    End If
                Case Else
                    For Each f In model.Features
                        If found Is Nothing Then found = If(f.Name = Name, f, f.SubFeatures.Find(Function(s) s.Name = Name))
                    Next
            End Select
            Return found IsNot Nothing AndAlso model.SelectionManager.AddSelection(found, Append, Mark)
        End Function
    End Class

    Public Class Configuration
        Public Name As String
        ' Display state names; the first is the active one, as GetDisplayStates gives them.
        Public ReadOnly DisplayStates As New List(Of String)
        Public ReadOnly Property CustomPropertyManager As New CustomPropertyManager()

        Public Function GetDisplayStates() As Object
            Return If(DisplayStates.Count = 0, Nothing, DisplayStates.ToArray())
        End Function

        Public Function ApplyDisplayState(DisplayStateName As String) As Boolean
            If Not DisplayStates.Remove(DisplayStateName) Then Return False
            DisplayStates.Insert(0, DisplayStateName)
            Return True
        End Function

        Public Function RenameDisplayState(OldDisplayStateName As String, NewDisplayStateName As String) As Boolean
            Dim i = DisplayStates.IndexOf(OldDisplayStateName)
            If i < 0 OrElse String.IsNullOrEmpty(NewDisplayStateName) OrElse
               (NewDisplayStateName <> OldDisplayStateName AndAlso DisplayStates.Contains(NewDisplayStateName)) Then Return False
            DisplayStates(i) = NewDisplayStateName
            Return True
        End Function

        ' The active display state cannot be deleted.
        Public Function DeleteDisplayState(DisplayStateName As String) As Boolean
            Dim i = DisplayStates.IndexOf(DisplayStateName)
            If i <= 0 Then Return False
            DisplayStates.RemoveAt(i)
            Return True
        End Function
    End Class

    Public Class CustomPropertyManager
        Friend Model As ModelDoc2
        Friend ConfigName As String
        Private ReadOnly names As New List(Of String)
        Private ReadOnly types As New List(Of Integer)
        Private ReadOnly values As New List(Of String)

        Private Function IndexOf(name As String) As Integer
            Return names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' OverwriteExisting (swCustomPropertyAddOption_e): 0 only if new, 1 delete and add, 2 replace the value.
        ' Result (swCustomInfoAddResult_e): 0 added or changed, 1 failed, 2 or 3 the value does not fit the existing
        ' or the given type.
        Public Function Add3(FieldName As String, FieldType As Integer, FieldValue As String, OverwriteExisting As Integer) As Integer
            If String.IsNullOrEmpty(FieldName) Then Return 1
            FieldValue = If(FieldValue, "")
            Dim i = IndexOf(FieldName)
            If i >= 0 AndAlso OverwriteExisting = 0 Then Return 1
            Dim replace = i >= 0 AndAlso OverwriteExisting = 2
            Dim t = If(replace, types(i), FieldType)
            If (t = swCustomInfoType_e.swCustomInfoNumber OrElse t = swCustomInfoType_e.swCustomInfoDouble) AndAlso
               Not Double.TryParse(FieldValue, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) Then Return If(replace, 2, 3)
            If replace Then
                values(i) = FieldValue
                Return 0
            End If
            If i >= 0 Then
                names.RemoveAt(i) : types.RemoveAt(i) : values.RemoveAt(i)
            End If
            names.Add(FieldName) : types.Add(FieldType) : values.Add(FieldValue)
            Return 0
        End Function

        ' Result (swCustomInfoGetResult_e): 0 cached value, 1 not present, 2 resolved value.
        Public Function Get5(FieldName As String, UseCached As Boolean, ByRef ValOut As String,
                             ByRef ResolvedValOut As String, ByRef WasResolved As Boolean) As Integer
            Dim i = IndexOf(FieldName)
            If i < 0 Then
                ValOut = "" : ResolvedValOut = "" : WasResolved = False
                Return swCustomInfoGetResult_e.swCustomInfoGetResult_NotPresent
            End If
            ValOut = values(i)
            ResolvedValOut = Resolve(values(i), 0)
            WasResolved = Not UseCached
            Return If(UseCached, 0, 2)
        End Function

        ' Result (swCustomInfoDeleteResult_e): 0 deleted, 1 not present.
        Public Function Delete2(FieldName As String) As Integer
            Dim i = IndexOf(FieldName)
            If i < 0 Then Return 1
            names.RemoveAt(i) : types.RemoveAt(i) : values.RemoveAt(i)
            Return 0
        End Function

        ' Parallel arrays of names, types, values and resolved values; all Nothing when there is no property.
        Public Function GetAll2(ByRef PropNames As Object, ByRef PropTypes As Object,
                                ByRef PropValues As Object, ByRef ResolvedPropValues As Object) As Integer
            If names.Count = 0 Then
                PropNames = Nothing : PropTypes = Nothing : PropValues = Nothing : ResolvedPropValues = Nothing
                Return 0
            End If
            PropNames = names.ToArray()
            PropTypes = types.ToArray()
            PropValues = values.ToArray()
            ResolvedPropValues = values.Select(Function(v) Resolve(v, 0)).ToArray()
            Return names.Count
        End Function

        ' Links as the host evaluates them: $PRP:"name" gives that property (of this set, else of the document),
        ' "SW-File Name" and "SW-Configuration Name" (optionally with @file) the document's file name and the configuration.
        Private Function Resolve(text As String, depth As Integer) As String
            ' Only these two SW- names are replaced; any other SW- link is left as written.
            ' SolidWorks also evaluates other linked names, such as SW-Mass.
            Return Regex.Replace(text, "\$PRP:""([^""]*)""|""(SW-[^""@]*)(@[^""]*)?""",
                Function(m As Match) As String
                    If m.Groups(1).Success Then Return Lookup(m.Groups(1).Value, depth)
                    Select Case m.Groups(2).Value.ToUpperInvariant()
                        Case "SW-FILE NAME" : Return Path.GetFileNameWithoutExtension(If(Model?.GetPathName(), ""))
                        Case "SW-CONFIGURATION NAME" : Return If(ConfigName, "")
                    End Select
                    Return m.Value
                End Function)
        End Function

        Private Function Lookup(name As String, depth As Integer) As String
            Dim i = IndexOf(name)
            If i >= 0 AndAlso depth < 8 Then Return Resolve(values(i), depth + 1)
            If Not String.IsNullOrEmpty(ConfigName) AndAlso Model IsNot Nothing Then Return Model.Properties.Lookup(name, depth + 1)
            Return ""
        End Function
    End Class

    Public Class EquationMgr
        Private ReadOnly eqns As New List(Of String)
        Private ReadOnly values As New List(Of Double)

        Public Function GetCount() As Integer
            Return eqns.Count
        End Function

        ' Index -1 appends. Gives the new equation's index, or -1 when the text is not "name" = expression, the name is
        ' taken or the index is past the end.
        Public Function Add2(Index As Integer, Equation As String, Solve As Boolean) As Integer
            Dim name = LeftName(Equation)
            If name Is Nothing OrElse Index > eqns.Count OrElse
               eqns.Any(Function(e) String.Equals(LeftName(e), name, StringComparison.OrdinalIgnoreCase)) Then Return -1
            If Index < 0 Then Index = eqns.Count
            eqns.Insert(Index, Equation)
            values.Insert(Index, Double.NaN)
            If Solve Then EvaluateAll()
            Return Index
        End Function

        ' 0 when deleted, -1 for an index out of range.
        Public Function Delete(Index As Integer) As Integer
            If Index < 0 OrElse Index >= eqns.Count Then Return -1
            eqns.RemoveAt(Index)
            values.RemoveAt(Index)
            Return 0
        End Function

        ' "" past the last index; setting an index out of range, or text that is no equation, changes nothing.
        Default Public Property Equation(Index As Integer) As String
            Get
                Return If(Index >= 0 AndAlso Index < eqns.Count, eqns(Index), "")
            End Get
            Set(value As String)
                If Index < 0 OrElse Index >= eqns.Count OrElse LeftName(value) Is Nothing Then Exit Property
                eqns(Index) = value
                values(Index) = Double.NaN
            End Set
        End Property

        ' NaN until evaluated, or when the expression cannot be evaluated.
        Public ReadOnly Property Value(Index As Integer) As Double
            Get
                Return If(Index >= 0 AndAlso Index < values.Count, values(Index), Double.NaN)
            End Get
        End Property

        ' Solves every equation, arithmetic over numbers and other equations' "names"; the host gives -1 whatever happens.
        Public Function EvaluateAll() As Integer
            For i = 0 To values.Count - 1
                values(i) = Double.NaN
            Next
            Dim changed = True
            While changed
                changed = False
                For i = 0 To eqns.Count - 1
                    If Double.IsNaN(values(i)) Then
                        values(i) = Evaluate(eqns(i))
                        changed = changed OrElse Not Double.IsNaN(values(i))
                    End If
                Next
            End While
            Return -1
        End Function

        Private Function Evaluate(eqn As String) As Double
            Try
                ' The right-hand side goes through DataTable.Compute, so only its expression
                ' syntax works. Functions and units that SolidWorks equations accept, such as
                ' sin() or a value written as 10mm, fail here and give NaN.
                Dim expr = Regex.Replace(eqn.Substring(eqn.IndexOf("="c) + 1), """([^""]*)""",
                    Function(m As Match) As String
                        Dim i = eqns.FindIndex(Function(e) String.Equals(LeftName(e), m.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
                        If i < 0 OrElse Double.IsNaN(values(i)) Then Throw New InvalidOperationException()
                        Return "(" & values(i).ToString("R", CultureInfo.InvariantCulture) & ")"
                    End Function)
                Return Convert.ToDouble(New DataTable().Compute(expr, ""), CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return Double.NaN
            End Try
        End Function

        Private Shared Function LeftName(eqn As String) As String
            Dim p = If(eqn, "").IndexOf("="c)
            If p <= 0 Then Return Nothing
            Dim name = eqn.Substring(0, p).Trim().Trim(""""c)
            Return If(name = "", Nothing, name)
        End Function
    End Class

    Public Class SelectionMgr
        Private ReadOnly items As New List(Of Object)
        Private ReadOnly marks As New List(Of Integer)

        ' Records a selection (replacing the current one unless append); every Select of every class comes here.
        Public Function AddSelection(obj As Object, append As Boolean, Optional mark As Integer = 0) As Boolean
            If obj Is Nothing Then Return False
            If Not append Then Clear()
            If Not IsSelected(obj) Then
                items.Add(obj)
                marks.Add(mark)
            End If
            Return True
        End Function

        Friend Sub Clear()
            items.Clear()
            marks.Clear()
        End Sub

        Friend Function IsSelected(obj As Object) As Boolean
            Return items.Any(Function(o) o Is obj)
        End Function

        ' Mark -1 counts every mark.
        Private Function Marked(mark As Integer) As List(Of Object)
            Return items.Where(Function(o, i) mark = -1 OrElse marks(i) = mark).ToList()
        End Function

        Public Function GetSelectedObjectCount2(Mark As Integer) As Integer
            Return Marked(Mark).Count
        End Function

        ' Index is 1-based, as in the host.
        Public Function GetSelectedObject6(Index As Integer, Mark As Integer) As Object
            Dim sel = Marked(Mark)
            Return If(Index >= 1 AndAlso Index <= sel.Count, sel(Index - 1), Nothing)
        End Function

        ' The swSelectType_e value of the object's class (0, swSelNOTHING, when none fits).
        Public Function GetSelectedObjectType3(Index As Integer, Mark As Integer) As Integer
            Dim obj = GetSelectedObject6(Index, Mark)
            If TypeOf obj Is Face2 Then Return swSelectType_e.swSelFACES
            If TypeOf obj Is Edge Then Return swSelectType_e.swSelEDGES
            If TypeOf obj Is Vertex Then Return swSelectType_e.swSelVERTICES
            If TypeOf obj Is Component2 Then Return swSelectType_e.swSelCOMPONENTS
            If TypeOf obj Is View Then Return swSelectType_e.swSelDRAWINGVIEWS
            If TypeOf obj Is Note Then Return swSelectType_e.swSelNOTES
            If TypeOf obj Is Sketch Then Return swSelectType_e.swSelSKETCHES
            If TypeOf obj Is SketchSegment Then Return swSelectType_e.swSelSKETCHSEGS
            If TypeOf obj Is SketchPoint Then Return swSelectType_e.swSelSKETCHPOINTS
            If TypeOf obj Is Body2 Then Return 76 ' swSelSOLIDBODIES
            If TypeOf obj Is Feature Then
                Select Case CType(obj, Feature).TypeName
                    Case "RefPlane" : Return swSelectType_e.swSelDATUMPLANES
                    Case "ProfileFeature" : Return swSelectType_e.swSelSKETCHES
                    Case Else : Return swSelectType_e.swSelBODYFEATURES
                End Select
            End If
            Return 0
        End Function

        Public Function CreateSelectData() As SelectData
            Return New SelectData()
        End Function
    End Class

    Public Class SelectData
        Public Mark As Integer
        Public View As View
    End Class

    Public Class SelectionSet
        Friend ReadOnly Items As New List(Of SelectionSetItem)
        Friend ReadOnly Types As New List(Of Integer)

        Public Function GetSelectionSetItems() As Object()
            Return Items.Cast(Of Object)().ToArray()
        End Function

        Public Function GetSelectionSetItemTypes() As Integer()
            Return Types.ToArray()
        End Function
    End Class

    Public Class SelectionSetItem
        Private ReadOnly item As Object

        Friend Sub New(item As Object)
            Me.item = item
        End Sub

        Public Function GetCorrespondingItem() As Object
            Return item
        End Function
    End Class

    Public Class ModelView
        Public EnableGraphicsUpdate As Boolean = True
        ' The direction the view looks from (towards the viewer), front by default.
        Public Direction As Double() = {0, 0, 1}
    End Class

    Public Class PackAndGo
        Public AddPrefix As String = ""
        Public AddSuffix As String = ""
        Public IncludeDrawings As Boolean
        Private ReadOnly model As ModelDoc2
        Private saveFolder As String
        Private saveFlat As Boolean

        Friend Sub New(model As ModelDoc2)
            Me.model = model
        End Sub

        Public Function SetSaveToName(Flatten As Boolean, Folder As String) As Boolean
            If String.IsNullOrEmpty(Folder) Then Return False
            saveFlat = Flatten
            saveFolder = Folder
            Return True
        End Function

        Public Function GetDocumentNames(ByRef Names As Object) As Boolean
            Dim docs = Documents()
            Names = docs.Select(Function(d) d.Key).ToArray()
            Return docs.Count > 0
        End Function

        ' Status: per file, swPackAndGoSaveStatus_FileAlreadyExist where the target exists, else Succeed.
        Public Function GetDocumentSaveToNames(ByRef Names As Object, ByRef Status As Object) As Boolean
            If saveFolder Is Nothing Then Return False
            Dim targets = Documents().Select(Function(d) Target(d.Key)).ToArray()
            Names = targets
            Status = targets.Select(Function(t) If(File.Exists(t), 2, 0)).ToArray()
            Return targets.Length > 0
        End Function

        ' The model, then each document its components reference (depth first, once per path ignoring case), then on
        ' request each one's drawing: a .slddrw file of the same name in the same folder.
        Private Function Documents() As List(Of KeyValuePair(Of String, ModelDoc2))
            Dim docs As New List(Of KeyValuePair(Of String, ModelDoc2))
            Collect(model, docs)
            If IncludeDrawings Then
                For Each d In docs.ToArray()
                    Dim dir = Path.GetDirectoryName(d.Key)
                    If Not Directory.Exists(dir) Then Continue For
                    Dim drw = Directory.GetFiles(dir).FirstOrDefault(Function(f) Path.GetExtension(f).ToUpperInvariant() = ".SLDDRW" AndAlso
                        String.Equals(Path.GetFileNameWithoutExtension(f), Path.GetFileNameWithoutExtension(d.Key), StringComparison.OrdinalIgnoreCase))
                    If drw IsNot Nothing AndAlso Not docs.Any(Function(x) String.Equals(x.Key, drw, StringComparison.OrdinalIgnoreCase)) Then
                        docs.Add(New KeyValuePair(Of String, ModelDoc2)(drw, Nothing))
                    End If
                Next
            End If
            Return docs
        End Function

        Private Sub Collect(doc As ModelDoc2, docs As List(Of KeyValuePair(Of String, ModelDoc2)))
            Dim p = doc.GetPathName()
            If p = "" OrElse docs.Any(Function(x) String.Equals(x.Key, p, StringComparison.OrdinalIgnoreCase)) Then Return
            docs.Add(New KeyValuePair(Of String, ModelDoc2)(p, doc))
            If TypeOf doc Is AssemblyDoc Then
                For Each c In CType(doc, AssemblyDoc).Components
                    If c.ModelDoc IsNot Nothing Then Collect(c.ModelDoc, docs)
                Next
            End If
        End Sub

        ' Flattened into the folder, or keeping each file's place below the model's folder.
        Private Function Target(source As String) As String
            Dim dir = saveFolder
            Dim top = Path.GetDirectoryName(model.GetPathName())
            Dim own = Path.GetDirectoryName(source)
            If Not saveFlat AndAlso own.StartsWith(top, StringComparison.OrdinalIgnoreCase) Then
                dir = Path.Combine(saveFolder, own.Substring(top.Length).TrimStart(Path.DirectorySeparatorChar, "\"c))
            End If
            Return Path.Combine(dir, AddPrefix & Path.GetFileNameWithoutExtension(source) & AddSuffix & Path.GetExtension(source))
        End Function

        ' Documents are written from memory, drawings copied; an existing target file is left alone.
        Friend Function Save() As swPackAndGoSaveStatus_e()
            If String.IsNullOrEmpty(saveFolder) Then Return {swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_SaveToEmpty}
            Dim docs = Documents()
            If docs.Count = 0 Then Return {swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_UserInputNotCorrect}
            Dim statuses As New List(Of swPackAndGoSaveStatus_e)
            For Each d In docs
                Dim t = Target(d.Key)
                Dim status = swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_Succeed
                If File.Exists(t) Then
                    status = swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_FileAlreadyExist
                Else
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(t))
                        If d.Value Is Nothing Then
                            File.Copy(d.Key, t)
                        ElseIf d.Value.WriteTo(t) <> 0 Then
                            status = swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_SaveError
                        End If
                    Catch ex As Exception
                        status = swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_SaveError
                    End Try
                End If
                statuses.Add(status)
            Next
            Return statuses.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Empty here, and SaveAs ignores ExportData anyway. In SolidWorks, this object holds PDF
    ''' export settings, such as the sheets chosen with SetSheets.
    ''' </summary>
    Public Class ExportPdfData
    End Class

    Public Class Component2
        Public Model As ModelDoc2             ' the document holding this instance
        Public ModelDoc As ModelDoc2          ' the document it references
        Public Transform2 As MathTransform
        Public ReferencedConfiguration As String = ""
        Public Box As Double()                ' assembly space: minimum corner, then maximum corner
        Public Suppression As Integer = swComponentSuppressionState_e.swComponentFullyResolved
        ' What GetCorresponding gives for an object of the referenced document.
        Public ReadOnly Corresponding As New Dictionary(Of Object, Object)
        Private fullName As String

        Public Sub New(Optional name As String = Nothing)
            fullName = name
        End Sub

        ' Renaming keeps the parent path and the instance number: "Sub-1/Old-2" set to "New" reads "Sub-1/New-2". In a
        ' document the component must be selected first, as the host asks; "/" and "@" are refused.
        Public Property Name2 As String
            Get
                Return fullName
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.IndexOfAny({"/"c, "@"c}) >= 0 Then Exit Property
                If Model IsNot Nothing AndAlso Not Model.SelectionManager.IsSelected(Me) Then Exit Property
                If String.IsNullOrEmpty(fullName) Then
                    fullName = value
                    Exit Property
                End If
                Dim parent = fullName.LastIndexOf("/"c), dash = fullName.LastIndexOf("-"c)
                Dim instance = If(dash > parent AndAlso Integer.TryParse(fullName.Substring(dash + 1), Nothing), fullName.Substring(dash), "")
                fullName = fullName.Substring(0, parent + 1) & value & instance
            End Set
        End Property

        Public Function GetPathName() As String
            Return If(ModelDoc?.GetPathName(), "")
        End Function

        ' As the host: Nothing while the component is suppressed or lightweight.
        Public Function GetModelDoc() As ModelDoc2
            Dim loaded = Suppression = swComponentSuppressionState_e.swComponentFullyResolved OrElse
                         Suppression = swComponentSuppressionState_e.swComponentResolved
            Return If(loaded, ModelDoc, Nothing)
        End Function

        Public Function GetSuppression() As Integer
            Return Suppression
        End Function

        Public Function IsSuppressed() As Boolean
            Return Suppression = swComponentSuppressionState_e.swComponentSuppressed
        End Function

        ' swSuppressionError_e: 1 bad state, 2 changed, 3 failed (resolving needs the referenced document).
        Public Function SetSuppression2(State As Integer) As Integer
            If State < 0 OrElse State > 4 Then Return 1
            If (State = swComponentSuppressionState_e.swComponentFullyResolved OrElse
                State = swComponentSuppressionState_e.swComponentResolved) AndAlso ModelDoc Is Nothing Then Return 3
            Suppression = State
            Return swSuppressionError_e.swSuppressionChangeOk
        End Function

        Public Function FirstFeature() As Feature
            Return If(ModelDoc Is Nothing, Nothing, Feature.Chain(ModelDoc.Features))
        End Function

        Public Function GetBox(IncludeRefGeometry As Boolean, IncludeSketches As Boolean) As Object
            Return Box
        End Function

        Public Function GetCorresponding(Obj As Object) As Object
            Dim res As Object = Nothing
            If Obj IsNot Nothing Then Corresponding.TryGetValue(Obj, res)
            Return res
        End Function

        Public Function [Select](AppendFlag As Boolean) As Boolean
            Return Model IsNot Nothing AndAlso Model.SelectionManager.AddSelection(Me, AppendFlag)
        End Function

        Public Function Select4(Append As Boolean, Data As SelectData, ShowPopup As Boolean) As Boolean
            Return Model IsNot Nothing AndAlso Model.SelectionManager.AddSelection(Me, Append, If(Data Is Nothing, 0, Data.Mark))
        End Function
    End Class

    Public Class Feature
        Inherits Entity
        Public Name As String
        Public TypeName As String
        Public TypeName2 As String            ' GetTypeName2 gives TypeName when this is Nothing
        Public SpecificFeature As Object
        Public ReadOnly SubFeatures As New List(Of Feature)
        Public ReadOnly Property CustomPropertyManager As New CustomPropertyManager()
        Private siblings As List(Of Feature)

        ' Links each feature of a list to the list, so that GetNext... walks it; gives the first.
        Friend Shared Function Chain(list As List(Of Feature)) As Feature
            For Each f In list
                f.siblings = list
            Next
            Return list.FirstOrDefault()
        End Function

        Public Function GetTypeName() As String
            Return TypeName
        End Function

        Public Function GetTypeName2() As String
            Return If(TypeName2, TypeName)
        End Function

        Public Function GetSpecificFeature2() As Object
            Return SpecificFeature
        End Function

        Public Function GetFirstSubFeature() As Feature
            Return Chain(SubFeatures)
        End Function

        Public Function GetNextFeature() As Feature
            If siblings Is Nothing Then Return Nothing
            Dim i = siblings.IndexOf(Me)
            Return If(i >= 0 AndAlso i + 1 < siblings.Count, siblings(i + 1), Nothing)
        End Function

        Public Function GetNextSubFeature() As Feature
            Return GetNextFeature()
        End Function

        Public Function Select2(Append As Boolean, Mark As Integer) As Boolean
            Return Model IsNot Nothing AndAlso Model.SelectionManager.AddSelection(Me, Append, Mark)
        End Function
    End Class

    Public Class BodyFolder
        Public ReadOnly Bodies As New List(Of Body2)

        Public Function GetBodies() As Object
            Return If(Bodies.Count = 0, Nothing, Bodies.Cast(Of Object)().ToArray())
        End Function
    End Class

    Public Class RefPlane
        Public Transform As MathTransform
    End Class

End Namespace
