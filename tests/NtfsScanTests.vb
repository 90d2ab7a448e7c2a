' The NTFS scan of disk0's partition 2 as the program runs it, and the rules its routines rest on.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class NtfsScanTests

    ''' <summary>Every node under n as "path|size|date" (folders as "path/").</summary>
    Private Shared Function Listing(n As dynNode, Optional path As String = "") As List(Of String)
        Dim all As New List(Of String)
        For i = 1 To n.nodes.count
            Dim c As dynNode = n.nodes(i)
            all.Add(path & c.text & If(c.dirMark, "/", "|" & c.fileSize & "|" & c.mTime))
            If c.dirMark Then all.AddRange(Listing(c, path & c.text & "/"))
        Next
        Return all
    End Function

    <TestCase(False), TestCase(True)>
    Public Sub ScanListsLiveAndDeletedFilesByPathAndByType(deep As Boolean)
        Dim errBefore As Integer = Len(ErrInfo)
        Program.Scan(1, 2, deep)
        Dim root As String = Original("ntfs")
        Dim byPath As New List(Of String), byType As New List(Of String)
        Dim category As New Dictionary(Of String, String) From {{"TXT", lanFAT32(3)}, {"PNG", lanFAT32(7)}, {"BMP", lanFAT32(7)}, {"GIF", lanFAT32(7)}, {"HTML", lanFAT32(8)}, {"ZIP", lanFAT32(12)}}
        For Each f In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            Dim rel As String = f.Substring(root.Length + 1).Replace("\", "/")
            Dim deleted As Boolean = rel.Contains("deleted") OrElse rel.StartsWith("Old Folder/") OrElse rel.Contains(" 07 ")
            Dim entry As String = "|" & New FileInfo(f).Length & "|" & Format(File.GetLastWriteTime(f), "yyyy/MM/dd HH:mm:ss")
            Dim ext As String = Path.GetExtension(f).Substring(1).ToUpper()
            byPath.Add("NTFSDISK/" & If(deleted, "Deleted/", "") & rel & entry)
            byType.Add(category(ext) & "/" & ext & "/" & Path.GetFileName(f) & entry)
        Next
        Dim recycled As String = "NTFSDISK/$RECYCLE.BIN/"
        Assert.That(Listing(myPathType.RtNd).Where(Function(e) Not e.EndsWith("/") AndAlso Not e.StartsWith(recycled)), [Is].EquivalentTo(byPath))
        Assert.That(Listing(myFileType.RtNd).Where(Function(e) Not e.EndsWith("/") AndAlso Not e.Contains("recycled notes")), [Is].EquivalentTo(byType))
        Assert.That(Mid(ErrInfo, errBefore + 1), Does.Not.Contain("modNTFS").And.Not.Contain("modScanDisk").And.Not.Contain("modRecycler"))
    End Sub

    <Test> Public Sub RecycledFileShowsUnderItsOriginalName()
        Program.Scan(1, 2, False)
        Dim notes As String = Original("ntfs/Docs/notes.txt")
        Dim entry As String = "recycled notes.txt|" & New FileInfo(notes).Length & "|" & Format(File.GetLastWriteTime(notes), "yyyy/MM/dd HH:mm:ss")
        Dim bin As String = "NTFSDISK/$RECYCLE.BIN/", sid As String = bin & "S-1-5-21-1004336348-1177238915-682003330-1000/"
        Assert.That(Listing(myPathType.RtNd).Where(Function(e) e.StartsWith(bin)), [Is].EqualTo({bin, sid, sid & entry}))
        Assert.That(Listing(myFileType.RtNd).Where(Function(e) e.Contains("recycled notes") OrElse e.Contains("ABC123")), [Is].EqualTo({lanFAT32(3) & "/TXT/" & entry}))
    End Sub

    ' label-and-bin.img's recycle bin: a $I entry whose $R is gone comes before a whole pair, and
    ' the pair's $R still takes the name its own $I holds.
    <Test> Public Sub RecycledFileKeepsItsNameBesideAnEntryWithoutData()
        OnImage("label-and-bin.img", Sub()
            Dim errBefore As Integer = Len(ErrInfo)
            Program.Scan(1, 2, False)
            Dim notes As String = Original("ntfs/Docs/notes.txt")
            Dim bin As String = "BINDISK/$RECYCLE.BIN/", sid As String = bin & "S-1-5-21-1004336348-1177238915-682003330-1000/"
            Assert.That(Listing(myPathType.RtNd).Where(Function(e) e.StartsWith(bin)), [Is].EqualTo(
                {bin, sid, sid & "recycled notes.txt|" & New FileInfo(notes).Length & "|" & Format(File.GetLastWriteTime(notes), "yyyy/MM/dd HH:mm:ss")}))
            Assert.That(Mid(ErrInfo, errBefore + 1), Does.Not.Contain("modRecycler"))
        End Sub)
    End Sub

    ' records.img: RECYCLER\<SID>\INFO2 of an older Windows names the recycled Dc1.txt after the
    ' file it was (ReadINFO20NTFS).
    <Test> Public Sub RecycledFileOfOlderWindowsShowsUnderItsOriginalName()
        Dim errBefore As Integer = Len(ErrInfo)
        OnImage("records.img", Sub()
            Program.Scan(1, 1, False)
            Dim sid As String = "RECORDS/RECYCLER/S-1-5-21-1004336348-1177238915-682003330-1000/"
            Assert.That(Listing(myPathType.RtNd).Where(Function(e) e.StartsWith(sid)).Select(Function(e) e.Split("|"c)(0)), [Is].EquivalentTo({sid, sid & "INFO2", sid & "old report.txt"}))
        End Sub)
        Assert.That(Mid(ErrInfo, errBefore + 1), Does.Not.Contain("modNTFS"))
    End Sub

    ' records.img: what the preview reads of a sparse file (modGDI): a hole is zeros, not the bytes
    ' read before it.
    <Test> Public Sub PreviewReadsHoleOfSparseFileAsZeros()
        OnImage("records.img", Sub()
            Program.Scan(1, 1, False)
            OpenDisk(drvFast(pDrvFast - 1).drvHandle)
            Assert.AreEqual(File.ReadAllBytes(Original("records/sparse.bin")), ExtractFileRecordNTFS(Find(myPathType.RtNd, "RECORDS", "sparse.bin")))
        End Sub)
    End Sub

    ' A disk image of its own, listed for this test alone: its NTFS partition has 512-byte clusters,
    ' smaller than its 1 KiB file records, and the quick scan still reads every $MFT run.
    <Test> Public Sub QuickScanListsFilesWhenClustersAreSmallerThanFileRecords()
        OnImage("small-clusters.img", Sub()
            Program.Scan(1, 1, False)
            Assert.That(Listing(myPathType.RtNd).Select(Function(e) e.Split("|"c)(0)), [Is].SupersetOf(
                {"SMALLCLUSTERS/Letters/live letter.txt", "SMALLCLUSTERS/big live file.bin", "SMALLCLUSTERS/Deleted/Letters/deleted letter.txt"}))
        End Sub)
    End Sub

    ' A partition with no records yet, trees empty, as InitScan and ScanFolderFile leave them.
    Private Shared Sub NewPartition()
        Dim form As frmMain = Program.Main
        pDrvFast = 1 : pPartFast = 2
        InitScan()
        tPartFul = 1
        ReDim drvFul.MBR(0), drvFul.PartDirFileNTFS(0)
    End Sub

    Private Shared Sub Save(flag As FILE_DIR_FLAG_NTFS, recNum As Long, name As String, parent As Long)
        Dim rec As New BLK_FILE_REC_NTFS With {.curFileDirectoryFlag = flag, .curFileRecordNumber = recNum, .curFileName = name, .curParentRecordNumber = parent}
        If flag = FILE_DIR_FLAG_NTFS.LOST_DIR Or flag = FILE_DIR_FLAG_NTFS.DEL_DIR Then SaveFolderNTFS(rec, 1) Else SaveFileNTFS(rec, 1, 1)
    End Sub

    ' The saved records grouped and placed in the by-path tree under the partition's node and its
    ' Deleted node, as the scan ends.
    Private Shared Sub PlaceRecords()
        finishScanNTFS() : FixFolderFileInfoNTFS()
        drvFul.PartDirFileNTFS(0).cNdLost = myPathType.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LN_1", "NTFSDISK")
        drvFul.PartDirFileNTFS(0).cNdDeleted = drvFul.PartDirFileNTFS(0).cNdLost.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN_1", "Deleted")
        drvFul.PartDirFileNTFS(0).cNdLost.dirMark = True : drvFul.PartDirFileNTFS(0).cNdDeleted.dirMark = True
        ProcessFolderFileNTFS()
    End Sub

    <Test> Public Sub RecordsAreGroupedByParentAcrossTemporaryBlocks()
        NewPartition()
        Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 30, "A", 5) : Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 31, "B", 30) : Save(FILE_DIR_FLAG_NTFS.DEL_DIR, 40, "D", 5)
        For i = 0 To TmpRecordNumNTFS + 4
            Save(FILE_DIR_FLAG_NTFS.LOST_FILE, 100 + i, "f" & i, CLng(Choose(i Mod 3 + 1, 31, 30, 5)))
        Next
        Save(FILE_DIR_FLAG_NTFS.DEL_FILE, 50, "g", 40)
        finishScanNTFS() : FixFolderFileInfoNTFS()
        Dim p As PART_DIR_FILE_NTFS = drvFul.PartDirFileNTFS(0)
        Dim lost = p.lostDir.Take(p.nLostDir).Select(Function(g) g.parRecNum & ":" & String.Join(",", If(g.lostRecDir, New REC_DIR_NTFS() {}).Select(Function(d) d.fNameFileRec)) & ":" & g.nLostRecFile)
        Dim del = p.delDir.Take(p.nDelDir).Select(Function(g) g.parRecNum & ":" & String.Join(",", If(g.delRecDir, New REC_DIR_NTFS() {}).Select(Function(d) d.fNameFileRec)) & ":" & g.nDelRecFile)
        Assert.That(lost, [Is].EqualTo({"5:A:335", "30:B:335", "31::335"}))
        Assert.That(del, [Is].EqualTo({"5:D:0", "40::1"}))
    End Sub

    <Test> Public Sub MissingParentGetsOnePlaceholderNamedAfterItsFolderIfKnown()
        NewPartition()
        Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 65, "Docs", 5)
        Save(FILE_DIR_FLAG_NTFS.LOST_FILE, 70, "lost.txt", 99) : Save(FILE_DIR_FLAG_NTFS.DEL_FILE, 71, "gone.txt", 99) : Save(FILE_DIR_FLAG_NTFS.DEL_FILE, 72, "old.txt", 65)
        PlaceRecords()
        Assert.That(Listing(myPathType.RtNd).Select(Function(e) e.Split("|"c)(0)), [Is].EquivalentTo(
            {"NTFSDISK/", "NTFSDISK/Deleted/", "NTFSDISK/Docs/", "NTFSDISK/MFT_99/", "NTFSDISK/MFT_99/lost.txt", "NTFSDISK/MFT_99/gone.txt",
             "NTFSDISK/Deleted/Docs/", "NTFSDISK/Deleted/Docs/old.txt"}))
        Assert.That(drvFul.PartDirFileNTFS(0).recDirFile.nScaDir, [Is].EqualTo(2))
    End Sub

    ' Reused records: two lost folders, and two deleted ones, each the parent of the other. The
    ' group read second goes under a placeholder for its parent, the first group under it.
    <Test> Public Sub FoldersWhoseParentsPointAtEachOtherGoUnderAPlaceholder()
        NewPartition()
        Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 30, "A", 31) : Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 31, "B", 30) : Save(FILE_DIR_FLAG_NTFS.LOST_FILE, 32, "a.txt", 30)
        Save(FILE_DIR_FLAG_NTFS.DEL_DIR, 40, "C", 41) : Save(FILE_DIR_FLAG_NTFS.DEL_DIR, 41, "D", 40) : Save(FILE_DIR_FLAG_NTFS.DEL_FILE, 42, "c.txt", 40)
        PlaceRecords()
        Assert.That(Listing(myPathType.RtNd).Select(Function(e) e.Split("|"c)(0)), [Is].EquivalentTo(
            {"NTFSDISK/", "NTFSDISK/B/", "NTFSDISK/B/A/", "NTFSDISK/B/A/B/", "NTFSDISK/B/A/a.txt",
             "NTFSDISK/Deleted/", "NTFSDISK/Deleted/MFT_41/", "NTFSDISK/Deleted/MFT_41/C/", "NTFSDISK/Deleted/MFT_41/C/D/", "NTFSDISK/Deleted/MFT_41/C/c.txt"}))
    End Sub

End Class
