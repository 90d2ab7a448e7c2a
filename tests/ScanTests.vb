<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ScanTests

    ' Scan and Deep Scan of the partition picked at start (C:, FAT32), then Go Back, as the
    ' buttons run them.
    <Test> Public Sub ScanButtonsFillTreesAndGoBackReturns()
        Dim main As frmMain = Program.Main
        main.RefreshDriveInfo()
        Messages.Clear()
        Part(Of Button)(main, "btnScan").PerformClick()
        Assert.AreEqual({lanMain(34)}, Messages.ToArray(), "the hint after a partition scan")
        Dim quickFiles As Long = myPathType.tFileNum
        Assert.Greater(quickFiles, 40)
        Assert.AreEqual(Format(quickFiles, "##,##") & " " & lanMain(21), main.stsFile.Text)
        Assert.AreEqual(9000, Find(myPathType.RtNd, "FATDISK", "Deleted", "Docs", "big deleted file.txt")?.fileSize)
        Assert.IsTrue(main.btnDeepScan.Visible AndAlso main.tvPathRecover.Nodes.Count > 0)
        Assert.IsFalse(main.btnRecover.Enabled, "Recover is for a registered copy")

        main.btnDeepScan.PerformClick()
        Assert.IsNotNull(Find(myPathType.RtNd, "Local Disk", "Deleted", "Old Folder", "second old file.txt"))
        Assert.AreEqual(Format(myPathType.tFileNum, "##,##") & " " & lanMain(21), main.stsFile.Text)

        main.btnGoback.PerformClick()
        Assert.IsTrue(main.tvDisk.Visible AndAlso Not Part(Of SplitContainer)(main, "SplitRecover").Visible)
    End Sub

    ' Scan of a disk listed under "Lost disk drives": the whole disk, partitions found again.
    <Test> Public Sub WholeLostDiskScanFindsBothPartitions()
        Program.Scan(2, -1, False)
        Assert.AreEqual(2, tPartFul)
        Assert.AreEqual(2048 + 40 * 2048 - 1, drvFul.TABLE(0).lastSectorFAT32, "the FAT32 partition found by its boot sector ends at its own last sector")
        Assert.AreEqual(9000, Find(myPathType.RtNd, "Local Disk", "Deleted", "Docs", "big deleted file.txt")?.fileSize)
        Assert.AreEqual(2600, Find(myPathType.RtNd, "NTFSDISK", "Deleted", "Old Folder", "second old file.txt")?.fileSize)
        Assert.IsNotNull(Find(myFileType.RtNd, lanFAT32(7), "PNG", "deleted blue.png"), "by file type")
    End Sub

    ' A lost disk of its own (lost-boot.img): only an extended boot record names its NTFS
    ' partition, whose boot sector is zeroed. The scan keeps the partition start from that record
    ' when it meets the backup boot sector at the partition's end.
    <Test> Public Sub WholeLostDiskScanOfPartitionWithLostBootSector()
        OnImage("lost-boot.img", Sub()
            Program.Scan(1, -1, False)
            Assert.AreEqual(1, tPartFul)
            Assert.AreEqual(2048 + 40 * 2048, drvFul.DBR(0).absoluteSectorsNum)
        End Sub)
    End Sub

    ' The progress window's Exit button ends a whole-disk scan early; what was found is shown.
    <Test> Public Sub ExitButtonStopsScanEarly()
        Dim press As New Timer With {.Interval = 1}
        AddHandler press.Tick, Sub()
                                   If tPartFul = 0 Then Return ' not yet into the disk
                                   press.Stop()
                                   Part(Of Button)(Progress, "btnExit").PerformClick()
                               End Sub
        tPartFul = 0
        press.Start()
        ErrInfo = ""
        Program.Scan(2, -1, False)
        Assert.That(ErrInfo, Does.Contain("User presses the exit button while scanning files"))
        Assert.AreEqual(1, tPartFul, "only the first partition was reached")
    End Sub

End Class
