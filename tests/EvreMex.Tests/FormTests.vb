Imports System.Windows.Forms

Public Class FormTests

    ' Answers the modal dialog that show opens, from a WinForms timer; the dialog is closed even if respond fails.
    Private Shared Sub Answer(respond As Action(Of Form), show As Action)
        ' This is the WinForms timer, so Tick runs on the UI thread inside the modal message loop
        ' that show starts; it polls every 200 ms.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' A tick that fires before the dialog appears finds Nothing and
                                   ' simply waits for the next tick.
                                   Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal)
                                   If f Is Nothing Then Return
                                   ' Stopped before respond runs, so later ticks cannot answer the
                                   ' same dialog a second time.
                                   t.Stop()
                                   Try
                                       respond(f)
                                   Finally
                                       ' When respond already clicked a button, the dialog has
                                       ' closed itself, so Close only runs on a dialog that was
                                       ' left open.
                                       If f.Visible Then f.Close()
                                   End Try
                               End Sub
            t.Start()
            ' show blocks until the dialog closes; only after that does Using dispose the timer.
            show()
        End Using
    End Sub

    Private Shared Sub Click(f As Form, text As String)
        ' Matches the button text exactly; if no button matches, First throws, and the Finally in
        ' Answer still closes the dialog, so the test fails instead of hanging.
        f.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Shared Function Ctl(f As Form, name As String) As Control
        ' Passing True searches nested containers as well, and Single requires exactly one control
        ' with that name.
        Return f.Controls.Find(name, True).Single()
    End Function

    <Fact>
    Public Sub AboutForm_ShowsCallerProductAndText_OKStoresKey()
        Using f As New CTAboutForm("About text", "KEY-1")
            f.Show()
            ' The caption is built from the calling assembly's product and version, here the test
            ' assembly.
            Assert.Equal("EvreMex.Tests v1.0.0.0" & Environment.NewLine & "Developed by EvreMex.Tests", Ctl(f, "lblAbout").Text)
            ' The two constructor arguments land in the rich text box and in the key box.
            Assert.Equal({"About text", "KEY-1"}, {Ctl(f, "rtb").Text, Ctl(f, "txtDocManApiKey").Text})
            Assert.True(Ctl(f, "gbDocManKey").Visible)
            Ctl(f, "txtDocManApiKey").Text = "KEY-2"
            DirectCast(Ctl(f, "cmdOK"), Button).PerformClick()
            ' OK copies the edited key box into DMLicenseKey and hides the form.
            Assert.Equal("KEY-2", f.DMLicenseKey)
            Assert.False(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub AboutForm_HidesKeyBoxOnlyWithoutKey()
        ' f leaves out the key and g passes "": only leaving it out hides the key group, so "" is
        ' treated differently from Nothing.
        Using f As New CTAboutForm("t"), g As New CTAboutForm("t", "")
            f.Show() : g.Show()
            Assert.False(Ctl(f, "gbDocManKey").Visible)
            Assert.True(Ctl(g, "gbDocManKey").Visible)
            ' DMLicenseKey stays Nothing until OK is clicked; after that it takes the text of the
            ' hidden box, which is "".
            Assert.Null(f.DMLicenseKey)
            DirectCast(Ctl(f, "cmdOK"), Button).PerformClick()
            Assert.Equal("", f.DMLicenseKey)
        End Using
    End Sub

    <Fact>
    Public Sub BrowseFolder_WritesChosenFolderBack_IgnoresMissingStartFolder()
        Dim start As String = Nothing
        ' The text box names a folder that does not exist, so the dialog keeps its own
        ' SelectedPath (the temp folder) as the starting point.
        Using tb As New TextBox With {.Text = "/no/such/folder"}, dlg As New FolderBrowserDialog With {.SelectedPath = Path.GetTempPath()}
            Answer(Sub(f)
                       start = dlg.SelectedPath
                       Dim tree = f.Controls.OfType(Of TreeView)().First()
                       tree.SelectedNode = tree.Nodes(0).Nodes(0) ' Desktop > Personal
                       Click(f, "OK")
                   End Sub, Sub() CTFormUtility.CreateBrowseFolderDialog(tb, dlg))
            Assert.Equal(Path.GetTempPath(), start)
            ' The chosen folder is written back into the text box.
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), tb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BrowseFolder_StartsAtTextBoxFolder_CancelLeavesIt()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim start As String = Nothing
        Using tb As New TextBox With {.Text = dir}, dlg As New FolderBrowserDialog
            Answer(Sub(f)
                       start = dlg.SelectedPath
                       ' Changing SelectedPath inside the dialog and then cancelling must not
                       ' reach tb, and an existing folder in tb was used as the start.
                       dlg.SelectedPath = "/"
                       Click(f, "Cancel")
                   End Sub, Sub() CTFormUtility.CreateBrowseFolderDialog(tb, dlg))
            Assert.Equal({dir, dir}, {start, tb.Text})
        End Using
    End Sub

    <Fact>
    Public Sub BrowseFile_StartsInTextBoxFolder_WritesChosenFileBack()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim chosen = Path.Combine(dir, "b.txt")
        File.WriteAllText(chosen, "")
        ' Multiselect starts True so the test can show that CreateBrowseFileDialog switches it
        ' off.
        Using tb As New TextBox With {.Text = Path.Combine(dir, "a.txt")}, dlg As New OpenFileDialog With {.Multiselect = True}
            Answer(Sub(f)
                       ' The editable combo box is the file-name field; typing a full path there
                       ' and pressing Open selects that file.
                       f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = chosen
                       Click(f, "Open")
                   End Sub, Sub() CTFormUtility.CreateBrowseFileDialog(tb, CTConstants.Filter_TextFile, dlg))
            ' InitialDirectory becomes the folder of tb's file name even though a.txt itself does
            ' not exist, and the filter is the one passed in.
            Assert.Equal({chosen, dir, CTConstants.Filter_TextFile}, {tb.Text, dlg.InitialDirectory, dlg.Filter})
            Assert.False(dlg.Multiselect)
        End Using
    End Sub

    <Fact>
    Public Sub BrowseFile_CancelLeavesText_ClearsOldName_IgnoresMissingFolder()
        ' After Cancel, the preset FileName is cleared to "", while InitialDirectory stays "/"
        ' because the folder in tb is missing.
        Using tb As New TextBox With {.Text = "/no/such/folder/a.txt"}, dlg As New OpenFileDialog With {.FileName = "old.txt", .InitialDirectory = "/"}
            Answer(Sub(f) Click(f, "Cancel"), Sub() CTFormUtility.CreateBrowseFileDialog(tb, CTConstants.Filter_AllFiles, dlg))
            Assert.Equal({"/no/such/folder/a.txt", "", "/"}, {tb.Text, dlg.FileName, dlg.InitialDirectory})
        End Using
    End Sub

    <Fact>
    Public Sub ShowMessage_CaptionIsCallerProduct()
        Dim caption As String = Nothing
        Answer(Sub(f)
                   caption = f.Text
                   Click(f, "OK")
               End Sub, Sub() CTUtility.ShowMessage("hello"))
        ' The message box caption is the calling assembly's product name.
        Assert.Equal("EvreMex.Tests", caption)
    End Sub

    <Fact>
    Public Sub RichTextBox_ListInAndOut_AppendKeepsEarlierText()
        Using rtb As New RichTextBox With {.Text = "old" & vbCrLf}
            ' True appends each item on its own line after the existing text.
            CTFormUtility.ListToRichTextBox(rtb, New List(Of String) From {"a", "b"}, True)
            ' The trailing empty entry shows the text comes back split at line breaks, with the
            ' final break giving an empty last piece.
            Assert.Equal({"old", "a", "b", ""}, CTFormUtility.RichTextBoxToList(rtb))
            ' False replaces the whole content, so "old", "a" and "b" are gone.
            CTFormUtility.ListToRichTextBox(rtb, New List(Of String) From {"c"}, False)
            Assert.Equal({"c", ""}, CTFormUtility.RichTextBoxToList(rtb))
        End Using
    End Sub

    <Fact>
    Public Sub ListViewComparer_NumbersDatesThenText_BothOrders()
        ' Column 1 is the first subitem after the item text "r".
        Dim asc As New CTFormUtility.ListViewComparer(1, SortOrder.Ascending)
        Dim desc As New CTFormUtility.ListViewComparer(1, SortOrder.Descending)
        ' In each pair the first row sorts after the second in ascending order; the last lacks the column.
        For Each p In {({"r", "10"}, {"r", "9"}), ({"r", "10 Jan 2024"}, {"r", "9 Dec 2023"}),
                       ({"r", "10.4"}, {"r", "10.2"}), ({"r", "3000000000"}, {"r", "10"}), ({"r", "9a"}, {"r", "10"}), ({"r", "b"}, {"r", "a"}), ({"r", "a"}, {"r"})}
            ' The pairs cover numbers compared by value (10 after 9), date strings, decimals, a
            ' value beyond Int32, "9a" compared as text (so after "10"), plain text, and a row
            ' missing the column, which sorts first.
            Dim x As New ListViewItem(p.Item1), y As New ListViewItem(p.Item2)
            ' The column text is the failure message, so a failing assertion names its pair.
            Assert.True(asc.Compare(x, y) > 0, p.Item1(1))
            ' Descending must be the exact inverse of ascending for every pair.
            Assert.True(desc.Compare(x, y) < 0, p.Item1(1))
        Next
    End Sub

End Class
