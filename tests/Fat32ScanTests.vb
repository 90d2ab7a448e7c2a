' The FAT32 scan of disk0's partition 1 as the program runs it, and the rules its routines rest on.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Fat32ScanTests

    ''' <summary>Every file node under n as "path|size|date|L or D" (lost = live, deleted).</summary>
    Private Shared Function Files(n As dynNode, Optional path As String = "") As List(Of String)
        Dim all As New List(Of String)
        For i = 1 To n.nodes.count
            Dim c As dynNode = n.nodes(i)
            If c.dirMark Then all.AddRange(Files(c, path & c.text & "/")) Else all.Add(path & c.text & "|" & c.fileSize & "|" & c.mTime & "|" & Left(c.key, 1))
        Next
        Return all
    End Function

    ''' <summary>
    ''' The expected listings are built from the originals that make-images.sh copied onto the
    ''' image, so they must match that directory file for file.
    ''' </summary>
    <Test> Public Sub QuickAndDeepScanListLiveAndDeletedFilesByPathAndByType()
        Dim form As frmMain = Program.Main
        Dim root As String = Original("fat")
        ' The by-type tree groups files under a category text taken from the language table, then
        ' under the extension, with no folders: PNG, BMP and GIF share one category, and an
        ' original with any other extension makes the lookup below throw.
        Dim category As New Dictionary(Of String, String) From {{"TXT", lanFAT32(3)}, {"PNG", lanFAT32(7)}, {"BMP", lanFAT32(7)}, {"GIF", lanFAT32(7)}, {"HTML", lanFAT32(8)}, {"ZIP", lanFAT32(12)}}
        Dim byPath As New List(Of String), byType As New List(Of String)
        For Each f In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            Dim rel As String = f.Substring(root.Length + 1).Replace("\", "/")
            ' A file counts as deleted by its path alone: a name containing "deleted", anything
            ' under Old Folder, or a name containing " 07 ". By path it is expected under the
            ' volume's Deleted node, while by type it keeps its plain place.
            Dim deleted As Boolean = rel.Contains("deleted") OrElse rel.StartsWith("Old Folder/") OrElse rel.Contains(" 07 ")
            ' make-images.sh wrote the FAT times in UTC.
            Dim entry As String = "|" & New FileInfo(f).Length & "|" & Format(File.GetLastWriteTimeUtc(f), "yyyy/MM/dd HH:mm:ss") & If(deleted, "|D", "|L")
            ' Substring(1) drops the dot, so "a.txt" gives "TXT".
            Dim ext As String = Path.GetExtension(f).Substring(1).ToUpper()
            byPath.Add(If(deleted, "Deleted/", "") & rel & entry)
            byType.Add(category(ext) & "/" & ext & "/" & Path.GetFileName(f) & entry)
        Next
        ' Both scans run on the same partition in turn, and ErrInfo is cleared first so the check
        ' at the end of each pass sees only that scan's errors.
        For Each deep In {False, True}
            ErrInfo = ""
            Program.Scan(1, 1, deep)
            ' Scanning partition 1 alone must give exactly one volume node, and the volume's own
            ' name is left out of the compared paths.
            Assert.AreEqual(1, myPathType.RtNd.nodes.count)
            Dim volume As dynNode = myPathType.RtNd.nodes(1)
            ' EquivalentTo ignores order, so the tree may list files in any order, but duplicates
            ' and extra files fail.
            Assert.That(Files(volume), [Is].EquivalentTo(byPath), "by path, deep " & deep)
            Assert.That(Files(myFileType.RtNd), [Is].EquivalentTo(byType), "by type, deep " & deep)
            ' Old Folder is itself a deleted folder, so it sits under Deleted and its key starts
            ' with D.
            Assert.AreEqual("D", Left(Find(volume, "Deleted", "Old Folder").key, 1))
            ' Only the deep scan meets the folders' head pages: SPARE, Docs, Reports, Pictures, Web, Archive, Old Folder, Many.
            Assert.AreEqual(If(deep, 8, 0), drvFul.PartDirFileFAT32(0).recDirFile.nCluHeadFAT32)
            ' Any ErrInfo text containing modFAT32 fails the run, for either scan.
            Assert.That(ErrInfo, Does.Not.Contain("modFAT32"))
        Next
    End Sub

    ' disk0's FAT32 partition as drvFul's only one, without records, the disk open.
    Private Shared Sub Fat32Partition()
        Dim form As frmMain = Program.Main
        ' Disk 1 and partition 1 are picked as Scan would pick them, before InitScan runs.
        pDrvFast = 1 : pPartFast = 1
        InitScan()
        tPartFul = 1 : pPartFul = 1
        ' ReDim without Preserve leaves one fresh element in each array, so index 0 is the only
        ' partition and PartDirFileFAT32(0) starts with no groups in every test that calls this.
        ReDim drvFul.MBR(0), drvFul.DBR(0), drvFul.TABLE(0), drvFul.MFT(0), drvFul.PartDirFileFAT32(0), drvFul.PartDirFileNTFS(0)
        ' The boot sector and table data come from the fast drive list that Program.Main filled
        ' when it loaded.
        drvFul.MBR(0) = drvFast(0).MBR(0) : drvFul.DBR(0) = drvFast(0).DBR(0) : drvFul.TABLE(0) = drvFast(0).TABLE(0)
        ' The disk stays open for Sectors and for the routines under test; the TearDown closes it.
        Assert.IsTrue(OpenDisk(drvFast(0).drvHandle))
    End Sub

    ''' <summary>
    ''' This runs after every test of the fixture, including those that opened no disk.
    ''' </summary>
    <TearDown> Public Sub CloseTheDisk()
        CloseDisk()
    End Sub

    Private Shared Function Sectors(n As Long, count As Integer) As Byte()
        ' Sectors are taken as 512 bytes. The offset n * 512 is computed as a Long because n is a
        ' Long.
        Dim buf(count * 512 - 1) As Byte
        FxSetFilePointer(hDisk, n * 512, FILE_BEGIN)
        ReadFile(hDisk, buf, count * 512, 0, 0)
        Return buf
    End Function

    ' A cluster (1 sector here) with the sector after it, as a scan's buffer holds them; a
    ' folder's cluster from its short name in the root; the next cluster of a chain in the FAT.
    Private Shared Function Cluster(clu As Long) As Byte()
        ' The root folder begins at cluster 2 and a cluster is one sector on this image, so
        ' cluster clu starts clu - 2 sectors after it. For example, cluster 5 gives the root's
        ' sector + 3 and + 4.
        Return Sectors(drvFul.TABLE(0).sectorNumRootFolderFAT32 + clu - 2, 2)
    End Function
    Private Shared Function RootFolder(shortName As String) As Long
        Dim root As Byte() = Cluster(2)
        ' Only the first 16 entries of 32 bytes, one sector, are searched for the space-padded
        ' 11-byte short name, and First throws if none matches.
        Dim i As Integer = Enumerable.Range(0, 16).First(Function(e) Text.Encoding.ASCII.GetString(root, e * 32, 11) = shortName)
        ' Only the low word of the start cluster, at offset 26, is read; it holds the whole number
        ' only for clusters below 65536.
        Return BitConverter.ToUInt16(root, i * 32 + 26)
    End Function
    Private Shared Function NextCluster(clu As Long) As Long
        ' Each FAT32 entry is 4 bytes, so a sector holds 128 of them. Cluster 300, for example, is
        ' in the table's sector 2 at byte 44 * 4 = 176.
        Return BitConverter.ToInt32(Sectors(drvFul.TABLE(0).tableHeadSectorFAT32 + clu \ 128, 1), CInt(clu Mod 128) * 4)
    End Function

    <Test> Public Sub DirectoryPagesAreToldFromOtherSectors()
        Fat32Partition()
        Dim many As Long = RootFolder("MANY       ")
        ' A folder's first cluster opens with its . and .. entries, which make it a head page.
        Assert.AreEqual(CluPageTypeFAT32.HeadPage, CheckFolderFileRecordFAT32(Cluster(many), 0, 0), ". and ..")
        Assert.AreEqual(CluPageTypeFAT32.LinkPage, CheckFolderFileRecordFAT32(Cluster(2), 0, 0), "root: label, long and short entries")
        Assert.AreEqual(CluPageTypeFAT32.LinkPage, CheckFolderFileRecordFAT32(Cluster(NextCluster(many)), 0, 0), "starts inside a record")
        ' A sector of the FAT and a sector of plain letters must both be refused.
        Assert.AreEqual(CluPageTypeFAT32.InvalidLinkPage, CheckFolderFileRecordFAT32(Sectors(drvFul.TABLE(0).tableHeadSectorFAT32, 1), 0, 0), "the FAT")
        Assert.AreEqual(CluPageTypeFAT32.InvalidLinkPage, CheckFolderFileRecordFAT32(Text.Encoding.ASCII.GetBytes(New String("a"c, 512)), 0, 0), "text")
    End Sub

    Private Shared Function Names(Of T)(n As Integer, records As T(), show As Func(Of T, String)) As String()
        ' An n of 0 gives an empty array without touching records, which may then be Nothing.
        Return If(n = 0, {}, records.Take(n).Select(show).ToArray())
    End Function

    <Test> Public Sub HeadPageEntriesDecodeIntoTheFoldersGroups()
        Fat32Partition()
        Dim docs As Long = RootFolder("DOCS       ")
        ' 12345 is not Docs's real sector; the assertion below reads it back as sectorsNum, so the
        ' value passed in is what gets stored.
        ParseOneClusterFAT32(Cluster(docs), 12345, 0, CluPageTypeFAT32.HeadPage, True)
        With drvFul.PartDirFileFAT32(0)
            Assert.AreEqual({docs, 0L, 12345L}, {.recDirFile.clusHeadFAT32(0).parCluNum, .recDirFile.clusHeadFAT32(0).startCluNum, .recDirFile.clusHeadFAT32(0).sectorsNum})
            ' The live and the deleted entries of one page go into one lost group and one deleted
            ' group, both keyed by Docs's cluster.
            Assert.AreEqual({1, 1, docs, docs}, {.nLostDir, .nDelDir, .lostDir(0).parCluNum, .delDir(0).parCluNum})
            Dim show = Function(r As REC_FILE_FAT32) r.fNameLong & "|" & r.fSize & "|" & r.fModifiedTime & "|" & r.parCluNum
            Assert.AreEqual({"Reports"}, Names(.lostDir(0).nLostRecDir, .lostDir(0).lostRecDir, Function(r) r.fNameLong))
            ' Names reads only the first n records, so unused slots at the end of the arrays are
            ' ignored.
            Assert.AreEqual({"notes.txt|300|2024/05/06 07:08:10|" & docs, "fragmented report.txt|3000|2024/05/06 07:08:10|" & docs}, Names(.lostDir(0).nLostRecFile, .lostDir(0).lostRecFile, show))
            Assert.AreEqual({"deleted long named document.txt|400|2024/05/06 07:08:10|" & docs, "big deleted file.txt|9000|2024/05/06 07:08:10|" & docs},
                            Names(.delDir(0).nDelRecFile, .delDir(0).delRecFile, show))
        End With
    End Sub

    ' Many's 2nd cluster joins it by the FAT chain, its 3rd (parsed as if it lay right after the
    ' 2nd, off the chain) by the deleted record split across them; the 4th, parsed far off,
    ' matches neither and becomes a group of its own.
    <Test> Public Sub LinkPagesJoinTheirFolderByChainOrSplitRecord()
        Fat32Partition()
        Dim many As Long = RootFolder("MANY       ")
        Dim second As Long = NextCluster(many), third As Long = NextCluster(second), fourth As Long = NextCluster(third)
        Dim sectorOf = Function(clu As Long) drvFul.TABLE(0).sectorNumRootFolderFAT32 + clu - 2
        ParseOneClusterFAT32(Cluster(many), sectorOf(many), 0, CluPageTypeFAT32.HeadPage, True)
        ParseOneClusterFAT32(Cluster(second), sectorOf(second), 0, CluPageTypeFAT32.LinkPage, True)
        ParseOneClusterFAT32(Cluster(third), sectorOf(second) + 1, 0, CluPageTypeFAT32.LinkPage, True)
        ParseOneClusterFAT32(Cluster(fourth), sectorOf(2000), 0, CluPageTypeFAT32.LinkPage, True)
        FixFolderFileMoreCluster(1)
        With drvFul.PartDirFileFAT32(0)
            Dim entry = Function(i As Integer) "entry number " & Format(i, "00") & " in a long list.txt"
            ' Entries 00 to 10, except 07, stay in Many's one lost group, so both the chain join
            ' and the split-record join worked; 07 is the deleted entry.
            Assert.AreEqual({0, 1, 2, 3, 4, 5, 6, 8, 9, 10}.Select(entry).ToArray(), Names(.lostDir(0).nLostRecFile, .lostDir(0).lostRecFile, Function(r) r.fNameLong))
            Assert.AreEqual({entry(7)}, Names(.delDir(0).nDelRecFile, .delDir(0).delRecFile, Function(r) r.fNameLong))
            ' The first three link pages in the order they were parsed: the second and third
            ' clusters are joined, and the fourth is not.
            Assert.AreEqual({"Fixed", "Fixed", "unFix"}, Names(3, .recDirFile.clusLinkFAT32, Function(l) l.linkFixStatus.ToString()))
            ' The unjoined fourth page gets a second lost group, keyed by cluster 2000, whose
            ' sector it was parsed at.
            Assert.AreEqual({many, 2000L}, {.lostDir(0).parCluNum, .lostDir(1).parCluNum})
        End With
    End Sub

    ' A long name is matched to a short name holding bytes above 127 by the checksum of those
    ' bytes: Été.txt (ÉTÉ, OEM bytes) on a single-byte code page, 日本.txt (Shift-JIS) on Japanese.
    <TestCase("", "Été.txt", New Byte() {&H90, 84, &H90, 32, 32, 32, 32, 32, 84, 88, 84})>
    <TestCase("ja-JP", "日本.txt", New Byte() {&H93, &HFA, &H96, &H7B, 32, 32, 32, 32, 84, 88, 84})>
    Public Sub LongNameMatchesAShortNameWithBytesAbove127(culture As String, name As String, shortName As Byte())
        Fat32Partition()
        Dim page As Byte() = Cluster(RootFolder("DOCS       "))
        ' Only the . and .. entries of Docs's head page are kept, and the rest is zeroed, so the
        ' page holds exactly the one file written below.
        Array.Clear(page, 64, page.Length - 64)
        ' A long-name entry holds 13 UTF-16 characters: the name, a 0 and FFFF padding. "Été.txt"
        ' is 7 characters, so 7 + 1 + 5 = 13; a name longer than 12 makes the count negative.
        Dim chars As String = name & ChrW(0) & New String(ChrW(&HFFFF), 12 - name.Length)
        ' These are the byte offsets of those 13 characters inside a 32-byte long-name entry: 5
        ' from offset 1, 6 from 14 and 2 from 28.
        Dim at As Integer() = {1, 3, 5, 7, 9, 14, 16, 18, 20, 22, 24, 28, 30}
        ' The third entry becomes the long-name entry: sequence byte 0x41 marks part 1 as the last
        ' part, and attribute 0x0F marks a long name.
        page(64) = &H41 : page(64 + 11) = &HF
        ' This is the checksum at offset 13 that ties the long name to its short entry: for each
        ' of the 11 bytes, the running sum is rotated right by one bit and the byte is added,
        ' modulo 256.
        page(64 + 13) = CByte(shortName.Aggregate(0, Function(sum, b) ((sum And 1) * 128 + sum \ 2 + b) And 255))
        For k = 0 To 12 : BitConverter.GetBytes(chars(k)).CopyTo(page, 64 + at(k)) : Next
        ' The short entry follows at 96, with attribute 0x20 and a file size of 10.
        shortName.CopyTo(page, 96) : page(96 + 11) = &H20 : page(96 + 28) = 10
        ' The creation, access and write dates, at offsets 16, 18 and 24, all get the same value.
        For Each dateAt In {16, 18, 24} : page(96 + dateAt) = &HA6 : page(96 + dateAt + 1) = &H58 : Next ' 2024-05-06
        Dim was As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The parse runs under the culture of the case, where an empty name is the invariant
        ' culture. Finally restores the old culture even when parsing throws, so later tests are
        ' unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
        Try
            ParseOneClusterFAT32(page, 1, 0, CluPageTypeFAT32.HeadPage, True)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = was
        End Try
        With drvFul.PartDirFileFAT32(0)
            ' The name reads back as the long name only if its checksum matched the short entry's
            ' bytes.
            Assert.AreEqual({name}, Names(.lostDir(0).nLostRecFile, .lostDir(0).lostRecFile, Function(r) r.fNameLong))
        End With
    End Sub

    <Test> Public Sub BootSectorLabelAndFileSystemTypeDecode()
        Dim form As frmMain = Program.Main
        ' These are read from disk0's first boot sector when the program loads, with no scan.
        Assert.AreEqual({"FATDISK", "FAT32"}, {drvFast(0).DBR(0).volumeNameFAT32, drvFast(0).DBR(0).fileSystemFAT32})
    End Sub

    ' The bytes of image stand in for \\.\PhysicalDrive0, opened, while action runs.
    Private Shared Sub OnDisk(image As Byte(), action As Action)
        ' The old list is kept for Finally to restore.
        Dim disks As String = Environment.GetEnvironmentVariable("GETLOSTDATA_DISKS")
        Dim file As String = Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(file, image)
            Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", file)
            Assert.IsTrue(OpenDisk("\\.\PhysicalDrive0"))
            action()
        Finally
            ' Closing, restoring and deleting happen in Finally, so a failing assertion inside
            ' action leaves neither the disk open nor the list changed.
            CloseDisk()
            Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", disks)
            IO.File.Delete(file)
        End Try
    End Sub

    ' A FAT of 8 sectors, shorter than one 2 MB chunk, so its first sector is the last chunk's.
    <Test> Public Sub TableCheckFailsWhenTheBackupTableDiffers()
        Dim form As frmMain = Program.Main
        ' DBR is changed for this test and put back in Finally.
        Dim saved As DBR_INFO = DBR
        ' The 16-sector image holds the main table at sector 0 and the backup right after it at
        ' sector 8, and both start with the same first three entries.
        DBR.BytesPerSector = 512 : DBR.sectorsPerFAT32Table = 8
        Dim image(16 * 512 - 1) As Byte
        For Each start In {0, 8 * 512}
            Array.Copy(New Byte() {&HF8, &HFF, &HFF, &HF, &HFF, &HFF, &HFF, &HF, &HFF, &HFF, &HFF, &HF}, 0, image, start, 12)
        Next
        Try
            OnDisk(image, Sub() Assert.AreEqual(0, CheckTableFAT32AndBackup(0), "the same"))
            ' Byte 8 of the backup is the first byte of entry 2 (4 bytes per entry), so only entry
            ' 2 differs.
            image(8 * 512 + 8) = 3
            OnDisk(image, Sub() Assert.AreEqual(-1, CheckTableFAT32AndBackup(0), "entry 2 differs"))
        Finally
            DBR = saved
        End Try
    End Sub

    ' A partition known by no boot sector: two head pages 11 sectors apart whose "." clusters are 1
    ' apart give no multiple of 8, so its cluster size is the default of 8.
    <Test> Public Sub ClusterSizeIsEightWhenNoPairOfFoldersGivesAMultipleOfEight()
        Dim form As frmMain = Program.Main
        ' InitScan resets the scan state for disk 1, partition 1, and no boot-sector data is
        ' copied in, so the cluster size must be found from the pages.
        pDrvFast = 1 : pPartFast = 1
        InitScan()
        Dim image(13 * 512 - 1) As Byte
        For Each head In {1, 12}
            Text.Encoding.ASCII.GetBytes(".          ").CopyTo(image, head * 512)
            Text.Encoding.ASCII.GetBytes("..         ").CopyTo(image, head * 512 + 32)
            ' The . entry's cluster is 4 + head \ 11: 4 for the page at sector 1 and 5 for the
            ' page at sector 12.
            image(head * 512 + 26) = CByte(4 + head \ 11)
        Next
        ' The page given starts at sector 1, the first head page.
        Dim page As Byte() = image.Skip(512).ToArray()
        OnDisk(image, Sub() Assert.AreEqual(CluPageTypeFAT32.HeadPage, CheckFolderFileRecordFAT32(page, 1, 0)))
        ' The cluster size is read after OnDisk has closed the image.
        Assert.AreEqual(8, drvFul.DBR(0).sectorsPerCluster)
    End Sub

End Class
