<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class RecoverTests

    Private target As String

    <SetUp> Public Sub MakeTarget()
        target = Path.Combine(Path.GetTempPath(), "recovered-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
    End Sub

    <TearDown> Public Sub DropTarget()
        Directory.Delete(target, True)
    End Sub

    ' The copy btnRecover starts once a registered copy has picked the folder (the licence check
    ' stays: the test begins behind it), on the checked nodes of the active tab.
    Private Sub Recover(byPath As Boolean)
        Dim main As frmMain = Program.Main
        main.tabRecover.SelectedTab = If(byPath, main.tPath, main.tFileType)
        copyFileFolder = target
        progType = PROGRESS_TYPE.RECOVER_FILE_PROGRESS
        Progress.ShowDialog()
    End Sub

    Private Sub AssertSameBytes(name As String, recovered As String)
        Assert.IsTrue(File.Exists(recovered), recovered)
        Assert.AreEqual(File.ReadAllBytes(Original(name)), File.ReadAllBytes(recovered), recovered)
    End Sub

    ' A whole lost disk: deleted and lost files of both partitions (FAT32 contiguous and
    ' fragmented, NTFS resident and not) come back byte for byte, in their folders.
    <Test> Public Sub RecoverCopiesCheckedFilesByteExact()
        Program.Scan(2, -1, False)
        Recover(True)
        For Each fs In {"fat", "ntfs"}
            Dim volume As String = Path.Combine(target, If(fs = "fat", "Local Disk", "NTFSDISK"))
            For Each name In {"Docs/deleted long named document.txt", "Docs/big deleted file.txt", "Pictures/deleted blue.png",
                              "Web/deleted page.html", "Archive/deleted bundle.zip", "Old Folder/second old file.txt"}
                AssertSameBytes(fs & "/" & name, Path.Combine(volume, "Deleted", name))
            Next
            AssertSameBytes(fs & "/Docs/Reports/Annual report for the year 2024.txt", Path.Combine(volume, "Docs/Reports/Annual report for the year 2024.txt"))
        Next
        AssertSameBytes("fat/Docs/fragmented report.txt", Path.Combine(target, "Local Disk", "Docs", "fragmented report.txt"))
    End Sub

    ' A disk image of its own: a deleted file in the last six clusters of its FAT32 volume, less than
    ' a 2 MB read from its end, comes back whole.
    <Test> Public Sub RecoverCopiesADeletedFileAtTheEndOfTheVolume()
        OnImage("fat-ends.img", Sub()
            Program.Scan(1, 1, False)
            Recover(True)
            AssertSameBytes("ends/at the end.txt", Path.Combine(target, "FATENDS", "Deleted", "at the end.txt"))
        End Sub)
    End Sub

    ' records.img: a file whose runs fill several extension records; the first run of each extent
    ' counts from cluster 0, not from the last cluster of the extent before it.
    <Test> Public Sub RecoverCopiesFileWhoseRunsFillSeveralExtensionRecords()
        OnImage("records.img", Sub()
            Program.Scan(1, 1, False)
            Recover(True)
        End Sub)
        AssertSameBytes("records/many runs.bin", Path.Combine(target, "RECORDS", "many runs.bin"))
    End Sub

End Class
