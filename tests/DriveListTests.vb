<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class DriveListTests

    <Test> Public Sub StartListsPartitionsAndLostDisk()
        Dim form As frmMain = Program.Main
        Dim disks = form.tvDisk.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToList()
        Assert.That(disks, Is.EqualTo({"C: (FATDISK) 0.0G FAT32", "D: (NTFSDISK) 0.0G NTFS"}))
        Dim lost = form.tvLostDisk.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToList()
        Assert.That(lost, Is.EqualTo({"Disk 1 Disk image disk1.img 0.1G"}))
        Assert.That(form.Text, Is.EqualTo("GetLostData 3.6 [C: (FATDISK) 0.0G FAT32]"))
        Assert.That(form.lblHardDiskDrives.Text, Is.EqualTo(lanMain(13)))
    End Sub

End Class
