Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports EvreMex.CTAddin
Imports EvreMex.CTAddin.CTMenu
Imports EvreMex.CTAddin.CTCommandMgr
Imports EvreMex.CTAddin.CTCommandMgr.CTCommandGroup

''' <summary>
''' Tests the add-in helpers: registering with SolidWorks in the registry, menu creation and
''' removal, and command groups with tabs and an icon strip. xUnit builds a new instance for each
''' test. That instance owns a fresh temp folder, and Dispose removes the folder and both registry
''' keys.
''' </summary>
Public Class AddinTests
    Implements IDisposable

    ' The product name of this test assembly: the default menu and item parent name.
    Private Const Product As String = "EvreMex.Tests"
    ''' <summary>
    ''' Each test instance gets its own random subfolder. The generated Icon.png strip and the test
    ''' icons therefore cannot collide between tests.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' The fixed GUID makes both registry key paths known in advance. The class has no members
    ''' because only its type is passed to the register calls.
    ''' </summary>
    <Guid("6f1d2b7e-3c4a-4e8b-9d21-7a5c0e9b4f13")>
    Private Class FakeAddin
    End Class

    Private Shared ReadOnly MachineKey As String = "SOFTWARE\SolidWorks\Addins\{" & GetType(FakeAddin).GUID.ToString() & "}"
    Private Shared ReadOnly UserKey As String = "Software\SolidWorks\AddInsStartup\{" & GetType(FakeAddin).GUID.ToString() & "}"

    ''' <summary>
    ''' Passing False to DeleteSubKeyTree means a missing key is not an error. Cleanup therefore
    ''' also works after tests that already unregistered or never registered.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
        Registry.LocalMachine.DeleteSubKeyTree(MachineKey, False)
        Registry.CurrentUser.DeleteSubKeyTree(UserKey, False)
    End Sub

    ''' <summary>
    ''' Writes a solid-colour PNG of the given size into the test folder and returns its full path,
    ''' for use as a command-group icon.
    ''' </summary>
    Private Function MakeIcon(name As String, width As Integer, height As Integer, c As Color) As String
        Dim file = Path.Combine(_dir, name)
        Using b As New Bitmap(width, height), g = Graphics.FromImage(b)
            g.Clear(c)
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub RegisterThenUnregister_WritesAndRemovesTheKeys()
        ' Registration is expected to write a default value of 1, a Title and a Description under
        ' the machine key. It also writes a default value of 1 under the user key.
        CTAddin.RegisterAddinWithSolidWorks(GetType(FakeAddin))
        Using k = Registry.LocalMachine.OpenSubKey(MachineKey)
            Assert.Equal(1, k.GetValue(""))
            Assert.Equal(Product, k.GetValue("Title"))
            Assert.Equal("Unknown", k.GetValue("Description")) ' no AssemblyDescription here
        End Using
        Using k = Registry.CurrentUser.OpenSubKey(UserKey)
            Assert.Equal(1, k.GetValue(""))
        End Using

        CTAddin.UnregisterAddinWithSolidWorks(GetType(FakeAddin))
        Assert.Null(Registry.LocalMachine.OpenSubKey(MachineKey))
        Assert.Null(Registry.CurrentUser.OpenSubKey(UserKey))
    End Sub

    <Fact>
    Public Sub Unregister_WithoutTheMachineKey_ThrowsAndKeepsTheUserKey()
        ' Only the machine key is removed by hand. The test then shows that unregistering fails on
        ' it before reaching the user key.
        CTAddin.RegisterAddinWithSolidWorks(GetType(FakeAddin))
        Registry.LocalMachine.DeleteSubKey(MachineKey)
        Assert.Throws(Of ArgumentException)(Sub() CTAddin.UnregisterAddinWithSolidWorks(GetType(FakeAddin)))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(UserKey))
    End Sub

    <Fact>
    Public Sub Menu_CreateAddsOneMenuPerDocTypeWithItsItems_RemoveTakesThemAway()
        Dim app As New SldWorks()
        ' Each item's document-type flags choose the menus it joins. The expected result maps
        ' Start to 0, Part to 1, Assembly to 2 and Drawing to 3. Report, for example, with Start
        ' Or Drawing, lands in menus 0 and 3.
        Dim menu As New CTMenu(New List(Of CTMenuItem) From {
            New CTMenuItem("Export", CTDocTypes.Part Or CTDocTypes.Assembly),
            New CTMenuItem("Import", CTDocTypes.Part),
            New CTMenuItem("Report", CTDocTypes.Start Or CTDocTypes.Drawing, Nothing, "report.bmp", "DoReport")})
        ' err starts non-empty, so the Null check below proves that a successful Create clears it.
        Dim err = "old"

        ' Create adds one menu per document type, named after the product. Items get the path
        ' "Name@Product". With no callback given, the callback is "RunMenuCommand(Name)"; a named
        ' callback wraps the item name, as in "DoReport(Report)". Items come out in document-type
        ' order.
        Assert.True(menu.Create(app, Me, 7, err))
        Assert.Null(err)
        Assert.Same(Me, app.AddinCallbacks)
        Assert.Equal({(0, Product), (1, Product), (2, Product), (3, Product)}, app.Menus.Select(Function(m) (m.DocType, m.Name)))
        Dim export = "RunMenuCommand(Export)", report = "DoReport(Report)"
        Assert.Equal({(0, "Report@" & Product, report, "report.bmp"),
                      (1, "Export@" & Product, export, Nothing),
                      (1, "Import@" & Product, "RunMenuCommand(Import)", Nothing),
                      (2, "Export@" & Product, export, Nothing),
                      (3, "Report@" & Product, report, "report.bmp")},
                     app.MenuItems.Select(Function(i) (i.DocType, i.Path, i.Callback, i.BitmapPath)))

        Assert.True(menu.Remove(app))
        Assert.Empty(app.Menus)
        Assert.Empty(app.MenuItems)
    End Sub

    <Fact>
    Public Sub Menu_RefusalsGiveFalseWithErr_RemoveStopsAtTheFirstMissingMenu()
        Dim app As New SldWorks()
        ' The parent "Tools" differs from the product name, so the item has no menu to go under.
        Dim menu As New CTMenu(New List(Of CTMenuItem) From {New CTMenuItem("Export", CTDocTypes.Part, "Tools")})
        Dim err As String = Nothing

        ' Passing Nothing as the callback object makes Create fail before any menu is added.
        Assert.False(menu.Create(app, Nothing, 7, err))
        Assert.Equal("Failed to set addin callback info.", err)
        Assert.Empty(app.Menus)

        ' The item's parent is not the menu that was added, so the host refuses the item.
        Assert.False(menu.Create(app, Me, 7, err))
        Assert.Equal("Failed add menu item: Export@Tools", err)
        Assert.Equal({(1, Product)}, app.Menus.Select(Function(m) (m.DocType, m.Name)))

        ' No menu for swDocNONE: Remove gives up there and the part menu stays.
        Assert.False(menu.Remove(app))
        Assert.Single(app.Menus)
    End Sub

    <Fact>
    Public Sub CommandMgr_CreateBuildsGroupsStripAndTabs_RemoveDropsTheGroups()
        ' The blue icon is twice as wide as it is tall, so it must be scaled to fit a square cell.
        Dim red = MakeIcon("red.png", 16, 16, Color.Red), blue = MakeIcon("blue.png", 32, 16, Color.Blue)
        Dim app As New SldWorks(), cmdMgr As New CommandManager()
        ' A tab left over from earlier, which Create is expected to clear.
        cmdMgr.Tabs.Add(New CommandTab With {.DocType = swDocumentTypes_e.swDocPART, .Name = "Old"})
        Dim tools As New CTCommandGroup(New List(Of CTCommandItem) From {
            New CTCommandItem("A", swCommandTabButtonTextDisplay_e.swCommandTabButton_TextBelow, CTCommandItemContext.All, 1),
            New CTCommandItem("B", swCommandTabButtonTextDisplay_e.swCommandTabButton_NoText, CTCommandItemContext.Menu, 0, "DoB")},
            CTDocTypes.Part Or CTDocTypes.Drawing, "Tools", {red, blue})
        Dim more As New CTCommandGroup(New List(Of CTCommandItem) From {
            New CTCommandItem("C", swCommandTabButtonTextDisplay_e.swCommandTabButton_NoText, CTCommandItemContext.Toolbar)},
            CTDocTypes.Assembly, "More")
        Dim mgr As New CTCommandMgr(New List(Of CTCommandGroup) From {tools, more})
        Dim err = "old"

        ' The final 16 is the cell size of the icon strip. Groups get user IDs 0 and 1 in list
        ' order. Part Or Drawing shows as 10 and Assembly as 4, so the part and drawing flags add
        ' as 2 + 8.
        Assert.True(mgr.Create(app, Me, cmdMgr, 5, err, 16))
        Assert.Null(err)
        Dim g0 = cmdMgr.Groups(0), g1 = cmdMgr.Groups(1)
        Assert.Equal({(0, "Tools", 10), (1, "More", 4)}, cmdMgr.Groups.Select(Function(g) (g.UserID, g.Name, g.ShowInDocumentType)))
        ' The strip is written as Icon.png next to the source icons. IconList and MainIconList
        ' both name it, and a group with no icons gets neither.
        Dim strip = Path.Combine(_dir, "Icon.png")
        Assert.Equal({strip}, CType(g0.IconList, String()))
        Assert.Equal({strip}, CType(g0.MainIconList, String()))
        Assert.Null(g1.IconList)
        ' The tooltip repeats the name. MenuTBOption is 7 for the All context and 1 for the Menu
        ' context.
        Assert.Equal({("A", "A", 1, "RunMenuCommand(A)", 7), ("B", "B", 0, "DoB(B)", 1)},
                     g0.Items.Select(Function(i) (i.Name, i.ToolTip, i.ImageListIndex, i.Callback, i.MenuTBOption)))
        ' The menu and toolbar flags follow the item contexts. "More" holds only a toolbar item,
        ' so it has a toolbar but no menu.
        Assert.Equal({True, True, True, False, True}, {g0.HasToolbar, g0.HasMenu, g0.Activated, g1.HasMenu, g1.HasToolbar})

        ' The old tab is gone; "Tools" has a tab with A's command for each type the group shows in.
        Assert.Equal({(1, "Tools", 1), (3, "Tools", 1)},
                     cmdMgr.Tabs.Select(Function(t) (t.DocType, t.Name, t.Boxes.Single().CommandIDs.Count)))
        ' The tab box holds the command ID of the group's first item. Its text type 2 is
        ' TextBelow, taken from item A.
        Assert.Equal({g0(0)}, cmdMgr.Tabs(1).Boxes(0).CommandIDs)
        Assert.Equal({2}, cmdMgr.Tabs(1).Boxes(0).TextTypes)

        ' Two 16 pixel cells; the 32 by 16 image is scaled to 16 by 8 at its cell's top.
        Using bmp As New Bitmap(strip)
            ' Two 16-pixel cells make a 32-pixel-wide strip.
            Assert.Equal(New Size(32, 16), bmp.Size)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(8, 8).ToArgb())
            ' The blue image is scaled to 16 by 8, so only the upper half of the second cell is
            ' filled. The lower half stays fully transparent.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(24, 4).ToArgb())
            Assert.Equal(0, bmp.GetPixel(24, 12).A)
        End Using

        ' Remove succeeds and leaves the command manager with no groups.
        Assert.True(mgr.Remove(app, cmdMgr, mgr))
        Assert.Empty(cmdMgr.Groups)
    End Sub

    <Fact>
    Public Sub CommandMgr_FailuresGiveFalseWithErr()
        Dim red = MakeIcon("red.png", 16, 16, Color.Red)
        Dim app As New SldWorks(), cmdMgr As New CommandManager()
        Dim a As New CTCommandGroup(New List(Of CTCommandItem) From {
            New CTCommandItem("A", swCommandTabButtonTextDisplay_e.swCommandTabButton_NoText, CTCommandItemContext.Button)},
            CTDocTypes.Part, "A", {red, Path.Combine(_dir, "missing.png")})
        Dim mgr As New CTCommandMgr(New List(Of CTCommandGroup) From {a})
        Dim err As String = Nothing

        Assert.False(mgr.Create(app, Nothing, cmdMgr, 1, err))
        Assert.Equal("Failed to set addin callback info.", err)
        Assert.Empty(cmdMgr.Groups)

        ' One missing icon drops the whole strip.
        Assert.True(mgr.Create(app, Me, cmdMgr, 1, err, 16))
        ' A missing icon does not fail Create; the group is still made, only without icons.
        Assert.Null(cmdMgr.Groups(0).IconList)
        Assert.False(File.Exists(Path.Combine(_dir, "Icon.png")))

        ' A second Create clears the tabs, then the host refuses group id 0, still in use.
        Assert.False(mgr.Create(app, Me, cmdMgr, 1, err))
        ' The error message quotes the swCreateCommandGroupErrors member name.
        Assert.Equal("Failed to create command group with error swCreateCommandGroup_Failed", err)
        Assert.Empty(cmdMgr.Tabs)

        ' Every group is tried; err names the last that failed.
        Dim none = New List(Of CTCommandItem)
        ' Group A exists in the host, but groups B and C were never created, so removing them
        ' fails.
        Dim all As New CTCommandMgr(New List(Of CTCommandGroup) From {a, New CTCommandGroup(none, CTDocTypes.Part, "B"), New CTCommandGroup(none, CTDocTypes.Part, "C")})
        ' A failure does not stop the loop: A is still removed, and err keeps only the message for
        ' C.
        Assert.False(all.Remove(app, cmdMgr, all, err))
        Assert.Equal("Failed to remove command group C", err)
        Assert.Empty(cmdMgr.Groups)
    End Sub

End Class
