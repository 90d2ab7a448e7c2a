' NTFS file records as the scan and the copy read them: runs over several extension records,
' sparse runs, an older Windows' INFO2, and folder groups whose parents point at each other.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class NtfsRecordTests

    ''' <summary>Every node under n as "path" (folders as "path/").</summary>
    Private Shared Function Listing(n As dynNode, Optional path As String = "") As List(Of String)
        Dim all As New List(Of String)
        For i = 1 To n.nodes.count
            Dim c As dynNode = n.nodes(i)
            all.Add(path & c.text & If(c.dirMark, "/", ""))
            If c.dirMark Then all.AddRange(Listing(c, path & c.text & "/"))
        Next
        Return all
    End Function

    ' A disk image of its own (make-images.sh's records.img), listed and quick-scanned for body alone.
    Private Shared Sub OnRecordsDisk(body As Action)
        Dim disks As String = Environment.GetEnvironmentVariable("GETLOSTDATA_DISKS")
        Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", Path.Combine(Path.GetDirectoryName(disks.Split(":"c)(0)), "records.img"))
        Try
            Program.Main.RefreshDriveInfo()
            Program.Scan(1, 1, False)
            body()
        Finally
            Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", disks)
            Program.Main.RefreshDriveInfo()
        End Try
    End Sub

    ' Recover as btnRecover starts it (see RecoverTests): the first run of each extent counts from
    ' cluster 0, not from the last cluster of the extent before it.
    <Test> Public Sub RecoverCopiesFileWhoseRunsFillSeveralExtensionRecords()
        Dim target As String = Path.Combine(Path.GetTempPath(), "recovered-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
        Try
            OnRecordsDisk(Sub()
                                 Program.Main.tabRecover.SelectedTab = Program.Main.tPath
                                 copyFileFolder = target
                                 progType = PROGRESS_TYPE.RECOVER_FILE_PROGRESS
                                 Progress.ShowDialog()
                             End Sub)
            Assert.AreEqual(File.ReadAllBytes(Original("records/many runs.bin")), File.ReadAllBytes(Path.Combine(target, "RECORDS", "many runs.bin")))
        Finally
            Directory.Delete(target, True)
        End Try
    End Sub

    ' What the preview reads of a file (modGDI): a hole is zeros, not the bytes read before it.
    <Test> Public Sub PreviewReadsHoleOfSparseFileAsZeros()
        OnRecordsDisk(Sub()
                             OpenDisk(drvFast(pDrvFast - 1).drvHandle)
                             Assert.AreEqual(File.ReadAllBytes(Original("records/sparse.bin")), ExtractFileRecordNTFS(Find(myPathType.RtNd, "RECORDS", "sparse.bin")))
                         End Sub)
    End Sub

    ' RECYCLER\<SID>\INFO2 names the recycled Dc1.txt after the file it was (ReadINFO20NTFS).
    <Test> Public Sub RecycledFileOfOlderWindowsShowsUnderItsOriginalName()
        Dim errBefore As Integer = Len(ErrInfo)
        OnRecordsDisk(Sub()
                          Dim sid As String = "RECORDS/RECYCLER/S-1-5-21-1004336348-1177238915-682003330-1000/"
                          Assert.That(Listing(myPathType.RtNd).Where(Function(e) e.StartsWith(sid)), [Is].EquivalentTo({sid, sid & "INFO2", sid & "old report.txt"}))
                      End Sub)
        Assert.That(Mid(ErrInfo, errBefore + 1), Does.Not.Contain("modNTFS"))
    End Sub

    Private Shared Sub Save(flag As FILE_DIR_FLAG_NTFS, recNum As Long, name As String, parent As Long)
        Dim rec As New BLK_FILE_REC_NTFS With {.curFileDirectoryFlag = flag, .curFileRecordNumber = recNum, .curFileName = name, .curParentRecordNumber = parent}
        If flag = FILE_DIR_FLAG_NTFS.LOST_DIR Or flag = FILE_DIR_FLAG_NTFS.DEL_DIR Then SaveFolderNTFS(rec, 1) Else SaveFileNTFS(rec, 1, 1)
    End Sub

    ' Reused records: two lost folders, and two deleted ones, each the parent of the other. The
    ' group read second goes under a placeholder for its parent, the first group under it.
    <Test> Public Sub FoldersWhoseParentsPointAtEachOtherGoUnderAPlaceholder()
        Dim form As frmMain = Program.Main
        pDrvFast = 1 : pPartFast = 2
        InitScan()
        tPartFul = 1
        ReDim drvFul.MBR(0), drvFul.PartDirFileNTFS(0)
        Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 30, "A", 31) : Save(FILE_DIR_FLAG_NTFS.LOST_DIR, 31, "B", 30) : Save(FILE_DIR_FLAG_NTFS.LOST_FILE, 32, "a.txt", 30)
        Save(FILE_DIR_FLAG_NTFS.DEL_DIR, 40, "C", 41) : Save(FILE_DIR_FLAG_NTFS.DEL_DIR, 41, "D", 40) : Save(FILE_DIR_FLAG_NTFS.DEL_FILE, 42, "c.txt", 40)
        finishScanNTFS() : FixFolderFileInfoNTFS()
        drvFul.PartDirFileNTFS(0).cNdLost = myPathType.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LN_1", "NTFSDISK")
        drvFul.PartDirFileNTFS(0).cNdDeleted = drvFul.PartDirFileNTFS(0).cNdLost.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN_1", "Deleted")
        drvFul.PartDirFileNTFS(0).cNdLost.dirMark = True : drvFul.PartDirFileNTFS(0).cNdDeleted.dirMark = True
        ProcessFolderFileNTFS()
        Assert.That(Listing(myPathType.RtNd), [Is].EquivalentTo(
            {"NTFSDISK/", "NTFSDISK/B/", "NTFSDISK/B/A/", "NTFSDISK/B/A/B/", "NTFSDISK/B/A/a.txt",
             "NTFSDISK/Deleted/", "NTFSDISK/Deleted/MFT_41/", "NTFSDISK/Deleted/MFT_41/C/", "NTFSDISK/Deleted/MFT_41/C/D/", "NTFSDISK/Deleted/MFT_41/C/c.txt"}))
    End Sub

End Class
