' Registers a SolidWorks add-in in the registry and builds its user interface from plain
' description objects. CTMenu adds a top-level menu with CTMenuItem entries for each document
' type. CTCommandMgr creates command groups, commands and command-manager tabs from CTCommandGroup
' and CTCommandItem descriptions. Callers build the descriptions first, then call Create with the
' running SldWorks object and the add-in cookie; Create registers mainClass as the callback
' target, so each item's callback string resolves against it. Remove undoes the user interface,
' DisconnectFromSWCleanup releases the COM references last, and CTDocTypes flags select document
' types throughout.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Public Class CTAddin

#Region " Class Constants "

#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Any item built without an explicit callback gets this method name with its own name appended
    ''' in parentheses. For example, an item named Export gets "RunMenuCommand(Export)", so one
    ''' method on the callback object can serve every item.
    ''' </summary>
    Const DefaultCallbackMethodName As String = "RunMenuCommand"
#End Region

#Region " Public Properties "


#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Writes two keys, each named by the type's GUID in braces. The HKLM key holds the default
    ''' value 1 plus a Description and Title from the calling assembly; the HKCU startup key holds
    ''' the default value 1. CreateSubKey opens a key that already exists, so registering again just
    ''' rewrites the values.
    ''' </summary>
    Public Shared Sub RegisterAddinWithSolidWorks(t As Type)
        ' Setup the registry key on SolidWorks startup.
        Dim rkSw As RegistryKey = Registry.LocalMachine
        Dim rkUser As RegistryKey = Registry.CurrentUser

        Dim keyname = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString + "}"
        Dim rk = rkSw.CreateSubKey(keyname)
        rk.SetValue(Nothing, 1)
        ' GetCallingAssembly returns the assembly that called this method, so the text comes from
        ' the caller's assembly.
        rk.SetValue("Description", CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.Description, System.Reflection.Assembly.GetCallingAssembly))
        rk.SetValue("Title", CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, System.Reflection.Assembly.GetCallingAssembly))
        rk.Close()

        keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString + "}"
        rk = rkUser.CreateSubKey(keyname)
        rk.SetValue(Nothing, 1)
        rk.Close()
    End Sub

    ''' <summary>
    ''' Deletes both keys written by RegisterAddinWithSolidWorks. DeleteSubKey throws if a key is
    ''' missing, so unregistering twice raises an exception, and a failure on the HKLM key leaves
    ''' the HKCU key in place.
    ''' </summary>
    Public Shared Sub UnregisterAddinWithSolidWorks(t As Type)
        ' Handle the unregistration of the addin-in within SolidWorks.
        Dim rkSw As RegistryKey = Registry.LocalMachine
        Dim rkUser As RegistryKey = Registry.CurrentUser

        Dim keyname = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString + "}"
        rkSw.DeleteSubKey(keyname)
        keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString + "}"
        rkUser.DeleteSubKey(keyname)
    End Sub

    ''' <summary>
    ''' Releases the command manager, when one is given, before the SldWorks object. It then runs
    ''' two collect-and-finalize passes, so objects freed by finalizers in the first pass are
    ''' collected in the second. Neither reference may be used after this call.
    ''' </summary>
    Public Shared Sub DisconnectFromSWCleanup(app As SldWorks, Optional swCmdMgr As CommandManager = Nothing)
        If swCmdMgr IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(swCmdMgr)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Draws the image files side by side into one transparent strip that is iconSize high and
    ''' iconSize times the file count wide, then saves it as Icon.png in the first file's folder,
    ''' overwriting any file there. Returns a one-element array holding that path. Returns Nothing
    ''' when files is Nothing, when files is empty (the files(0) access throws and is caught), when
    ''' any file is missing, or when drawing fails.
    ''' </summary>
    Private Shared Function GetCombineBitmapFilePath(files As String(), Optional iconSize As Integer = 128) As String()
        Dim filePaths(0) As String
        Dim bitmapSet As Bitmap = Nothing
        Dim bitmaps As New List(Of Bitmap)
        Try
            If files Is Nothing Then Return Nothing
            If Not System.IO.File.Exists(files(0)) Then Return Nothing

            Dim directory As String = System.IO.Path.GetDirectoryName(files(0))
            Dim height As Integer = iconSize
            Dim width As Integer = iconSize * files.Count
            bitmapSet = New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(bitmapSet)
                g.Clear(Color.Transparent)
                Dim positionX As Integer = 0
                For Each file As String In files
                    If Not System.IO.File.Exists(file) Then Return Nothing ' Error.
                    ' Each source bitmap keeps its file open until disposed, so it is collected
                    ' here and disposed in Finally, also on the early Return.
                    Dim bitmap As New Bitmap(file)
                    bitmaps.Add(bitmap)
                    ' Both sides use one factor taken from the longer side, so the aspect ratio is
                    ' kept. With iconSize 128, a 256x64 image gets factor 0.5 and is drawn 128x32
                    ' at the top of its slot.
                    Dim resizeProportion As Double = CType(iconSize, Single) / CType(Math.Max(bitmap.Width, bitmap.Height), Single)
                    g.DrawImage(bitmap, New Rectangle(positionX, 0, CInt(resizeProportion * bitmap.Width), CInt(resizeProportion * bitmap.Height)))
                    positionX += iconSize
                Next
            End Using

            Dim iconFile As String = System.IO.Path.Combine(directory, "Icon.png")
            bitmapSet.Save(iconFile)
            filePaths(0) = iconFile
            Return filePaths
        Catch ex As Exception
            CTUtility.ShowMessage("Unhandled exception." + vbLf + vbLf + ex.Message + vbLf + vbLf + ex.StackTrace, MessageBoxIcon.Error)
            Return Nothing
        Finally
            If bitmapSet IsNot Nothing Then bitmapSet.Dispose()
            For Each bitmap In bitmaps
                If bitmap IsNot Nothing Then bitmap.Dispose()
            Next
        End Try
    End Function

#End Region

#Region " Public Classes "

    ''' <summary>
    ''' Main menu.
    ''' </summary>
    Public Class CTMenu

#Region " Public Properties "

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property MenuItems As List(Of CTMenuItem)

#End Region

#Region "Public Methods"

        Public Sub New(menuItems As List(Of CTMenuItem), Optional name As String = Nothing)
            ' The caller's list itself is kept, not a copy. A Nothing list makes Create throw in its
            ' loop.
            _MenuItems = menuItems

            ' In VB, a String compared to Nothing with = is also equal when it is empty, so an
            ' empty name also falls back to the calling assembly's product name.
            If name = Nothing Then
                _Name = CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, System.Reflection.Assembly.GetCallingAssembly)
            Else
                _Name = name
            End If
        End Sub

        ''' <summary>
        ''' Registers mainClass as the callback target, then loops from the no-document type to
        ''' drawing. For each type it adds the menu Name just before the first item that targets
        ''' that type, then adds every item whose DocTypes include it. Returns False with err set at
        ''' the first failure, and anything added before it stays in place.
        ''' </summary>
        Public Function Create(app As SldWorks, mainClass As Object, cookie As Integer, ByRef err As String) As Boolean
            err = Nothing

            Dim targetDocType As Integer

            If Not app.SetAddinCallbackInfo2(0, mainClass, cookie) Then
                err = "Failed to set addin callback info."
                Return False
            End If

            For docType As swDocumentTypes_e = swDocumentTypes_e.swDocNONE To swDocumentTypes_e.swDocDRAWING
                Dim menuAdded As Boolean = False
                For Each menuItem In MenuItems
                    targetDocType = -1
                    ' Comparison binds tighter than And, so the Boolean becomes -1 (all bits set)
                    ' or 0. For DocTypes Part Or Drawing (10) on swDocPART, this gives 10 And 2
                    ' And -1 = 2, so targetDocType becomes swDocPART.
                    If CBool(menuItem.DocTypes And CTDocTypes.Start And docType = swDocumentTypes_e.swDocNONE) Then targetDocType = swDocumentTypes_e.swDocNONE
                    If CBool(menuItem.DocTypes And CTDocTypes.Part And docType = swDocumentTypes_e.swDocPART) Then targetDocType = swDocumentTypes_e.swDocPART
                    If CBool(menuItem.DocTypes And CTDocTypes.Assembly And docType = swDocumentTypes_e.swDocASSEMBLY) Then targetDocType = swDocumentTypes_e.swDocASSEMBLY
                    If CBool(menuItem.DocTypes And CTDocTypes.Drawing And docType = swDocumentTypes_e.swDocDRAWING) Then targetDocType = swDocumentTypes_e.swDocDRAWING

                    If targetDocType <> -1 Then
                        ' menuAdded is passed as skip, so the menu API is called only for the
                        ' first matching item of this type. A type that no item targets gets no
                        ' menu.
                        If AddMenu(menuAdded, app, docType, Name, err) Then
                            ' A return of 0 counts as failure. The callback string carries the
                            ' item name so that the shared callback can tell items apart.
                            If app.AddMenuItem4(targetDocType, cookie, menuItem.MenuPath, -1, menuItem.CallbackMethodName, Nothing, Nothing, menuItem.IconFilePath) = 0 Then
                                err = "Failed add menu item: " + menuItem.MenuPath
                                Return False
                            End If
                        Else
                            Return False
                        End If
                        menuAdded = True
                    End If
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' Works through the four document types in order and stops at the first one where
        ''' RemoveMenu returns False, so later types are not attempted.
        ''' </summary>
        Public Function Remove(app As SldWorks) As Boolean
            ' Remove the shortcut menu for each type of document

            For docType As swDocumentTypes_e = swDocumentTypes_e.swDocNONE To swDocumentTypes_e.swDocDRAWING
                If Not app.RemoveMenu(docType, Name, Nothing) Then Return False
            Next

            Return True
        End Function

#End Region

#Region "Private Methods"
        ''' <summary>
        ''' When skip is set, returns True without calling SolidWorks. Otherwise it adds the menu at
        ''' position -1 and, on failure, puts the enum name of the document type into err.
        ''' </summary>
        Private Function AddMenu(skip As Boolean, app As SldWorks, docType As Integer, name As String, ByRef err As String) As Boolean
            If skip Then Return True

            If app.AddMenu(docType, name, -1) = 0 Then
                err = "Failed to add menu " + name + " in document type " + CTUtility.ConvertEnumToString(Of swDocumentTypes_e)(docType)
                Return False
            End If

            Return True
        End Function
#End Region
        ''' <summary>
        ''' Holds the values of one menu entry, which CTMenu.Create reads.
        ''' </summary>
        Public Class CTMenuItem

#Region " Public Properties "

            Friend ReadOnly Property Name As String
            Friend ReadOnly Property DocTypes As Integer
            Friend ReadOnly Property MenuPath As String
            Friend ReadOnly Property CallbackMethodName As String
            Friend ReadOnly Property IconFilePath As String

#End Region

#Region "Public Methods"

            Public Sub New(name As String, docTypes As CTDocTypes, Optional parentMenuName As String = Nothing, Optional iconFilePath As String = Nothing, Optional callbackMethodName As String = Nothing)

                _Name = name

                ' MenuPath takes the form item@menu, for example "Export@Tools". With no parent
                ' given (Nothing or empty), the calling assembly's product name is used instead.
                If parentMenuName = Nothing Then
                    _MenuPath = name + "@" + CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, System.Reflection.Assembly.GetCallingAssembly)
                Else
                    _MenuPath = name + "@" + parentMenuName
                End If

                _DocTypes = docTypes
                _IconFilePath = iconFilePath

                If callbackMethodName = Nothing Then
                    _CallbackMethodName = DefaultCallbackMethodName + "(" + name + ")"
                Else
                    _CallbackMethodName = callbackMethodName + "(" + name + ")"
                End If
            End Sub
#End Region
        End Class

    End Class

    ''' <summary>
    ''' Main command manager.
    ''' </summary>
    Public Class CTCommandMgr

#Region " Class Enums "

        ''' <summary>
        ''' Says where an item appears. The value is passed unchanged to AddCommandItem2 and tested
        ''' bitwise to set HasToolbar and HasMenu and to pick tab buttons; All is 7.
        ''' </summary>
        <Flags()>
        Public Enum CTCommandItemContext
            Menu = 1
            Toolbar = 2
            Button = 4
            All = Menu Or Toolbar Or Button
        End Enum

#End Region

#Region " Public Properties "

        Friend ReadOnly Property CommandGroups As List(Of CTCommandGroup)

#End Region

#Region " Public Methods "

        Public Sub New(commandGroups As List(Of CTCommandGroup))
            _CommandGroups = commandGroups
        End Sub

        ''' <summary>
        ''' Registers the callback target and clears existing tabs. Then, in list order, it creates
        ''' each group, adds its items and activates it; when any item has the Button flag, it also
        ''' builds a tab for each selected type. Returns False with err set at the first failure,
        ''' and everything created before that failure remains.
        ''' </summary>
        Public Function Create(app As SldWorks, mainClass As Object, swCmdMgr As CommandManager, cookie As Integer, ByRef err As String, Optional iconSize As Integer = 128) As Boolean
            err = Nothing
            Dim errorCode As Integer

            If Not app.SetAddinCallbackInfo2(0, mainClass, cookie) Then
                err = "Failed to set addin callback info."
                Return False
            End If

            For docType As swDocumentTypes_e = swDocumentTypes_e.swDocPART To swDocumentTypes_e.swDocDRAWING
                ' Removing the tabs first keeps a repeated call from stacking duplicate tabs. Only
                ' part, assembly and drawing are covered, because these are the types that get
                ' tabs below.
                Dim cmdTabs = swCmdMgr.CommandTabs(docType)
                If cmdTabs IsNot Nothing Then
                    For Each cmdTab As CommandTab In cmdTabs
                        swCmdMgr.RemoveCommandTab(cmdTab)
                    Next
                End If
            Next

            For i = 0 To CommandGroups.Count - 1
                ' The list index i becomes the group's user ID and is saved in Id, because Remove
                ' looks up the group by that stored Id.
                Dim cmdGroup As CommandGroup = swCmdMgr.CreateCommandGroup2(i, CommandGroups(i).Name, Nothing, Nothing, -1, True, errorCode)
                CommandGroups(i).Id = i

                If errorCode <> swCreateCommandGroupErrors.swCreateCommandGroup_Success Then
                    err = "Failed to create command group with error " + CTUtility.ConvertEnumToString(Of swCreateCommandGroupErrors)(errorCode)
                    Return False
                End If

                cmdGroup.ShowInDocumentType = CommandGroups(i).DocTypes
                ' Both icon lists come from the same merged strip, so the same Icon.png is written
                ' twice. The result is Nothing when IconList is Nothing or one of its files is
                ' missing.
                cmdGroup.IconList = GetCombineBitmapFilePath(CommandGroups(i).IconList, iconSize)
                cmdGroup.MainIconList = GetCombineBitmapFilePath(CommandGroups(i).IconList, iconSize)

                For Each item In CommandGroups(i).CommandButtons
                    ' The returned index is saved on the item because the tab code below reads the
                    ' command ID from the group by this index. The item name serves as both label
                    ' and tooltip.
                    item.CommandItemIndex = cmdGroup.AddCommandItem2(item.Name, -1, Nothing, item.Name, item.IconListIndex, item.CallbackMethodName, Nothing, Nothing, item.Context)
                Next

                ' The group gets a toolbar or menu only if at least one item carries that flag,
                ' and both flags are set before Activate.
                cmdGroup.HasToolbar = CommandGroups(i).CommandButtons.Exists(Function(myObj) CBool(myObj.Context And CTCommandItemContext.Toolbar))
                cmdGroup.HasMenu = CommandGroups(i).CommandButtons.Exists(Function(myObj) CBool(myObj.Context And CTCommandItemContext.Menu))

                If Not cmdGroup.Activate() Then
                    err = "Failed to activate command group."
                    Return False
                End If

                ' Tabs are built only after activation, and command IDs are read from the
                ' activated group. A group with no Button item gets no tab.
                If CommandGroups(i).CommandButtons.Exists(Function(myObj) CBool(myObj.Context And CTCommandItemContext.Button)) Then
                    For docType As swDocumentTypes_e = swDocumentTypes_e.swDocPART To swDocumentTypes_e.swDocDRAWING
                        ' A tab and box are added only for the document types in the group's
                        ' DocTypes (CTDocTypes holds part, assembly and drawing at bits 1 to 3).
                        If Not CBool(CommandGroups(i).DocTypes And (1 << docType)) Then Continue For
                        ' Each selected type gets its own tab, named after the group, with one
                        ' box. Each button is added to that box by a separate AddCommands call
                        ' with one-element arrays, so the buttons keep list order.
                        Dim cmdTab As CommandTab = swCmdMgr.AddCommandTab(docType, CommandGroups(i).Name)
                        Dim cmdTabBox As CommandTabBox = cmdTab.AddCommandTabBox()

                        For Each button In CommandGroups(i).CommandButtons
                            If CBool(button.Context And CTCommandItemContext.Button) Then
                                Dim targetDocType As Integer = -1
                                ' This is the same bitwise test as in CTMenu.Create. Because of
                                ' the Continue For above, it only confirms that the current type
                                ' is in DocTypes.
                                If CBool(CommandGroups(i).DocTypes And CTDocTypes.Part And docType = swDocumentTypes_e.swDocPART) Then targetDocType = swDocumentTypes_e.swDocPART
                                If CBool(CommandGroups(i).DocTypes And CTDocTypes.Assembly And docType = swDocumentTypes_e.swDocASSEMBLY) Then targetDocType = swDocumentTypes_e.swDocASSEMBLY
                                If CBool(CommandGroups(i).DocTypes And CTDocTypes.Drawing And docType = swDocumentTypes_e.swDocDRAWING) Then targetDocType = swDocumentTypes_e.swDocDRAWING

                                If targetDocType <> -1 Then
                                    ' The group's default member maps an item index to its command
                                    ' ID, and -1 is treated as failure.
                                    Dim cmdID As Integer = cmdGroup(button.CommandItemIndex)

                                    If cmdID = -1 Then
                                        err = "Failed to get command ID."
                                        Return False
                                    End If

                                    Dim cmdIDs As New List(Of Integer)
                                    Dim cmdTextDisplayStyles As New List(Of Integer)
                                    cmdIDs.Add(cmdID)
                                    cmdTextDisplayStyles.Add(button.TextDisplayStyle)

                                    If Not cmdTabBox.AddCommands(cmdIDs.ToArray(), cmdTextDisplayStyles.ToArray()) Then
                                        err = "Failed to add command."
                                        Return False
                                    End If
                                End If

                            End If
                        Next
                    Next

                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Tries to remove every group of ctCmdMgr by its stored Id and does not stop at failures.
        ''' A return of 0 counts as failure, and err keeps only the name of the last group that
        ''' failed. Returns True only when no removal failed.
        ''' </summary>
        Public Function Remove(app As SldWorks, swCmdMgr As CommandManager, ctCmdMgr As CTCommandMgr, Optional ByRef err As String = Nothing) As Boolean
            Dim commandGroupFound As Boolean = False

            For Each commandGroup In ctCmdMgr.CommandGroups
                If swCmdMgr.RemoveCommandGroup2(commandGroup.Id, False) = 0 Then
                    commandGroupFound = True
                    err = "Failed to remove command group " + commandGroup.Name
                End If
            Next

            Remove = Not commandGroupFound
        End Function

#End Region

#Region " Public Classes "

        ''' <summary>
        ''' Describes one command group. CTCommandMgr.Create fills in Id and Remove reads it.
        ''' IconList is passed to GetCombineBitmapFilePath, so it must be an array of image file
        ''' paths.
        ''' </summary>
        Public Class CTCommandGroup

#Region " Public Properties "

            Friend Property Id As Integer
            Friend Property DocTypes As CTDocTypes
            Friend ReadOnly Property CommandButtons As List(Of CTCommandItem)
            Friend ReadOnly Property Name As String
            Friend Property IconList As Object

#End Region

#Region " Public Methods "

            Public Sub New(commandButtons As List(Of CTCommandItem), docTypes As CTDocTypes, Optional name As String = Nothing, Optional iconList As Object = Nothing)
                Me.DocTypes = docTypes
                _CommandButtons = commandButtons

                ' An empty name also falls back to the calling assembly's product name.
                If name = Nothing Then
                    _Name = CTUtility.GetAssemblyInfo(CTUtility.AssemblyInfo.ProductName, System.Reflection.Assembly.GetCallingAssembly)
                Else
                    _Name = name
                End If

                Me.IconList = iconList
            End Sub

#End Region

            ''' <summary>
            ''' Describes one command. IconListIndex is the position of its picture in the merged
            ''' strip, where 0 is the first file. CTCommandMgr.Create sets CommandItemIndex.
            ''' </summary>
            Public Class CTCommandItem

#Region " Public Properties "

                Friend ReadOnly Property Name As String
                Friend Property CommandItemIndex As Integer
                Friend ReadOnly Property Context As CTCommandItemContext
                Friend ReadOnly Property CallbackMethodName As String
                Friend ReadOnly Property IconListIndex As Integer
                Friend ReadOnly Property TextDisplayStyle As swCommandTabButtonTextDisplay_e

#End Region

#Region " Public Methods "

                Public Sub New(name As String, textDisplayStyle As swCommandTabButtonTextDisplay_e, context As CTCommandItemContext, Optional iconListIndex As Integer = 0, Optional callbackMethodName As String = Nothing)
                    _Name = name
                    _TextDisplayStyle = textDisplayStyle
                    _Context = context
                    _IconListIndex = iconListIndex

                    ' Builds the callback string the same way as CTMenuItem. An empty callback
                    ' name also gets the default, giving "RunMenuCommand(Export)" for an item
                    ' named Export.
                    If callbackMethodName = Nothing Then
                        _CallbackMethodName = CTAddin.DefaultCallbackMethodName + "(" + name + ")"
                    Else
                        _CallbackMethodName = callbackMethodName + "(" + name + ")"
                    End If
                End Sub

#End Region

            End Class

        End Class

#End Region

    End Class

    ''' <summary>
    ''' Part, Assembly and Drawing each equal 1 shifted left by the matching swDocumentTypes_e
    ''' value, which the tab code relies on through 1 &lt;&lt; docType. Start stands for the
    ''' no-document state, and All is 15.
    ''' </summary>
    <Flags()>
    Public Enum CTDocTypes
        Start = 1
        Part = 2
        Assembly = 4
        Drawing = 8
        All = Start Or Part Or Assembly Or Drawing
    End Enum

#End Region

End Class
