' Provides shared SolidWorks helpers for a model: listing its feature tree, saving it with errors
' mapped to a result code, managing display states and views, Pack and Go, read-only state, entity
' identity, and collecting tangent faces. GetFeatures drives the recursive TraverseModel, and
' GetPartType scans that list for sheet metal and weldment features. SaveModel relies on
' IsDirectoryWritable and GetSaveModelResult. The two tangent-face searches walk co-edges and test
' each shared edge with GetFaceNormalAtMidCoEdge and AreVectorsEqual. No fields are shared between
' calls, so the methods can be called in any order.
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class CTModel

    ''' <summary>
    ''' Record of one feature as found during traversal. Name and both type names are read once in
    ''' the constructor and stored, so they will not follow later changes to the feature, while
    ''' Pointer keeps the live Feature object.
    ''' </summary>
    Public Class CTFeature
        Public ReadOnly Property Name As String
        Public ReadOnly Property Pointer As Feature
        ''' <summary>
        ''' Set to True only for entries added by the subfeature loop in TraverseModel. Top-level
        ''' features and features reached through a Reference component get False.
        ''' </summary>
        Public ReadOnly Property SubFeature As Boolean
        Public ReadOnly Property TypeName As String
        Public ReadOnly Property TypeName2 As String
        Public Sub New(ByVal feat As Feature, ByVal isSubFeature As Boolean)
            Name = feat.Name
            Pointer = feat
            SubFeature = isSubFeature
            TypeName = feat.GetTypeName()
            TypeName2 = feat.GetTypeName2()
        End Sub
    End Class

    ''' <summary>
    ''' SaveModel writes these values into its Integer result argument, so callers compare that
    ''' integer against the fixed numbers given here.
    ''' </summary>
    Public Enum SaveModelResult
        Success = 0
        GenericError = 1
        NoModel = 2
        InvalidFilePath = 3
        InvalidFileType = 4
        SaveAsNotSupported = 5
        FileIsReadOnly = 6
        InsufficientPermissions = 7
        Other = 8
    End Enum

    Public Enum ReadWriteState
        Read
        Write
    End Enum

    ''' <summary>
    ''' A flags enum: Both equals SheetMetal Or Weldment (1 Or 2 = 3), so GetPartType sets Both by
    ''' OR-ing the two flags separately.
    ''' </summary>
    <Flags>
    Public Enum CTFeatureTypes
        Standard = 0
        SheetMetal = 1
        Weldment = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' Always returns a new list and never Nothing. A model with no features, or a Nothing model
    ''' (TypeOf Nothing is False in TraverseModel), gives an empty list.
    ''' </summary>
    Public Shared Function GetFeatures(model As ModelDoc2) As List(Of CTFeature)
        Dim ft As New List(Of CTFeature)
        TraverseModel(model, ft)
        Return ft
    End Function

    ''' <summary>
    ''' Depth-first order: each top-level feature is added, then either the features of its
    ''' referenced component (recursively) or its direct subfeatures, before moving on to the next
    ''' sibling. The same list instance is appended to throughout the recursion.
    ''' </summary>
    Private Shared Sub TraverseModel(objModel As Object, ByRef featList As List(Of CTFeature))
        '---------------------------------------------------------------------------------
        ' Traversing a model feature tree in a part document, assembly document, or drawing.
        '
        ' Adds a CTFeature object to the given list for each feature and subfeature.
        '
        ' Adapted from:
        ' [URL]https://help.solidworks.com/2013/english/api/sldworksapi/Traverse_Model_Feature_Tree_Example_VB.htm[/URL]
        '---------------------------------------------------------------------------------
        Dim swFeat As Feature = Nothing

        '// If the active doc is a part or assembly
        '// Get the first feature in the FeatureManager design tree
        If TypeOf objModel Is ModelDoc2 Then
            Dim swModel As ModelDoc2 = DirectCast(objModel, ModelDoc2)
            swFeat = DirectCast(swModel.FirstFeature(), Feature)
        End If

        '// If the active doc is a component then
        '// Get the first feature within the component
        If TypeOf objModel Is Component2 Then
            Dim swComp As Component2 = DirectCast(objModel, Component2)
            swFeat = swComp.FirstFeature()
        End If

        ' Any object that is neither ModelDoc2 nor Component2, including Nothing, leaves swFeat as
        ' Nothing, so the loop is skipped and nothing is added.
        While Not swFeat Is Nothing

            '// Do something with the feature object
            featList.Add(New CTFeature(swFeat, False))

            '// If this is a reference to a component then
            '// recursively call to itself
            If swFeat.GetTypeName = "Reference" Then

                Dim swRefComp As Component2
                swRefComp = DirectCast(swFeat.GetSpecificFeature2, Component2)

                ' The component's features are added right after the Reference entry. Because of
                ' the Else branch, subfeatures of the Reference feature itself are not listed.
                TraverseModel(swRefComp, featList)
            Else

                '// If the feature has subfeatures, do something with them
                Dim swSubFeat As Feature
                swSubFeat = DirectCast(swFeat.GetFirstSubFeature(), Feature)

                ' Only one level of subfeatures is visited. Subfeatures of a subfeature are not
                ' traversed.
                While Not swSubFeat Is Nothing

                    featList.Add(New CTFeature(swSubFeat, True))
                    swSubFeat = DirectCast(swSubFeat.GetNextSubFeature, Feature)
                End While

            End If

            swFeat = DirectCast(swFeat.GetNextFeature, Feature)
        End While

    End Sub

    ''' <summary>
    ''' Chooses between saving in place with Save3 and saving to filePath with Extension.SaveAs. It
    ''' returns True only when result ends as Success, and every False return sets result first.
    ''' pdfData is passed only on the SaveAs path.
    ''' </summary>
    Public Shared Function SaveModel(model As ModelDoc2,
                                     filePath As String,
                                     pdfData As ExportPdfData,
                                     saveAsCopy As Boolean,
                                     ByRef result As Integer) As Boolean
        If model Is Nothing Then
            result = SaveModelResult.NoModel
            Return False
        End If
        Dim saveError As swFileSaveError_e, saveWarning As swFileSaveWarning_e
        ' Silent is always set. Copy is added on top of it when saveAsCopy is True, and both save
        ' paths use the same options.
        Dim options As Integer = swSaveAsOptions_e.swSaveAsOptions_Silent
        If saveAsCopy Then
            options = options + swSaveAsOptions_e.swSaveAsOptions_Copy
        End If

        ' VB string equality treats Nothing and "" as equal, so both take the in-place branch, but
        ' only if the model already has a path on disk. A never-saved model with no filePath falls
        ' through to the Else branch.
        If filePath = Nothing And model.GetPathName() <> String.Empty Then
            ' simple save (over existing file)
            If Not model.Save3(options, saveError, saveWarning) Then
                result = GetSaveModelResult(saveError)
                Return False
            End If

        Else
            ' saving to new path/name

            ' check filename
            Dim fileName As String = Path.GetFileName(filePath)
            Dim dirName As String = Path.GetDirectoryName(filePath)
            ' A Nothing path gives Nothing from GetFileName, which also equals String.Empty here,
            ' so it is reported as InvalidFilePath, as is a folder that does not exist.
            If fileName = String.Empty OrElse dirName = String.Empty _
               OrElse (Not CTFileSystem.IsValidFileName(fileName)) OrElse Not Directory.Exists(dirName) Then
                result = SaveModelResult.InvalidFilePath
                Return False
            End If

            ' check directory writability, just in case Windows doesn't let us save
            If Not IsDirectoryWritable(dirName) Then
                result = SaveModelResult.InsufficientPermissions
                Return False
            End If
            Dim saveSuccess As Boolean
            saveSuccess = model.Extension.SaveAs(Name:=filePath,
                                                 Version:=swSaveAsVersion_e.swSaveAsCurrentVersion,
                                                 Options:=options,
                                                 ExportData:=pdfData,
                                                 Errors:=saveError,
                                                 Warnings:=saveWarning)
            If saveSuccess Then
                ' A SaveAs that reports success but leaves no file at filePath is still reported
                ' as a failure, with InsufficientPermissions.
                If Not File.Exists(filePath) Then
                    result = SaveModelResult.InsufficientPermissions
                    Return False
                End If

            Else
                result = GetSaveModelResult(saveError)
                Return False
            End If

        End If
        result = SaveModelResult.Success
        Return True
    End Function

    ''' <summary>
    ''' Matches exact enum values only. Two different errors both map to InvalidFileType, and any
    ''' value not listed, including zero, gives Other.
    ''' </summary>
    Private Shared Function GetSaveModelResult(ByVal err As swFileSaveError_e) As SaveModelResult
        Select Case err
            Case swFileSaveError_e.swFileSaveAsInvalidFileExtension
                Return SaveModelResult.InvalidFileType
            Case swFileSaveError_e.swFileSaveFormatNotAvailable
                Return SaveModelResult.InvalidFileType
            Case swFileSaveError_e.swFileSaveAsNotSupported
                Return SaveModelResult.SaveAsNotSupported
            Case swFileSaveError_e.swGenericSaveError
                Return SaveModelResult.GenericError
            Case swFileSaveError_e.swReadOnlySaveError
                Return SaveModelResult.FileIsReadOnly
            Case Else
                Return SaveModelResult.Other
        End Select
    End Function

    ''' <summary>
    ''' Only UnauthorizedAccessException is turned into False. Other exceptions from File.Create,
    ''' such as IOException, are not caught here and pass up through SaveModel to its caller.
    ''' </summary>
    Private Shared Function IsDirectoryWritable(ByVal dirPath As String) As Boolean
        Try
            ' Write access is proven by creating a file in the folder, deleted again on close.
            Using probe As FileStream = File.Create(Path.Combine(dirPath, Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With config Nothing the active configuration is used, so model matters only in that case.
    ''' With oldName Nothing, the first element of the display-state array is renamed. Returns the
    ''' API's own success flag.
    ''' </summary>
    Public Shared Function RenameDisplayState(model As ModelDoc2, config As Configuration, oldName As String, newName As String) As Boolean
        If config Is Nothing Then config = model.GetActiveConfiguration()
        Dim arDispStates As Object = config.GetDisplayStates()
        If oldName Is Nothing Then Return config.RenameDisplayState(arDispStates(0), newName) Else Return config.RenameDisplayState(oldName, newName)
    End Function

    ''' <summary>
    ''' Applies the named display state to config, or to the active configuration when config is
    ''' Nothing, and returns the API's result.
    ''' </summary>
    Public Shared Function ShowDisplayState(model As ModelDoc2, config As Configuration, name As String) As Boolean
        If config Is Nothing Then config = model.GetActiveConfiguration()
        Return config.ApplyDisplayState(name)
    End Function

    ''' <summary>
    ''' Uses the same fallback to the active configuration as ShowDisplayState and returns the API's
    ''' result.
    ''' </summary>
    Public Shared Function DeleteDisplayState(model As ModelDoc2, config As Configuration, name As String) As Boolean
        If config Is Nothing Then config = model.GetActiveConfiguration()
        Return config.DeleteDisplayState(name)
    End Function

    ''' <summary>
    ''' Sets the flag on the current active view. The setting stays until it is changed again, so a
    ''' call with False needs a matching call with True to resume redraw.
    ''' </summary>
    Public Shared Sub ToggleGraphicsUpdating(model As ModelDoc2, enable As Boolean)
        Dim mView As ModelView = model.ActiveView
        mView.EnableGraphicsUpdate = enable
    End Sub

    ''' <summary>
    ''' Order matters: the face is selected first, replacing any earlier selection because Append is
    ''' False. The "*Normal To" view then orients to that selection, and NameView saves the
    ''' resulting orientation under viewName. Returns True whenever both arguments are given,
    ''' whatever the API calls did.
    ''' </summary>
    Public Shared Function CreateNamedViewNormalToFace(model As ModelDoc2, viewName As String, face As Face2) As Boolean
        If model Is Nothing Or face Is Nothing Then
            Return False
        End If

        Dim ent As Entity = face
        ent.Select(False)
        model.ShowNamedView2("*Normal To", -1)
        model.NameView(viewName)

        Return True
    End Function

    ''' <summary>
    ''' Configures a PackAndGo object, sets the save target, and fills both path arrays before
    ''' saving, so the caller gets them even if the save then fails. err is assigned only on
    ''' failure, and on success it keeps its incoming value.
    ''' </summary>
    Public Shared Function PackAndGo(model As ModelDoc2, savePath As String, prefix As String, suffix As String, includeDrawings As Boolean, ByRef inputDocPaths() As String, ByRef outputDocPaths() As String, ByRef err As String) As Boolean
        If model Is Nothing Then
            err = "Model is null."
            Return False
        End If
        Dim pag As PackAndGo = model.Extension.GetPackAndGo()
        ' A Nothing prefix or suffix leaves the PackAndGo default unchanged, while an empty string
        ' is still assigned.
        If prefix IsNot Nothing Then pag.AddPrefix = prefix
        If suffix IsNot Nothing Then pag.AddSuffix = suffix
        pag.IncludeDrawings = includeDrawings

        Dim setResult As Boolean = pag.SetSaveToName(True, savePath)
        If Not setResult Then
            err = "Failed to set save-to name."
            Return False
        End If
        Dim getInResult As Boolean, getOutResult As Boolean
        getInResult = pag.GetDocumentNames(inputDocPaths)
        If Not getInResult Then
            err = "Failed to get input document paths."
            Return False
        End If
        getOutResult = pag.GetDocumentSaveToNames(outputDocPaths, Nothing)
        If Not getOutResult Then
            err = "Failed to get output document paths."
            Return False
        End If
        ' The returned array holds a status for each document, and the loop below inspects them in
        ' that order.
        Dim statuses() As swPackAndGoSaveStatus_e = model.Extension.SavePackAndGo(pag)
        ' Statuses are checked in order and the first that is not Succeed stops the loop. A status
        ' not listed below leaves err at whatever it held on entry.
        For Each status In statuses
            If status <> swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_Succeed Then
                Select Case status
                    Case swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_FileAlreadyExist
                        err = "File already exists."
                    Case swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_SaveError
                        err = "Generic save error."
                    Case swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_SaveToEmpty
                        err = "Saving empty file."
                    Case swPackAndGoSaveStatus_e.swPackAndGoSaveStatus_UserInputNotCorrect
                        err = "User input is not correct."
                End Select
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Throws NullReferenceException for a Nothing model instead of returning a default state.
    ''' </summary>
    Public Shared Function GetReadWriteState(model As ModelDoc2) As ReadWriteState
        If model Is Nothing Then Throw New NullReferenceException()
        If model.IsOpenedReadOnly() Then
            Return ReadWriteState.Read
        Else
            Return ReadWriteState.Write
        End If
    End Function

    ''' <summary>
    ''' Write maps to SetReadOnlyState(False) and Read to True. The Boolean returned is whatever the
    ''' API reports.
    ''' </summary>
    Public Shared Function SetReadWriteState(model As ModelDoc2, state As ReadWriteState) As Boolean
        If model Is Nothing Then Throw New NullReferenceException()
        If state = ReadWriteState.Write Then
            Return model.SetReadOnlyState(False)
        Else
            Return model.SetReadOnlyState(True)
        End If
    End Function

    ' Returns true if the two objects refer to the same model entity, false otherwise.
    Public Shared Function AreObjectsSame(model As ModelDoc2, firstObject As Object, secondObject As Object) As Boolean
        Try
            If firstObject Is Nothing OrElse secondObject Is Nothing Then
                Return False
            End If
            ' Identity is decided by comparing persistent references through the model extension,
            ' not by comparing the object references. If either reference cannot be obtained, the
            ' result is False.
            Dim firstPersist As Object = model.Extension.GetPersistReference3(firstObject)
            Dim secondPersist As Object = model.Extension.GetPersistReference3(secondObject)
            If firstPersist Is Nothing OrElse secondPersist Is Nothing Then
                Return False
            End If
            If model.Extension.IsSamePersistentID(firstPersist, secondPersist) = swObjectEquality.swObjectSame Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception is shown to the user in a message box and reported as False, so a
            ' False result can also mean that an error occurred.
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ' Returns the list of face objects that are adjacent and tangent to the input face, or null if invalid (or if no adjacent tangent faces).
    Public Shared Function GetAdjacentTangentFaces(face As Face2) As List(Of Face2)
        ' The input face is never added to this list. Each neighbour appears at most once because
        ' of the Contains check.
        Dim faceList As New List(Of Face2)
        Try
            If face Is Nothing Then
                Return Nothing
            End If

            Dim faceLoop As Loop2 = face.GetFirstLoop()
            ' Every loop of the face, outer and inner, is visited. Each loop's co-edges form a
            ' ring, walked until the first co-edge comes round again.
            Do While faceLoop IsNot Nothing

                Dim firstCoEdge As CoEdge = faceLoop.GetFirstCoEdge() ' For stop condition
                Dim curCoEdge As CoEdge = firstCoEdge
                Do
                    Dim faceNormal1 As Double() = GetFaceNormalAtMidCoEdge(curCoEdge)
                    Dim partnerCoEdge As CoEdge = curCoEdge.GetPartner()
                    Dim faceNormal2 As Double() = GetFaceNormalAtMidCoEdge(partnerCoEdge)
                    ' The normals are taken on both sides of the shared edge. Opposite directions
                    ' also count as tangent: (0,0,1) against (0,0,-1) gives a dot product of -1,
                    ' and AreVectorsEqual returns True.
                    If AreVectorsEqual(faceNormal1, faceNormal2) Then
                        Dim partLoop As Loop2 = partnerCoEdge.GetLoop()
                        Dim partFace As Face2 = partLoop.GetFace()
                        If Not faceList.Contains(partFace) Then
                            faceList.Add(partFace)
                        End If
                    End If
                    curCoEdge = curCoEdge.GetNext()
                Loop Until curCoEdge Is firstCoEdge

                faceLoop = faceLoop.GetNext()
            Loop

            ' No tangent neighbours and a Nothing face both give Nothing, so callers cannot tell
            ' the two apart.
            If faceList.Count = 0 Then
                Return Nothing
            End If
            Return faceList
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ' Returns the input face and all faces connected to it through tangent edges, or null if invalid.
    Public Shared Function GetAllTangentFaces(face As Face2) As List(Of Face2)
        Dim faceList As New List(Of Face2)
        Try
            If face Is Nothing Then
                Return Nothing
            End If

            faceList.Add(face) ' to ensure duplicates are avoided
            Dim faceIndex As Integer = 0
            ' The list works as a queue: faceIndex moves forward while new faces are appended
            ' behind it. For example, with A tangent to B and B tangent to C, the list grows [A]
            ' to [A,B] to [A,B,C]. The loop stops because each face is added only once.
            Do While faceIndex < faceList.Count
                Dim faceObj As Face2 = faceList.Item(faceIndex)
                Dim faceLoop As Loop2 = faceObj.GetFirstLoop()
                Do While faceLoop IsNot Nothing

                    Dim firstCoEdge As CoEdge = faceLoop.GetFirstCoEdge() ' For stop condition
                    Dim curCoEdge As CoEdge = firstCoEdge
                    Do
                        Dim faceNormal1 As Double() = GetFaceNormalAtMidCoEdge(curCoEdge)
                        Dim partnerCoEdge As CoEdge = curCoEdge.GetPartner()
                        Dim faceNormal2 As Double() = GetFaceNormalAtMidCoEdge(partnerCoEdge)
                        If AreVectorsEqual(faceNormal1, faceNormal2) Then
                            Dim partLoop As Loop2 = partnerCoEdge.GetLoop()
                            Dim partFace As Face2 = partLoop.GetFace()
                            If Not faceList.Contains(partFace) Then
                                faceList.Add(partFace)
                            End If
                        End If
                        curCoEdge = curCoEdge.GetNext()
                    Loop Until curCoEdge Is firstCoEdge

                    faceLoop = faceLoop.GetNext()
                Loop
                faceIndex += 1
            Loop

            If faceList.Count = 0 Then
                Return Nothing
            End If
            Return faceList
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ' POSTCONDITION: Checks whether the model is a part and whether it has a sheet metal
    '   and/or a weldment feature; sets partType accordingly and returns true if either is found.
    Public Shared Function GetPartType(model As ModelDoc2, ByRef partType As CTFeatureTypes) As Boolean
        ' On these early returns partType is left untouched, so the caller's previous value
        ' remains.
        If model Is Nothing Then Return False
        If CTFileSystem.GetSolidWorksDocType(model.GetPathName()) <> swDocumentTypes_e.swDocPART Then Return False

        Dim featList As List(Of CTFeature) = GetFeatures(model)
        partType = CTFeatureTypes.Standard

        ' Covers every entry from GetFeatures, including subfeatures and features of referenced
        ' components. Only TypeName is compared, not TypeName2.
        For Each feat In featList
            If feat.TypeName = "SheetMetal" Then
                partType = partType Or CTFeatureTypes.SheetMetal
            End If

            If feat.TypeName = "WeldmentFeature" Then
                partType = partType Or CTFeatureTypes.Weldment
            End If
        Next

        'Return True if the part is sheet metal and/or weldment, else false.
        Return (partType <> CTFeatureTypes.Standard)
    End Function

    'POSTCONDITION: Normalize the two vectors and compares them to find if they are parallel or not within a given round-off.
    '   Returns true if the normalized vectors are parallel, else returns false.
    Private Shared Function AreVectorsEqual(faceVect1 As Double(), faceVect2 As Double()) As Boolean
        ' Example: (0,0,2) and (0,0,-5) normalize to (0,0,1) and (0,0,-1). The dot product is -1,
        ' and |(|-1|) - 1| = 0 gives True. (1,0,0) and (0,1,0) have a dot product of 0, giving 1
        ' and so False. Any exception, such as a Nothing vector, shows a message and returns
        ' False.
        Try
            'normalize the first vector
            Dim normFactor = Math.Sqrt(Math.Pow(faceVect1(0), 2) + Math.Pow(faceVect1(1), 2) + Math.Pow(faceVect1(2), 2))
            Dim normFaceVec1(2) As Double
            normFaceVec1(0) = faceVect1(0) / normFactor
            normFaceVec1(1) = faceVect1(1) / normFactor
            normFaceVec1(2) = faceVect1(2) / normFactor

            'normalize the second vector
            normFactor = Math.Sqrt(Math.Pow(faceVect2(0), 2) + Math.Pow(faceVect2(1), 2) + Math.Pow(faceVect2(2), 2))
            Dim normFaceVec2(2) As Double
            normFaceVec2(0) = faceVect2(0) / normFactor
            normFaceVec2(1) = faceVect2(1) / normFactor
            normFaceVec2(2) = faceVect2(2) / normFactor

            'get the dot product of both faces
            Dim dotProduct As Double = normFaceVec1(0) * normFaceVec2(0) + normFaceVec1(1) * normFaceVec2(1) + normFaceVec1(2) * normFaceVec2(2)

            'reduce the round off
            dotProduct = Math.Abs(Math.Abs(dotProduct) - 1)

            'return True if faces are parallel, else false
            If Math.Round(dotProduct, 8) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ' Assumes the input face has planar geometry.
    Private Shared Function GetFaceNormalAtMidCoEdge(edge As CoEdge) As Double()
        ' Returns Nothing if any step throws, after showing the message. AreVectorsEqual then
        ' fails on that Nothing and returns False, so the edge is not counted as tangent.
        Dim faceNormal As Double() = Nothing
        Try
            ' find the param. value at which to evaluate the face normal
            Dim coEdgeParam As Double = -1
            Dim paramArr As Double() = New Double(2) {}
            ' Elements 6 and 7 are taken as the two parameter bounds, and the midpoint is the
            ' smaller bound plus half their difference, whichever bound is larger. For example,
            ' bounds 6 and 2 give (6 - 2) / 2 + 2 = 4.
            Dim curveParams As Double() = edge.GetCurveParams()
            If curveParams(6) > curveParams(7) Then
                coEdgeParam = (curveParams(6) - curveParams(7)) / 2 + curveParams(7)
            Else
                coEdgeParam = (curveParams(7) - curveParams(6)) / 2 + curveParams(6)
            End If

            ' find the face normal at the above param. value
            Dim paramValues As Double() = edge.Evaluate(coEdgeParam)
            Dim edgeLoop As Loop2 = edge.GetLoop()
            Dim face As Face2 = edgeLoop.GetFace()
            Dim faceSurface As Surface = face.GetSurface()
            ' The surface of the co-edge's own face is evaluated at that point. For the partner
            ' co-edge this is the neighbouring face, which is how the two sides get their own
            ' normals.
            Dim evalArray As Double() = faceSurface.EvaluateAtPoint(paramValues(0), paramValues(1), paramValues(2))
            ' Rounding to 8 decimals removes tiny floating-point noise from the components before
            ' they are compared in AreVectorsEqual.
            paramArr(0) = Math.Round(evalArray(0), 8)
            paramArr(1) = Math.Round(evalArray(1), 8)
            paramArr(2) = Math.Round(evalArray(2), 8)
            faceNormal = paramArr

        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            faceNormal = Nothing
        End Try
        Return faceNormal
    End Function
End Class
