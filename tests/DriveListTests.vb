<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class DriveListTests

    <Test> Public Sub StartListsPartitionsAndLostDisk()
        Dim form As frmMain = Program.Main
        Dim disks = form.tvDisk.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
        Assert.AreEqual({"C: (FATDISK) 0.0G FAT32", "D: (NTFSDISK) 0.0G NTFS"}, disks)
        Dim lost = form.tvLostDisk.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
        Assert.AreEqual({"Disk 1 Disk image disk1.img 0.1G"}, lost)
        Assert.AreEqual("GetLostData 3.6 [C: (FATDISK) 0.0G FAT32]", form.Text)
        Assert.AreEqual(lanMain(13), form.lblHardDiskDrives.Text)
    End Sub

    ' A disk image of its own (gaps.img): a hidden FAT32 partition with no drive letter, an empty
    ' table entry, then a lettered FAT32 partition. Both partitions are listed, the first with the
    ' texts for a partition without a volume.
    <Test> Public Sub PartitionWithoutLetterAndAfterEmptyEntryAreListed()
        Dim form As frmMain = Program.Main
        OnImage("gaps.img", Sub()
            Dim listed = form.tvDisk.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
            Assert.AreEqual({" (" & lanWMI(0) & ") 0.0G " & lanWMI(1), "C: (AFTERGAP) 0.0G FAT32"}, listed)
        End Sub)
    End Sub

End Class
