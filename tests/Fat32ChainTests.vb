' Files read by their FAT32 cluster chains, as the preview reads them.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Fat32ChainTests

    ' A disk image of its own: a live file whose one run is a whole 2 MB read of clusters, the
    ' last of them not full, is read to its last byte.
    <Test> Public Sub PreviewReadsALiveFileWhoseLastRunIsAWhole2MBRead()
        OnImage("fat-ends.img", Sub()
            Program.Scan(1, 1, False)
            Dim node As dynNode = Find(myPathType.RtNd.nodes(1), "two megabytes.txt")
            Assert.IsTrue(OpenDisk(drvFast(pDrvFast - 1).drvHandle))
            Try
                Assert.AreEqual(File.ReadAllBytes(Original("ends/two megabytes.txt")), ExtractLostFileFAT32(node))
            Finally
                CloseDisk()
            End Try
        End Sub)
    End Sub

End Class
