' Recognises FAT32 allocation tables and directory clusters in raw sectors read through hDisk, and
' records what it finds in the shared drvFul partition arrays. In those arrays tPartFul counts
' entries and pPartFul names the current one, counting from 1. A buffer that matches the table
' signature either completes a known FAT32 partition or appends a new entry, which grows every
' parallel drvFul array together. A table can also be checked against its second copy by sampling
' sectors. Pairs of '.'/'..' directory starts give sectors per cluster and a root location, and
' the last-record scan of a directory cluster needs that sectors-per-cluster value to be set
' first. Errors are appended to ErrInfo rather than thrown, so callers get -1, an early exit or a
' partly filled result.
Partial Module modFAT32
    ''' <summary>
    ''' Read unit of 2 MiB; ChunkSectors is this divided by the sector size, for example 4096
    ''' sectors at 512 bytes.
    ''' </summary>
    Public Const ChunkBytes As Integer = 2 * 1024 * 1024
    ''' <summary>
    ''' ChunkSectors is overwritten by both the table check and ExtractFAT32, each from a different
    ''' sector-size source (DBR.BytesPerSector and drvFul.bytesPerSector), so it holds whichever ran
    ''' last.
    ''' </summary>
    Public ChunkSectors, CopyChunkClusters As Integer
    Public Const CopyChunkBytes As Integer = 2 * 1024 * 1024
    Public Const JustifiedTime As Integer = 5
    Public Const FileRecordGap As Integer = 6

    ''' <summary>
    ''' Used as lenRec for deleted long names, since a decoded record length is at most 32 (low
    ''' five bits plus one).
    ''' </summary>
    Public Const lenDelRecGuess As Integer = 999 '//Absolutely impossible
    Public Const lenRecMax As Integer = 5

    Public numFileHeadLocationFAT32 As Integer = 58
    ''' <summary>
    ''' Sized once when the module initialises, to 58 slots indexed 0 to 57; changing
    ''' numFileHeadLocationFAT32 later does not resize it.
    ''' </summary>
    Public FileHeadLocationsFAT32(numFileHeadLocationFAT32 - 1) As FileHeadLocationFAT32

    ''' <summary>
    ''' Returns 0 when sampled sectors of the FAT at fileSectorNum match the copy that starts
    ''' sectorsPerFAT32Table sectors later. Only the first sector of each ChunkSectors chunk is
    ''' compared, not the whole table. Any seek, read or compare failure, or any exception, gives -1
    ''' with the reason appended to ErrInfo.
    ''' </summary>
    Public Function CheckTableFAT32AndBackup(ByVal fileSectorNum As Long) As Integer
        ' -1 stays the result unless the final assignment is reached, so both Exit Try and the
        ' Catch report failure.
        CheckTableFAT32AndBackup = -1

        Dim fileNextTableSectorNum, fileNextTableSectorBakNum As Int64

        Dim tableSecNumDeta As Integer
        Dim tableSecNumRem As Integer
        Dim tableSubSecBuf(), tableSubSecBak() As Byte
        Dim i, j As Integer

        Dim tableSubSecBufExt(), tableSubSecBakExt() As Byte
        Dim tableBytes As Integer

        Try
            MFT.Initialize()
            ChunkSectors = ChunkBytes \ DBR.BytesPerSector
            ReDim tableSubSecBuf(DBR.BytesPerSector - 1)
            ReDim tableSubSecBak(DBR.BytesPerSector - 1)
            ' Splits the table into chunks of ChunkSectors sectors. The remainder is 1
            ' to a full chunk for any table of at least one sector, never 0. Example: 10000
            ' sectors at 512 bytes gives chunks of 4096, tableSecNumDeta 2 and tableSecNumRem
            ' 1808; a table of 8192 sectors gives 1 and 4096.
            tableSecNumDeta = (((DBR.sectorsPerFAT32Table) - 1) \ ChunkSectors)
            tableSecNumRem = (DBR.sectorsPerFAT32Table) - tableSecNumDeta * ChunkSectors
            ' Both positions start one chunk early because each pass advances before it seeks, so
            ' the first reads land on fileSectorNum and on fileSectorNum + sectorsPerFAT32Table.
            fileNextTableSectorNum = fileSectorNum - (ChunkSectors)
            fileNextTableSectorBakNum = fileSectorNum + DBR.sectorsPerFAT32Table - (ChunkSectors)
            ' Walks the full chunks. In the 10000-sector example, offsets 0 and 4096 of each copy
            ' are compared here and offset 8192 in the remainder block below.
            For i = 0 To tableSecNumDeta - 1
                fileNextTableSectorNum += (ChunkSectors)
                ' The byte offset is the sector number times the sector size, computed in Int64.
                If Not FxSetFilePointer(hDisk, fileNextTableSectorNum * DBR.BytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while setting file pointer" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                If ReadFile(hDisk, tableSubSecBuf, DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                fileNextTableSectorBakNum += (ChunkSectors)
                If Not FxSetFilePointer(hDisk, fileNextTableSectorBakNum * DBR.BytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while setting file pointer" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                If ReadFile(hDisk, tableSubSecBak, DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                ' The first differing byte ends the check with -1; a mismatch is logged with the
                ' same text as a read failure.
                For j = 0 To DBR.BytesPerSector - 1
                    If tableSubSecBuf(j) <> tableSubSecBak(j) Then
                        ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                        CheckTableFAT32AndBackup = -1
                        Exit Try
                    End If
                Next
            Next
            If tableSecNumRem > 0 Then
                tableBytes = tableSecNumRem * DBR.BytesPerSector
                ReDim tableSubSecBufExt(DBR.BytesPerSector - 1)
                ReDim tableSubSecBakExt(DBR.BytesPerSector - 1)

                ' Advances to the remainder chunk, which starts tableSecNumDeta chunks past each
                ' copy's start.
                fileNextTableSectorNum += (ChunkSectors)
                If Not FxSetFilePointer(hDisk, fileNextTableSectorNum * DBR.BytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while setting file pointer" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                If ReadFile(hDisk, tableSubSecBufExt, DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                fileNextTableSectorBakNum += (ChunkSectors)
                If Not FxSetFilePointer(hDisk, fileNextTableSectorBakNum * DBR.BytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while setting file pointer" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                If ReadFile(hDisk, tableSubSecBakExt, DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                    CheckTableFAT32AndBackup = -1
                    Exit Try
                End If
                ' The last chunk's first sector is compared the same way.
                For j = 0 To DBR.BytesPerSector - 1
                    If tableSubSecBufExt(j) <> tableSubSecBakExt(j) Then
                        ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: Some errors have been occured while reading sector data" & vbNewLine
                        CheckTableFAT32AndBackup = -1
                        Exit Try
                    End If
                Next
            End If
            CheckTableFAT32AndBackup = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32AndBackup>: " & ex.ToString & vbNewLine
        End Try
    End Function

    ''' <summary>
    ''' Tests seven bytes at pos for the start of a FAT32 table: entry 0 as F8 FF FF 0F (media byte
    ''' F8), followed by FF FF FF. On a match, fileSectorNum is attached to a FAT32 partition whose
    ''' boot record puts its first table there, or ignored when it is the second copy of a known
    ''' table, or recorded as a new FAT32 entry.
    ''' </summary>
    Public Sub CheckTableFAT32(ByRef tableSubSecBuf() As Byte, ByVal fileSectorNum As Int64, ByVal pos As Integer)
        Dim d As Integer
        Try
            If (tableSubSecBuf(pos + 0) = &HF8 And tableSubSecBuf(pos + 1) = &HFF And _
            tableSubSecBuf(pos + 2) = &HFF And tableSubSecBuf(pos + 3) = &HF And _
            tableSubSecBuf(pos + 4) = &HFF And tableSubSecBuf(pos + 5) = &HFF And _
            tableSubSecBuf(pos + 6) = &HFF) Then
                ' Partitions are searched from last to first, so the highest-index match wins.
                If (tPartFul > 0) Then
                    For d = tPartFul - 1 To 0 Step -1
                        If drvFul.MBR(d).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                            ' The first FAT starts right after the reserved sectors: a partition
                            ' at sector 2048 with 32 reserved sectors expects it at 2080.
                            If (fileSectorNum = drvFul.DBR(d).absoluteSectorsNum + drvFul.DBR(d).reservedSectors) Then
                                drvFul.TABLE(d).tableHeadSectorFAT32 = fileSectorNum
                                Exit Sub
                            End If
                        End If
                    Next d
                    For d = tPartFul - 1 To 0 Step -1
                        If drvFul.MBR(d).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                            ' A hit at head plus one table length is the second copy. With a head
                            ' of 2080 and 1000 sectors per FAT, a match at 3080 is skipped, so it
                            ' does not become a partition of its own.
                            If (drvFul.DBR(d).sectorsPerFAT32Table + drvFul.TABLE(d).tableHeadSectorFAT32 = fileSectorNum) Then
                                Exit Sub
                            End If
                        End If
                    Next d
                End If
                ' No match: every parallel drvFul array grows by one together, so one index stays
                ' valid across all seven, and pPartFul becomes the new entry.
                tPartFul += 1
                pPartFul = tPartFul
                ReDim Preserve drvFul.dskVolume(pPartFul - 1)
                ReDim Preserve drvFul.MBR(pPartFul - 1)
                ReDim Preserve drvFul.DBR(pPartFul - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1)
                ReDim Preserve drvFul.TABLE(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileNTFS(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1)
                ' Volume information for an appended entry is taken from lanWMI(0).
                drvFul.dskVolume(pPartFul - 1) = lanWMI(0)
                drvFul.MBR(pPartFul - 1).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                drvFul.TABLE(pPartFul - 1).tableHeadSectorFAT32 = fileSectorNum
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<CheckTableFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub

    ''' <summary>
    ''' Infers sectors per cluster and the root folder location for the last FAT32 entry in drvFul,
    ''' creating one if there is none. It scans sectors from fileSectorNum for directory clusters,
    ''' which begin with a '.' entry and a '..' entry. The cluster numbers of two such directories
    ''' and the sector distance between them give the cluster size.
    ''' </summary>
    Private Sub ExtractFAT32(ByVal fileSectorNum As Int64)
        Dim existPartFAT32 As Boolean
        Dim i As Integer
        Dim chunkBuf() As Byte
        Dim j As Integer
        Dim clusterNumOffset, chunkStartSector As Int64
        Dim cluHigh, cluLow As Int64

        Try
            existPartFAT32 = False
            ' Makes the highest-index FAT32 entry current through pPartFul.
            For i = tPartFul - 1 To 0 Step -1
                If drvFul.MBR(i).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                    existPartFAT32 = True
                    pPartFul = i + 1
                    Exit For
                End If
            Next i
            If (existPartFAT32 = False) Then
                tPartFul += 1
                pPartFul = tPartFul
                ReDim Preserve drvFul.dskVolume(pPartFul - 1)
                ReDim Preserve drvFul.MBR(pPartFul - 1)
                ReDim Preserve drvFul.DBR(pPartFul - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1)
                ReDim Preserve drvFul.TABLE(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileNTFS(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1)
                drvFul.dskVolume(pPartFul - 1) = lanWMI(0)
                drvFul.MBR(pPartFul - 1).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
            Else
                ' An entry that already has a cluster size, root cluster and root sector is left
                ' as it is; a zero in any of them triggers a fresh scan.
                If ((drvFul.DBR(pPartFul - 1).sectorsPerCluster <> 0) And _
                (drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32 <> 0) And _
                (drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 <> 0)) Then Exit Sub
            End If
            ReDim chunkBuf(ChunkBytes - 1)
            ' Sector size here comes from drvFul rather than DBR, and it overwrites the shared
            ' ChunkSectors.
            ChunkSectors = ChunkBytes \ drvFul.bytesPerSector
            i = 0 : j = 0
            ' Reads ten consecutive chunks of ChunkBytes bytes. A failed seek or read returns
            ' before the fallback of 8 sectors per cluster at the end.
            Do While (i <= 9)
                chunkStartSector = fileSectorNum + (i * ChunkSectors)
                If Not FxSetFilePointer(hDisk, chunkStartSector * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<ExtractFAT32>: Some errors have been occured while setting file pointer" & vbNewLine
                    Exit Sub
                End If
                If ReadFile(hDisk, chunkBuf, ChunkBytes, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<ExtractFAT32>: Some errors have been occured while reading sector data" & vbNewLine
                    Exit Sub
                End If
                Do While (j <= ChunkSectors - 1)
                    ' A directory cluster starts with '.' padded by spaces in its first entry and
                    ' '..' in the second entry, 32 bytes later; only the first five and three name
                    ' bytes are checked.
                    If (chunkBuf(j * drvFul.bytesPerSector + 0) = &H2E And chunkBuf(j * drvFul.bytesPerSector + 1) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 2) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 3) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 4) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 32) = &H2E And chunkBuf(j * drvFul.bytesPerSector + 33) = &H2E And chunkBuf(j * drvFul.bytesPerSector + 34) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 35) = &H20 And chunkBuf(j * drvFul.bytesPerSector + 36) = &H20) Then
                        ' The '.' entry holds its own cluster number as little-endian high and low
                        ' 16-bit words at offsets 20 and 26; high 1 and low 2 give 65538.
                        cluHigh = chunkBuf(j * drvFul.bytesPerSector + 20) + 256 * chunkBuf(j * drvFul.bytesPerSector + 21)
                        cluLow = chunkBuf(j * drvFul.bytesPerSector + 26) + 256 * chunkBuf(j * drvFul.bytesPerSector + 27)
                        clusterNumOffset = 65536 * cluHigh + cluLow
                        ' Zero marks an empty slot. The first directory found fills slot 1; a
                        ' later one is paired only if its cluster number is higher, and lower or
                        ' equal ones are passed over.
                        If (drvFul.TABLE(pPartFul - 1).sectorsFolder1 = 0) Then
                            drvFul.TABLE(pPartFul - 1).sectorsFolder1 = chunkStartSector + j
                            drvFul.TABLE(pPartFul - 1).clusterFolder1 = clusterNumOffset
                        ElseIf ((drvFul.TABLE(pPartFul - 1).sectorsFolder2 = 0) And clusterNumOffset > drvFul.TABLE(pPartFul - 1).clusterFolder1) Then
                            drvFul.TABLE(pPartFul - 1).sectorsFolder2 = chunkStartSector + j
                            drvFul.TABLE(pPartFul - 1).clusterFolder2 = clusterNumOffset
                            ' The sector distance must divide evenly by the cluster distance.
                            ' Example: slot 1 at sector 100000 cluster 50 and slot 2 at 100800
                            ' cluster 150 give 800 / 100 = 8, which is accepted; slot 2 at 100400
                            ' gives 4, which is rejected.
                            If (((drvFul.TABLE(pPartFul - 1).sectorsFolder2 - drvFul.TABLE(pPartFul - 1).sectorsFolder1) Mod (drvFul.TABLE(pPartFul - 1).clusterFolder2 - drvFul.TABLE(pPartFul - 1).clusterFolder1)) = 0) Then
                                ' Only a multiple of 8 is accepted and stored; the first directory
                                ' of the pair is then stored as the root folder.
                                If (((drvFul.TABLE(pPartFul - 1).sectorsFolder2 - drvFul.TABLE(pPartFul - 1).sectorsFolder1) \ (drvFul.TABLE(pPartFul - 1).clusterFolder2 - drvFul.TABLE(pPartFul - 1).clusterFolder1)) Mod 8 = 0) Then
                                    drvFul.DBR(pPartFul - 1).sectorsPerCluster = (drvFul.TABLE(pPartFul - 1).sectorsFolder2 - drvFul.TABLE(pPartFul - 1).sectorsFolder1) \ (drvFul.TABLE(pPartFul - 1).clusterFolder2 - drvFul.TABLE(pPartFul - 1).clusterFolder1)
                                    drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32 = drvFul.TABLE(pPartFul - 1).clusterFolder1
                                    drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 = drvFul.TABLE(pPartFul - 1).sectorsFolder1
                                    ' When the last sector is not yet known, it defaults to the
                                    ' final sector of the current drvFast disk.
                                    If (drvFul.TABLE(pPartFul - 1).lastSectorFAT32 = 0) Then
                                        drvFul.TABLE(pPartFul - 1).lastSectorFAT32 = drvFast(pDrvFast - 1).tSectors - 1
                                    End If
                                    Exit Sub
                                End If
                            End If
                            ' A rejected pair slides along: slot 2 becomes slot 1, so the next
                            ' directory is compared with the most recent one. The slots live in
                            ' drvFul.TABLE, so a later call resumes from them.
                            drvFul.TABLE(pPartFul - 1).sectorsFolder1 = drvFul.TABLE(pPartFul - 1).sectorsFolder2
                            drvFul.TABLE(pPartFul - 1).clusterFolder1 = drvFul.TABLE(pPartFul - 1).clusterFolder2
                            drvFul.TABLE(pPartFul - 1).sectorsFolder2 = 0
                            drvFul.TABLE(pPartFul - 1).clusterFolder2 = 0
                        End If
                    End If
                    j += 1
                Loop : j = 0
                i += 1
            Loop
            ' Applies when no pair was accepted within the 20 MiB scanned.
            If (drvFul.DBR(pPartFul - 1).sectorsPerCluster = 0) Then
                drvFul.DBR(pPartFul - 1).sectorsPerCluster = &H8
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<ExtractFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub

    ''' <summary>
    ''' Describes how the 32-byte directory entries of the cluster at byte pos end. It first checks
    ''' the entries in order, then labels the tail: Finished (free space or unexpected data after
    ''' the records), Full (a complete entry ends the cluster), OnlyLong or Span (long-name entries
    ''' run off the end), or Del (a deleted long name runs off the end). An invalid time returns the
    ''' object with its default fields.
    ''' </summary>
    Private Function GetClusterLastRecordFAT32(ByRef clusterBuf() As Byte, ByVal pos As Integer) As CluHeadFAT32
        Dim cluHead As New CluHeadFAT32
        Dim isComparing As Boolean
        Dim i, j As Integer
        Dim recCreatedTime As String
        Dim fNameShort As String
        Dim fNameExtension As String
        Try
            isComparing = False
            ' Entries per cluster: 8 sectors of 512 bytes give 128. This reads sectorsPerCluster
            ' of the pPartFul entry, so that value must already be set, as ExtractFAT32 does.
            For i = 0 To ((drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector) \ 32 - 1)
                ' Byte 11 is the attribute and byte 12 the reserved byte. Volume-label (08) and CF
                ' entries with a non-zero first byte, and 0F long-name entries, are accepted
                ' without checking their times.
                If ((clusterBuf(pos + 11 + i * 32) = &H8 Or clusterBuf(pos + 11 + i * 32) = &HCF) And clusterBuf(pos + 12 + i * 32) = &H0 And _
                    clusterBuf(pos + i * 32) <> &H0) Then
                ElseIf (clusterBuf(pos + 11 + i * 32) = &HF And clusterBuf(pos + 12 + i * 32) = &H0) Then
                ElseIf ((clusterBuf(pos + 11 + i * 32) = &H10 Or clusterBuf(pos + 11 + i * 32) = &H14 Or clusterBuf(pos + 11 + i * 32) = &H15 Or clusterBuf(pos + 11 + i * 32) = &H16 Or clusterBuf(pos + 11 + i * 32) = &H30) And _
                    (clusterBuf(pos + 12 + i * 32) = &H0 Or clusterBuf(pos + 12 + i * 32) = &H8 Or clusterBuf(pos + 12 + i * 32) = &H40) And _
                    clusterBuf(pos + i * 32) <> &H0) Then
                    ' Directory entries need valid created, visited and modified times at offsets
                    ' 13, 18 and 22; any "N/A" abandons the scan with default fields.
                    recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + i * 32, 13) : If (recCreatedTime = "N/A") Then Return cluHead
                    recCreatedTime = GetFileVisitedTimeFAT32(clusterBuf, pos + i * 32, 18) : If (recCreatedTime = "N/A") Then Return cluHead
                    recCreatedTime = GetFileModifiedTimeFAT32(clusterBuf, pos + i * 32, 22) : If (recCreatedTime = "N/A") Then Return cluHead
                ElseIf ((clusterBuf(pos + 11 + i * 32) = &H20 Or clusterBuf(pos + 11 + i * 32) = &H21 Or clusterBuf(pos + 11 + i * 32) = &H22 Or clusterBuf(pos + 11 + i * 32) = &H26 Or clusterBuf(pos + 11 + i * 32) = &H27) And _
                    (clusterBuf(pos + 12 + i * 32) = &H0 Or clusterBuf(pos + 12 + i * 32) = &H8 Or clusterBuf(pos + 12 + i * 32) = &H10 Or clusterBuf(pos + 12 + i * 32) = &H18 Or clusterBuf(pos + 12 + i * 32) = &H40) And _
                    clusterBuf(pos + i * 32) <> &H0) Then
                    ' File entries get the same three time checks, with a wider set of
                    ' reserved-byte values allowed.
                    recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + i * 32, 13) : If (recCreatedTime = "N/A") Then Return cluHead
                    recCreatedTime = GetFileVisitedTimeFAT32(clusterBuf, pos + i * 32, 18) : If (recCreatedTime = "N/A") Then Return cluHead
                    recCreatedTime = GetFileModifiedTimeFAT32(clusterBuf, pos + i * 32, 22) : If (recCreatedTime = "N/A") Then Return cluHead
                ElseIf (clusterBuf(pos + 11 + i * 32) = &H0 And clusterBuf(pos + 12 + i * 32) = &H0 And i <> 0) Then
                    ' An empty entry after the first may be the end of the list. If every later
                    ' entry has four zero leading bytes, the loop stops with i at this entry;
                    ' otherwise the data after the gap makes the result Finished.
                    For j = i To (((drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector) \ 32) - 1)
                        If (clusterBuf(pos + j * 32) = &H0 And _
                            clusterBuf(pos + j * 32 + 1) = &H0 And _
                            clusterBuf(pos + j * 32 + 2) = &H0 And _
                            clusterBuf(pos + j * 32 + 3) = &H0) Then
                        Else
                            isComparing = True
                            Exit For
                        End If
                    Next j
                    If (isComparing = False) Then Exit For
                    cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecFinished
                    Return cluHead
                Else
                    ' Any other entry shape, including an empty first entry, ends the scan as
                    ' Finished.
                    cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecFinished
                    Return cluHead
                End If
            Next i
            ' i is now either the first empty entry or, after a completed loop, the entry count. A
            ' free tail means the last record ends in this cluster, and the entry before the gap
            ' must have a valid created time.
            If (i < ((drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector)) \ 32) Then
                recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + (i - 1) * 32, 13)
                If (recCreatedTime <> "N/A") Then
                    cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecFinished
                Else
                    Return cluHead
                End If
            ElseIf (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HCF) Then
                'appear for instance Format_bat_sorupnp.htm
                recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + (i - 2) * 32, 13)
                ' A full cluster that ends in a CF entry is Full, with the created time of the
                ' entry before it.
                If (recCreatedTime <> "N/A") Then
                    cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecFull
                    cluHead.cluBottom.createdTime = recCreatedTime
                Else
                    Return cluHead
                End If
            ElseIf (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HF) Then
                ' Steps i back to the first of the trailing long-name entries; with entries 125 to
                ' 127 of 128 all 0F, i ends at 125.
                Do While (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HF) : i -= 1 : Loop
                j = 0
                ' A first byte of E5 marks a deleted entry, so the trailing long entries are
                ' counted instead of read from a sequence number (3 in the example), and lenRec
                ' gets the lenDelRecGuess marker.
                If (clusterBuf(pos + i * 32) = &HE5) Then
                    '0xE5 may appear for instance Format_bat_sorupnp.htm
                    Do
                        j += 1
                    Loop While (i + j <= ((drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector) \ 32 - 1) AndAlso clusterBuf(pos + (i + j) * 32 + 8 + 3) = &HF)
                    cluHead.cluBottom.lenRec = lenDelRecGuess
                    cluHead.cluBottom.lenHead = j
                    cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecDel
                Else
                    ' The low five bits of the first long-name entry are its sequence number; one
                    ' more counts the short entry. Example: 43 gives lenRec 4, which is OnlyLong
                    ' with 3 entries left in the cluster and spans with 2.
                    j = (clusterBuf(pos + i * 32)) And &H1F
                    cluHead.cluBottom.lenRec = j + 1
                    cluHead.cluBottom.lenHead = ((drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector) \ 32) - i
                    If (cluHead.cluBottom.lenRec - cluHead.cluBottom.lenHead) = 1 Then
                        cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecOnlyLong
                    Else
                        cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecSpan
                    End If
                End If
                ' Byte 13 of a long-name entry is the checksum of its short name.
                cluHead.cluBottom.chkSum = clusterBuf(pos + i * 32 + 13)
                ' Only the lenHead long entries present in this cluster are decoded into the name.
                cluHead.cluBottom.fNameLong = GetFileNameLongFAT32(clusterBuf, pos + i * 32, cluHead.cluBottom.lenHead)
                ' A CF entry just before the long-name run is skipped, so the created time comes
                ' from the record before it.
                If (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HCF) Then i -= 1
                recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + (i - 1) * 32, 13)
                If (recCreatedTime <> "N/A") Then
                    cluHead.cluBottom.createdTime = recCreatedTime
                Else
                    Return cluHead
                End If
            Else
                ' The cluster ends with a complete short entry, so it is Full, and i moves to that
                ' last entry.
                cluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecFull
                i -= 1
                ' Long-name entries just before the short entry belong to the same record, and i
                ' walks back to their start. Example: of 128 entries, 125 and 126 are long and 127
                ' is short, so i ends at 125; a first byte of 42 then gives j 2 and lenRec 3.
                If (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HF) Then
                    Do While (clusterBuf(pos + (i - 1) * 32 + 8 + 3) = &HF) : i -= 1 : Loop
                    j = 0
                    ' For a deleted run, j counts long entries forward until it reaches the short
                    ' entry, whose attribute is not 0F.
                    If (clusterBuf(pos + i * 32) = &HE5) Then
                        '0xE5 may appear for instance Format_bat_sorupnp.htm
                        Do
                            j += 1
                        Loop While (clusterBuf(pos + (i + j) * 32 + 8 + 3) = &HF)
                    Else
                        j = clusterBuf(pos + i * 32) And &H1F
                    End If
                    cluHead.cluBottom.lenRec = j + 1
                    cluHead.cluBottom.lenHead = cluHead.cluBottom.lenRec
                    ' The created time is read from the short entry at i + j, which follows the
                    ' long entries.
                    recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + (i + j) * 32, 13)
                    If (recCreatedTime <> "N/A") Then
                        cluHead.cluBottom.createdTime = recCreatedTime
                    Else
                        Return cluHead
                    End If
                    cluHead.cluBottom.fNameLong = GetFileNameLongFAT32(clusterBuf, pos + i * 32, j)
                Else
                    ' Without long names the record is a single short entry, named from its 8-byte
                    ' name and 3-byte extension, with a dot only when the extension is not empty.
                    cluHead.cluBottom.lenRec = 1
                    cluHead.cluBottom.lenHead = 1
                    recCreatedTime = GetFileCreatedTimeFAT32(clusterBuf, pos + i * 32, 13)
                    If (recCreatedTime <> "N/A") Then
                        cluHead.cluBottom.createdTime = recCreatedTime
                    Else
                        Return cluHead
                    End If
                    fNameShort = GetFileNameShortFAT32(clusterBuf, pos + i * 32, 0)
                    fNameExtension = GetFileNameExtensionFAT32(clusterBuf, pos + i * 32, 8)
                    If (fNameExtension.Length = 0) Then
                        cluHead.cluBottom.fNameLong = fNameShort
                    Else
                        cluHead.cluBottom.fNameLong = fNameShort & "." & fNameExtension
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged, and the partly filled cluHead is still returned.
            ErrInfo = ErrInfo & "modFAT32<GetClusterLastRecordFAT32>: " & ex.ToString & vbNewLine
        End Try
        Return cluHead
    End Function

End Module
