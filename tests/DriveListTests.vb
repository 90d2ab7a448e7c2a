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

End Class
