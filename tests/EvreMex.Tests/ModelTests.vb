' CTCustPropManager, CTEqnManager and CTModel against the stand-in's documents; files go to a temporary folder.
Public Class ModelTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "model-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything the tests wrote, including the src and out
        ' subfolders made by the PackAndGo test.
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Builds an equation from a name and a value. The delete-except test passes empty values
    ''' because only the names are compared there.
    ''' </summary>
    Private Shared Function Eqn(name As String, value As String) As CTEqnManager.CTEquation
        Return New CTEqnManager.CTEquation(name, value)
    End Function

    <Fact>
    Public Sub CustomProperties_ConfigurationAndDocumentLevel()
        ' The document has a path and a "Long" configuration, so both the document-level set and a
        ' configuration-level set of properties exist.
        Dim part As New PartDoc With {.PathName = "/p/Bracket.sldprt"}
        part.Configurations.Add(New Configuration With {.Name = "Long"})
        Dim mgr As New CTCustPropManager(part)
        ' An empty configuration name addresses the document-level property set.
        Assert.True(mgr.SetProperty("Material", "", "Steel"))
        Assert.True(mgr.SetProperty("Description", "Long", "$PRP:""Material"" plate"))
        ' The lookup ignores case, so "description" finds "Description". With resolution on, the
        ' $PRP reference is filled from the document-level Material value, giving "Steel plate".
        Assert.Equal("Steel plate", mgr.GetProperty("description", "Long", True))
        ' With resolution off, the raw expression text comes back unchanged.
        Assert.Equal("$PRP:""Material"" plate", mgr.GetProperty("Description", "Long", False))
        ' A property set on a configuration is not visible at document level, so the result is
        ' Nothing.
        Assert.Null(mgr.GetProperty("Description", "", False))
        Assert.True(mgr.DeleteProperty("Material", ""))
        ' Deleting a name that was already removed still reports True.
        Assert.True(mgr.DeleteProperty("Material", ""))
        Assert.Null(mgr.GetProperty("Material", "", True))
        ' Single() also proves that the configuration holds exactly one property.
        Dim p = mgr.GetAllProperties("Long").Single()
        Assert.Equal("Description", p.Name) : Assert.Equal(swCustomInfoType_e.swCustomInfoText, p.Type)
        ' Value keeps the expression. Because Material is now gone, the resolved value drops the
        ' reference: "$PRP:"Material" plate" becomes " plate".
        Assert.Equal("$PRP:""Material"" plate", p.Value) : Assert.Equal(" plate", p.Value_Resolved)
        ' After the deletes, the document-level set is empty.
        Assert.Empty(mgr.GetAllProperties(""))
    End Sub

    <Fact>
    Public Sub CustomProperties_FeatureLevelAndTextReplacesType()
        Dim part As New PartDoc()
        Dim feat As New Feature With {.Name = "Cut-List-Item1"}
        Dim mgr As New CTCustPropManager(part)
        ' A number-typed "Length" property is put on the feature directly through the feature's
        ' own manager, before CTCustPropManager touches it.
        feat.CustomPropertyManager.Add3("Length", swCustomInfoType_e.swCustomInfoNumber, "2.5", 0)
        Assert.True(mgr.SetProperty("QTY", feat, "4"))
        ' "LENGTH" matches the existing "Length" whatever the case and replaces it. The listing
        ' below shows it after QTY, under the new spelling and with text type.
        Assert.True(mgr.SetProperty("LENGTH", feat, "long"))
        Assert.Equal("4", mgr.GetProperty("QTY", feat, False))
        Assert.Equal({"QTY", "LENGTH"}, mgr.GetAllProperties(feat).Select(Function(x) x.Name))
        Assert.All(mgr.GetAllProperties(feat), Sub(x) Assert.Equal(swCustomInfoType_e.swCustomInfoText, x.Type))
        ' Properties on a feature do not appear in the document-level list.
        Assert.Empty(mgr.GetAllProperties(""))
    End Sub

    <Fact>
    Public Sub CustomProperties_NoModelGivesNothingOrFalse()
        ' A manager built on Nothing does not throw; each call reports failure instead.
        Dim mgr As New CTCustPropManager(Nothing)
        Dim feat As New Feature()
        Assert.Null(mgr.GetProperty("A", "", False)) : Assert.Null(mgr.GetProperty("A", feat, False))
        Assert.False(mgr.SetProperty("A", "", "1")) : Assert.False(mgr.SetProperty("A", feat, "1"))
        Assert.False(mgr.DeleteProperty("A", ""))
        ' The list calls give Nothing rather than an empty sequence, so callers must test for
        ' Nothing.
        Assert.Null(mgr.GetAllProperties("")) : Assert.Null(mgr.GetAllProperties(feat))
    End Sub

    <Fact>
    Public Sub Equations_AddGetSetDeleteEvaluate()
        Dim part As New PartDoc()
        Dim eqns As New CTEqnManager(part)
        Assert.True(eqns.AddEquation(Eqn("D1@Sketch1", "20"), True))
        ' The lookup ignores case but returns the name as it was stored.
        Dim e = eqns.GetEquation("d1@sketch1")
        Assert.Equal("D1@Sketch1", e.Name) : Assert.Equal("20", e.Value)
        Dim failed As New List(Of CTEqnManager.CTEquation)
        Dim dup = Eqn("D1@Sketch1", "5")
        ' A batch holding a duplicate name returns False, yet the other entries are still added.
        ' Only the duplicate instance goes into the failed list.
        Assert.False(eqns.AddEquations({Eqn("D2@Sketch1", """D1@Sketch1"" * 2"), dup, Eqn("Width", "10")}.ToList(), False, failed))
        Assert.Same(dup, failed.Single())
        Assert.Equal({"D1@Sketch1", "D2@Sketch1", "Width"}, eqns.GetAllEquations().Select(Function(x) x.Name))
        ' Reading back strips the quotes written around a referenced name: ""D1@Sketch1" * 2"
        ' reads as "D1@Sketch1 * 2".
        Assert.Equal("D1@Sketch1 * 2", eqns.GetEquation("D2@Sketch1").Value)
        eqns.Evaluate()
        ' Index 1 is the second equation, D2, which evaluates to 20 * 2 = 40.
        Assert.Equal(40.0, part.EquationManager.Value(1))
        Assert.True(eqns.SetEquation(Eqn("D1@Sketch1", "30")))
        eqns.Evaluate()
        ' After D1 is set to 30 and the equations are evaluated again, D2 follows: 30 * 2 = 60.
        Assert.Equal(60.0, part.EquationManager.Value(1))
        ' An equation whose value holds a comparison is passed over by name lookups.
        Assert.True(eqns.AddEquation(Eqn("Flag", "IIF(""Width"" = 10, 1, 0)"), False))
        ' SetEquation changes only an existing name. An unknown name is not added, and the call
        ' yields False.
        Assert.False(eqns.SetEquation(Eqn("Depth", "1")))
        ' Deletion matches names case-insensitively, so "WIDTH" removes Width even though Flag
        ' also refers to it. A second delete finds nothing and returns False.
        Assert.True(eqns.DeleteEquation("WIDTH"))
        Assert.False(eqns.DeleteEquation("Width"))
    End Sub

    <Fact>
    Public Sub Equations_DeleteAllAndAllBut()
        Dim part As New PartDoc()
        Dim eqns As New CTEqnManager(part)
        Dim failed As New List(Of CTEqnManager.CTEquation)
        Assert.True(eqns.AddEquations({Eqn("A", "1"), Eqn("B", "2"), Eqn("C", "3"), Eqn("D", "4")}.ToList(), False, failed))
        ' Kept names match exactly, case included.
        Assert.True(eqns.DeleteAllEquationsExcept({Eqn("B", ""), Eqn("d", "")}.ToList(), failed))
        Assert.Equal({"B"}, eqns.GetAllEquations().Select(Function(x) x.Name))
        ' A keep-list of Nothing is rejected with False instead of deleting everything.
        Assert.False(eqns.DeleteAllEquationsExcept(Nothing, failed))
        Assert.True(eqns.AddEquation(Eqn("E", "5"), False))
        ' Delete-all also clears E, which was added after the earlier filtering, so the count
        ' drops to zero.
        Assert.True(eqns.DeleteAllEquations(failed))
        Assert.Equal(0, part.EquationManager.GetCount())
        ' Construction needs both a model and its equation manager. If either is Nothing,
        ' ArgumentNullException is thrown.
        Assert.Throws(Of ArgumentNullException)(Function() New CTEqnManager(New PartDoc With {.EquationManager = Nothing}))
        Assert.Throws(Of ArgumentNullException)(Function() New CTEqnManager(Nothing))
    End Sub

    <Fact>
    Public Sub GetFeatures_TreeOrderOneSubLevelAndReferencedComponents()
        Dim pin As New PartDoc()
        ' Boss belongs to the pin part and can be reached only through the component reference.
        pin.Features.Add(New Feature With {.Name = "Boss", .TypeName = "Extrusion"})
        Dim sketch As New Feature With {.Name = "Sketch1", .TypeName = "ProfileFeature"}
        ' Deep sits two levels down, under Sketch1, which is itself under Cut, so it must not
        ' appear in the result.
        sketch.SubFeatures.Add(New Feature With {.Name = "Deep", .TypeName = "Other"})
        Dim cut As New Feature With {.Name = "Cut", .TypeName = "ICE"}
        cut.SubFeatures.Add(sketch)
        ' The SpecificFeature of the Reference feature is a component whose model document is the
        ' pin part.
        Dim ref As New Feature With {.Name = "Pin-1", .TypeName = "Reference", .SpecificFeature = New Component2("Pin-1") With {.ModelDoc = pin}}
        ' Skipped hangs under the reference feature and must be absent from the result.
        ref.SubFeatures.Add(New Feature With {.Name = "Skipped", .TypeName = "Other"})
        Dim asm As New AssemblyDoc()
        asm.Features.AddRange({New Feature With {.Name = "Origin", .TypeName = "OriginProfileFeature"}, cut, ref,
                               New Feature With {.Name = "Mates", .TypeName = "MateGroup"}})
        Dim feats = CTModel.GetFeatures(asm)
        ' The walk lists the top-level features in tree order. Direct children are added right
        ' after their parent (Sketch1 after Cut), and deeper levels are skipped. A component
        ' reference is followed by the referenced model's features (Boss) instead of its own
        ' children.
        Assert.Equal({"Origin", "Cut", "Sketch1", "Pin-1", "Boss", "Mates"}, feats.Select(Function(f) f.Name))
        ' Only the one-level children are flagged SubFeature. Features pulled in from a referenced
        ' model are not flagged.
        Assert.Equal({False, False, True, False, False, False}, feats.Select(Function(f) f.SubFeature))
    End Sub

    <Fact>
    Public Sub GetPartType_SheetMetalWeldmentBothOrFalse()
        Dim part As New PartDoc With {.PathName = "/p/a.sldprt"}
        ' The type starts as Both to show that the ByRef type is overwritten even when the call
        ' returns False.
        Dim t = CTModel.CTFeatureTypes.Both
        ' A part with neither a sheet-metal nor a weldment feature returns False and sets the type
        ' to Standard.
        Assert.False(CTModel.GetPartType(part, t))
        Assert.Equal(CTModel.CTFeatureTypes.Standard, t)
        part.Features.Add(New Feature With {.Name = "Sheet-Metal", .TypeName = "SheetMetal"})
        Assert.True(CTModel.GetPartType(part, t))
        Assert.Equal(CTModel.CTFeatureTypes.SheetMetal, t)
        part.Features.Add(New Feature With {.Name = "Weldment", .TypeName = "WeldmentFeature"})
        ' With both kinds of feature present, the result is Both.
        Assert.True(CTModel.GetPartType(part, t))
        Assert.Equal(CTModel.CTFeatureTypes.Both, t)
        ' Not a part file: False, the type left as it was.
        part.PathName = "/p/a.sldasm" : t = CTModel.CTFeatureTypes.Weldment
        Assert.False(CTModel.GetPartType(part, t))
        Assert.Equal(CTModel.CTFeatureTypes.Weldment, t)
        Assert.False(CTModel.GetPartType(Nothing, t))
    End Sub

    <Fact>
    Public Sub SaveModel_PlainSaveAndResultCodes()
        Dim file = Path.Combine(dir, "a.sldprt")
        Dim part As New PartDoc With {.PathName = file}
        ' The start value of -1 proves that each call writes a result code.
        Dim result As CTModel.SaveModelResult = -1
        ' A target of Nothing without save-as saves in place, to the document's own path.
        Assert.True(CTModel.SaveModel(part, Nothing, Nothing, False, result))
        Assert.Equal(CTModel.SaveModelResult.Success, result)
        Assert.True(IO.File.Exists(file))
        part.OpenedReadOnly = True
        ' A read-only document fails with FileIsReadOnly even when a target is given.
        Assert.False(CTModel.SaveModel(part, "", Nothing, False, result))
        Assert.Equal(CTModel.SaveModelResult.FileIsReadOnly, result)
        part.OpenedReadOnly = False : part.PathName = Path.Combine(dir, "missing", "a.sldprt")
        ' A plain save into a folder that does not exist fails with GenericError. The same folder
        ' given as a save-as target below gives InvalidFilePath instead.
        Assert.False(CTModel.SaveModel(part, Nothing, Nothing, False, result))
        Assert.Equal(CTModel.SaveModelResult.GenericError, result)
        Assert.False(CTModel.SaveModel(Nothing, file, Nothing, False, result))
        Assert.Equal(CTModel.SaveModelResult.NoModel, result)
        ' Save as: to a writable folder, leaving no probe file; a missing folder is an invalid path.
        Assert.True(CTModel.SaveModel(New PartDoc(), Path.Combine(dir, "b.sldprt"), Nothing, True, result))
        ' Listing exactly two files confirms that save-as wrote b.sldprt and left nothing else in
        ' the folder.
        Assert.Equal({"a.sldprt", "b.sldprt"}, Directory.GetFiles(dir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        ' These save-as targets are rejected: none at all, a bare file name with no folder, a
        ' folder path ending in a separator, and a file inside a missing folder.
        For Each target In {Nothing, "a.sldprt", dir & "/", Path.Combine(dir, "missing", "b.sldprt")}
            ' The result is reset each time, so every rejected target must set its own code.
            result = -1
            Assert.False(CTModel.SaveModel(New PartDoc(), target, Nothing, True, result))
            Assert.Equal(CTModel.SaveModelResult.InvalidFilePath, result)
        Next
    End Sub

    <Fact>
    Public Sub PackAndGo_CopiesDocumentsWithPrefixSuffixAndDrawings()
        Dim src = Path.Combine(dir, "src"), out = Path.Combine(dir, "out")
        Directory.CreateDirectory(src)
        Dim drw = Path.Combine(src, "plate.slddrw")
        ' The drawing lies beside the part and shares its base name.
        IO.File.WriteAllText(drw, "drawing")
        Dim part As New PartDoc With {.PathName = Path.Combine(src, "plate.sldprt")}
        Dim asm As New AssemblyDoc With {.PathName = Path.Combine(src, "frame.sldasm")}
        asm.Components.Add(New Component2("plate-1") With {.Model = asm, .ModelDoc = part})
        Dim ins As String() = Nothing, outs As String() = Nothing, err As String = Nothing
        ' The copies go to out. Each name is built as prefix + base name + suffix + extension, so
        ' plate.sldprt becomes P-plate-R1.sldprt.
        Assert.True(CTModel.PackAndGo(asm, out, "P-", "-R1", True, ins, outs, err))
        ' The inputs come in this order: the assembly, the referenced part, then the drawing found
        ' beside the part.
        Assert.Equal({asm.PathName, part.PathName, drw}, ins)
        Assert.Equal({"P-frame-R1.sldasm", "P-plate-R1.sldprt", "P-plate-R1.slddrw"}.Select(Function(n) Path.Combine(out, n)), outs)
        Assert.All(outs, Sub(f) Assert.True(IO.File.Exists(f)))
        ' The drawing's content is copied unchanged.
        Assert.Equal("drawing", IO.File.ReadAllText(outs(2)))
        ' Packing again into the same folder with the flag set to False fails because the outputs
        ' already exist. The reason comes back in the error message.
        Assert.False(CTModel.PackAndGo(asm, out, "P-", "-R1", False, ins, outs, err))
        Assert.Equal("File already exists.", err)
        ' An empty output folder cannot be used as the save-to name.
        Assert.False(CTModel.PackAndGo(asm, "", Nothing, Nothing, False, ins, outs, err))
        Assert.Equal("Failed to set save-to name.", err)
        Assert.False(CTModel.PackAndGo(Nothing, out, Nothing, Nothing, False, ins, outs, err))
        Assert.Equal("Model is null.", err)
    End Sub

    <Fact>
    Public Sub ReadWriteState_GetAndSet()
        Dim file = Path.Combine(dir, "a.sldprt")
        ' An empty file on disk gives the file attributes something to act on.
        IO.File.WriteAllText(file, "")
        Dim part As New PartDoc With {.PathName = file}
        ' A freshly written file reads as Write.
        Assert.Equal(CTModel.ReadWriteState.Write, CTModel.GetReadWriteState(part))
        Assert.True(CTModel.SetReadWriteState(part, CTModel.ReadWriteState.Read))
        Assert.Equal(CTModel.ReadWriteState.Read, CTModel.GetReadWriteState(part))
        Assert.True(CTModel.SetReadWriteState(part, CTModel.ReadWriteState.Write))
        Assert.Equal(CTModel.ReadWriteState.Write, CTModel.GetReadWriteState(part))
        ' A document with no path cannot have its state set.
        Assert.False(CTModel.SetReadWriteState(New PartDoc(), CTModel.ReadWriteState.Read))
        ' GetReadWriteState does not guard against Nothing; it throws NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() CTModel.GetReadWriteState(Nothing))
    End Sub

    <Fact>
    Public Sub DisplayStates_RenameShowDeleteOnActiveOrGivenConfiguration()
        Dim part As New PartDoc()
        Dim other As New Configuration With {.Name = "Other"}, cfg As New Configuration With {.Name = "Default"}
        cfg.DisplayStates.AddRange({"Display State-1", "Red", "Blue"})
        part.Configurations.AddRange({other, cfg})
        ' Passing Nothing as the configuration targets the active one, which is Default here.
        part.ActiveConfiguration = cfg
        ' With Nothing as the old name, the first state, "Display State-1", is renamed to "Main".
        Assert.True(CTModel.RenameDisplayState(part, Nothing, Nothing, "Main"))
        Assert.True(CTModel.RenameDisplayState(part, Nothing, "Red", "Paint"))
        Assert.True(CTModel.ShowDisplayState(part, Nothing, "Blue"))
        ' Deleting "Blue" fails once it has been shown, while deleting "Main" succeeds.
        Assert.False(CTModel.DeleteDisplayState(part, Nothing, "Blue"))
        Assert.True(CTModel.DeleteDisplayState(part, Nothing, "Main"))
        ' The remaining states are listed as Blue then Paint, which is not the order they were
        ' added in.
        Assert.Equal({"Blue", "Paint"}, cfg.DisplayStates)
        ' The Other configuration has no display states, so Paint cannot be shown there.
        Assert.False(CTModel.ShowDisplayState(part, other, "Paint"))
    End Sub

    <Fact>
    Public Sub Views_GraphicsUpdatingAndNamedViewNormalToFace()
        Dim part As New PartDoc()
        ' Passing False turns off graphics updating on the active view.
        CTModel.ToggleGraphicsUpdating(part, False)
        Assert.False(part.ActiveView.EnableGraphicsUpdate)
        ' The plane normal (0, 0, -3) is scaled to unit length, so the named view stores (0, 0,
        ' -1).
        Dim face As New Face2 With {.Model = part, .Surface = Surface.Plane({0, 0, 0}, {0, 0, -3})}
        Dim before As New Face2 With {.Model = part}
        ' This earlier selection shows that creating the view replaces the selection.
        before.Select(False)
        Assert.True(CTModel.CreateNamedViewNormalToFace(part, "Under", face))
        ' Only the face stays selected; the earlier selection has been cleared.
        Assert.Equal(1, part.SelectionManager.GetSelectedObjectCount2(-1))
        Assert.Same(face, part.SelectionManager.GetSelectedObject6(1, -1))
        Assert.Equal({0.0, 0, -1}, part.NamedViews("Under"))
        Assert.False(CTModel.CreateNamedViewNormalToFace(part, "X", Nothing))
        Assert.False(CTModel.CreateNamedViewNormalToFace(Nothing, "X", face))
    End Sub

    <Fact>
    Public Sub AreObjectsSame_SameEntityOnly()
        Dim part As New PartDoc()
        Dim f1 As New Face2(), f2 As New Face2()
        ' The same object seen through an Object reference compares as the same entity.
        Dim handle As Object = f1
        Assert.True(CTModel.AreObjectsSame(part, f1, handle))
        Assert.False(CTModel.AreObjectsSame(part, f1, f2))
        ' Nothing never matches anything.
        Assert.False(CTModel.AreObjectsSame(part, Nothing, f1))
    End Sub

End Class
