Public Class DrawingTests

    ' The host hands out entities as its own runtime classes.
    Private Class WrappedEdge
        Inherits Edge
    End Class

    ' A drawing whose sheets hold views; each view knows the drawing.
    Private Shared Function AddSheet(draw As DrawingDoc, name As String) As Sheet
        Dim s As New Sheet(name)
        draw.Sheets.Add(s)
        Return s
    End Function

    Private Shared Function AddView(draw As DrawingDoc, s As Sheet, name As String) As View
        Dim v As New View With {.Model = draw, .Name = name}
        s.Views.Add(v)
        Return v
    End Function

    ' A note held by a view (a sheet's own view for sheet notes) and owned as given.
    Private Shared Function AddNote(holder As View, text As String, Optional owner As Object = Nothing,
                                    Optional ownerType As Integer = swAnnotationOwner_e.swAnnotationOwner_DrawingView,
                                    Optional x As Double = 0, Optional y As Double = 0) As Note
        Dim n As New Note(text) With {.TextPoint = {x, y, 0}}
        Dim ann As Annotation = n.GetAnnotation()
        ann.Owner = If(owner, holder)
        ann.OwnerType = ownerType
        holder.Notes.Add(n)
        Return n
    End Function

    Private Shared Function Texts(found As List(Of Object)) As String()
        Return found.Select(Function(n) CStr(CType(n, Note).GetText())).ToArray()
    End Function

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As SketchLine
        Return New SketchLine(New SketchPoint(x1, y1, 0), New SketchPoint(x2, y2, 0))
    End Function

    ' Rotation rows (where each model axis goes in the view), then translation and scale.
    Private Shared Function Xform(r As Double(), Optional scale As Double = 1) As MathTransform
        Return New MathTransform(r.Concat({0.1, 0.2, 0, scale, 0, 0, 0}).ToArray())
    End Function

    <Fact>
    Public Sub FindNotes_ActiveSheetViewsAndSheet()
        Dim draw As New DrawingDoc()
        Dim s1 = AddSheet(draw, "Sheet1")
        AddNote(AddView(draw, s1, "Drawing View1"), "REV A")
        Dim s2 = AddSheet(draw, "Sheet2")
        draw.ActivateSheet("Sheet2")
        AddNote(s2.SheetView, "Rev B")
        Dim v = AddView(draw, s2, "Drawing View2")
        AddNote(v, "rev c") : AddNote(v, "part no")
        AddView(draw, s2, "Drawing View3")

        Assert.Equal({"rev c", "Rev B"}, Texts(CTDrawing.FindNotes(draw, "rev")))
    End Sub

    <Fact>
    Public Sub FindNotes_OwnerOptionsSheetsCaseAndPartNotes()
        Dim draw As New DrawingDoc()
        Dim s1 = AddSheet(draw, "Sheet1")
        AddNote(s1.SheetView, "REV A")
        AddNote(AddView(draw, s1, "V1"), "rev b")
        Dim s2 = AddSheet(draw, "Sheet2")
        AddNote(s2.SheetView, "rev c")
        AddNote(AddView(draw, s2, "V2"), "Rev d")

        Assert.Equal({"rev b"}, Texts(CTDrawing.FindNotes(draw, "REV", True, CTDrawing.NoteOwnerOption.ViewsOnly)))
        Assert.Equal({"REV A"}, Texts(CTDrawing.FindNotes(draw, "rev", True, CTDrawing.NoteOwnerOption.SheetOnly)))
        Assert.Equal({"rev b", "rev c"}, Texts(CTDrawing.FindNotes(draw, "rev", False, CTDrawing.NoteOwnerOption.All, True)))
        Assert.Equal({"rev b", "Rev d"}, Texts(CTDrawing.FindNotes(draw, "", False, CTDrawing.NoteOwnerOption.ViewsOnly)))

        ' A part gives its top-level notes only; none gives an empty list, no model Nothing.
        Dim part As New PartDoc()
        Assert.Empty(CTDrawing.FindNotes(part, ""))
        part.Annotations.Add(New Annotation())
        part.Annotations.Add(New Note("Material: steel").GetAnnotation())
        Assert.Equal({"Material: steel"}, Texts(CTDrawing.FindNotes(part, "STEEL")))
        Assert.Null(CTDrawing.FindNotes(Nothing, "x"))
    End Sub

    <Fact>
    Public Sub UpdateNotes_EachActionAndRefusedText()
        Dim nl = Environment.NewLine
        Dim expected As New Dictionary(Of CTDrawing.NoteUpdateAction, String) From {
            {CTDrawing.NoteUpdateAction.ReplaceAll, "NEW"},
            {CTDrawing.NoteUpdateAction.ReplaceSearchText, "a NEW b NEW"},
            {CTDrawing.NoteUpdateAction.PrefixWithoutLineBreak, "NEWa X b X"},
            {CTDrawing.NoteUpdateAction.PrefixWithLineBreak, "NEW" & nl & "a X b X"},
            {CTDrawing.NoteUpdateAction.PostfixWithoutLineBreak, "a X b XNEW"},
            {CTDrawing.NoteUpdateAction.PostfixWithLineBreak, "a X b X" & nl & "NEW"}}
        For Each kv In expected
            Dim n As New Note("a X b X")
            Assert.True(CTDrawing.UpdateNotes(New List(Of Object) From {n}, "X", "NEW", kv.Key))
            Assert.Equal(kv.Value, n.GetText())
        Next

        ' A refused note makes the result False; the other notes are still updated.
        Dim locked As New Note("old") With {.Locked = True}, free As New Note("old")
        Assert.False(CTDrawing.UpdateNotes(New List(Of Object) From {locked, free}, "", "new", CTDrawing.NoteUpdateAction.ReplaceAll))
        Assert.Equal({"old", "new"}, {locked.GetText(), free.GetText()})
    End Sub

    <Fact>
    Public Sub SetNoteFontSize_FinalIncrementDecrement()
        Dim n As New Note("text")
        Dim ann As Annotation = n.GetAnnotation()
        Dim size = Function() CType(ann.GetTextFormat(1), TextFormat).CharHeightInPts
        Assert.True(CTDrawing.SetNoteFontSize(n, CTDrawing.NoteFontSizeAction.Final, 12))
        Assert.Equal(12, size())
        Assert.True(CTDrawing.SetNoteFontSize(n, CTDrawing.NoteFontSizeAction.Increment, 3))
        Assert.Equal(15, size())
        Assert.True(CTDrawing.SetNoteFontSize(n, CTDrawing.NoteFontSizeAction.Decrement, 5))
        Assert.Equal(10, size())
        ' A decrement to zero or below is refused by the host and leaves the size.
        Assert.False(CTDrawing.SetNoteFontSize(n, CTDrawing.NoteFontSizeAction.Decrement, 10))
        Assert.Equal(10, size())
    End Sub

    <Fact>
    Public Sub NotePosition_InsideAndOutsideSheetFormatBorder()
        Dim draw As New DrawingDoc()
        Dim s = AddSheet(draw, "Sheet1")
        s.TemplateSketch.Segments.AddRange({Line(0.01, 0.01, 0.41, 0.01), Line(0.41, 0.01, 0.41, 0.287),
                                            Line(0.41, 0.287, 0.01, 0.287), Line(0.01, 0.287, 0.01, 0.01)})
        Dim v = AddView(draw, s, "Drawing View1")
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.InsideMargin,
                     CTDrawing.GetNotePositionRelativeToSheetMargin(AddNote(v, "NOTE", x:=0.1, y:=0.1)))
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.OutsideMargin,
                     CTDrawing.GetNotePositionRelativeToSheetMargin(AddNote(v, "NOTE", x:=0.005, y:=0.1)))
    End Sub

    <Fact>
    Public Sub NotePosition_LongestLinesExtentSheetFallbackAndInvalid()
        Dim draw As New DrawingDoc()
        Dim s = AddSheet(draw, "Sheet1")
        ' A title block line and an arc come first; only the four longest lines make the border.
        s.TemplateSketch.Segments.AddRange({Line(0.3, 0.05, 0.41, 0.05), New SketchSegment(), Line(0.41, 0.01, 0.01, 0.01),
                                            Line(0.41, 0.01, 0.41, 0.287), Line(0.41, 0.287, 0.01, 0.287), Line(0.01, 0.287, 0.01, 0.01)})
        Dim pos = Function(n As Note) CTDrawing.GetNotePositionRelativeToSheetMargin(n)
        Dim sv = s.SheetView
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.InsideMargin, pos(AddNote(sv, "NOTE", s, swAnnotationOwner_e.swAnnotationOwner_DrawingSheet, 0.1, 0.1)))
        ' 10 pt text: a line is 0.00353 m high, a character 0.6 of that wide.
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.InsideMargin, pos(AddNote(sv, "L1", s, 1, 0.1, 0.283)))
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.OutsideMargin, pos(AddNote(sv, "L1" & vbLf & "L2", s, 1, 0.1, 0.283)))
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.InsideMargin, pos(AddNote(sv, "123456789", s, 1, 0.39, 0.1)))
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.OutsideMargin, pos(AddNote(sv, "1234567890", s, 1, 0.39, 0.1)))

        ' Fewer than four segments: the whole sheet from its properties.
        Dim bare = AddSheet(draw, "Sheet2")
        bare.Width = 0.42 : bare.Height = 0.297
        bare.TemplateSketch.Segments.Add(Line(0.3, 0.05, 0.41, 0.05))
        Dim bv = AddView(draw, bare, "Drawing View2")
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.InsideMargin, pos(AddNote(bv, "NOTE", x:=0.005, y:=0.1)))
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.OutsideMargin, pos(AddNote(bv, "NOTE", x:=0.418, y:=0.1)))

        ' Owned by neither a view nor a sheet.
        Assert.Equal(CTDrawing.NoteSheetMarginPosition.Invalid, pos(AddNote(bv, "NOTE", New PartDoc(), swAnnotationOwner_e.swAnnotationOwner_Part)))
    End Sub

    <Fact>
    Public Sub LocateView_PutsOutlineCentreOnPoint()
        Dim v As New View With {.Outline = {0.01, -0.03, 0.11, 0.05}}
        CTDrawing.LocateView(v, 0.2, 0.15)
        Dim o = CType(v.GetOutline(), Double())
        Assert.Equal(0.2, (o(0) + o(2)) / 2, 9)
        Assert.Equal(0.15, (o(1) + o(3)) / 2, 9)
    End Sub

    <Fact>
    Public Sub GetViewOrientation_NamedOrAlongViewAxis()
        Dim app As New SldWorks()
        Assert.Equal(CTDrawing.ViewOrientation.Front, CTDrawing.GetViewOrientation(app, New View With {.OrientationName = "*Front"}))
        Assert.Equal(CTDrawing.ViewOrientation.Isometric, CTDrawing.GetViewOrientation(app, New View With {.OrientationName = "*Isometric"}))
        ' Model X turned towards the viewer, at half scale: the view looks along X.
        Dim right As New View With {.OrientationName = "Named 1", .ModelToViewTransform = Xform({0, 0, 1, 0, 1, 0, -1, 0, 0}, 0.5)}
        Assert.Equal(CTDrawing.ViewOrientation.Right, CTDrawing.GetViewOrientation(app, right))
        Dim c = Math.Sqrt(0.5)
        Dim skew As New View With {.ModelToViewTransform = Xform({c, 0, c, 0, 1, 0, -c, 0, c})}
        Assert.Equal(CTDrawing.ViewOrientation.Undetermined, CTDrawing.GetViewOrientation(app, skew))
    End Sub

    <Fact>
    Public Sub GetViewByOrientation_FirstOnCurrentSheetOrNothing()
        Dim app As New SldWorks(), draw As New DrawingDoc()
        Dim s1 = AddSheet(draw, "Sheet1")
        AddView(draw, s1, "Front1").OrientationName = "*Front"
        Dim s2 = AddSheet(draw, "Sheet2")
        AddView(draw, s2, "Top2").OrientationName = "*Top"
        Dim right2 = AddView(draw, s2, "Right2")
        right2.ModelToViewTransform = Xform({0, 0, 1, 0, 1, 0, -1, 0, 0})
        AddView(draw, s2, "Right3").OrientationName = "*Right"
        draw.ActivateSheet("Sheet2")

        Assert.Same(right2, CTDrawing.GetViewByOrientation(app, draw, CTDrawing.ViewOrientation.Right))
        Assert.Null(CTDrawing.GetViewByOrientation(app, draw, CTDrawing.ViewOrientation.Front))
        AddSheet(draw, "Sheet3")
        draw.ActivateSheet("Sheet3")
        Assert.Null(CTDrawing.GetViewByOrientation(app, draw, CTDrawing.ViewOrientation.Top))
    End Sub

    <Fact>
    Public Sub InsertModelDimensions_IntoGivenView()
        Dim draw As New DrawingDoc()
        Dim v = AddView(draw, AddSheet(draw, "Sheet1"), "Drawing View1")
        Dim d1 As New Annotation(), d2 As New Annotation()
        v.ModelDimensions.AddRange({d1, d2})
        Assert.Equal(New Object() {d1, d2}, CTDrawing.InsertModelDimensions(draw, v))
        Assert.Equal({d1, d2}, v.Annotations)
    End Sub

    <Fact>
    Public Sub InsertModelDimensions_SelectedViewOnlyOrNothing()
        Dim draw As New DrawingDoc()
        Dim s = AddSheet(draw, "Sheet1")
        Dim v1 = AddView(draw, s, "Drawing View1"), v2 = AddView(draw, s, "Drawing View2")
        Dim d1 As New Annotation(), d2 As New Annotation()
        v1.ModelDimensions.Add(d1) : v2.ModelDimensions.Add(d2)

        Assert.Null(CTDrawing.InsertModelDimensions(draw))
        Assert.Null(CTDrawing.InsertModelDimensions(Nothing, v1))
        draw.SelectionManager.AddSelection(v2, False)
        Assert.Equal(New Object() {d2}, CTDrawing.InsertModelDimensions(draw))
        Assert.Empty(v1.Annotations)
        ' A given view replaces the selection: only that view receives dimensions.
        v2.ModelDimensions.Add(New Annotation())
        Assert.Equal(New Object() {d1}, CTDrawing.InsertModelDimensions(draw, v1))
        Assert.Single(v2.Annotations)
    End Sub

    <Fact>
    Public Sub GetComponentsBodyInView_BodyOfFirstVisibleFace()
        Dim comp As New Component2("Bracket-1"), other As New Component2("Bolt-1")
        Dim body As New Body2 With {.Name = "Body1"}
        Dim v As New View()
        v.VisibleEntities.AddRange({New Face2 With {.Component = other, .Body = New Body2()}, New Face2 With {.Component = comp, .Body = body}})
        Assert.Same(body, CTDrawing.GetComponentsBodyInView(v, comp))
        Assert.Null(CTDrawing.GetComponentsBodyInView(v, New Component2("Nut-1")))
    End Sub

    <Fact>
    Public Sub GetAnnotationsComponent_FirstAttachedEntity()
        Dim comp As New Component2("Bracket-1")
        Dim ann As New Annotation()
        Assert.Null(CTDrawing.GetAnnotationsComponent(ann))
        ann.AttachedEntities.AddRange({New Edge With {.Component = comp}, New Face2()})
        Assert.Same(comp, CTDrawing.GetAnnotationsComponent(ann))
        ann.AttachedEntities.Insert(0, New Note("x"))
        Assert.Null(CTDrawing.GetAnnotationsComponent(ann))
        Assert.Null(CTDrawing.GetAnnotationsComponent(Nothing))
    End Sub

    <Fact>
    Public Sub SelectModelEntityInDrawingView_FaceThroughView()
        Dim draw As New DrawingDoc(), face As New Face2()
        Dim v = AddView(draw, AddSheet(draw, "Sheet1"), "Drawing View1")
        v.VisibleEntities.Add(face)
        Assert.True(CTDrawing.SelectModelEntityInDrawingView(draw, v, face))
        Assert.Same(face, draw.SelectionManager.GetSelectedObject6(1, -1))
    End Sub

    <Fact>
    Public Sub SelectModelEntityInDrawingView_EachKindComponentAndAppend()
        Dim draw As New DrawingDoc(), part As New PartDoc()
        Dim v = AddView(draw, AddSheet(draw, "Sheet1"), "Drawing View1")
        v.ReferencedDocument = part
        Dim edge As New Edge(), hidden As New Face2()
        v.VisibleEntities.Add(edge)
        Dim sel = draw.SelectionManager
        Dim pick = Function(o As Object, c As Component2, append As Boolean) CTDrawing.SelectModelEntityInDrawingView(draw, v, o, c, append)

        Assert.False(pick(hidden, Nothing, False))
        ' Features and sketches: the view's own copy is selected in the drawing.
        Dim boss As New Feature With {.Model = part, .Name = "Boss1"}
        Assert.True(pick(boss, Nothing, False))
        Dim picked As Feature = sel.GetSelectedObject6(1, -1)
        Assert.Equal("Boss1", picked.Name)
        Assert.Same(draw, picked.Model)
        Assert.NotSame(boss, picked)
        Dim sk As New Sketch With {.Model = part, .Feature = New Feature With {.Model = part, .Name = "Sketch1"}}
        Assert.True(pick(sk, Nothing, False))
        Assert.Equal("Sketch1", CType(sel.GetSelectedObject6(1, -1), Feature).Name)
        ' Sketch segments and points are bound to the view: selected in the drawing.
        Dim seg As New SketchSegment With {.Model = part}, pt As New SketchPoint With {.Model = part}
        Assert.True(pick(seg, Nothing, False))
        Assert.True(pick(pt, Nothing, True))
        Assert.Equal(New Object() {seg, pt}, {sel.GetSelectedObject6(1, -1), sel.GetSelectedObject6(2, -1)})
        Assert.Equal(0, part.SelectionManager.GetSelectedObjectCount2(-1))
        Dim ln As New SketchLine With {.Model = part}
        Assert.True(pick(ln, Nothing, False))
        Assert.Same(ln, sel.GetSelectedObject6(1, -1))
        ' Through a component: its corresponding entity, or False when it has none.
        Dim comp As New Component2("Bracket-1"), partEdge As New Edge()
        comp.Corresponding(partEdge) = edge
        Assert.True(pick(partEdge, comp, False))
        Assert.Same(edge, sel.GetSelectedObject6(1, -1))
        Assert.False(pick(New Edge(), comp, False))
        Dim wrapped As New WrappedEdge()
        v.VisibleEntities.Add(wrapped)
        Assert.True(pick(wrapped, Nothing, False))
        ' Anything else, or a missing input.
        Assert.False(pick(New Body2(), Nothing, False))
        Assert.False(CTDrawing.SelectModelEntityInDrawingView(draw, Nothing, edge))
    End Sub

End Class
