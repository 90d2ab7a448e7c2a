' Reads NTFS and FAT32 metadata straight from the raw disk through the shared handle hDisk, using
' the geometry in DBR or in the per-drive drvFast tables. GetMFT parses one file record, repairs
' its fixup words and walks its attributes; for $MFT it turns the $DATA runs into the module-level
' MFT run table. GetVolume and ReadVolume find a volume label: from the $VOLUME_NAME attribute of
' record 3 on NTFS, or from the label entry in the root directory's first cluster on FAT32. Errors
' are appended to ErrInfo rather than thrown, and each seek must come right before its read
' because both share hDisk.
Imports System.Text

Module modMFT
    ''' <summary>
    ''' Run table shared with the rest of the program; only GetMFT fills it, and only when it is
    ''' called with bMFT True.
    ''' </summary>
    Public MFT As MFT_INFO
    ''' <summary>
    ''' Fixed NTFS record numbers: $MFT is record 0, $Volume record 3 and the root directory record
    ''' 5. ReadVolume multiplies VOLUME_RECORD_NUM by sectorsPerFileRecord to reach $Volume.
    ''' </summary>
    Public MFT_RECORD_NUM As Integer = 0
    Public VOLUME_RECORD_NUM As Integer = 3
    Public ROOT_RECORD_NUM_NTFS As Integer = 5
    Public ROOT_RECORD_NUM_FAT32 As Integer = 2

    ''' <summary>
    ''' Tag type for typeMFT entries; GetMFT never assigns them, so after ReDim they hold the
    ''' default 0, which is MFT.
    ''' </summary>
    Enum MFT_TYPE
        MFT_NONE = -1
        MFT = 0
        MFTMirr = 1
        MFTExpand = 2
    End Enum
    ''' <summary>
    ''' Parallel arrays indexed by data run, 0 to pMFT - 1, where pMFT is the run count; entry i of
    ''' each array describes the same run.
    ''' </summary>
    Structure MFT_INFO
        Dim pMFT As Integer
        Dim cluMFT() As Long                  'Clusters that contain records of $MFT and $MFTMirr
        Dim sectorsMFT() As Long              'Sectors that contain records of $MFT and $MFTMirr
        Dim startRecNumMFT() As Long          'Start record number in cluMFT and sectorsMFT
        Dim lenRecNumMFT() As Integer         'Length of records number in cluMFT and sectorsMFT
        Dim typeMFT() As MFT_TYPE             'Type of record in $MFT record
        Dim markingMFT() As Long              'Using marking array to control record number
        Dim bIntegrity As Boolean             'Check the integrity of $MFT record
        ''' <summary>
        ''' Drops every array and zeroes the count, so callers can tell an empty table by pMFT = 0.
        ''' </summary>
        Sub Initialize()
            pMFT = 0
            cluMFT = Nothing
            sectorsMFT = Nothing
            startRecNumMFT = Nothing
            lenRecNumMFT = Nothing
            typeMFT = Nothing
            markingMFT = Nothing
            bIntegrity = False
        End Sub
    End Structure

    ''' <summary>
    ''' Returns 0 when the record at sector fileSectorNumMFT is a valid $MFT (bMFT True) or $MFTMirr
    ''' (bMFT False) whose first run matches the boot sector; otherwise -1, with a reason in
    ''' ErrInfo.
    ''' </summary>
    Public Function GetMFT(ByVal fileSectorNumMFT As Long, ByVal bMFT As Boolean, ByVal pDrive As Integer) As Integer
        ' Every early Return and the Catch path leave this -1 in place, so only the final Return 0
        ' signals success.
        GetMFT = -1
        Try
            ' Runs on every call, so a $MFTMirr check also empties MFT; call with bMFT True last
            ' if the run table is needed afterwards.
            MFT.Initialize()
            ' Sector number times bytes per sector gives the byte offset; the ReadFile below reads
            ' from wherever this leaves hDisk.
            If FxSetFilePointer(hDisk, fileSectorNumMFT * DBR.BytesPerSector, 0) = False Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while setting file pointer" & vbCrLf
                Return GetMFT
            End If
            ' One file record, e.g. 2 sectors per record × 512 bytes = 1024 bytes, indexes 0 to
            ' 1023.
            Dim byteBufMFT(DBR.sectorsPerFileRecord * DBR.BytesPerSector - 1) As Byte       '$MFT length is equal to SectorsPerFileRecord * BytesPerSector
            If ReadFile(hDisk, byteBufMFT, DBR.sectorsPerFileRecord * DBR.BytesPerSector, 0, 0) = 0 Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading sector data" & vbCrLf
                Return GetMFT
            End If
            If bShowLog Then
                If bMFT Then
                    ErrInfo = ErrInfo & vbCrLf & "modMFT<GetMFT>: $MFT Sector Number = " & CStr(fileSectorNumMFT) & vbCrLf
                Else
                    ErrInfo = ErrInfo & vbCrLf & "modMFT<GetMFT>: $MFTMirr Sector Number = " & CStr(fileSectorNumMFT) & vbCrLf
                End If
                SaveToLogWithData(byteBufMFT, pDrive)
            End If
            Dim curBLK As BLK_FILE_REC_NTFS : Dim i As Integer
            curBLK.curPointerRecord = 0 : curBLK.curFileRecordNumber = 0
            ' Validates the record header. curFileRecordNumber and curPointerRecord are then used
            ' as the record's base for the attribute offsets below.
            If CheckFileRecordNTFS(byteBufMFT, curBLK.curFileRecordNumber, curBLK.curPointerRecord) = -1 Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: $MFT has become corrupted or $MFT not existed" & vbCrLf
                Return GetMFT
            End If
            curBLK.curFileRealSize = 0 : curBLK.curModifiedTime = "" : curBLK.curFound0X20 = False : curBLK.curFileName = ""
            curBLK.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(byteBufMFT, curBLK.curPointerRecord)
            If curBLK.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Invalid file or folder flag" & vbCrLf
                Return GetMFT
            End If
            Dim countFix0XAA As Integer
            ' Byte 6 holds the fixup entry count and byte 4 holds the offset of the fixup array.
            countFix0XAA = byteBufMFT(6)
            ' The count must be one sequence word plus one saved word per stride; with 1024 bytes
            ' and a 512-byte stride that is 1024 \ 512 + 1 = 3. On a mismatch this returns -1
            ' without writing to ErrInfo.
            If countFix0XAA <> (DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride + 1) Then
                Return GetMFT
            End If
            Dim byteTempFixHead() As Byte
            '  (word#1-1)    (word#2-1)
            ReDim byteTempFixHead(countFix0XAA * 2 - 1)
            ' Copies count × 2 bytes: the sequence word first, then the saved original words in
            ' stride order.
            For i = 0 To countFix0XAA * 2 - 1 Step 1
                byteTempFixHead(i) = byteBufMFT(byteBufMFT(4) + i)
            Next
            ' The last two bytes of each stride must still equal the sequence word; a mismatch
            ' means a torn or foreign record, so parsing stops before any bytes are changed.
            For i = 1 To DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride Step 1
                If (byteTempFixHead(0) <> byteBufMFT(ModifiedValueStride * i - 2)) Or (byteTempFixHead(1) <> byteBufMFT(ModifiedValueStride * i - 1)) Then
                    ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading modified values " & _
                                                         "in $MFT record" & vbCrLf
                    Return GetMFT
                End If
            Next
            ' Writes saved words back over the sequence number at stride ends before attributes
            ' are parsed. For a 1024-byte record this loop runs for i = 1 and 2.
            For i = 1 To DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride Step 1
                byteBufMFT(ModifiedValueStride * i - 2) = byteTempFixHead(2 * i)
                byteBufMFT(ModifiedValueStride * i - 1) = byteTempFixHead(2 * i + 1)
            Next

            Dim pHead0X10 As Integer, pHead0X30 As Integer, pHead0X80 As Integer
            ' The first-attribute offset is taken from a single byte at header offset 20 and added
            ' to curPointerRecord.
            pHead0X10 = byteBufMFT(curBLK.curPointerRecord + 20) + curBLK.curPointerRecord
            ' Each CheckXxNTFS call validates one attribute and returns the offset of the next, or
            ' -1; Check0X30NTFS also stores the file name in curBLK.
            pHead0X30 = Check0X10NTFS(byteBufMFT, pHead0X10, curBLK.curModifiedTime)
            If pHead0X30 = -1 Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading 0X10 type" & vbCrLf
                Return GetMFT
            End If
            pHead0X80 = Check0X30NTFS(byteBufMFT, pHead0X30, curBLK)
            If pHead0X80 = -1 Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading 0X30 type" & vbCrLf
                Return GetMFT
            End If
            ' The file name decides which system file this is, so a record read from the wrong
            ' sector is rejected even if its structure is valid.
            If bMFT Then
                If curBLK.curFileName <> "$MFT" Then
                    ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading $MFT" & vbCrLf
                    Return GetMFT
                End If
            Else
                If curBLK.curFileName <> "$MFTMirr" Then
                    ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading $MFTMirr" & vbCrLf
                    Return GetMFT
                End If
            End If
            ' The attribute following the file name must be type 0x80, stored little-endian as 80
            ' 00 00 00.
            If Not ((byteBufMFT(pHead0X80) = &H80) And (byteBufMFT(pHead0X80 + 1) = 0) And _
                    (byteBufMFT(pHead0X80 + 2) = 0) And (byteBufMFT(pHead0X80 + 3) = 0)) Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while reading 0X80 type" & vbCrLf
                Return GetMFT
            End If
            Dim pDataRunMFT As Integer, clusterStartMFT As Long
            ' The data-run list starts at the offset held in the single byte at +32 of the 0x80
            ' header.
            pDataRunMFT = pHead0X80 + byteBufMFT(pHead0X80 + 32)
            clusterStartMFT = CLng(byteBufMFT(pHead0X80 + 48)) + _
                              CLng(byteBufMFT(pHead0X80 + 48 + 1)) * 256 + _
                              CLng(byteBufMFT(pHead0X80 + 48 + 2)) * 65536 + _
                              CLng(byteBufMFT(pHead0X80 + 48 + 3)) * 16777216
            Dim curDatarun As DATA_RUN_LARGE_INDEX_NTFS
            ' Decodes the run list into curDatarun (run starts in dataRun, lengths in dataRunLen,
            ' count in nDataRun); -1 stops here.
            If GetDataRunLargeIndexNTFS(-1, pDataRunMFT, byteBufMFT, curDatarun) = -1 Then
                ErrInfo = ErrInfo & "modMFT<GetMFT>: Some errors have been occured while processing " & _
                                                     "GetDataRunLargeIndexNTFS" & vbCrLf
                Return GetMFT
            End If
            If bMFT Then
                ' The first run must start at the LCN the boot sector gives for $MFT, tying the
                ' record to this volume's DBR.
                If curDatarun.dataRun(0) <> DBR.startLcnMFT Then
                    ErrInfo = ErrInfo & "modMFT<GetMFT>: $MFT or DBR has become corrupted" & vbCrLf
                    Return GetMFT
                End If
                MFT.pMFT = curDatarun.nDataRun
                ' The arrays were set to Nothing by Initialize, so ReDim Preserve creates them
                ' with every element zero; startRecNumMFT(0) therefore stays 0. sectorsMFT,
                ' typeMFT and markingMFT are not filled here.
                ReDim Preserve MFT.cluMFT(MFT.pMFT - 1), MFT.sectorsMFT(MFT.pMFT - 1), MFT.startRecNumMFT(MFT.pMFT - 1), _
                               MFT.lenRecNumMFT(MFT.pMFT - 1), MFT.typeMFT(MFT.pMFT - 1), MFT.markingMFT(MFT.pMFT - 1)
                For i = 0 To MFT.pMFT - 1 Step 1
                    ' Stores the run's start multiplied by sectors per cluster, so the value is in
                    ' sectors despite the field's comment.
                    MFT.cluMFT(i) = curDatarun.dataRun(i) * DBR.sectorsPerCluster
                    ' Records per run: its sectors divided by the sectors per record. With 8
                    ' sectors per cluster and 2 per record, a 64-cluster run holds 256 records;
                    ' with 1 and 2, it holds 32.
                    MFT.lenRecNumMFT(i) = curDatarun.dataRunLen(i) * DBR.sectorsPerCluster \ DBR.sectorsPerFileRecord
                Next
                ' Each run's first record number is the previous start plus the previous length;
                ' run lengths 256 and 32 give starts 0, 256 and 288.
                For i = 1 To MFT.pMFT - 1 Step 1
                    MFT.startRecNumMFT(i) = CInt(MFT.startRecNumMFT(i - 1) + MFT.lenRecNumMFT(i - 1))
                Next
            Else
                ' For the mirror only the start LCN is checked; MFT stays empty from the
                ' Initialize above.
                If curDatarun.dataRun(0) <> DBR.mirrorStartLcnMFT Then
                    ErrInfo = ErrInfo & "modMFT<GetMFT>: $MFTMirr or DBR has become corrupted" & vbCrLf
                    Return GetMFT
                End If
            End If

            Return 0
        Catch exc As Exception
            ErrInfo = ErrInfo & "modMFT<GetMFT>: " & exc.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Sets VolumeName and returns 0, or returns -1 when the sector cannot be read, the record is
    ''' invalid or the label has a rejected byte; on NTFS fileSectorNumVolume is the $Volume record,
    ''' on FAT32 the start of the root directory.
    ''' </summary>
    Public Function GetVolume(ByRef VolumeName As String, _
                              ByVal partitionType As MBR_FILE_SYSTEM_FLAGS, _
                              ByVal fileSectorNumVolume As Long, _
                              ByVal pDrive As Integer) As Integer
        GetVolume = -1
        Try
            ' Any partitionType other than PARTITION_NTFS is parsed as FAT32.
            If partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                ' One file record is read, sized exactly as in GetMFT.
                Dim byteBufVolume(DBR.sectorsPerFileRecord * DBR.BytesPerSector - 1) As Byte       '$Volume length is equal to SectorsPerFileRecord * BytesPerSector
                If FxSetFilePointer(hDisk, fileSectorNumVolume * DBR.BytesPerSector, 0) = False Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while setting file pointer" & vbCrLf
                    Return GetVolume
                End If
                If ReadFile(hDisk, byteBufVolume, DBR.sectorsPerFileRecord * DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading sector data" & vbCrLf
                    Return GetVolume
                End If
                If bShowLog Then
                    ErrInfo = ErrInfo & vbCrLf & "modMFT<GetVolume>: $Volume Sector Number = " & CStr(fileSectorNumVolume) & vbCrLf
                    SaveToLogWithData(byteBufVolume, pDrive)
                End If
                Dim curBLK As BLK_FILE_REC_NTFS : Dim i As Integer
                curBLK.curPointerRecord = 0 : curBLK.curFileRecordNumber = 0
                If CheckFileRecordNTFS(byteBufVolume, curBLK.curFileRecordNumber, curBLK.curPointerRecord) = -1 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: $Volume has become corrupted or $Volume not existed" & vbCrLf
                    Return GetVolume
                End If
                curBLK.curFileRealSize = 0 : curBLK.curModifiedTime = "" : curBLK.curFound0X20 = False : curBLK.curFileName = ""
                curBLK.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(byteBufVolume, curBLK.curPointerRecord)
                If curBLK.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Invalid file or folder flag" & vbCrLf
                    Return GetVolume
                End If
                Dim countFix0XAA As Integer
                ' Same fixup check and repair as in GetMFT: byte 6 is the count, byte 4 the array
                ' offset, and the sequence word sits at the end of each stride.
                countFix0XAA = byteBufVolume(6)
                If countFix0XAA <> (DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride + 1) Then
                    Return GetVolume
                End If
                Dim byteTempFixHead() As Byte
                '  (word#1-1)    (word#2-1)
                ReDim byteTempFixHead(countFix0XAA * 2 - 1)
                For i = 0 To countFix0XAA * 2 - 1 Step 1
                    byteTempFixHead(i) = byteBufVolume(byteBufVolume(4) + i)
                Next
                For i = 1 To DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride Step 1
                    If (byteTempFixHead(0) <> byteBufVolume(ModifiedValueStride * i - 2)) Or (byteTempFixHead(1) <> byteBufVolume(ModifiedValueStride * i - 1)) Then
                        ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading modified values " & _
                                                             "in $Volume" & vbCrLf
                        Return GetVolume
                    End If
                Next
                For i = 1 To DBR.BytesPerSector * DBR.sectorsPerFileRecord \ ModifiedValueStride Step 1
                    byteBufVolume(ModifiedValueStride * i - 2) = byteTempFixHead(2 * i)
                    byteBufVolume(ModifiedValueStride * i - 1) = byteTempFixHead(2 * i + 1)
                Next
                Dim pHead0X10 As Integer, pHead0X30 As Integer, pHead0X40 As Integer, _
                    pHead0X50 As Integer, pHead0X60 As Integer, pData0X60 As Integer, _
                    curVolumeNameLen As Integer
                ' Walks the attribute chain 0x10, 0x30, 0x40, 0x50, each call returning the next
                ' header offset or -1.
                pHead0X10 = byteBufVolume(curBLK.curPointerRecord + 20) + curBLK.curPointerRecord
                pHead0X30 = Check0X10NTFS(byteBufVolume, pHead0X10, curBLK.curModifiedTime)
                If pHead0X30 = -1 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading 0X10 type" & vbCrLf
                    Return GetVolume
                End If
                pHead0X40 = Check0X30NTFS(byteBufVolume, pHead0X30, curBLK)
                If pHead0X40 = -1 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading 0X30 type" & vbCrLf
                    Return GetVolume
                End If
                pHead0X50 = Check0X40NTFS(byteBufVolume, pHead0X40)
                If pHead0X50 = -1 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading 0X40 type" & vbCrLf
                    Return GetVolume
                End If
                pHead0X60 = Check0X50NTFS(byteBufVolume, pHead0X50)
                If pHead0X60 = -1 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading 0X50 type" & vbCrLf
                    Return GetVolume
                End If
                ' Whatever follows 0x50 must be 0x60, whose value is the volume label.
                If Not ((byteBufVolume(pHead0X60) = &H60) And (byteBufVolume(pHead0X60 + 1) = 0) And _
                        (byteBufVolume(pHead0X60 + 2) = 0) And (byteBufVolume(pHead0X60 + 3) = 0)) Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading 0X60 type" & vbCrLf
                    Return GetVolume
                End If

                ' The label length is read as a single byte at +16, and the label bytes are taken
                ' to start at +24 of the attribute header.
                pData0X60 = pHead0X60 + 24 : curVolumeNameLen = byteBufVolume(pHead0X60 + 16)
                If curVolumeNameLen > 0 Then
                    ' Checks each UTF-16LE unit: a unit whose first byte is 0 must have a second
                    ' byte in 33–168 or 224–240. For a length of 10 the loop checks i = 0 to 4,
                    ' five units.
                    For i = 0 To (curVolumeNameLen - 2) \ 2 Step 1
                        If ((byteBufVolume(pData0X60 + i * 2) = 0) AndAlso _
                            Not ((byteBufVolume(pData0X60 + i * 2 + 1) >= 33 And byteBufVolume(pData0X60 + i * 2 + 1) <= 168) Or _
                                (byteBufVolume(pData0X60 + i * 2 + 1) >= 224 And byteBufVolume(pData0X60 + i * 2 + 1) <= 240))) Then
                            GetVolume = -1
                            Return GetVolume
                        End If
                    Next
                    '***********************************************************************
                    Dim byteVolume(curVolumeNameLen - 1) As Byte
                    Dim hBuffer As IntPtr
                    Dim bufferHandle As GCHandle
                    ' Pins byteVolume and copies curVolumeNameLen bytes into it from pData0X60;
                    ' the pin is released at once, and the bytes are then decoded as UTF-16LE.
                    bufferHandle = GCHandle.Alloc(byteVolume, GCHandleType.Pinned)
                    hBuffer = bufferHandle.AddrOfPinnedObject()
                    Marshal.Copy(byteBufVolume, pData0X60, hBuffer, curVolumeNameLen)
                    If bufferHandle.IsAllocated Then
                        bufferHandle.Free()
                    End If
                    hBuffer = Nothing : bufferHandle = Nothing
                    '***********************************************************************
                    VolumeName = Encoding.Unicode.GetString(byteVolume)
                Else
                    ' An empty label falls back to the string in lanWMI(0).
                    VolumeName = lanWMI(0)
                End If
            Else        'FAT32 - Volume is under the root
                ' Reads one whole cluster, the first cluster of the root directory, not one file
                ' record.
                Dim byteBufVolume(DBR.sectorsPerCluster * DBR.BytesPerSector - 1) As Byte       'Volume length is equal to SectorsPerCluster * BytesPerSector
                If FxSetFilePointer(hDisk, fileSectorNumVolume * DBR.BytesPerSector, 0) = False Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while setting file pointer" & vbCrLf
                    Return GetVolume
                End If
                If ReadFile(hDisk, byteBufVolume, DBR.sectorsPerCluster * DBR.BytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modMFT<GetVolume>: Some errors have been occured while reading sector data" & vbCrLf
                    Return GetVolume
                End If
                If bShowLog Then
                    ErrInfo = ErrInfo & vbCrLf & "modMFT<GetVolume>: $Volume Sector Number = " & CStr(fileSectorNumVolume) & vbCrLf
                    SaveToLogWithData(byteBufVolume, pDrive)
                End If
                Dim i As Integer = 0, flagVolume As Boolean = False, offsetRoot As Integer = 0
                ' A first byte of 0 marks an empty directory, so there is no label entry.
                If byteBufVolume(0) = 0 Then
                    VolumeName = lanWMI(0)
                Else
                    ' Scans 32-byte entries until one starts with 0, the end-of-directory marker.
                    ' i stays 0 until a label is found, and a missing end marker runs past the
                    ' buffer and ends in the Catch with -1.
                    While byteBufVolume(offsetRoot + i) <> 0
                        Dim countLFN As Integer = 0
                        ' Attribute byte 15 marks a long-name entry. Its low nibble is the count
                        ' of long-name entries, and the jump skips those plus the short entry
                        ' after them; 0x42 gives 2, a 96-byte jump.
                        If byteBufVolume(offsetRoot + i + 8 + 3) = 15 Then
                            countLFN = byteBufVolume(offsetRoot + i) And 15
                            offsetRoot = offsetRoot + (countLFN + 1) * 32
                        ElseIf byteBufVolume(offsetRoot + i + 8 + 3) = 8 Then
                            ' Only an attribute byte of exactly 8 is treated as the label; entries
                            ' starting with 229 (deleted) or 5 are skipped.
                            If byteBufVolume(offsetRoot + i) <> 229 And byteBufVolume(offsetRoot + i) <> 5 Then
                                flagVolume = True
                                Do
                                    ' A byte above 127 is joined with the next byte as one
                                    ' double-byte character, advancing i by 2.
                                    If byteBufVolume(offsetRoot + i) > 127 Then 'Unicode
                                        ' Characters are appended to whatever VolumeName already
                                        ' holds on entry.
                                        VolumeName = VolumeName & Chr(256 * byteBufVolume(offsetRoot + i) + byteBufVolume(offsetRoot + i + 1))
                                        i = i + 2
                                    ElseIf byteBufVolume(offsetRoot + i) <> 32 Then
                                        ' Any other non-space byte outside 33–168 or 224–240 fails
                                        ' the whole call with -1.
                                        If Not ((byteBufVolume(offsetRoot + i) >= 33 And byteBufVolume(offsetRoot + i) <= 168) Or _
                                            (byteBufVolume(offsetRoot + i) >= 224 And byteBufVolume(offsetRoot + i) <= 240)) Then
                                            GetVolume = -1
                                            Return GetVolume
                                        End If
                                        VolumeName = VolumeName & Chr(byteBufVolume(offsetRoot + i))
                                        i = i + 1
                                    Else
                                        ' A space is kept, as in a two-word label. The Do loop
                                        ' stops at 11, the name field length, and the padding
                                        ' spaces after the label are trimmed.
                                        VolumeName = VolumeName & " "
                                        i = i + 1
                                    End If
                                Loop While i <> 11
                                VolumeName = RTrim(VolumeName)
                                Exit While
                            Else
                                offsetRoot = offsetRoot + 32
                            End If
                        Else
                            offsetRoot = offsetRoot + 32
                        End If
                    End While
                    ' No label entry appeared before the end marker, so the lanWMI(0) fallback is
                    ' used.
                    If flagVolume = False Then
                        VolumeName = lanWMI(0)
                    End If
                End If
            End If
            Return 0
        Catch exc As Exception
            ErrInfo = ErrInfo & "modMFT<GetVolume>: " & exc.ToString & vbCrLf
        End Try
    End Function
    ''' <summary>
    ''' Works from the drvFast tables for drive pDrive, where pPartFast is 1-based. The name found
    ''' is reported only in ErrInfo; the function returns infoScan, or "" when the label has a
    ''' rejected byte.
    ''' </summary>
    Public Function ReadVolume(ByVal pPartFast As Integer, ByVal pDrive As Integer) As String
        ReadVolume = "" : Dim VolumeName As String = ""
        Dim sectorsBuffer() As Byte = New Byte() {}
        Try
            ' Lets pending window messages run before the blocking disk reads.
            Application.DoEvents()
            If drvFast(pDrive).DBR(pPartFast - 1).partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                ReDim sectorsBuffer(drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFileRecord * drvFast(pDrive).bytesPerSector - 1)
                Dim flagvalue As FILE_DIR_FLAG_NTFS, mftFileRecordAddress As Long, lenAttribute As Integer, _
                    mftExtMFTStartSector As Long
                ' Adds logicalStartSectors + logicalSectorsVolume of every earlier partition; for
                ' pPartFast = 1 the loop does not run and the sum is 0.
                Dim i As Integer : For i = 1 To pPartFast - 1
                    mftExtMFTStartSector = mftExtMFTStartSector + (drvFast(pDrive).MBR(i - 1).logicalStartSectors + drvFast(pDrive).MBR(i - 1).logicalSectorsVolume)
                Next
                '$MFT bytePosition = startLcnMFT * sectorsPerCluster + partitionStartSector + $MFT record number * sectorsPerFileRecord
                mftFileRecordAddress = mftExtMFTStartSector + _
                        (drvFast(pDrive).DBR(pPartFast - 1).startLcnMFT * drvFast(pDrive).DBR(pPartFast - 1).sectorsPerCluster + _
                        drvFast(pDrive).MBR(pPartFast - 1).logicalStartSectors) + VOLUME_RECORD_NUM * drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFileRecord
                ' For the first partition with startLcnMFT 786432, 8 sectors per cluster,
                ' logicalStartSectors 2048 and 2 sectors per record, the address is 786432 × 8 +
                ' 2048 + 3 × 2 = 6293510, and the seek goes to 6293510 × bytesPerSector.
                If FxSetFilePointer(hDisk, mftFileRecordAddress * drvFast(pDrive).bytesPerSector, 0) = False Then
                    ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while setting file pointer" & vbCrLf
                    Return infoScan
                End If
                '$Volume sectors length is equal to sectorsPerFileRecord * bytesPerSector
                If ReadFile(hDisk, sectorsBuffer, drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFileRecord * drvFast(pDrive).bytesPerSector, 0, 0) = 0 Then
                    ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while reading sector data" & vbCrLf
                    Return infoScan
                End If
                Dim tempFixHead(1) As Byte : Dim fixBitValue() As Byte = New Byte() {0, 0}
                Dim lengthByte As Integer
                ' The record must start with the ASCII signature FILE.
                If (sectorsBuffer(0) <> &H46) Or (sectorsBuffer(1) <> &H49) Or (sectorsBuffer(2) <> &H4C) Or (sectorsBuffer(3) <> &H45) Then
                    ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while reading file head " & Chr(34) & "FILE" & Chr(34) & vbCrLf
                    SaveToLogWithData(sectorsBuffer, pDrive)
                    Return infoScan
                End If
                ' Byte 20 is taken as the first attribute offset.
                flagvalue = sectorsBuffer(22) : lengthByte = sectorsBuffer(20)
                ' The word at the fixup array offset (byte 4) is the sequence word that every
                ' sector end must hold.
                tempFixHead(0) = sectorsBuffer(sectorsBuffer(4)) : tempFixHead(1) = sectorsBuffer(sectorsBuffer(4) + 1)
                fixBitValue(0) = sectorsBuffer(sectorsBuffer(4) + 2) : fixBitValue(1) = sectorsBuffer(sectorsBuffer(4) + 3)
                ' Unlike GetMFT this does not check the count at byte 6; it assumes one fixup word
                ' per sector, using bytesPerSector as the stride.
                For i = 1 To drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFileRecord
                    If (tempFixHead(0) <> sectorsBuffer(drvFast(pDrive).bytesPerSector * i - 2)) Or _
                        (tempFixHead(1) <> sectorsBuffer(drvFast(pDrive).bytesPerSector * i - 1)) Then
                        ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while reading modified values in $MFT record" & vbCrLf
                        SaveToLogWithData(sectorsBuffer, pDrive)
                        Return infoScan
                    End If
                Next
                ' Restores the saved word for sector i from the fixup array at 2 × i, so the data
                ' is intact before attributes are read.
                For i = 1 To drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFileRecord
                    fixBitValue(0) = sectorsBuffer(sectorsBuffer(4) + 2 * i) : fixBitValue(1) = sectorsBuffer(sectorsBuffer(4) + 2 * i + 1)
                    sectorsBuffer(drvFast(pDrive).bytesPerSector * i - 2) = fixBitValue(0)
                    sectorsBuffer(drvFast(pDrive).bytesPerSector * i - 1) = fixBitValue(1)
                Next
                Dim offsetHead0X10 As Integer, offsetHead0X30 As Integer, offsetHead0X40 As Integer, _
                    offsetHead0X50 As Integer, offsetHead0X60 As Integer, offsetData0X60 As Integer, _
                    lenVolumeName As Integer
                ' The first attribute must be 0x10; a mismatch dumps the buffer to the log.
                If (sectorsBuffer(lengthByte) <> &H10) Or (sectorsBuffer(lengthByte + 1) <> 0) Or (sectorsBuffer(lengthByte + 2) <> 0) Or (sectorsBuffer(lengthByte + 3) <> 0) Then
                    ErrInfo = ErrInfo & "modMFT<ReadVolume>: Some errors have been occured while reading 0X10 type" & vbCrLf
                    SaveToLogWithData(sectorsBuffer, pDrive)
                    Return infoScan
                End If
                ' Only the low two bytes of the 4-byte attribute length are used; bytes 60 00 give
                ' 96, so the next header is 96 bytes on.
                lenAttribute = sectorsBuffer(lengthByte + 4) + 256 * sectorsBuffer(lengthByte + 4 + 1)
                offsetHead0X10 = lengthByte + lenAttribute
                'Check type 0X30
                If (sectorsBuffer(offsetHead0X10) <> &H30) Or (sectorsBuffer(offsetHead0X10 + 1) <> 0) Or (sectorsBuffer(offsetHead0X10 + 2) <> 0) Or (sectorsBuffer(offsetHead0X10 + 3) <> 0) Then
                    ErrInfo = ErrInfo & "modMFT<ReadVolume>: Some errors have been occured while reading 0X30 type" & vbCrLf
                    SaveToLogWithData(sectorsBuffer, pDrive)
                    Return infoScan
                End If
                lenAttribute = sectorsBuffer(offsetHead0X10 + 4) + 256 * sectorsBuffer(offsetHead0X10 + 4 + 1)
                offsetHead0X30 = offsetHead0X10 + lenAttribute
                'Check type 0X40
                If (sectorsBuffer(offsetHead0X30) <> &H40) Or (sectorsBuffer(offsetHead0X30 + 1) <> 0) Or (sectorsBuffer(offsetHead0X30 + 2) <> 0) Or (sectorsBuffer(offsetHead0X30 + 3) <> 0) Then
                    'this node is null, passing through
                    offsetHead0X40 = offsetHead0X30
                Else
                    ' When 0x40 is present it is skipped by its length; when absent the offset
                    ' stays put, so 0x40 and 0x50 are optional here while 0x10, 0x30 and 0x60 are
                    ' required.
                    lenAttribute = sectorsBuffer(offsetHead0X30 + 4) + 256 * sectorsBuffer(offsetHead0X30 + 4 + 1)
                    offsetHead0X40 = offsetHead0X30 + lenAttribute
                End If
                'Check type 0X50
                If (sectorsBuffer(offsetHead0X40) <> &H50) Or (sectorsBuffer(offsetHead0X40 + 1) <> 0) Or (sectorsBuffer(offsetHead0X40 + 2) <> 0) Or (sectorsBuffer(offsetHead0X40 + 3) <> 0) Then
                    'this node is null, passing through
                    offsetHead0X50 = offsetHead0X40
                Else
                    lenAttribute = sectorsBuffer(offsetHead0X40 + 4) + 256 * sectorsBuffer(offsetHead0X40 + 4 + 1)
                    offsetHead0X50 = offsetHead0X40 + lenAttribute
                End If
                'Check type 0X60
                If (sectorsBuffer(offsetHead0X50) <> &H60) Or (sectorsBuffer(offsetHead0X50 + 1) <> 0) Or (sectorsBuffer(offsetHead0X50 + 2) <> 0) Or (sectorsBuffer(offsetHead0X50 + 3) <> 0) Then
                    ErrInfo = ErrInfo & "modMFT<ReadVolume>: Some errors have been occured while reading 0X60 type" & vbCrLf
                    SaveToLogWithData(sectorsBuffer, pDrive)
                    Return infoScan
                End If
                ' Label length and data position are read as in GetVolume: one byte at +16, data
                ' at +24.
                offsetData0X60 = offsetHead0X50 + 24 : lenVolumeName = sectorsBuffer(offsetHead0X50 + 16)
                If lenVolumeName > 0 Then
                    ' Same byte-range check as GetVolume, but a failure returns "" instead of
                    ' infoScan.
                    For i = 0 To (lenVolumeName - 2) \ 2
                        If ((sectorsBuffer(offsetData0X60 + i * 2) = 0) AndAlso _
                            Not ((sectorsBuffer(offsetData0X60 + i * 2 + 1) >= 33 And sectorsBuffer(offsetData0X60 + i * 2 + 1) <= 168) Or _
                                (sectorsBuffer(offsetData0X60 + i * 2 + 1) >= 224 And sectorsBuffer(offsetData0X60 + i * 2 + 1) <= 240))) Then
                            Return ""
                        End If
                    Next
                    '***********************************************************************
                    Dim byteVolume(lenVolumeName - 1) As Byte
                    Dim hBuffer As IntPtr
                    Dim bufferHandle As GCHandle
                    ' Copies the label bytes into a pinned buffer and frees the pin before
                    ' decoding them as UTF-16LE.
                    bufferHandle = GCHandle.Alloc(byteVolume, GCHandleType.Pinned)
                    hBuffer = bufferHandle.AddrOfPinnedObject()
                    Marshal.Copy(sectorsBuffer, offsetData0X60, hBuffer, lenVolumeName)
                    If bufferHandle.IsAllocated Then
                        bufferHandle.Free()
                    End If
                    hBuffer = Nothing : bufferHandle = Nothing
                    '***********************************************************************
                    VolumeName = Encoding.Unicode.GetString(byteVolume)
                Else
                    ' An empty label falls back to lanWMI(0).
                    VolumeName = lanWMI(0)
                End If
            Else        'FAT32 - Volume is under the root
                ' FAT32 path: reads the first cluster of the data area, where this code expects
                ' the root directory.
                ReDim sectorsBuffer(drvFast(pDrive).DBR(pPartFast - 1).sectorsPerCluster * drvFast(pDrive).bytesPerSector - 1)
                Dim i As Integer = 0, flagVolume As Boolean = False, offsetRoot As Integer = 0, _
                    rootPartAddress As Long, volumePartAddress As Long
                ' Same sum of earlier partitions as the NTFS path.
                Dim j As Integer : For j = 1 To pPartFast - 1
                    rootPartAddress = rootPartAddress + (drvFast(pDrive).MBR(j - 1).logicalStartSectors + drvFast(pDrive).MBR(j - 1).logicalSectorsVolume)
                Next
                ' The data area starts after the reserved sectors and all FAT copies; start 2048,
                ' 32 reserved sectors and 2 FATs of 7600 sectors give 2048 + 32 + 15200 = 17280.
                volumePartAddress = rootPartAddress + _
                                (drvFast(pDrive).MBR(pPartFast - 1).logicalStartSectors + _
                                 drvFast(pDrive).DBR(pPartFast - 1).reservedSectors + _
                                 drvFast(pDrive).DBR(pPartFast - 1).numberFAT32Table * drvFast(pDrive).DBR(pPartFast - 1).sectorsPerFAT32Table)
                If FxSetFilePointer(hDisk, volumePartAddress * drvFast(pDrive).bytesPerSector, 0) = False Then
                    ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while setting file pointer" & vbCrLf
                    Return infoScan
                End If
                If ReadFile(hDisk, sectorsBuffer, drvFast(pDrive).DBR(pPartFast - 1).sectorsPerCluster * drvFast(pDrive).bytesPerSector, 0, 0) = 0 Then
                    ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while reading sector data" & vbCrLf
                    SaveToLogWithData(sectorsBuffer, pDrive)
                    Return infoScan
                End If
                If sectorsBuffer(0) = 0 Then
                    VolumeName = lanWMI(0)
                Else
                    ' Same directory walk as GetVolume: long-name runs are skipped, the label
                    ' entry has attribute 8, and deleted entries are passed over.
                    While sectorsBuffer(offsetRoot + i) <> 0
                        Dim countLFN As Integer = 0
                        If sectorsBuffer(offsetRoot + i + 8 + 3) = 15 Then
                            countLFN = sectorsBuffer(offsetRoot + i) And 15
                            offsetRoot = offsetRoot + (countLFN + 1) * 32
                        ElseIf sectorsBuffer(offsetRoot + i + 8 + 3) = 8 Then
                            If sectorsBuffer(offsetRoot + i) <> 229 And sectorsBuffer(offsetRoot + i) <> 5 Then
                                flagVolume = True
                                Do
                                    If sectorsBuffer(offsetRoot + i) > 127 Then 'Unicode
                                        VolumeName += Chr(256 * sectorsBuffer(offsetRoot + i) + sectorsBuffer(offsetRoot + i + 1))
                                        i = i + 2
                                    ElseIf sectorsBuffer(offsetRoot + i) <> 32 Then
                                        If Not ((sectorsBuffer(offsetRoot + i) >= 33 And sectorsBuffer(offsetRoot + i) <= 168) Or _
                                            (sectorsBuffer(offsetRoot + i) >= 224 And sectorsBuffer(offsetRoot + i) <= 240)) Then
                                            ' A rejected label byte makes the function return "",
                                            ' and nothing is written to ErrInfo.
                                            Return ""
                                        End If
                                        VolumeName += Chr(sectorsBuffer(offsetRoot + i))
                                        i = i + 1
                                    Else
                                        VolumeName += " "
                                        i = i + 1
                                    End If
                                Loop While i <> 11
                                VolumeName = RTrim(VolumeName)
                                Exit While
                            Else
                                offsetRoot = offsetRoot + 32
                            End If
                        Else
                            offsetRoot = offsetRoot + 32
                        End If
                    End While
                    ' No label entry before the end marker, so the lanWMI(0) fallback is used.
                    If flagVolume = False Then
                        VolumeName = lanWMI(0)
                    End If
                End If
            End If
            ' This message is the only place the name found is reported.
            ErrInfo += "modMFT<ReadVolume>: OK " & VolumeName & vbCrLf
        Catch exc As Exception
            ' Exceptions are logged together with a dump of the buffer, and execution falls
            ' through to the common return.
            ErrInfo += "modMFT<ReadVolume>: Some errors have been occured while scanning VOLUME" & vbCrLf
            SaveToLogWithData(sectorsBuffer, pDrive)
        End Try
        ' Every path that does not return "" ends by returning infoScan, whether or not the read
        ' succeeded.
        Return infoScan
    End Function
End Module
