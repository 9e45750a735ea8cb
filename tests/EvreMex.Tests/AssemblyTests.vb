' CTAssembly against the stand-in's assembly, components and selection manager.
Public Class AssemblyTests

    ''' <summary>
    ''' xUnit builds a fresh class instance for each test, so every test starts with an empty
    ''' assembly, no components and no selection.
    ''' </summary>
    Private ReadOnly asm As New AssemblyDoc()

    ' A component of asm referencing a part at path (no part when path is Nothing).
    Private Function Comp(name As String, path As String,
                          Optional state As Integer = swComponentSuppressionState_e.swComponentFullyResolved) As Component2
        ' Model ties the component to asm; unless a test passes another state, it starts fully
        ' resolved.
        Dim c As New Component2(name) With {.Model = asm, .Suppression = state}
        ' Leaving ModelDoc empty is how later tests make resolving a component fail.
        If path IsNot Nothing Then c.ModelDoc = New PartDoc With {.PathName = path}
        ' Adding it to asm.Components is what lets assembly-wide calls such as
        ' ResolveAllLightweightComponents reach the component.
        asm.Components.Add(c)
        Return c
    End Function

    <Fact>
    Public Sub GetComponents_SnapshotsWithMassDataInOrder()
        Dim a = Comp("Sub-1/Base-Plate-1", "/p/plate.sldprt"), b = Comp("Bolt-2", "/p/bolt.sldprt")
        a.ReferencedConfiguration = "Thick"
        ' Box a runs from (0,0,0) to (10,20,30), so the expected Centroid {5,10,15} is the box
        ' midpoint, kept apart from the center of mass {1,2,3}.
        a.Box = {0, 0, 0, 10, 20, 30} : b.Box = {1, 1, 1, 1, 1, 1}
        With a.ModelDoc
            .Volume = 0.002 : .SurfaceArea = 0.3 : .CenterOfMass = {1, 2, 3}
        End With
        Dim list = CTAssembly.GetComponents({a, b}, True)
        Assert.Same(a, list(0).Pointer) : Assert.Same(b, list(1).Pointer)
        With list(0)
            Assert.Equal({1.0, 2, 3}, .CenterOfMass)
            Assert.Equal({5.0, 10, 15}, .Centroid)
            ' The expected mass of 2.0 is 1000 times the volume of 0.002.
            Assert.Equal(0.002, .Volume) : Assert.Equal(0.3, .SurfaceArea) : Assert.Equal(2.0, .Mass, 9)
            ' ShortName drops the "Sub-1/" parent prefix and the trailing "-1" instance part;
            ' FullName keeps both.
            Assert.Equal("Sub-1/Base-Plate-1", .FullName) : Assert.Equal("Base-Plate", .ShortName)
            Assert.Equal("/p/plate.sldprt", .Path) : Assert.Equal("Thick", .ReferencedConfiguration)
        End With
        ' b is selected without append and a is appended, so b sits at selection index 1 and a at
        ' index 2.
        list(1).SelectObject(False) : list(0).SelectObject(True)
        Assert.Same(b, asm.SelectionManager.GetSelectedObject6(1, -1))
        Assert.Same(a, asm.SelectionManager.GetSelectedObject6(2, -1))
        ' A lightweight component has no model: without mass data it is still read.
        a.Suppression = swComponentSuppressionState_e.swComponentLightweight
        ' With mass data off, a lightweight component still gets an entry, but its CenterOfMass
        ' stays Nothing.
        Assert.Null(CTAssembly.GetComponents({a}, False)(0).CenterOfMass)
        ' Both a Nothing array and an empty array give Nothing rather than an empty list.
        Assert.Null(CTAssembly.GetComponents(Nothing, True))
        Assert.Null(CTAssembly.GetComponents({}, True))
    End Sub

    <Fact>
    Public Sub ComponentName_DropsParentsAndLastHyphenPart()
        Dim c = Comp("Sub-1/Base-Plate-1", Nothing)
        ' Only the text after the last "/" is kept; passing True also cuts from the last hyphen
        ' on, and a name without a hyphen comes back whole.
        Assert.Equal("Base-Plate-1", CTAssembly.GetComponentName(c, False))
        Assert.Equal("Base-Plate", CTAssembly.GetComponentName(c, True))
        Assert.Equal("Plate", CTAssembly.GetComponentName(Comp("Plate", Nothing), True))
        Assert.Equal(3, CTAssembly.GetComponentInstance(Comp("Sub-1/Bracket-3", Nothing)))
        ' The test expects "Plate", which has no hyphen-separated instance number, to raise
        ' FormatException.
        Assert.Throws(Of FormatException)(Function() CTAssembly.GetComponentInstance(Comp("Plate", Nothing)))
    End Sub

    <Fact>
    Public Sub RenameComponent_TrueWhenNameReadsBack()
        Dim app As New SldWorks()
        Dim c = Comp("Sub-1/Bracket-3", "/p/bracket.sldprt")
        Assert.True(CTAssembly.RenameComponent(app, c, "Arm"))
        ' The parent prefix and instance number survive the rename: "Sub-1/Bracket-3" renamed to
        ' "Arm" reads back as "Sub-1/Arm-3".
        Assert.Equal("Sub-1/Arm-3", c.Name2)
        ' The test also expects preference toggle 18 to be on after a rename.
        Assert.True(app.UserPreferenceToggles(18))
        ' A new name containing "/" does not read back, so the call returns False and the old name
        ' stays.
        Assert.False(CTAssembly.RenameComponent(app, c, "Arm/Left"))
        Assert.Equal("Sub-1/Arm-3", c.Name2)
    End Sub

    <Fact>
    Public Sub CreateUniqueCompArray_KeepsFirstOfEachPathCaseSensitive()
        Dim a1 = Comp("A-1", "/p/a.sldprt"), b = Comp("B-1", "/p/b.sldprt")
        Dim a2 = Comp("A-2", "/p/a.sldprt"), upper = Comp("A-3", "/p/A.sldprt")
        ' a2 is dropped because its path matches a1 exactly, but "/p/A.sldprt" differs only in
        ' case and is kept; the first occurrences stay in order.
        Assert.Equal(New Object() {a1, b, upper}, CTAssembly.CreateUniqueCompArray(Nothing, {a1, b, a2, upper}))
        Assert.Null(CTAssembly.CreateUniqueCompArray(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub VerifyComponentState_ChecksOrSetsState()
        Dim c = Comp("A-1", "/p/a.sldprt")
        ' Without the third argument the state is only checked; passing True sets it and then
        ' returns True.
        Assert.True(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Resolved))
        Assert.False(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Suppressed))
        Assert.True(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Suppressed, True))
        Assert.True(c.IsSuppressed())
        Assert.False(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Resolved))
        Assert.True(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Resolved, True))
        Assert.Equal(swComponentSuppressionState_e.swComponentResolved, c.GetSuppression())
        Assert.True(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Resolved))
        c.Suppression = swComponentSuppressionState_e.swComponentLightweight
        ' A lightweight component does not count as Resolved.
        Assert.False(CTAssembly.VerifyComponentState(c, CTAssembly.ComponentState.Resolved))
        Assert.False(CTAssembly.VerifyComponentState(c, CType(2, CTAssembly.ComponentState), True))
        ' Resolving needs the referenced document.
        Assert.False(CTAssembly.VerifyComponentState(Comp("B-1", Nothing), CTAssembly.ComponentState.Resolved, True))
    End Sub

    <Fact>
    Public Sub ResolveAllLightweightComponents_ResolvesOrReportsFailure()
        Dim a = Comp("A-1", "/p/a.sldprt", swComponentSuppressionState_e.swComponentLightweight)
        Dim b = Comp("B-1", "/p/b.sldprt", swComponentSuppressionState_e.swComponentFullyLightweight)
        ' Both lightweight and fully lightweight components end up fully resolved.
        Assert.True(CTAssembly.ResolveAllLightweightComponents(asm))
        Assert.Equal(swComponentSuppressionState_e.swComponentFullyResolved, a.GetSuppression())
        Assert.Equal(swComponentSuppressionState_e.swComponentFullyResolved, b.GetSuppression())
        Comp("C-1", Nothing, swComponentSuppressionState_e.swComponentLightweight)
        ' A single component without a document makes the whole call return False.
        Assert.False(CTAssembly.ResolveAllLightweightComponents(asm))
    End Sub

    <Fact>
    Public Sub GetEntitysComponent_GivesComponentOfEntitiesOnly()
        Dim c = Comp("A-1", "/p/a.sldprt")
        ' Only an entity yields a component; a component itself or Nothing yields Nothing.
        Assert.Same(c, CTAssembly.GetEntitysComponent(New Face2 With {.Component = c}))
        Assert.Null(CTAssembly.GetEntitysComponent(c))
        Assert.Null(CTAssembly.GetEntitysComponent(Nothing))
    End Sub

    <Fact>
    Public Sub GetSelectedComponents_UnsuppressedOnePerFileResolvedAndReselected()
        Dim a1 = Comp("A-1", "/p/a.sldprt", swComponentSuppressionState_e.swComponentLightweight)
        Dim a2 = Comp("A-2", "/P/A.SLDPRT"), s = Comp("S-1", "/p/s.sldprt", swComponentSuppressionState_e.swComponentSuppressed)
        Dim c = Comp("C-1", "/p/c.sldprt", swComponentSuppressionState_e.swComponentResolved)
        Assert.Null(CTAssembly.GetSelecetedComponents(asm))
        Dim face As New Face2 With {.Model = asm}
        ' The face is selected first, without append, and the components are appended after it; it
        ' is not in the result.
        face.Select(False)
        For Each x In {a1, a2, s, c}
            x.Select(True)
        Next
        ' "/P/A.SLDPRT" counts as the same file as a1 here, unlike in CreateUniqueCompArray, and
        ' the suppressed s is left out; the two returned components end up selected again.
        Assert.Equal({a1, c}, CTAssembly.GetSelecetedComponents(asm, False, True))
        Assert.Equal(swComponentSuppressionState_e.swComponentFullyResolved, a1.GetSuppression())
        Assert.Equal(swComponentSuppressionState_e.swComponentFullyResolved, c.GetSuppression())
        Assert.Equal(2, asm.SelectionManager.GetSelectedObjectCount2(-1))
        ' Resolving all: every lightweight component of the assembly, selection left cleared.
        Dim other = Comp("D-1", "/p/d.sldprt", swComponentSuppressionState_e.swComponentLightweight)
        ' Passing True also resolves D-1, which was never selected, and leaves nothing selected.
        Assert.Equal({a1, c}, CTAssembly.GetSelecetedComponents(asm, True))
        Assert.Equal(swComponentSuppressionState_e.swComponentFullyResolved, other.GetSuppression())
        Assert.Equal(0, asm.SelectionManager.GetSelectedObjectCount2(-1))
        ' A selected component that cannot be resolved gives Nothing.
        Comp("E-1", Nothing, swComponentSuppressionState_e.swComponentLightweight).Select(False)
        Assert.Null(CTAssembly.GetSelecetedComponents(asm))
    End Sub

End Class
