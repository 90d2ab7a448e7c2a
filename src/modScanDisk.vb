''' <summary>
''' Scans a raw disk position by position to find partitions and NTFS and FAT32 folder and file
''' records, and records what it finds in the shared drvFul structure. ScanFullDisk reads the disk
''' through hDisk in 2 MiB chunks with an overlap. At each position it tries ScanDiskGetMBR, then
''' ScanDiskGetDBR, then ScanFullDiskNTFS (which passes $MFT record 0 to ExtractMFT and
''' GetVolumeName), then the FAT32 folder check, and moves on by a sector, a record or a cluster
''' depending on which one claimed it. Partitions are appended by growing the parallel drvFul arrays
''' together; tPartFul counts them and the 1-based pPartFul names the one that later records are
''' charged to. finishScanNTFS works on what the scan has collected, CreateNodeNTFS files a
''' recovered entry into the by-type tree, and failures are appended to ErrInfo instead of being
''' thrown.
''' </summary>
Module modScanDisk
    ''' <summary>
    ''' Scans diskSectorCapacity sectors starting at absolute sector absoluteSectorsNum. lastSectors
    ''' is added to the position shown in the progress bar, and totalSectors is the denominator of
    ''' the percentage, so one call can report progress as part of a larger scan. The method returns
    ''' nothing. Its results are the partitions and records that the helper detectors write into
    ''' drvFul, plus any messages added to ErrInfo.
    ''' </summary>
    Public Sub ScanFullDisk(ByVal diskSectorCapacity As Long, ByVal lastSectors As Long, ByVal totalSectors As Long, ByVal absoluteSectorsNum As Long)
        'This function will scans the whole disk with all sectors

        Dim secNum As Long
        ' i counts the full chunks already read. j is the sector offset inside the current chunk,
        ' and it is not reset when a new chunk is read, so a skip that ran past the end of one
        ' chunk carries into the next.
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim data() As Byte
        ' True while consecutive NTFS file records are being met. It is passed ByRef to
        ' ScanFullDiskNTFS and kept across chunks and into the tail, so a run of records that
        ' straddles a chunk boundary stays one run.
        Dim bScanMFT As Boolean
        Dim blocksNum As Integer
        Dim tailSectorsNum As Integer
        Dim overlapBytes As Integer
        Dim blockPageType As modFAT32.CluPageTypeFAT32
        Dim tailPageType As modFAT32.CluPageTypeFAT32

        Try
            ' Each read takes 256 sectors beyond the chunk. A record or cluster that starts near
            ' the end of the chunk can then be parsed whole from this buffer, and j may
            ' legitimately move past ChunkSectors into this extra area.
            overlapBytes = drvFul.bytesPerSector * 256
            ReDim data(2 * 1024 * 1024 + overlapBytes - 1)
            ' With 512-byte sectors, overlapBytes is 131,072, the buffer is 2,228,224 bytes and
            ' ChunkSectors is 4096.
            ChunkSectors = 2 * 1024 * 1024 \ drvFul.bytesPerSector

            ' Splits the range into whole chunks plus a remainder. Example: 10,000 sectors with
            ' ChunkSectors 4096 give blocksNum 2 and tailSectorsNum 1,808, which the tail pass
            ' after the loop reads separately.
            blocksNum = diskSectorCapacity \ ChunkSectors
            tailSectorsNum = diskSectorCapacity - blocksNum * ChunkSectors
            bScanMFT = False

            Do While i <= blocksNum - 1
                'the reading data buffer maybe includes the ending of the previous buffer where just only
                'a part of the file data record is recorded. Thus, we set the relative offset j, so
                'we can recover the lost data cross two different buffers.
                'and reset j=0 when reading new bufer.
                If bExit = True Then Exit Sub
                ' Lets pending window messages run between chunks so the progress form can
                ' repaint. The bExit check at the top of each pass is where a stop request ends
                ' the scan.
                Application.DoEvents()
                ' The position shown is the sector being started, offset by lastSectors. It
                ' includes j, so a carried-over skip is reflected.
                myPathType.pProg = lastSectors + i * ChunkSectors + j              'put current scanning sectors
                frmProgress.DisplayProgressBar(lanScanDisk(0) & " " & myPathType.pProg & " / " & totalSectors, Format(myPathType.pProg / totalSectors * 100, "0.00") & "%", True)
                ' Absolute first sector of this chunk. Example: absoluteSectorsNum 2048, i = 1 and
                ' ChunkSectors 4096 give 6144; its byte offset is computed below as a Long before
                ' seeking.
                secNum = absoluteSectorsNum + i * ChunkSectors
                ' A failed seek or read ends the whole scan at once, skipping the tail pass and
                ' the final progress update; only the ErrInfo message is left.
                If FxSetFilePointer(hDisk, secNum * drvFul.bytesPerSector, 0) = False Then
                    ErrInfo &= "modScanDisk<ScanFullDisk>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    Exit Sub
                End If
                ' One read fills the chunk plus the overlap. On the last full chunk the overlap
                ' covers the first sectors of the tail, which the tail pass reads again on its
                ' own.
                If ReadFile(hDisk, data, 2 * 1024 * 1024 + overlapBytes, 0, 0) = 0 Then
                    ErrInfo &= "modScanDisk<ScanFullDisk>: " & "Some errors have been occured while reading sector data" & vbCrLf
                    Exit Sub
                End If
                ' Only offsets below ChunkSectors start a detection here. Advances can push j into
                ' the overlap, and the loop below then folds that excess into the next chunk. The
                ' detectors run in a fixed order, and the first one that accepts the sector
                ' decides the step.
                Do While j <= ChunkSectors - 1
                    ' Each detector gets the absolute sector number of position j and the byte
                    ' offset of that sector inside the buffer, so they can record disk locations
                    ' while reading from memory.
                    If ScanDiskGetMBR(data, secNum + j, j * drvFul.bytesPerSector) <> -1 Then
                        j += 1
                    ElseIf ScanDiskGetDBR(data, secNum + j, j * drvFul.bytesPerSector) <> -1 Then
                        j += 1
                    Else
                        ' Only when the sector is not an NTFS file record is it tested as a FAT32
                        ' folder cluster, so an NTFS record is never parsed as FAT32.
                        If ScanFullDiskNTFS(data, bScanMFT, secNum + j, j * drvFul.bytesPerSector) = MFT_TYPE.MFT_NONE Then
                            blockPageType = CheckFolderFileRecordFAT32(data, secNum + j, j * drvFul.bytesPerSector)
                            ' An invalid page moves on one sector. A recognised folder page is
                            ' parsed as one cluster of the current partition pPartFul, and the
                            ' scan then jumps a whole cluster, for example 8 sectors for a
                            ' partition with 8 sectors per cluster.
                            If blockPageType = CluPageTypeFAT32.InvalidLinkPage Then j += 1 Else ParseOneClusterFAT32(data, secNum + j, j * drvFul.bytesPerSector, blockPageType, True) : j += drvFul.DBR(pPartFul - 1).sectorsPerCluster
                        Else
                            ' A recognised NTFS record is skipped by its size in sectors, for
                            ' example 2 for 1024-byte records on 512-byte sectors. While that size
                            ' is still unknown (0) the scan steps one sector, so a record may be
                            ' examined sector by sector.
                            If drvFul.DBR(pPartFul - 1).sectorsPerFileRecord <> 0 Then _
                                j += drvFul.DBR(pPartFul - 1).sectorsPerFileRecord Else j += 1
                        End If
                    End If
                Loop
                ' Folding j back keeps the next chunk aligned with what was already consumed.
                ' Example: a cluster jump that ends j at 4100 with ChunkSectors 4096 leaves j = 4,
                ' so the next chunk starts at its fifth sector.
                i += 1
                Do While j >= ChunkSectors
                    j -= ChunkSectors
                Loop
            Loop

            ' The tail pass repeats the chunk logic for the remaining tailSectorsNum sectors,
            ' reading exactly that many sectors with no overlap.
            If bExit = True Then Exit Sub
            Application.DoEvents()
            myPathType.pProg = lastSectors + i * ChunkSectors + j              'put current scanning sectors
            frmProgress.DisplayProgressBar(lanScanDisk(0) & " " & myPathType.pProg & " / " & totalSectors, Format(myPathType.pProg / totalSectors * 100, "0.00") & "%", True)
            ' After the loop i equals blocksNum, so this is the sector just past the last full
            ' chunk. Example: 2048 + 2 × 4096 = 10,240.
            secNum = absoluteSectorsNum + i * ChunkSectors
            If FxSetFilePointer(hDisk, secNum * drvFul.bytesPerSector, 0) = False Then
                ErrInfo &= "modScanDisk<ScanFullDisk>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                Exit Sub
            End If
            ' The buffer is resized to the tail alone. With a tail of 0 sectors the array is empty
            ' and the scan loop below examines nothing.
            ReDim data(tailSectorsNum * drvFul.bytesPerSector - 1)
            ' Unlike a chunk read, a failed tail read jumps to the final progress update instead
            ' of leaving at once.
            If ReadFile(hDisk, data, tailSectorsNum * drvFul.bytesPerSector, 0, 0) = 0 Then
                ErrInfo &= "modScanDisk<ScanFullDisk>: " & "Some errors have been occured while reading sector data" & vbCrLf
                GoTo Err
            End If

            ' Same detector order as in the chunk loop. The limit is the tail length, and j may
            ' start above 0 because of a carry from the last chunk.
            Do While j <= tailSectorsNum - 1
                If ScanDiskGetMBR(data, secNum + j, j * drvFul.bytesPerSector) <> -1 Then
                    j += 1
                ElseIf ScanDiskGetDBR(data, secNum + j, j * drvFul.bytesPerSector) <> -1 Then
                    j += 1
                Else
                    If ScanFullDiskNTFS(data, bScanMFT, secNum + j, j * drvFul.bytesPerSector) = MFT_TYPE.MFT_NONE Then
                        tailPageType = CheckFolderFileRecordFAT32(data, secNum + j, j * drvFul.bytesPerSector)
                        If tailPageType = CluPageTypeFAT32.InvalidLinkPage Then j += 1 Else ParseOneClusterFAT32(data, secNum + j, j * drvFul.bytesPerSector, tailPageType, True) : j += drvFul.DBR(pPartFul - 1).sectorsPerCluster
                    Else
                        If drvFul.DBR(pPartFul - 1).sectorsPerFileRecord <> 0 Then _
                            j += drvFul.DBR(pPartFul - 1).sectorsPerFileRecord Else j += 1
                    End If
                End If
            Loop
' Reached either normally or from a failed tail read. The progress bar is left showing the
' position where scanning stopped.
Err:
            myPathType.pProg = lastSectors + i * ChunkSectors + j              'put current scanning sectors
            frmProgress.DisplayProgressBar(lanScanDisk(0) & " " & myPathType.pProg & " / " & totalSectors, Format(myPathType.pProg / totalSectors * 100, "0.00") & "%", True)

        Catch ex As Exception
            ' Any exception ends the scan here. Partitions and records already written to drvFul
            ' stay in place.
            ErrInfo &= "modScanDisk<ScanFullDisk>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' After the scan, saves each partition's collected lost and deleted NTFS entries as grouped
    ''' folders and files. It then completes the MFT run tables of the NTFS partitions, deriving
    ''' missing run offsets and partition starts from the sector numbers recorded during the scan.
    ''' </summary>
    Public Sub finishScanNTFS()
        'This function will pick out two Sub 0X90 (Lost Dir) and Sub 0XA0 (Lost File)
        'Below is the strucure of sub folder and sub file.
        'Parent Folder (recored number 28 -> DF40) ------Sub folder name (recored number 74 -> DDC0)
        '                                     |-Subfolder name (recored number 86 -> DED0) -|-Subfolder name (recored number 92 -> D9C0)
        '                                                                                   |-Subfile name (recored number 102 -> DAA0)
        '                                                                                           -Subfile name (recored number 106 -> D9D0)

        Dim bRecLostDir As New BLK_FILE_REC_NTFS
        ' Index of the partition in the second pass. n is the partition index in the first pass
        ' and m indexes that partition's MFT runs.
        Dim nTotalPart As Integer
        Dim n, m As Integer

        Try
            ' The one grouping record is reused for every save below, with -1 as its parent record
            ' number. Only curFileDirectoryFlag changes between calls.
            bRecLostDir.curParentRecordNumber = -1

            'Save lost TmpRecDir and lost TmpRecFile into folder
            For n = 0 To tPartFul - 1
                ' Each of the four kinds (lost folders, deleted folders, lost files, deleted
                ' files) is saved at most once per partition, and only if the scan left at least
                ' one entry of that kind. The save routines take the 1-based partition number n +
                ' 1.
                If drvFul.PartDirFileNTFS(n).recDirFile.nTmpLostRecDir > 0 Then
                    bRecLostDir.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_DIR
                    SaveFolderNTFS(bRecLostDir, n + 1)
                End If
                If drvFul.PartDirFileNTFS(n).recDirFile.nTmpDelRecDir > 0 Then
                    bRecLostDir.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_DIR
                    SaveFolderNTFS(bRecLostDir, n + 1)
                End If
                If drvFul.PartDirFileNTFS(n).recDirFile.nTmpLostRecFile > 0 Then
                    bRecLostDir.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_FILE
                    ' For files, the pMFT of the first gathered entry of that kind is passed as
                    ' the MFT value for the whole group.
                    SaveFileNTFS(bRecLostDir, drvFul.PartDirFileNTFS(n).recDirFile.tmpLostRecFile(0).pMFT, n + 1)
                End If
                If drvFul.PartDirFileNTFS(n).recDirFile.nTmpDelRecFile > 0 Then
                    bRecLostDir.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_FILE
                    SaveFileNTFS(bRecLostDir, drvFul.PartDirFileNTFS(n).recDirFile.tmpDelRecFile(0).pMFT, n + 1)
                End If
            Next

            'For scans NTFS, after reconstruct all file record, we need to fill markingMFT value
            For nTotalPart = 0 To tPartFul - 1
                ' Only partitions whose MBR entry is NTFS have MFT runs to complete.
                If drvFul.MBR(nTotalPart).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                    'NTFS partition
                    'Last setup
                    If drvFul.MFT(nTotalPart).pMFT >= 2 Then
                        ' The partition start can be derived only when it is still 0 and at least
                        ' two runs exist. cluMFT holds a sector offset from the partition start,
                        ' so the start is the absolute sector minus that offset. Example:
                        ' 6,293,504 − 6,291,456 = 2048.
                        If drvFul.DBR(nTotalPart).absoluteSectorsNum = 0 Then
                            drvFul.DBR(nTotalPart).absoluteSectorsNum = drvFul.MFT(nTotalPart).sectorsMFT(0) - drvFul.MFT(nTotalPart).cluMFT(0)
                        End If
                    End If
                    For m = 0 To drvFul.MFT(nTotalPart).pMFT - 1
                        ' A run whose offset is still 0 gets one here. Such runs are left at 0
                        ' when the cluster size or the partition start was unknown at the time the
                        ' run was recorded.
                        If drvFul.MFT(nTotalPart).cluMFT(m) = 0 Then
                            ' Backs the run's absolute sector up to where record 0 would lie,
                            ' relative to the partition start. Example: sector 6,300,000, start
                            ' 2048, 2 sectors per record and start record 1000 give 6,300,000 −
                            ' 2048 − 2000 = 6,295,952. A result outside Integer range makes CInt
                            ' throw, and the catch then ends the whole pass.
                            drvFul.MFT(nTotalPart).cluMFT(m) = CInt(drvFul.MFT(nTotalPart).sectorsMFT(m) - drvFul.DBR(nTotalPart).absoluteSectorsNum - drvFul.DBR(nTotalPart).sectorsPerFileRecord * drvFul.MFT(nTotalPart).startRecNumMFT(m))
                            ' The offset now points at record 0, so the start record number is
                            ' reset to match.
                            drvFul.MFT(nTotalPart).startRecNumMFT(m) = 0
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            ErrInfo &= "modScanDisk<finishScanNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the sector at byte pointer in data is a master boot record with a usable
    ''' partition entry. If so, it appends a partition to drvFul and makes it current. Returns 0 on
    ''' acceptance and -1 when the sector is rejected or an exception occurs.
    ''' </summary>
    Private Function ScanDiskGetMBR(ByRef data() As Byte, ByVal absoluateSectorsNum As Long, ByVal pointer As Integer) As Integer
        'Return value: 0  - Successful
        '              -1 - Failed

        Dim IsMBR, IsNTFS, IsFAT32 As Boolean

        ScanDiskGetMBR = -1

        ' Requires the standard 0x55 0xAA boot signature and a status byte of 0x80 or 0 in each of
        ' the four partition entries at 0x1BE, 0x1CE, 0x1DE and 0x1EE. This is a cheap filter
        ' applied before any copy is made.
        IsMBR = data(pointer + &H1FE) = &H55 And data(pointer + &H1FF) = &HAA And (data(pointer + &H1BE) = &H80 Or data(pointer + &H1BE) = 0) _
        And (data(pointer + &H1CE) = &H80 Or data(pointer + &H1CE) = 0) And (data(pointer + &H1DE) = &H80 Or data(pointer + &H1DE) = 0) And (data(pointer + &H1EE) = &H80 Or data(pointer + &H1EE) = 0)
        ' These are the same tag bytes that ScanDiskGetDBR requires. A sector carrying either tag
        ' is rejected below, so a volume boot sector is never also taken as a master boot record.
        IsNTFS = data(pointer + &H3) = &H4E And data(pointer + &H4) = &H54 And data(pointer + &H5) = &H46 And data(pointer + &H6) = &H53
        IsFAT32 = data(pointer + &H52) = &H46 And data(pointer + &H53) = &H41 And data(pointer + &H54) = &H54 And data(pointer + &H55) = &H33 And data(pointer + &H56) = &H32

        Try
            If IsMBR = False Or IsNTFS = True Or IsFAT32 = True Then
                Return ScanDiskGetMBR
            End If
            ' FormatMBR is called with offset 0, so the sector is first copied into a buffer of
            ' its own. The handle is pinned only for the Marshal.Copy and freed at once.
            Dim SectorBuffer(drvFul.bytesPerSector - 1) As Byte
            Dim ptrSectorBuffer As IntPtr
            Dim pinnedSectorBuffer As GCHandle = GCHandle.Alloc(SectorBuffer, GCHandleType.Pinned)
            ptrSectorBuffer = pinnedSectorBuffer.AddrOfPinnedObject()
            Marshal.Copy(data, pointer, ptrSectorBuffer, drvFul.bytesPerSector)
            If pinnedSectorBuffer.IsAllocated = True Then pinnedSectorBuffer.Free()
            ptrSectorBuffer = Nothing
            pinnedSectorBuffer = Nothing

            Dim bufMBR As New MBR_INFO
            ' FormatMBR fills bufMBR and decides the partition type. A not-used result rejects the
            ' sector without changing drvFul.
            If FormatMBR(SectorBuffer, 0, bufMBR) = MBR_FILE_SYSTEM_FLAGS.PARTITION_NOT_USED Then
                Return ScanDiskGetMBR
            End If

            ' All seven parallel arrays are grown to the new count together, because every other
            ' routine indexes them with the same partition number. pPartFul then points at the new
            ' partition, so records found next are charged to it.
            tPartFul += 1   'It's time to add one partition
            pPartFul = tPartFul
            ReDim Preserve drvFul.dskVolume(pPartFul - 1)   'Add one element
            ReDim Preserve drvFul.MBR(pPartFul - 1)
            ReDim Preserve drvFul.DBR(pPartFul - 1)
            ReDim Preserve drvFul.MFT(pPartFul - 1)
            ReDim Preserve drvFul.TABLE(pPartFul - 1)

            ReDim Preserve drvFul.PartDirFileNTFS(pPartFul - 1)
            ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1)

            ' Starts with the lanWMI(0) placeholder label. ExtractMFT later replaces it with the
            ' NTFS volume name only while it still equals that placeholder.
            drvFul.dskVolume(pPartFul - 1) = lanWMI(0)
            drvFul.MBR(pPartFul - 1) = bufMBR
            ' Remembers where this master boot record lies. The expected positions of the primary
            ' and backup boot sectors in ScanDiskGetDBR are computed from this value.
            drvFul.MBR(pPartFul - 1).absoluteSectorsNum = absoluateSectorsNum
            drvFul.MBR(pPartFul - 1).bIntegrity = True
            If bufMBR.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                'Set as a NTFS partition
                drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS
            ElseIf bufMBR.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                'Set as a FAT32 partition
                drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                ' Last FAT32 sector = boot record sector + partition start + length − 1. Example:
                ' 0 + 2048 + 1,000,000 − 1 = 1,002,047.
                drvFul.TABLE(pPartFul - 1).lastSectorFAT32 = drvFul.MBR(pPartFul - 1).absoluteSectorsNum + drvFul.MBR(pPartFul - 1).logicalStartSectors _
                    + drvFul.MBR(pPartFul - 1).logicalSectorsVolume - 1
            End If
            ' The primary volume boot sector is expected at boot record sector + partition start
            ' offset. This is the value ScanDiskGetDBR compares a found boot sector against.
            drvFul.DBR(pPartFul - 1).absoluteSectorsNum = drvFul.MBR(pPartFul - 1).absoluteSectorsNum + drvFul.MBR(pPartFul - 1).logicalStartSectors

            Return 0
        Catch ex As Exception
            ErrInfo &= "modScanDisk<ScanDiskGetMBR>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Accepts a sector with the boot signature and an NTFS or FAT32 tag as a volume boot sector.
    ''' It matches it against the known partitions from newest to oldest, as a primary copy, a
    ''' backup or a mismatch. If none matches, it appends a new partition built from it. Returns 0
    ''' whenever the sector is accepted (a logged mismatch included) and -1 otherwise.
    ''' </summary>
    Private Function ScanDiskGetDBR(ByRef data() As Byte, ByVal absoluateSectorsNum As Long, ByVal pointer As Integer) As Integer
        'Return value: 0  - Successful
        '              -1 - Failed

        Dim sectorBufferDBR(drvFul.bytesPerSector - 1) As Byte
        Dim IsDBR, IsNTFS, IsFAT32 As Boolean
        Dim bufDBR As DBR_INFO
        Dim pinnedBuffer As GCHandle
        Dim ptrSectorBuffer As IntPtr
        Dim bFound As Boolean
        Dim i As Integer

        ScanDiskGetDBR = -1

        'They are conditions for finding DBR
        IsDBR = data(pointer + &H1FE) = &H55 And data(pointer + &H1FF) = &HAA
        IsNTFS = data(pointer + &H3) = &H4E And data(pointer + &H4) = &H54 And data(pointer + &H5) = &H46 And data(pointer + &H6) = &H53
        IsFAT32 = data(pointer + &H52) = &H46 And data(pointer + &H53) = &H41 And data(pointer + &H54) = &H54 And data(pointer + &H55) = &H33 And data(pointer + &H56) = &H32

        Try
            ' Both the boot signature and at least one file-system tag are needed. Anything else
            ' goes on to the NTFS record test in the caller.
            If IsDBR = False Or (IsNTFS = False And IsFAT32 = False) Then
                Return ScanDiskGetDBR
            End If

            ' FormatDBR reads from index 0, so the sector is copied out of the chunk buffer first.
            ' The same buffer is reused later as the read buffer for the first FAT sector.
            pinnedBuffer = GCHandle.Alloc(sectorBufferDBR, GCHandleType.Pinned)
            ptrSectorBuffer = pinnedBuffer.AddrOfPinnedObject()
            Marshal.Copy(data, pointer, ptrSectorBuffer, drvFul.bytesPerSector)
            If pinnedBuffer.IsAllocated = True Then pinnedBuffer.Free()
            ptrSectorBuffer = Nothing
            pinnedBuffer = Nothing

            bufDBR = New DBR_INFO
            ' FormatDBR fills bufDBR, including its partition type and volume serial fields. An
            ' unknown type rejects the sector.
            If FormatDBR(sectorBufferDBR, bufDBR) = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN Then
                Return ScanDiskGetDBR
            End If

            ' bFound stays False only if no known partition claims the sector in any way, and that
            ' is the case that appends a new partition below.
            bFound = False
            'search from tPartFul to 1 to check the invalid partitions which DBR is destroyed.
            If tPartFul = 0 Then
                ' With no partitions yet there is nothing to match, so the search is skipped.
                bFound = False
                GoTo Static_Section
            End If
            'I thought for each folder, the top last created (highest index) partition is the best choice
            For i = tPartFul - 1 To 0 Step -1
                'The first round to check NTFS
                If drvFul.MBR(i).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS And bufDBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                    'It's a NTFS partition
                    If absoluateSectorsNum = drvFul.MBR(i).absoluteSectorsNum + drvFul.MBR(i).logicalStartSectors Then
                        'As same as I described function "GetMBR"
                        drvFul.DBR(i) = bufDBR
                        ' A match at the expected primary position replaces the stored boot-sector
                        ' data wholesale and records where it was found.
                        drvFul.DBR(i).bIntegrity = True
                        drvFul.DBR(i).absoluteSectorsNum = absoluateSectorsNum
                        bFound = True
                        Exit For
                    ElseIf absoluateSectorsNum = drvFul.MBR(i).absoluteSectorsNum + drvFul.MBR(i).logicalStartSectors + drvFul.MBR(i).logicalSectorsVolume - 1 Then
                        ' With no serial stored yet, the backup is adopted as the boot-sector
                        ' data. The partition start already known is kept, and the backup's
                        ' position is stored separately.
                        If drvFul.DBR(i).volumeNumberNTFS = "" And drvFul.DBR(i).volumeNumber64NTFS = "" Then
                            'Because root folder has less priority than the front partitions,
                            'I think we don't need drvFul.DBR(pPartFul - 1).volumeNumberNTFS = bufDBR.volumeNumberNTFS And volumeNumber64NTFS = bufDBR.volumeNumber64NTFS
                            'different to the right value, just treat it as a DBR backup and the next sub routine will deal with it.
                            bufDBR.absoluteSectorsNum = drvFul.DBR(i).absoluteSectorsNum
                            drvFul.DBR(i) = bufDBR
                            drvFul.DBR(i).bIntegrity = True
                            drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                            bFound = True
                            Exit For
                        ElseIf drvFul.DBR(i).volumeNumberNTFS = bufDBR.volumeNumberNTFS And drvFul.DBR(i).volumeNumber64NTFS = bufDBR.volumeNumber64NTFS Then
                            'Make sure that it's a normal partition DBR backup NOT intermediary partition
                            drvFul.DBR(i).bIntegrity = True
                            drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                            bFound = True
                            Exit For
                        Else
                            'It's an invalid information
                            ErrInfo &= "modScanDisk<ScanDiskGetDBR>: " & "Invalid DBR" & vbCrLf
                            ' A backup-position sector with a different serial is logged and still
                            ' counted as found. This stops a new partition from being created for
                            ' it, and the function returns 0.
                            bFound = True
                            Exit For
                        End If
                    ElseIf drvFul.DBR(i).volumeNumberNTFS = bufDBR.volumeNumberNTFS And drvFul.DBR(i).volumeNumber64NTFS = bufDBR.volumeNumber64NTFS Then
                        'Make sure that it's a normal partition DBR backup NOT intermediary partition
                        drvFul.DBR(i).bIntegrity = True
                        ' Found away from both expected positions but with the same serial, so it
                        ' is recorded as this partition's backup location.
                        drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                        bFound = True
                        Exit For
                    ElseIf drvFul.MFT(i).pMFT > 0 AndAlso drvFul.DBR(i).volumeNumberNTFS = "" Then
                        'It is not a normal way, if the data lost $Volume file record, we recreate the volume number according the first backup DBR data
                        drvFul.DBR(i) = bufDBR
                        ' A partition that already has MFT runs but no serial takes its
                        ' boot-sector data from this copy.
                        drvFul.DBR(i).bIntegrity = True
                        drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                        bFound = True
                        Exit For
                    End If

                    '2nd round to Check FAT32
                ElseIf drvFul.MBR(i).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 And bufDBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                    ' FAT32 primary match: the sector lies exactly at the partition start given by
                    ' the master boot record.
                    If absoluateSectorsNum = drvFul.MBR(i).absoluteSectorsNum + drvFul.MBR(i).logicalStartSectors Then
                        'It's a FAT32 partition type
                        drvFul.DBR(i) = bufDBR
                        drvFul.DBR(i).bIntegrity = True
                        drvFul.DBR(i).absoluteSectorsNum = absoluateSectorsNum
                        ' The FAT table head and the root folder are set only if still 0. Head =
                        ' start + reserved sectors. Root = head + number of tables × sectors per
                        ' table. Example: start 2048 and 32 reserved give 2080; 2 tables of 7,680
                        ' give 17,440.
                        If drvFul.TABLE(i).tableHeadSectorFAT32 = 0 Then drvFul.TABLE(i).tableHeadSectorFAT32 = _
                            drvFul.MBR(i).absoluteSectorsNum + drvFul.MBR(i).logicalStartSectors + drvFul.DBR(i).reservedSectors
                        If drvFul.TABLE(i).sectorNumRootFolderFAT32 = 0 Then drvFul.TABLE(i).sectorNumRootFolderFAT32 = _
                            drvFul.TABLE(i).tableHeadSectorFAT32 + drvFul.DBR(i).numberFAT32Table * drvFul.DBR(i).sectorsPerFAT32Table
                        bFound = True
                        Exit For
                    End If

                    ' Backup position = partition start + backup sector number from the stored
                    ' boot data. If that field is still 0, this is the primary position, which the
                    ' test above has already handled.
                    If absoluateSectorsNum = drvFul.MBR(i).absoluteSectorsNum + drvFul.MBR(i).logicalStartSectors + _
                        drvFul.DBR(i).backupDBRSectorNumberFAT32 Then
                        ' With no FAT32 serial stored yet, the backup is adopted and the table and
                        ' root locations are derived from it, as for a primary match.
                        If drvFul.DBR(i).volumeNumberFAT32 = 0 Then
                            drvFul.DBR(i) = bufDBR
                            drvFul.DBR(i).bIntegrity = True
                            drvFul.DBR(i).absoluteSectorsNum = absoluateSectorsNum
                            If drvFul.TABLE(i).tableHeadSectorFAT32 = 0 Then _
                                drvFul.TABLE(i).tableHeadSectorFAT32 = drvFul.MBR(i).absoluteSectorsNum + _
                                drvFul.MBR(i).logicalStartSectors + drvFul.DBR(i).reservedSectors
                            If drvFul.TABLE(i).sectorNumRootFolderFAT32 = 0 Then _
                                drvFul.TABLE(i).sectorNumRootFolderFAT32 = drvFul.TABLE(i).tableHeadSectorFAT32 + _
                                drvFul.DBR(i).numberFAT32Table * drvFul.DBR(i).sectorsPerFAT32Table
                            bFound = True
                            Exit For
                        ElseIf drvFul.DBR(i).volumeNumberFAT32 = bufDBR.volumeNumberFAT32 Then
                            'Make sure that it's a normal partition DBR backup NOT intermediary partition
                            drvFul.DBR(i).bIntegrity = True
                            drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                            bFound = True
                            Exit For
                        Else
                            'It's an invalid information
                            ErrInfo &= "modScanDisk<ScanDiskGetDBR>: " & "Invalid DBR" & vbCrLf
                            ' Same serial rule as for NTFS: a mismatch at the backup position is
                            ' logged but still counted as found.
                            bFound = True
                            Exit For
                        End If

                    ElseIf drvFul.DBR(i).volumeNumberFAT32 = bufDBR.volumeNumberFAT32 Then
                        'Make sure that it's a normal partition DBR backup NOT intermediary partition
                        drvFul.DBR(i).bIntegrity = True
                        ' A matching serial found anywhere else is recorded as the backup
                        ' location.
                        drvFul.DBR(i).absoluteBackupSectorsNum = absoluateSectorsNum
                        bFound = True
                        Exit For
                    End If
                End If
            Next

Static_Section:
            ' No partition claimed the sector, so a partition is created from the boot sector
            ' alone. The master boot record entry is synthesised from it.
            If bFound = False Then
                'Add a new partition record
                tPartFul += 1
                pPartFul = tPartFul
                ReDim Preserve drvFul.dskVolume(pPartFul - 1)
                ReDim Preserve drvFul.MBR(pPartFul - 1)
                ReDim Preserve drvFul.DBR(pPartFul - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1)
                ReDim Preserve drvFul.TABLE(pPartFul - 1)

                ReDim Preserve drvFul.PartDirFileNTFS(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1)

                ' The new entry gets the placeholder label and is treated as intact. Its absolute
                ' start is the sector where this boot sector was found.
                drvFul.dskVolume(pPartFul - 1) = lanWMI(0)
                drvFul.DBR(pPartFul - 1) = bufDBR
                drvFul.DBR(pPartFul - 1).bIntegrity = True
                drvFul.DBR(pPartFul - 1).absoluteSectorsNum = absoluateSectorsNum

                If drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                    drvFul.MBR(pPartFul - 1).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS
                    ' Records the volume length as one more than the boot sector's sector count.
                    ' The NTFS record logic later reads this length field.
                    drvFul.MBR(pPartFul - 1).logicalSectorsVolume = drvFul.DBR(pPartFul - 1).totalSectors + 1                 'Adjust the data for analysis of NTFS
                ElseIf drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                    'FAT32 partition process
                    drvFul.MBR(pPartFul - 1).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                    drvFul.MBR(pPartFul - 1).logicalSectorsVolume = drvFul.DBR(pPartFul - 1).totalSectorsFAT32Partition
                    ' Last FAT32 sector = boot sector position + total sectors − 1. Example: 63 +
                    ' 2,000,000 − 1 = 2,000,062.
                    drvFul.TABLE(pPartFul - 1).lastSectorFAT32 = drvFul.DBR(pPartFul - 1).absoluteSectorsNum + drvFul.DBR(pPartFul - 1).totalSectorsFAT32Partition - 1
                    Dim secNum As Long
                    ' The first FAT table should start right after the reserved sectors, so that
                    ' sector is read from the disk to check the boot data before trusting it.
                    secNum = drvFul.DBR(pPartFul - 1).absoluteSectorsNum + drvFul.DBR(pPartFul - 1).reservedSectors
                    If FxSetFilePointer(hDisk, secNum * drvFul.bytesPerSector, 0) = False Then
                        ErrInfo &= "modScanDisk<ScanDiskGetDBR>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                        Exit Function
                    End If
                    If ReadFile(hDisk, sectorBufferDBR, drvFul.bytesPerSector, 0, 0) = 0 Then
                        ErrInfo &= "modScanDisk<ScanDiskGetDBR>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        Exit Function
                    End If
                    ' The first seven bytes must match the reserved entries that begin a FAT32
                    ' table, starting with the hard-disk media byte. Otherwise the table and root
                    ' locations are left unset.
                    If sectorBufferDBR(0) = MEDIA_TYPE_HARD_DISK And sectorBufferDBR(1) = &HFF And sectorBufferDBR(2) = &HFF And sectorBufferDBR(3) = &HF And sectorBufferDBR(4) = &HFF _
                    And sectorBufferDBR(5) = &HFF And sectorBufferDBR(6) = &HFF Then
                        drvFul.TABLE(pPartFul - 1).tableHeadSectorFAT32 = secNum
                        ' The root location is derived only when the root folder starts at cluster
                        ' 2. Cluster 2 is the first data cluster, which begins right after all the
                        ' FAT copies.
                        If drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32 = 2 Then
                            drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 = drvFul.TABLE(pPartFul - 1).tableHeadSectorFAT32 + _
                            drvFul.DBR(pPartFul - 1).numberFAT32Table * drvFul.DBR(pPartFul - 1).sectorsPerFAT32Table

                        End If
                    End If
                End If
            End If

            Return 0

        Catch ex As Exception
            ErrInfo &= "modScanDisk<ScanDiskGetDBR>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Tests the sector at byte pointer in a for an NTFS file record and attributes it to a
    ''' partition and an MFT run. It then reads its attributes and saves lost or deleted files and
    ''' folders. Returns MFT_NONE only when there is no record header. Otherwise it returns a
    ''' non-none value, which the caller uses to skip the record's sectors.
    ''' </summary>
    Private Function ScanFullDiskNTFS(ByRef a() As Byte, ByRef bScanMFT As Boolean, ByVal fileSectorsNum As Long, ByVal pointer As Integer) As MFT_TYPE
        'If the scaning file is a file record number 0 FNT! file, it is regarded as a $MFT file
        'Else, starts to get other normal file or folder information

        'Return value: MFT_NONE     - NTFS - It's not a right MFT.
        '              MFT         - NTFS - MFT
        '              MFTMirr     - NTFS - MFTMirr
        '              Others      - NTFS

        Dim bufRecFileNTFS As BLK_FILE_REC_NTFS
        Dim pModify As Integer
        Dim Pointer_0x10, Pointer_0x20, Pointer_0x30, Pointer_0x40, Pointer_0x50, Pointer_0x80 As Integer
        Dim bPartFound As Boolean
        Dim i As Integer
        Dim bufThisMFT As MFT_TYPE

        ScanFullDiskNTFS = MFT_TYPE.MFT_NONE

        Try
            bufRecFileNTFS = New BLK_FILE_REC_NTFS
            bufRecFileNTFS.curPointerRecord = pointer
            ' The first non-record sector after a run closes it. The run length in records is the
            ' number of sectors since the run start divided by the record size. Example: a run at
            ' 1,000,000 with this sector at 1,000,200 and 2 sectors per record gives 100 records.
            ' While the current partition's record size is still 0 (one taken from a partition
            ' table met inside the run, before its $MFT record 0) the length stays 0.
            If CheckFileRecordNTFS(a, bufRecFileNTFS.curFileRecordNumber, bufRecFileNTFS.curPointerRecord) = -1 Then
                ' Leaving a run of records: the run length is fixed here, as the comment above
                ' describes, and bScanMFT drops so the next record found starts a new run.
                If bScanMFT = True Then
                    bScanMFT = False
                    If drvFul.DBR(pPartFul - 1).sectorsPerFileRecord <> 0 Then drvFul.MFT(pPartFul - 1).lenRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = _
                        (fileSectorsNum - drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)) \ drvFul.DBR(pPartFul - 1).sectorsPerFileRecord
                End If
                'The pointer data is not file record data
                Return ScanFullDiskNTFS
            End If
            ' From here on the sector counts as an NTFS record, even if a later check drops it, so
            ' the caller advances by a whole record.
            ScanFullDiskNTFS = MFT_TYPE.MFT

            'Because drvFul.DBR(pPartFul - 1).absoluteSectorsNum + bufRecFileNTFS.curFileRecordNumber * drvFul.DBR(pPartFul - 1).sectorsPerFileRecord
            'may not the beginning of $MFT regarding as trustful starting sector, I abandon returning value of ExtractMFT is MFT.
            If bufRecFileNTFS.curFileRecordNumber = 0 Then
                ' Record 0 goes to ExtractMFT, which may set the partition's record size and MFT
                ' run. When it identifies an $MFT or a mirror, a run of records begins.
                bufThisMFT = ExtractMFT(a, fileSectorsNum, bufRecFileNTFS)
                If bufThisMFT = MFT_TYPE.MFT Or bufThisMFT = MFT_TYPE.MFTMirr Then bScanMFT = True
                Return ScanFullDiskNTFS
            ElseIf bufRecFileNTFS.curFileRecordNumber <= 24 Then
                'Record numbers between 17 and 24 are reserved to NT
                Return ScanFullDiskNTFS
            End If

            ' Records 1 to 24 have already returned above, so only ordinary records reach the flag
            ' check. NONE_FLAG drops the record.
            bufRecFileNTFS.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(a, bufRecFileNTFS.curPointerRecord)
            If bufRecFileNTFS.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                'if FileDirectoryFlagNTFS = 0 it means the file have lost its file name
                Return ScanFullDiskNTFS
            End If

            'Check if the file is correct
            If bScanMFT = False Then
                'Check up if the file is a MFT mirror and set the correct parttion number
                'sort partition in decreasing order
                For i = tPartFul - 1 To 0 Step -1

                    'If $MFTMirr file existed, the MFT file should be the first record
                    If drvFul.MBR(i).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                        'Check both $MFTMirr and $MFT
                        If drvFul.MFT(i).pMFT > 1 Then
                            ' Only at the first record after a gap is the partition chosen again:
                            ' the newest NTFS partition whose first two runs are both $MFT or
                            ' $MFTMirr copies.
                            If (drvFul.MFT(i).typeMFT(0) = MFT_TYPE.MFTMirr Or drvFul.MFT(i).typeMFT(0) = MFT_TYPE.MFT) And (drvFul.MFT(i).typeMFT(1) = MFT_TYPE.MFT Or drvFul.MFT(i).typeMFT(1) = MFT_TYPE.MFTMirr) Then
                                pPartFul = i + 1
                                bPartFound = True
                                Exit For
                            End If
                        End If
                    End If
                Next

                ' Fallback: the newest NTFS partition with at least one such run. If none
                ' qualifies, pPartFul keeps its current value.
                If bPartFound = False Then
                    'Check just only $MFTMirr, since I can't get the proper partition index,
                    'so I find the highest partition index.
                    'These subroutine will not cause problem because the recovery routine will detect
                    'the volume number stored in MBR and DBR. If they are different ((intermediary partition),
                    'it will not process the partition in the next recovery respecting the partition.
                    For i = tPartFul - 1 To 0 Step -1
                        If drvFul.MBR(i).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS AndAlso drvFul.MFT(i).pMFT > 0 AndAlso _
                                (drvFul.MFT(i).typeMFT(0) = MFT_TYPE.MFTMirr Or drvFul.MFT(i).typeMFT(0) = MFT_TYPE.MFT) Then
                            pPartFul = i + 1
                            bPartFound = True
                            Exit For
                        End If
                    Next
                End If
            End If

            ' CheckModifiedValueNTFS compares the record against partition pPartFul. On failure
            ' the record is dropped but still counts as consumed.
            If CheckModifiedValueNTFS(a, bufRecFileNTFS.curPointerRecord, pPartFul) = -1 Then
                'Check the id with accurately same
                Return ScanFullDiskNTFS
            End If

            ' The first record after a gap opens a run. A partition with no runs gets its first
            ' entry here, typed MFTExpand, starting at this sector and record number.
            If bScanMFT = False Then
                bScanMFT = True
                If drvFul.MFT(pPartFul - 1).pMFT = 0 Then
                    drvFul.MFT(pPartFul - 1).pMFT += 1
                    ReDim Preserve drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).lenRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = fileSectorsNum
                    drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = bufRecFileNTFS.curFileRecordNumber
                    drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = MFT_TYPE.MFTExpand
                    If drvFul.DBR(pPartFul - 1).sectorsPerCluster <> 0 Then
                        ' cluMFT is the run's sector offset from the partition start. It is set
                        ' only when the cluster size is known; otherwise it stays 0 for
                        ' finishScanNTFS to fill.
                        drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = fileSectorsNum - drvFul.DBR(pPartFul - 1).absoluteSectorsNum
                    End If
                ElseIf fileSectorsNum - drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) <> (bufRecFileNTFS.curFileRecordNumber - drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)) * drvFul.DBR(pPartFul - 1).sectorsPerFileRecord Then
                    ' A new run is opened only when the sector does not fit the last run: expected
                    ' offset = (record number − run start record) × sectors per record. Example: a
                    ' run at 1,000,000 from record 5,000 with 2 sectors per record expects record
                    ' 5,100 at 1,000,200.
                    drvFul.MFT(pPartFul - 1).pMFT += 1
                    ReDim Preserve drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).lenRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                    ReDim Preserve drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)

                    drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = fileSectorsNum
                    drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = bufRecFileNTFS.curFileRecordNumber
                    drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = MFT_TYPE.MFTExpand
                    If drvFul.DBR(pPartFul - 1).sectorsPerCluster <> 0 Then
                        drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = fileSectorsNum - drvFul.DBR(pPartFul - 1).absoluteSectorsNum
                    End If
                End If
            End If

            'Step 1. Check File Head $10
            pModify = bufRecFileNTFS.curPointerRecord + a(bufRecFileNTFS.curPointerRecord + &H14)
            ' The first attribute starts at the record offset plus the header byte at 0x14. Each
            ' Check routine returns the offset of the next attribute, or -1, which drops the
            ' record.
            Pointer_0x10 = Check0X10NTFS(a, pModify, bufRecFileNTFS.curModifiedTime)
            If Pointer_0x10 = -1 Then
                'The 0X10 data can't be read, drop it
                Return ScanFullDiskNTFS
            End If
            ' Besides the next offset, this may set curFound0X20 and the file's real size, both
            ' used in the decisions below.
            Pointer_0x20 = Check0X20NTFS(a, Pointer_0x10, bufRecFileNTFS.curFound0X20, bufRecFileNTFS.curFileRealSize, drvFul.MFT(pPartFul - 1).pMFT, pPartFul)
            If Pointer_0x20 = -1 Then
                'The 0X20 data can't be read, drop it
                Return ScanFullDiskNTFS
            End If

            'Step 2. Check File Head $30 Name
            Pointer_0x30 = Check0X30NTFS(a, Pointer_0x20, bufRecFileNTFS)
            If Pointer_0x30 = -1 Then
                'The 0X30 data can't be read, drop it
                Return ScanFullDiskNTFS
            End If

            'Check0X30NTFS should  set all information
            If bufRecFileNTFS.curFound0X20 = True And (bufRecFileNTFS.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_FILE Or bufRecFileNTFS.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_FILE) Then
                ' A deleted or lost file whose 0x20 attribute was found is saved straight after
                ' its name is read, and the remaining attributes are skipped.
                SaveFileNTFS(bufRecFileNTFS, drvFul.MFT(pPartFul - 1).pMFT, pPartFul)
                Return ScanFullDiskNTFS
            End If

            'Step 3. Check File Head $40 Objectid
            Pointer_0x40 = Check0X40NTFS(a, Pointer_0x30)
            If Pointer_0x40 = -1 Then Return ScanFullDiskNTFS
            'The 0X40 can't be read, but in fact it does not exist normally, i think its value maybe has no matter.

            'Step 4. Check File Head $50 securityid
            Pointer_0x50 = Check0X50NTFS(a, Pointer_0x40)
            If Pointer_0x50 = -1 Then
                'The 0X50 data can't be read, drop it
                Return ScanFullDiskNTFS
            End If

            'Skip 5th to 7th record
            'Step 5. Check File Head $80 data
            'This step will find the both 0x80 and 0xA0 attributes
            Pointer_0x80 = Check0X80NTFS(a, bufRecFileNTFS.curFileRealSize, bufRecFileNTFS.curPointerRecord, Pointer_0x50, -1, -1, drvFul.MFT(pPartFul - 1).pMFT, pPartFul)
            ' Check0X80NTFS returns -1 when the data attribute cannot be read, which drops the
            ' record. A return of 0 means the record is saved as a file.
            If Pointer_0x80 = -1 Then
                'The 0X80 data can't be read, drop it
                Return ScanFullDiskNTFS
            End If

            If Pointer_0x80 = 0 Then
                SaveFileNTFS(bufRecFileNTFS, drvFul.MFT(pPartFul - 1).pMFT, pPartFul)
                Return ScanFullDiskNTFS
            End If

            'FileName is nothing so let it go
            If Not bufRecFileNTFS.curFileName Is Nothing Then
                ' Only folder records that have a name reach SaveFolderNTFS. Every path here ends
                ' with the MFT value whatever the save returns.
                If bufRecFileNTFS.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_DIR Or bufRecFileNTFS.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_DIR Then
                    If SaveFolderNTFS(bufRecFileNTFS, pPartFul) <> -1 Then
                        Return ScanFullDiskNTFS
                    End If
                End If
            End If
            ScanFullDiskNTFS = MFT_TYPE.MFT

        Catch ex As Exception
            ' An exception keeps the value already assigned, so after the header check the caller
            ' still skips the record.
            ErrInfo &= "modScanDisk<ScanFullDiskNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Handles a file record 0. It confirms the name is $MFT and reads the first data run, then
    ''' steps forward on disk to the next record, which sets the record size. It reads the volume
    ''' name from record 3 and checks whether record 4 exists: if not, this copy is treated as
    ''' $MFTMirr, otherwise as $MFT. The run is attached to a matching partition or to a newly
    ''' appended one. Returns MFT_NONE when it rejects the record or finds a duplicate.
    ''' </summary>
    Private Function ExtractMFT(ByRef a() As Byte, ByVal fileSectorsNum As Long, ByVal BFRN As BLK_FILE_REC_NTFS) As MFT_TYPE
        'Return value:
        'MFT_NONE - It is not a right MFT
        'MFT - It is a NTFS $MFT
        'MFTMirr - It is a NTFS $MFTMirr

        Dim b() As Byte
        Dim bFound, bPartFound As Boolean
        Dim dataRunMFT, dataRunMFTMirr As DATA_RUN_LARGE_INDEX_NTFS
        Dim Pointer_0x10, Pointer_0x30, Pointer_0x80 As Integer
        Dim i, j As Integer
        Dim relMFTSectorNum As Long
        Dim relMFTMirrSectorNum As Long
        Dim nextSectorNum As Long
        Dim sectorsPerRecord As Integer
        Dim ptrSectorBuffer As IntPtr
        Dim pinnedSectorBuffer As GCHandle
        Dim nCheckedSectors As Integer
        Dim VolumeName As String

        ExtractMFT = MFT_TYPE.MFT_NONE

        Try
            dataRunMFTMirr = New DATA_RUN_LARGE_INDEX_NTFS
            dataRunMFT = New DATA_RUN_LARGE_INDEX_NTFS
            bFound = False
            bPartFound = False

            ' Only the first sector of the record is copied out. The name and data attributes must
            ' be read from within it.
            ReDim b(drvFul.bytesPerSector - 1)
            pinnedSectorBuffer = GCHandle.Alloc(b, GCHandleType.Pinned)
            ptrSectorBuffer = pinnedSectorBuffer.AddrOfPinnedObject()
            Marshal.Copy(a, BFRN.curPointerRecord, ptrSectorBuffer, drvFul.bytesPerSector)
            If pinnedSectorBuffer.IsAllocated = True Then pinnedSectorBuffer.Free()
            ptrSectorBuffer = Nothing
            pinnedSectorBuffer = Nothing

            'Check File Head $10
            i = b(&H14)                                 'Only need 8 bits(byte)
            ' i is the first-attribute offset from header byte 0x14. The 0x10 and 0x30 checks
            ' chain from it, and Check0X30NTFS fills BFRN's name.
            Pointer_0x10 = Check0X10NTFS(b, i, BFRN.curModifiedTime)
            If Pointer_0x10 = -1 Then
                'The 0X10 data can't be read, drop it
                Return ExtractMFT
            End If

            'Check File Head $30 Name
            Pointer_0x30 = Check0X30NTFS(b, Pointer_0x10, BFRN)
            If Pointer_0x30 = -1 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading 0X30 type" & vbCrLf
                Return ExtractMFT
            End If

            'The file is a $MFT record
            If BFRN.curFileName <> "$MFT" Then
                Return ExtractMFT
            End If
            ' A five-byte little-endian value from header bytes 8 to 12. It is stored as
            ' markingMFT and compared with a partition's first marking to tie copies together.
            ' Example: bytes 01 02 00 00 00 give 1 + 2 × 256 = 513.
            relMFTSectorNum = CLng(b(8)) + CLng(b(9)) * 256 + CLng(b(10)) * 65536 + CLng(b(11)) * 16777216 + CLng(b(12)) * 4294967296

            ' The attribute after the name must be the data attribute: type 0x80 as a four-byte
            ' little-endian value.
            If b(Pointer_0x30) <> &H80 Or b(Pointer_0x30 + 1) <> 0 Or b(Pointer_0x30 + 2) <> 0 Or b(Pointer_0x30 + 3) <> 0 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading 0X80 type" & vbCrLf
                Return ExtractMFT
            End If
            ' Byte 32 of a non-resident attribute header is the offset of its data runs, so this
            ' points at the run list.
            Pointer_0x80 = Pointer_0x30 + b(Pointer_0x30 + 32)
            relMFTMirrSectorNum = CLng(b(Pointer_0x30 + 48)) + CLng(b(Pointer_0x30 + 48 + 1)) * 256 + CLng(b(Pointer_0x30 + 48 + 2)) * 65536 + CLng(b(Pointer_0x30 + 48 + 3)) * 16777216

            'Get Data Run to Calculate the $MFT size
            If GetDataRunLargeIndexNTFS(-1, Pointer_0x80, b, dataRunMFT) = -1 Then
                ' The first run, dataRun(0), is later multiplied by sectors per cluster to give
                ' the MFT's sector offset inside its partition. A parse failure rejects the
                ' record.
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                Return ExtractMFT
            End If

            'Get $MFT Mirror
            'Warning: $MFTMirr may not be at the beginning of file data. We may start from the second record to find the $MFTMirr
            'Notice: For hard disk, the sector number may be over 2147483648, cause overflow - Integer limit value from -2147483648 to 2147483648.
            '        We can fix this problem by using Long data type.

            nextSectorNum = fileSectorsNum
            ' Steps one sector at a time from record 0, reading directly from disk, until the next
            ' record header appears. The steps taken equal the record size in sectors. The search
            ' gives up after 512 sectors.
            Do
                nextSectorNum += 1
                nCheckedSectors += 1
                If FxSetFilePointer(hDisk, nextSectorNum * drvFul.bytesPerSector, 0) = False Then
                    ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    Return ExtractMFT
                End If
                If ReadFile(hDisk, b, drvFul.bytesPerSector, 0, 0) = 0 Then
                    ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading sector data" & vbCrLf
                    Return ExtractMFT
                End If
                'notice: Expanded MFT regions may have a risk to cross two buffers.
                'so, i may add a function for dealing with this unusual condition.
                'Actually, $MFTMirr is at the record number 1 in logic.
                If CheckFileRecordNTFS(b, BFRN.curFileRecordNumber, 0) = -1 Then
                    If nCheckedSectors > 512 Then
                        Return ExtractMFT
                    End If
                Else
                    Exit Do
                End If
            Loop

            'Find $MFTMirr
            'Step 1. Check File Head $10
            i = b(&H14)                                 'Only need 8 bits(byte)
            ' The record found, normally record 1, is parsed the same way, and its name overwrites
            ' BFRN's.
            Pointer_0x10 = Check0X10NTFS(b, i, BFRN.curModifiedTime)
            If Pointer_0x10 = -1 Then
                'The 0X10 data can't be read, drop it
                Return ExtractMFT
            End If

            'Step 2. Check File Head $30 Name
            Pointer_0x30 = Check0X30NTFS(b, Pointer_0x10, BFRN)
            If Pointer_0x30 = -1 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading 0X30 type" & vbCrLf
                Return ExtractMFT
            End If

            'The file is a $MFTMirr record
            If BFRN.curFileName <> "$MFTMirr" And BFRN.curFileRecordNumber = 1 Then
                ' Only a record numbered 1 with a name other than $MFTMirr is refused; a record
                ' with any other number passes.
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Not MFTMirr" & vbCrLf
                Return ExtractMFT
            End If
            'Actually, the MFTMirr should be record in preceding MFT record.

            'Check File Head $80 data
            If b(Pointer_0x30) <> &H80 Or b(Pointer_0x30 + 1) <> 0 Or b(Pointer_0x30 + 2) <> 0 Or b(Pointer_0x30 + 3) <> 0 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading 0X80 type" & vbCrLf
                Return ExtractMFT
            End If
            ' The data run of this second record fills dataRunMFTMirr. The mirror branch below
            ' uses its first run.
            Pointer_0x80 = Pointer_0x30 + b(Pointer_0x30 + 32)
            relMFTMirrSectorNum = CLng(b(Pointer_0x30 + 48)) + CLng(b(Pointer_0x30 + 48 + 1)) * 256 + CLng(b(Pointer_0x30 + 48 + 2)) * 65536 + CLng(b(Pointer_0x30 + 48 + 3)) * 16777216
            'Get Data Run to Calculate the $MFT size
            If GetDataRunLargeIndexNTFS(-1, Pointer_0x80, b, dataRunMFTMirr) = -1 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                Return ExtractMFT
            End If

            ' Record size in sectors. Example: record 0 at 1,000,000 and the next header at
            ' 1,000,002 give 2.
            sectorsPerRecord = CInt(nextSectorNum - fileSectorsNum)
            ' Moves from record 1 to record 3, which holds the volume name. Example: 1,000,002 + 4
            ' = 1,000,006.
            nextSectorNum += 2 * sectorsPerRecord
            VolumeName = GetVolumeName(nextSectorNum, DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS)
            If VolumeName.Length = 0 Then
                'I don't think it'll occur
                Return ExtractMFT
            End If

            ' Record 4 lies at record 0 + 4 × record size, for example 1,000,008. A mirror copy
            ' holds only the first four records, so a missing header there marks this copy as the
            ' mirror.
            nextSectorNum = fileSectorsNum + 4 * sectorsPerRecord
            If FxSetFilePointer(hDisk, nextSectorNum * drvFul.bytesPerSector, 0) = False Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                Return ExtractMFT
            End If
            If ReadFile(hDisk, b, drvFul.bytesPerSector, 0, 0) = 0 Then
                ErrInfo &= "modScanDisk<ExtractMFT>: " & "Some errors have been occured while reading sector data" & vbCrLf
                Return ExtractMFT
            End If
            'notice: Expanded MFT regions may have a risk to cross two buffers.
            'so, i may add a function for dealing with this unusual condition.
            'Actually, $MFTMirr is at the record number 1 in logic.
            If CheckFileRecordNTFS(b, BFRN.curFileRecordNumber, 0) = -1 Then
                'The first sector is not contained file record value
                'There are two possibility, one is expanded MFT or other record errors
                '1. right MFT
                For j = tPartFul - 1 To 0 Step -1
                    ' Mirror case, first search: the newest NTFS partition whose start (from the
                    ' boot sector or from the boot record plus offset) plus the first run ×
                    ' sectors per cluster equals this sector.
                    If (drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS) AndAlso ((fileSectorsNum = drvFul.DBR(j).absoluteSectorsNum + dataRunMFTMirr.dataRun(0) * drvFul.DBR(j).sectorsPerCluster) Or _
                        (fileSectorsNum = drvFul.MBR(j).absoluteSectorsNum + drvFul.MBR(j).logicalStartSectors + dataRunMFTMirr.dataRun(0) * drvFul.DBR(j).sectorsPerCluster)) Then
                        bPartFound = True
                        Exit For
                    End If
                Next
                '2. $MFTMirr
                If bPartFound = False Then
                    'condition - check expanded MFT and in the same partition
                    For j = tPartFul - 1 To 0 Step -1
                        ' Second search: a partition whose first marking equals this one and that
                        ' already holds a mirror run. This is a repeat sighting, so MFT_NONE is
                        ' returned without adding anything.
                        If drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS AndAlso drvFul.MFT(j).pMFT > 0 AndAlso (drvFul.MFT(j).markingMFT(0) = relMFTSectorNum) Then
                            'steps for expanding MFT-Check the same partition
                            For i = 0 To drvFul.MFT(j).pMFT - 1
                                If drvFul.MFT(j).typeMFT(i) = MFT_TYPE.MFTMirr Then
                                    Return ExtractMFT
                                End If
                            Next
                        End If
                    Next
                End If
                '3. Let it go
                If bPartFound = False Then
                    For j = tPartFul - 1 To 0 Step -1
                        ' Last resort: the newest NTFS partition whose boot record is intact, or
                        ' whose boot sector is intact while it has no runs yet. And binds tighter
                        ' than Or here.
                        If drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS AndAlso (drvFul.MBR(j).bIntegrity Or drvFul.DBR(j).bIntegrity And drvFul.MFT(j).pMFT = 0) Then
                            bPartFound = True
                            Exit For
                        End If
                    Next
                End If
                If bPartFound = True Then
                    'steps for insert information
                    If drvFul.dskVolume(j) = lanWMI(0) And VolumeName.Length > 0 Then drvFul.dskVolume(j) = VolumeName
                    drvFul.DBR(j).sectorsPerFileRecord = sectorsPerRecord
                    ' All six run arrays, markingMFT included, grow together, and the new run
                    ' starts at record 0. pPartFul switches to this partition so the records that
                    ' follow are charged to it.
                    drvFul.MFT(j).pMFT += 1
                    ReDim Preserve drvFul.MFT(j).cluMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).sectorsMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).startRecNumMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).lenRecNumMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).typeMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).markingMFT(drvFul.MFT(j).pMFT - 1)
                    drvFul.MFT(j).cluMFT(drvFul.MFT(j).pMFT - 1) = dataRunMFTMirr.dataRun(0) * drvFul.DBR(j).sectorsPerCluster
                    drvFul.MFT(j).sectorsMFT(drvFul.MFT(j).pMFT - 1) = fileSectorsNum
                    drvFul.MFT(j).startRecNumMFT(drvFul.MFT(j).pMFT - 1) = 0
                    drvFul.MFT(j).typeMFT(drvFul.MFT(j).pMFT - 1) = MFT_TYPE.MFTMirr
                    drvFul.MFT(j).markingMFT(drvFul.MFT(j).pMFT - 1) = relMFTSectorNum
                    pPartFul = j + 1
                    bFound = True
                End If
                ' Set even when no partition matched. In that case the append below uses it to
                ' choose the mirror's data run.
                ExtractMFT = MFT_TYPE.MFTMirr
            Else
                '1. right MFT
                For j = tPartFul - 1 To 0 Step -1
                    ' Same three searches as the mirror case but with the $MFT data run, so a real
                    ' $MFT is matched to its partition by its own first cluster.
                    If (drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS) AndAlso ((fileSectorsNum = drvFul.DBR(j).absoluteSectorsNum + dataRunMFT.dataRun(0) * drvFul.DBR(j).sectorsPerCluster) Or _
                        (fileSectorsNum = drvFul.MBR(j).absoluteSectorsNum + drvFul.MBR(j).logicalStartSectors + dataRunMFT.dataRun(0) * drvFul.DBR(j).sectorsPerCluster)) Then
                        bPartFound = True
                        Exit For
                    End If
                Next
                '2. $MFTMirr
                If bPartFound = False Then
                    'condition - check expanded MFT and in the same partition
                    For j = tPartFul - 1 To 0 Step -1
                        If drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS AndAlso drvFul.MFT(j).pMFT > 0 AndAlso (drvFul.MFT(j).markingMFT(0) = relMFTSectorNum) Then
                            'steps for expanding MFT-Check the same partition
                            For i = 0 To drvFul.MFT(j).pMFT - 1
                                ' A matching partition that already has an $MFT run means a repeat
                                ' sighting, and MFT_NONE is returned.
                                If drvFul.MFT(j).typeMFT(i) = MFT_TYPE.MFT Then
                                    Return ExtractMFT
                                End If
                            Next
                        End If
                    Next
                End If
                '3. Let it go
                If bPartFound = False Then
                    For j = tPartFul - 1 To 0 Step -1
                        If drvFul.MBR(j).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS AndAlso (drvFul.MBR(j).bIntegrity Or drvFul.DBR(j).bIntegrity And drvFul.MFT(j).pMFT = 0) Then
                            bPartFound = True
                            Exit For
                        End If
                    Next
                End If
                ' Same filling as the mirror case, with the run typed MFT.
                If bPartFound = True Then
                    'steps for insert information
                    If drvFul.dskVolume(j) = lanWMI(0) And VolumeName.Length > 0 Then drvFul.dskVolume(j) = VolumeName
                    drvFul.DBR(j).sectorsPerFileRecord = sectorsPerRecord
                    drvFul.MFT(j).pMFT += 1
                    ReDim Preserve drvFul.MFT(j).cluMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).sectorsMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).startRecNumMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).lenRecNumMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).typeMFT(drvFul.MFT(j).pMFT - 1)
                    ReDim Preserve drvFul.MFT(j).markingMFT(drvFul.MFT(j).pMFT - 1)
                    drvFul.MFT(j).cluMFT(drvFul.MFT(j).pMFT - 1) = dataRunMFT.dataRun(0) * drvFul.DBR(j).sectorsPerCluster
                    drvFul.MFT(j).sectorsMFT(drvFul.MFT(j).pMFT - 1) = fileSectorsNum
                    drvFul.MFT(j).startRecNumMFT(drvFul.MFT(j).pMFT - 1) = 0
                    drvFul.MFT(j).typeMFT(drvFul.MFT(j).pMFT - 1) = MFT_TYPE.MFT
                    drvFul.MFT(j).markingMFT(drvFul.MFT(j).pMFT - 1) = relMFTSectorNum
                    pPartFul = j + 1
                    bFound = True
                End If
                ExtractMFT = MFT_TYPE.MFT
            End If

            ' No partition claimed this copy, so a new NTFS partition is appended with the name
            ' and record size found here.
            If bFound = False Then
                'Adding the $MFT and $MFTMirr information in the next record
                tPartFul += 1
                pPartFul = tPartFul
                ReDim Preserve drvFul.dskVolume(pPartFul - 1)   'Add one element
                ReDim Preserve drvFul.MBR(pPartFul - 1)
                ReDim Preserve drvFul.DBR(pPartFul - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1)
                ReDim Preserve drvFul.TABLE(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileNTFS(pPartFul - 1)
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1)

                drvFul.MBR(pPartFul - 1).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS
                drvFul.DBR(pPartFul - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS
                drvFul.dskVolume(pPartFul - 1) = VolumeName
                drvFul.DBR(pPartFul - 1).sectorsPerFileRecord = sectorsPerRecord
                drvFul.MFT(pPartFul - 1).pMFT += 1
                ReDim Preserve drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1).lenRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                ReDim Preserve drvFul.MFT(pPartFul - 1).markingMFT(drvFul.MFT(pPartFul - 1).pMFT - 1)
                drvFul.MFT(pPartFul - 1).sectorsMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = fileSectorsNum
                drvFul.MFT(pPartFul - 1).startRecNumMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = 0
                ' The new boot sector entry has no cluster size yet, so cluMFT comes out 0 here,
                ' and finishScanNTFS fills zero offsets later.
                If ExtractMFT = MFT_TYPE.MFTMirr Then
                    'MFT Mirror
                    drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = dataRunMFTMirr.dataRun(0) * (drvFul.DBR(pPartFul - 1).sectorsPerCluster)
                    drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = MFT_TYPE.MFTMirr
                Else
                    'MFT
                    drvFul.MFT(pPartFul - 1).cluMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = dataRunMFT.dataRun(0) * (drvFul.DBR(pPartFul - 1).sectorsPerCluster)
                    drvFul.MFT(pPartFul - 1).typeMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = MFT_TYPE.MFT
                End If
                drvFul.MFT(pPartFul - 1).markingMFT(drvFul.MFT(pPartFul - 1).pMFT - 1) = relMFTSectorNum
            End If

        Catch ex As Exception
            ' An exception returns whatever value was already assigned, possibly after a partition
            ' or run was added.
            ErrInfo &= "modScanDisk<ExtractMFT>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Reads the volume label at fileSectorsNum. For NTFS it expects a one-sector file record with
    ''' a 0x60 attribute right after the 0x50 one. For FAT32 it reads one cluster of folder entries
    ''' of the current partition pPartFul. Returns the lanWMI(0) placeholder whenever a step fails
    ''' or the text is rejected.
    ''' </summary>
    Public Function GetVolumeName(ByVal fileSectorsNum As Long, ByVal partitionType As DBR_FILE_SYSTEM_FLAGS) As String
        'Get $Volume file for NTFS, and modify partition name for FAT32
        Dim bHaveContent As Boolean
        Dim cPointer As Integer
        Dim nNext As Integer

        GetVolumeName = lanWMI(0)

        Try
            If partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                Dim bVolume(drvFul.bytesPerSector - 1) As Byte
                Dim bufBFRN As New BLK_FILE_REC_NTFS
                Dim Pointer_0x10, Pointer_0x30, Pointer_0x40, Pointer_0x50 As Integer
                Dim ptrSectorBuffer As IntPtr
                Dim pinnedSectorBuffer As GCHandle
                Dim nLen As Integer
                Dim wcsBuffer() As Byte

                'Calculate the relative sectors between $Volume file and $MFT file for directly read
                If FxSetFilePointer(hDisk, fileSectorsNum * drvFul.bytesPerSector, 0) = False Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    Exit Function
                End If
                If ReadFile(hDisk, bVolume, drvFul.bytesPerSector, 0, 0) = 0 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading sector data" & vbCrLf
                    Exit Function
                End If
                ' When bShowLog is set, the raw sector is logged as read, before any parsing.
                If bShowLog = True Then                                                                                                                     'Just save log, and do not deal with any data here
                    ErrInfo &= vbCrLf & "modScanDisk<GetVolumeName>: " & "$Volume Sector Number = " & fileSectorsNum & vbCrLf
                    SaveToLogWithData(bVolume, pDrvFast - 1)
                End If

                'Find the volume label in the $Volume file
                bufBFRN = New BLK_FILE_REC_NTFS
                If CheckFileRecordNTFS(bVolume, bufBFRN.curFileRecordNumber, 0) = -1 Then
                    Exit Function
                End If
                bufBFRN.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(bVolume, 0)
                If bufBFRN.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Invalid file or folder flag" & vbCrLf
                    Exit Function
                End If

                'Step 1. Check File Head $10
                Pointer_0x10 = bVolume(20)
                ' The 0x10 attribute starts at the offset in header byte 20 (0x14). The attribute
                ' checks then chain exactly as in ScanFullDiskNTFS.
                Pointer_0x10 = Check0X10NTFS(bVolume, Pointer_0x10, bufBFRN.curModifiedTime)
                If Pointer_0x10 = -1 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading 0X10 type" & vbCrLf
                    Exit Function
                End If

                'Step 2. Check File Head $30 Name
                Pointer_0x30 = Check0X30NTFS(bVolume, Pointer_0x10, bufBFRN)
                If Pointer_0x30 = -1 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading 0X30 type" & vbCrLf
                    Exit Function
                End If

                'Step 3. Check File Head $40 Objectid
                Pointer_0x40 = Check0X40NTFS(bVolume, Pointer_0x30)
                If Pointer_0x40 = -1 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading 0X40 type" & vbCrLf
                    Exit Function
                End If
                'The 0X40 can't be read, but in fact it does not exist normally, i think its value maybe has no matter.

                'Step 4. Check File Head $50 securityid
                Pointer_0x50 = Check0X50NTFS(bVolume, Pointer_0x40)
                If Pointer_0x50 = -1 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading 0X50 type" & vbCrLf
                    Exit Function
                End If
                'Check File Head $60
                If bVolume(Pointer_0x50) <> &H60 Or bVolume(Pointer_0x50 + 1) <> 0 Or bVolume(Pointer_0x50 + 2) <> 0 Or bVolume(Pointer_0x50 + 3) <> 0 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading 0X60 type" & vbCrLf
                    Exit Function
                End If

                ' Byte 16 of the 0x60 attribute is the low byte of its value length, and the text
                ' is taken from a fixed offset of 24. Example: a five-character label gives nLen
                ' 10. A length of 0 returns the placeholder.
                nLen = bVolume(Pointer_0x50 + 16)
                If nLen <= 0 Then GoTo Default_Exit

                cPointer = Pointer_0x50 + 24
                ' Visits every two-byte unit: nLen 10 gives units 0 to 4. For each unit whose
                ' first byte is 0, the second byte must be at least 0x21, outside 0xA9 to 0xDF and
                ' at most 0xF0, or the placeholder is returned.
                For nNext = 0 To (nLen - 2) \ 2
                    If bVolume(cPointer + nNext * 2) = 0 Then
                        'only filter out number, chinese character and english alphbat at the end of filename(^_^)
                        If (bVolume(cPointer + nNext * 2 + 1) < &H21) Or (bVolume(cPointer + nNext * 2 + 1) > &HA8 And bVolume(cPointer + nNext * 2 + 1) < &HE0) Or (bVolume(cPointer + nNext * 2 + 1) > &HF0) Then
                            GetVolumeName = lanWMI(0)
                            Exit Function
                        End If
                    End If
                Next

                ReDim wcsBuffer(nLen - 1)
                pinnedSectorBuffer = GCHandle.Alloc(wcsBuffer, GCHandleType.Pinned)
                ptrSectorBuffer = pinnedSectorBuffer.AddrOfPinnedObject()
                Marshal.Copy(bVolume, cPointer, ptrSectorBuffer, nLen)
                If pinnedSectorBuffer.IsAllocated = True Then pinnedSectorBuffer.Free()
                ptrSectorBuffer = Nothing
                pinnedSectorBuffer = Nothing

                ' The bytes are decoded as UTF-16 little-endian text.
                GetVolumeName = System.Text.Encoding.Unicode.GetString(wcsBuffer)
                Exit Function
            ElseIf partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                Dim nDirectorySizeFAT32 As Integer
                Dim currentDirectorySectorsFAT32() As Byte
                Dim nNextDirectorySectorsFAT32 As Integer
                Dim nLongFileName As Integer
                Dim stringFile As String

                ' One cluster of the partition pPartFul is read, so pPartFul must point at the
                ' partition whose label is wanted. Example: 8 sectors × 512 bytes = 4096.
                nDirectorySizeFAT32 = drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector
                ReDim currentDirectorySectorsFAT32(nDirectorySizeFAT32 - 1)
                'Calculate the relative sectors between $Volume file and $MFT file for directly read
                If FxSetFilePointer(hDisk, fileSectorsNum * drvFul.bytesPerSector, 0) = False Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    Exit Function
                End If
                If ReadFile(hDisk, currentDirectorySectorsFAT32, nDirectorySizeFAT32, 0, 0) = 0 Then
                    ErrInfo &= "modScanDisk<GetVolumeName>: " & "Some errors have been occured while reading sector data" & vbCrLf
                    Exit Function
                End If
                If bShowLog = True Then                                                                                                                     'Just save log, and do not deal with any data here
                    ErrInfo &= vbCrLf & "modScanDisk<GetVolumeName>: " & "$Volume Sector Number = " & fileSectorsNum & vbCrLf
                    SaveToLogWithData(currentDirectorySectorsFAT32, pDrvFast - 1)
                End If
                ' A first byte of 0 marks an empty folder, so the placeholder is returned.
                If currentDirectorySectorsFAT32(0) = 0 Then Exit Function

                stringFile = ""
                ' Walks 32-byte entries until one starts with 0. cPointer starts at 0 and indexes
                ' inside the current entry; the attribute byte is at entry offset 11.
                Do While currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) <> 0
                    nLongFileName = 0
                    ' For a long-name entry, the low nibble of its first byte is taken as the
                    ' count of long-name entries, and that many plus one short entry are skipped.
                    ' Example: 0x42 skips 96 bytes.
                    If currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer + 8 + 3) = &HF Then        'If the current folder is a LFN folder then get it.
                        nLongFileName = currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) And &HF
                        nNextDirectorySectorsFAT32 += (nLongFileName + 1) * 32
                    ElseIf currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer + 8 + 3) = 8 Then     'If the current folder is a short named folder then get it.
                        ' An entry with attribute exactly 8 is the volume label, unless its first
                        ' byte is 0xE5 or 0x05. Such entries and all other entry types move on 32
                        ' bytes.
                        If currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) <> &HE5 And currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) <> 5 Then
                            bHaveContent = True
                            Do
                                ' Builds the label byte by byte. A byte above 127 starts a
                                ' two-byte character taken as high × 256 + low. A space sets
                                ' cPointer to 11, which ends the name, as does reaching offset 11.
                                If currentDirectorySectorsFAT32(cPointer + nNextDirectorySectorsFAT32) > 127 Then   'widechar stream
                                    stringFile &= Chr(256 * currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) + currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer + 1))
                                    cPointer += 2
                                ElseIf currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) <> &H20 Then
                                    If currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) < &H21 Or (currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) > &HA8 And currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) < &HE0) _
                                            Or currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer) > &HF0 Then
                                        GetVolumeName = lanWMI(0)
                                        Exit Function
                                    End If

                                    stringFile &= Chr(currentDirectorySectorsFAT32(nNextDirectorySectorsFAT32 + cPointer))
                                    cPointer += 1
                                Else
                                    cPointer = 11
                                End If

                            Loop While cPointer <> 11
                            Exit Do
                        Else
                            nNextDirectorySectorsFAT32 += 32
                        End If
                    Else
                        nNextDirectorySectorsFAT32 += 32
                    End If

                Loop

                ' Returns the placeholder when no label entry was found before the end marker.
                If bHaveContent = False Then Exit Function

                GetVolumeName = stringFile
                Exit Function
            End If

Default_Exit:
        Catch ex As Exception
            ErrInfo &= "modScanDisk<GetVolumeName>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Chooses a file-type category from the extension of the recovered name and passes it, with
    ''' the extension, to CreateNode, which builds the shared myFileType tree. The extension is the
    ''' text after the last dot, upper-cased. Example: "report.final.docx" gives DOCX and category
    ''' lanFAT32(3).
    ''' </summary>
    Public Sub CreateNodeNTFS(ByVal recFile As REC_FILE_NTFS, ByVal imgIdx As ImageIndex, ByVal pPart As Integer)
        Dim i As Integer = InStrRev(recFile.fNameFileRec, ".")
        Dim extension As String = ""
        Dim lan As String

        If i <> 0 Then extension = Mid(recFile.fNameFileRec, i + 1).ToUpper()

        ' The first matching Case wins. EPS is listed twice and SCR twice, so EPS goes to
        ' lanFAT32(3) and SCR to lanFAT32(7).
        Select Case extension
            Case "3DA", "3TF", "3WS", "BAS", "C", "CAL", "CLS", "CPP", "CTL", "DAT", "DOC", "DOCX", "DOT", "EPS", "FMT", "FRM", _
            "FRX", "H", "JOB", "KEY", "LOG", "PDF", "PLIST", "POTX", "PPT", "PPTX", "PUB", "RESX", "RTF", "SCC", "SIG", _
            "SLN", "SUO", "TXT", "VBP", "VBW", "WK4", "WPD", "XLS", "XLSX"
                lan = lanFAT32(3)
            Case "AAC", "AM", "M4A", "MID", "MIDI", "MP3", "RAM", "WAV", "WMA"
                lan = lanFAT32(4)
            Case "BTR", "CAP", "DB", "DBF", "EDB", "LDF", "MDB", "MDF", "RLL"
                lan = lanFAT32(5)
            Case "DBX", "MSG", "WAB"
                lan = lanFAT32(6)
            Case "ANI", "ART", "BMP", "CGM", "CUR", "DCF", "EMF", "EPS", "GIF", "ICO", "IMG", "INX", _
            "JP2", "JPEG", "JPG", "MB", "MSP", "OBJ", "PCX", "PNG", "PSD", "SCR", "SHP", "SRF", _
            "STP", "SVG", "TGA", "TIF", "TIFF", "WMF", "WPG"
                lan = lanFAT32(7)
            Case "ASPX", "ELM", "HTM", "HTML", "IQY", "JSP", "MHT", "PHP", "RDB", "XML"
                lan = lanFAT32(8)
            Case "3GP", "AVI", "CPI", "DRV-MS", "F4V", "FLV", "M4V", "MOD", "MOV", "MP4", "MPEG", "MPG", "RM", "RMVB", "SCM", "SCR", "SWF", "WMV", "WTV"
                lan = lanFAT32(9)
            Case "7Z", "CAB", "MSI", "PKG", "RAR", "SFX", "ZIP"
                lan = lanFAT32(12)
            ' A name without a dot uses lanFAT32(10) both as its category and as its second-level
            ' folder name.
            Case ""
                lan = lanFAT32(10)
                extension = lanFAT32(10)
            Case Else
                lan = lanFAT32(11)
        End Select

        Call CreateNode(recFile, imgIdx, pPart, myFileType, lan, extension.ToUpper)
    End Sub

    ''' <summary>
    ''' Places one recovered entry into a three-level tree. A category node keyed by RtText hangs
    ''' under RtNd, an extension node keyed "LN" plus NdText hangs under it, and the file itself is
    ''' a leaf. Both folder levels are found by linear search, so each call costs time in proportion
    ''' to the nodes already present.
    ''' </summary>
    Private Sub CreateNode(ByVal recFile As REC_FILE_NTFS, ByVal imgIdx As ImageIndex, ByVal pPart As Integer, _
        ByRef typeTree As FileType, ByVal RtText As String, ByVal NdText As String)
        'Error line while filtering out hidden file data or that is not $MFT file.
        Dim bFound As Boolean
        Dim j, k As Integer
        Dim rec As dynNode

        Try
            ' The category is matched by node key, which equals RtText because the node is created
            ' with RtText as both key and text.
            For j = 0 To typeTree.nSecNd - 1
                If typeTree.SecNd(j).SecRt.key = RtText Then
                    bFound = True
                    Exit For
                End If
            Next j
            ' A missing category is created checked and with the folder image, and counted in
            ' tFolderNum. j then points at it on both paths.
            If bFound = False Then
                typeTree.nSecNd += 1
                ReDim Preserve typeTree.SecNd(typeTree.nSecNd - 1)
                typeTree.SecNd(typeTree.nSecNd - 1).SecRt = typeTree.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, _
                    RtText, RtText)
                typeTree.SecNd(typeTree.nSecNd - 1).SecRt.dirMark = True
                typeTree.SecNd(typeTree.nSecNd - 1).SecRt.chkBoxChecked = True
                typeTree.SecNd(typeTree.nSecNd - 1).SecRt.imgIndex = ImageIndex.FolderOpenClosed
                typeTree.tFolderNum += 1
                j = typeTree.nSecNd - 1
            End If

            bFound = False
            ' Same find-or-create step for the extension folder inside the category. Its key
            ' carries the "LN" prefix.
            For k = 0 To typeTree.SecNd(j).nNd - 1
                If typeTree.SecNd(j).Nd(k).key = "LN" & NdText Then
                    bFound = True
                    Exit For
                End If
            Next k
            If bFound = False Then
                typeTree.SecNd(j).nNd += 1
                ReDim Preserve typeTree.SecNd(j).Nd(typeTree.SecNd(j).nNd - 1)
                typeTree.SecNd(j).Nd(typeTree.SecNd(j).nNd - 1) = typeTree.SecNd(j).SecRt.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, _
                    "LN" & NdText, NdText)
                typeTree.SecNd(j).Nd(typeTree.SecNd(j).nNd - 1).dirMark = True
                typeTree.SecNd(j).Nd(typeTree.SecNd(j).nNd - 1).chkBoxChecked = True
                typeTree.SecNd(j).Nd(typeTree.SecNd(j).nNd - 1).imgIndex = ImageIndex.FolderOpenClosed
                typeTree.tFolderNum += 1
                k = typeTree.SecNd(j).nNd - 1
            End If

            ' The leaf key is "LN" for lost files and "DN" for everything else, followed by
            ' nRecKey. Since nRecKey grows by one for each added file, every leaf key in the tree
            ' is distinct, for example LN0, DN1, LN2.
            If imgIdx = ImageIndex.LostFile Then
                rec = typeTree.SecNd(j).Nd(k).nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, _
                        "LN" & typeTree.nRecKey, recFile.fNameFileRec)
            Else

                rec = typeTree.SecNd(j).Nd(k).nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, _
                        "DN" & typeTree.nRecKey, recFile.fNameFileRec)
            End If
            rec.dirMark = False
            rec.chkBoxChecked = True
            ' Copies the size, modification time, record number, pMFT value, parent record number
            ' and partition onto the leaf, so the entry can be found again from the tree.
            rec.fileSize = recFile.fSize
            rec.mTime = recFile.fModifiedTime
            rec.fileRecNumNTFS = recFile.fRecNum
            rec.pMFT = recFile.pMFT
            rec.parRecNumNTFS = recFile.parRecNum
            rec.pPart = pPart
            rec.imgIndex = imgIdx
            ' tFileNum counts leaves and nRecKey supplies the next unique key. Both are
            ' incremented only after the leaf has been filled.
            typeTree.tFileNum += 1
            typeTree.nRecKey += 1

        Catch ex As Exception
            ErrInfo &= "modScanDisk<CreateNode>: " & ex.ToString & vbCrLf
        End Try
    End Sub


End Module
