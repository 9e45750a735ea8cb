Imports SolidWorks.Interop.sldworks

Public Class CTMath

    Public Class CTPoint
        ReadOnly Property Coordinates As Double()
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
        ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
            ' Coordinates is a new array, so later changes to the caller's values do not reach
            ' this point.
            Me.Coordinates = {x, y, z}
        End Sub

        Public Sub New(coords As Double())
            ' Only exactly three coordinates are accepted.
            If Not coords.Length = 3 Then Throw New ArgumentException
            Me.X = coords(0)
            Me.Y = coords(1)
            Me.Z = coords(2)
            ' The values are copied into a new array, so changing coords afterwards does not
            ' affect this point.
            Me.Coordinates = {coords(0), coords(1), coords(2)}
        End Sub

        Sub Transform(app As SldWorks, xform As MathTransform)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            Dim ptMath0 = CType(swMath.CreatePoint(Me.Coordinates), MathPoint)
            Dim ptMath1 = CType(ptMath0.MultiplyTransform(xform), MathPoint)
            ' The ReadOnly properties are replaced through their backing fields with the
            ' transformed point.
            Me._Coordinates = ptMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub

        Sub Transform(app As SldWorks, comp As Component2)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            Dim xform As MathTransform = comp.Transform2
            Dim ptMath0 = CType(swMath.CreatePoint(Me.Coordinates), MathPoint)
            Dim ptMath1 = CType(ptMath0.MultiplyTransform(xform), MathPoint)
            Me._Coordinates = ptMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub

        Sub Transform(app As SldWorks, view As View)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            ' ModelToViewTransform maps model coordinates into the drawing view's coordinates.
            Dim xform As MathTransform = view.ModelToViewTransform
            Dim ptMath0 = CType(swMath.CreatePoint(Me.Coordinates), MathPoint)
            Dim ptMath1 = CType(ptMath0.MultiplyTransform(xform), MathPoint)
            Me._Coordinates = ptMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub
    End Class

    Public Class CTVector
        ReadOnly Property Coordinates As Double()
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
        ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.Coordinates = {x, y, z}
        End Sub

        Public Sub New(coords As Double())
            ' Only exactly three components are accepted.
            If Not coords.Length = 3 Then Throw New ArgumentException
            Me.X = coords(0)
            Me.Y = coords(1)
            Me.Z = coords(2)
            Me.Coordinates = {coords(0), coords(1), coords(2)}
        End Sub

        Sub Transform(app As SldWorks, xform As MathTransform)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            ' A MathVector takes rotation and scale from the transform but no translation, unlike
            ' the point version.
            Dim vecMath0 = CType(swMath.CreateVector(Me.Coordinates), MathVector)
            Dim vecMath1 = CType(vecMath0.MultiplyTransform(xform), MathVector)
            Me._Coordinates = vecMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub

        Sub Transform(app As SldWorks, comp As Component2)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            ' Transform2 places the component's part coordinates into the assembly.
            Dim xform As MathTransform = comp.Transform2
            Dim vecMath0 = CType(swMath.CreateVector(Me.Coordinates), MathVector)
            Dim vecMath1 = CType(vecMath0.MultiplyTransform(xform), MathVector)
            Me._Coordinates = vecMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub

        Sub Transform(app As SldWorks, view As View)
            Dim swMath = CType(app.GetMathUtility, MathUtility)
            Dim xform As MathTransform = view.ModelToViewTransform
            Dim vecMath0 = CType(swMath.CreateVector(Me.Coordinates), MathVector)
            Dim vecMath1 = CType(vecMath0.MultiplyTransform(xform), MathVector)
            Me._Coordinates = vecMath1.ArrayData
            Me._X = Me._Coordinates(0) : Me._Y = Me._Coordinates(1) : Me._Z = Me._Coordinates(2)
        End Sub
    End Class

    Public Shared Function GetDistanceBetweenTwoPoints(pt1 As CTPoint, pt2 As CTPoint) As Double
        Return Math.Sqrt(Math.Pow(pt2.X - pt1.X, 2) +
                         Math.Pow(pt2.Y - pt1.Y, 2) +
                         Math.Pow(pt2.Z - pt1.Z, 2))
    End Function


    ''' <summary>
    ''' Compares a single set of value tuples.
    ''' </summary>
    ''' <returns>True if within tolerance.</returns>
    Public Shared Function CompareArrays(arr1 As Double(),
                                         arr2 As Double(),
                                         tolerancePct As Double,
                                         decimals As Integer) As Boolean

        ' Arrays of different length never match. Two empty arrays match.
        If arr1.Length <> arr2.Length Then Return False

        For i = 0 To arr1.Length - 1
            ' Each arr1 element is the reference for its own percentage. The loop stops at the
            ' first element outside tolerance.
            If Not IsWithinTolerance(arr1(i), arr2(i), tolerancePct, decimals) Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Determines if value 2 is within tolerance of value 1.
    ''' </summary>
    ''' <returns>True if within tolerance</returns>
    Public Shared Function IsWithinTolerance(value1 As Double, value2 As Double,
                                             tolerancePct As Double, decimals As Integer) As Boolean

        ' The allowed difference is a percentage of |value1| only, so swapping the arguments can
        ' change the result. For example, value1 = 200 at 5% allows 10. value2 = 209.4 differs by
        ' 9.4 and passes. When value1 = 0, only a difference that rounds to zero passes.
        Dim fltMaxDif As Double = Math.Round(Math.Abs(value1) * tolerancePct * 0.01, decimals)
        ' Both differences are rounded to the same number of decimals, so a gap below that
        ' precision counts as zero.
        Dim fltActualDif As Double = Math.Round(Math.Abs(value1 - value2), decimals)

        If fltActualDif <= fltMaxDif Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Gets the angle between two vectors.
    ''' </summary>
    ''' <param name="firstVector">The first vector.</param>
    ''' <param name="secondVector">The second vector.</param>
    ''' <returns>The angle in radians.</returns>
    Public Shared Function GetAngleBetweenVectors(firstVector As MathVector,
                                                  secondVector As MathVector) As Double

        Try
            Dim cosAngle As Double
            ' A zero-length vector makes this 0/0, which is NaN in Double arithmetic. NaN matches
            ' neither test below, so the result is NaN.
            cosAngle = (firstVector.Dot(secondVector)) /
                        (firstVector.GetLength * secondVector.GetLength())
            'These two if statements fix error for 0 and 180 degree angles
            If cosAngle >= 1 Then
                Return 0
            ElseIf cosAngle <= -1 Then
                ' Pi is the angle between opposite vectors.
                Return Math.PI
            Else
                ' This is arccos(cosAngle) written with Atan. For example, cosAngle = 0 gives
                ' Atan(0) + Pi/2 = Pi/2. At 1 or -1, or past them by rounding, the square root is
                ' zero or NaN, so those cases are returned first.
                Return Math.Atan(cosAngle * -1 / Math.Sqrt(cosAngle * -1 * cosAngle + 1)) +
            Math.PI / 2
            End If

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            ' Callers get NaN after the message has been shown. Any comparison with NaN is False,
            ' so test with Double.IsNaN.
            Return Double.NaN
        End Try

    End Function

    Public Shared Function ConverRadianToDegree(angle As Double) As Double
        ' For example, Pi / 2 gives 90.
        Return angle * 180 / Math.PI
    End Function


    ''' <summary>
    ''' Gets the perpendicular distance between a point in space and the two 
    ''' end points of line. Unsolvable result will be returned if the projection of 
    ''' the point on the line is outside the extents of the line.
    ''' </summary>
    ''' <param name="swApp">The swApp.</param>
    ''' <param name="point">The point.</param>
    ''' <param name="lineStartPoint">Starting point of the line.</param>
    ''' <param name="lineEndPoint">End point of the line.</param>
    ''' <returns>The perpendicular distance between the point and the line.</returns>
    Public Shared Function GetPerpendicularDistanceBetweenPointInSpaceAndEndPointsOfLine _
    (swApp As SldWorks,
     point As CTPoint,
     lineStartPoint As CTPoint,
     lineEndPoint As CTPoint) As Double

        Try
            Dim arrayCoords(2) As Double

            Dim swMath As MathUtility = swApp.GetMathUtility
            arrayCoords(0) = lineEndPoint.X - lineStartPoint.X
            arrayCoords(1) = lineEndPoint.Y - lineStartPoint.Y
            arrayCoords(2) = lineEndPoint.Z - lineStartPoint.Z
            Dim line As MathVector = swMath.CreateVector(arrayCoords)

            arrayCoords(0) = point.X - lineStartPoint.X
            arrayCoords(1) = point.Y - lineStartPoint.Y
            arrayCoords(2) = point.Z - lineStartPoint.Z
            Dim pointToLine As MathVector = swMath.CreateVector(arrayCoords)

            Dim ang As Double = GetAngleBetweenVectors(line, pointToLine)
            Dim hypotenuse As Double = GetDistanceBetweenTwoPoints(lineStartPoint, point)
            ' Because sin is the same for an angle and its supplement, this is the distance to the
            ' whole line through both points. For example, start (0,0,0), end (10,0,0) and point
            ' (3,4,0) give a hypotenuse of 5, cos = 30 / 50 = 0.6, sin = 0.8 and a distance of 4.
            ' A point equal to the start gives NaN.
            Return hypotenuse * Math.Sin(ang)

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try

    End Function


    ''' <summary>
    ''' Gets the perpendicular distance between a point in space and any plane.
    ''' </summary>
    ''' <param name="swApp">The swApp.</param>
    ''' <param name="plane">The plane. Can be a face, surface or plane feature.</param>
    ''' <param name="point">The point. Can be a sketch point, sketch end point or a vertex.</param>
    ''' <returns>The perpendicular distance between the point and plane.</returns>
    Public Shared Function GetPerpendicularDistanceBetweenPointInSpaceAndPlane _
    (swApp As SldWorks,
     plane As Object,
     point As Object) As Double

        Try
            'Getting the general equation of the plane
            If plane Is Nothing OrElse point Is Nothing Then Return Double.NaN
            Dim dblPlaneCoords = GetPlaneParameters(swApp, plane)
            If dblPlaneCoords Is Nothing Then Return Double.NaN

            Dim dblPointCoords = GetPointParameters(swApp, point)
            If dblPointCoords Is Nothing Then Return Double.NaN
            Dim A As Double = dblPlaneCoords(0)
            Dim B As Double = dblPlaneCoords(1)
            Dim C As Double = dblPlaneCoords(2)
            ' The plane array holds the normal in 0 to 2 and a point on the plane in 3 to 5. D =
            ' -(n . p) makes n . x + D = 0 for every x on the plane.
            Dim D As Double = (-A * dblPlaneCoords(3)) - (B * dblPlaneCoords(4)) - (C * dblPlaneCoords(5))

            ' This is |n . q + D| / |n|, so the normal does not need unit length. For example, n =
            ' (0,0,2), p = (0,0,1) and q = (0,0,4) give D = -2 and |8 - 2| / 2 = 3.
            Return Math.Abs(A * dblPointCoords(0) + B * dblPointCoords(1) +
                            C * dblPointCoords(2) + D) / Math.Sqrt _
                (Math.Pow(A, 2) + Math.Pow(B, 2) + Math.Pow(C, 2))

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try

    End Function


    ''' <summary>
    ''' Gets the perpendicular distance between two parallel planes.
    ''' </summary>
    ''' <param name="swApp">The swApp.</param>
    ''' <param name="firstPlane">The first plane. Can be a face, surface or plane feature.</param>
    ''' <param name="secondPlane">The second plane. Can be a face, surface or plane feature.</param>
    ''' <returns>The perpendicular distance between the two parallel planes.</returns>
    Public Shared Function GetPerpendicularDistanceBetweenParallelPlanes _
    (swApp As SldWorks,
     firstPlane As Object,
     secondPlane As Object) As Double

        Try
            'Getting the general equation of the plane
            If firstPlane Is Nothing OrElse secondPlane Is Nothing Then Return Double.NaN
            Dim dblFirstPlaneCoords = GetPlaneParameters(swApp, firstPlane)
            If dblFirstPlaneCoords Is Nothing Then Return Double.NaN
            Dim dblSecondPlaneCoords = GetPlaneParameters(swApp, secondPlane)
            If dblSecondPlaneCoords Is Nothing Then Return Double.NaN
            If Not ArePlanesParallel(swApp, dblFirstPlaneCoords, dblSecondPlaneCoords) _
                Then Return Double.NaN

            Dim A As Double = dblFirstPlaneCoords(0)
            Dim B As Double = dblFirstPlaneCoords(1)
            Dim C As Double = dblFirstPlaneCoords(2)
            Dim D As Double = (-A * dblFirstPlaneCoords(3)) - (B * dblFirstPlaneCoords(4)) -
                (C * dblFirstPlaneCoords(5))
            ' The second plane's point is put into the first plane's equation. This is only valid
            ' because both normals were checked to be parallel above.
            Return Math.Abs(A * dblSecondPlaneCoords(3) + B * dblSecondPlaneCoords(4) +
                            C * dblSecondPlaneCoords(5) + D) / Math.Sqrt _
                (Math.Pow(A, 2) + Math.Pow(B, 2) + Math.Pow(C, 2))

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            Return Double.NaN
        End Try

    End Function


    ''' <summary>
    ''' Tests if the two planes are parallel.
    ''' </summary>
    ''' <param name="swApp">The sw application.</param>
    ''' <param name="firstPlaneParam">The first plane parameters.</param>
    ''' <param name="secondPlaneParam">The second plane parameters.</param>
    ''' <returns>Boolean.</returns>
    Private Shared Function ArePlanesParallel _
    (swApp As SldWorks, firstPlaneParam As Double(),
     secondPlaneParam As Double()) As Boolean

        Try
            'Getting the dot product of normal vectors of the two planes.
            Dim normalCoords(2) As Double
            Dim swMath As MathUtility = swApp.GetMathUtility
            normalCoords(0) = firstPlaneParam(0)
            normalCoords(1) = firstPlaneParam(1)
            normalCoords(2) = firstPlaneParam(2)
            Dim firstNormalVector As MathVector = swMath.CreateVector(normalCoords)

            normalCoords(0) = secondPlaneParam(0)
            normalCoords(1) = secondPlaneParam(1)
            normalCoords(2) = secondPlaneParam(2)
            Dim secondNormalVector As MathVector = swMath.CreateVector(normalCoords)

            Dim theta As Double = Math.Round(GetAngleBetweenVectors _
                                                 (firstNormalVector, secondNormalVector), 4)
            ' Both 0 and Pi count as parallel, so normals pointing in opposite directions still
            ' pass. Rounding to 4 places makes the match Pi to 3.1416 and allows tiny angle noise.
            If theta = 0 OrElse theta = Math.Round(Math.PI, 4) Then Return True

            Return False

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            ' Any failure counts as not parallel, so the caller returns NaN.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets a point's parameters as an array of double.
    ''' </summary>
    ''' <param name="swApp">The swApp.</param>
    ''' <param name="point">The point. Can be a sketch point, sketch end point or a vertex.</param>
    ''' <returns>Point parameters as a Double() array.</returns>
    Private Shared Function GetPointParameters(swApp As SldWorks,
                                       point As Object) As Double()

        Dim ent As Entity = Nothing
        Dim swSketch As Sketch = Nothing
        Dim Comp As Component2 = Nothing
        Dim PointMath As MathPoint = Nothing

        Try
            Dim dblCoords(2) As Double

            Dim swMath As MathUtility
            ' TypeOf also matches the runtime wrapper classes the host hands out.
            If TypeOf point Is SketchPoint Then
                Dim sktPoint = CType(point, SketchPoint)
                Dim refType As Integer = -1
                swSketch = sktPoint.GetSketch
                ent = swSketch.GetReferenceEntity(refType)
                dblCoords(0) = sktPoint.X
                dblCoords(1) = sktPoint.Y
                dblCoords(2) = sktPoint.Z

            ElseIf TypeOf point Is Vertex Then
                Dim vrtx = CType(point, Vertex)
                ent = point
                dblCoords = vrtx.GetPoint

            Else
                ' Any other type gives Nothing, which callers turn into NaN.
                Return Nothing
            End If

            'Transform coordinates
            swMath = CType(swApp.GetMathUtility, MathUtility)
            PointMath = CType(swMath.CreatePoint(dblCoords), MathPoint)
            If Not swSketch Is Nothing Then
                ' Sketch point coordinates are in sketch space. The inverse of
                ' ModelToSketchTransform takes them to model space. This must happen before the
                ' component transform, which expects model coordinates.
                PointMath = CType(PointMath.MultiplyTransform _
                                  (swSketch.ModelToSketchTransform.Inverse), MathPoint)
            End If

            ' For a sketch point, ent is the sketch's reference entity. For a vertex, it is the
            ' vertex itself. Either way, its component decides whether the point is moved into
            ' assembly space.
            Comp = CType(ent.GetComponent, Component2)
            If Not Comp Is Nothing Then
                PointMath = CType(PointMath.MultiplyTransform _
                                  (Comp.Transform2), MathPoint)
            End If

            Return PointMath.ArrayData

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Gets a plane's parameters as an array of double.
    ''' </summary>
    ''' <param name="swApp">The swApp.</param>
    ''' <param name="plane">The plane. Can be a face, surface or plane feature.</param>
    ''' <returns>Plane parameters as a Double() array.</returns>
    Private Shared Function GetPlaneParameters(swApp As SldWorks,
                                               plane As Object) As Double()

        Dim normalVector As MathVector = Nothing
        Dim pointOnPlane As MathPoint = Nothing
        ' Layout: 0 to 2 hold the normal and 3 to 5 a point on the plane, both in assembly space
        ' when the entity belongs to a component.
        Dim retArr(0 To 5) As Double
        Dim swMath As MathUtility

        Try
            Dim pointCoords(2) As Double
            Dim arrayCoords(2) As Double
            ' Only an entity belongs to a component; a Surface is not an entity.
            Dim refEnt As Entity = TryCast(plane, Entity)
            Dim comp As Component2 = If(refEnt Is Nothing, Nothing, CType(refEnt.GetComponent, Component2))

            swMath = CType(swApp.GetMathUtility, MathUtility)
            If TypeOf plane Is Face2 Then
                Dim refFace As Face2 = CType(plane, Face2)
                Dim refSurf As Surface = CType(refFace.GetSurface, Surface)
                ' A face that is not planar has no plane parameters, so Nothing is returned.
                If Not refSurf.IsPlane Then Return Nothing
                ' PlaneParams holds the normal in 0 to 2 and a point in 3 to 5, which is the same
                ' split as retArr.
                arrayCoords(0) = CType(refSurf.PlaneParams, Double())(0)
                arrayCoords(1) = CType(refSurf.PlaneParams, Double())(1)
                arrayCoords(2) = CType(refSurf.PlaneParams, Double())(2)
                normalVector = CType(swMath.CreateVector(arrayCoords), MathVector)

                pointCoords(0) = CType(refSurf.PlaneParams, Double())(3)
                pointCoords(1) = CType(refSurf.PlaneParams, Double())(4)
                pointCoords(2) = CType(refSurf.PlaneParams, Double())(5)
                pointOnPlane = CType(swMath.CreatePoint(pointCoords), MathPoint)

            ElseIf TypeOf plane Is Surface Then
                Dim refSurf As Surface = CType(plane, Surface)
                If Not refSurf.IsPlane Then Return Nothing
                arrayCoords(0) = CType(refSurf.PlaneParams, Double())(0)
                arrayCoords(1) = CType(refSurf.PlaneParams, Double())(1)
                arrayCoords(2) = CType(refSurf.PlaneParams, Double())(2)
                normalVector = CType(swMath.CreateVector(arrayCoords), MathVector)

                pointCoords(0) = CType(refSurf.PlaneParams, Double())(3)
                pointCoords(1) = CType(refSurf.PlaneParams, Double())(4)
                pointCoords(2) = CType(refSurf.PlaneParams, Double())(5)
                pointOnPlane = CType(swMath.CreatePoint(pointCoords), MathPoint)

            ElseIf TypeOf plane Is Feature Then
                Dim feat As Feature = CType(plane, Feature)
                If feat.GetTypeName <> "RefPlane" Then Return Nothing
                Dim refPlane As RefPlane = feat.GetSpecificFeature2

                'Getting the normal vector of the plane.
                arrayCoords(0) = 0
                arrayCoords(1) = 0
                arrayCoords(2) = 1
                normalVector = CType(swMath.CreateVector(arrayCoords), MathVector)
                normalVector = CType(normalVector.MultiplyTransform(refPlane.Transform),
                                     MathVector)

                'Getting a point on the plane.
                pointCoords(0) = 0
                pointCoords(1) = 0
                pointCoords(2) = 0
                pointOnPlane = CType(swMath.CreatePoint(pointCoords), MathPoint)
                pointOnPlane = CType(pointOnPlane.MultiplyTransform(refPlane.Transform),
                                     MathPoint)
            Else
                Return Nothing
            End If

            'Getting the transform of componenet and multiplying with the normal vector
            'if refEnt is coming from a sub part.
            If Not comp Is Nothing Then
                ' The normal is a MathVector, so it is rotated by the component transform but not
                ' shifted. Only the point below takes the translation.
                normalVector = CType(normalVector.MultiplyTransform(comp.Transform2),
                                     MathVector)
            End If

            retArr(0) = CType(normalVector.ArrayData, Double())(0)
            retArr(1) = CType(normalVector.ArrayData, Double())(1)
            retArr(2) = CType(normalVector.ArrayData, Double())(2)

            'Getting the transform of componenet and multiplying with the point on plane
            'if refEnt is coming from a sub part.
            If Not comp Is Nothing Then
                pointOnPlane = CType(pointOnPlane.MultiplyTransform(comp.Transform2),
                                     MathPoint)
            End If
            retArr(3) = CType(pointOnPlane.ArrayData, Double())(0)
            retArr(4) = CType(pointOnPlane.ArrayData, Double())(1)
            retArr(5) = CType(pointOnPlane.ArrayData, Double())(2)

            Return retArr

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf &
                                  ex.Message & vbLf & vbLf &
                                  ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try

    End Function

End Class
