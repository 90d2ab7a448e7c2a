' The result tabs after a scan, driven through frmMain's own handlers: browse, select, preview,
' search, undo and redo; then the rules of search patterns and of undo/redo steps.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ResultsTests

    ''' <summary>Scan of partition 1 (C:, FAT32) or 2 (D:, NTFS) as picked and scanned, one tab shown.</summary>
    Private Shared Function Scanned(partition As Integer, byPath As Boolean) As frmMain
        Dim main As frmMain = Program.Main
        ' Go Back first returns the shared main window to the disk list, so every test scans from
        ' the same screen whatever the one before it left shown.
        main.btnGoback.PerformClick()
        main.RefreshDriveInfo()
        ' The tree's handler is raised directly with a left single click; node index is partition
        ' minus one, so partition 2 picks the second node that RefreshDriveInfo just listed.
        Raise(main, "tvDisk_NodeMouseClick", New TreeNodeMouseClickEventArgs(main.tvDisk.Nodes(partition - 1), MouseButtons.Left, 1, 0, 0))
        Part(Of Button)(main, "btnScan").PerformClick()
        ' ShowTab both selects the tab and raises its click handler, since setting SelectedTab
        ' does not raise the tab control's Click event.
        ShowTab(main, byPath)
        Return main
    End Function

    <TearDown> Public Sub GoBack()
        Program.Main.btnGoback.PerformClick()
    End Sub

    Private Shared Sub ShowTab(main As frmMain, byPath As Boolean)
        main.tabRecover.SelectedTab = If(byPath, main.tPath, main.tFileType)
        Raise(main, "tabRecover_Click", EventArgs.Empty)
    End Sub

    ''' <summary>A click on the tree node of the folder at path (node texts of the results).</summary>
    Private Shared Function ClickNode(main As frmMain, tree As TreeView, ParamArray path As String()) As TreeNode
        ' The folder is first resolved in the dynNode tree behind the view (the path tree for
        ' tvPathRecover, the file-type tree otherwise), and its key then finds the shown TreeNode;
        ' indexing (0) throws when no node carries that key, so a missing folder fails here.
        Dim node As TreeNode = tree.Nodes.Find(Find(If(tree Is main.tvPathRecover, myPathType.RtNd, myFileType.RtNd), path).key, True)(0)
        ' The handler name is built from the tree's Name, so one helper drives both
        ' tvPathRecover_NodeMouseClick and tvFileRecover_NodeMouseClick.
        Raise(main, tree.Name & "_NodeMouseClick", New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0))
        Return node
    End Function

    Private Shared Function Item(lv As ListView, text As String) As ListViewItem
        ' First throws when no item has that exact text, so a missing file fails at the lookup
        ' rather than at a later assert.
        Return lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = text)
    End Function

    Private Shared Sub ClickItem(main As frmMain, lv As ListView, text As String)
        ' The item is focused first, as a real click would leave it, and only then is the list's
        ' Click handler raised.
        Item(lv, text).Focused = True
        Raise(main, lv.Name & "_Click", EventArgs.Empty)
    End Sub

    Private Shared Function Texts(items As IEnumerable) As String()
        ' Accepts both tree node and list item collections, taking each element's Text; any other
        ' element type fails the cast.
        Return items.Cast(Of Object).Select(Function(i) If(TypeOf i Is TreeNode, CType(i, TreeNode).Text, CType(i, ListViewItem).Text)).ToArray()
    End Function

    ''' <summary>Every file below n as "folder/…/name".</summary>
    Private Shared Function Paths(n As dynNode, Optional path As String = "") As List(Of String)
        Dim all As New List(Of String)
        ' dynNode children are indexed from 1 up to count.
        For i = 1 To n.nodes.count
            Dim c As dynNode = n.nodes(i)
            ' Folders recurse with their name and a slash added to the prefix, files add prefix
            ' plus name, so green.png under Pictures reads "Pictures/green.png"; an empty folder
            ' adds nothing.
            If c.dirMark Then all.AddRange(Paths(c, path & c.text & "/")) Else all.Add(path & c.text)
        Next
        Return all
    End Function

    ''' <summary>The colour the screen shows at the middle of a control.</summary>
    Private Shared Function OnScreen(c As Control) As Integer
        ' Refresh paints the control at once, so the pixel copied next shows its current image and
        ' not an earlier frame.
        c.Refresh()
        Using shot As New Drawing.Bitmap(1, 1), g As Drawing.Graphics = Drawing.Graphics.FromImage(shot)
            ' Only the one screen pixel at the control's centre is copied, e.g. (50, 30) for a 100
            ' by 60 control; a window covering that point would change the result.
            g.CopyFromScreen(c.PointToScreen(New Drawing.Point(c.Width \ 2, c.Height \ 2)), Drawing.Point.Empty, New Drawing.Size(1, 1))
            ' ToArgb gives an Integer, alpha included, comparable to the
            ' Color.FromArgb(...).ToArgb() values in the asserts.
            Return shot.GetPixel(0, 0).ToArgb()
        End Using
    End Function

    <Test> Public Sub FolderClickListsItsItemsColumnClickSortsExpandAddsChildren()
        Dim main As frmMain = Scanned(1, True), lv As ListView = main.lvPathRecover
        ' The expected listing is the original folder less its deleted files, the live files that
        ' the folder node lists.
        Dim files = New DirectoryInfo(Original("fat/Pictures")).GetFiles().Where(Function(f) Not f.Name.StartsWith("deleted")).ToArray()
        Dim total As Long = files.Sum(Function(f) f.Length)
        ClickNode(main, main.tvPathRecover, "FATDISK", "Pictures")
        Assert.AreEqual(files.Select(Function(f) f.Name).OrderBy(Function(n) n), Texts(lv.Items))
        ' Subitem 0 is the name; the size and the date, formatted as the list shows them, follow
        ' it.
        Assert.AreEqual({"1 KB", Format(files(0).LastWriteTime, "yyyy/MM/dd HH:mm:ss")}, Item(lv, files(0).Name).SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(i) i.Text))
        ' The status line gives folders (0), files (3) and the total bytes, so the original folder
        ' must hold exactly three live files.
        Assert.AreEqual(lanMain(25) & ": 0, " & lanProgress(1) & ": 3, " & lanMain(26) & ": " & total & " " & lanMain(24), main.stsInfo.Text)
        Dim bySize = files.OrderBy(Function(f) f.Length).Select(Function(f) f.Name).ToArray()
        ' Column 1 is size: the first click sorts ascending, a second click on the same column
        ' reverses it, and column 0 then sorts by name again.
        Raise(main, "lvPathRecover_ColumnClick", New ColumnClickEventArgs(1))
        Assert.AreEqual(bySize, Texts(lv.Items))
        Raise(main, "lvPathRecover_ColumnClick", New ColumnClickEventArgs(1))
        Assert.AreEqual(bySize.Reverse(), Texts(lv.Items))
        Raise(main, "lvPathRecover_ColumnClick", New ColumnClickEventArgs(0))
        Assert.AreEqual(bySize.OrderBy(Function(n) n), Texts(lv.Items))
        ' The "Deleted" holder is dated by the scan, after every folder of the image.
        Dim fat As TreeNode = ClickNode(main, main.tvPathRecover, "FATDISK")
        ' Column 2 is the date: Deleted ends last ascending and comes first once the second click
        ' reverses the order.
        Raise(main, "lvPathRecover_ColumnClick", New ColumnClickEventArgs(2))
        Assert.AreEqual("Deleted", lv.Items(lv.Items.Count - 1).Text)
        Raise(main, "lvPathRecover_ColumnClick", New ColumnClickEventArgs(2))
        Assert.AreEqual("Deleted", lv.Items(0).Text)
        fat.Collapse()
        ' After the node is collapsed and expanded again, the Deleted folder's children include
        ' the entry "Old Folder (2)".
        fat.Expand()
        Assert.That(Texts(main.tvPathRecover.Nodes.Find(Find(myPathType.RtNd, "FATDISK", "Deleted").key, True)(0).Nodes), Does.Contain("Old Folder (2)"))
    End Sub

    <Test> Public Sub CheckBoxesCountCheckedFilesAndDoubleClickOpensFolder()
        Dim main As frmMain = Scanned(1, True), lv As ListView = main.lvPathRecover
        ' Totals right after the scan, with every file checked; later asserts return to these
        ' values.
        Dim all As Integer = myPathType.tCopyFileNum, size As Long = myPathType.tCopyFileSize
        ClickNode(main, main.tvPathRecover, "FATDISK", "Pictures")
        ' Unchecking one file lowers the count by one and the size by its length, and leaves the
        ' select-all box partly checked.
        Item(lv, "green.png").Checked = False
        ' "##,##" writes the count with the current culture's group separator.
        Assert.AreEqual(Format(all - 1, "##,##") & " " & lanMain(21), main.stsFile.Text)
        Assert.AreEqual(size - New FileInfo(Original("fat/Pictures/green.png")).Length, myPathType.tCopyFileSize)
        Assert.AreEqual(CheckState.Indeterminate, main.chkPathSelect.CheckState)
        ' Events raised as the controls raise them, so that handlers added and removed on the way count.
        Dim fire = Sub(c As Control, name As String, e As EventArgs) GetType(Control).GetMethod("On" & name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
        fire(main.chkPathSelect, "Click", EventArgs.Empty) ' here a click turns a partly checked box to checked
        Assert.AreEqual(all, myPathType.tCopyFileNum, "select-all box checked the folder")
        fire(main.chkPathSelect, "Click", EventArgs.Empty)
        ' Clearing the box unchecks the folder's three files, so the count falls by 3.
        Assert.AreEqual(all - 3, myPathType.tCopyFileNum, "select-all box cleared the folder")
        ' A third click checks the folder again, bringing the count back to all before the
        ' double-click part.
        fire(main.chkPathSelect, "Click", EventArgs.Empty)
        ' A double-click as the list raises it: two presses, the list's own toggle of the box on the
        ' second (which the handler undoes), then the double-click; a folder opens.
        ClickNode(main, main.tvPathRecover, "FATDISK", "Docs")
        Dim reports As ListViewItem = Item(lv, "Reports")
        reports.Focused = True
        For Each clicks In {1, 2}
            fire(lv, "MouseDown", New MouseEventArgs(MouseButtons.Left, clicks, 0, 0, 0))
            ' The first press raises Click; the second flips the item's box as the list itself
            ' would, then raises DoubleClick.
            If clicks = 1 Then fire(lv, "Click", EventArgs.Empty) Else reports.Checked = Not reports.Checked : fire(lv, "DoubleClick", EventArgs.Empty)
            fire(lv, "MouseUp", New MouseEventArgs(MouseButtons.Left, clicks, 0, 0, 0))
        Next
        ' The double-click opened Reports, so the list now shows that folder's only file.
        Assert.AreEqual({"Annual report for the year 2024.txt"}, Texts(lv.Items))
        Assert.IsTrue(lv.Items(0).Checked AndAlso Find(myPathType.RtNd, "FATDISK", "Docs", "Reports").chkBoxChecked)
        Assert.AreEqual(all, myPathType.tCopyFileNum)
        lv.Items(0).Checked = False
        ' One uncheck lowers the count by exactly one, so the box flipped during the double-click
        ' was not counted again.
        Assert.AreEqual(all - 1, myPathType.tCopyFileNum, "counted once after the folder opened")
    End Sub

    <TestCase(1, "fat"), TestCase(2, "ntfs")>
    Public Sub PreviewShowsPicturePageArchiveOrHint(partition As Integer, fs As String)
        Dim main As frmMain = Scanned(partition, False), lv As ListView = main.lvFileRecover
        Program.KeepPages(main.webBrowser)
        ' Category nodes are found by their language text, so the test follows whichever language
        ' is loaded.
        ClickNode(main, main.tvFileRecover, lanFAT32(7), "PNG")
        ClickItem(main, lv, "green.png")
        ' The centre pixel of the picture box must show each image's colour, for a live file and
        ' for a deleted one.
        Assert.AreEqual(Drawing.Color.FromArgb(0, 160, 0).ToArgb(), OnScreen(main.picFileDisplay), "live picture")
        ClickItem(main, lv, "deleted blue.png")
        Assert.AreEqual(Drawing.Color.FromArgb(0, 0, 200).ToArgb(), OnScreen(main.picFileDisplay), "deleted picture")
        ClickNode(main, main.tvFileRecover, lanFAT32(7), "GIF")
        ClickItem(main, lv, "dot.gif")
        ' A GIF gets the hint label instead of a picture.
        Assert.IsTrue(main.lblHint.Visible AndAlso Not main.picFileDisplay.Visible AndAlso main.lblHint.Text = lanMain(32), "GIF is not on DisplayFile's list")
        ClickNode(main, main.tvFileRecover, lanFAT32(8), "HTML")
        ClickItem(main, lv, "deleted page.html")
        Assert.AreEqual(File.ReadAllText(Original(fs & "/Web/deleted page.html")), main.webBrowser.DocumentText)
        ClickNode(main, main.tvFileRecover, lanFAT32(12), "ZIP")
        ClickItem(main, lv, "deleted bundle.zip")
        ' Each entry is read as its name and its size column.
        Dim listing = Function() main.lvZipView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(1).Text).ToArray()
        Assert.AreEqual({"docs 0", "docs\readme.txt 2 KB", "data.bin 5 KB"}, listing())
        ' The list is emptied and filled again through the progress window's unzip job; the
        ' listing must come out the same.
        main.lvZipView.Items.Clear()
        progType = PROGRESS_TYPE.UNZIP_PROGRESS ' as DisplayFile opens a larger archive
        Progress.ShowDialog()
        Assert.AreEqual({"docs 0", "docs\readme.txt 2 KB", "data.bin 5 KB"}, listing())
        ClickNode(main, main.tvFileRecover, lanFAT32(7))
        ClickItem(main, lv, "PNG")
        ' Clicking a category lists its types as items, and clicking one of them shows the folder
        ' hint.
        Assert.IsTrue(main.lblHint.Visible AndAlso main.lblHint.Text = lanProgress(13), "a folder")
    End Sub

    <Test> Public Sub SearchChecksMatchesAndRebuildsTrees()
        Dim main As frmMain = Scanned(1, True)
        ' Messages is cleared so that only this test's messages are compared.
        Messages.Clear()
        main.cmbSearch.Text = " "
        main.btnSearch.PerformClick()
        ' A blank pattern is refused with that single message.
        Assert.AreEqual({lanMain(20) & " !"}, Messages.ToArray())
        main.cmbSearch.Text = "png"
        main.btnSearch.PerformClick()
        ' Only the two png files are left in the path tree after the search.
        Assert.That(Paths(myPathType.RtNd), [Is].EquivalentTo({"FATDISK/Deleted/Pictures/deleted blue.png", "FATDISK/Pictures/green.png"}))
        ' After the search, every folder and each of its children are checked.
        Assert.IsTrue(myPathType.RtNd.getFolderAllMarked().All(Function(n) n.chkBoxChecked AndAlso Enumerable.Range(1, n.children).All(Function(i) n.nodes(i).chkBoxChecked)))
        ' Node labels read the name, two spaces, then the count in brackets.
        Assert.AreEqual({"Deleted  (1)", "Pictures  (1)"}, Texts(main.tvPathRecover.Nodes.Find(Find(myPathType.RtNd, "FATDISK").key, True)(0).Nodes), "tree rebuilt")
        Assert.AreEqual("2 " & lanMain(21), main.stsFile.Text)
        ShowTab(main, False)
        ' A category is picked by its upper-case entry in the combo box.
        main.cmbSearch.SelectedIndex = main.cmbSearch.Items.IndexOf(lanFAT32(3).ToUpper())
        main.btnSearch.PerformClick()
        Assert.AreEqual({lanFAT32(3) & "  (1)"}, Texts(main.tvFileRecover.Nodes(0).Nodes))
        Assert.IsTrue(Paths(myFileType.RtNd).All(Function(p) p.EndsWith(".txt")))
    End Sub

    <Test> Public Sub UndoAndRedoStepBetweenScanAndSearch()
        Dim main As frmMain = Scanned(2, False), lv As ListView = main.lvFileRecover
        ' The full list is kept so it can be compared after the undo.
        Dim full As List(Of String) = Paths(myFileType.RtNd)
        main.cmbSearch.SelectedIndex = main.cmbSearch.Items.IndexOf(lanFAT32(7).ToUpper())
        main.btnSearch.PerformClick()
        Dim images As List(Of String) = Paths(myFileType.RtNd)
        main.btnUndo.PerformClick()
        Assert.That(Paths(myFileType.RtNd), [Is].EquivalentTo(full))
        Assert.AreEqual(4, main.tvFileRecover.Nodes(0).Nodes.Count, "tree rebuilt")
        Assert.AreEqual(Format(full.Count, "##,##") & " " & lanMain(21), main.stsFile.Text)
        ' Undo from the first search is back at the scan, so Undo is disabled and Redo enabled.
        Assert.IsTrue(Not main.btnUndo.Enabled AndAlso main.btnRedo.Enabled)
        ' The copies that undo put back still know where their data lies.
        ClickNode(main, main.tvFileRecover, lanFAT32(7), "PNG")
        ClickItem(main, lv, "deleted blue.png")
        Assert.AreEqual(Drawing.Color.FromArgb(0, 0, 200).ToArgb(), OnScreen(main.picFileDisplay))
        main.btnRedo.PerformClick()
        Assert.That(Paths(myFileType.RtNd), [Is].EquivalentTo(images))
        Assert.IsTrue(main.btnUndo.Enabled AndAlso Not main.btnRedo.Enabled)
    End Sub

    ' A category matches the extension at the end of a name; typed text is a regular expression with
    ' only $ . [ taken literally, found anywhere in the name, in any case.
    <TestCase("DOCUMENTS", "B.DOC|a.txt"), TestCase("a.txt", "a.txt|xA.TXT.bak"), TestCase("[1]$", "p[1]$.png"), TestCase("^b|bak", "B.DOC|xA.TXT.bak")>
    Public Sub SearchPatternMatchesNames(pattern As String, found As String)
        Dim main As frmMain = Program.Main
        ShowTab(main, True)
        ' A five-file tree built by hand replaces the scanned root, with tFileNum set to match.
        myPathType.RtNd = CreateNewRoot("ROOT", "names")
        myPathType.RtNd.dirMark = True
        For Each name In {"a.txt", "B.DOC", "xA.TXT.bak", "aXtxt", "p[1]$.png"}
            myPathType.RtNd.nodes.add(, , "K" & name, name).fileSize = 1
        Next
        myPathType.tFileNum = 5
        main.cmbSearch.Text = pattern
        main.btnSearch.PerformClick()
        ' Ordinal order puts upper case first, so "B.DOC" precedes "a.txt" and "xA.TXT.bak"
        ' follows "p[1]$.png".
        Assert.AreEqual(found, String.Join("|", Paths(myPathType.RtNd).OrderBy(Function(n) n, StringComparer.Ordinal)))
    End Sub

    ' Each search adds a step and drops the steps undone before it; undo stops at the scan, redo at
    ' the last search; each tab keeps its own steps.
    <Test> Public Sub UndoRedoStepsEndAtScanAndLastSearch()
        Dim main As frmMain = Scanned(2, True)
        ' Three searches with an undo after the second: the third search drops the undone "notes"
        ' step.
        For Each typed In {"txt", "notes", "Docs"}
            main.cmbSearch.Text = typed
            main.btnSearch.PerformClick()
            If typed = "notes" Then main.btnUndo.PerformClick()
        Next
        ' With that step gone, both counters read 3 and there is nothing left to redo.
        Assert.AreEqual({3, 3}, {myPathType.pSearchNode, myPathType.tSearchNode}, "the undone step is gone")
        Assert.IsFalse(main.btnRedo.Enabled)
        ' Two undos from the Docs step reach the scan, where Undo disables.
        main.btnUndo.PerformClick() : main.btnUndo.PerformClick()
        Assert.IsFalse(main.btnUndo.Enabled)
        Assert.That(Paths(myPathType.RtNd), Has.Some.StartsWith("NTFSDISK/Pictures/"), "back at the scan")
        ' Two redos step forward to the last search, the Docs one.
        main.btnRedo.PerformClick() : main.btnRedo.PerformClick()
        Assert.IsTrue(main.btnUndo.Enabled AndAlso Not main.btnRedo.Enabled)
        Assert.That(Paths(myPathType.RtNd), [Is].All.Contains("Docs/"))
        ShowTab(main, False)
        ' The by-type tab has had no search, so neither button is enabled there.
        Assert.IsFalse(main.btnUndo.Enabled OrElse main.btnRedo.Enabled, "by-type tab has no steps yet")
    End Sub

    ' Nodes added with no key, by a relative index up to the count, or under the node a key or index
    ' names: each gets its own ID and key, goes under that node, and is found by its ID from anywhere.
    <Test> Public Sub NodesTakeTheirOwnIdKeyAndPlace()
        Dim root As dynNode = CreateNewRoot("ROOT", "root")
        ' Added with no key, each node still gets a distinct ID and key.
        Dim a As dynNode = root.nodes.add(, , , "a"), b As dynNode = root.nodes.add(, , , "b")
        Assert.AreNotEqual(a.ID, b.ID)
        Assert.AreNotEqual(a.key, b.key)
        ' c goes under b, named by its key; d goes under the node that relative index 2 names, b,
        ' so b ends with two children and root keeps two.
        Dim c As dynNode = root.nodes.add(b.key, , "Kc", "c"), d As dynNode = root.nodes.add(2L, , "Kd", "d")
        Assert.AreEqual({2, 0, 2}, {root.children, a.children, b.children})
        Assert.IsTrue(c.parent Is b AndAlso b.nodes(2) Is d AndAlso d.parent Is b)
        Assert.AreSame(b, root.findID(b.ID))
        ' findID works from any node, even a sibling's branch, while findIDLocal is called from
        ' c's own parent.
        Assert.AreSame(d, a.findID(d.ID))
        Assert.AreSame(c, b.findIDLocal(c.ID))
    End Sub

    ' Sizes of 100 MB and more sort as numbers; an empty list takes arrow keys and disables its
    ' select-all box, which a filled list enables again.
    <Test> Public Sub ListsSortLargeSizesAndHandleEmptyFolders()
        Dim main As frmMain = Scanned(1, True), folder As dynNode = CreateNewRoot("ROOT", "sizes")
        folder.dirMark = True
        ' As text, "100000000" would sort before "5"; by number the order is 5, 99999999,
        ' 100000000.
        For Each size As Long In {100000000, 5, 99999999}
            folder.nodes.add(, , "K" & size, "f" & size).fileSize = size
        Next
        ' ClickColumn is set directly, so EnumPathLV sorts by size with no header click.
        myPathType.ClickColumn = ListViewColumnClick.ClickSize
        main.EnumPathLV(folder, main.lvPathRecover)
        Assert.AreEqual({"f5", "f99999999", "f100000000"}, Texts(main.lvPathRecover.Items))
        Dim empty As dynNode = CreateNewRoot("ROOT", "empty")
        ' An empty folder disables the select-all box, and a filled one enables it again.
        main.EnumFileLV(empty, main.lvFileRecover)
        Assert.IsFalse(main.chkFileSelect.Enabled)
        main.EnumFileLV(folder, main.lvFileRecover)
        Assert.IsTrue(main.chkFileSelect.Enabled)
        For Each lv In {main.lvPathRecover, main.lvFileRecover}
            lv.Items.Clear()
            ' Down on a cleared list must not throw though no item can be selected.
            Assert.DoesNotThrow(Sub() Raise(main, lv.Name & "_KeyDown", New KeyEventArgs(Keys.Down)))
        Next
    End Sub

End Class
