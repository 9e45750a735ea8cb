' Stand-in for SolidWorks drawings, annotations and sketches (SolidWorks.Interop.sldworks).
Imports System.Reflection
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    Public Class DrawingDoc
        Inherits ModelDoc2

        Public ReadOnly Sheets As New List(Of Sheet)
        Private currentSheet As Sheet

        Public Function GetCurrentSheet() As Object
            If currentSheet IsNot Nothing AndAlso Sheets.Contains(currentSheet) Then Return currentSheet
            Return Sheets.FirstOrDefault()
        End Function

        Public Function ActivateSheet(name As String) As Boolean
            Dim found = Sheets.FirstOrDefault(Function(s) s.Name = name)
            If found Is Nothing Then Return False
            currentSheet = found
            Return True
        End Function

        ' One Object() per sheet: the sheet's own view first, then the sheet's drawing views.
        Public Function GetViews() As Object
            If Sheets.Count = 0 Then Return Nothing
            Return Sheets.Select(Function(s) CObj(New Object() {s.SheetView}.Concat(s.Views).ToArray())).ToArray()
        End Function

        ' Moves each target view's ModelDimensions into its Annotations; returns those moved, or Nothing.
        Public Function InsertModelAnnotations3(source As Integer, types As Integer, allViews As Boolean, duplicateDims As Boolean, hiddenFeatureDims As Boolean, usePlacementInSketch As Boolean) As Object
            If (types And swInsertAnnotation_e.swInsertDimensionsMarkedForDrawing) = 0 Then Return Nothing
            Dim targets As New List(Of View)
            If allViews Then
                For Each s In Sheets
                    targets.AddRange(s.Views)
                Next
            Else
                For i = 1 To SelectionManager.GetSelectedObjectCount2(-1)
                    Dim v = TryCast(SelectionManager.GetSelectedObject6(i, -1), View)
                    If v IsNot Nothing Then targets.Add(v)
                Next
            End If
            Dim inserted As New List(Of Object)
            For Each v In targets
                For Each d In v.ModelDimensions
                    Dim shown = Sheets.Any(Function(s) s.Views.Any(Function(sv) sv.Annotations.Contains(d)))
                    If v.Annotations.Contains(d) OrElse (shown AndAlso Not duplicateDims) Then Continue For
                    d.Owner = v
                    d.OwnerType = swAnnotationOwner_e.swAnnotationOwner_DrawingView
                    v.Annotations.Add(d)
                    inserted.Add(d)
                Next
            Next
            If inserted.Count = 0 Then Return Nothing
            Return inserted.ToArray()
        End Function
    End Class

    Public Class View
        Public Model As ModelDoc2
        Public Name As String
        Public OrientationName As String
        Public ModelToViewTransform As MathTransform
        Public ReferencedDocument As ModelDoc2
        ' {xmin, ymin, xmax, ymax} on the sheet; moves with Position.
        Public Outline As Double() = {0, 0, 0, 0}
        Public ReadOnly Notes As New List(Of Note)
        Public ReadOnly Annotations As New List(Of Annotation)
        ' The model's dimensions marked for drawing that can show in this view.
        Public ReadOnly ModelDimensions As New List(Of Annotation)
        Public ReadOnly VisibleEntities As New List(Of Entity)
        Friend OwnSheet As Sheet
        Private pos As Double() = {0, 0}
        Private ReadOnly corresponding As New Dictionary(Of Feature, Feature)
        Private Shared ReadOnly cloneMethod As MethodInfo = GetType(Object).GetMethod("MemberwiseClone", BindingFlags.Instance Or BindingFlags.NonPublic)

        Public Property Position As Object
            Get
                Return pos.Clone()
            End Get
            Set(value As Object)
                Dim p = CType(value, Double())
                Dim dx = p(0) - pos(0), dy = p(1) - pos(1)
                Outline = {Outline(0) + dx, Outline(1) + dy, Outline(2) + dx, Outline(3) + dy}
                pos = {p(0), p(1)}
            End Set
        End Property

        ' The sheet view knows its sheet; a drawing view is found among its drawing's sheets.
        Public ReadOnly Property Sheet As Sheet
            Get
                If OwnSheet IsNot Nothing Then Return OwnSheet
                Dim draw = TryCast(Model, DrawingDoc)
                If draw Is Nothing Then Return Nothing
                Return draw.Sheets.FirstOrDefault(Function(s) s.Views.Contains(Me))
            End Get
        End Property

        Public Function GetName2() As String
            Return Name
        End Function

        Public Function GetOutline() As Object
            Return Outline.Clone()
        End Function

        Public Function GetOrientationName() As String
            Return OrientationName
        End Function

        ' Nothing when the view holds no notes.
        Public Function GetNotes() As Object
            If Notes.Count = 0 Then Return Nothing
            Return Notes.Cast(Of Object)().ToArray()
        End Function

        Public Function GetVisibleEntities2(component As Component2, entityType As Integer) As Object
            Dim found = VisibleEntities.Where(Function(e) e.Component Is component AndAlso
                (entityType = swViewEntityType_e.swViewEntityType_Edge AndAlso TypeOf e Is Edge OrElse
                 entityType = swViewEntityType_e.swViewEntityType_Vertex AndAlso TypeOf e Is Vertex OrElse
                 entityType = swViewEntityType_e.swViewEntityType_Face AndAlso TypeOf e Is Face2)).Cast(Of Object)().ToArray()
            If found.Length = 0 Then Return Nothing
            Return found
        End Function

        ' Only an entity visible in this view can be selected through it; it is selected in the drawing.
        Public Function SelectEntity(entity As Object, append As Boolean) As Boolean
            If Model Is Nothing OrElse Not VisibleEntities.Contains(TryCast(entity, Entity)) Then Return False
            Return Model.SelectionManager.AddSelection(entity, append)
        End Function

        ' A feature or sketch of the referenced model gives the drawing's own copy of that feature
        ' (made once per view), so that selecting it selects in the drawing.
        Public Function GetCorresponding(inputObject As Object) As Object
            Dim feat = If(TypeOf inputObject Is Sketch, CType(inputObject, Sketch).Feature, TryCast(inputObject, Feature))
            If feat Is Nothing Then Return Nothing
            If ReferencedDocument IsNot Nothing AndAlso feat.Model IsNot ReferencedDocument AndAlso feat.Component Is Nothing Then Return Nothing
            If Not corresponding.ContainsKey(feat) Then
                Dim copy = CType(cloneMethod.Invoke(feat, Nothing), Feature)
                copy.Model = Model
                corresponding(feat) = copy
            End If
            Return corresponding(feat)
        End Function
    End Class

    Public Class Sheet
        ' The sheet's own view holds the sheet's notes and carries the sheet's name.
        Public ReadOnly SheetView As New View()
        Public ReadOnly Views As New List(Of View)
        Public TemplateSketch As New Sketch()
        Public PaperSize As Integer
        Public Scale1 As Double = 1
        Public Scale2 As Double = 1
        Public FirstAngle As Boolean
        Public Width As Double
        Public Height As Double

        Public Sub New(Optional name As String = "Sheet1")
            Me.Name = name
            SheetView.OwnSheet = Me
        End Sub

        Public Property Name As String
            Get
                Return SheetView.Name
            End Get
            Set(value As String)
                SheetView.Name = value
            End Set
        End Property

        Public Function GetName() As String
            Return Name
        End Function

        Public Function GetViews() As Object
            If Views.Count = 0 Then Return Nothing
            Return Views.Cast(Of Object)().ToArray()
        End Function

        Public Function GetTemplateSketch() As Object
            Return TemplateSketch
        End Function

        ' {paperSize, templateIn, scale1, scale2, firstAngle, width, height, sameCustomProp}
        Public Function GetProperties2() As Object
            Return New Double() {PaperSize, 0, Scale1, Scale2, If(FirstAngle, 1, 0), Width, Height, 0}
        End Function
    End Class

    Public Class Note
        Public Model As ModelDoc2
        Public Text As String
        ' Lower-left corner of the text box on the sheet.
        Public TextPoint As Double() = {0, 0, 0}
        ' A locked note refuses new text.
        Public Locked As Boolean
        Private ReadOnly ann As New Annotation()
        ' Stand-in's font metric: a character is this fraction of the character height wide.
        Const CharWidthRatio As Double = 0.6

        Public Sub New(Optional text As String = "")
            Me.Text = text
            ann.AnnotationType = swAnnotationType_e.swNote
            ann.SpecificAnnotation = Me
        End Sub

        Public Function GetText() As String
            Return Text
        End Function

        Public Function SetText(text As String) As Boolean
            If Locked OrElse text Is Nothing Then Return False
            Me.Text = text
            Return True
        End Function

        Public Function GetAnnotation() As Object
            Return ann
        End Function

        ' {xmin, ymin, zmin, xmax, ymax, zmax}: each line is one character height (points to metres) high.
        Public Function GetExtent() As Object
            Dim lines = Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim h = ann.Format.CharHeightInPts * 0.0254 / 72
            Dim w = lines.Max(Function(l) l.Length) * h * CharWidthRatio
            Return New Double() {TextPoint(0), TextPoint(1), TextPoint(2), TextPoint(0) + w, TextPoint(1) + h * lines.Length, TextPoint(2)}
        End Function
    End Class

    Public Class Annotation
        Public Model As ModelDoc2
        Public AnnotationType As Integer
        Public Owner As Object
        Public OwnerType As Integer
        Public SpecificAnnotation As Object
        Public ReadOnly AttachedEntities As New List(Of Object)
        Public Format As New TextFormat()

        Public Shadows Function [GetType]() As Integer
            Return AnnotationType
        End Function

        Public Function GetSpecificAnnotation() As Object
            Return SpecificAnnotation
        End Function

        Public Function GetAttachedEntities3() As Object
            If AttachedEntities.Count = 0 Then Return Nothing
            Return AttachedEntities.ToArray()
        End Function

        ' Simple notes and dimensions have one text format; the index is not used.
        Public Function GetTextFormat(index As Integer) As Object
            Return Format.Copy()
        End Function

        Public Function SetTextFormat(index As Integer, useDoc As Boolean, textFormat As Object) As Boolean
            If useDoc Then
                Format = New TextFormat()
                Return True
            End If
            Dim f = TryCast(textFormat, TextFormat)
            If f Is Nothing OrElse f.CharHeightInPts <= 0 Then Return False
            Format = f.Copy()
            Return True
        End Function
    End Class

    Public Class TextFormat
        Public CharHeightInPts As Integer = 10

        Friend Function Copy() As TextFormat
            Return CType(MemberwiseClone(), TextFormat)
        End Function
    End Class

    Public Class Sketch
        Public Model As ModelDoc2
        ' The sketch's own feature (a sketch is a feature in the host).
        Public Feature As Feature
        ' The face or plane the sketch lies on.
        Public ReferenceEntity As Entity
        Public ModelToSketchTransform As MathTransform
        Public ReadOnly Segments As New List(Of SketchSegment)

        Public Function GetSketchSegments() As Object
            If Segments.Count = 0 Then Return Nothing
            Return Segments.Cast(Of Object)().ToArray()
        End Function

        Public Function GetReferenceEntity(ByRef entityType As Integer) As Object
            entityType = If(TypeOf ReferenceEntity Is Face2, swSelectType_e.swSelFACES,
                         If(TypeOf ReferenceEntity Is Feature, swSelectType_e.swSelDATUMPLANES, 0))
            Return ReferenceEntity
        End Function
    End Class

    Public Class SketchSegment
        Public Model As ModelDoc2
        ' swSketchSegments_e of a segment that is not a SketchLine; 1 is swSketchARC.
        Public SegmentType As Integer = 1

        Public Overridable Shadows Function [GetType]() As Integer
            Return SegmentType
        End Function

        ' A plain segment carries no geometry here.
        Public Overridable Function GetLength() As Double
            Return 0
        End Function

        Public Function Select4(append As Boolean, data As SelectData) As Boolean
            Return SelectIn(Me, Model, append, data)
        End Function

        ' With a SelectData bound to a drawing view, the selection is made in that view's drawing.
        Friend Shared Function SelectIn(item As Object, owner As ModelDoc2, append As Boolean, data As SelectData) As Boolean
            If data IsNot Nothing AndAlso data.View IsNot Nothing Then owner = CType(data.View, View).Model
            If owner Is Nothing Then Return False
            Return owner.SelectionManager.AddSelection(item, append)
        End Function
    End Class

    Public Class SketchLine
        Inherits SketchSegment

        Public StartPoint As SketchPoint
        Public EndPoint As SketchPoint

        Public Sub New()
        End Sub

        Public Sub New(startPoint As SketchPoint, endPoint As SketchPoint)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub

        Public Overrides Function [GetType]() As Integer
            Return swSketchSegments_e.swSketchLINE
        End Function

        Public Overrides Function GetLength() As Double
            Return Math.Sqrt((EndPoint.X - StartPoint.X) ^ 2 + (EndPoint.Y - StartPoint.Y) ^ 2 + (EndPoint.Z - StartPoint.Z) ^ 2)
        End Function

        Public Function GetStartPoint2() As Object
            Return StartPoint
        End Function

        Public Function GetEndPoint2() As Object
            Return EndPoint
        End Function
    End Class

    Public Class SketchPoint
        Public Model As ModelDoc2
        Public Sketch As Sketch
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function GetSketch() As Object
            Return Sketch
        End Function

        Public Function Select4(append As Boolean, data As SelectData) As Boolean
            Return SketchSegment.SelectIn(Me, Model, append, data)
        End Function
    End Class

End Namespace
