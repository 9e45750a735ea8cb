Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Math

''' <summary>
''' Shared helpers only; no state is kept between calls.
''' </summary>
Public Class CTDrawing

    ''' <summary>
    ''' The same index is read and written, so the edit applies to the format that was read.
    ''' </summary>
    Const NoteTextFormatIndex As Integer = 0
    ''' <summary>
    ''' Compared against sketch point coordinate differences, so it is in the same units as those
    ''' points.
    ''' </summary>
    Const LineOrientationTolerance As Double = 0.001
    Const MinSheetFormatSketchSegments As Integer = 4
    Const MaxExtremeLines As Integer = 4

    ''' <summary>
    ''' SheetOnly skips the drawing views, ViewsOnly skips the sheet's own view, and All takes both.
    ''' </summary>
    Public Enum NoteOwnerOption
        ViewsOnly   ' view
        SheetOnly   ' sheet
        All     ' include sheet and views
    End Enum

    Public Enum NoteUpdateAction
        ReplaceAll
        ReplaceSearchText
        PrefixWithoutLineBreak
        PrefixWithLineBreak
        PostfixWithoutLineBreak
        PostfixWithLineBreak
    End Enum

    Public Enum NoteSheetMarginPosition
        InsideMargin
        OutsideMargin
        Invalid
    End Enum

    ''' <summary>
    ''' Final sets the size in points; Increment and Decrement add or subtract value from the
    ''' current size.
    ''' </summary>
    Public Enum NoteFontSizeAction
        Final
        Increment
        Decrement
    End Enum

    Public Enum LineOrientation
        Horizontal
        Vertical
        Slanted
    End Enum

    Public Enum ViewOrientation
        Isometric
        Dimetric
        Trimetric
        Top
        Bottom
        Left
        Right
        Front
        Back
        Undetermined
    End Enum

    ''' <summary>
    ''' Find notes in model. Return a list of notes, or empty list if no note found.
    ''' </summary>
    ''' <param name="model"></param>
    ''' <param name="searchText">Find notes cotaining this string</param>
    ''' <param name="activeSheetOnly">Find notes only in active sheet or all sheets in drawing</param>
    ''' <param name="noteOwnerOption">Find notes in view, sheet or all</param>
    ''' <param name="caseSensitive">Find notes cotaining this string with this case sensitive option</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindNotes(model As ModelDoc2, searchText As String, Optional activeSheetOnly As Boolean = True, Optional noteOwnerOption As CTDrawing.NoteOwnerOption = CTDrawing.NoteOwnerOption.All, Optional caseSensitive As Boolean = False) As List(Of Object)

        ' verify inputs
        If model Is Nothing Then Return Nothing

        ' initialise variables
        Dim notes As New List(Of Note)       ' found notes
        Dim result As New List(Of Object)   ' store final output items
        Dim comparer As StringComparison

        ' get notes
        If model.GetType = swDocumentTypes_e.swDocDRAWING Then  ' drawing, get notes in sheet

            Dim swDraw As DrawingDoc = model
            Dim currentSheet As Sheet = swDraw.GetCurrentSheet
            Dim sheetName As String = currentSheet.GetName

            ' get list of views and notes
            Dim views() As Object = swDraw.GetViews

            ' cycle through views
            Dim aView() As Object
            Dim swView As View
            ' Each entry holds the sheet's own view at index 0 and the drawing views on that sheet
            ' from index 1 on.
            For Each aView In views
                swView = aView(0)

                If activeSheetOnly Then ' get notes from active sheet
                    ' The sheet's own view carries the sheet name, which is how the active sheet
                    ' is matched.
                    If swView.GetName2 = sheetName Then  ' only get notes in active sheet
                        If noteOwnerOption <> CTDrawing.NoteOwnerOption.SheetOnly Then ' retrieve view notes
                            For j As Integer = 1 To aView.Length - 1
                                notes.AddRange(GetViewNotes(aView(j)))
                            Next
                        End If
                        If noteOwnerOption <> CTDrawing.NoteOwnerOption.ViewsOnly Then   ' retrieve sheet notes
                            notes.AddRange(GetViewNotes(swView))
                        End If
                    End If
                Else    ' get notes from all sheets
                    If noteOwnerOption <> CTDrawing.NoteOwnerOption.SheetOnly Then ' retrieve view notes
                        For j As Integer = 1 To aView.Length - 1
                            notes.AddRange(GetViewNotes(aView(j)))
                        Next
                    End If
                    If noteOwnerOption <> CTDrawing.NoteOwnerOption.ViewsOnly Then   ' retrieve sheet notes
                        notes.AddRange(GetViewNotes(swView))
                    End If
                End If
            Next aView

        Else
            ' part document, assembly document, ... get top level note

            ' get annotations
            Dim anns() As Object = model.Extension.GetAnnotations
            ' A document without annotations returns an empty list, not Nothing.
            If anns Is Nothing Then Return result

            ' extract notes
            Dim ann As Annotation
            For Each ann In anns
                ' Only annotations of note type are kept; GetSpecificAnnotation gives the Note
                ' behind them.
                If ann.GetType = swAnnotationType_e.swNote Then
                    notes.Add(ann.GetSpecificAnnotation())
                End If
            Next ann

        End If

        ' find match at note level
        If caseSensitive = True Then
            comparer = StringComparison.CurrentCulture
        Else
            comparer = StringComparison.CurrentCultureIgnoreCase
        End If
        For Each foundNote In notes
            ' An empty searchText is found at index 0, so every collected note matches.
            If foundNote.GetText.IndexOf(searchText, comparer) > -1 Then
                result.Add(foundNote)
            End If
        Next foundNote

        ' output result
        Return result

    End Function

    ''' <summary>
    ''' A sheet's own view passed here yields the sheet-level notes.
    ''' </summary>
    Private Shared Function GetViewNotes(sourceView As View) As List(Of Note)

        ' verify input
        If sourceView Is Nothing Then Return Nothing

        ' variable
        Dim notes As New List(Of Note)

        ' get notes
        Dim objNotes() As Object = sourceView.GetNotes
        ' A view or sheet with no notes gives Nothing.
        If objNotes Is Nothing Then Return notes
        For Each objNote As Note In objNotes
            notes.Add(objNote)
        Next

        ' output result
        Return notes

    End Function

    ''' <summary>
    ''' Accept list of notes and update them using action. Return true if success, false otherwise.
    ''' </summary>
    ''' <param name="notes">List of notes to update</param>
    ''' <param name="searchText">Text to look for to be replaced when using replace search text action, position of search text when using prefix/postfix; otherwise ignored.</param>
    ''' <param name="newText">Text to be replaced or prefixed/postfixed with</param>
    ''' <param name="action">What do you want to do with the new text?</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateNotes(notes As List(Of Object), searchText As String, newText As String, action As NoteUpdateAction) As Boolean      ' added in v1.0

        ' verify input
        If notes Is Nothing Then Return Nothing

        ' initialise variables
        Dim failed As Boolean = False

        ' apply action
        For Each o In notes
            Dim actionText As String = Nothing
            Dim currentNote As Note = o
            Dim noteText As String = currentNote.GetText

            ' get new text from action choice
            Select Case action
                Case NoteUpdateAction.ReplaceAll
                    actionText = newText

                Case NoteUpdateAction.ReplaceSearchText
                    ' String.Replace matches ordinally and case-sensitively and replaces every
                    ' occurrence. A note found case-insensitively by FindNotes may therefore come
                    ' out unchanged.
                    actionText = noteText.Replace(searchText, newText)

                Case NoteUpdateAction.PrefixWithLineBreak
                    actionText = newText & System.Environment.NewLine & noteText

                Case NoteUpdateAction.PrefixWithoutLineBreak
                    actionText = newText & noteText

                Case NoteUpdateAction.PostfixWithLineBreak
                    actionText = noteText & System.Environment.NewLine & newText

                Case NoteUpdateAction.PostfixWithoutLineBreak
                    actionText = noteText & newText

            End Select

            ' update notes
            If currentNote.SetText(actionText) = False Then
                failed = True
            End If
        Next

        ' report result
        If failed Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Set note font size. Return true if success, false otherwise.
    ''' </summary>
    ''' <param name="note">Note to update</param>
    ''' <param name="action">What do you want to do to font size?</param>
    ''' <param name="value">Enter new value, either final value or quantity to increment or decrement</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetNoteFontSize(note As Note, action As NoteFontSizeAction, value As Integer) As Boolean    ' added in v1.0

        ' verify input
        If note Is Nothing Then Return Nothing

        ' initialise variables
        Dim result As Boolean

        ' get annotation
        Dim ann As Annotation = note.GetAnnotation
        Dim noteFormat As TextFormat = ann.GetTextFormat(NoteTextFormatIndex)

        ' calculate and set new font size
        Select Case action
            Case NoteFontSizeAction.Final
                noteFormat.CharHeightInPts = value
            Case NoteFontSizeAction.Increment
                noteFormat.CharHeightInPts = noteFormat.CharHeightInPts + value
            Case NoteFontSizeAction.Decrement
                ' No lower bound is applied. A decrement larger than the current size passes zero
                ' or a negative height to SetTextFormat.
                noteFormat.CharHeightInPts = noteFormat.CharHeightInPts - value
        End Select

        ' update note
        result = ann.SetTextFormat(NoteTextFormatIndex, False, noteFormat)

        ' output result
        Return result

    End Function

    ''' <summary>
    ''' Determine if note is outside or inside the sheet margins. If note is outside sheet, an error is triggered when attempting to replace sheet.
    ''' </summary>
    ''' <param name="note"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNotePositionRelativeToSheetMargin(note As Note) As NoteSheetMarginPosition

        ' verify inputs
        If note Is Nothing Then Return NoteSheetMarginPosition.Invalid

        ' initialise variables
        Dim ownerSheet As Sheet

        ' get annotation and sheet
        Dim ann As Annotation = note.GetAnnotation
        ' Only view-owned and sheet-owned notes have a sheet to measure against; any other owner
        ' is Invalid.
        Select Case ann.OwnerType
            Case swAnnotationOwner_e.swAnnotationOwner_DrawingView
                Dim ownerView As View = ann.Owner
                ownerSheet = ownerView.Sheet
            Case swAnnotationOwner_e.swAnnotationOwner_DrawingSheet
                ownerSheet = ann.Owner
            Case Else
                Return NoteSheetMarginPosition.Invalid
        End Select

        ' get margin bounning points (lower left, bottom right)
        Dim marginPoints() As Double = GetSheetMarginBoundingPoints(ownerSheet)

        ' check if note extremes within margin extremes
        Dim noteXYZs() As Double = note.GetExtent

        ' GetExtent gives {xmin, ymin, zmin, xmax, ymax, zmax} and the margin is {xmin, ymin,
        ' xmax, ymax}; Z is ignored. With a margin of {0.01, 0.01, 0.41, 0.287}, a note starting
        ' at x = 0.005 is outside. A note edge exactly on the margin counts as inside.
        If (noteXYZs(0) < marginPoints(0)) Or (noteXYZs(1) < marginPoints(1)) Or (noteXYZs(3) > marginPoints(2)) Or (noteXYZs(4) > marginPoints(3)) Then
            Return NoteSheetMarginPosition.OutsideMargin
        Else
            Return NoteSheetMarginPosition.InsideMargin
        End If

    End Function

    ''' <summary>
    ''' Returns {xmin, ymin, xmax, ymax} in the same units as the sketch points.
    ''' </summary>
    Private Shared Function GetSheetMarginBoundingPoints(sheet As Sheet) As Double()

        ' get template sketch
        Dim templateSketch As Sketch = sheet.GetTemplateSketch
        Dim sketchSegments() As Object = templateSketch.GetSketchSegments

        ' With no sheet format outline, the whole sheet from the origin is used. Indexes 5 and 6
        ' of GetProperties2 are the sheet width and height.
        If sketchSegments Is Nothing OrElse sketchSegments.Length < MinSheetFormatSketchSegments Then
            ' to help solve large drawing note alignment error. 1st check if sketch is empty or contains less than 4 segments.

            Dim sheetProperties() As Double = sheet.GetProperties2

            ' provide list of extreme points used as boundaries
            Return {0, 0, sheetProperties(5), sheetProperties(6)}

        End If

        ' extract lines
        Dim sheetFormatLines As New List(Of SketchSegment)
        For Each ss As SketchSegment In sketchSegments
            If ss.GetType = swSketchSegments_e.swSketchLINE Then sheetFormatLines.Add(ss)
        Next

        ' sort out extreme (max 4) lines
        Dim extremeLines As New List(Of SketchSegment)
        ' Capacity doubles as the limit of four. It never grows, because Add is only called while
        ' Count is below it.
        extremeLines.Capacity = MaxExtremeLines
        ' Keeps the four longest lines, replacing the shortest in place. Holding 0.40, 0.30, 0.05
        ' and 0.28, a 0.29 line replaces the 0.05 at index 2. A later line of equal length to the
        ' shortest does not replace it.
        For i As Integer = 0 To sheetFormatLines.Count - 1
            If extremeLines.Count < extremeLines.Capacity Then

                extremeLines.Add(sheetFormatLines(i))
                Continue For

            Else

                ' determine if line is longer than shortest extreme line
                Dim shortestSegIndex = GetShortestSegmentIndex(extremeLines)
                Dim currentSeg As SketchSegment = sheetFormatLines(i)
                Dim shortestSeg As SketchSegment = extremeLines(shortestSegIndex)

                ' add new line if longer than shortest extreme line
                If currentSeg.GetLength > shortestSeg.GetLength Then
                    extremeLines.RemoveAt(shortestSegIndex)
                    extremeLines.Insert(shortestSegIndex, currentSeg)
                End If

            End If

        Next i

        ' find margin confining box
        Dim marginPoints(3) As Double

        ' loop through extreme segments to find extreme points
        For Each seg As SketchSegment In extremeLines
            Dim segLine As SketchLine = seg
            Dim startPoint As SketchPoint = segLine.GetStartPoint2
            Dim endPoint As SketchPoint = segLine.GetEndPoint2

            ' Zero in both slots marks an axis as unset. The first horizontal line among the kept
            ' four fixes X and the first vertical fixes Y; later ones are ignored. An axis with no
            ' such line stays at {0, 0}.
            If marginPoints(0) = 0 And marginPoints(2) = 0 Then
                If GetLineOrientation(seg) = LineOrientation.Horizontal Then

                    ' assign horizontals
                    If startPoint.X > endPoint.X Then
                        marginPoints(2) = startPoint.X
                        marginPoints(0) = endPoint.X
                    Else
                        marginPoints(0) = startPoint.X
                        marginPoints(2) = endPoint.X
                    End If

                End If

            End If

            If marginPoints(1) = 0 And marginPoints(3) = 0 Then
                If GetLineOrientation(seg) = LineOrientation.Vertical Then

                    ' assign verticals
                    If startPoint.Y > endPoint.Y Then
                        marginPoints(3) = startPoint.Y
                        marginPoints(1) = endPoint.Y
                    Else
                        marginPoints(1) = startPoint.Y
                        marginPoints(3) = endPoint.Y
                    End If
                End If
            End If

        Next

        ' output result
        Return marginPoints

    End Function

    Private Shared Function GetShortestSegmentIndex(segs As List(Of SketchSegment)) As Integer

        ' assume shortest is first seg in list
        Dim shortestIndex As Integer = 0

        ' loop through list and compare with shortest
        For i = 1 To segs.Count - 1
            ' Strict less-than keeps the lowest index on ties. An empty list returns 0, but this
            ' is only called when four lines are held.
            If segs(i).GetLength < segs(shortestIndex).GetLength Then shortestIndex = i
        Next

        ' retunr result
        Return shortestIndex

    End Function

    Private Shared Function GetLineOrientation(segmentLine As SketchLine) As LineOrientation

        ' get start and end points of line
        Dim sp As SketchPoint = segmentLine.GetStartPoint2
        Dim ep As SketchPoint = segmentLine.GetEndPoint2

        ' check vertical
        If Abs(ep.X - sp.X) < LineOrientationTolerance Then
            Return LineOrientation.Vertical
        End If

        ' check horizontal
        If Abs(ep.Y - sp.Y) < LineOrientationTolerance Then
            Return LineOrientation.Horizontal
        End If

        ' return default for slanted line
        Return LineOrientation.Slanted

    End Function

    Public Shared Function GetComponentsBodyInView(view As View, comp As Component2) As Body2
        ' Note: 
        '   what happens if more than one body from the same component visible in same view
        '   but we are only interested in v1 at the moment

        ' GET VISIBLE ENTITIES ON SPECIFIED COMPONENTS
        Dim ve() As Object = view.GetVisibleEntities2(comp, swViewEntityType_e.swViewEntityType_Face)

        ' VERIFY RESULT
        If ve Is Nothing Then Return Nothing

        ' GET BODY
        Dim face As Face2 = ve(0)   ' always use first face, as in 2010, body is comp linked to face
        ' Only the first visible entity is used, so a component showing several bodies in one view
        ' gives just one of them.
        Dim body As Body2 = face.GetBody

        ' RETURN RESULT
        Return body

    End Function

    Public Shared Function InsertModelDimensions(draw As DrawingDoc, Optional view As View = Nothing) As Object()

        ' SetModelDimensions
        ' inserts dimensions that have been marked in model into the view
        ' swCommand_e.swCommand_InsertModelDimensions is the macro recorded command

        ' VERIFY INPUT
        If draw Is Nothing Then Return Nothing

        ' CONVERT DRAWING TO MODEL OBJECT
        Dim model As ModelDoc2 = draw

        ' GET VIEW SELECTED OR SPECIFIED
        If view Is Nothing Then ' when view not specified, use selected view in drawing sheet

            Dim selMgr As SelectionMgr = model.SelectionManager
            view = selMgr.GetSelectedObject6(1, -1)

            If view Is Nothing Then Return Nothing

        Else    ' when view is specified, select view first

            ' Append is False, so any earlier selection is replaced and the insert acts on this
            ' view alone.
            model.Extension.SelectByID2(view.Name, "DRAWINGVIEW", 0, 0, 0, False, 0, Nothing, 0)

        End If  ' view

        ' INSERT MODEL ANNOTATIONS INTO VIEW
        Dim importEntitiesFrom As swImportModelItemsSource_e = swImportModelItemsSource_e.swImportModelItemsFromEntireModel
        Dim annotationType As swInsertAnnotation_e = swInsertAnnotation_e.swInsertDimensionsMarkedForDrawing

        ' INSERT DIMENSIONS INTO DRAWING
        Return draw.InsertModelAnnotations3(importEntitiesFrom, annotationType, False, True, False, True)

    End Function

    Public Shared Function GetAnnotationsComponent(ann As Annotation) As Component2

        ' verify inputs
        If ann Is Nothing Then Return Nothing

        ' get entities attached to annotation
        Dim entities() As Object = ann.GetAttachedEntities3
        If entities Is Nothing Then Return Nothing
        ' Only the first attached entity is considered; Nothing is returned when it is not an
        ' Entity.
        If TypeOf (entities(0)) IsNot Entity Then Return Nothing
        Dim ent As Entity = entities(0) ' take the first item in list

        ' return entity's component that is not most likely the drawing sheet
        Return ent.GetComponent

    End Function

    ''' <summary>
    ''' Move view in sheet
    ''' </summary>
    ''' <param name="view">View to move</param>
    ''' <param name="x">Position of view along x line, used to be specified in inches, assume meters now</param>
    ''' <param name="y">Position of view along y line, used to be specified in inches, assume meters now</param>
    ''' <remarks></remarks>
    Public Shared Sub LocateView(view As View, x As Double, y As Double)

        ' This subroutine changes the coordinates of the view on the page.

        ' set the view position on the sheet to the arguments
        Dim position(1) As Double
        position(0) = x
        position(1) = y
        ' The first move must happen before GetOutline so the outline is measured at the requested
        ' position.
        view.Position = position

        ' get the maximum and minimum points of the view outline
        ' plus or minus the bounding box gives you the right coordinates
        Dim v As Object
        v = view.GetOutline
        Dim vOriginX As Double
        Dim vOriginY As Double
        vOriginX = ((v(2) - v(0)) / 2) + v(0)
        vOriginY = ((v(3) - v(1)) / 2) + v(1)

        ' subtract the normal position and add our desired position to get
        ' new position
        Dim newX As Double
        Dim newY As Double
        ' Shifts the position by the gap between the requested point and the outline centre. With
        ' a target of (0.2, 0.15) and a centre of (0.21, 0.14), the new position is (0.19, 0.16).
        ' That puts the centre on the target if the gap stays the same after the move.
        newX = x - vOriginX + x
        newY = y - vOriginY + y

        ' set the view position on the sheet to the new coordinates
        ' the position error seems to be fixed by looking at the bounds of the view
        Dim newPosition(1) As Double
        newPosition(0) = newX
        newPosition(1) = newY
        view.Position = newPosition

    End Sub

    Public Shared Function GetViewByOrientation(app As SldWorks, draw As DrawingDoc, orientation As ViewOrientation) As View

        ' complete task
        Dim draw_sheet As Sheet = draw.GetCurrentSheet
        Dim draw_views() As Object = draw_sheet.GetViews
        If draw_views IsNot Nothing Then
            For Each draw_view As View In draw_views
                ' Only the current sheet is searched, and the first matching view is returned.
                If GetViewOrientation(app, draw_view) = orientation Then
                    Return draw_view
                End If
            Next
        End If

        ' return result
        Return Nothing

    End Function

    Public Shared Function GetViewOrientation(app As SldWorks, view As View) As ViewOrientation

        ' CHECK IF ORIENTATION NAME IS *STRING OTHERWISE ANALYSE ORIENTATION
        Dim orientation As String = view.GetOrientationName

        ' VB treats Nothing as equal to String.Empty, so a view with no orientation name falls
        ' through to the vector analysis.
        If orientation <> String.Empty Then

            For Each orientationValue In [Enum].GetValues(GetType(ViewOrientation))

                ' Named orientations are compared as "*" plus the enum name, e.g. "*Front" gives
                ' Front. Any other name goes on to the vector analysis.
                If "*" & orientationValue.ToString = orientation Then
                    Return orientationValue
                End If

            Next orientationValue

        End If

        ' INITIAL VARIABLES
        Dim vector() As Double = {0, 0, 1}

        ' APPLY TRANSFORMS ON VECTOR
        Dim swMathUtil As MathUtility = app.GetMathUtility
        Dim swMathVector As MathVector = swMathUtil.CreateVector(vector)
        Dim swTransform As MathTransform = view.ModelToViewTransform    ' convert point from model space to view space
        ' ModelToViewTransform maps model to view, so its inverse carries the view-space Z axis
        ' back into model space for the axis checks below.
        swTransform = swTransform.Inverse   ' convert point back to model sapce
        swMathVector = swMathVector.MultiplyTransform(swTransform)
        ' The vector is brought back to unit length before rounding, so any scale carried by the
        ' transform cannot push a component below 0.5. Math.Round turns 0.5 into 0.
        swMathVector = swMathVector.Normalise

        ' LIST INFO TO DETERMINE VIEW ORIENTATION
        Dim x, y, z As Double
        Dim swMathArray As Object = swMathVector.ArrayData
        ' Each component is rounded to the nearest whole number, so only axis-aligned directions
        ' match. An isometric direction of about (0.577, 0.577, 0.577) rounds to (1, 1, 1) and
        ' ends as Undetermined. Isometric, Dimetric and Trimetric are only returned through the
        ' name match above.
        x = Round(swMathArray(0))
        y = Round(swMathArray(1))
        z = Round(swMathArray(2))
        If x = 1 And y = 0 And z = 0 Then
            Return ViewOrientation.Right
        ElseIf x = -1 And y = 0 And z = 0 Then
            Return ViewOrientation.Left
        ElseIf x = 0 And y = 1 And z = 0 Then
            Return ViewOrientation.Top
        ElseIf x = 0 And y = -1 And z = 0 Then
            Return ViewOrientation.Bottom
        ElseIf x = 0 And y = 0 And z = 1 Then
            Return ViewOrientation.Front
        ElseIf x = 0 And y = 0 And z = -1 Then
            Return ViewOrientation.Back
        Else
            Return ViewOrientation.Undetermined
        End If

    End Function

    ''' <summary>
    ''' Select model entity such as face, edge, sketch, feature, sketch point, sketch segment in drawing view. retrun true if success, false otherwise
    ''' </summary>
    ''' <param name="drawModel">Drawing document</param>
    ''' <param name="view">View to select in</param>
    ''' <param name="modelEntity">Entity to select in view. Required.</param>
    ''' <param name="comp">Required if model entity does not belong to the top assembly.</param>
    ''' <param name="append">True if holding shift, false otherwise.</param>
    ''' <returns></returns>
    Public Shared Function SelectModelEntityInDrawingView(drawModel As ModelDoc2, view As View, modelEntity As Object, Optional comp As Component2 = Nothing, Optional append As Boolean = False) As Boolean

        ' check inputs
        Try

            If drawModel Is Nothing OrElse view Is Nothing OrElse modelEntity Is Nothing Then Return False

            ' set selection data context
            Dim selectMgr As SelectionMgr = drawModel.SelectionManager
            Dim selectData As SelectData = selectMgr.CreateSelectData
            ' The view on SelectData ties sketch segment and point selections to this drawing
            ' view.
            selectData.View = view

            ' get corresponding model entity if entity is in sub-assembly or part
            If comp IsNot Nothing Then
                ' Maps an entity from the component's own document into the assembly context used
                ' by the view.
                modelEntity = comp.GetCorresponding(modelEntity)
                If modelEntity Is Nothing Then Return False
            End If

            ' TypeOf also matches the runtime wrapper classes the host hands out.
            Select Case True
                Case TypeOf modelEntity Is Edge, TypeOf modelEntity Is Face2, TypeOf modelEntity Is Vertex ' face,edge,vertex
                    If view.SelectEntity(modelEntity, append) Then Return True Else Return False

                Case TypeOf modelEntity Is Sketch, TypeOf modelEntity Is Feature
                    ' Sketches and features are selected through the view's corresponding object,
                    ' not the model object itself.
                    Dim swFeat As Feature = view.GetCorresponding(modelEntity)
                    If swFeat.Select2(append, -1) Then Return True Else Return False

                Case TypeOf modelEntity Is SketchSegment
                    Dim swSSeg As SketchSegment = modelEntity
                    If swSSeg.Select4(append, selectData) Then Return True Else Return False

                Case TypeOf modelEntity Is SketchPoint
                    Dim swSPoint As SketchPoint = modelEntity
                    If swSPoint.Select4(append, selectData) Then Return True Else Return False

                Case Else
                    Return False

            End Select

        Catch ex As Exception
            ' Any failure is shown to the user and reported as False instead of being rethrown.
            CTUtility.ShowMessage("Unhandled exception." & vbLf & vbLf & ex.Message & vbLf & vbLf & ex.StackTrace, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

End Class
