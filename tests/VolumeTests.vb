' The volume label routines of modMFT, called on their own (no job of the program calls them yet),
' on label-and-bin.img: its FAT32 partition is labelled "TWO WORDS", and the label entry lies in
' the second sector of the 8-sector root cluster.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class VolumeTests

    <Test> Public Sub Fat32LabelIsReadWholeFromTheRootCluster()
        OnImage("label-and-bin.img", Sub()
            Dim name As String = "", errBefore As Integer = Len(ErrInfo)
            Assert.That(OpenDisk(drvFast(0).drvHandle))
            DBR = drvFast(0).DBR(0)
            Dim result As Integer = GetVolume(name, MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32, drvFast(0).TABLE(0).sectorNumRootFolderFAT32, 0)
            ReadVolume(1, 0)
            CloseDisk()
            Assert.That(result, [Is].EqualTo(0))
            Assert.That(name, [Is].EqualTo("TWO WORDS"))
            Assert.That(Mid(ErrInfo, errBefore + 1), Does.Contain("modMFT<ReadVolume>: OK TWO WORDS" & vbCrLf))
        End Sub)
    End Sub

End Class
