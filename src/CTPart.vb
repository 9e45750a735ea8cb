Option Explicit On

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class CTPart

    'The type of body
    Public Enum BodyType
        Solid
        Sheet
        All
    End Enum

    'The type of body folders
    Public Enum BodyFolderType
        Solid
        Surface
    End Enum

    ''' <summary>
    ''' The values are distinct bits, so options combine with Or; &amp;H800 is 2048.
    ''' </summary>
    Public Enum SheetMetalDwgExportOptions
        IncludeGeometry = 1
        IncludeHiddenEdges = 2
        IncludeBendLines = 4
        IncludeSketches = 8
        MergeCoplanarFaces = 16
        IncludeLibraryFeatures = 32
        IncludeFormingTools = 64
        IncludeBoundingBox = &H800
    End Enum

    'POSTCONDITION: Returns the first body of the given body type whose name matches (case-insensitive).
    Public Shared Function GetBodyByName(model As ModelDoc2, bodyName As String, Optional bodyKind As swBodyType_e = swBodyType_e.swSolidBody) As Body2
        Dim vBodies As Object()
        Dim swBody As Body2
        Dim swPartDoc As PartDoc
        swPartDoc = DirectCast(model, PartDoc)
        vBodies = DirectCast(swPartDoc.GetBodies2(CInt(bodyKind), False), Object())

        'check if there are bodies
        If vBodies Is Nothing Then
            Return Nothing
        End If

        For Each vBody In vBodies
            swBody = vBody
            ' Both names are lower-cased, so the match ignores case, unlike the exact match in
            ' GetBodysCutListFeature.
            If swBody.Name.ToLower = bodyName.ToLower Then
                'return if body is matched
                Return swBody
            End If
        Next vBody
        Return Nothing
    End Function

    'POSTCONDITION: Returns the first body folder feature of the given type, or nothing
    '   if there is none.
    Public Shared Function GetBodyFolderFeature(model As ModelDoc2, type As BodyFolderType) As Feature
        If model Is Nothing Then Return Nothing

        Dim swFeature As Feature = model.FirstFeature()

        Do While Not swFeature Is Nothing
            If type = BodyFolderType.Solid And swFeature.GetTypeName() = "SolidBodyFolder" Then
                Return swFeature
            ElseIf type = BodyFolderType.Surface And swFeature.GetTypeName() = "SurfaceBodyFolder" Then
                Return swFeature
            End If
            swFeature = swFeature.GetNextFeature()
        Loop

        Return Nothing
    End Function

    'POSTCONDITION: Checks for a cut list feature under the first body folder and returns 
    '   it if found. Again, it searches only the first body folder.
    Public Shared Function GetBodysCutListFeature(model As ModelDoc2, bodyName As String) As Feature
        Dim swBodyFolderFeature As Feature = GetBodyFolderFeature(model, BodyFolderType.Solid)
        If swBodyFolderFeature Is Nothing Then Return Nothing
        Dim swSubFeature As Feature = swBodyFolderFeature.GetFirstSubFeature()

        'While the subfeature is not null, iterate.
        While Not swSubFeature Is Nothing
            If swSubFeature.GetTypeName() = "CutListFolder" Then '' if the type name is "CutListFolder" then a feature exists for this body
                Dim swBodyFolder As BodyFolder = swSubFeature.GetSpecificFeature2() 'get the body folder pointer
                Dim bodyArray As Object() = swBodyFolder.GetBodies()

                If Not bodyArray Is Nothing Then
                    'During scenarios where the sheet metal part gets saved
                    'as drawing, CutList folder will be populated with all bodies. To avoid
                    'this, get specific body based on body name.
                    For i As Integer = 0 To bodyArray.Length - 1
                        Dim swBody As Body2 = bodyArray(i)
                        If swBody.Name = bodyName Then
                            Return swSubFeature
                        End If
                    Next
                End If
            End If

            'Get the next subfeature.
            swSubFeature = swSubFeature.GetNextSubFeature()
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The returned array is whatever GetBodies2 gives, and Nothing when the model is not a part or
    ''' has no bodies of that kind.
    ''' </summary>
    Public Shared Function GetBodies(model As ModelDoc2, bodyKind As BodyType, selectAll As Boolean, Optional visibleOnly As Boolean = False) As Object()
        If model Is Nothing OrElse model.GetType() <> swDocumentTypes_e.swDocPART Then Return Nothing

        Dim swPartDoc As PartDoc = DirectCast(model, PartDoc)
        ' Solid is the default, so an unlisted BodyType value behaves like Solid.
        Dim nBodyType As swBodyType_e = swBodyType_e.swSolidBody
        Select Case bodyKind
            Case BodyType.Sheet
                nBodyType = swBodyType_e.swSheetBody
            Case BodyType.Solid
                nBodyType = swBodyType_e.swSolidBody
            Case BodyType.All
                nBodyType = swBodyType_e.swAllBodies
            Case Else
                ' type Solid
        End Select
        Dim bodies() As Object
        bodies = swPartDoc.GetBodies2(nBodyType, visibleOnly)
        If bodies Is Nothing Then Return Nothing
        If selectAll Then
            For Each bodyHandle In bodies
                Dim bodyObj As Body2 = bodyHandle
                ' Append is True, so each body is added to the existing selection instead of
                ' replacing it.
                bodyObj.Select(True, 0)
            Next
        End If
        Return bodies
    End Function
End Class
