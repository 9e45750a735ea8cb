Option Explicit On

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' Contains SolidWorks topology helper functions and classes.
''' </summary>
Public Class CTTopology

    ''' <summary>
    ''' The geometry of an Edge.
    ''' </summary>
    Public Enum EdgeGeometry
        ''' <summary>
        ''' A linear Edge.
        ''' </summary>
        Line

        ''' <summary>
        ''' An arc Edge.
        ''' </summary>
        Arc

        ''' <summary>
        ''' An elliptic Edge.
        ''' </summary>
        Ellipse

        ''' <summary>
        ''' An undetermined Edge.
        ''' </summary>
        Undetermined
    End Enum

    ''' <summary>
    ''' The geometry of an Face.
    ''' </summary>
    Public Enum FaceGeometry
        ''' <summary>
        ''' A planar Face.
        ''' </summary>
        Plane

        ''' <summary>
        ''' A cylindric Face.
        ''' </summary>
        Cylinder

        ''' <summary>
        ''' An undetermined Face.
        ''' </summary>
        Undetermined
    End Enum

    ''' <summary>
    ''' The loop geometry of a Loop.
    ''' </summary>
    Public Enum LoopGeometry
        ''' <summary>
        ''' An outer loop.
        ''' </summary>
        Outer

        ''' <summary>
        ''' An inner loop.
        ''' </summary>
        Inner
    End Enum

    ''' <summary>
    ''' Provides custom base class for all Topology objects.
    ''' </summary>
    Public MustInherit Class CTTopologyObject

        ''' <summary>
        ''' The raw interop pointer.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Pointer As Object

        ''' <summary>
        ''' Creates a new <see cref="CTTopologyObject"/>.
        ''' </summary>
        ''' <param name="pointer">The raw interop pointer.</param>
        Public Sub New(pointer As Object)
            Me.Pointer = pointer
        End Sub

        ''' <summary>
        ''' Selects the object.
        ''' </summary>
        ''' <param name="append">True if the current selections are preserved, false otherwise.</param>
        ''' <returns>True if selection suceeded, false otherwise.</returns>
        Public Function SelectObject(append As Boolean) As Boolean
            ' Pointer is typed Object, so Select is resolved late. The type check keeps non-entity
            ' pointers away from it, and they report False without changing the current selection.
            If TypeOf Pointer Is Entity Then
                Return Pointer.Select(append)
            Else
                Return False
            End If
        End Function

    End Class

    ''' <summary>
    ''' Provides custom base class for all Topology entities.
    ''' </summary>
    Public MustInherit Class CTTopologyEntity
        Inherits CTTopologyObject

        ''' <summary>
        ''' The corresponding object if <see cref="GetCorresponding"/> is called. 
        ''' </summary>
        ''' <returns>The corresponding object if <see cref="GetCorresponding"/> is called, nothing otherwise.</returns>
        Public ReadOnly Property CorrespondingPointer As Object

        ''' <summary>
        ''' Creates a new <see cref="CTTopologyEntity"/>.
        ''' </summary>
        ''' <param name="pointer">The raw interop pointer.</param>
        Public Sub New(pointer As Object)
            MyBase.New(pointer)
        End Sub

        ''' <summary>
        ''' Gets the corresponding object if the geometry is external and parent component is active.
        ''' </summary>
        ''' <param name="comp">The parent <see cref="Component2"/>.</param>
        Public Sub GetCorresponding(comp As Component2)
            ' CorrespondingPointer stays Nothing until this runs. comp must not be Nothing, and
            ' each call replaces the previous result.
            _CorrespondingPointer = comp.GetCorresponding(Me.Pointer)
        End Sub

    End Class


    ''' <summary>
    ''' Represents a <see cref="Vertex"/> entity.
    ''' </summary>
    Public Class CTVertex
        Inherits CTTopologyEntity

        ''' <summary>
        ''' The X coordinate of the <see cref="CTVertex"/> [m].
        ''' </summary>
        ''' <returns>The X coordinate of the <see cref="CTVertex"/> [m].</returns>
        Public ReadOnly Property X As Double

        ''' <summary>
        ''' The Y coordinate of the <see cref="CTVertex"/> [m].
        ''' </summary>
        ''' <returns>The Y coordinate of the <see cref="CTVertex"/> [m].</returns>
        Public ReadOnly Property Y As Double

        ''' <summary>
        ''' The Z coordinate of the <see cref="CTVertex"/> [m].
        ''' </summary>
        ''' <returns>The Z coordinate of the <see cref="CTVertex"/> [m].</returns>
        Public ReadOnly Property Z As Double

        ''' <summary>
        ''' Creates a new <see cref="CTVertex"/>.
        ''' </summary>
        ''' <param name="vertex">The <see cref="Vertex"/> interop pointer.</param>
        Public Sub New(vertex As Vertex)
            MyBase.New(vertex)

            ' GetPoint returns x, y and z in meters at indices 0 to 2. It is queried once per
            ' coordinate.
            Me.X = CDbl(vertex.GetPoint()(0))
            Me.Y = CDbl(vertex.GetPoint()(1))
            Me.Z = CDbl(vertex.GetPoint()(2))
        End Sub

    End Class

    ''' <summary>
    ''' Represents an <see cref="Edge"/> entity.
    ''' </summary>
    Public Class CTEdge
        Inherits CTTopologyEntity

        ''' <summary>
        ''' The length of the <see cref="CTEdge"/> [m].
        ''' </summary>
        ''' <returns>The length of the <see cref="CTEdge"/> [m].</returns>
        Public ReadOnly Property Length As Double

        ''' <summary>
        ''' The geometry type of the <see cref="CTEdge"/>.
        ''' </summary>
        ''' <returns>The geometry type of the <see cref="CTEdge"/>.</returns>
        Public ReadOnly Property Geometry As EdgeGeometry

        ''' <summary>
        ''' Creates a new <see cref="CTEdge"/>.
        ''' </summary>
        ''' <param name="edge">The <see cref="Edge"/> interop pointer.</param>
        Public Sub New(edge As Edge)
            MyBase.New(edge)

            ' The length is -1 when the curve or its parameters are unavailable. That value sorts
            ' after every real length in the descending lists.
            Me.Length = GetEdgeLength(edge)

            Dim curve As Curve = CType(edge.GetCurve(), Curve)
            ' Only lines, circles and ellipses are classified, and full circles and partial arcs
            ' are not told apart. Every other curve type becomes Undetermined.
            Select Case curve.Identity()
                Case CInt(swCurveTypes_e.LINE_TYPE)
                    Me.Geometry = EdgeGeometry.Line
                Case CInt(swCurveTypes_e.CIRCLE_TYPE)
                    Me.Geometry = EdgeGeometry.Arc
                Case CInt(swCurveTypes_e.ELLIPSE_TYPE)
                    Me.Geometry = EdgeGeometry.Ellipse
                Case Else
                    Me.Geometry = EdgeGeometry.Undetermined
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Represents a <see cref="Loop2"/> entity.
    ''' </summary>
    Public Class CTLoop
        Inherits CTTopologyEntity

        ''' <summary>
        ''' The length of the <see cref="CTLoop"/> [m].
        ''' </summary>
        ''' <returns>The length of the <see cref="CTLoop"/> [m].</returns>
        Public ReadOnly Property Length As Double

        ''' <summary>
        ''' The geometry type of the <see cref="CTLoop"/>.
        ''' </summary>
        ''' <returns>The geometry type of the <see cref="CTLoop"/>.</returns>
        Public ReadOnly Property Geometry As LoopGeometry

        ''' <summary>
        ''' Creates a new <see cref="CTLoop"/>.
        ''' </summary>
        ''' <param name="myLoop">The <see cref="Loop2"/> interop pointer.</param>
        Public Sub New(myLoop As Loop2)
            MyBase.New(myLoop)

            ' The loop length is the sum of its edge lengths, so edges of 0.1, 0.2 and 0.1 m give
            ' 0.4 m. A -1 from an edge without curve data is added as it is.
            Dim edges = GetEdges(CType(myLoop.GetEdges(), Object()))
            For Each ctEdge In edges
                Me.Length += ctEdge.Length
            Next ctEdge

            If myLoop.IsOuter() Then
                Me.Geometry = LoopGeometry.Outer
            Else
                Me.Geometry = LoopGeometry.Inner
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Represents a <see cref="Face2"/> entity.
    ''' </summary>
    Public Class CTFace
        Inherits CTTopologyEntity

        ''' <summary>
        ''' The area of the <see cref="Face2"/> [m^2].
        ''' </summary>
        ''' <returns>The area of the <see cref="Face2"/> [m^2].</returns>
        Public ReadOnly Property Area As Double

        ''' <summary>
        ''' The centroid of the <see cref="Face2"/> [m].
        ''' </summary>
        ''' <returns>The centroid of the <see cref="Face2"/> [m].</returns>
        Public ReadOnly Property Centroid As Double()

        ''' <summary>
        ''' The geometry type of the <see cref="Face2"/>.
        ''' </summary>
        ''' <returns>The geometry type of the <see cref="Face2"/>.</returns>
        Public ReadOnly Property Geometry As FaceGeometry

        ''' <summary>
        ''' The normal of the <see cref="Face2"/>.
        ''' </summary>
        ''' <returns>The normal of the <see cref="Face2"/>.</returns>
        Public ReadOnly Property Normal As Double()

        ''' <summary>
        ''' The name of the owning <see cref="Body2"/>. Used to match feature derived <see cref="Face2"/> across Config changes.
        ''' </summary>
        ''' <returns>The name of the owning <see cref="Body2"/>.</returns>
        Public ReadOnly Property OwningBodyName As String

        ''' <summary>
        ''' The name of the owning <see cref="Component2"/>.
        ''' </summary>
        ''' <returns>The name of the owning <see cref="Component2"/>.</returns>
        Public ReadOnly Property OwningComponentName As String

        ''' <summary>
        ''' The name of the owning <see cref="Feature"/>.
        ''' </summary>
        ''' <returns>The name of the owning <see cref="Feature"/>.</returns>
        Public ReadOnly Property OwningFeatureName As String

        ''' <summary>
        ''' True if the <see cref="Face2"/> belongs to a sheet metal part, false otherwise.
        ''' </summary>
        ''' <returns>True if the <see cref="Face2"/> belongs to a sheet metal part, false otherwise.</returns>
        Public ReadOnly Property SheetMetal As Boolean

        ''' <summary>
        ''' Creates a new <see cref="CTFace"/>.
        ''' </summary>
        ''' <param name="face">The <see cref="Face2"/> interop pointer.</param>
        ''' <param name="info">The <see cref="FaceInfo"/> flags.</param>
        Public Sub New(face As Face2, info As FaceInfo)
            MyBase.New(face)

            ' Only the flagged properties are queried from the face. The others keep their
            ' defaults: Area 0, arrays and strings Nothing, SheetMetal False, and Geometry Plane,
            ' because Plane is the enum's zero value.
            If (info And FaceInfo.Area) <> 0 Then Me.Area = GetArea(face)
            If (info And FaceInfo.Centroid) <> 0 Then Me.Centroid = GetCentroid(face)
            If (info And FaceInfo.Geometry) <> 0 Then Me.Geometry = GetGeometry(face)
            If (info And FaceInfo.Normal) <> 0 Then Me.Normal = GetNormal(face)
            If (info And FaceInfo.OwningBodyName) <> 0 Then Me.OwningBodyName = GetOwningBodyName(face)
            If (info And FaceInfo.OwningComponentName) <> 0 Then Me.OwningComponentName = GetOwningComponentName(face)
            If (info And FaceInfo.OwningFeatureName) <> 0 Then Me.OwningFeatureName = GetOwningFeatureName(face)
            If (info And FaceInfo.SheetMetal) <> 0 Then Me.SheetMetal = GetSheetMetal(face)
        End Sub

        Private Function GetArea(face As Face2) As Double
            Return face.GetArea()
        End Function

        Private Function GetCentroid(face As Face2) As Double()
            ' GetBox holds the minimum corner at 0 to 2 and the maximum corner at 3 to 5.
            Dim box As Double() = CType(face.GetBox(), Double())
            ' The result is the box center, so {0,0,0,2,4,0} gives {1,2,0}. Being a box center, it
            ' need not lie on the face.
            Return New Double() {(box(3) + box(0)) / 2, (box(4) + box(1)) / 2, (box(5) + box(2)) / 2}
        End Function

        Private Function GetGeometry(face As Face2) As FaceGeometry
            Dim surf As Surface = CType(face.GetSurface(), Surface)

            ' Plane is tested before Cylinder. Any other surface, such as a cone or sphere, is
            ' Undetermined.
            If surf.IsPlane() Then
                Return FaceGeometry.Plane
            ElseIf surf.IsCylinder() Then
                Return FaceGeometry.Cylinder
            Else
                Return FaceGeometry.Undetermined
            End If
        End Function

        Private Function GetNormal(face As Face2) As Double()
            Return CType(face.Normal, Double())
        End Function

        Private Function GetOwningBodyName(face As Face2) As String
            Dim body = CType(face.GetBody(), Body2)
            Return body.Name
        End Function

        Private Function GetOwningComponentName(face As Face2) As String
            ' The face is converted to the Entity interface because GetComponent is an Entity
            ' member.
            Dim entity As Entity = CType(face, Entity)

            Dim comp = CType(entity.GetComponent(), Component2)
            ' A face without an owning component yields an empty string rather than Nothing, so
            ' the result can be compared directly.
            If comp IsNot Nothing Then
                Return comp.Name2
            Else
                Return String.Empty
            End If
        End Function

        Private Function GetOwningFeatureName(face As Face2) As String
            Dim feat As Feature = CType(face.GetFeature(), Feature)
            Return feat.Name
        End Function

        Private Function GetSheetMetal(face As Face2) As Boolean
            ' Sheet metal is decided per body, so every face of one body gets the same value.
            Dim body = CType(face.GetBody(), Body2)
            Return body.IsSheetMetal()
        End Function

    End Class


    ''' <summary>
    ''' Gets the length of the given <see cref="Edge"/> entity.
    ''' </summary>
    ''' <param name="edge">The <seealso cref="Edge"/> interop pointer.</param>
    ''' <returns>The length of the <see cref="Edge"/> [m], -1 otherwise.</returns>
    Public Shared Function GetEdgeLength(edge As Edge) As Double
        ' -1 is the failure value, which callers can tell apart from any real, non-negative
        ' length.
        If edge Is Nothing Then Return -1.0

        ' The underlying curve can extend past the edge, so the length is measured only between
        ' the edge's parameter bounds.
        Dim curve As Curve = CType(edge.GetCurve(), Curve)
        Dim cpd As CurveParamData = edge.GetCurveParams3()

        If curve Is Nothing Or cpd Is Nothing Then Return -1.0

        Return curve.GetLength3(cpd.UMinValue, cpd.UMaxValue)
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="Edge"/> entities of the given SolidWorks object with their lengths ordered descending.
    ''' </summary>
    ''' <param name="swObj">The SolidWorks object, must be a <seealso cref="Body2"/>, <seealso cref="Face2"/> or <seealso cref="Loop2"/>.</param>
    ''' <param name="geometry">The query geometry type.</param>
    ''' <returns>The ordered <see cref="List(Of CTEdge)"/> of <see cref="CTEdge"/> entities.</returns>
    Public Shared Function GetEdgesByLength(swObj As Object, Optional geometry As EdgeGeometry = EdgeGeometry.Line) As List(Of CTEdge)
        ' objEdges stays Nothing for anything other than a body, face or loop, and the method then
        ' returns Nothing.
        Dim objEdges = Nothing

        If TypeOf swObj Is Body2 Then
            Dim body As Body2 = TryCast(swObj, Body2)
            objEdges = body.GetEdges()
        End If
        If TypeOf swObj Is Face2 Then
            Dim face As Face2 = TryCast(swObj, Face2)
            objEdges = face.GetEdges()
        End If
        If TypeOf swObj Is Loop2 Then
            Dim myLoop As Loop2 = TryCast(swObj, Loop2)
            objEdges = myLoop.GetEdges()
        End If

        If objEdges Is Nothing Then Return Nothing

        Dim lstEdges = GetEdges(CType(objEdges, Object()))
        ' OrderBy is stable and ascending. Reversing it gives descending length, with equal
        ' lengths in the reverse of the API order.
        Dim lstEdgesLength = lstEdges.OrderBy(Function(myObj As CTEdge) myObj.Length).ToList()
        lstEdgesLength.Reverse()

        ' Only edges of the queried geometry are kept, Line included.
        ' The For bound is evaluated only once, so this count check is what stops the loop
        ' after removals shrink the list.
        For i As Integer = 0 To lstEdgesLength.Count - 1
            If i >= lstEdgesLength.Count Then Exit For
            If lstEdgesLength(i).Geometry <> geometry Then
                lstEdgesLength.RemoveAt(i)
                ' Stepping back re-examines the item that moved into slot i after RemoveAt.
                ' Without it that item would be skipped.
                i -= 1
            End If
        Next i

        Return lstEdgesLength
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="Loop2"/> entities of the given <see cref="Face2"/> with their lengths in descending order.
    ''' </summary>
    ''' <param name="face">The SolidWorks <see cref="Face2"/> interop pointer.</param>
    ''' <param name="geometry">The query geometry type.</param>
    ''' <returns>The ordered <see cref="List(Of CTLoop)"/> of <see cref="CTLoop"/> entities.</returns>
    Public Shared Function GetLoopsByLength(face As Face2, Optional geometry As LoopGeometry = LoopGeometry.Outer) As List(Of CTLoop)
        If face Is Nothing Then Return Nothing

        Dim lstTempLoops As New List(Of Loop2)
        ' Loops are reached as a chain from GetFirstLoop through GetNext, which ends at Nothing.
        Dim swLoop As Loop2 = CType(face.GetFirstLoop(), Loop2)
        While swLoop IsNot Nothing
            lstTempLoops.Add(swLoop)
            swLoop = CType(swLoop.GetNext(), Loop2)
        End While

        ' The Loop2 array is passed where Object() is expected, which array covariance allows.
        Dim lstLoops = GetLoops(lstTempLoops.ToArray())
        ' A face without loops gives Nothing, as GetLoops does.
        If lstLoops Is Nothing Then Return Nothing
        ' Stable ascending sort followed by Reverse, as for edges: the longest loop comes first.
        Dim lstLoopsLength = lstLoops.OrderBy(Function(myObj As CTLoop) myObj.Length).ToList()
        lstLoopsLength.Reverse()

        ' Same removal pattern as for edges. The count check and the step back keep the index
        ' valid after each RemoveAt.
        For i As Integer = 0 To lstLoopsLength.Count - 1
            If i >= lstLoopsLength.Count Then Exit For
            If lstLoopsLength(i).Geometry <> geometry Then
                lstLoopsLength.RemoveAt(i)
                i -= 1
            End If
        Next i

        Return lstLoopsLength
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="Face2"/> entities of the given <see cref="Body2"/> with their areas in descending order.
    ''' </summary>
    ''' <param name="body">The SolidWorks <see cref="Body2"/> interop pointer.</param>
    ''' <param name="info">The <see cref="FaceInfo"/> flags.</param>
    ''' <param name="geometry">the query geometry type.</param>
    ''' <returns>The ordered <see cref="List(Of CTFace)"/> of <see cref="CTFace"/> entities.</returns>
    Public Shared Function GetFacesByArea(body As Body2, info As FaceInfo, Optional geometry As FaceGeometry = FaceGeometry.Plane) As List(Of CTFace)
        If body Is Nothing Then Return Nothing

        Dim objFaces = body.GetFaces()
        ' A Nothing body or a missing face array yields Nothing rather than an empty list.
        If objFaces Is Nothing Then Return Nothing

        ' Sorting by area is meaningful only when info includes FaceInfo.Area. Without it every
        ' area is 0, and the order is just the reverse of the API order.
        Dim lstFaces = GetFaces(CType(objFaces, Object()), info)
        Dim lstFacesArea = lstFaces.OrderBy(Function(myObj As CTFace) myObj.Area).ToList()
        lstFacesArea.Reverse()

        ' Filtering by geometry needs FaceInfo.Geometry in info. Otherwise every face reads as
        ' Plane.
        For i As Integer = 0 To lstFacesArea.Count - 1
            If i >= lstFacesArea.Count Then Exit For
            If lstFacesArea(i).Geometry <> geometry Then
                ' The count check and the step back keep the index valid as faces are removed.
                lstFacesArea.RemoveAt(i)
                i -= 1
            End If
        Next i

        Return lstFacesArea
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="CTVertex"/> entities from the given array of SolidWorks <see cref="Vertex"/> entities.
    ''' </summary>
    ''' <param name="vertices">The array of SolidWorks <see cref="Vertex"/> interop pointers.</param>
    ''' <returns>The list of <see cref="CTVertex"/> entities.</returns>
    Public Shared Function GetVertices(vertices() As Object) As List(Of CTVertex)
        ' Nothing or an empty array returns Nothing, not an empty list, so callers must check for
        ' Nothing. GetEdges, GetLoops and GetFaces follow the same rule.
        If vertices Is Nothing OrElse vertices.Length = 0 Then Return Nothing

        Dim lstVertices As New List(Of CTVertex)
        ' For Each converts each element to Vertex, and an element of another type throws
        ' InvalidCastException.
        For Each swVertex As Vertex In vertices
            lstVertices.Add(New CTVertex(swVertex))
        Next swVertex

        GetVertices = lstVertices
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="CTEdge"/> entities from the given array of SolidWorks <see cref="Edge"/> entities.
    ''' </summary>
    ''' <param name="edges">The array of SolidWorks <see cref="Edge"/> interop pointers.</param>
    ''' <returns>The list of <see cref="CTEdge"/> entities.</returns>
    Public Shared Function GetEdges(edges() As Object) As List(Of CTEdge)
        If edges Is Nothing OrElse edges.Length = 0 Then Return Nothing

        Dim lstEdges As New List(Of CTEdge)
        For Each swEdge As Edge In edges
            lstEdges.Add(New CTEdge(swEdge))
        Next swEdge

        GetEdges = lstEdges
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="CTLoop"/> entities from the given array of SolidWorks <see cref="Loop2"/> entities.
    ''' </summary>
    ''' <param name="loops">The array of SolidWorks <see cref="Loop2"/> interop pointers.</param>
    ''' <returns>The list of <see cref="CTLoop"/> entities.</returns>
    Public Shared Function GetLoops(loops() As Object) As List(Of CTLoop)
        If loops Is Nothing OrElse loops.Length = 0 Then Return Nothing

        Dim lstLoops As New List(Of CTLoop)
        For Each swLoop As Loop2 In loops
            lstLoops.Add(New CTLoop(swLoop))
        Next swLoop

        GetLoops = lstLoops
    End Function

    ''' <summary>
    ''' Gets the list of <see cref="CTFace"/> entities from the given array of SolidWorks <see cref="Face2"/> entities.
    ''' </summary>
    ''' <param name="faces">The array of SolidWorks <see cref="Face2"/> interop pointers.</param>
    ''' <param name="info">The <see cref="FaceInfo"/> flags.</param>
    ''' <returns>The list of <see cref="CTFace"/> entities.</returns>
    Public Shared Function GetFaces(faces() As Object, info As FaceInfo) As List(Of CTFace)
        If faces Is Nothing OrElse faces.Length = 0 Then Return Nothing

        Dim lstFaces As New List(Of CTFace)
        For Each face As Face2 In faces
            lstFaces.Add(New CTFace(face, info))
        Next face

        GetFaces = lstFaces
    End Function

    ''' <summary>
    ''' Provides a setting for setting scopes of <see cref="CTFace"/> properties.
    ''' </summary>
    <Flags>
    Public Enum FaceInfo
        ''' <summary>
        ''' The area of the <see cref="CTFace"/> is set.
        ''' </summary>
        Area = 1 << 0

        ''' <summary>
        ''' Each flag is a separate bit, so flags combine with Or. For example, Area Or Geometry is
        ''' 5, and All is 255.
        ''' </summary>
        Centroid = 1 << 1
        Geometry = 1 << 2
        Normal = 1 << 3
        OwningBodyName = 1 << 4
        OwningComponentName = 1 << 5
        OwningFeatureName = 1 << 6
        SheetMetal = 1 << 7

        ''' <summary>
        ''' All the <see cref="CTFace"/> properties are set.
        ''' </summary>
        All = Area Or Centroid Or Geometry Or Normal Or OwningBodyName Or OwningComponentName Or OwningFeatureName Or SheetMetal
    End Enum

End Class
