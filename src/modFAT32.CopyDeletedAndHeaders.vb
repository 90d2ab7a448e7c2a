' Recovers a deleted FAT32 file by copying raw clusters from the open disk handle `hDisk` into a
' destination file, and classifies data by its leading signature bytes. The copy starts at the
' entry's first cluster and reads one contiguous run of clusters, first in whole chunks of
' `CopyChunkClusters` and then a tail trimmed to the recorded file size. While it copies it
' updates one of two shared progress records and the progress form. Errors are appended to the
' shared `ErrInfo` text, and a failed copy deletes its partial output. The signature test maps the
' bytes at an offset of a buffer to a `FILEHEAD_ID_FAT32` member, and the first matching pattern
' wins.
Imports System.IO

Partial Module modFAT32

    ''' <summary>
    ''' Copies `cNd.fileSize` bytes of consecutive clusters, starting at `cNd.startCluNumFAT32`, to
    ''' `CopyDestination`. `cNd.pPart` is 1-based and indexes `drvFul.DBR`, `TABLE` and `MBR` after
    ''' subtracting one. Clusters are taken in disk order and the FAT chain is not consulted.
    ''' `bPathType` chooses whether progress is charged to `myPathType` or `myFileType`.
    ''' </summary>
    Private Sub CopyDeletedFileFAT32(ByVal cNd As dynNode, ByVal CopyDestination As String, ByVal bPathType As Boolean)
        ' Counts the bytes written by full chunks only; the tail length is derived from it.
        Dim totalBytes As Long
        Dim bIsInvalid As Boolean = False '是否许多访问读取了无效的区域
        ' The stream is opened before the Try, so a failure to create the destination reaches the
        ' caller instead of `ErrInfo`. `FileMode.Create` truncates any existing file of that name.
        Dim outStream As FileStream = New FileStream(CopyDestination, _
            FileMode.Create, _
            FileAccess.Write, _
            FileShare.None)
        Try
            ' Sets the module-wide chunk size in clusters. For example, a chunk of 1,048,576 bytes
            ' with 512-byte sectors and 8 sectors per cluster gives 256 clusters.
            CopyChunkClusters = CopyChunkBytes \ drvFul.bytesPerSector \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster

            Dim sectorNum As Long
            Dim startCluNum As Long
            Dim fileName As String
            Dim fileSize As Long, NeedClu As Long
            Dim Q As Integer
            Dim R As Integer 'R个簇数
            startCluNum = cNd.startCluNumFAT32
            fileName = cNd.text
            fileSize = cNd.fileSize

            ' A zero-length entry leaves an empty destination file and reads nothing from the
            ' disk.
            If fileSize = 0 Then
                If outStream IsNot Nothing Then
                    outStream.Close()
                End If
                Exit Sub
            End If

            ' One buffer serves every read, including the tail, because the tail never needs more
            ' than one chunk of clusters.
            Dim buffer(CopyChunkBytes - 1) As Byte
            ' Rounds up to whole clusters. With 4,096-byte clusters, a 5,000-byte file gives 4,999
            ' \ 4,096 + 1 = 2, and a 4,096-byte file gives 1.
            NeedClu = (fileSize - 1) \ (drvFul.bytesPerSector * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster) + 1
            ' Using NeedClu - 1 keeps R between 1 and CopyChunkClusters, so an exact
            ' multiple puts its last chunk in the tail. With 512 clusters per chunk and NeedClu =
            ' 1221, Q = 2 and R = 197. With NeedClu = 1024, Q = 1 and R = 512.
            Q = (NeedClu - 1) \ CopyChunkClusters
            R = NeedClu - Q * CopyChunkClusters
            ' Maps the cluster to its first sector relative to the root folder's cluster and
            ' sector. The start is placed one chunk before that sector because each loop pass, and
            ' the tail, first advances by a chunk. That advance lands the first read exactly on
            ' the start cluster.
            sectorNum = drvFul.TABLE(cNd.pPart - 1).sectorNumRootFolderFAT32 + (startCluNum - CopyChunkClusters - drvFul.DBR(cNd.pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster

            ' Each pass reads and writes exactly one full chunk; Q can be zero, in which case the
            ' whole file comes from the tail read.
            For i As Integer = 0 To Q - 1
                ' Pumps window messages so the progress form stays responsive during long copies.
                Application.DoEvents()
                sectorNum = sectorNum + CopyChunkClusters * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                '如果读的超出了总扇区则跳出
                If sectorNum + CopyChunkBytes \ drvFul.bytesPerSector > drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + drvFul.MBR(cNd.pPart - 1).logicalSectorsVolume Then
                    ' Stops the chunk loop and also suppresses the tail read. The output keeps the
                    ' chunks already written and is closed normally, and no `ErrInfo` entry is
                    ' added.
                    bIsInvalid = True
                    Exit For
                End If
                ' The seek is in bytes from the disk's start. A failed seek logs, closes and
                ' deletes the partial output, and returns.
                If Not FxSetFilePointer(hDisk, sectorNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo &= "modFAT32<CopyDeletedFileFAT32>: Some errors have been occured while setting file pointer" + vbCrLf
                    If outStream IsNot Nothing Then
                        outStream.Close()
                        File.Delete(CopyDestination)
                    End If
                    Exit Sub
                End If
                ' `ReadFile` returning 0 means the read failed; the partial output is discarded as
                ' for a failed seek.
                If ReadFile(hDisk, buffer, CopyChunkBytes, 0, 0) = 0 Then
                    ErrInfo &= "modFAT32<CopyDeletedFileFAT32>: Some errors have been occured while reading sector data" + vbCrLf
                    If outStream IsNot Nothing Then
                        outStream.Close()
                        File.Delete(CopyDestination)
                    End If
                    Exit Sub
                End If
                ' Waits, while pumping messages, until the stream reports it is writable.
                While Not outStream.CanWrite
                    Application.DoEvents()
                End While
                ' Full chunks are written whole; only the tail is trimmed to the file size.
                outStream.Write(buffer, 0, CopyChunkBytes)
                If bPathType Then
                    myPathType.accCopyFileSize += CopyChunkBytes
                    ' pProg equals (accCopyFileSize - 1) \ bytesPerProg, since the + 1 - 1 cancel. With bytesPerProg =
                    ' 1024 and 2,097,152 bytes copied, pProg is 2047. The bar shows pProg / tProg
                    ' as a percentage with two decimals.
                    myPathType.pProg = CInt((myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1 - 1)
                    ' `totalBytes` grows by one chunk per pass in both branches, so after Q passes
                    ' it equals Q × `CopyChunkBytes`.
                    totalBytes += CopyChunkBytes
                    ' The third argument passes the same flag as `bPathType`, telling the form
                    ' which progress record the percentage belongs to.
                    frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                Else
                    ' Same accumulation as the path branch, kept in the separate `myFileType`
                    ' record.
                    myFileType.accCopyFileSize += CopyChunkBytes
                    myFileType.pProg = CInt((myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1 - 1)
                    totalBytes += CopyChunkBytes
                    frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                End If
            Next
            If Not bIsInvalid Then '读剩下的R个簇
                If R > 0 Then
                    ' Advances past the last full chunk, or onto the start cluster when Q is zero.
                    sectorNum = sectorNum + CopyChunkClusters * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                    ' The tail is read only if its R clusters fit in the volume, which ends at its
                    ' boot sector plus its size (sector numbers here count from the disk's start).
                    ' Otherwise the remaining clusters are skipped without an error entry, and the
                    ' output keeps only the full chunks.
                    If sectorNum + R * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster <= drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + drvFul.MBR(cNd.pPart - 1).logicalSectorsVolume Then '如果读的不超出总分区扇区...
                        If Not FxSetFilePointer(hDisk, sectorNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                            ErrInfo &= "modFAT32<CopyDeletedFileFAT32>: Some errors have been occured while setting file pointer" + vbCrLf
                            If outStream IsNot Nothing Then
                                outStream.Close()
                                File.Delete(CopyDestination)
                            End If
                            Exit Sub
                        End If
                        ' Reads R whole clusters, which can extend past the file's last byte into
                        ' cluster slack.
                        If ReadFile(hDisk, buffer, R * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector, 0, 0) = 0 Then
                            ErrInfo &= "modFAT32<CopyDeletedFileFAT32>: Some errors have been occured while reading sector data" + vbCrLf
                            If outStream IsNot Nothing Then
                                outStream.Close()
                                File.Delete(CopyDestination)
                            End If
                            Exit Sub
                        End If
                        While Not outStream.CanWrite
                            Application.DoEvents()
                        End While
                        ' Writes only the bytes still owed, dropping the slack. With a 5,000-byte
                        ' file, 4,096-byte clusters and Q = 0, R = 2 clusters (8,192 bytes) are
                        ' read, and 5,000 − 0 = 5,000 bytes are written. The difference is at most
                        ' one chunk, so it fits in an `Integer`.
                        outStream.Write(buffer, 0, CInt(fileSize - totalBytes))
                        If bPathType Then
                            ' Adds the exact tail length, so a completed copy raises
                            ' `accCopyFileSize` by precisely `fileSize` in total.
                            myPathType.accCopyFileSize += fileSize - totalBytes
                            myPathType.pProg = CInt((myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1 - 1)
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                        Else
                            myFileType.accCopyFileSize += fileSize - totalBytes
                            myFileType.pProg = CInt((myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1 - 1)
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                        End If
                    End If
                End If
            End If
            ' Normal exit, including the case where the volume end stopped the copy early; the
            ' output is kept.
            If outStream IsNot Nothing Then
                outStream.Close()
            End If
        Catch ex As Exception
            ' Any other exception is logged with its full text, and the partial output is closed
            ' and deleted.
            ErrInfo &= "modFAT32<CopyDeletedFileFAT32>: " & ex.ToString & vbCrLf
            If outStream IsNot Nothing Then
                outStream.Close()
                File.Delete(CopyDestination)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares bytes at `OneSector(pos)` against fixed signatures, top to bottom, and returns the
    ''' member of the first match. The `ByRef` array is only read. VB `And`/`Or` do not
    ''' short-circuit, so every index in a tested condition is read even when an earlier byte
    ''' already differs. Falling through to the tests that reach `pos + 13` therefore needs at least
    ''' `pos + 14` bytes in the array, or an `IndexOutOfRangeException` follows. Because earlier
    ''' branches win, a short pattern placed early claims every buffer that starts with it, before
    ''' any longer pattern below is checked.
    ''' </summary>
    Private Function FileHeadDataIsExistFAT32(ByRef OneSector() As Byte, ByVal pos As Integer) As FILEHEAD_ID_FAT32
        If OneSector(pos) = &HFF And OneSector(pos + 1) = &HD8 And OneSector(pos + 2) = &HFF Then
            Return FILEHEAD_ID_FAT32.HJPG
        ElseIf OneSector(pos) = &H89 And OneSector(pos + 1) = &H50 And OneSector(pos + 2) = &H4E And OneSector(pos + 3) = &H47 And OneSector(pos + 4) = &HD And OneSector(pos + 5) = &HA And OneSector(pos + 6) = &H1A And OneSector(pos + 7) = &HA Then
            Return FILEHEAD_ID_FAT32.HPNG
        ElseIf OneSector(pos) = &H42 And OneSector(pos + 1) = &H4D Then
            ' Only two bytes are compared, so any data beginning with them is classified here,
            ' regardless of the patterns further down.
            Return FILEHEAD_ID_FAT32.HBMP
        ElseIf OneSector(pos) = &H47 And OneSector(pos + 1) = &H49 And OneSector(pos + 2) = &H46 And OneSector(pos + 3) = &H38 Then
            Return FILEHEAD_ID_FAT32.HGIF
        ElseIf ((OneSector(pos) = &H49 And OneSector(pos + 1) = &H20 And OneSector(pos + 2) = &H49) Or (OneSector(pos) = &H49 And OneSector(pos + 1) = &H49 And OneSector(pos + 2) = &H2A And OneSector(pos + 3) = &H0) Or _
            (OneSector(pos) = &H4D And OneSector(pos + 1) = &H4D And OneSector(pos + 2) = &H0 And OneSector(pos + 3) = &H2A) Or (OneSector(pos) = &H4D And OneSector(pos + 1) = &H4D And OneSector(pos + 2) = &H0 And OneSector(pos + 3) = &H2B)) Then
            ' Any of four alternative byte patterns, of three or four bytes each, selects this
            ' result.
            Return FILEHEAD_ID_FAT32.HTIF
        ElseIf OneSector(pos) = &H4A And OneSector(pos + 1) = &H47 And ((OneSector(pos + 2) = &H4 And OneSector(pos + 3) = &HE And OneSector(pos + 4) = &H0 And OneSector(pos + 5) = &H0 And OneSector(pos + 6) = &H0) _
            Or (OneSector(pos + 2) = &H3 And OneSector(pos + 3) = &HE And OneSector(pos + 4) = &H0 And OneSector(pos + 5) = &H0 And OneSector(pos + 6) = &H0)) Then
            ' Both accepted patterns share the first two bytes and bytes 3 to 6, and differ only
            ' in the byte at `pos + 2`.
            Return FILEHEAD_ID_FAT32.HART
        ElseIf OneSector(pos) = &HA And (OneSector(pos + 1) = &H2 Or OneSector(pos + 1) = &H3 Or OneSector(pos + 1) = &H5) And OneSector(pos + 2) = &H1 And OneSector(pos + 3) = &H8 Then
            ' The byte at `pos + 1` may take any of three values; the other three positions are
            ' fixed.
            Return FILEHEAD_ID_FAT32.HPCX
        ElseIf (OneSector(pos) = &HD7 And OneSector(pos + 1) = &HCD And OneSector(pos + 2) = &HC6 And OneSector(pos + 3) = &H9A) Or (OneSector(pos) = &H1 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H9 And OneSector(pos + 3) = &H0) Or _
            (OneSector(pos) = &H2 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H9 And OneSector(pos + 3) = &H0) Then
            ' Any of three separate four-byte patterns selects this result.
            Return FILEHEAD_ID_FAT32.HWMF
        ElseIf OneSector(pos) = &H1 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H0 And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H58 And OneSector(pos + 5) = &H0 And OneSector(pos + 6) = &H0 And OneSector(pos + 7) = &H0 Then
            Return FILEHEAD_ID_FAT32.HEMF
        ElseIf OneSector(pos) = &H43 And OneSector(pos + 1) = &H44 And OneSector(pos + 2) = &H52 Then
            Return FILEHEAD_ID_FAT32.HCDR
        ElseIf OneSector(pos) = &H44 And OneSector(pos + 1) = &H65 And OneSector(pos + 2) = &H6C And OneSector(pos + 3) = &H69 And OneSector(pos + 4) = &H76 And OneSector(pos + 5) = &H65 And OneSector(pos + 6) = &H72 And OneSector(pos + 7) = &H79 _
            And OneSector(pos + 8) = &H2D And OneSector(pos + 9) = &H64 And OneSector(pos + 10) = &H61 And OneSector(pos + 11) = &H74 And OneSector(pos + 12) = &H65 And OneSector(pos + 13) = &H3A Then
            ' This test reads 14 bytes, up to `pos + 13`.
            Return FILEHEAD_ID_FAT32.HEML
        ElseIf OneSector(pos) = &HCF And OneSector(pos + 1) = &HAD And OneSector(pos + 2) = &H12 And OneSector(pos + 3) = &HFE And OneSector(pos + 4) = &HC5 And OneSector(pos + 5) = &HFD And OneSector(pos + 6) = &H74 And OneSector(pos + 7) = &H6F Then
            Return FILEHEAD_ID_FAT32.HDBX
        ElseIf OneSector(pos) = &H21 And OneSector(pos + 1) = &H42 And OneSector(pos + 2) = &H44 And OneSector(pos + 3) = &H4E Then
            Return FILEHEAD_ID_FAT32.HPST
        ElseIf OneSector(pos) = &HD0 And OneSector(pos + 1) = &HCF And OneSector(pos + 2) = &H11 And OneSector(pos + 3) = &HE0 Then
            Return FILEHEAD_ID_FAT32.HDOC
        ElseIf OneSector(pos) = &H7B And OneSector(pos + 1) = &H5C And OneSector(pos + 2) = &H72 And OneSector(pos + 3) = &H74 And OneSector(pos + 4) = &H66 Then
            Return FILEHEAD_ID_FAT32.HRTF
        ElseIf OneSector(pos) = &HFF And OneSector(pos + 1) = &H57 And OneSector(pos + 2) = &H50 And OneSector(pos + 3) = &H43 Then
            Return FILEHEAD_ID_FAT32.HWPD
        ElseIf OneSector(pos) = &H38 And OneSector(pos + 1) = &H42 And OneSector(pos + 2) = &H50 And OneSector(pos + 3) = &H53 Then
            Return FILEHEAD_ID_FAT32.HPSD
        ElseIf OneSector(pos) = &H25 And OneSector(pos + 1) = &H50 And OneSector(pos + 2) = &H44 And OneSector(pos + 3) = &H46 And OneSector(pos + 4) = &H2D And OneSector(pos + 5) = &H31 And OneSector(pos + 6) = &H2E Then
            Return FILEHEAD_ID_FAT32.HPDF
        ElseIf OneSector(pos) = &H25 And OneSector(pos + 1) = &H21 And OneSector(pos + 2) = &H50 And OneSector(pos + 3) = &H53 And OneSector(pos + 4) = &H2D And OneSector(pos + 5) = &H41 And OneSector(pos + 6) = &H64 And OneSector(pos + 7) = &H6F _
            And OneSector(pos + 8) = &H62 And OneSector(pos + 9) = &H65 Then
            Return FILEHEAD_ID_FAT32.HEPS
        ElseIf OneSector(pos) = &H41 And OneSector(pos + 1) = &H43 And OneSector(pos + 2) = &H31 And OneSector(pos + 3) = &H30 Then
            Return FILEHEAD_ID_FAT32.HDWG
        ElseIf (OneSector(pos) = &H50 And OneSector(pos + 1) = &H4B And OneSector(pos + 2) = &H3 And OneSector(pos + 3) = &H4) Or (OneSector(pos) = &H50 And OneSector(pos + 1) = &H4B And OneSector(pos + 2) = &H30 And OneSector(pos + 3) = &H30) Then
            Return FILEHEAD_ID_FAT32.HZIP
        ElseIf OneSector(pos) = &H52 And OneSector(pos + 1) = &H61 And OneSector(pos + 2) = &H72 And OneSector(pos + 3) = &H21 Then
            Return FILEHEAD_ID_FAT32.HRAR
        ElseIf OneSector(pos) = &H60 And OneSector(pos + 1) = &HEA Then
            Return FILEHEAD_ID_FAT32.HARJ
        ElseIf OneSector(pos) = &H1F And OneSector(pos + 1) = &H8B And OneSector(pos + 2) = &H8 Then
            Return FILEHEAD_ID_FAT32.HGZ
        ElseIf OneSector(pos) = &H42 And OneSector(pos + 1) = &H5A And OneSector(pos + 2) = &H68 Then
            Return FILEHEAD_ID_FAT32.HBZ2
        ElseIf OneSector(pos) = &H52 And OneSector(pos + 1) = &H49 And OneSector(pos + 2) = &H46 And OneSector(pos + 3) = &H46 _
            And OneSector(pos + 8) = &H57 And OneSector(pos + 9) = &H41 And OneSector(pos + 10) = &H56 And OneSector(pos + 11) = &H45 Then
            ' Matches the four bytes at `pos` and the four at `pos + 8`; bytes `pos + 4` to `pos +
            ' 7` are not examined and may hold anything.
            Return FILEHEAD_ID_FAT32.HWAV
        ElseIf OneSector(pos) = &H4D And OneSector(pos + 1) = &H54 And OneSector(pos + 2) = &H68 And OneSector(pos + 3) = &H64 Then
            Return FILEHEAD_ID_FAT32.HMID
        ElseIf OneSector(pos) = &H2E And OneSector(pos + 1) = &H72 And OneSector(pos + 2) = &H61 And OneSector(pos + 3) = &HFD Then
            Return FILEHEAD_ID_FAT32.HRAM
        ElseIf OneSector(pos) = &H52 And OneSector(pos + 1) = &H49 And OneSector(pos + 2) = &H46 And OneSector(pos + 3) = &H46 _
            And OneSector(pos + 8) = &H41 And OneSector(pos + 9) = &H56 And OneSector(pos + 10) = &H49 And OneSector(pos + 11) = &H20 Then
            ' Shares its first four bytes with the test above and differs only in the bytes at
            ' `pos + 8` to `pos + 11`, so the two cannot both match.
            Return FILEHEAD_ID_FAT32.HAVI
        ElseIf OneSector(pos) = &H6D And OneSector(pos + 1) = &H6F And OneSector(pos + 2) = &H6F And OneSector(pos + 3) = &H76 Then
            Return FILEHEAD_ID_FAT32.HMOV
        ElseIf OneSector(pos) = &H3C And OneSector(pos + 1) = &H4D And OneSector(pos + 2) = &H41 And OneSector(pos + 3) = &H4B And OneSector(pos + 4) = &H45 And OneSector(pos + 5) = &H52 And OneSector(pos + 6) = &H46 And OneSector(pos + 7) = &H49 _
            And OneSector(pos + 8) = &H4C And OneSector(pos + 9) = &H45 Then
            Return FILEHEAD_ID_FAT32.HFM
        ElseIf OneSector(pos) = &H2E And OneSector(pos + 1) = &H52 And OneSector(pos + 2) = &H4D And OneSector(pos + 3) = &H46 Then
            Return FILEHEAD_ID_FAT32.HRM
        ElseIf OneSector(pos) = &H0 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H1 And (OneSector(pos + 3) = &HBA Or OneSector(pos + 3) = &HB3) Then
            ' The first three bytes are fixed and the fourth may take either of two values.
            Return FILEHEAD_ID_FAT32.HMPG
        ElseIf OneSector(pos) = &H30 And OneSector(pos + 1) = &H26 And OneSector(pos + 2) = &HB2 And OneSector(pos + 3) = &H75 And OneSector(pos + 4) = &H8E And OneSector(pos + 5) = &H66 And OneSector(pos + 6) = &HCF And OneSector(pos + 7) = &H11 Then
            Return FILEHEAD_ID_FAT32.HASF
        ElseIf OneSector(pos + 4) = &H53 And OneSector(pos + 5) = &H74 And OneSector(pos + 6) = &H61 And OneSector(pos + 7) = &H6E And OneSector(pos + 8) = &H64 And OneSector(pos + 9) = &H61 And OneSector(pos + 10) = &H72 _
            And OneSector(pos + 11) = &H64 And OneSector(pos + 12) = &H20 And OneSector(pos + 13) = &H4A Then
            ' The comparison starts at `pos + 4` and runs to `pos + 13`; the first four bytes are
            ' ignored.
            Return FILEHEAD_ID_FAT32.HMDB
        ElseIf OneSector(pos) = &H77 And OneSector(pos + 1) = &H72 And OneSector(pos + 2) = &H69 And OneSector(pos + 3) = &H74 And OneSector(pos + 4) = &H65 And OneSector(pos + 5) = &H72 Then
            Return FILEHEAD_ID_FAT32.HSXW
        ElseIf OneSector(pos) = &H63 And OneSector(pos + 1) = &H61 And OneSector(pos + 2) = &H6C And OneSector(pos + 3) = &H63 Then
            Return FILEHEAD_ID_FAT32.HSXC
        ElseIf OneSector(pos) = &H6D And OneSector(pos + 1) = &H61 And OneSector(pos + 2) = &H74 And OneSector(pos + 3) = &H68 Then
            Return FILEHEAD_ID_FAT32.HSXM
        ElseIf OneSector(pos) = &H69 And OneSector(pos + 1) = &H6D And OneSector(pos + 2) = &H70 And OneSector(pos + 3) = &H72 And OneSector(pos + 4) = &H65 And OneSector(pos + 5) = &H73 And OneSector(pos + 6) = &H73 Then
            Return FILEHEAD_ID_FAT32.HSXI
        ElseIf OneSector(pos) = &H64 And OneSector(pos + 1) = &H72 And OneSector(pos + 2) = &H61 And OneSector(pos + 3) = &H77 Then
            Return FILEHEAD_ID_FAT32.HSXD
        ElseIf OneSector(pos) = &HAC And OneSector(pos + 1) = &H9E And OneSector(pos + 2) = &HBD And OneSector(pos + 3) = &H8F Then
            Return FILEHEAD_ID_FAT32.HQDF
        ElseIf OneSector(pos) = &H45 And OneSector(pos + 1) = &H86 And OneSector(pos + 2) = &H0 And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H6 And OneSector(pos + 5) = &H0 Then
            Return FILEHEAD_ID_FAT32.HQBB
        ElseIf OneSector(pos) = &HE3 And OneSector(pos + 1) = &H82 And OneSector(pos + 2) = &H85 And OneSector(pos + 3) = &H96 Then
            Return FILEHEAD_ID_FAT32.HPWL
        ElseIf OneSector(pos) = &H53 And OneSector(pos + 1) = &H52 And OneSector(pos + 2) = &H1 And OneSector(pos + 3) = &H0 Then
            Return FILEHEAD_ID_FAT32.HSLY
        ElseIf OneSector(pos) = &H20 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H60 And OneSector(pos + 3) = &H40 And OneSector(pos + 4) = &H60 Then
            Return FILEHEAD_ID_FAT32.HWK1
        ElseIf OneSector(pos) = &H0 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H1A And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H0 And OneSector(pos + 5) = &H10 And OneSector(pos + 6) = &H4 And OneSector(pos + 7) = &H0 Then
            Return FILEHEAD_ID_FAT32.HWK3
        ElseIf OneSector(pos) = &H0 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H1A And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H2 And OneSector(pos + 5) = &H10 And OneSector(pos + 6) = &H4 And OneSector(pos + 7) = &H0 Then
            Return FILEHEAD_ID_FAT32.HWK4
        ElseIf OneSector(pos) = &H0 And OneSector(pos + 1) = &H0 And OneSector(pos + 2) = &H1A And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H5 And OneSector(pos + 5) = &H10 And OneSector(pos + 6) = &H4 Then
            Return FILEHEAD_ID_FAT32.H123
        ElseIf OneSector(pos) = &H57 And OneSector(pos + 1) = &H6F And OneSector(pos + 2) = &H72 And OneSector(pos + 3) = &H64 And OneSector(pos + 4) = &H50 And OneSector(pos + 5) = &H72 And OneSector(pos + 6) = &H6F Then
            Return FILEHEAD_ID_FAT32.HLWP
        ElseIf OneSector(pos) = &H7F And OneSector(pos + 1) = &H45 And OneSector(pos + 2) = &H4C And OneSector(pos + 3) = &H46 And OneSector(pos + 4) = &H1 And OneSector(pos + 5) = &H1 And OneSector(pos + 6) = &H1 And OneSector(pos + 7) = &H0 Then
            Return FILEHEAD_ID_FAT32.HELF
        ElseIf OneSector(pos) = &H4D And OneSector(pos + 1) = &H5A Then
            ' Several unrelated signatures, here and in the following branches, all map to the
            ' same member.
            Return FILEHEAD_ID_FAT32.HEXE
        ElseIf OneSector(pos) = &H53 And OneSector(pos + 1) = &H5A Then
            Return FILEHEAD_ID_FAT32.HEXE
        ElseIf OneSector(pos) = &HD0 And OneSector(pos + 1) = &HCF And OneSector(pos + 2) = &H11 And OneSector(pos + 3) = &HE0 And OneSector(pos + 4) = &HA1 Then
            Return FILEHEAD_ID_FAT32.HEXE
        ElseIf OneSector(pos) = &H74 And OneSector(pos + 1) = &H65 And OneSector(pos + 2) = &H6D And OneSector(pos + 3) = &H70 And OneSector(pos + 4) = &H6C And OneSector(pos + 5) = &H61 And OneSector(pos + 6) = &H74 And OneSector(pos + 7) = &H65 Then
            Return FILEHEAD_ID_FAT32.HEXE
        ElseIf OneSector(pos) = &H23 And OneSector(pos + 1) = &H20 And OneSector(pos + 2) = &H41 And OneSector(pos + 3) = &H6C And OneSector(pos + 4) = &H6C And OneSector(pos + 5) = &H65 And OneSector(pos + 6) = &H67 And OneSector(pos + 7) = &H72 Then
            Return FILEHEAD_ID_FAT32.HEXE
        ElseIf OneSector(pos) = &H4D And OneSector(pos + 1) = &H69 And OneSector(pos + 2) = &H63 And OneSector(pos + 3) = &H72 And OneSector(pos + 4) = &H6F Then
            Return FILEHEAD_ID_FAT32.HPDB
        ElseIf OneSector(pos) = &H41 And OneSector(pos + 1) = &H74 And OneSector(pos + 2) = &H74 And OneSector(pos + 3) = &H72 And OneSector(pos + 4) = &H69 Then
            Return FILEHEAD_ID_FAT32.HBAS
        ElseIf OneSector(pos) = &H6 And OneSector(pos + 1) = &H3 And OneSector(pos + 2) = &H0 And OneSector(pos + 3) = &H0 And OneSector(pos + 4) = &H6C Then
            Return FILEHEAD_ID_FAT32.HFRX
        ElseIf OneSector(pos) = &H56 And OneSector(pos + 1) = &H45 And OneSector(pos + 2) = &H52 And OneSector(pos + 3) = &H53 And OneSector(pos + 4) = &H49 Then
            Return FILEHEAD_ID_FAT32.HFRM
        ElseIf OneSector(pos) = &H54 And OneSector(pos + 1) = &H79 And OneSector(pos + 2) = &H70 And OneSector(pos + 3) = &H65 And OneSector(pos + 4) = &H3D Then
            Return FILEHEAD_ID_FAT32.HVBP
        ElseIf (OneSector(pos) = &H43 Or OneSector(pos) = &H46) And OneSector(pos + 1) = &H57 And OneSector(pos + 2) = &H53 Then
            ' The first byte may take either of two values, followed by two fixed bytes.
            Return FILEHEAD_ID_FAT32.HSWF
        ElseIf OneSector(pos) = &HCA And OneSector(pos + 1) = &HFE And OneSector(pos + 2) = &HBA And OneSector(pos + 3) = &HBE Then
            Return FILEHEAD_ID_FAT32.HCLASS
        Else
            ' Returned when none of the patterns above matches at `pos`.
            Return FILEHEAD_ID_FAT32.H_ELSE
        End If
    End Function
End Module
