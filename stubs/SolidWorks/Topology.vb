' Stand-in for SolidWorks topology and geometry (SolidWorks.Interop.sldworks).
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    Public Class Entity
        Public Model As ModelDoc2
        Public Component As Component2

        Public Function GetComponent() As Object
            Return Component
        End Function

        Public Function [Select](append As Boolean) As Boolean
            Return Select2(append, 0)
        End Function

        Public Function Select2(append As Boolean, mark As Integer) As Boolean
            Return Model IsNot Nothing AndAlso Model.SelectionManager.AddSelection(Me, append, mark)
        End Function

        Public Function Select4(append As Boolean, data As SelectData) As Boolean
            Return Select2(append, 0)
        End Function
    End Class

    Public Class Vertex
        Inherits Entity
        Public Point As Double() = {0, 0, 0}

        Public Function GetPoint() As Double()
            Return CType(Point.Clone(), Double())
        End Function
    End Class

    Public Class CurveParamData
        Public Property UMinValue As Double
        Public Property UMaxValue As Double
    End Class

    Public Class Edge
        Inherits Entity
        ' The edge runs along Curve from parameter UMin to UMax.
        Public Curve As Curve
        Public UMin As Double
        Public UMax As Double

        Public Function GetCurve() As Object
            Return Curve
        End Function

        Public Function GetCurveParams3() As CurveParamData
            If Curve Is Nothing Then Return Nothing
            Return New CurveParamData With {.UMinValue = UMin, .UMaxValue = UMax}
        End Function
    End Class

    Public Class CoEdge
        Public Edge As Edge
        Public Partner As CoEdge
        Public [Loop] As Loop2
        ' True when the coedge runs against its edge (from UMax to UMin).
        Public Reversed As Boolean

        Public Function GetPartner() As CoEdge
            Return Partner
        End Function

        Public Function GetLoop() As Loop2
            Return [Loop]
        End Function

        Public Function GetNext() As CoEdge
            Dim i = [Loop].CoEdges.IndexOf(Me)
            Return [Loop].CoEdges((i + 1) Mod [Loop].CoEdges.Count)
        End Function

        Friend ReadOnly Property StartParam As Double
            Get
                Return If(Reversed, Edge.UMax, Edge.UMin)
            End Get
        End Property

        Friend ReadOnly Property EndParam As Double
            Get
                Return If(Reversed, Edge.UMin, Edge.UMax)
            End Get
        End Property

        ' Host layout: start point, end point, start and end parameters, sense, curve type.
        Public Function GetCurveParams() As Double()
            Dim c = Edge.Curve, p0 = c.PointAt(StartParam), p1 = c.PointAt(EndParam)
            Return {p0(0), p0(1), p0(2), p1(0), p1(1), p1(2), StartParam, EndParam, If(Reversed, 0, 1), c.Identity()}
        End Function

        ' Host layout: point, then the tangent in the coedge's direction.
        Public Function Evaluate(param As Double) As Double()
            Dim p = Edge.Curve.PointAt(param), t = Edge.Curve.TangentAt(param)
            Dim s = If(Reversed, -1, 1)
            Return {p(0), p(1), p(2), s * t(0), s * t(1), s * t(2)}
        End Function
    End Class

    Public Class Loop2
        Public Face As Face2
        Public ReadOnly CoEdges As New List(Of CoEdge)

        Public Function GetFirstCoEdge() As CoEdge
            Return If(CoEdges.Count = 0, Nothing, CoEdges(0))
        End Function

        Public Function GetEdges() As Object
            If CoEdges.Count = 0 Then Return Nothing
            Return CoEdges.Select(Function(c) CObj(c.Edge)).ToArray()
        End Function

        Public Function GetNext() As Loop2
            If Face Is Nothing Then Return Nothing
            Dim i = Face.Loops.IndexOf(Me)
            Return If(i + 1 < Face.Loops.Count, Face.Loops(i + 1), Nothing)
        End Function

        Public Function GetFace() As Face2
            Return Face
        End Function

        ' A planar face's outer loop encloses the largest area; elsewhere the first loop is outer.
        Public Function IsOuter() As Boolean
            If Face Is Nothing Then Return True
            If Face.Surface Is Nothing OrElse Not Face.Surface.IsPlane() Then Return Face.Loops.IndexOf(Me) = 0
            Return Face.Loops.All(Function(l) l.PlanarArea() <= PlanarArea())
        End Function

        ' |enclosed area| from the exact integral of p x dp along the coedges.
        Friend Function PlanarArea() As Double
            Dim v(2) As Double
            For Each ce In CoEdges
                Dim w = ce.Edge.Curve.CrossIntegral(ce.StartParam, ce.EndParam)
                For k = 0 To 2 : v(k) += w(k) / 2 : Next
            Next
            Dim n = Geo.Unit(Face.Surface.Normal)
            Return Math.Abs(Geo.Dot(v, n))
        End Function
    End Class

    Public Class Face2
        Inherits Entity
        Public Surface As Surface
        Public Body As Body2
        Public Feature As Feature
        Public ReadOnly Loops As New List(Of Loop2)

        Public Function GetSurface() As Object
            Return Surface
        End Function

        Public Function GetFirstLoop() As Loop2
            Return If(Loops.Count = 0, Nothing, Loops(0))
        End Function

        Public Function GetBody() As Object
            Return Body
        End Function

        Public Function GetFeature() As Object
            Return Feature
        End Function

        Public Function GetEdges() As Object
            Dim edges = Loops.SelectMany(Function(l) l.CoEdges).Select(Function(c) CObj(c.Edge)).Distinct().ToArray()
            Return If(edges.Length = 0, Nothing, edges)
        End Function

        ' The unit normal of a planar face; zeros for any other face.
        Public ReadOnly Property Normal As Double()
            Get
                If Surface Is Nothing OrElse Not Surface.IsPlane() Then Return {0, 0, 0}
                Return Geo.Unit(Surface.Normal)
            End Get
        End Property

        ' Plane: outer loop minus the holes. Cylinder: the loops unrolled onto (arc length, height);
        ' loops must run as the host orients them (opposite ways round a full cylinder).
        Public Function GetArea() As Double
            If Surface Is Nothing OrElse Loops.Count = 0 Then Return 0
            If Surface.IsPlane() Then
                Dim areas = Loops.Select(Function(l) l.PlanarArea()).ToList()
                Return 2 * areas.Max() - areas.Sum()
            End If
            If Not Surface.IsCylinder() Then Return 0
            Dim a = 0.0
            For Each ce In Loops.SelectMany(Function(l) l.CoEdges)
                Dim c = ce.Edge.Curve, n = If(c.Identity() = swCurveTypes_e.LINE_TYPE, 1, 256)
                Dim t0 = ce.StartParam, dt = (ce.EndParam - t0) / n
                Dim prev = Surface.Unroll(c.PointAt(t0))
                For i = 1 To n
                    Dim cur = Surface.Unroll(c.PointAt(t0 + i * dt))
                    Dim dth = cur(0) - prev(0)
                    If dth > Math.PI Then dth -= 2 * Math.PI
                    If dth < -Math.PI Then dth += 2 * Math.PI
                    a += (cur(1) + prev(1)) / 2 * dth * Surface.Radius
                    prev = cur
                Next
            Next
            Return Math.Abs(a)
        End Function

        ' Host layout: minimum corner, then maximum corner, of the face's boundary.
        Public Function GetBox() As Double()
            Dim box = {Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue, Double.MinValue}
            For Each ce In Loops.SelectMany(Function(l) l.CoEdges)
                ce.Edge.Curve.ExtendBox(ce.Edge.UMin, ce.Edge.UMax, box)
            Next
            Return box
        End Function
    End Class

    Public Class Body2
        Public Name As String
        Public Model As ModelDoc2
        ' swBodyType_e value.
        Public BodyType As Integer = swBodyType_e.swSolidBody
        Public Visible As Boolean = True
        Public SheetMetal As Boolean
        Public ReadOnly Faces As New List(Of Face2)

        Public Shadows Function [GetType]() As Integer
            Return BodyType
        End Function

        Public Function IsSheetMetal() As Boolean
            Return SheetMetal
        End Function

        Public Function GetFaces() As Object
            Return If(Faces.Count = 0, Nothing, Faces.Cast(Of Object)().ToArray())
        End Function

        Public Function GetEdges() As Object
            Dim edges = Faces.SelectMany(Function(f) f.Loops).SelectMany(Function(l) l.CoEdges).Select(Function(c) CObj(c.Edge)).Distinct().ToArray()
            Return If(edges.Length = 0, Nothing, edges)
        End Function

        Public Function [Select](append As Boolean, mark As Integer) As Boolean
            Return Model IsNot Nothing AndAlso Model.SelectionManager.AddSelection(Me, append, mark)
        End Function
    End Class

    ' A line, circle or ellipse. Line: RootPoint + t * Direction. Circle and ellipse:
    ' Center + cos(t) * A + sin(t) * B, with A along RefDirection (circle) or MajorAxis (ellipse).
    Public Class Curve
        Public Kind As swCurveTypes_e
        Public RootPoint As Double()
        Public Direction As Double()
        Public Center As Double()
        Public Axis As Double()
        Public Radius As Double
        Public RefDirection As Double()
        Public MajorRadius As Double
        Public MajorAxis As Double()
        Public MinorRadius As Double
        Public MinorAxis As Double()

        Public Shared Function Line(rootPoint As Double(), direction As Double()) As Curve
            Return New Curve With {.Kind = swCurveTypes_e.LINE_TYPE, .RootPoint = rootPoint, .Direction = direction}
        End Function

        Public Shared Function Circle(center As Double(), axis As Double(), radius As Double, Optional refDirection As Double() = Nothing) As Curve
            Return New Curve With {.Kind = swCurveTypes_e.CIRCLE_TYPE, .Center = center, .Axis = axis, .Radius = radius, .RefDirection = refDirection}
        End Function

        Public Shared Function Ellipse(center As Double(), majorRadius As Double, majorAxis As Double(), minorRadius As Double, minorAxis As Double()) As Curve
            Return New Curve With {.Kind = swCurveTypes_e.ELLIPSE_TYPE, .Center = center, .MajorRadius = majorRadius, .MajorAxis = majorAxis, .MinorRadius = minorRadius, .MinorAxis = minorAxis}
        End Function

        Public Function Identity() As Integer
            Return Kind
        End Function

        Public Function GetLength3(startParam As Double, endParam As Double) As Double
            If Kind = swCurveTypes_e.LINE_TYPE Then Return Math.Abs(endParam - startParam) * Geo.Norm(Direction)
            ' Simpson's rule on |dP/dt|: exact for a circle, converged for an ellipse.
            Dim n = 2000, h = (endParam - startParam) / n, sum = 0.0
            For i = 0 To n
                Dim w = If(i = 0 OrElse i = n, 1, If(i Mod 2 = 1, 4, 2))
                sum += w * Geo.Norm(TangentAt(startParam + i * h))
            Next
            Return Math.Abs(sum * h / 3)
        End Function

        ' The conic's A and B vectors.
        Private Function Frame() As Double()()
            If Kind = swCurveTypes_e.ELLIPSE_TYPE Then
                Return {Geo.Scale(Geo.Unit(MajorAxis), MajorRadius), Geo.Scale(Geo.Unit(MinorAxis), MinorRadius)}
            End If
            Dim n = Geo.Unit(Axis), u = RefDirection
            If u Is Nothing Then u = If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})
            u = Geo.Unit(Geo.Sub(u, Geo.Scale(n, Geo.Dot(u, n))))
            Return {Geo.Scale(u, Radius), Geo.Scale(Geo.Cross(n, u), Radius)}
        End Function

        Friend Function PointAt(t As Double) As Double()
            If Kind = swCurveTypes_e.LINE_TYPE Then Return Geo.Add(RootPoint, Geo.Scale(Direction, t))
            Dim f = Frame()
            Return Geo.Add(Center, Geo.Add(Geo.Scale(f(0), Math.Cos(t)), Geo.Scale(f(1), Math.Sin(t))))
        End Function

        Friend Function TangentAt(t As Double) As Double()
            If Kind = swCurveTypes_e.LINE_TYPE Then Return CType(Direction.Clone(), Double())
            Dim f = Frame()
            Return Geo.Add(Geo.Scale(f(0), -Math.Sin(t)), Geo.Scale(f(1), Math.Cos(t)))
        End Function

        ' The integral of P x dP from t0 to t1 (twice the swept vector area).
        Friend Function CrossIntegral(t0 As Double, t1 As Double) As Double()
            Dim p0 = PointAt(t0), p1 = PointAt(t1)
            If Kind = swCurveTypes_e.LINE_TYPE Then Return Geo.Cross(p0, p1)
            Dim f = Frame()
            Return Geo.Add(Geo.Cross(Center, Geo.Sub(p1, p0)), Geo.Scale(Geo.Cross(f(0), f(1)), t1 - t0))
        End Function

        ' Grows box (min corner, max corner) by the curve between t0 and t1, conic extremes included.
        Friend Sub ExtendBox(t0 As Double, t1 As Double, box As Double())
            Dim ts As New List(Of Double) From {t0, t1}
            If Kind <> swCurveTypes_e.LINE_TYPE Then
                Dim f = Frame(), lo = Math.Min(t0, t1), hi = Math.Max(t0, t1)
                For k = 0 To 2
                    Dim t = Math.Atan2(f(1)(k), f(0)(k))
                    t -= Math.Ceiling((t - lo) / Math.PI) * Math.PI
                    While t <= hi
                        If t >= lo Then ts.Add(t)
                        t += Math.PI
                    End While
                Next
            End If
            For Each t In ts
                Dim p = PointAt(t)
                For k = 0 To 2
                    box(k) = Math.Min(box(k), p(k))
                    box(k + 3) = Math.Max(box(k + 3), p(k))
                Next
            Next
        End Sub
    End Class

    ' A plane (RootPoint, Normal) or a cylinder (RootPoint on the axis, Axis, Radius).
    Public Class Surface
        Public IsPlaneSurface As Boolean
        Public IsCylinderSurface As Boolean
        Public RootPoint As Double()
        Public Normal As Double()
        Public Axis As Double()
        Public Radius As Double

        Public Shared Function Plane(rootPoint As Double(), normal As Double()) As Surface
            Return New Surface With {.IsPlaneSurface = True, .RootPoint = rootPoint, .Normal = normal}
        End Function

        Public Shared Function Cylinder(rootPoint As Double(), axis As Double(), radius As Double) As Surface
            Return New Surface With {.IsCylinderSurface = True, .RootPoint = rootPoint, .Axis = axis, .Radius = radius}
        End Function

        Public Function IsPlane() As Boolean
            Return IsPlaneSurface
        End Function

        Public Function IsCylinder() As Boolean
            Return IsCylinderSurface
        End Function

        ' Host layout: normal, then root point.
        Public ReadOnly Property PlaneParams As Double()
            Get
                If Not IsPlaneSurface Then Return Nothing
                Return {Normal(0), Normal(1), Normal(2), RootPoint(0), RootPoint(1), RootPoint(2)}
            End Get
        End Property

        ' Host layout: normal, principal direction 1, principal direction 2, curvature 1, curvature 2.
        Public Function EvaluateAtPoint(x As Double, y As Double, z As Double) As Double()
            Dim n As Double(), d1 As Double(), d2 As Double(), k1 = 0.0
            If IsPlaneSurface Then
                n = Geo.Unit(Normal)
                d1 = Geo.Unit(Geo.Cross(n, If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})))
                d2 = Geo.Cross(n, d1)
            ElseIf IsCylinderSurface Then
                d2 = Geo.Unit(Axis)
                Dim r = Geo.Sub(New Double() {x, y, z}, RootPoint)
                n = Geo.Unit(Geo.Sub(r, Geo.Scale(d2, Geo.Dot(r, d2))))
                d1 = Geo.Cross(d2, n)
                k1 = 1 / Radius
            Else
                Return Nothing
            End If
            Return {n(0), n(1), n(2), d1(0), d1(1), d1(2), d2(0), d2(1), d2(2), k1, 0}
        End Function

        ' A point on a cylinder as (angle about the axis, height along it).
        Friend Function Unroll(p As Double()) As Double()
            Dim ax = Geo.Unit(Axis), r = Geo.Sub(p, RootPoint)
            Dim u = Geo.Unit(Geo.Cross(ax, If(Math.Abs(ax(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})))
            Dim v = Geo.Cross(ax, u)
            Return {Math.Atan2(Geo.Dot(r, v), Geo.Dot(r, u)), Geo.Dot(r, ax)}
        End Function
    End Class

    Friend NotInheritable Class Geo
        Shared Function Add(a As Double(), b As Double()) As Double()
            Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
        End Function

        Shared Function [Sub](a As Double(), b As Double()) As Double()
            Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
        End Function

        Shared Function Scale(a As Double(), s As Double) As Double()
            Return {a(0) * s, a(1) * s, a(2) * s}
        End Function

        Shared Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function

        Shared Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function

        Shared Function Norm(a As Double()) As Double
            Return Math.Sqrt(Dot(a, a))
        End Function

        Shared Function Unit(a As Double()) As Double()
            Return Scale(a, 1 / Norm(a))
        End Function
    End Class

End Namespace
