Imports EvreMex.CTMath
Imports EvreMex.CTTopology

' CTMath, CTTopology, the tangent-face walks of CTModel and CTPart against the SolidWorks stand-in.
Public Class GeometryTests

    ''' <summary>
    ''' One host application shared by the tests in an instance; CTMath and CTPoint take it, and
    ''' through it the math utility.
    ''' </summary>
    Private ReadOnly app As New SldWorks()

    ' The host hands out entities as its own runtime classes.
    Private Class WrappedFace
        Inherits Face2
    End Class

    ''' <summary>
    ''' Paired with WrappedFace in the point-to-plane test, where derived types must give the same
    ''' distance as the base types.
    ''' </summary>
    Private Class WrappedVertex
        Inherits Vertex
    End Class

    ' A translation, after a turn of 90 degrees about z (x to y, y to -x) when turn is set.
    Private Shared Function Xf(turn As Boolean, tx As Double, ty As Double, tz As Double) As MathTransform
        ' r is the upper-left 2x2 of the rotation; the 16 values are nine rotation entries, three
        ' translation entries, a scale of 1 and three zeros. Example: (1, 2, 3) turned and moved
        ' by tx 10 gives x = 1*0 + 2*(-1) + 10 = 8 and y = 1*1 + 2*0 = 1, so (8, 1, 3).
        Dim r = If(turn, {0, 1, -1, 0}, {1, 0, 0, 1})
        Return New MathTransform({r(0), r(1), 0, r(2), r(3), 0, 0, 0, 1, tx, ty, tz, 1, 0, 0, 0})
    End Function

    Private Shared Function NewFace(s As Surface) As Face2
        ' Each new face gets one empty loop at index 0, which Join fills by default.
        Dim f As New Face2 With {.Surface = s}
        f.Loops.Add(New Loop2 With {.Face = f})
        Return f
    End Function

    ' One edge on c from u0 to u1: f1's coedge (in its loop i1) runs with it, f2's against it.
    Private Shared Sub Join(f1 As Face2, f2 As Face2, c As Curve, u0 As Double, u1 As Double, Optional i1 As Integer = 0)
        ' UMin and UMax bound the edge's parameter range on c, and the length tests build on that
        ' range.
        Dim e As New Edge With {.Curve = c, .UMin = u0, .UMax = u1}, l1 = f1.Loops(i1), l2 = f2.Loops(0)
        Dim a As New CoEdge With {.Edge = e, .[Loop] = l1}
        ' Each coedge is the other's partner, so a walk from either face's loop can cross the
        ' shared edge to the neighbouring face.
        Dim b As New CoEdge With {.Edge = e, .[Loop] = l2, .Reversed = True, .Partner = a}
        a.Partner = b
        l1.CoEdges.Add(a)
        l2.CoEdges.Add(b)
    End Sub

    ' A bent strip, y from 0 to 1: plane A (z = 1, x from -1 to 0) with a hole of radius 0.25 whose wall is H,
    ' quarter cylinder B (axis y, radius 1), plane C (x = 1, z from -1 to 0); caps Y0, Y1 and far faces FA, FC.
    ' Gives {A, B, C, Y0, H}; A, B and C are the part's body "Strip".
    Private Shared Function Bend(part As PartDoc) As Face2()
        Dim A = NewFace(Surface.Plane({0, 0, 1}, {0, 0, 1}))
        Dim B = NewFace(Surface.Cylinder({0, 0, 0}, {0, 1, 0}, 1))
        Dim C = NewFace(Surface.Plane({1, 0, 0}, {1, 0, 0}))
        Dim Y0 = NewFace(Surface.Plane({0, 0, 0}, {0, -1, 0})), Y1 = NewFace(Surface.Plane({0, 1, 0}, {0, 1, 0}))
        Dim FA = NewFace(Surface.Plane({-1, 0, 0}, {-1, 0, 0})), FC = NewFace(Surface.Plane({0, 0, -1}, {0, 0, -1}))
        Dim H = NewFace(Surface.Cylinder({-0.5, 0.5, 0}, {0, 0, 1}, 0.25))
        ' Along x = 0, z = 1 the cylinder of radius 1 about y just touches the plane z = 1, so
        ' this join is tangent.
        Join(A, B, Curve.Line({0, 0, 1}, {0, 1, 0}), 0, 1)
        Join(A, Y1, Curve.Line({0, 1, 1}, {-1, 0, 0}), 0, 1)
        Join(A, FA, Curve.Line({-1, 1, 1}, {0, -1, 0}), 0, 1)
        Join(A, Y0, Curve.Line({-1, 0, 1}, {1, 0, 0}), 0, 1)
        ' A quarter arc of radius 1, length pi / 2, on the y = 0 cap.
        Join(Y0, B, Curve.Circle({0, 0, 0}, {0, -1, 0}, 1, {1, 0, 0}), 0, Math.PI / 2)
        ' At x = 1, z = 0 the cylinder is tangent to the plane x = 1, which continues the tangent
        ' chain to C.
        Join(B, C, Curve.Line({1, 0, 0}, {0, 1, 0}), 0, 1)
        Join(B, Y1, Curve.Circle({0, 1, 0}, {0, -1, 0}, 1, {1, 0, 0}), 0, Math.PI / 2)
        Join(C, Y0, Curve.Line({1, 0, 0}, {0, 0, -1}), 0, 1)
        Join(C, FC, Curve.Line({1, 0, -1}, {0, 1, 0}), 0, 1)
        Join(C, Y1, Curve.Line({1, 1, -1}, {0, 0, 1}), 0, 1)
        ' The second loop goes to index 1, so Join's last argument puts the hole circle there and
        ' the outer loop keeps only the four lines; a circle of radius 0.25 over 0 to 2 pi has
        ' length pi / 2.
        A.Loops.Add(New Loop2 With {.Face = A})
        Join(A, H, Curve.Circle({-0.5, 0.5, 1}, {0, 0, 1}, 0.25), 0, 2 * Math.PI, 1)
        ' The body name, the sheet-metal flag and the feature name feed the CTFace owner checks;
        ' only A, B and C get a body, so body queries see only their edges.
        Dim body As New Body2 With {.Name = "Strip", .Model = part, .SheetMetal = True}
        Dim feat As New Feature With {.Name = "Boss-Extrude1"}
        For Each f In {A, B, C}
            f.Model = part : f.Body = body : f.Feature = feat
            body.Faces.Add(f)
        Next
        part.SolidBodies.Add(body)
        Return {A, B, C, Y0, H}
    End Function

    <Fact>
    Public Sub PointAndVector_TransformByMatrixComponentAndView()
        Dim p As New CTPoint(1, 2, 3), v As New CTVector({1.0, 2, 3})
        ' Transforming a point applies rotation and then translation: (1, 2, 3) becomes (8, 1, 3).
        p.Transform(app, Xf(True, 10, 0, 0))
        v.Transform(app, Xf(True, 10, 0, 0))
        Assert.Equal({8.0, 1, 3}, p.Coordinates)
        Assert.Equal({-2.0, 1, 3}, v.Coordinates)
        ' A component's Transform2 acts like the matrix: (8, 1, 3) is turned to (-1, 8, 3) and
        ' moved by 1 in z, giving (-1, 8, 4).
        p.Transform(app, New Component2 With {.Transform2 = Xf(True, 0, 0, 1)})
        ' Vectors ignore translation, so the view's turn maps (-2, 1, 3) to (-1, -2, 3) and its
        ' shift in z has no effect.
        v.Transform(app, New View With {.ModelToViewTransform = Xf(True, 0, 0, 1)})
        Assert.Equal({-1.0, 8, 4}, p.Coordinates)
        Assert.Equal({-1.0, -2, 3}, v.Coordinates)
        ' No turn and a shift of (1, 1, 1) moves (-1, 8, 4) to (0, 9, 5).
        p.Transform(app, New View With {.ModelToViewTransform = Xf(False, 1, 1, 1)})
        v.Transform(app, New Component2 With {.Transform2 = Xf(False, 1, 1, 1)})
        Assert.Equal({0.0, 9, 5}, p.Coordinates)
        Assert.Equal({-1.0, -2, 3}, v.Coordinates)
        Assert.Equal({0.0, 9, 5, -1, -2, 3}, {p.X, p.Y, p.Z, v.X, v.Y, v.Z})
        ' Both constructors require exactly three coordinates.
        Assert.Throws(Of ArgumentException)(Function() New CTPoint({1.0, 2}))
        Assert.Throws(Of ArgumentException)(Function() New CTVector({1.0, 2, 3, 4}))
    End Sub

    <Fact>
    Public Sub DistanceToleranceAngleAndDegrees()
        ' A 3-4-5 right triangle in the plane z = 1.
        Assert.Equal(5.0, CTMath.GetDistanceBetweenTwoPoints(New CTPoint(1, 1, 1), New CTPoint(4, 5, 1)))
        ' The allowance is 5 percent of 200, which is 10: a difference of 9.4 passes and 11 fails.
        ' In the cases below, 5 percent of 100 is 5, below 5.2; 5 percent of 105.2 is 5.26; and
        ' 5.004 rounds to 5.00.
        Assert.True(CTMath.IsWithinTolerance(200, 209.4, 5, 2))
        Assert.False(CTMath.IsWithinTolerance(200, 211, 5, 2))
        ' The allowance is a share of value1 only; the difference is rounded to the decimals.
        Assert.False(CTMath.IsWithinTolerance(100, 105.2, 5, 2))
        Assert.True(CTMath.IsWithinTolerance(105.2, 100, 5, 2))
        Assert.True(CTMath.IsWithinTolerance(100, 105.004, 5, 2))
        ' Arrays are compared element by element under the same rule.
        Assert.True(CTMath.CompareArrays({100, 200}, {104, 209.4}, 5, 2))
        Assert.False(CTMath.CompareArrays({100, 200}, {104, 211}, 5, 2))
        ' Arrays of different lengths are never equal.
        Assert.False(CTMath.CompareArrays({100, 200}, {100}, 5, 2))
        Dim m = app.GetMathUtility()
        Dim x = m.CreateVector({2.0, 0, 0})
        Assert.Equal(0.0, CTMath.GetAngleBetweenVectors(x, m.CreateVector({5.0, 0, 0})))
        Assert.Equal(Math.PI, CTMath.GetAngleBetweenVectors(x, m.CreateVector({-1.0, 0, 0})), 12)
        Assert.Equal(Math.PI / 2, CTMath.GetAngleBetweenVectors(x, m.CreateVector({0.0, 3, 0})), 12)
        ' A zero-length vector gives NaN.
        Assert.True(Double.IsNaN(CTMath.GetAngleBetweenVectors(x, m.CreateVector({0.0, 0, 0}))))
        ' The cosine of (1, 1, 1) with itself rounds just past 1.
        Dim d = m.CreateVector({1.0, 1, 1})
        Assert.Equal(0.0, CTMath.GetAngleBetweenVectors(d, d))
        Assert.Equal(Math.PI, CTMath.GetAngleBetweenVectors(d, m.CreateVector({-2.0, -2, -2})), 12)
        Assert.Equal(90.0, CTMath.ConverRadianToDegree(Math.PI / 2), 12)
    End Sub

    <Fact>
    Public Sub PointToLine_DistanceOrNaN()
        Dim s As New CTPoint(0, 0, 0), e As New CTPoint(10, 0, 0)
        ' The point (3, 4, 0) lies 4 from the x-axis line.
        Assert.Equal(4.0, CTMath.GetPerpendicularDistanceBetweenPointInSpaceAndEndPointsOfLine(app, New CTPoint(3, 4, 0), s, e), 12)
        ' A point that coincides with the line's start gives NaN.
        Assert.True(Double.IsNaN(CTMath.GetPerpendicularDistanceBetweenPointInSpaceAndEndPointsOfLine(app, s, s, e)))
    End Sub

    <Fact>
    Public Sub PointToPlane_FacesPlanesVerticesSketchPointsAndComponents()
        Dim ToPlane = Function(a As Object, b As Object) CTMath.GetPerpendicularDistanceBetweenPointInSpaceAndPlane(app, a, b)
        Dim face = NewFace(Surface.Plane({0, 0, 0.1}, {0, 0, 2}))
        ' The plane is z = 0.1; its normal of length 2 does not scale the distance, so a vertex at
        ' z 0.4 is 0.3 away.
        Assert.Equal(0.3, ToPlane(face, New Vertex With {.Point = {5, 7, 0.4}}), 12)
        ' A face or vertex of a derived runtime class gives the same distance as the base class.
        Assert.Equal(0.3, ToPlane(New WrappedFace With {.Surface = face.Surface}, New WrappedVertex With {.Point = {5, 7, 0.4}}), 12)
        Dim inComp As New Vertex With {.Point = {0, 0, 0.4}, .Component = New Component2 With {.Transform2 = Xf(False, 0, 0, 0.5)}}
        ' The vertex's component lifts it by 0.5 to z 0.9, so it lies 0.8 from the plane.
        Assert.Equal(0.8, ToPlane(face, inComp), 12)
        ' The RefPlane's transform turns z to x: the plane x = 0.2, moved by its component to x = 0.
        Dim turn As New MathTransform({0, 0, -1, 0, 1, 0, 1, 0, 0, 0.2, 0, 0, 1, 0, 0, 0})
        Dim plane As New Feature With {.TypeName = "RefPlane", .SpecificFeature = New RefPlane With {.Transform = turn},
                                       .Component = New Component2 With {.Transform2 = Xf(False, -0.2, 0, 0)}}
        ' Sketch x 0.1 is model x 0.6, and the sketch's face lies in a component moved by 1 in x.
        Dim sk As New Sketch With {.ModelToSketchTransform = Xf(False, -0.5, 0, 0),
                                   .ReferenceEntity = New Face2 With {.Component = New Component2 With {.Transform2 = Xf(False, 1, 0, 0)}}}
        Dim pt As New SketchPoint(0.1, 0, 0) With {.Sketch = sk}
        ' The point sits at model x 0.6 and its face's component moves it to x 1.6, while the
        ' plane lies at x = 0.
        Assert.Equal(1.6, ToPlane(plane, pt), 12)
        ' NaN is returned for a missing plane, an edge in place of a point, a cylindrical face and
        ' a feature that is not a RefPlane.
        Assert.True(Double.IsNaN(ToPlane(Nothing, pt)))
        Assert.True(Double.IsNaN(ToPlane(face, New Edge())))
        Assert.True(Double.IsNaN(ToPlane(NewFace(Surface.Cylinder({0, 0, 0}, {0, 0, 1}, 1)), pt)))
        Assert.True(Double.IsNaN(ToPlane(New Feature With {.TypeName = "Sketch"}, pt)))
    End Sub

    <Fact>
    Public Sub ParallelPlanes_DistanceOrNaN()
        Dim Between = Function(p1 As Object, p2 As Object) CTMath.GetPerpendicularDistanceBetweenParallelPlanes(app, p1, p2)
        Dim f1 = NewFace(Surface.Plane({0, 0, 0.1}, {0, 0, 2}))
        Dim f2 = NewFace(Surface.Plane({3, -1, 0.15}, {0, 0, -1}))
        ' The planes z = 0.1 and z = 0.15 have opposite normals but still count as parallel, 0.05
        ' apart.
        Assert.Equal(0.05, Between(f1, f2), 12)
        Dim top As New Feature With {.TypeName = "RefPlane", .SpecificFeature = New RefPlane With {.Transform = Xf(True, 0, 0, 0.3)}}
        ' Turning about z leaves the RefPlane parallel to f1, at z = 0.3, so the two are 0.2
        ' apart.
        Assert.Equal(0.2, Between(f1, top), 12)
        ' A bare plane surface is accepted as well as a face.
        Assert.Equal(0.05, Between(f1, Surface.Plane({3, -1, 0.15}, {0, 0, -1})), 12)
        Dim tilted = NewFace(Surface.Plane({0, 0, 0}, {0, 1, 1}))
        ' A normal of (0, 1, 1) is not parallel to z, so the result is NaN.
        Assert.True(Double.IsNaN(Between(f1, tilted)))
        Assert.True(Double.IsNaN(Between(f1, Nothing)))
    End Sub

    <Fact>
    Public Sub TopologyWrappers_LengthsAndKinds()
        Dim part As New PartDoc(), f = Bend(part)
        Dim v As New CTVertex(New Vertex With {.Point = {1, 2, 3}})
        Assert.Equal({1.0, 2, 3}, {v.X, v.Y, v.Z})
        Dim ln As New CTEdge(New Edge With {.Curve = Curve.Line({0, 0, 0}, {0, 0, 2}), .UMin = 0.5, .UMax = 2})
        ' The parameter runs from 0.5 to 2 along a direction of length 2, so the length is 1.5
        ' times 2, which is 3.
        Assert.Equal(3.0, ln.Length)
        Assert.Equal(EdgeGeometry.Line, ln.Geometry)
        Dim el As New CTEdge(New Edge With {.Curve = Curve.Ellipse({1, 1, 0}, 2, {1, 0, 0}, 1, {0, 1, 0}), .UMin = 0, .UMax = 2 * Math.PI})
        ' The perimeter of a full ellipse with semi-axes 2 and 1.
        Assert.Equal(9.688448220547675, el.Length, 8)
        Assert.Equal(EdgeGeometry.Ellipse, el.Geometry)
        ' An edge without a curve has length -1.
        Assert.Equal(-1.0, CTTopology.GetEdgeLength(New Edge()))
        ' The bend's edges: two quarter arcs (pi / 2) and two lines of length 1, lines by default.
        Assert.Equal({1.0, 1}, CTTopology.GetEdgesByLength(f(1)).Select(Function(e) e.Length).ToArray())
        ' Filtering for arcs leaves B's two quarter arcs on the caps.
        Dim edges = CTTopology.GetEdgesByLength(f(1), EdgeGeometry.Arc)
        Assert.Equal({1.570796, 1.570796}, edges.Select(Function(e) Math.Round(e.Length, 6)).ToArray())
        ' Eight lines: A's four sides, the B-C line and C's three other lines, with each shared
        ' edge counted once; the arcs and the hole circle are filtered out.
        Assert.Equal(8, CTTopology.GetEdgesByLength(f(0).Body).Count)
        Assert.Null(CTTopology.GetEdgesByLength("not topology"))
        ' Loops of A: the outer square (4) and the hole (pi / 2); a face without loops gives Nothing.
        Assert.Equal(4.0, CTTopology.GetLoopsByLength(f(0)).Single().Length, 12)
        ' A face that has no loops gives Nothing rather than an empty list.
        Assert.Null(CTTopology.GetLoopsByLength(New Face2()))
        ' Asking for inner loops returns only the hole, of length pi / 2.
        Assert.Equal(Math.PI / 2, CTTopology.GetLoopsByLength(f(0), LoopGeometry.Inner).Single().Length, 12)
        Assert.Null(CTTopology.GetLoopsByLength(Nothing))
        Assert.Null(CTTopology.GetVertices(Nothing))
        Assert.Null(CTTopology.GetEdges({}))
        Assert.Null(CTTopology.GetLoops(Nothing))
        Assert.Null(CTTopology.GetFaces({}, FaceInfo.All))
    End Sub

    <Fact>
    Public Sub FacesByArea_LargestFirstAndFiltered()
        Dim part As New PartDoc(), f = Bend(part), body = f(0).Body
        ' B (pi / 2), then C (1), then A (1 less its hole of pi / 16): without FaceInfo.Geometry every face
        ' reads as a plane, so the default plane filter keeps them all and the cylinder filter none.
        Dim Pointers = Function(faces As List(Of CTFace)) faces.Select(Function(x) CType(x.Pointer, Face2)).ToArray()
        Assert.Equal({f(1), f(2), f(0)}, Pointers(CTTopology.GetFacesByArea(body, FaceInfo.Area)))
        ' With Geometry read, B is known to be a cylinder, and the default plane filter drops it.
        Assert.Equal({f(2), f(0)}, Pointers(CTTopology.GetFacesByArea(body, FaceInfo.Area Or FaceInfo.Geometry)))
        ' The cylinder filter keeps only B once its geometry is read.
        Assert.Same(f(1), CTTopology.GetFacesByArea(body, FaceInfo.All, FaceGeometry.Cylinder).Single().Pointer)
        Assert.Empty(CTTopology.GetFacesByArea(body, FaceInfo.Area, FaceGeometry.Cylinder))
        ' A body with no faces gives Nothing.
        Assert.Null(CTTopology.GetFacesByArea(New Body2(), FaceInfo.All))
    End Sub

    <Fact>
    Public Sub Face_EachInfoFlagFillsItsOwnProperty()
        Dim part As New PartDoc(), f = Bend(part), B = f(1)
        B.Component = New Component2("Strip-1")
        Dim all As New CTFace(B, FaceInfo.All)
        Assert.Equal(Math.PI / 2, all.Area, 12)
        Assert.Equal({0.5, 0.5, 0.5}, all.Centroid.Select(Function(c) Math.Round(c, 12)).ToArray())
        Assert.Equal(FaceGeometry.Cylinder, all.Geometry)
        Assert.Equal({"Strip", "Strip-1", "Boss-Extrude1"}, {all.OwningBodyName, all.OwningComponentName, all.OwningFeatureName})
        Assert.True(all.SheetMetal)
        ' A has no component, so its component name is "" rather than Nothing.
        Assert.Equal("", New CTFace(f(0), FaceInfo.OwningComponentName).OwningComponentName)
        ' B is used because its area, geometry and sheet-metal flag all differ from their
        ' defaults, and its component name is set.
        For bit = 0 To 7
            Dim x As New CTFace(B, CType(1 << bit, FaceInfo))
            Dim filled = {x.Area <> 0, x.Centroid IsNot Nothing, x.Geometry <> FaceGeometry.Plane, x.Normal IsNot Nothing,
                          x.OwningBodyName IsNot Nothing, x.OwningComponentName IsNot Nothing, x.OwningFeatureName IsNot Nothing, x.SheetMetal}
            ' filled follows the flag bits in order, so the set bits must add up to exactly the
            ' one flag passed; for bit 2, only Geometry turns to Cylinder, which gives 4.
            Assert.Equal(1 << bit, Enumerable.Range(0, 8).Where(Function(i) filled(i)).Sum(Function(i) 1 << i))
        Next
    End Sub

    <Fact>
    Public Sub SelectObjectAndGetCorresponding()
        Dim part As New PartDoc(), f = Bend(part)
        Dim faces = CTTopology.GetFaces({f(0), f(1)}, FaceInfo.Area)
        ' False starts a new selection and True adds to it, so the order is B, then A.
        Assert.True(faces(1).SelectObject(False))
        Assert.True(faces(0).SelectObject(True))
        Assert.Equal(Of Object)({f(1), f(0)}, Selected(part))
        ' False drops B and leaves A as the only selected face.
        Assert.True(faces(0).SelectObject(False))
        ' A loop cannot be selected, and the failed call leaves the selection unchanged.
        Assert.False(CTTopology.GetLoops({f(0).Loops(0)})(0).SelectObject(True))
        Assert.Equal(Of Object)({f(0)}, Selected(part))
        Dim comp As New Component2("Strip-1"), other As New Face2()
        comp.Corresponding(f(0)) = other
        ' CorrespondingPointer stays empty until GetCorresponding looks the face up through a
        ' component.
        Assert.Null(faces(0).CorrespondingPointer)
        faces(0).GetCorresponding(comp)
        Assert.Same(other, faces(0).CorrespondingPointer)
    End Sub

    <Fact>
    Public Sub TangentFaces_AdjacentAndWholeChain()
        Dim f = Bend(New PartDoc())
        ' A's other edges meet planes square on, and so does the hole wall, so B is A's only
        ' tangent neighbour.
        Assert.Equal({f(1)}, CTModel.GetAdjacentTangentFaces(f(0)))
        ' The neighbours come in the order of B's coedges, with the A join added before the C
        ' join.
        Assert.Equal({f(0), f(2)}, CTModel.GetAdjacentTangentFaces(f(1)))
        ' The flat cap meets A, B and C square on.
        Assert.Null(CTModel.GetAdjacentTangentFaces(f(3)))
        Assert.Null(CTModel.GetAdjacentTangentFaces(Nothing))
        Assert.Equal({f(0), f(1), f(2)}, CTModel.GetAllTangentFaces(f(0)))
        ' The whole-chain walk always includes the start face, so a face without tangent
        ' neighbours gives a list of itself alone.
        Assert.Equal({f(3)}, CTModel.GetAllTangentFaces(f(3)))
        Assert.Null(CTModel.GetAllTangentFaces(Nothing))
    End Sub

    <Fact>
    Public Sub Part_BodiesByNameFoldersCutListsAndSelection()
        Dim part As New PartDoc()
        Dim plate As New Body2 With {.Name = "Plate", .Model = part}, rib As New Body2 With {.Name = "Rib", .Model = part}
        Dim skin As New Body2 With {.Name = "Skin", .Model = part, .BodyType = swBodyType_e.swSheetBody}
        part.SolidBodies.AddRange({plate, rib})
        part.SheetBodies.Add(skin)
        part.HiddenBodies.Add(rib)
        ' Name lookup ignores case, finds hidden bodies and searches solid bodies by default.
        Assert.Same(rib, CTPart.GetBodyByName(part, "RIB"))
        Assert.Same(skin, CTPart.GetBodyByName(part, "skin", swBodyType_e.swSheetBody))
        ' A sheet body is found only when the sheet type is asked for.
        Assert.Null(CTPart.GetBodyByName(part, "Skin"))
        ' Plate appears in both cut-list folders and Rib only in the second.
        Dim cut1 = Folder("CutListFolder", plate), cut2 = Folder("CutListFolder", plate, rib)
        Dim solids = Folder("SolidBodyFolder"), surfaces = Folder("SurfaceBodyFolder")
        solids.SubFeatures.AddRange({New Feature With {.TypeName = "Sketch"}, cut1, cut2})
        part.Features.AddRange({New Feature With {.TypeName = "OriginProfileFeature"}, surfaces, solids})
        ' Folders are found by TypeName among the top-level features, skipping the others.
        Assert.Same(solids, CTPart.GetBodyFolderFeature(part, CTPart.BodyFolderType.Solid))
        Assert.Same(surfaces, CTPart.GetBodyFolderFeature(part, CTPart.BodyFolderType.Surface))
        Assert.Null(CTPart.GetBodyFolderFeature(New PartDoc(), CTPart.BodyFolderType.Solid))
        Assert.Null(CTPart.GetBodyFolderFeature(Nothing, CTPart.BodyFolderType.Solid))
        ' A body's cut list is the first folder that lists it.
        Assert.Same(cut1, CTPart.GetBodysCutListFeature(part, "Plate"))
        Assert.Same(cut2, CTPart.GetBodysCutListFeature(part, "Rib"))
        ' Unlike GetBodyByName, the cut-list lookup matches names with case.
        Assert.Null(CTPart.GetBodysCutListFeature(part, "rib"))
        Assert.Null(CTPart.GetBodysCutListFeature(New PartDoc(), "Plate"))
        Assert.Equal(Of Object)({plate, rib}, CTPart.GetBodies(part, CTPart.BodyType.Solid, False))
        Assert.Equal(Of Object)({skin}, CTPart.GetBodies(part, CTPart.BodyType.Sheet, False))
        ' With the fourth argument True, the hidden Rib is left out.
        Assert.Equal(Of Object)({plate}, CTPart.GetBodies(part, CTPart.BodyType.Solid, False, True))
        ' The third argument set to True selects the bodies it returns, and afterwards the
        ' selection holds exactly these three.
        Assert.Equal(Of Object)({plate, rib, skin}, CTPart.GetBodies(part, CTPart.BodyType.All, True))
        Assert.Equal(Of Object)({plate, rib, skin}, Selected(part))
        ' An assembly document gives Nothing.
        Assert.Null(CTPart.GetBodies(New AssemblyDoc(), CTPart.BodyType.All, False))
    End Sub

    Private Shared Function Folder(type As String, ParamArray bodies As Body2()) As Feature
        Dim bf As New BodyFolder()
        bf.Bodies.AddRange(bodies)
        ' The feature's type name decides which folder or cut-list search can find it, and the
        ' BodyFolder lists the given bodies.
        Return New Feature With {.TypeName = type, .SpecificFeature = bf}
    End Function

    Private Shared Function Selected(m As ModelDoc2) As Object()
        Dim sel = m.SelectionManager
        ' Selection indexes start at 1, and the same mark, -1, is passed to both the count and
        ' each lookup.
        Return Enumerable.Range(1, sel.GetSelectedObjectCount2(-1)).Select(Function(i) sel.GetSelectedObject6(i, -1)).ToArray()
    End Function

End Class
