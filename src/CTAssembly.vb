Imports System.Windows.Forms

''' <summary>
''' Shared helpers over SOLIDWORKS Component2 objects. The class holds no state, so every result
''' depends only on the arguments and the live document.
''' </summary>
Public Class CTAssembly

#Region "Public Methods"

    ''' <summary>
    ''' Only these two values are handled by VerifyComponentState. Any other value cast to this type
    ''' makes it return False.
    ''' </summary>
    Public Enum ComponentState
        Resolved = 0
        Suppressed = 1
    End Enum

    ''' <summary>
    '''   Creates and returns a list of CTComponent instances from the specified
    '''   component array.
    ''' </summary>
    ''' <param name="comps">An array of components.</param>
    ''' <param name="getMassProps">
    '''   If true, the mass properties for each component are retrieved.
    ''' </param>
    ''' <returns>
    '''   A list of CTComponent instances based on the specified component
    '''   array, or null if the array is null or empty.
    ''' </returns>
    Public Shared Function GetComponents(ByVal comps() As Object, ByVal getMassProps As Boolean) As List(Of CTComponent)

        Dim components As List(Of CTComponent)
        Dim component As SolidWorks.Interop.sldworks.Component2

        ' A null or empty array gives Nothing rather than an empty list, so callers must test for
        ' Nothing before iterating.
        If comps Is Nothing OrElse comps.Length = 0 Then Return Nothing

        'Initialize variables:
        components = New List(Of CTComponent)

        ' Each element is converted to Component2 as it is read, so a non-component element throws
        ' InvalidCastException. A Nothing element reaches the CTComponent constructor, which
        ' throws NullReferenceException.
        For Each component In comps
            ' The list keeps the order of the input array. With getMassProps set, every element
            ' also opens its model for mass data, which costs time on large arrays.
            components.Add(New CTComponent(component, getMassProps))
        Next

        Return components

    End Function

    ''' <summary>
    '''   Renames a component and returns whether the operation was successful.
    ''' </summary>
    ''' <param name="app">The SOLIDWORKS application. Required.</param>
    ''' <param name="comp">The component to rename. Required.</param>
    ''' <param name="newName">The new component name. Required.</param>
    ''' <returns>
    '''   <c>true</c> if the operation was successful; otherwise, <c>false</c>.
    ''' </returns>
    Public Shared Function RenameComponent(app As SolidWorks.Interop.sldworks.SldWorks, comp As SolidWorks.Interop.sldworks.Component2, newName As String) As Boolean

        'Options:
        app.SetUserPreferenceToggle(SolidWorks.Interop.swconst.swUserPreferenceToggle_e.swExtRefUpdateCompNames, False)

        'Rename component:
        comp.Select(False)
        ' Success is judged by reading the name back through GetComponentName with the instance
        ' stripped. A read-back of "Bracket-1" compares as "Bracket", so newName must match the
        ' name without its last hyphen part.
        comp.Name2 = newName

        'Clean up:
        app.SetUserPreferenceToggle(SolidWorks.Interop.swconst.swUserPreferenceToggle_e.swExtRefUpdateCompNames, True)

        'Verify component was renamed:
        If GetComponentName(comp, True) = newName Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    '''   Returns the instance number of the specified component.
    ''' </summary>
    ''' <param name="comp">The component. Required.</param>
    ''' <returns>The instance number of the specified component.</returns>
    Public Shared Function GetComponentInstance(comp As SolidWorks.Interop.sldworks.Component2) As Integer

        ' The instance is whatever follows the last hyphen: "Sub-1/Bracket-3" gives 3. A name with
        ' no hyphen, or a non-numeric last part, makes Integer.Parse throw FormatException.
        Dim strs() As String = comp.Name2.Split("-")

        Return Integer.Parse(strs(strs.Length - 1))

    End Function

    ''' <summary>
    '''   Returns the short name of the specified component.
    ''' </summary>
    ''' <param name="comp">The component. Required.</param>
    ''' <param name="excludeInstance">
    '''   If true, the instance is excluded from the name.
    ''' </param>
    ''' <returns>The short name of the specified component.</returns>
    Public Shared Function GetComponentName(comp As SolidWorks.Interop.sldworks.Component2, excludeInstance As Boolean) As String

        Dim strs() As String
        Dim result As String

        'Strip out subassembly references:
        strs = comp.Name2.Split("/")
        ' Name2 of a nested component carries its parent path separated by "/". Only the last part
        ' is kept: "Sub-1/Bracket-2" gives "Bracket-2".
        result = strs(strs.Length - 1)

        'Strip instance:
        If excludeInstance = True Then

            strs = result.Split("-")

            ' Only the last hyphen part is dropped and inner hyphens are kept: "Base-Plate-1"
            ' gives "Base-Plate". The last part is dropped whether or not it is numeric. A name
            ' with no hyphen comes back unchanged.
            If strs.Count > 1 Then strs = strs.Take(strs.Length - 1).ToArray

            result = String.Join("-", strs)

        End If

        Return result

    End Function

    ''' <summary>
    '''   Creates and returns an array of unique component files. For example, if
    '''   two instances of a component file have been inserted into the assembly,
    '''   only one instance of the component is returned. Instances are removed only
    '''   if the component has the same file path - if it's made up from the same file.
    ''' </summary>
    ''' <param name="app">Instance of SolidWorks application. Required.</param>
    ''' <param name="comps">The array of components to be parsed. Required.</param>
    ''' <returns>An array of SolidWorks.Interop.Component2 objects.</returns>
    Public Shared Function CreateUniqueCompArray(app As SolidWorks.Interop.sldworks.SldWorks,
                                                 ByVal comps() As Object) As Object()

        Dim paths As List(Of String)
        Dim uniquePaths As List(Of String)
        Dim uniqueComps As List(Of SolidWorks.Interop.sldworks.Component2)
        Dim comp As SolidWorks.Interop.sldworks.Component2

        ' Only Nothing returns Nothing. An empty array returns an empty array.
        If comps Is Nothing Then Return Nothing

        'Collect the array's file paths:
        paths = New List(Of String)
        ' Every element must be a Component2, since its file path is read through that type.
        For Each comp In comps
            paths.Add(comp.GetPathName)
        Next

        'Collect the list's unique file paths:
        uniquePaths = paths.Distinct.ToList

        'Collect the unique components from the array:
        uniqueComps = New List(Of SolidWorks.Interop.sldworks.Component2)

        ' Distinct keeps first-occurrence order and compares paths case-sensitively. The output
        ' therefore keeps the first component seen for each path, in the order the paths first
        ' appear. Paths differing only in case count as different files.
        For Each path As String In uniquePaths

            For Each comp In comps
                If comp.GetPathName = path Then
                    uniqueComps.Add(comp)
                    Exit For
                End If
            Next

        Next

        Return uniqueComps.ToArray

    End Function

    ''' <summary>
    '''   Verifies that the component is in the specified state.
    ''' </summary>
    ''' <param name="comp">The component to verify. Required.</param>
    ''' <param name="state">The state to verify against. Required.</param>
    ''' <param name="activate">Sets the component to the specified state.</param>
    ''' <returns>True if the component is in the specified state, false otherwise.</returns>
    Public Shared Function VerifyComponentState(ByVal comp As SolidWorks.Interop.sldworks.Component2,
                                                ByVal state As ComponentState,
                                                Optional ByVal activate As Boolean = False) As Boolean

        Select Case state

            Case ComponentState.Resolved

                ' A resolved check accepts both resolved and fully resolved. It only applies when
                ' activate is False.
                If (comp.GetSuppression = SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentResolved _
                Or comp.GetSuppression = SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentFullyResolved) _
                And activate = False _
                Then
                    Return True
                ElseIf activate = True Then

                    ' With activate set, the current state is not read. The component is always
                    ' set to resolved (not fully resolved), and the result reports only whether
                    ' that change succeeded.
                    If comp.SetSuppression2(SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentResolved) = SolidWorks.Interop.swconst.swSuppressionError_e.swSuppressionChangeOk _
                    Then
                        Return True
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If

            Case ComponentState.Suppressed

                ' IsSuppressed is used here instead of comparing GetSuppression as in the resolved
                ' branch.
                If comp.IsSuppressed = True And activate = False _
                Then
                    Return True
                ElseIf activate = True Then

                    ' As with resolving, activate always requests the change and reports only its
                    ' outcome.
                    If comp.SetSuppression2(SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentSuppressed) = SolidWorks.Interop.swconst.swSuppressionError_e.swSuppressionChangeOk _
                    Then
                        Return True
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    '''   Resolves all lightweight components in the assembly.
    ''' </summary>
    ''' <param name="assem">The assembly. Required.</param>
    ''' <returns>
    '''   True if successful, false if unsuccessful.
    ''' </returns>
    Public Shared Function ResolveAllLightweightComponents(assem As SolidWorks.Interop.sldworks.AssemblyDoc) As Boolean

        ' Only swResolveOk counts as success. Any other value is reported as False.
        If assem.ResolveAllLightWeightComponents(False) = SolidWorks.Interop.swconst.swComponentResolveStatus_e.swResolveOk Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    '''   If the specified object is an entity, gets the entity's component.
    '''   Otherwise, returns null.
    ''' </summary>
    ''' <param name="obj">An instance of IDispatch. Required.</param>
    ''' <returns>The entity's component, or null if the object is not an entity.</returns>
    Public Shared Function GetEntitysComponent(obj As Object) As SolidWorks.Interop.sldworks.Component2

        ' A Nothing argument also fails this test and returns Nothing.
        If TypeOf obj IsNot SolidWorks.Interop.sldworks.Entity Then Return Nothing

        Dim ent As SolidWorks.Interop.sldworks.Entity = obj

        Return ent.GetComponent

    End Function

    ''' <summary>
    '''   Determines and returns a list of selected components from the specified model. Each component is checked
    '''   for suppression state. If unsuppressed, it is then resolved.
    ''' </summary>
    ''' <param name="model">The assembly model from which selected components are obtained. Required.</param>
    ''' <param name="resolveAllComps">Determines if all lightweight components should be resolved.</param>
    ''' <param name="selectComps">Indicates if the selected components are selected in the graphics area.</param>
    ''' <returns>A list of selected components, or null if no components are selected or an error occurs.</returns>
    Public Shared Function GetSelecetedComponents(model As SolidWorks.Interop.sldworks.ModelDoc2,
                                                  Optional ByVal resolveAllComps As Boolean = False,
                                                  Optional ByVal selectComps As Boolean = False) As List(Of SolidWorks.Interop.sldworks.Component2)

        Dim selMgr As SolidWorks.Interop.sldworks.SelectionMgr
        Dim selSet As SolidWorks.Interop.sldworks.SelectionSet
        Dim unsuppressedComps As List(Of SolidWorks.Interop.sldworks.Component2)
        Dim saveSelectionErrors As Integer

        saveSelectionErrors = -1
        unsuppressedComps = New List(Of SolidWorks.Interop.sldworks.Component2)

        Try

            'Select components in graphics area in assembly document, and verify that the
            'files are valid:
            selMgr = model.SelectionManager
            ' A mark of -1 counts selections of every mark, so nothing selected means Nothing is
            ' returned before any state changes.
            If selMgr.GetSelectedObjectCount2(-1) = 0 Then Return Nothing

            'Save selection:
            selSet = model.Extension.SaveSelection(saveSelectionErrors)
            If saveSelectionErrors = 0 Then Return Nothing

            ' The item array and the type array are parallel, so index i describes the same
            ' selection in both.
            Dim selItems() As Object = selSet.GetSelectionSetItems
            Dim selTypes() As Integer = selSet.GetSelectionSetItemTypes

            For i As Integer = 0 To selItems.Length - 1

                ' Faces, edges and other non-component selections are skipped. A selection holding
                ' no components ends with an empty list, not Nothing.
                If selTypes(i) = SolidWorks.Interop.swconst.swSelectType_e.swSelCOMPONENTS Then

                    Dim selItem As SolidWorks.Interop.sldworks.SelectionSetItem = selItems(i)
                    Dim addedComp As SolidWorks.Interop.sldworks.Component2 = selItem.GetCorrespondingItem

                    'Check suppression state. If not suppressed, continue processing:
                    If addedComp.GetSuppression <> SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentSuppressed Then

                        ' Duplicates are found by file path, ignoring case. When two instances of
                        ' one part are selected, only the first selected instance is kept.
                        If Not unsuppressedComps.Any(Function(addedComp2) String.Equals(addedComp2.GetPathName, addedComp.GetPathName, StringComparison.OrdinalIgnoreCase)) Then

                            unsuppressedComps.Add(addedComp)

                        End If

                    End If

                End If
            Next

            'Components are selected in the graphics area, so clear them. Does not delete them.
            model.ClearSelection2(True)

            'Resolve all components:
            If resolveAllComps = True Then

                ' model is converted to AssemblyDoc here. A part or drawing makes the conversion
                ' throw, which the Catch below turns into Nothing.
                If ResolveAllLightweightComponents(model) = False Then Return Nothing

            Else

                'Resolve unsuppressed components, skipping any components that are
                'already fully resolved.
                For Each comp As SolidWorks.Interop.sldworks.Component2 In unsuppressedComps

                    ' The first component that fails to become fully resolved aborts with Nothing.
                    ' Components already changed before it stay changed.
                    If comp.GetSuppression <> SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentFullyResolved Then
                        If comp.SetSuppression2(SolidWorks.Interop.swconst.swComponentSuppressionState_e.swComponentFullyResolved) <> SolidWorks.Interop.swconst.swSuppressionError_e.swSuppressionChangeOk Then
                            'Problem activating component...
                            Return Nothing
                        End If
                    End If

                Next

            End If

            'Select the selected components in the graphics area;
            If selectComps = True Then

                For Each comp As SolidWorks.Interop.sldworks.Component2 In unsuppressedComps
                    ' The selection was cleared above, so appending leaves exactly these
                    ' components selected. A failure part way leaves only the earlier ones
                    ' selected.
                    If comp.Select4(True, Nothing, False) <> True Then Return Nothing
                Next

            End If

            Return unsuppressedComps

        Catch ex As Exception

            ' Any exception is shown to the user and ends in Nothing, the same result as an empty
            ' selection, so callers cannot tell the two apart.
            Call ShowMessage("Unhandled exception." & vbLf _
                             & vbLf _
                             & ex.Message & vbLf _
                             & vbLf _
                             & ex.StackTrace, MessageBoxIcon.Error)

            Return Nothing

        End Try

    End Function

#End Region

#Region "Public Classes"

    ''' <summary>
    ''' A snapshot of a component taken at construction. The values do not follow later changes to
    ''' the component. Without mass properties, the numbers stay zero and the arrays stay Nothing.
    ''' </summary>
    Public Class CTComponent

#Region "Instance Variables"

        ''' <summary>
        ''' The array itself is returned, so a caller can change its elements despite the read-only
        ''' field.
        ''' </summary>
        Public ReadOnly Property CenterOfMass() As Double()
            Get
                Return Me._CenterOfMass
            End Get
        End Property
        Private ReadOnly _CenterOfMass() As Double

        Public ReadOnly Property Centroid() As Double()
            Get
                Return Me._Centroid
            End Get
        End Property
        Private ReadOnly _Centroid() As Double

        Public ReadOnly Property FullName() As String
            Get
                Return Me._FullName
            End Get
        End Property
        Private ReadOnly _FullName As String

        Public ReadOnly Property Mass() As Double
            Get
                Return Me._Mass
            End Get
        End Property
        Private ReadOnly _Mass As Double


        Public ReadOnly Property Path() As String
            Get
                Return Me._Path
            End Get
        End Property
        Private ReadOnly _Path As String

        Public ReadOnly Property Pointer() As SolidWorks.Interop.sldworks.Component2
            Get
                Return Me._Pointer
            End Get
        End Property
        Private ReadOnly _Pointer As SolidWorks.Interop.sldworks.Component2

        Public ReadOnly Property ReferencedConfiguration() As String
            Get
                Return Me._ReferencedConfiguration
            End Get
        End Property
        Private ReadOnly _ReferencedConfiguration As String

        Public ReadOnly Property ShortName() As String
            Get
                Return Me._ShortName
            End Get
        End Property
        Private ReadOnly _ShortName As String

        Public ReadOnly Property SurfaceArea() As Double
            Get
                Return Me._SurfaceArea
            End Get
        End Property
        Private ReadOnly _SurfaceArea As Double

        Public ReadOnly Property Volume() As Double
            Get
                Return Me._Volume
            End Get
        End Property
        Private ReadOnly _Volume As Double

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Names and path are always read. Mass data is read only on request because it opens the
        ''' component's model.
        ''' </summary>
        Public Sub New(comp As SolidWorks.Interop.sldworks.Component2, getMassProps As Boolean)

            Dim model As SolidWorks.Interop.sldworks.ModelDoc2
            Dim totMassPropData As Object

            'Check for valid arguments:
            If comp Is Nothing Then Throw New NullReferenceException

            'Initialize variables:
            If getMassProps = True Then

                model = comp.GetModelDoc
                ' The result is read by position: 0 to 2 centre of mass, 3 volume, 4 surface area,
                ' 5 mass.
                totMassPropData = model.Extension.GetMassProperties(1, 0)
                Me._CenterOfMass = New Double() {totMassPropData(0), totMassPropData(1), totMassPropData(2)}
                ' The centroid is taken from the component's bounding box, not from the mass data,
                ' so it can differ from CenterOfMass.
                Me._Centroid = Me.GetCentroid(comp)
                Me._Mass = totMassPropData(5)
                Me._SurfaceArea = totMassPropData(4)
                Me._Volume = totMassPropData(3)

            End If

            Me._FullName = comp.Name2
            Me._Path = comp.GetPathName
            Me._Pointer = comp
            Me._ReferencedConfiguration = comp.ReferencedConfiguration
            ' The short name has both the parent path and the instance removed.
            Me._ShortName = CTAssembly.GetComponentName(comp, True)

        End Sub

#End Region

#Region "Public Methods"

        Public Sub SelectObject(append As Boolean)

            ' With append False, any current selection is replaced.
            Me.Pointer.Select(append)

        End Sub

#End Region

#Region "Private Methods"

        Private Function GetCentroid(comp As SolidWorks.Interop.sldworks.Component2) As Double()

            Dim boundingBox() As Double = comp.GetBox(False, False)

            ' The box holds the minimum corner in 0 to 2 and the maximum corner in 3 to 5. A box
            ' {0,0,0,10,20,30} gives a centre of {5,10,15}.
            Return New Double() {(boundingBox(3) + boundingBox(0)) / 2, (boundingBox(4) + boundingBox(1)) / 2, (boundingBox(5) + boundingBox(2)) / 2}

        End Function

#End Region

    End Class

#End Region

End Class
