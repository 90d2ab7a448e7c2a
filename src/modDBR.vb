' Reads one partition boot sector (DBR) from the open disk handle, checks its signatures, decodes
' it into the module-level DBR and cross-checks it against the partition fields already held in
' MBR. GetDBR seeks and reads the sector, then FormatDBR maps the raw bytes onto DOS_BOOT_RECORD
' through ByteToStruct and builds little-endian numbers into DBR_INFO fields. For NTFS, and for
' FAT32 whose size matches MBR, GetDBR also reads the backup boot sector and records both absolute
' sector numbers. MBR, hDisk and drvFast must already describe the same disk and partition before
' GetDBR runs, and failures are reported by appending text to ErrInfo.
Option Explicit On

Module modDBR

    ''' <summary>
    ''' Filled by GetDBR; bIntegrity is True only after every check in GetDBR has passed.
    ''' </summary>
    Public DBR As DBR_INFO

    ''' <summary>
    ''' Returns 0 on success and -1 on any failure. fileSectorNumDBR is an absolute sector on the
    ''' disk, and fileSectorNumMBR is the sector that MBR.logicalStartSectors counts from.
    ''' </summary>
    Public Function GetDBR(ByVal fileSectorNumDBR As Long, ByVal fileSectorNumMBR As Long, ByVal pDrive As Integer) As Integer
        Try
            ' Set first so that every Exit Function and the Catch path return -1.
            GetDBR = -1
            ' Clearing DBR first means a failed call leaves zeroed fields and bIntegrity False
            ' instead of stale data from an earlier partition.
            DBR.Initialize()
            ' The byte offset is computed as a Long, for example sector 2048 at 512 bytes per
            ' sector gives 1,048,576.
            If FxSetFilePointer(hDisk, fileSectorNumDBR * drvFast(pDrive).bytesPerSector, FILE_BEGIN) = False Then
                ErrInfo = ErrInfo & "modDBR<GetDBR>: Some errors have been occured while setting file pointer" & vbCrLf
                Exit Function
            End If

            Dim partitionSectors() As Byte
            ' One sector is read. Index 510 is read below, so a sector size under 512 makes that
            ' access throw, and the Catch turns this into -1.
            ReDim partitionSectors(0 To drvFast(pDrive).bytesPerSector - 1)
            If ReadFile(hDisk, partitionSectors, drvFast(pDrive).bytesPerSector, 0, 0) = 0 Then
                ErrInfo = ErrInfo & "modDBR<GetDBR>: Some errors have been occured while reading sector data" & vbCrLf
                Exit Function
            End If

            If bShowLog Then
                ErrInfo &= vbCrLf & "modDBR<GetDBR>: DBR Sector Number = " & fileSectorNumDBR & vbCrLf
                SaveToLogWithData(partitionSectors, pDrive)
            End If

            Dim bOk1, bOk2, bOk3, b_correct As Boolean
            ' The sector must end in 55 AA and must carry either the NTFS OEM ID at bytes 3 to 6
            ' or the FAT32 type text at bytes 82 to 86.
            bOk1 = partitionSectors(510) = &H55 And partitionSectors(511) = &HAA
            bOk2 = partitionSectors(3) = Asc("N") And partitionSectors(4) = Asc("T") And partitionSectors(5) = Asc("F") And partitionSectors(6) = Asc("S")
            bOk3 = partitionSectors(82) = Asc("F") And partitionSectors(83) = Asc("A") And partitionSectors(84) = Asc("T") And partitionSectors(85) = Asc("3") And partitionSectors(86) = Asc("2")
            b_correct = False
            If Not (bOk1 And (bOk2 Or bOk3)) Then
                ErrInfo &= "modDBR<GetDBR>: DBR has become corrupted or no DBR existed" & vbCrLf
                Exit Function
            End If

            'Use DBR variable to store value
            If FormatDBR(partitionSectors, DBR) = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN Then
                ErrInfo &= "modDBR<GetDBR>: DBR has become corrupted" & vbCrLf
                Exit Function
            End If

            ' Stays 0 when the FAT32 size-mismatch branch skips the backup lookup, so
            ' absoluteBackupSectorsNum is then 0.
            Dim fileSectorNumDBRB As Long
            ' NTFS stores one sector fewer than the partition entry, so totalSectors 999999 passes
            ' against MBR.logicalSectorsVolume 1000000. A FAT32 size mismatch is accepted without
            ' the MBR type check or a backup read.
            If DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS And (DBR.totalSectors + 1) <> MBR.logicalSectorsVolume Then
                ErrInfo &= "modDBR<GetDBR>: DBR has become corrupted" & vbCrLf
                Exit Function
            ElseIf DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 And DBR.totalSectorsFAT32Partition <> MBR.logicalSectorsVolume Then
                'Spec case
            Else
                ' Reached only when the sizes agree; the MBR partition type must then name the
                ' same file system as the boot sector.
                If Not ((MBR.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 And DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32) Or (MBR.partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS And DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS)) Then
                    ErrInfo &= "modDBR<GetDBR>: DBR has become corrupted" & vbCrLf
                    Exit Function
                End If

                'Get Backup DBR
                If DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                    ' NTFS keeps its copy in the last sector of the volume, for example 0 + 2048 +
                    ' 1000000 - 1 = 1002047.
                    fileSectorNumDBRB = fileSectorNumMBR + MBR.logicalStartSectors + MBR.logicalSectorsVolume - 1
                ElseIf DBR.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                    ' FAT32 stores the backup position relative to the volume start, for example
                    ' backup sector 6 at start 2048 gives 2054.
                    fileSectorNumDBRB = fileSectorNumMBR + MBR.logicalStartSectors + DBR.backupDBRSectorNumberFAT32
                End If
                If FxSetFilePointer(hDisk, fileSectorNumDBRB * drvFast(pDrive).bytesPerSector, FILE_BEGIN) = False Then
                    ErrInfo &= "modDBR<GetDBR>: Some errors have been occured while setting file pointer" & vbCrLf
                    Exit Function
                End If

                Dim partitionSectorsB() As Byte
                ReDim partitionSectorsB(0 To drvFast(pDrive).bytesPerSector - 1)
                ' The backup sector is only read and logged; its contents are not compared with
                ' the primary.
                If ReadFile(hDisk, partitionSectorsB, drvFast(pDrive).bytesPerSector, 0, 0) = 0 Then
                    ErrInfo &= "modDBR<GetDBR>: Some errors have been occured while reading sector data" & vbCrLf
                    Exit Function
                End If

                If bShowLog Then
                    ErrInfo &= vbCrLf & "modDBR<GetDBR>: Backup DBR Sector Number = " & fileSectorNumDBRB & vbCrLf
                    SaveToLogWithData(partitionSectorsB, pDrive)
                End If
            End If
            ' Both absolute numbers are written after all checks, so callers can seek back to
            ' either copy.
            DBR.absoluteSectorsNum = fileSectorNumDBR
            DBR.absoluteBackupSectorsNum = fileSectorNumDBRB

            DBR.bIntegrity = True
            Return 0

        Catch ex As Exception
            ' After an exception the function returns the -1 set at the start.
            ErrInfo &= "modDBR<GetDBR>: " & ex.ToString & vbCrLf
        End Try

        Return GetDBR
    End Function

    ''' <summary>
    ''' Copies Marshal.SizeOf(structType) bytes from the start of dataBuffer into unmanaged memory
    ''' and reads them back as the structure. DOS_BOOT_RECORD is 512 bytes, so a shorter buffer
    ''' makes Marshal.Copy throw.
    ''' </summary>
    Public Function ByteToStruct(ByVal dataBuffer() As Byte, ByVal structType As Type) As DOS_BOOT_RECORD
        Try
            Dim buffer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(structType))
            Marshal.Copy(dataBuffer, 0, buffer, Marshal.SizeOf(structType))
            Dim obj As Object = Marshal.PtrToStructure(buffer, structType)
            Marshal.FreeHGlobal(buffer)
            Return CType(obj, DOS_BOOT_RECORD)
        Catch ex As Exception
            ErrInfo &= "modDBR<ByteToStruct>: " & ex.ToString & vbCrLf
            ' On failure a default DOS_BOOT_RECORD with Nothing arrays is returned, so FormatDBR's
            ' first array access throws and FormatDBR reports PARTITION_UNKNOWN.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills formatData in place and returns NTFS, FAT32 or PARTITION_UNKNOWN. GetDBR tests the
    ''' return value, and in the FAT32 label checks the return value can be UNKNOWN while
    ''' formatData.partitionType still says FAT32.
    ''' </summary>
    Public Function FormatDBR(ByVal data() As Byte, ByRef formatData As DBR_INFO) As DBR_FILE_SYSTEM_FLAGS
        Try
            FormatDBR = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
            Dim ret As String
            Dim recoveredDBR As DOS_BOOT_RECORD
            recoveredDBR.Initialize()
            ' Fields come from fixed sector offsets through the sequential layout: BPB at byte 11,
            ' EBPB at byte 40, boot code at 90 and the signature at 510.
            recoveredDBR = ByteToStruct(data, GetType(DOS_BOOT_RECORD))

            ' Same NTFS OEM ID and FAT32 type-text tests as GetDBR, read through the structure
            ' instead of raw indexes.
            If recoveredDBR.wOEMID(0) = &H4E& And recoveredDBR.wOEMID(1) = &H54& And recoveredDBR.wOEMID(2) = &H46& And recoveredDBR.wOEMID(3) = &H53& Then
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS
                FormatDBR = formatData.partitionType
            ElseIf recoveredDBR.wEBPB.fileSystemFAT32(0) = &H46& And recoveredDBR.wEBPB.fileSystemFAT32(1) = &H41& And recoveredDBR.wEBPB.fileSystemFAT32(2) = &H54& And recoveredDBR.wEBPB.fileSystemFAT32(3) = &H33& And recoveredDBR.wEBPB.fileSystemFAT32(4) = &H32& Then
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32
                FormatDBR = formatData.partitionType
            ElseIf recoveredDBR.wOEMID(0) = &H52& And recoveredDBR.wOEMID(1) = &H65& And recoveredDBR.wOEMID(2) = &H46& And recoveredDBR.wOEMID(3) = &H53& Then
                ' Two further OEM ID patterns are recognised here only to be rejected as unknown.
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                Exit Function
            ElseIf recoveredDBR.wOEMID(0) = &H45& And recoveredDBR.wOEMID(1) = &H58& And recoveredDBR.wOEMID(2) = &H46& And recoveredDBR.wOEMID(3) = &H41& And recoveredDBR.wOEMID(4) = &H54& Then
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                Exit Function
            Else
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                Exit Function
            End If

            ' Only the high byte of the sector size is used, so 512 (bytes 00 02) gives 256*2 =
            ' 512, and any size below 256 gives 0 and is rejected.
            formatData.BytesPerSector = 256 * recoveredDBR.wBPB.BytesPerSector(1)
            If formatData.BytesPerSector = 0 Then
                formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                Return formatData.partitionType
            End If
            formatData.sectorsPerCluster = recoveredDBR.wBPB.sectorsPerCluster
            ' Multi-byte fields are little-endian, for example reserved bytes 20 00 give 32.
            formatData.reservedSectors = 256 * recoveredDBR.wBPB.reservedSectors(1) + recoveredDBR.wBPB.reservedSectors(0)
            formatData.numberFAT32Table = recoveredDBR.wBPB.numberFAT
            ' Only media type 248 is copied; any other value leaves the field as it was, which is
            ' 0 after GetDBR's Initialize.
            Select Case recoveredDBR.wBPB.mediaType
                Case 248
                    formatData.mediaType = 248
            End Select
            formatData.sectorsPerTrack = recoveredDBR.wBPB.sectorsPerTrack(0) + 256 * recoveredDBR.wBPB.sectorsPerTrack(1)
            formatData.numberOfHeads = recoveredDBR.wBPB.numberOfHeads(0) + 256 * recoveredDBR.wBPB.numberOfHeads(1)
            ' The & suffix makes each product a Long, so a top byte such as FF times &H1000000
            ' cannot overflow Integer.
            formatData.hiddenSectors = recoveredDBR.wBPB.hiddenSectors(0) + recoveredDBR.wBPB.hiddenSectors(1) * 256& + recoveredDBR.wBPB.hiddenSectors(2) * &H10000& + recoveredDBR.wBPB.hiddenSectors(3) * &H1000000&

            If formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
                ' NTFS reuses the FAT32-named members: bytes 40 to 43 give the low 32 bits of the
                ' sector count and bytes 48 to 51 the low 32 bits of the MFT cluster.
                formatData.totalSectors = recoveredDBR.wEBPB.markingFAT32(0) + recoveredDBR.wEBPB.markingFAT32(1) * 256& + recoveredDBR.wEBPB.versionFAT32(0) * &H10000& + recoveredDBR.wEBPB.versionFAT32(1) * &H1000000&
                formatData.startLcnMFT = recoveredDBR.wEBPB.fileSystemInfoSectorNumberFAT32(0) + recoveredDBR.wEBPB.fileSystemInfoSectorNumberFAT32(1) * 256& + recoveredDBR.wEBPB.backupDBRSectorNumberFAT32(0) * &H10000& + recoveredDBR.wEBPB.backupDBRSectorNumberFAT32(1) * &H1000000&
                ' Only the first four of the eight bytes at offset 56 are combined.
                formatData.mirrorStartLcnMFT = recoveredDBR.wEBPB.mirrorStartLcnMFT(0) + recoveredDBR.wEBPB.mirrorStartLcnMFT(1) * 256& + recoveredDBR.wEBPB.mirrorStartLcnMFT(2) * &H10000& + recoveredDBR.wEBPB.mirrorStartLcnMFT(3) * &H1000000&
                ' Byte 64 above 127 gives a fixed 2; otherwise the count is sectors per cluster
                ' times the byte, for example 8 * 1 = 8.
                Select Case recoveredDBR.wEBPB.sectorsPerFileRecord
                    Case Is > 127
                        formatData.sectorsPerFileRecord = 2
                    Case Else
                        formatData.sectorsPerFileRecord = formatData.sectorsPerCluster * recoveredDBR.wEBPB.sectorsPerFileRecord
                End Select
                ' Byte 68 of the sector, the second byte of the FAT32 volume-number slot.
                formatData.clustersPerIndexBlockNTFS = recoveredDBR.wEBPB.volumeNumberFAT32(1)
                ret = ""
                ' Each byte is prefixed to ret, so bytes 72 to 75 come out in reverse, for example
                ' 12 34 56 78 gives "78563412".
                If recoveredDBR.wEBPB.volumeNameFAT32(1) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(1)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(1)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(2) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(2)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(2)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(3) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(3)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(3)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(4) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(4)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(4)) & ret
                End If
                formatData.volumeNumberNTFS = ret
                ret = ""
                If recoveredDBR.wEBPB.volumeNameFAT32(5) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(5)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(5)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(6) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(6)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(6)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(7) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(7)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(7)) & ret
                End If
                If recoveredDBR.wEBPB.volumeNameFAT32(8) < 16 Then
                    ret = "0" & Hex(recoveredDBR.wEBPB.volumeNameFAT32(8)) & ret
                Else
                    ret = Hex(recoveredDBR.wEBPB.volumeNameFAT32(8)) & ret
                End If
                ' Bytes 76 to 79 are reversed the same way and appended after the four-byte
                ' string, giving sixteen hex digits.
                formatData.volumeNumber64NTFS = formatData.volumeNumberNTFS & ret
            ElseIf formatData.partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                ' FAT32 fields come from their usual BPB and EBPB positions, each built
                ' little-endian.
                formatData.totalSectorsFAT32Partition = recoveredDBR.wBPB.totalSectorsFAT32Partition(0) + recoveredDBR.wBPB.totalSectorsFAT32Partition(1) * 256& + recoveredDBR.wBPB.totalSectorsFAT32Partition(2) * &H10000& + recoveredDBR.wBPB.totalSectorsFAT32Partition(3) * &H1000000&
                formatData.sectorsPerFAT32Table = recoveredDBR.wBPB.sectorsPerFAT32Table(0) + recoveredDBR.wBPB.sectorsPerFAT32Table(1) * 256& + recoveredDBR.wBPB.sectorsPerFAT32Table(2) * &H10000& + recoveredDBR.wBPB.sectorsPerFAT32Table(3) * &H1000000&
                formatData.markingFAT32 = recoveredDBR.wEBPB.markingFAT32(0) + 256 * recoveredDBR.wEBPB.markingFAT32(1)
                formatData.versionFAT32 = recoveredDBR.wEBPB.versionFAT32(0) + 256 * recoveredDBR.wEBPB.versionFAT32(1)
                formatData.clusterNumRootFolderFAT32 = recoveredDBR.wEBPB.firstClusterNumberRootFolderFAT32(0) + recoveredDBR.wEBPB.firstClusterNumberRootFolderFAT32(1) * 256& + recoveredDBR.wEBPB.firstClusterNumberRootFolderFAT32(2) * &H10000& + recoveredDBR.wEBPB.firstClusterNumberRootFolderFAT32(3) * &H1000000&
                formatData.fileSystemInfoSectorNumberFAT32 = recoveredDBR.wEBPB.fileSystemInfoSectorNumberFAT32(0) + 256 * recoveredDBR.wEBPB.fileSystemInfoSectorNumberFAT32(1)
                formatData.backupDBRSectorNumberFAT32 = recoveredDBR.wEBPB.backupDBRSectorNumberFAT32(0) + 256 * recoveredDBR.wEBPB.backupDBRSectorNumberFAT32(1)
                ' Byte 64, which NTFS reads as the file-record size above.
                formatData.diskInfoBIOSFAT32 = recoveredDBR.wEBPB.sectorsPerFileRecord
                formatData.extendBootMarkingFAT32 = recoveredDBR.wEBPB.extendBootMarkingFAT32
                ' Built from bytes 67 to 70 with Long products, as for hiddenSectors.
                formatData.volumeNumberFAT32 = recoveredDBR.wEBPB.volumeNumberFAT32(0) + recoveredDBR.wEBPB.volumeNumberFAT32(1) * 256& + recoveredDBR.wEBPB.volumeNumberFAT32(2) * &H10000& + recoveredDBR.wEBPB.volumeNumberFAT32(3) * &H1000000&

                formatData.sectorsPerFileRecord = 1 'FAT does not use this data

                ' Label bytes go into the even slots and the odd slots stay zero, so each
                ' character is followed by a zero byte and the whole decodes as UTF-16.
                Dim by(0 To 21) As Byte
                Dim i, j As Integer
                For i = 0 To 10
                    by(2 * i) = recoveredDBR.wEBPB.volumeNameFAT32(i)
                Next
                For j = 0 To 10
                    ' The odd slots are always zero, so the range test fails whenever a label byte
                    ' is 0, and any zero byte in the label rejects the sector.
                    If by(j * 2) = 0 Then
                        If Not (by(j * 2 + 1) >= &H21 And by(j * 2 + 1) <= &HA8 Or by(j * 2 + 1) >= &HE0 And by(j * 2 + 1) <= &HF0) Then
                            Return DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                        End If
                    End If
                Next
                ' Each byte pair decodes to a character in the range U+0000 to U+00FF; Trim
                ' removes the space padding of the fixed-width field.
                formatData.volumeNameFAT32 = Trim(System.Text.Encoding.Unicode.GetString(by))

                ' ReDim without Preserve gives a fresh zeroed array, which keeps the odd slots
                ' zero for the type text.
                ReDim by(0 To 15)
                For i = 0 To 7
                    by(2 * i) = recoveredDBR.wEBPB.fileSystemFAT32(i)
                Next
                For j = 0 To 7
                    If by(j * 2) = 0 Then
                        If Not (by(j * 2 + 1) >= &H21 And by(j * 2 + 1) <= &HA8 Or by(j * 2 + 1) >= &HE0 And by(j * 2 + 1) <= &HF0) Then
                            Return DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN
                        End If
                    End If
                Next
                ' The same zero-byte rule applies to the eight-byte type text, for example "FAT32
                ' " becomes "FAT32".
                formatData.fileSystemFAT32 = Trim(System.Text.Encoding.Unicode.GetString(by))
            End If

        Catch ex As Exception
            ErrInfo &= "modDBR<FormatDBR>: " & ex.ToString & vbCrLf
        End Try
    End Function


    ''' <summary>
    ''' Decoded form of a boot sector. NTFS and FAT32 each fill only their own group of fields, and
    ''' the rest keep the values set by Initialize.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
     Public Structure DBR_INFO
        Dim BytesPerSector As Integer
        Dim sectorsPerCluster As Byte
        Dim reservedSectors As Integer
        Dim numberFAT32Table As Int16
        Dim mediaType As Byte
        Dim sectorsPerTrack As Integer
        Dim numberOfHeads As Integer
        Dim hiddenSectors As Long
        Dim totalSectorsFAT32Partition As Long
        'Data for FAT
        Dim sectorsPerFAT32Table As Int32
        Dim extendBootMarkingFAT32 As Int16
        Dim versionFAT32 As Int32
        Dim clusterNumRootFolderFAT32 As Long
        Dim fileSystemInfoSectorNumberFAT32 As Int32
        Dim backupDBRSectorNumberFAT32 As Int32

        'Data for NTFS
        Dim startLcnMFT As Long
        Dim mirrorStartLcnMFT As Long
        Dim diskInfoBIOSFAT32 As Byte
        Dim sectorsPerFileRecord As Int16

        Dim markingFAT32 As Integer
        Dim volumeNumberFAT32 As Long
        Dim clustersPerIndexBlockNTFS As Int16
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=11)> _
            Dim volumeNameFAT32 As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)> _
            Dim volumeNumberNTFS As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)> _
            Dim volumeNumber64NTFS As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> _
            Dim fileSystemFAT32 As String
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> _
            Dim partitionType As DBR_FILE_SYSTEM_FLAGS
        ''' <summary>
        ''' Absolute disk sectors of the primary and backup copies, written only on success.
        ''' </summary>
        Dim absoluteSectorsNum As Long
        Dim absoluteBackupSectorsNum As Long

        ''' <summary>
        ''' Filled only for NTFS, with the low 32 bits of the stored count.
        ''' </summary>
        Dim totalSectors As Long

        Dim bIntegrity As Boolean

        ''' <summary>
        ''' Resets every field so the value can be reused for the next partition; strings become
        ''' Nothing, not empty.
        ''' </summary>
        Public Sub Initialize()
            BytesPerSector = 0
            sectorsPerCluster = 0
            reservedSectors = 0
            numberFAT32Table = 0
            mediaType = 0
            sectorsPerTrack = 0
            numberOfHeads = 0
            hiddenSectors = 0

            totalSectorsFAT32Partition = 0

            sectorsPerFAT32Table = 0
            extendBootMarkingFAT32 = 0
            versionFAT32 = 0
            clusterNumRootFolderFAT32 = 0
            fileSystemInfoSectorNumberFAT32 = 0
            backupDBRSectorNumberFAT32 = 0

            startLcnMFT = 0
            mirrorStartLcnMFT = 0
            diskInfoBIOSFAT32 = 0
            sectorsPerFileRecord = 0

            markingFAT32 = 0
            volumeNumberFAT32 = 0
            clustersPerIndexBlockNTFS = 0

            volumeNameFAT32 = Nothing
            volumeNumberNTFS = Nothing
            volumeNumber64NTFS = Nothing
            fileSystemFAT32 = Nothing
            'enumization style
            partitionType = DBR_FILE_SYSTEM_FLAGS.PARTITION_UNKNOWN

            totalSectors = 0
            absoluteSectorsNum = 0
            absoluteBackupSectorsNum = 0
            bIntegrity = False
        End Sub
    End Structure

    ''' <summary>
    ''' Return and partitionType values for FormatDBR; PARTITION_UNKNOWN is 0, so a zeroed DBR_INFO
    ''' reads as unknown.
    ''' </summary>
    Public Enum DBR_FILE_SYSTEM_FLAGS
        PARTITION_NTFS = 7
        PARTITION_FAT32 = 10
        PARTITION_UNKNOWN = 0
    End Enum


    ''' <summary>
    ''' BIOS parameter block mapped from sector offsets 11 to 39, 29 bytes in all. Fields are byte
    ''' arrays so FormatDBR can build each value from its bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
       Public Structure BIOS_PARAMETERS_BLOCK
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim BytesPerSector() As Byte
        Dim sectorsPerCluster As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim reservedSectors() As Byte
        Dim numberFAT As Byte
        ''' <summary>
        ''' The two-byte slots at offsets 17, 19 and 22 are kept only to hold the layout and are not
        ''' read by FormatDBR.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim padding() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim unknown() As Byte
        Dim mediaType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim padding1() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim sectorsPerTrack() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim numberOfHeads() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
            Dim hiddenSectors() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
            Dim totalSectorsFAT32Partition() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Dim sectorsPerFAT32Table() As Byte
        ''' <summary>
        ''' Sizes each array to its SizeConst so the fields can be indexed before any marshaling
        ''' replaces them.
        ''' </summary>
        Public Sub Initialize()
            ReDim BytesPerSector(0 To 1)
            sectorsPerCluster = 0
            ReDim reservedSectors(0 To 1)
            numberFAT = 0
            ReDim padding(0 To 1)
            ReDim unknown(0 To 1)
            mediaType = 0
            ReDim padding1(0 To 1)
            ReDim sectorsPerTrack(0 To 1)
            ReDim numberOfHeads(0 To 1)
            ReDim hiddenSectors(0 To 3)
            ReDim totalSectorsFAT32Partition(0 To 3)
            ReDim sectorsPerFAT32Table(0 To 3)
        End Sub
    End Structure

    ''' <summary>
    ''' No StructLayout attribute is given, but VB structures default to sequential layout, so these
    ''' 50 bytes map to sector offsets 40 to 89. NTFS values are read through the same FAT32-named
    ''' members.
    ''' </summary>
    Public Structure EXTENDED_BIOS_PARAMETERS_BLOCK
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim markingFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim versionFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
            Dim firstClusterNumberRootFolderFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim fileSystemInfoSectorNumberFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim backupDBRSectorNumberFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
            Dim padding0() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Dim mirrorStartLcnMFT() As Byte
        ''' <summary>
        ''' Offset 64; FAT32 code stores it as diskInfoBIOSFAT32 and NTFS code as the file-record
        ''' size.
        ''' </summary>
        Dim sectorsPerFileRecord As Byte
        Dim unused As Byte
        Dim extendBootMarkingFAT32 As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
            Dim volumeNumberFAT32() As Byte
        ''' <summary>
        ''' Offsets 71 to 81; the NTFS path reads bytes 72 to 79 from here as the volume number.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=11)> _
            Dim volumeNameFAT32() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Dim fileSystemFAT32() As Byte
        ''' <summary>
        ''' Errors are appended to ErrInfo rather than thrown, so the caller continues with whatever
        ''' arrays were created.
        ''' </summary>
        Public Sub Initialize()
            Try
                ReDim markingFAT32(0 To 1)
                ReDim versionFAT32(0 To 1)
                ReDim firstClusterNumberRootFolderFAT32(0 To 3)
                ReDim fileSystemInfoSectorNumberFAT32(0 To 1)
                ReDim backupDBRSectorNumberFAT32(0 To 1)
                ReDim padding0(0 To 3)
                ReDim mirrorStartLcnMFT(0 To 7)
                sectorsPerFileRecord = 0
                unused = 0
                extendBootMarkingFAT32 = 0
                ReDim volumeNumberFAT32(0 To 3)
                ReDim volumeNameFAT32(0 To 10)
                ReDim fileSystemFAT32(0 To 7)
            Catch ex As Exception
                ErrInfo &= "modDBR<EXTENDED_BIOS_PARAMETERS_BLOCK_Initialize>: " & ex.ToString & vbCrLf
            End Try
        End Sub
    End Structure


    ''' <summary>
    ''' Whole 512-byte sector: 3 + 8 + 29 + 50 + 420 + 2. Changing any SizeConst here or in the
    ''' nested blocks shifts every later offset that FormatDBR reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure DOS_BOOT_RECORD
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
            Dim wJump() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Dim wOEMID() As Byte
        Dim wBPB As BIOS_PARAMETERS_BLOCK
        Dim wEBPB As EXTENDED_BIOS_PARAMETERS_BLOCK
        ''' <summary>
        ''' Offsets 90 to 509, carried only to keep the signature at 510.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=420)> _
            Dim bootStrap() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Dim ends() As Byte
        ''' <summary>
        ''' Creates every array, including those of the nested blocks, at its marshaled size.
        ''' </summary>
        Public Sub Initialize()
            Try
                ReDim wJump(0 To 2)
                ReDim wOEMID(0 To 7)
                ReDim bootStrap(0 To 419)
                ReDim ends(0 To 1)
                wBPB.Initialize()
                wEBPB.Initialize()
            Catch ex As Exception
                ErrInfo &= "modDBR<DOS_BOOT_RECORD_Initialize>: " & ex.ToString & vbCrLf
            End Try
        End Sub
    End Structure

End Module
