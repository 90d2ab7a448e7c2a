Module modNTFS
    'Return value of Length MFT information item
    Public Function GetFileRecordSectorsNTFS(ByVal fileRecordNum As Long, ByVal pointerMFT As Integer, ByVal pPartition As Integer) As Long
        Const functionReturnValueOnError As Long = -1
        ' -1 stays the result if the first assignment throws, for example when pPartition or
        ' pointerMFT is 0 or larger than the DBR or MFT tables, since both are used as 1-based
        ' indexes.
        GetFileRecordSectorsNTFS = functionReturnValueOnError

        Try
            ' Starts from the partition's first absolute sector and adds the cluMFT entry of the
            ' MFT fragment pointerMFT; the entry is added without any multiplication by
            ' sectorsPerCluster, so here it counts sectors from the partition start.
            GetFileRecordSectorsNTFS = drvFul.DBR(pPartition - 1).absoluteSectorsNum + drvFul.MFT(pPartition - 1).cluMFT(pointerMFT - 1)
            ' Each record after the fragment's first record number, startRecNumMFT, adds
            ' sectorsPerFileRecord sectors. Example: absoluteSectorsNum 2048, cluMFT entry
            ' 6291456, startRecNumMFT 0, record 5 and 2 sectors per record give 2048 + 6291456 + 5
            ' * 2 = 6293514, the sector that ReadFileRecordSectorsNTFS then seeks to.
            GetFileRecordSectorsNTFS = GetFileRecordSectorsNTFS + (fileRecordNum - drvFul.MFT(pPartition - 1).startRecNumMFT(pointerMFT - 1)) * drvFul.DBR(pPartition - 1).sectorsPerFileRecord
        Catch ex As Exception
            ' Errors are appended to the shared ErrInfo text, tagged with module and function
            ' name, and the function returns normally with its error value; every Catch in this
            ' module follows this pattern.
            ErrInfo = ErrInfo & "modNTFS<GetFileRecordSectorsNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Read Multi-Sectors in a file record
    Public Function ReadFileRecordSectorsNTFS(ByRef dataBytes() As Byte, ByVal fileSectorNum As Long, ByVal bytesPerMFTRecord As Integer, ByVal pPartition As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        ReadFileRecordSectorsNTFS = functionReturnValueOnError

        ' Seeks hDisk to the byte offset fileSectorNum * bytesPerSector and reads
        ' bytesPerMFTRecord bytes into dataBytes, which must already hold at least that many
        ' bytes; returns 0 when both steps succeed and -1 when either fails or throws.
        Try
            'Move the pointer to beginning sector of the file
            If FxSetFilePointer(hDisk, fileSectorNum * drvFul.bytesPerSector, 0) = False Then
                ' A failed seek ends here before any read, so dataBytes keeps whatever it held
                ' before the call.
                ErrInfo = ErrInfo & "modNTFS<ReadFileRecordSectorsNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                ReadFileRecordSectorsNTFS = functionReturnValueOnError
                Exit Function
            End If

            'Read sectors of each fixed file record
            If ReadFile(hDisk, dataBytes, bytesPerMFTRecord, 0, 0) = 0 Then
                ' ReadFile reports failure by returning 0. Callers in this module pass
                ' sectorsPerFileRecord * bytesPerSector as the length, so one whole record lands
                ' at index 0 of the buffer, where the absolute offsets used later expect it.
                ErrInfo = ErrInfo & "modNTFS<ReadFileRecordSectorsNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                ReadFileRecordSectorsNTFS = functionReturnValueOnError
                Exit Function
            End If
            ReadFileRecordSectorsNTFS = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ReadFileRecordSectorsNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Check & Get File Record
    Public Function CheckFileRecordNTFS(ByRef dataBytes() As Byte, ByRef fileRecordNum As Long, ByVal pointerInBlock As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        CheckFileRecordNTFS = functionReturnValueOnError

        ' Tests whether a file record starts at pointerInBlock inside a larger block. On a match
        ' it returns 0 and writes the record's own number into fileRecordNum; on no match it
        ' returns -1 and leaves fileRecordNum untouched.
        Try
            'Check "FILE" attribute
            If dataBytes(pointerInBlock + 0) <> &H46S Or _
            dataBytes(pointerInBlock + 1) <> &H49S Or _
            dataBytes(pointerInBlock + 2) <> &H4CS Or _
            dataBytes(pointerInBlock + 3) <> &H45S Or _
            (dataBytes(pointerInBlock + 4) <> &H30S And _
            dataBytes(pointerInBlock + 4) <> &H2AS) Then
                ' The first four bytes must spell FILE and the fifth byte must be one of the two
                ' accepted values; any other byte gives -1, and a position too close to the end of
                ' dataBytes raises, is logged below and also gives -1.
                Exit Function
            End If
            'Get file record number
            fileRecordNum = dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_FILE_RECORD)) + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_FILE_RECORD) + 1S) * 256& + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_FILE_RECORD) + 2S) * 65536& + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_FILE_RECORD) + 3S) * 16777216&
            ' The number is the little-endian 32-bit value at record offset 44
            ' (OFFSET_FILERECORD_GET_MFT_FILE_RECORD): bytes 10 27 00 00 give 16 + 39 * 256 =
            ' 10000. Only these four bytes are read, so the value lies between 0 and 4294967295.
            CheckFileRecordNTFS = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CheckFileRecordNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Get File Directory Type Of NTFS
    Public Function GetFileDirectoryTypeNTFS(ByRef dataBytes() As Byte, ByVal pointerInBlock As Integer) As FILE_DIR_FLAG_NTFS
        ' The flag is the single byte at record offset 22. This read sits outside the Try, so an
        ' index past the end of dataBytes raises to the caller instead of being logged.
        GetFileDirectoryTypeNTFS = CType(dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_FILE_DIRECTORY_FLAG)), FILE_DIR_FLAG_NTFS)
        Try
            ' Values 0, 1, 2, 3, 5 and 13 are masked with And 3 (the value of LOST_DIR), keeping
            ' the two low bits: 0 to 3 come back unchanged, while 5 And 3 = 1 and 13 And 3 = 1, so
            ' both unknown flags are returned as LOST_FILE.
            Select Case GetFileDirectoryTypeNTFS
                Case FILE_DIR_FLAG_NTFS.DEL_FILE, _
                FILE_DIR_FLAG_NTFS.LOST_FILE, _
                FILE_DIR_FLAG_NTFS.DEL_DIR, _
                FILE_DIR_FLAG_NTFS.LOST_DIR, _
                FILE_DIR_FLAG_NTFS.UNKNOWN1_FLAG, _
                FILE_DIR_FLAG_NTFS.UNKNOWN2_FLAG
                    GetFileDirectoryTypeNTFS = GetFileDirectoryTypeNTFS And FILE_DIR_FLAG_NTFS.LOST_DIR
                Case Else
                    ' Any other byte, for example 4 or 7, gives NONE_FLAG (-1); SaveFolderNTFS
                    ' then stores nothing and returns -1, and SaveFileNTFS stores nothing.
                    GetFileDirectoryTypeNTFS = FILE_DIR_FLAG_NTFS.NONE_FLAG
            End Select
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetFileDirectoryTypeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Check modified values of each fixed file record
    Public Function CheckModifiedValueNTFS(ByRef dataBytes() As Byte, ByVal pointerInBlock As Integer, ByVal pPartition As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        CheckModifiedValueNTFS = functionReturnValueOnError

        ' Checks and restores the modified values of one file record at pointerInBlock, in place.
        ' The record is taken to be bytesPerSector * sectorsPerFileRecord bytes long and split
        ' into strides of ModifiedValueStride (512) bytes. Returns 0 after every stride is
        ' restored, and -1 when the count or any check value does not match, or on an exception.
        Try
            'Parse modified values
            Dim modifiedNumber As Integer = dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MODIFIED_VALUE_NUMBER))
            ' Only the low byte at record offset 6 is read as the count, which must equal strides
            ' + 1: for 2 sectors of 512 bytes that is 1024 \ 512 + 1 = 3, one check value plus one
            ' saved pair per stride.
            If modifiedNumber <> (drvFul.bytesPerSector * drvFul.DBR(pPartition - 1).sectorsPerFileRecord \ ModifiedValueStride + 1S) Then
                Exit Function
            End If

            'Read Modified Values and Check Modified Values in File Record
            Dim extractModifiedValue(modifiedNumber * 2S - 1) As Byte
            Dim i As Integer
            For i = 0 To modifiedNumber * 2S - 1
                ' The array start is read again on each pass. Bytes 0 and 1 are the check value
                ' and bytes 2i and 2i + 1 are the saved pair of stride i.
                extractModifiedValue(i) = dataBytes(pointerInBlock + dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MODIFIED_VALUE)) + i)
            Next
            ' The last two bytes of every stride must equal the check value. All strides are
            ' checked before any is written, so a record that fails the check leaves this function
            ' with its bytes unchanged.
            For i = 1 To drvFul.bytesPerSector * drvFul.DBR(pPartition - 1).sectorsPerFileRecord \ ModifiedValueStride
                If extractModifiedValue(0S) <> dataBytes(pointerInBlock + ModifiedValueStride * i - 2S) Or _
                extractModifiedValue(1S) <> dataBytes(pointerInBlock + ModifiedValueStride * i - 1S) Then
                    Exit Function
                End If
            Next

            'Modify current modified values for each fixed file record
            For i = 1 To drvFul.bytesPerSector * drvFul.DBR(pPartition - 1).sectorsPerFileRecord \ ModifiedValueStride
                ' Stride i (counted from 1) ends at pointerInBlock + 512 * i, and its last two
                ' bytes get saved pair i back. Example for a 1024-byte record: bytes 510 and 511
                ' get array entries 2 and 3, bytes 1022 and 1023 get entries 4 and 5.
                dataBytes(pointerInBlock + ModifiedValueStride * i - 2S) = extractModifiedValue(2S * i)
                dataBytes(pointerInBlock + ModifiedValueStride * i - 1S) = extractModifiedValue(2S * i + 1S)
            Next
            CheckModifiedValueNTFS = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CheckModifiedValueNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Get Modified Time of 0X10 Attribute
    Public Function Check0X10NTFS(ByRef dataBytes() As Byte, ByVal header0X10 As Integer, ByRef modifiedTime As String) As Integer
        Const functionReturnValueOnError As Integer = -1
        ' BHFI serves only as a holder for one FILETIME, its ftCreationTime field, which carries
        ' whichever time stamp is being converted below.
        Dim BHFI As BY_HANDLE_FILE_INFORMATION
        ' Reads the modified time of the 0x10 attribute at header0X10 into modifiedTime and
        ' returns the position of the attribute after it. If a 0x20 attribute is there instead,
        ' nothing is read and header0X10 is returned unchanged, so the next check starts on it;
        ' four 0xFF bytes or any other type give -1 and leave modifiedTime untouched.
        Check0X10NTFS = functionReturnValueOnError

        Try
            'Check "FFFFFFFF" attribute
            If dataBytes(header0X10) = &HFFS And _
            dataBytes(header0X10 + 1S) = &HFFS And _
            dataBytes(header0X10 + 2S) = &HFFS And _
            dataBytes(header0X10 + 3S) = &HFFS Then
                ' Four 0xFF bytes at an attribute position end the attribute list, so the record
                ' has no attribute to read here.
                Exit Function
            End If
            'Check "10000000" or "20000000" attribute
            Dim pointer0X10 As Integer
            If dataBytes(header0X10) = &H10S And _
            dataBytes(header0X10 + 1S) = 0 And _
            dataBytes(header0X10 + 2S) = 0 And _
            dataBytes(header0X10 + 3S) = 0 Then
                'Get now header position of 0X10 information
                Dim contentLengthOfheaderInfo As Integer = dataBytes(header0X10 + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
                ' Only the low byte of the header-length field at offset 20 is read; the body of
                ' the attribute starts that many bytes after header0X10.
                Dim beginPosOfHeaderInfo As Integer = header0X10 + contentLengthOfheaderInfo
                ' The time used sits 8 bytes into the body as a 64-bit little-endian FILETIME;
                ' OFFSET_0X10_BODY_GET_FILE_CREATE_TIME (0) is used only in the fallback below.
                Dim beginPosOfModifiedTime As Integer = beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_BODY_GET_FILE_MODIFIED_TIME)
                'Get modified time
                Dim finalBuffer As UInteger
                Dim st As SYSTEMTIME
                ' Bytes 4 to 7 form the high 32 bits. The UInteger arithmetic keeps halves above
                ' 2147483647 from overflowing, which Integer arithmetic would not.
                finalBuffer = dataBytes(beginPosOfModifiedTime + 4S) + dataBytes(beginPosOfModifiedTime + 5S) * 256UI + _
                dataBytes(beginPosOfModifiedTime + 6S) * 65536UI + dataBytes(beginPosOfModifiedTime + 7S) * 16777216UI
                BHFI.ftCreationTime.dwHighDateTime = finalBuffer
                ' Bytes 0 to 3 form the low 32 bits of the same FILETIME.
                finalBuffer = dataBytes(beginPosOfModifiedTime) + dataBytes(beginPosOfModifiedTime + 1S) * 256UI + _
                dataBytes(beginPosOfModifiedTime + 2S) * 65536UI + dataBytes(beginPosOfModifiedTime + 3S) * 16777216UI
                BHFI.ftCreationTime.dwLowDateTime = finalBuffer
                ' FileTimeToSystemTime splits the 64-bit value into year, month, day, hour, minute
                ' and second fields of st; the Windows call applies no time zone shift of its own.
                FileTimeToSystemTime(BHFI.ftCreationTime, st)
                Dim dT As DateTime
                Try
                    ' timeBias minutes are taken off through TimeSerial, which carries a minute
                    ' count out of range into the hour: 10:05 with a timeBias of 10 becomes 9:55.
                    ' Date and time are joined as text in the current culture and parsed back with
                    ' the same culture.
                    dT = DateTime.Parse(DateSerial(st.wYear, st.wMonth, st.wDay) & " " & TimeSerial(st.wHour, st.wMinute - timeBias, st.wSecond))
                Catch 'Catch negative time
                    ' Any exception while building or parsing the modified time falls back to the
                    ' creation time at body offset 0, converted the same way. If that fails as
                    ' well, the exception reaches the outer Catch and the result stays -1.
                    beginPosOfModifiedTime = beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_BODY_GET_FILE_CREATE_TIME)
                    'Get create time
                    finalBuffer = dataBytes(beginPosOfModifiedTime + 4S) + dataBytes(beginPosOfModifiedTime + 5S) * 256UI + _
                    dataBytes(beginPosOfModifiedTime + 6S) * 65536UI + dataBytes(beginPosOfModifiedTime + 7S) * 16777216UI
                    BHFI.ftCreationTime.dwHighDateTime = finalBuffer
                    finalBuffer = dataBytes(beginPosOfModifiedTime) + dataBytes(beginPosOfModifiedTime + 1S) * 256UI + _
                    dataBytes(beginPosOfModifiedTime + 2S) * 65536UI + dataBytes(beginPosOfModifiedTime + 3S) * 16777216UI
                    BHFI.ftCreationTime.dwLowDateTime = finalBuffer
                    FileTimeToSystemTime(BHFI.ftCreationTime, st)
                    dT = DateTime.Parse(DateSerial(st.wYear, st.wMonth, st.wDay) & " " & TimeSerial(st.wHour, st.wMinute - timeBias, st.wSecond))
                End Try
                ' ToLocalTime treats the parsed value, whose Kind is Unspecified, as UTC and
                ' shifts it by the local offset; the result is then formatted as yyyy/MM/dd
                ' HH:mm:ss.
                modifiedTime = Format(dT.ToLocalTime(), "yyyy/MM/dd HH:mm:ss")
                'Find pointer of next attribute
                Dim lengthOf0X10 As Integer = dataBytes(header0X10 + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH)) + _
                dataBytes(header0X10 + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH) + 1S) * 256
                ' The next attribute starts after the two-byte length at offset 4: a 0x10
                ' attribute at position 56 with length 96 sends the next check to 152.
                pointer0X10 = header0X10 + lengthOf0X10
            ElseIf dataBytes(header0X10) = &H20S And _
            dataBytes(header0X10 + 1S) = 0 And _
            dataBytes(header0X10 + 2S) = 0 And _
            dataBytes(header0X10 + 3S) = 0 Then
                ' A 0x20 attribute here means the record has no 0x10 attribute; the position is
                ' passed on unchanged and modifiedTime keeps its old value.
                pointer0X10 = header0X10
            Else
                ' Any other type ends the walk here with -1.
                Exit Function
            End If
            Check0X10NTFS = pointer0X10
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X10NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Handles a 0x20 attribute at header0X20, whose body is a list of entries naming other
    ''' attribute types. It sets bFound0X20, steps over the 0x10, 0x30 and 0x40 entries, and for the
    ''' first 0x80 entry reads the file record that entry names and puts the real size found there
    ''' into lengthDataRunFile. It returns the position after the 0x20 attribute, header0X20 itself
    ''' when another type is there, and -1 when that record cannot be read or the list marks a lost
    ''' small file.
    ''' </summary>
    Public Function Check0X20NTFS(ByRef dataBytes() As Byte, ByVal header0X20 As Integer, ByRef bFound0X20 As Boolean, ByRef lengthDataRunFile As Long, ByVal pointerMFT As Integer, ByVal pPartition As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        Check0X20NTFS = functionReturnValueOnError

        Try
            'Check "20000000" attribute
            Dim pointer0X20 As Integer
            If dataBytes(header0X20) <> &H20S Or _
            dataBytes(header0X20 + 1S) <> 0 Or _
            dataBytes(header0X20 + 2S) <> 0 Or _
            dataBytes(header0X20 + 3S) <> 0 Then
                ' Not a 0x20 attribute: the position is returned unchanged so the 0x30 check can
                ' start on it, and bFound0X20 keeps its old value.
                pointer0X20 = header0X20
                Check0X20NTFS = pointer0X20
                Exit Function
            End If
            ' Set before the body is walked, so it stays True even when a later step returns -1.
            bFound0X20 = True
            'Find pointer of next attribute
            Dim lengthOf0X20 As Integer
            ' A zero in the two bytes at offset 20 means there is no list to walk; the attribute
            ' is then simply stepped over by its length.
            If (dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
            dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256) <> 0 Then
                'Get now header position of 0X20 information
                Dim beginPosOfHeaderInfo As Integer = header0X20 + dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
                dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256
                'If already exist 0X10 attribute
                If dataBytes(beginPosOfHeaderInfo) = &H10S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0 Then
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH))
                    ' Each list entry carries its own length at offset 4, of which only the low
                    ' byte is read here. At most one 0x10 entry is stepped over; the 0x30 and 0x40
                    ' entries below are stepped over in any number.
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                End If
                'If already exist 0X30 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H30S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'If not already exist 0X40 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H40S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'Find 0X80 attribute
                Dim recordNum As Long = 0
                ' Only the first 0x80 entry is followed; later 0x80 entries are just stepped over,
                ' so lengthDataRunFile comes from the first named record alone.
                Dim bFound0X80 As Boolean = False
                Do While dataBytes(beginPosOfHeaderInfo) = &H80S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    If bFound0X80 = False Then
                        'Get record number
                        recordNum = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM)) + _
                        dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM) + 1S) * 256& + _
                        dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM) + 2S) * 65536& + _
                        dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM) + 3S) * 16777216&
                        'Get file record of each data-run file of multi-times inside 0X20 attribute
                        Dim lengthBlock As Integer = drvFul.DBR(pPartition - 1).sectorsPerFileRecord * drvFul.bytesPerSector
                        ' A buffer of one record, bytesPerSector * sectorsPerFileRecord bytes, for
                        ' example 512 * 2 = 1024.
                        Dim dataBytesFileRecord(lengthBlock - 1) As Byte
                        Dim head0X80 As Integer
                        ' The record number read from offset 16 of the entry is turned into a
                        ' sector by GetFileRecordSectorsNTFS within the same MFT fragment
                        ' pointerMFT as the record being scanned.
                        If ReadFileRecordSectorsNTFS(dataBytesFileRecord, _
                        GetFileRecordSectorsNTFS(recordNum, pointerMFT, pPartition), _
                        lengthBlock, _
                        pPartition) = functionReturnValueOnError Then
                            ' A failed read returns -1 at once and leaves lengthDataRunFile as it
                            ' was.
                            Exit Function
                        End If
                        ' The named record is restored in place so that a size field crossing a
                        ' 512-byte stride boundary holds its real bytes; the check's result is not
                        ' tested before the size is read.
                        CheckModifiedValueNTFS(dataBytesFileRecord, 0S, pPartition)
                        'Get first attribute position
                        head0X80 = dataBytesFileRecord(CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
                        ' The low byte at record offset 20 gives the first attribute, which is
                        ' read as the 0x80 attribute; the real size is the five little-endian
                        ' bytes at its offset 48, so sizes up to 2^40 - 1 are kept. Example: bytes
                        ' 00 00 10 00 00 give 0x10 * 65536 = 1048576.
                        lengthDataRunFile = dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE)) + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 1S) * 256& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 2S) * 65536& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 3S) * 16777216& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 4S) * 4294967296&
                    End If
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
                    dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256
                    ' Steps over the 0x80 entry by its two-byte length at offset 4, whether or not
                    ' it was the one followed.
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                    bFound0X80 = True
                Loop
                'If not yet found 0X80 information
                If bFound0X80 = False Then
                    'Initialize useful variables
                    Dim find0X90 As Boolean = False
                    Dim find0XA0 As Boolean = False
                    ' With no 0x80 entry, the first 0x90 entry and the first 0xA0 entry are read
                    ' instead: the four bytes at offset 16 of each. The 0xA0 entries are read
                    ' through the 0x90 offsets, whose values 16 and 4 serve for both.
                    Dim valueFor0X90 As Long = 0S
                    Dim valueFor0XA0 As Long = 0S
                    'Find 0X90 attribute
                    Do While dataBytes(beginPosOfHeaderInfo) = &H90S And _
                    dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                    dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                    dataBytes(beginPosOfHeaderInfo + 3S) = 0
                        ' Only the first entry of each type gives a value; later entries of the
                        ' same type are only stepped over by the low byte of their length.
                        If find0X90 = False Then
                            valueFor0X90 = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH)) + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 1S) * 256& + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 2S) * 65536& + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 3S) * 16777216&
                        End If
                        Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_0X90_LENGTH))
                        beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                        find0X90 = True
                    Loop
                    'Find 0XA0 attribute
                    Do While dataBytes(beginPosOfHeaderInfo) = &HA0S And _
                    dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                    dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                    dataBytes(beginPosOfHeaderInfo + 3S) = 0
                        If find0XA0 = False Then
                            valueFor0XA0 = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH)) + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 1S) * 256& + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 2S) * 65536& + _
                            dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_BODY_LENGTH) + 3S) * 16777216&
                        End If
                        Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X90_GET_0X90_LENGTH))
                        beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                        find0XA0 = True
                    Loop
                    'If a record is lost and is a small file, but not both record and function reture value be zero
                    Dim bIsExactlyLostSmallFile As Boolean = False
                    ' The record counts as a lost small file when both types were found and both
                    ' values are 0, when only 0x90 was found with value 0, or when only 0xA0 was
                    ' found, whatever its value. With neither type found, or with a nonzero 0x90
                    ' value, the walk goes on normally.
                    If find0X90 = True And find0XA0 = True Then
                        If valueFor0X90 = 0S And valueFor0XA0 = 0S Then
                            bIsExactlyLostSmallFile = True
                        End If
                    ElseIf find0X90 = True And find0XA0 = False Then
                        If valueFor0X90 = 0S Then
                            bIsExactlyLostSmallFile = True
                        End If
                    ElseIf find0X90 = False And find0XA0 = True Then
                        bIsExactlyLostSmallFile = True
                    End If
                    If bIsExactlyLostSmallFile = True Then
                        ' Such a record is logged and -1 is returned instead of the next position.
                        ErrInfo = ErrInfo & "modNTFS<Check0X20NTFS>: Some errors have been occured while reading sector data" & vbCrLf
                        Exit Function
                    End If
                End If
            End If
            'Skips to the next attribute
            lengthOf0X20 = dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_LENGTH)) + _
            dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_LENGTH) + 1S) * 256
            ' The next position is header0X20 plus the two-byte length at offset 4: a 0x20
            ' attribute at 152 with length 40 gives 192.
            pointer0X20 = header0X20 + lengthOf0X20
            Check0X20NTFS = pointer0X20
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X20NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Reads every consecutive 0x30 attribute from header0X30 into BFRN and returns the position of
    ''' the first attribute of another type. Each one overwrites curParentRecordNumber, so the last
    ''' one's value remains, while curFileName is set from the first name found and later replaced
    ''' only by a name whose type is not DOS. Returns -1 for a name failing the character check, a
    ''' non-resident or named 0x30 attribute, a zero attribute length, or an exception.
    ''' </summary>
    Public Function Check0X30NTFS(ByRef dataBytes() As Byte, ByVal header0X30 As Integer, ByRef BFRN As BLK_FILE_REC_NTFS) As Integer
        Const functionReturnValueOnError As Integer = -1
        Check0X30NTFS = functionReturnValueOnError

        Try
            'Check back the file name and will parse the file name and file parent record number
            Dim pointer0X30 As Integer
            Dim pointer0X30Body As Integer
            Dim contentLengthOfheaderInfo As Integer
            Dim lengthOf0X30 As Integer
            While dataBytes(header0X30) = &H30S And _
            dataBytes(header0X30 + 1S) = 0 And _
            dataBytes(header0X30 + 2S) = 0 And _
            dataBytes(header0X30 + 3S) = 0
                ' Only the low byte of the header length at offset 20 is read; the body starts
                ' that many bytes after the attribute start.
                contentLengthOfheaderInfo = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_HEADER_LENGTH))
                ' The first four bytes of the body are read little-endian as the parent record
                ' number, so only its low 32 bits are kept.
                pointer0X30Body = header0X30 + contentLengthOfheaderInfo
                'Get parent record number
                BFRN.curParentRecordNumber = dataBytes(pointer0X30Body) + _
                dataBytes(pointer0X30Body + 1S) * 256& + _
                dataBytes(pointer0X30Body + 2S) * 65536& + _
                dataBytes(pointer0X30Body + 3S) * 16777216&
                'Get name space type
                Dim spaceNameType As Integer = dataBytes(pointer0X30Body + CInt(FILE_REC_NTFS.OFFSET_0X30_BODY_GET_FILE_NAME_TYPE))
                ' With a name already held, a DOS-type name never replaces it, whatever order the
                ' attributes come in; a name of another type does. The name type is the byte at
                ' body offset 65.
                If Not BFRN.curFileName Is Nothing Then
                    If spaceNameType <> CInt(SPACE_FILE_NAME_NTFS.DOS) Then
                        'Get flag for no resident or resident file attribute
                        Dim flagNoResidentOrResident As Integer = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_RESIDENT_FLAG))
                        ' Byte 8 is the resident flag (0 resident, 1 not) and byte 9 the length of
                        ' the attribute's own name; only a resident attribute with no name of its
                        ' own yields a file name, and the other three combinations end with -1.
                        Dim flagNamedOrunnamed As Integer = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_FILE_NAME_ATTRIB))
                        'Get body length of attribute 0X30
                        Dim lengthName As Integer = 2S * dataBytes(pointer0X30Body + CInt(FILE_REC_NTFS.OFFSET_0X30_BODY_GET_FILE_NAME_LENGTH))
                        ' The length byte at body offset 64 counts 2-byte characters, so
                        ' lengthName doubles it: 7 characters give 14 bytes, starting at body
                        ' offset 66.
                        Dim pointerName As Integer = pointer0X30Body + CInt(FILE_REC_NTFS.OFFSET_0X30_BODY_GET_FILE_NAME)
                        If flagNoResidentOrResident = 0S And flagNamedOrunnamed = 0S Then
                            'Check unicode
                            For i As Integer = 0 To (lengthName - 2S) \ 2S
                                ' Runs over each 2-byte character, i from 0 to length - 1. A Byte
                                ' compared with Nothing is compared with 0, so only characters
                                ' whose first (low) byte is 0 are checked, and their high byte
                                ' must lie in 0x21 to 0xA8 or 0xE0 to 0xF0: bytes 00 4E pass,
                                ' while 00 00 or 00 01 reject the whole call with -1.
                                If dataBytes(pointerName + i * 2S) = Nothing Then
                                    If Not ((dataBytes(pointerName + (i * 2S) + 1S) >= &H21S And _
                                    dataBytes(pointerName + (i * 2S) + 1S) <= &HA8S) Or _
                                    (dataBytes(pointerName + (i * 2S) + 1S) >= &HE0S And _
                                    dataBytes(pointerName + (i * 2S) + 1S) <= &HF0S)) Then
                                        Check0X30NTFS = functionReturnValueOnError
                                        Exit Function
                                    End If
                                End If
                            Next
                            ' For an empty name lengthName is 0, the check loop runs no pass, and
                            ' fileName(-1) is an array of length 0, so the name becomes an empty
                            ' string.
                            Dim fileName(lengthName - 1S) As Byte
                            ' The array is pinned so Marshal.Copy can write through its raw
                            ' address without the collector moving it; the handle is freed right
                            ' after the copy.
                            Dim fileNameHandle As GCHandle = GCHandle.Alloc(fileName, GCHandleType.Pinned)
                            Dim fileNamePtr As IntPtr = fileNameHandle.AddrOfPinnedObject()
                            Runtime.InteropServices.Marshal.Copy(dataBytes, pointerName, fileNamePtr, lengthName)
                            If fileNameHandle.IsAllocated Then
                                fileNameHandle.Free()
                            End If
                            fileNamePtr = Nothing
                            fileNameHandle = Nothing
                            ' The copied bytes are decoded as UTF-16 little-endian, which is what
                            ' Encoding.Unicode reads.
                            BFRN.curFileName = System.Text.Encoding.Unicode.GetString(fileName)
                        ElseIf flagNoResidentOrResident = 0S And flagNamedOrunnamed <> 0S Then
                            ' Resident but carrying a name of its own: logged, and the result
                            ' stays -1.
                            ErrInfo = ErrInfo & "modNTFS<Check0X30NTFS>: Some errors have been occured while reading named and resident file" & vbCrLf
                            Exit Function
                        ElseIf flagNoResidentOrResident = 1S And flagNamedOrunnamed = 0S Then
                            ErrInfo = ErrInfo & "modNTFS<Check0X30NTFS>: Some errors have been occured while reading unnamed and no-resident file" & vbCrLf
                            Exit Function
                        ElseIf flagNoResidentOrResident = 1S And flagNamedOrunnamed <> 0S Then
                            ' Non-resident with a name of its own: -1 without a log entry.
                            Exit Function
                        End If
                    End If
                Else
                    'Get flag for no resident or resident file attribute
                    Dim flagNoResidentOrResident As Integer = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_RESIDENT_FLAG))
                    ' Same reading as in the branch above, used while BFRN has no name yet; the
                    ' name type is not tested here, so the first 0x30 attribute's name is taken
                    ' whatever its type, DOS included.
                    Dim flagNamedOrunnamed As Integer = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_FILE_NAME_ATTRIB))
                    'Get body length of attribute 0X30
                    Dim lengthName As Integer = 2S * dataBytes(pointer0X30Body + CInt(FILE_REC_NTFS.OFFSET_0X30_BODY_GET_FILE_NAME_LENGTH))
                    Dim pointerName As Integer = pointer0X30Body + CInt(FILE_REC_NTFS.OFFSET_0X30_BODY_GET_FILE_NAME)
                    If flagNoResidentOrResident = 0S And flagNamedOrunnamed = 0S Then
                        'Check unicode
                        For i As Integer = 0 To (lengthName - 2S) \ 2S
                            ' Same character check as above: a character with low byte 0 needs a
                            ' high byte in 0x21 to 0xA8 or 0xE0 to 0xF0.
                            If dataBytes(pointerName + i * 2S) = Nothing Then
                                If Not ((dataBytes(pointerName + (i * 2S) + 1S) >= &H21S And _
                                dataBytes(pointerName + (i * 2S) + 1S) <= &HA8S) Or _
                                (dataBytes(pointerName + (i * 2S) + 1S) >= &HE0S And _
                                dataBytes(pointerName + (i * 2S) + 1S) <= &HF0S)) Then
                                    Check0X30NTFS = functionReturnValueOnError
                                    Exit Function
                                End If
                            End If
                        Next
                        Dim fileName(lengthName - 1S) As Byte
                        Dim fileNameHandle As GCHandle = GCHandle.Alloc(fileName, GCHandleType.Pinned)
                        Dim fileNamePtr As IntPtr = fileNameHandle.AddrOfPinnedObject()
                        Runtime.InteropServices.Marshal.Copy(dataBytes, pointerName, fileNamePtr, lengthName)
                        If fileNameHandle.IsAllocated Then
                            fileNameHandle.Free()
                        End If
                        fileNamePtr = Nothing
                        fileNameHandle = Nothing
                        BFRN.curFileName = System.Text.Encoding.Unicode.GetString(fileName)
                    ElseIf flagNoResidentOrResident = 0S And flagNamedOrunnamed <> 0S Then
                        ErrInfo = ErrInfo & "modNTFS<Check0X30NTFS>: Some errors have been occured while reading named and resident file" & vbCrLf
                        Exit Function
                    ElseIf flagNoResidentOrResident = 1S And flagNamedOrunnamed = 0S Then
                        ErrInfo = ErrInfo & "modNTFS<Check0X30NTFS>: Some errors have been occured while reading unnamed and no-resident file" & vbCrLf
                        Exit Function
                    ElseIf flagNoResidentOrResident = 1S And flagNamedOrunnamed <> 0S Then
                        Exit Function
                    End If
                End If
                'Skips to the next attribute
                lengthOf0X30 = dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH)) + _
                dataBytes(header0X30 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH) + 1S) * 256
                ' A zero length would leave header0X30 where it is and repeat the same attribute
                ' forever, so it ends the call with -1.
                If lengthOf0X30 = 0S Then
                    Exit Function
                End If
                ' Example: a 0x30 attribute at 192 with length 104 moves the position to 296,
                ' where the loop tests for another 0x30 attribute.
                header0X30 = header0X30 + lengthOf0X30
            End While
            'Skips to the next attribute
            pointer0X30 = header0X30
            ' The first position that is not a 0x30 attribute, or header0X30 unchanged when no
            ' 0x30 attribute was there.
            Check0X30NTFS = pointer0X30
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X30NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Check 0X40 Attribute
    Public Function Check0X40NTFS(ByRef dataBytes() As Byte, ByVal header0X40 As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        Check0X40NTFS = functionReturnValueOnError

        ' Steps over one 0x40 attribute: returns header0X40 plus its two-byte length at offset 4,
        ' or header0X40 unchanged for any other type. A second 0x40 attribute right after would be
        ' returned as the next position.
        Try
            'Check "40000000" attribute
            Dim pointer0X40 As Integer
            If dataBytes(header0X40) <> &H40S Or _
            dataBytes(header0X40 + 1S) <> 0 Or _
            dataBytes(header0X40 + 2S) <> 0 Or _
            dataBytes(header0X40 + 3S) <> 0 Then
                pointer0X40 = header0X40
            Else
                Dim lengthOf0X40 As Integer = dataBytes(header0X40 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH)) + _
                dataBytes(header0X40 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH) + 1S) * 256
                'Skips to the next attribute
                pointer0X40 = header0X40 + lengthOf0X40
            End If
            Check0X40NTFS = pointer0X40
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X40NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Check 0X50 Attribute
    Public Function Check0X50NTFS(ByRef dataBytes() As Byte, ByVal header0X50 As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        Check0X50NTFS = functionReturnValueOnError

        ' Same as Check0X40NTFS for type 0x50: one attribute is stepped over by its two-byte
        ' length at offset 4, and any other type returns header0X50 unchanged.
        Try
            'Check "50000000" attribute
            Dim pointer0X50 As Integer
            If dataBytes(header0X50) <> &H50S Or _
            dataBytes(header0X50 + 1S) <> 0 Or _
            dataBytes(header0X50 + 2S) <> 0 Or _
            dataBytes(header0X50 + 3S) <> 0 Then
                pointer0X50 = header0X50
            Else
                Dim lengthOf0X50 As Integer = dataBytes(header0X50 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH)) + _
                dataBytes(header0X50 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH) + 1S) * 256
                'Skips to the next attribute
                pointer0X50 = header0X50 + lengthOf0X50
            End If
            Check0X50NTFS = pointer0X50
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X50NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Check & Parse 0X80 Attribute
    Public Function Check0X80NTFS(ByRef dataBytes() As Byte, ByRef fileRealSize As Long, ByVal pointerInBlock As Integer, ByVal header0X80 As Integer, ByVal pointerSubRecyclerBin As Integer, ByVal pointerDeleteSI As Integer, ByVal pointerMFT As Integer, ByVal pPartition As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        Check0X80NTFS = functionReturnValueOnError

        ' Reads the 0x80 attribute at header0X80 of the record at pointerInBlock and puts the
        ' file's real size into fileRealSize. When pointerSubRecyclerBin is not -1 it also reads
        ' the content as SI or INFO2 data and writes original names into nodes of myRecycler.
        ' Returns 0 when a case is handled, header0X80 unchanged for another type, and -1 for a
        ' record holding only this attribute, a non-resident named attribute, a failure or an
        ' exception.
        Try
            'Check "80000000" attribute
            Dim pointer0X80 As Integer
            If dataBytes(header0X80) <> &H80S Or _
            dataBytes(header0X80 + 1S) <> 0 Or _
            dataBytes(header0X80 + 2S) <> 0 Or _
            dataBytes(header0X80 + 3S) <> 0 Then
                ' Not a 0x80 attribute: fileRealSize is left unchanged and the position is passed
                ' back.
                pointer0X80 = header0X80
                Check0X80NTFS = pointer0X80
                Exit Function
            End If
            'Check dummy block
            Dim realLengthOfRecordHeader As Long = dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_REAL_LENGTH)) + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_REAL_LENGTH) + 1S) * 256& + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_REAL_LENGTH) + 2S) * 65536& + _
            dataBytes(pointerInBlock + CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_MFT_REAL_LENGTH) + 3S) * 16777216&
            ' The two bytes at record offset 20 give the first attribute's offset; they are added
            ' to this attribute's four-byte length at offset 4 and to 8.
            Dim lengthOfHeaderPlusModified As Integer = dataBytes(pointerInBlock + 20S) + dataBytes(pointerInBlock + 21S) * 256
            Dim lengthOf0X80 As Long = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 2S) * 65536& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 3S) * 16777216&
            ' When the record's used length, the four bytes at record offset 24, equals that sum,
            ' this 0x80 attribute fills all the attribute space but the last 8 bytes, and the
            ' record is passed over with -1. Example: first attribute at 56 and a 0x80 length of
            ' 72 reject a used length of 136.
            If realLengthOfRecordHeader = lengthOfHeaderPlusModified + lengthOf0X80 + &H8S Then
                Exit Function
            End If
            'Read content from 0X80 header
            Dim flagNameResidentOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FLAG))
            ' Byte 8 is the resident flag and byte 9 the length of the attribute's own name, as in
            ' the 0x30 attribute; the four combinations are handled below.
            Dim flagNameOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_FILE_NAME_ATTRIB))
            'the file is resident file
            If flagNameResidentOrNot = 0S And flagNameOrNot = 0S Then
                'Get real file size
                Dim beginPosOfResidentHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER) + 1S) * 256
                ' The size is read from the two bytes at offset 16, little-endian: 2C 01 gives
                ' 300. The content start computed just above is not used in this branch.
                fileRealSize = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_REAL_SIZE)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_REAL_SIZE) + 1S) * 256
                'Sub-recycler bin for Windows 2000 or XP
                If pointerSubRecyclerBin <> functionReturnValueOnError Then
                    ' With pointerDeleteSI set, the content is read as an SI item: one path is
                    ' read and matched against the SR names of
                    ' recyclerBinDelete(pointerSubRecyclerBin), indexed from 0 here, whereas the
                    ' INFO2 branch below indexes recyclerDelete from 1.
                    If pointerDeleteSI <> functionReturnValueOnError Then
                        Dim sourcePath As String = ""
                        Dim k As Integer
                        ' The path starts at ResidentHeaderLength (24) plus the SI_INFO name
                        ' offset from the attribute start, not at the content offset stored at
                        ' byte 20, and is read as 2-byte characters until one whose low byte is 0.
                        While dataBytes(header0X80 + ResidentHeaderLength + CInt(SI_INFO.OFFSET_HEADER_FILE_NAME) + 2S * k) <> 0S
                            Dim posLowByte As Integer = header0X80 + ResidentHeaderLength + CInt(SI_INFO.OFFSET_HEADER_FILE_NAME) + 2S * k
                            Dim posHighByte As Integer = posLowByte + 1S
                            sourcePath = sourcePath + ChrW(dataBytes(posLowByte) + dataBytes(posHighByte) * 256)
                            k = k + 1S
                        End While
                        'Match name of actual file
                        For i As Integer = 0 To myRecycler.recyclerBinDelete(pointerSubRecyclerBin).pointerSR - 1S
                            ' Names are compared from their third character on, so their first two
                            ' characters may differ; the first SR name that matches gets the text
                            ' and the search stops.
                            If (Mid(myRecycler.recyclerBinDelete(pointerSubRecyclerBin).fileNameSI(pointerDeleteSI), 3S)) = _
                            (Mid(myRecycler.recyclerBinDelete(pointerSubRecyclerBin).fileNameSR(i), 3S)) Then
                                ' The text after the first ':\' is split on '\' and the last part
                                ' kept: 'C:\data\old\report.txt' gives 'report.txt', and a path
                                ' ending in '\' gives an empty text. Without ':\', InStr gives 0
                                ' and splitting starts from the second character.
                                Dim posPreviousFolderName As Integer = InStr(sourcePath, ":\")
                                Dim previousFolderName As String = Mid(sourcePath, posPreviousFolderName + 2S)
                                Dim arryCut() As String = Split(previousFolderName, "\")
                                previousFolderName = arryCut(UBound(arryCut))
                                myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSR(i).text = previousFolderName
                                Exit For
                            End If
                        Next
                    Else
                        Dim k As Integer
                        Dim j As Integer
                        ' Otherwise the content is read as INFO2 records of INFO2_RECORD_LENGTH
                        ' (800) bytes, one per entry of recyclerDelete(pointerSubRecyclerBin - 1).
                        ' Their base is the attribute start plus the low byte at offset 20.
                        For i As Integer = 0 To myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).pointer - 1S
                            'Skip empty INFO2 records
                            Do While dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_ASCII) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH)) = 0
                                ' A record whose byte at its offset 20 (OFFSET_HEADER_OF_ASCII) is
                                ' 0 is skipped by raising k. k is never reset between entries, so
                                ' entry i reads record i + k, the i-th non-empty one: with record
                                ' 1 empty, entry 1 reads record 2.
                                k = k + 1S
                                ' The search ends with -1 once the next record's checked byte lies
                                ' beyond position bytesPerSector in dataBytes.
                                If header0X80 + _
                                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                                CInt(INFO2_INFO.OFFSET_HEADER_OF_ASCII) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) > drvFul.bytesPerSector Then
                                    Check0X80NTFS = functionReturnValueOnError
                                    Exit Function
                                End If
                            Loop
                            'Get deleted file number in INFO2_INFO file
                            Dim numberCur As Long = dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_NUMBER) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH)) + dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_NUMBER) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 1S) * 256& + dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_NUMBER) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S) * 65536& + dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_NUMBER) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 3S) * 16777216&
                            'Match file record number of real file
                            For j = 0 To myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).pointer - 1S
                                ' Each recyclerDelete name is cut at its first '.', and the digits
                                ' at the end of the first part are compared with the four-byte
                                ' number at record offset 280. Example: 'Dc12.txt' gives 'Dc12',
                                ' posStart stops at 2 on the 'c', and Mid from 3 gives '12',
                                ' matching number 12.
                                Dim arryCut() As String = Split(myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).fileName(j), ".")
                                Dim posStart As Integer = Len(arryCut(0S))
                                Do While posStart >= 1S
                                    If Not IsNumeric(Mid(arryCut(0S), posStart, 1S)) Then
                                        Exit Do
                                    Else
                                        posStart = posStart - 1S
                                    End If
                                Loop
                                ' On a match j keeps the entry's index through Exit For, and the
                                ' lines below write to cNd(j) and read folderIs(j).
                                If CStr(numberCur) = Mid(arryCut(0S), posStart + 1S) Then
                                    Exit For
                                End If
                            Next
                            Dim fName As String = ""
                            Dim pChar As Integer = 0S
                            While Not (dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_UNICODE) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar) = 0S And _
                            dataBytes(header0X80 + _
                            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) _
                            + CInt(INFO2_INFO.OFFSET_HEADER_OF_UNICODE) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar + 1S) = 0S)
                                ' The original path at record offset 300 is read as 2-byte
                                ' characters until a character whose two bytes are both 0.
                                Dim posLowByte As Integer = header0X80 + _
                                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                                CInt(INFO2_INFO.OFFSET_HEADER_OF_UNICODE) + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar
                                Dim posHighByte As Integer = posLowByte + 1S
                                fName = fName + ChrW(dataBytes(posLowByte) + dataBytes(posHighByte) * 256)
                                pChar = pChar + 1S
                            End While
                            Dim previousName As String = ""
                            ' Folder entries keep the last part after ':\' split on '\'; file
                            ' entries keep the text after the last '\'. 'C:\a\b.txt' gives 'b.txt'
                            ' and 'C:\a\sub' gives 'sub'; with no '\' at all InStrRev gives 0 and
                            ' the whole path is kept.
                            If myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).folderIs(j) = True Then
                                'Cut previous file name from the full path
                                Dim posPreviousFolderName As Integer = InStr(fName, ":\")
                                previousName = Mid(fName, posPreviousFolderName + 2S)
                                Dim arryCutCur() As String = Split(previousName, "\")
                                previousName = arryCutCur(UBound(arryCutCur))
                                myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).cNd(j).text = previousName
                            Else
                                'Cut previous file name from the full path
                                Dim posPreviousFileName As Integer = InStrRev(fName, "\")
                                previousName = Mid(fName, posPreviousFileName + 1S)
                                myRecycler.recyclerDelete(pointerSubRecyclerBin - 1S).cNd(j).text = previousName
                            End If
                        Next
                    End If
                End If
            ElseIf flagNameResidentOrNot = 0S And flagNameOrNot <> 0S Then
                'Real file size
                Dim beginPosOfResidentHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER) + 1S) * 256
                ' Resident with a name of its own: only the two-byte size is taken, and no
                ' recycler data is read.
                fileRealSize = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_REAL_SIZE)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_REAL_SIZE) + 1S) * 256
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot = 0S Then
                'Get real file size
                Dim beginPosOfHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER))
                ' Non-resident: the real size is the five little-endian bytes at offset 48, up to
                ' 2^40 - 1, and the run list starts at header0X80 plus the low byte at offset 32.
                fileRealSize = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 1S) * 256& + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 2S) * 65536& + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 3S) * 16777216& + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 4S) * 4294967296&
                If pointerSubRecyclerBin <> functionReturnValueOnError Then
                    ' Only the INFO2 case, pointerDeleteSI = -1, reads non-resident content: the
                    ' runs are decoded here and the clusters are read and matched by
                    ' ParseINFO20NTFS, whose result is not looked at.
                    If pointerDeleteSI = functionReturnValueOnError Then
                        'Get the DATA_RUN_LARGE_INDEX_NTFS
                        Dim returnData As New DATA_RUN_LARGE_INDEX_NTFS
                        ' -1 as the first argument skips the index part, so only the run list is
                        ' decoded, into a new empty structure.
                        Dim returnValue As Integer = GetDataRunLargeIndexNTFS(-1, beginPosOfHeaderInfo, dataBytes, returnData)
                        If returnValue = functionReturnValueOnError Then
                            ErrInfo = ErrInfo & "modNTFS<Check0X80NTFS>: Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                            Exit Function
                        End If
                        ParseINFO20NTFS(returnData, pointerSubRecyclerBin, pointerMFT, pPartition)
                    End If
                End If
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot <> 0S Then
                ' Non-resident with a name of its own: -1.
                Exit Function
            End If

            ' 0 is returned for each handled case, also when the recycler matching found no name.
            Check0X80NTFS = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Check0X80NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Process Parsering based on Large DATA_RUN_LARGE_INDEX_NTFS
    Private Function ParseINFO20NTFS(ByVal dataRun As DATA_RUN_LARGE_INDEX_NTFS, ByVal pointerRecycler As Integer, ByVal pointerMFT As Integer, ByVal pPartition As Integer) As Integer
        ' Reads all clusters of dataRun into one joined buffer and matches its INFO2 records with
        ' the entries of myRecycler.recyclerDelete(pointerRecycler - 1), setting each matched
        ' node's text to the original name. Returns 0 after the last entry, and -1 for an empty
        ' run list, a failed seek or read, records running out, or an exception.
        ParseINFO20NTFS = -1

        Try
            ' An Integer compared with Nothing is compared with 0: with no runs there is nothing
            ' to read.
            If dataRun.nDataRun = Nothing Then
                Exit Function
            Else
                Dim lText As Integer = 0S
                For i As Integer = 0S To dataRun.nDataRun - 1S
                    ' Total length in bytes. Runs of 2 and 3 clusters with 8 sectors per cluster
                    ' and 512-byte sectors give 2 * 4096 + 3 * 4096 = 20480.
                    lText = lText + dataRun.dataRunLen(i) * drvFul.DBR(pPartition - 1S).sectorsPerCluster * drvFul.bytesPerSector
                Next
                Dim extractByte0X20INFO2 As Byte() = New Byte(lText - 1S) {}
                Dim lengthBefore As Integer
                For i As Integer = 0S To dataRun.nDataRun - 1S
                    'Read sector data
                    Dim sectorToReadInSector As Long = drvFul.DBR(pPartition - 1S).absoluteSectorsNum + drvFul.DBR(pPartition - 1S).sectorsPerCluster * dataRun.dataRun(i)
                    ' The sector to seek to is the partition start plus the run's start cluster
                    ' times sectorsPerCluster; runs flagged Invalid are read like any other.
                    Dim buffer(dataRun.dataRunLen(i) * drvFul.DBR(pPartition - 1S).sectorsPerCluster * drvFul.bytesPerSector - 1S) As Byte
                    If FxSetFilePointer(hDisk, sectorToReadInSector * drvFul.bytesPerSector, 0) = False Then
                        ErrInfo = ErrInfo & "modNTFS<ParseINFO20NTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                        Exit Function
                    End If
                    'Support DATA_RUN_LARGE_INDEX_NTFS attribute of recycler bin
                    If i > 0S Then
                        ' lengthBefore is the byte offset of run i in the joined buffer, the sum
                        ' of the lengths of runs 0 to i - 1: in the example above run 1 lands at
                        ' 8192.
                        lengthBefore = lengthBefore + dataRun.dataRunLen(i - 1S) * drvFul.DBR(pPartition - 1S).sectorsPerCluster * drvFul.bytesPerSector
                    End If
                    If ReadFile(hDisk, buffer, dataRun.dataRunLen(i) * drvFul.DBR(pPartition - 1S).sectorsPerCluster * drvFul.bytesPerSector, 0, 0) = 0 Then
                        ErrInfo = ErrInfo & "modNTFS<ParseINFO20NTFS>: Some errors have been occured while reading sector data" & vbCrLf
                        Exit Function
                    End If
                    ' The joined buffer is pinned only for this copy so its address cannot move;
                    ' the target address is its start plus lengthBefore bytes, as SizeOf a Byte is
                    ' 1.
                    Dim pinnedDataBuffer As GCHandle = GCHandle.Alloc(extractByte0X20INFO2, GCHandleType.Pinned)
                    Dim bufferPtr As IntPtr = pinnedDataBuffer.AddrOfPinnedObject()
                    Dim bufferPtrNow As New IntPtr(bufferPtr.ToInt64 + Runtime.InteropServices.Marshal.SizeOf(extractByte0X20INFO2(0)) * lengthBefore)
                    Runtime.InteropServices.Marshal.Copy(buffer, 0, bufferPtrNow, dataRun.dataRunLen(i) * drvFul.DBR(pPartition - 1S).sectorsPerCluster * drvFul.bytesPerSector)
                    If pinnedDataBuffer.IsAllocated Then
                        pinnedDataBuffer.Free()
                    End If
                    bufferPtrNow = Nothing
                    pinnedDataBuffer = Nothing
                Next
                'Match file for the final file record number
                Dim k As Integer
                Dim j As Integer
                ' Same matching as the INFO2 branch of Check0X80NTFS, with offsets 20, 280 and 300
                ' written as numbers and counted from the start of the joined buffer; k again
                ' counts skipped empty records across all entries.
                For i As Integer = 0 To myRecycler.recyclerDelete(pointerRecycler - 1S).pointer - 1S
                    'Skip empty INFO2 records
                    Do While extractByte0X20INFO2(20S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH)) = 0
                        k = k + 1S
                        ' Ends with -1 when the next record's checked byte would lie past the
                        ' buffer's last index, lText - 1.
                        If (20S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH)) > (lText - 1S) Then
                            Exit Function
                        End If
                    Loop
                    'Read number for deleted file
                    Dim numberINFO2 As Long = extractByte0X20INFO2(280S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH)) + _
                    extractByte0X20INFO2(280S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 1S) * 256& + _
                    extractByte0X20INFO2(280S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S) * 65536& + _
                    extractByte0X20INFO2(280S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 3S) * 16777216&
                    For j = 0S To myRecycler.recyclerDelete(pointerRecycler - 1S).pointer - 1S
                        Dim arryCut() As String = Split(myRecycler.recyclerDelete(pointerRecycler - 1S).fileName(j), ".")
                        Dim posStart As Integer = Len(arryCut(0S))
                        Do While posStart >= 1S
                            If Not IsNumeric(Mid(arryCut(0S), posStart, 1S)) Then
                                Exit Do
                            Else
                                posStart = posStart - 1S
                            End If
                        Loop
                        ' The trailing digits of the name before its first '.' must equal the
                        ' record's number, as in Check0X80NTFS.
                        If CStr(numberINFO2) = Mid(arryCut(0S), posStart + 1S) Then
                            Exit For
                        End If
                    Next
                    Dim sourcePathINFO2 As String = ""
                    Dim pChar As Integer = 0S
                    While Not (extractByte0X20INFO2(300S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar) = 0S And _
                    extractByte0X20INFO2(300S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar + 1S) = 0S)
                        Dim posLowByte As Integer = 300S + (i + k) * CInt(INFO2_INFO.INFO2_RECORD_LENGTH) + 2S * pChar
                        Dim posHighByte As Integer = posLowByte + 1S
                        sourcePathINFO2 = sourcePathINFO2 + ChrW(extractByte0X20INFO2(posLowByte) + extractByte0X20INFO2(posHighByte) * 256)
                        pChar = pChar + 1S
                    End While
                    Dim previousFolderName As String = ""
                    ' Folders keep the last part after ':\', files the text after the last '\', as
                    ' in Check0X80NTFS.
                    If myRecycler.recyclerDelete(pointerRecycler - 1S).folderIs(j) = True Then
                        'Cut previous file name from the full path
                        Dim posPreviousFolderName As Integer = InStr(sourcePathINFO2, ":\")
                        previousFolderName = Mid(sourcePathINFO2, posPreviousFolderName + 2S)
                        Dim arryCutCur() As String = Split(previousFolderName, "\")
                        previousFolderName = arryCutCur(UBound(arryCutCur))
                        myRecycler.recyclerDelete(pointerRecycler - 1S).cNd(j).text = previousFolderName
                    Else
                        'Cut previous file name from the full path
                        Dim posPreviousFileName As Integer = InStrRev(sourcePathINFO2, "\")
                        previousFolderName = Mid(sourcePathINFO2, posPreviousFileName + 1S)
                        myRecycler.recyclerDelete(pointerRecycler - 1S).cNd(j).text = previousFolderName
                    End If
                Next
                ParseINFO20NTFS = 0S
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ParseINFO20NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Copy 0X20 attribute to destination folder
    Private Function Copy0X20NTFS(ByRef dataBytes() As Byte, ByVal header0X20 As Integer, ByVal CopyDestination As String, ByVal cNd As dynNode, ByVal bPathType As Boolean) As Integer
        Const functionReturnValueOnError As Integer = -1
        Copy0X20NTFS = functionReturnValueOnError

        ' Copies a file whose data is spread over records named in a 0x20 attribute: each 0x80
        ' entry's record is read, its run list appended to one structure, and
        ' CopyLargeFileRecordNTFS writes the whole file to CopyDestination. Returns header0X20
        ' unchanged when another type is there; with a 0x20 attribute the result stays -1, after a
        ' copy or with an empty list alike, so CopyFileRecordNTFS stops and does not also copy the
        ' base record's 0x80 attribute.
        Try
            'Check "20000000" attribute
            Dim pointer0X20 As Integer
            If dataBytes(header0X20) <> &H20S Or _
            dataBytes(header0X20 + 1S) <> 0 Or _
            dataBytes(header0X20 + 2S) <> 0 Or _
            dataBytes(header0X20 + 3S) <> 0 Then
                pointer0X20 = header0X20
                Copy0X20NTFS = pointer0X20
                Exit Function
            End If
            If (dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
            dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256) <> 0 Then
                'Get now header position of 0X20 information
                Dim beginPosOfHeaderInfo As Integer = header0X20 + dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
                dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256

                'If already exist 0X10 attribute
                If dataBytes(beginPosOfHeaderInfo) = &H10S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0 Then
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH))
                    ' The 0x10 entry, if first, is stepped over by the low byte of its length, as
                    ' in Check0X20NTFS.
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                End If
                'If already exist 0X30 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H30S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'If not already exist 0X40 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H40S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'Find 0X80 attribute
                Dim numberOfrecordNum As Integer = 0
                ' Record numbers of all 0x80 entries in list order; the array grows by one per
                ' entry.
                Dim dataRunFile() As Long = New Long() {}
                Dim bFound0X80 As Boolean = False
                Do While dataBytes(beginPosOfHeaderInfo) = &H80S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get record number
                    numberOfrecordNum = numberOfrecordNum + 1S
                    ReDim Preserve dataRunFile(numberOfrecordNum - 1S)
                    ' The four bytes at entry offset 0x10 (16), the same field Check0X20NTFS reads
                    ' through OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM.
                    dataRunFile(numberOfrecordNum - 1S) = dataBytes(beginPosOfHeaderInfo + &H10S) + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 1S) * 256& + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 2S) * 65536& + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 3S) * 16777216&
                    'Check header for 0x80
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
                    dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                    bFound0X80 = True
                Loop
                'Get file record of each data-run file of multi-times inside 0X20 attribute
                Dim lengthBlock As Integer = drvFul.DBR(cNd.pPart - 1S).sectorsPerFileRecord * drvFul.bytesPerSector
                Dim dataBytesFileRecord(lengthBlock - 1) As Byte
                Dim lenFinal As Long
                Dim head0X80 As Integer
                Dim posDataRun As Integer
                Dim dataRunFileLarge As New DATA_RUN_LARGE_INDEX_NTFS
                For i As Integer = 0S To numberOfrecordNum - 1S
                    Dim returnValue As Integer
                    'Read file record number
                    If ReadFileRecordSectorsNTFS(dataBytesFileRecord, _
                    GetFileRecordSectorsNTFS(dataRunFile(i), cNd.pMFT, cNd.pPart), _
                    lengthBlock, cNd.pPart) = functionReturnValueOnError Then
                        Exit Function
                    End If
                    ' The stored check result is not tested; the record is read either way.
                    returnValue = CheckModifiedValueNTFS(dataBytesFileRecord, 0S, cNd.pPart)
                    'Get first attribute position
                    head0X80 = dataBytesFileRecord(CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
                    ' The real size is taken from the first named record only; later records add
                    ' runs but no size.
                    If i = 0 Then
                        lenFinal = dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE)) + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 1S) * 256& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 2S) * 65536& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 3S) * 16777216& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 4S) * 4294967296&
                    End If
                    ' The run list starts at the first attribute plus the low byte at its offset
                    ' 32.
                    posDataRun = head0X80 + dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER))
                    ' Each record's runs are appended to dataRunFileLarge. Within one call only
                    ' the first run is absolute and the rest are relative, so the extents join
                    ' into one list in list order. With no 0x80 entry the loop runs no pass and
                    ' CopyLargeFileRecordNTFS creates an empty file.
                    returnValue = GetDataRunLargeIndexNTFS(-1, posDataRun, dataBytesFileRecord, dataRunFileLarge)
                    If returnValue = functionReturnValueOnError Then
                        ErrInfo = ErrInfo & "modNTFS<Copy0X20NTFS>: Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                        Exit Function
                    End If
                Next
                'Extract large file record by matching file record number
                CopyLargeFileRecordNTFS(lenFinal, CopyDestination, dataRunFileLarge, cNd, bPathType)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Copy0X20NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Extract 0X20 attribute
    Private Function Extract0X20NTFS(ByRef dataBytes() As Byte, ByVal header0X20 As Integer, ByVal cNd As dynNode) As Byte()
        Const functionReturnValueOnError As Integer = -1
        Extract0X20NTFS = Nothing
        ' Same walk as Copy0X20NTFS, but the joined runs go to ExtractLargeFileRecordNTFS and the
        ' file's bytes are returned. Nothing comes back when there is no 0x20 attribute, its list
        ' is empty, a record cannot be read or an exception occurs, and ExtractFileRecordNTFS then
        ' goes on to the base record's own attributes.
        Try
            'Check "20000000" attribute
            If dataBytes(header0X20) <> &H20S Or _
            dataBytes(header0X20 + 1S) <> 0 Or _
            dataBytes(header0X20 + 2S) <> 0 Or _
            dataBytes(header0X20 + 3S) <> 0 Then
                Exit Function
            End If
            If (dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
            dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256) <> 0 Then
                'Get now header position of 0X20 information
                Dim beginPosOfHeaderInfo As Integer = header0X20 + dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH)) + _
                dataBytes(header0X20 + CInt(FILE_REC_NTFS.OFFSET_0X20_GET_0X20_HEADER_LENGTH) + 1S) * 256

                'If already exist 0X10 attribute
                If dataBytes(beginPosOfHeaderInfo) = &H10S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0 Then
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                End If
                'If already exist 0X30 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H30S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'If not already exist 0X40 attribute
                Do While dataBytes(beginPosOfHeaderInfo) = &H40S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get now header position of 0X20 information
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH))
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                Loop
                'Find 0X80 attribute
                Dim numberOfrecordNum As Integer = 0
                Dim dataRunFile() As Long = New Long() {}
                Dim bFound0X80 As Boolean = False
                Do While dataBytes(beginPosOfHeaderInfo) = &H80S And _
                dataBytes(beginPosOfHeaderInfo + 1S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 2S) = 0 And _
                dataBytes(beginPosOfHeaderInfo + 3S) = 0
                    'Get record number
                    numberOfrecordNum = numberOfrecordNum + 1S
                    ReDim Preserve dataRunFile(numberOfrecordNum - 1S)
                    ' Record number from entry offset 0x10, as in Copy0X20NTFS.
                    dataRunFile(numberOfrecordNum - 1S) = dataBytes(beginPosOfHeaderInfo + &H10S) + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 1S) * 256& + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 2S) * 65536& + _
                    dataBytes(beginPosOfHeaderInfo + &H10S + 3S) * 16777216&
                    'Check header for 0x80
                    Dim contentLengthOfheaderInfo As Integer = dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
                    dataBytes(beginPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256
                    beginPosOfHeaderInfo = beginPosOfHeaderInfo + contentLengthOfheaderInfo
                    bFound0X80 = True
                Loop
                'Get file record of each data-run file of multi-times inside 0X20 attribute
                Dim lenBlock As Integer = drvFul.DBR(cNd.pPart - 1S).sectorsPerFileRecord * drvFul.bytesPerSector
                Dim dataBytesFileRecord(lenBlock - 1) As Byte
                Dim lenFinal As Long
                Dim head0X80 As Integer
                Dim posDataRun As Integer
                Dim dataRunFileLarge As New DATA_RUN_LARGE_INDEX_NTFS
                For i As Integer = 0S To numberOfrecordNum - 1S
                    Dim returnValue As Integer
                    'Read file record number
                    If ReadFileRecordSectorsNTFS(dataBytesFileRecord, _
                    GetFileRecordSectorsNTFS(dataRunFile(i), cNd.pMFT, cNd.pPart), _
                    lenBlock, _
                    cNd.pPart) = functionReturnValueOnError Then
                        Exit Function
                    End If
                    ' The check result is not tested here either.
                    returnValue = CheckModifiedValueNTFS(dataBytesFileRecord, 0S, cNd.pPart)
                    'Get first attribute position
                    head0X80 = dataBytesFileRecord(CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
                    If i = 0 Then
                        ' lenFinal is read but not passed on; ExtractLargeFileRecordNTFS sizes its
                        ' result from cNd.fileSize.
                        lenFinal = dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE)) + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 1S) * 256& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 2S) * 65536& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 3S) * 16777216& + _
                        dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE) + 4S) * 4294967296&
                    End If
                    posDataRun = head0X80 + dataBytesFileRecord(head0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER))
                    ' Runs of every named record are appended to one structure, the first run of
                    ' each record taken as absolute.
                    returnValue = GetDataRunLargeIndexNTFS(-1, posDataRun, dataBytesFileRecord, dataRunFileLarge)
                    If returnValue = functionReturnValueOnError Then
                        ErrInfo = ErrInfo & "modNTFS<Extract0X20NTFS>: Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                        Exit Function
                    End If
                Next
                'Extract large file record by matching file record number
                Extract0X20NTFS = ExtractLargeFileRecordNTFS(dataRunFileLarge, cNd)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Extract0X20NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Copy file record
    Private Function Copy0X80NTFS(ByRef dataBytes() As Byte, ByVal header0X80 As Integer, ByVal CopyDestination As String, ByVal cNd As dynNode, ByVal bPathType As Boolean) As Integer
        Const functionReturnValueOnError As Integer = -1
        Copy0X80NTFS = functionReturnValueOnError

        ' Writes the content of the 0x80 attribute at header0X80 to CopyDestination, resident
        ' content straight from the record and non-resident content through its run list and
        ' CopyLargeFileRecordNTFS. The length written is cNd.fileSize, and the progress counters
        ' of myPathType or myFileType, chosen by bPathType, grow by it. Returns 0 after either
        ' path, -1 for another type, a record holding only this attribute, a named attribute, a
        ' run-list failure or an exception.
        Try
            'Check "80000000" attribute
            If dataBytes(header0X80) <> &H80S Or _
            dataBytes(header0X80 + 1S) <> 0 Or _
            dataBytes(header0X80 + 2S) <> 0 Or _
            dataBytes(header0X80 + 3S) <> 0 Then
                Exit Function
            End If
            'Check dummy block
            Dim lengthOfHeaderPlusModified As Integer = dataBytes(CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_0X10_HEADER)) + dataBytes(CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_0X10_HEADER) + 1S) * 256
            Dim lengthOf0X80 As Long = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 2S) * 65536& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 3S) * 16777216&
            ' The same lone-attribute test as in Check0X80NTFS, but the sum is compared with
            ' cNd.fileSize instead of the record's used length.
            If cNd.fileSize = lengthOfHeaderPlusModified + lengthOf0X80 + &H8S Then
                Exit Function
            End If
            'Read content from 0X80 header
            Dim flagNameResidentOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FLAG))
            Dim flagNameOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_FILE_NAME_ATTRIB))
            'the file is resident file
            If flagNameResidentOrNot = 0S And flagNameOrNot = 0S Then
                ' Content starts at the two-byte offset at byte 20 of the attribute.
                Dim beginPosOfResidentHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER) + 1S) * 256
                Dim fileName As String
                Dim k As Integer
                k = InStrRev(CopyDestination, "\")
                ' The name shown in the progress text is everything after the last '\' of
                ' CopyDestination.
                fileName = Mid(CopyDestination, k + 1)
                'Write to file directly
                Using fStream As New System.IO.FileStream(CopyDestination, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    ' The stream just opened uses FileMode.Create, which replaces an existing
                    ' file, and FileShare.None, which keeps other openers out while writing. This
                    ' loop waits, pumping window messages, until the stream reports it can be
                    ' written.
                    While fStream.CanWrite = False
                        Application.DoEvents()
                    End While
                    ' Writes cNd.fileSize bytes from the content start; a size reaching past the
                    ' end of dataBytes raises, which is logged below with -1.
                    fStream.Write(dataBytes, beginPosOfResidentHeaderInfo, CInt(cNd.fileSize))
                End Using
                If bPathType = True Then
                    myPathType.accCopyFileSize = myPathType.accCopyFileSize + cNd.fileSize
                    ' pProg is the number of bytesPerProg steps reached, rounded up: 5000 bytes
                    ' with 4096 per step give (4999 \ 4096) + 1 = 2. The percentage shown is pProg
                    ' / tProg * 100 with two decimals.
                    myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                Else
                    myFileType.accCopyFileSize = myFileType.accCopyFileSize + cNd.fileSize
                    myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                End If
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 0S And flagNameOrNot <> 0S Then
                ' Resident with a name of its own: nothing is written and -1 is returned.
                Exit Function
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot = 0S Then
                ' The run list starts at header0X80 plus the low byte at offset 32.
                Dim beginPosOfHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER))
                Dim dataRun As New DATA_RUN_LARGE_INDEX_NTFS
                'Get the DATA_RUN_LARGE_INDEX_NTFS
                Dim returnValue As Integer = GetDataRunLargeIndexNTFS(-1, beginPosOfHeaderInfo, dataBytes, dataRun)
                ' After decoding, the runs go to CopyLargeFileRecordNTFS with cNd.fileSize as the
                ' length to write; failures inside it are logged there and deleted output is not
                ' reported back here.
                If returnValue = functionReturnValueOnError Then
                    ErrInfo = ErrInfo & "modNTFS<Copy0X80NTFS>: Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                    Exit Function
                End If
                'Extract large file record by matching file record number
                CopyLargeFileRecordNTFS(cNd.fileSize, CopyDestination, dataRun, cNd, bPathType)
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot <> 0S Then
                Exit Function
            End If

            Copy0X80NTFS = 0S
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Copy0X80NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Extract file record
    Private Function Extract0X80NTFS(ByRef dataBytes() As Byte, ByVal header0X80 As Integer, ByVal cNd As dynNode) As Byte()
        Const functionReturnValueOnError As Integer = -1
        Extract0X80NTFS = Nothing

        ' Returns the content of the 0x80 attribute at header0X80 as a new array of cNd.fileSize
        ' bytes: resident bytes are copied from the record, non-resident ones read through
        ' ExtractLargeFileRecordNTFS. Nothing is returned for another type, a record holding only
        ' this attribute, a named attribute, a failure or an exception.
        Try
            'Check "80000000" attribute
            If dataBytes(header0X80) <> &H80S Or _
            dataBytes(header0X80 + 1S) <> 0 Or _
            dataBytes(header0X80 + 2S) <> 0 Or _
            dataBytes(header0X80 + 3S) <> 0 Then
                Exit Function
            End If
            'Check dummy block
            Dim lengthOfHeaderPlusModified As Integer = dataBytes(CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_0X10_HEADER)) + dataBytes(CInt(FILE_REC_NTFS.OFFSET_FILERECORD_GET_0X10_HEADER) + 1S) * 256
            Dim lengthOf0X80 As Long = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH)) + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 1S) * 256& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 2S) * 65536& + _
            dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_0X80_LENGTH) + 3S) * 16777216&
            ' Same lone-attribute test as in Copy0X80NTFS, against cNd.fileSize.
            If cNd.fileSize = lengthOfHeaderPlusModified + lengthOf0X80 + &H8S Then
                Exit Function
            End If
            'Read content from 0X80 header
            Dim flagNameResidentOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FLAG))
            Dim flagNameOrNot As Integer = dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_FILE_NAME_ATTRIB))
            'the file is resident file
            If flagNameResidentOrNot = 0S And flagNameOrNot = 0S Then
                Dim beginPosOfResidentHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER)) + _
                dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_RESIDENT_FILE_HEADER) + 1S) * 256
                ' For a fileSize of 0, CInt(-1) gives an array of length 0 rather than Nothing.
                ReDim Extract0X80NTFS(CInt(cNd.fileSize - 1))
                ' The result array is pinned only while Marshal.Copy writes into it through its
                ' raw address.
                Dim handle As GCHandle = GCHandle.Alloc(Extract0X80NTFS, GCHandleType.Pinned)
                Dim ptr As IntPtr = handle.AddrOfPinnedObject()
                Runtime.InteropServices.Marshal.Copy(dataBytes, beginPosOfResidentHeaderInfo, ptr, CInt(cNd.fileSize))
                If handle.IsAllocated Then
                    handle.Free()
                End If
                ptr = Nothing
                handle = Nothing
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 0S And flagNameOrNot <> 0S Then
                Exit Function
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot = 0S Then
                ' The run list starts at header0X80 plus the low byte at offset 32.
                Dim beginPosOfHeaderInfo As Integer = header0X80 + dataBytes(header0X80 + CInt(FILE_REC_NTFS.OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER))
                Dim dataRun As New DATA_RUN_LARGE_INDEX_NTFS
                'Get the DATA_RUN_LARGE_INDEX_NTFS
                Dim returnValue As Integer = GetDataRunLargeIndexNTFS(-1, beginPosOfHeaderInfo, dataBytes, dataRun)
                If returnValue = functionReturnValueOnError Then
                    ErrInfo = ErrInfo & "modNTFS<Extract0X80NTFS>: Some errors have been occured while processing GetDataRunLargeIndexNTFS" & vbCrLf
                    Exit Function
                End If
                'Extract large file record by matching file record number
                Return ExtractLargeFileRecordNTFS(dataRun, cNd)
                'the file is no resident file
            ElseIf flagNameResidentOrNot = 1S And flagNameOrNot <> 0S Then
                Exit Function
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<Extract0X80NTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    '*** Copy file record ***
    Public Sub CopyFileRecordNTFS(ByVal cNd As dynNode, ByVal CopyDestination As String, ByVal bPathType As Boolean)
        ' Reads the node's base record cNd.fileRecNumNTFS from its partition and MFT fragment,
        ' restores it, and walks its attributes: a 0x10 is stepped over, a 0x20 hands the whole
        ' copy to Copy0X20NTFS, then 0x30 attributes, one 0x40 and one 0x50 are stepped over and
        ' the attribute reached is copied by Copy0X80NTFS. Nothing is reported back; failures end
        ' the walk and leave text in ErrInfo.
        Try
            'Get base file record before reading the other attributes
            Dim lengthBlock As Integer = drvFul.DBR(cNd.pPart - 1S).sectorsPerFileRecord * drvFul.bytesPerSector
            ' A buffer of exactly one record; the attribute positions below are absolute indexes
            ' into it.
            Dim dataBytes(lengthBlock - 1) As Byte
            If ReadFileRecordSectorsNTFS(dataBytes, _
            GetFileRecordSectorsNTFS(cNd.fileRecNumNTFS, cNd.pMFT, cNd.pPart), _
            lengthBlock, _
            cNd.pPart) = -1 Then
                Exit Sub
            End If
            ' Strides are restored before any attribute is read, so values crossing a 512-byte
            ' boundary hold their real bytes.
            Dim returnValue As Integer = CheckModifiedValueNTFS(dataBytes, 0S, cNd.pPart)

            'Get first attribute position
            Dim firstPosOfHeaderInfo As Integer = dataBytes(CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
            Dim pointer0X10 As Integer
            ' The first attribute's position is the low byte at record offset 20; a 0x10 attribute
            ' there is stepped over by its two-byte length at offset 4.
            If dataBytes(firstPosOfHeaderInfo) = &H10S And _
            dataBytes(firstPosOfHeaderInfo + 1S) = 0 And _
            dataBytes(firstPosOfHeaderInfo + 2S) = 0 And _
            dataBytes(firstPosOfHeaderInfo + 3S) = 0 Then
                Dim lengthOfHeader As Integer = dataBytes(firstPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH)) + _
                dataBytes(firstPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH) + 1S) * 256
                pointer0X10 = firstPosOfHeaderInfo + lengthOfHeader
            Else
                pointer0X10 = firstPosOfHeaderInfo
            End If
            'Find file attribute from attribute 0x20 to 0x80
            Dim fileRealSize As Long = 0S
            ' Copy0X20NTFS returns the position unchanged when no 0x20 attribute is there, and -1
            ' when it found one, copied or not, which ends this walk.
            Dim pointer0X20 As Integer = Copy0X20NTFS(dataBytes, pointer0X10, CopyDestination, cNd, bPathType)
            If pointer0X20 = -1 Then
                Exit Sub
            End If
            'Skip 0x30 attributes
            Do While dataBytes(pointer0X20) = &H30S And _
            dataBytes(pointer0X20 + 1S) = 0 And _
            dataBytes(pointer0X20 + 2S) = 0 And _
            dataBytes(pointer0X20 + 3S) = 0
                ' Each 0x30 attribute is stepped over by its two-byte length at offset 4.
                Dim lengthOf0X30 As Integer = dataBytes(pointer0X20 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH)) + _
                dataBytes(pointer0X20 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH) + 1S) * 256
                pointer0X20 = pointer0X20 + lengthOf0X30
            Loop
            Dim pointer0X30 As Integer = pointer0X20
            'Skip 0x40 attribute
            Dim pointer0X40 As Integer
            If dataBytes(pointer0X30) = &H40S And _
            dataBytes(pointer0X30 + 1S) = 0 And _
            dataBytes(pointer0X30 + 2S) = 0 And _
            dataBytes(pointer0X30 + 3S) = 0 Then
                Dim lengthOf0X40 As Integer = dataBytes(pointer0X30 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH)) + _
                dataBytes(pointer0X30 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH) + 1S) * 256
                pointer0X40 = pointer0X30 + lengthOf0X40
            Else
                pointer0X40 = pointer0X30
            End If
            'Skip 0x50 attribute
            Dim pointer0X50 As Integer
            If dataBytes(pointer0X40) = &H50S And _
            dataBytes(pointer0X40 + 1S) = 0 And _
            dataBytes(pointer0X40 + 2S) = 0 And _
            dataBytes(pointer0X40 + 3S) = 0 Then
                Dim lengthOf0X50 As Integer = dataBytes(pointer0X40 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH)) + _
                dataBytes(pointer0X40 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH) + 1S) * 256
                pointer0X50 = pointer0X40 + lengthOf0X50
            Else
                pointer0X50 = pointer0X40
            End If
            ' A position that is not a 0x80 attribute makes Copy0X80NTFS return -1 without writing
            ' anything.
            Copy0X80NTFS(dataBytes, pointer0X50, CopyDestination, cNd, bPathType)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CopyFileRecordNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Extract file record ***
    Public Function ExtractFileRecordNTFS(ByVal cNd As dynNode) As Byte()
        ExtractFileRecordNTFS = Nothing
        ' Reads the node's base record and returns the file's bytes, from the named records of a
        ' 0x20 attribute if Extract0X20NTFS finds them, otherwise from the 0x80 attribute reached
        ' after stepping over 0x30, 0x40 and 0x50 attributes. Nothing is returned when the record
        ' cannot be read or no content is found.
        Try
            'Get base file record before reading the other attributes
            Dim lengthBlock As Integer = drvFul.DBR(cNd.pPart - 1S).sectorsPerFileRecord * drvFul.bytesPerSector
            Dim dataBytes(lengthBlock - 1) As Byte
            If ReadFileRecordSectorsNTFS(dataBytes, _
            GetFileRecordSectorsNTFS(cNd.fileRecNumNTFS, cNd.pMFT, cNd.pPart), _
            lengthBlock, cNd.pPart) = -1 Then
                Exit Function
            End If
            ' Strides are restored before attributes are read, as in CopyFileRecordNTFS.
            Dim returnValue As Integer = CheckModifiedValueNTFS(dataBytes, 0S, cNd.pPart)

            'Get first attribute position
            Dim firstPosOfHeaderInfo As Integer = dataBytes(CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_HEADER_LENGTH))
            Dim pointer0X10 As Integer
            If dataBytes(firstPosOfHeaderInfo) = &H10S And _
            dataBytes(firstPosOfHeaderInfo + 1S) = 0 And _
            dataBytes(firstPosOfHeaderInfo + 2S) = 0 And _
            dataBytes(firstPosOfHeaderInfo + 3S) = 0 Then
                Dim lengthOfHeader As Integer = dataBytes(firstPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH)) + _
                dataBytes(firstPosOfHeaderInfo + CInt(FILE_REC_NTFS.OFFSET_0X10_GET_0X10_LENGTH) + 1S) * 256
                pointer0X10 = firstPosOfHeaderInfo + lengthOfHeader
            Else
                pointer0X10 = firstPosOfHeaderInfo
            End If
            'Find file attribute from attribute 0x20 to 0x80
            Dim fileRealSize As Long = 0S
            ' A result other than Nothing means the file came through the 0x20 list and is
            ' returned as it is.
            ExtractFileRecordNTFS = Extract0X20NTFS(dataBytes, pointer0X10, cNd)
            If ExtractFileRecordNTFS IsNot Nothing Then
                Exit Function
            End If
            'Skip 0x30 attributes
            Dim pointer0X20 As Integer = pointer0X10
            ' The walk resumes at pointer0X10, not past a 0x20 attribute, so it reaches a 0x80
            ' attribute only in records with no 0x20 attribute; otherwise Extract0X80NTFS meets
            ' the 0x20 type and Nothing is returned.
            Do While dataBytes(pointer0X20) = &H30S And _
            dataBytes(pointer0X20 + 1S) = 0 And _
            dataBytes(pointer0X20 + 2S) = 0 And _
            dataBytes(pointer0X20 + 3S) = 0
                Dim lengthOf0X30 As Integer = dataBytes(pointer0X20 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH)) + _
                dataBytes(pointer0X20 + CInt(FILE_REC_NTFS.OFFSET_0X30_GET_0X30_LENGTH) + 1S) * 256
                pointer0X20 = pointer0X20 + lengthOf0X30
            Loop
            Dim pointer0X30 As Integer = pointer0X20
            'Skip 0x40 attribute
            Dim pointer0X40 As Integer
            If dataBytes(pointer0X30) = &H40S And _
            dataBytes(pointer0X30 + 1S) = 0 And _
            dataBytes(pointer0X30 + 2S) = 0 And _
            dataBytes(pointer0X30 + 3S) = 0 Then
                Dim lengthOf0X40 As Integer = dataBytes(pointer0X30 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH)) + _
                dataBytes(pointer0X30 + CInt(FILE_REC_NTFS.OFFSET_0X40_GET_0X40_LENGTH) + 1S) * 256
                pointer0X40 = pointer0X30 + lengthOf0X40
            Else
                pointer0X40 = pointer0X30
            End If
            'Skip 0x50 attribute
            Dim pointer0X50 As Integer
            If dataBytes(pointer0X40) = &H50S And _
            dataBytes(pointer0X40 + 1S) = 0 And _
            dataBytes(pointer0X40 + 2S) = 0 And _
            dataBytes(pointer0X40 + 3S) = 0 Then
                Dim lengthOf0X50 As Integer = dataBytes(pointer0X40 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH)) + _
                dataBytes(pointer0X40 + CInt(FILE_REC_NTFS.OFFSET_0X50_GET_0X50_LENGTH) + 1S) * 256
                pointer0X50 = pointer0X40 + lengthOf0X50
            Else
                pointer0X50 = pointer0X40
            End If
            ExtractFileRecordNTFS = Extract0X80NTFS(dataBytes, pointer0X50, cNd)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ExtractFileRecordNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Copy large file record
    Private Sub CopyLargeFileRecordNTFS(ByVal fileRealSize As Long, ByVal CopyDestination As String, ByRef dataRunFile As DATA_RUN_LARGE_INDEX_NTFS, ByVal cNd As dynNode, ByVal bPathType As Boolean)
        ' Writes fileRealSize bytes from the clusters of dataRunFile to CopyDestination in 2 MB
        ' chunks, updating progress after each piece. The run list is first trimmed to the
        ' clusters the size needs, and the last run writes only the bytes still missing, so the
        ' file ends at fileRealSize. On a failure the output file is closed and deleted.
        ' dataRunFile is ByRef, so the trimming changes the caller's structure. writedSizes counts
        ' the bytes written so far.
        Dim writedSizes As Long
        Dim extractByte() As Byte
        Dim ReadOutputFile As System.IO.FileStream
        Dim k As Integer = InStrRev(CopyDestination, "\")
        ' A '~' in the file name with a file already at that path turns every '~' of the name part
        ' into '_': 'A~1.TXT' is written as 'A_1.TXT', and an existing 'A_1.TXT' is then replaced
        ' by FileMode.Create.
        If InStr(Mid(CopyDestination, k + 1), "~") <> 0 And System.IO.File.Exists(CopyDestination) = True Then
            CopyDestination = Left(CopyDestination, k) & Mid(CopyDestination, k + 1).Replace("~", "_")
        End If
        ' Opened before the Try, so a failure to create the file goes to the caller rather than to
        ' errHandler.
        ReadOutputFile = New System.IO.FileStream(CopyDestination, _
                        IO.FileMode.Create, _
                        IO.FileAccess.Write, _
                        IO.FileShare.None)
        ' Clusters per 2 MB chunk are stored in CopyChunkClusters before use: 2097152 \ 512 \ 8 =
        ' 512 clusters for 512-byte sectors and 8 sectors per cluster.
        Try
            'Allocate 2MB memory space to read-write operation as a iterate item.
            CopyChunkClusters = 2 * 1024 * 1024 \ drvFul.bytesPerSector \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            Dim position As Integer = InStrRev(CopyDestination, "\")
            Dim fileName As String = Mid(CopyDestination, position + 1)
            ' Bytes per cluster, 4096 in the same example.
            Dim lenBlock As Integer = drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
            ' Clusters needed, rounded up: 10000 bytes with 4096-byte clusters give (9999 \ 4096)
            ' + 1 = 3. A size of 0 gives 1, as -1 \ 4096 is 0.
            Dim lengthClusters As Integer = (fileRealSize - 1) \ lenBlock + 1
            ' Trims the run list: whole runs are kept while clusters remain, the run where they
            ' run out is cut to the rest, and later runs are dropped. Runs of 2 and 5 for 3
            ' clusters become 2 and 1; runs of 3 and 4 for 3 clusters become just 3. When the runs
            ' hold fewer clusters than needed, all are kept.
            For i As Integer = 0 To dataRunFile.nDataRun - 1
                If lengthClusters >= dataRunFile.dataRunLen(i) Then
                    lengthClusters = lengthClusters - dataRunFile.dataRunLen(i)
                Else
                    If lengthClusters > 0 Then
                        dataRunFile.dataRunLen(i) = lengthClusters
                        dataRunFile.nDataRun = i + 1
                        Exit For
                    Else
                        dataRunFile.nDataRun = i
                        Exit For
                    End If
                End If
            Next
            For i As Integer = 0 To dataRunFile.nDataRun - 1
                Application.DoEvents()
                'Length allocated exceeds 2MB
                Dim length2MBytesWriteLoop As Integer = (dataRunFile.dataRunLen(i) - 1) \ CopyChunkClusters
                ' Full chunks before the last piece, and the last piece's cluster count, which
                ' lies between 1 and CopyChunkClusters for a run of at least one cluster: a run of
                ' 1300 clusters with 512 per chunk gives 2 chunks and 276 clusters.
                Dim IntegerModLen2MBytes As Integer = dataRunFile.dataRunLen(i) - length2MBytesWriteLoop * CopyChunkClusters
                ' Runs before the last one are written whole, first their full chunks, then the
                ' rest.
                If i <> dataRunFile.nDataRun - 1 Then
                    'Length to write bytes less than 2MB in iterate loop.
                    Dim j1 As Integer = 0
                    If length2MBytesWriteLoop > 0 Then
                        ' One 2 MB buffer is reused for all full chunks of this run.
                        ReDim extractByte(2 * 1024 * 1024 - 1)
                        For j1 = 0 To length2MBytesWriteLoop - 1
                            ' Runs not flagged Invalid are read from the run's start plus j1
                            ' chunks; Invalid runs skip the read and write a freshly zeroed
                            ' buffer.
                            If dataRunFile.Invalid(i) = False Then
                                'Read Sector Data of ending iterate item
                                Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                            drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                            (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                If FxSetFilePointer(hDisk, _
                                                    sectorToRead * drvFul.bytesPerSector, _
                                                    0) = False Then
                                    ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                    GoTo errHandler
                                End If
                                If ReadFile(hDisk, _
                                            extractByte, _
                                            2 * 1024 * 1024, _
                                            0, _
                                            0) = 0 Then
                                    ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                    GoTo errHandler
                                End If
                            Else
                                ReDim extractByte(2 * 1024 * 1024 - 1)
                            End If
                            While ReadOutputFile.CanWrite = False
                                Application.DoEvents()
                            End While
                            ReadOutputFile.Write(extractByte, 0, 2 * 1024 * 1024)
                            If bPathType = True Then
                                ' The shared progress counter and this copy's writedSizes both
                                ' grow by 2 MB per chunk.
                                myPathType.accCopyFileSize = myPathType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                                writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                Application.DoEvents()
                                frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                            Else
                                myFileType.accCopyFileSize = myFileType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                                writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                Application.DoEvents()
                                frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                            End If
                        Next
                    End If
                    If IntegerModLen2MBytes > 0 Then
                        ' The rest of the run in bytes, in a new and so zeroed array, which an
                        ' Invalid run writes as is. After the chunk loop j1 equals the chunk
                        ' count, placing the read right after the last full chunk; with no full
                        ' chunks j1 is still 0.
                        ReDim extractByte(IntegerModLen2MBytes * lenBlock - 1)
                        If dataRunFile.Invalid(i) = False Then
                            'Read Sector Data of ending iterate item
                            Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                        drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                        (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                            If FxSetFilePointer(hDisk, _
                                                sectorToRead * drvFul.bytesPerSector, _
                                                0) = False Then
                                ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                GoTo errHandler
                            End If
                            If ReadFile(hDisk, _
                                        extractByte, _
                                        IntegerModLen2MBytes * lenBlock, _
                                        0, _
                                        0) = 0 Then
                                ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                GoTo errHandler
                            End If
                        End If
                        While ReadOutputFile.CanWrite = False
                            Application.DoEvents()
                        End While
                        ReadOutputFile.Write(extractByte, 0, IntegerModLen2MBytes * lenBlock)
                        If bPathType = True Then
                            ' Progress grows by the bytes of the rest, IntegerModLen2MBytes *
                            ' lenBlock, as does writedSizes.
                            myPathType.accCopyFileSize = myPathType.accCopyFileSize + IntegerModLen2MBytes * lenBlock
                            myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                            writedSizes = writedSizes + IntegerModLen2MBytes * lenBlock
                            Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                        Else
                            myFileType.accCopyFileSize = myFileType.accCopyFileSize + IntegerModLen2MBytes * lenBlock
                            myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                            writedSizes = writedSizes + IntegerModLen2MBytes * lenBlock
                            Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                        End If
                    End If
                    'Ending iterate item
                Else
                    'Length to write bytes less than 2MB in iterate loop.
                    Dim j1 As Integer = 0
                    ' Last run: its final piece writes only fileRealSize - writedSizes bytes,
                    ' dropping the unused tail of the last cluster. Example: 10000 bytes in one
                    ' run of 3 clusters read 12288 bytes and write 10000.
                    If IntegerModLen2MBytes > 0 Then
                        If length2MBytesWriteLoop > 0 Then
                            ReDim extractByte(2 * 1024 * 1024 - 1)
                            For j1 = 0 To length2MBytesWriteLoop - 1
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                Else
                                    ReDim extractByte(2 * 1024 * 1024 - 1)
                                End If
                                While ReadOutputFile.CanWrite = False
                                    Application.DoEvents()
                                End While
                                ReadOutputFile.Write(extractByte, 0, 2 * 1024 * 1024)
                                If bPathType = True Then
                                    myPathType.accCopyFileSize = myPathType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                    myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                                    writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                                Else
                                    myFileType.accCopyFileSize = myFileType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                    myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                                    writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                                End If
                            Next
                        End If
                        ' The final piece's buffer holds all its clusters, but only the missing
                        ' bytes are written from it.
                        ReDim extractByte(IntegerModLen2MBytes * lenBlock - 1)
                        If dataRunFile.Invalid(i) = False Then
                            'Read Sector Data of ending iterate item
                            Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                        drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                        (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                            If FxSetFilePointer(hDisk, _
                                                sectorToRead * drvFul.bytesPerSector, _
                                                0) = False Then
                                ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                GoTo errHandler
                            End If
                            If ReadFile(hDisk, _
                                        extractByte, _
                                        IntegerModLen2MBytes * lenBlock, _
                                        0, _
                                        0) = 0 Then
                                ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                GoTo errHandler
                            End If
                        End If
                        While ReadOutputFile.CanWrite = False
                            Application.DoEvents()
                        End While
                        ' The remaining byte count lies within this piece after the trimming
                        ' above, so CInt of it fits the buffer.
                        ReadOutputFile.Write(extractByte, 0, CInt(fileRealSize - writedSizes))
                        If bPathType = True Then
                            myPathType.accCopyFileSize = myPathType.accCopyFileSize + CLng(fileRealSize - writedSizes)
                            myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                            Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                        Else
                            myFileType.accCopyFileSize = myFileType.accCopyFileSize + CLng(fileRealSize - writedSizes)
                            myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                            Application.DoEvents()
                            frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                        End If
                    Else
                        ' A last run whose rest is 0 clusters writes full chunks, and its last
                        ' chunk is cut to the bytes still missing.
                        ReDim extractByte(2 * 1024 * 1024 - 1)
                        For j1 = 0 To length2MBytesWriteLoop - 1
                            If j1 <> length2MBytesWriteLoop - 1 Then
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                Else
                                    ReDim extractByte(2 * 1024 * 1024 - 1)
                                End If
                                While ReadOutputFile.CanWrite = False
                                    Application.DoEvents()
                                End While
                                ReadOutputFile.Write(extractByte, 0, 2 * 1024 * 1024)
                                If bPathType = True Then
                                    myPathType.accCopyFileSize = myPathType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                    myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                                    writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                                Else
                                    myFileType.accCopyFileSize = myFileType.accCopyFileSize + CLng(2 * 1024 * 1024)
                                    myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                                    writedSizes = writedSizes + CLng(2 * 1024 * 1024)
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                                End If
                            Else
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                End If
                                While ReadOutputFile.CanWrite = False
                                    Application.DoEvents()
                                End While
                                ReadOutputFile.Write(extractByte, 0, CInt(fileRealSize - writedSizes))
                                If bPathType = True Then
                                    myPathType.accCopyFileSize = myPathType.accCopyFileSize + CLng(fileRealSize - writedSizes)
                                    myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg + 1
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                                Else
                                    myFileType.accCopyFileSize = myFileType.accCopyFileSize + CLng(fileRealSize - writedSizes)
                                    myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg + 1
                                    Application.DoEvents()
                                    frmProgress.DisplayProgressBar(lanNTFS(0) & " " & fileName, Format(myFileType.pProg / myFileType.tProg * 100, "0.00") & "%", False)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            ' Success path: the stream is closed and the file is kept.
            If Not ReadOutputFile Is Nothing Then
                ReadOutputFile.Close()
            End If
            extractByte = Nothing
            extractByte = Nothing
            Exit Sub

        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CopyLargeFileRecordNTFS>: " & ex.ToString & vbCrLf
            ' An exception is logged and then ends at errHandler like a read failure.
            GoTo errHandler
        End Try

errHandler:
        ' Any failure closes the stream and deletes the partly written file at CopyDestination.
        If Not ReadOutputFile Is Nothing Then
            ReadOutputFile.Close()
            IO.File.Delete(CopyDestination)
        End If
        extractByte = Nothing
        extractByte = Nothing
    End Sub

    'Extract large file record
    Private Function ExtractLargeFileRecordNTFS(ByRef dataRunFile As DATA_RUN_LARGE_INDEX_NTFS, ByVal cNd As dynNode) As Byte()
        ' Returns cNd.fileSize bytes read from the clusters of dataRunFile, or Nothing for a size
        ' of 0, a failure or an exception. Runs are trimmed to the needed clusters as in
        ' CopyLargeFileRecordNTFS, and each read fetches a full 2 MB into extractByte, of which
        ' only the needed bytes are copied into the result at allocateBytesBeforeRead.
        ExtractLargeFileRecordNTFS = Nothing
        If cNd.fileSize = 0 Then
            Exit Function
        End If

        ' The whole file is held in memory. This line runs before the Try, so a size beyond the
        ' Integer range makes CInt raise to the caller.
        ReDim ExtractLargeFileRecordNTFS(CInt(cNd.fileSize - 1))

        Dim extractByte(2 * 1024 * 1024 - 1) As Byte
        Dim pExtractByteArray As IntPtr
        Dim handleExtractByte As GCHandle
        Dim allocateBytesBeforeRead As Integer
        Try
            'Allocate 2MB memory space to read-write operation as a iterate item.
            CopyChunkClusters = 2 * 1024 * 1024 \ drvFul.bytesPerSector \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            ' Bytes per cluster; CopyChunkClusters is set just above in the same way as in
            ' CopyLargeFileRecordNTFS.
            Dim lenBlock As Integer = drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
            ' Clusters needed, rounded up, as in CopyLargeFileRecordNTFS.
            Dim lengthClusters As Integer = (cNd.fileSize - 1) \ lenBlock + 1S
            ' Same trimming of the run list as in CopyLargeFileRecordNTFS; dataRunFile is ByRef,
            ' so the caller sees it.
            For i As Integer = 0S To dataRunFile.nDataRun - 1S
                If lengthClusters >= dataRunFile.dataRunLen(i) Then
                    lengthClusters = lengthClusters - dataRunFile.dataRunLen(i)
                Else
                    If lengthClusters > 0S Then
                        dataRunFile.dataRunLen(i) = lengthClusters
                        dataRunFile.nDataRun = i + 1S
                        Exit For
                    Else
                        dataRunFile.nDataRun = i
                        Exit For
                    End If
                End If
            Next
            For i As Integer = 0S To dataRunFile.nDataRun - 1S
                'A sparse run is not read: its bytes are zeros
                If dataRunFile.Invalid(i) = True Then
                    ' ReDim gives a new zeroed 2 MB array, which stays zero through the run
                    ' because Invalid runs skip every read.
                    ReDim extractByte(2 * 1024 * 1024 - 1)
                End If
                'Length allocated exceeds 2MB
                Dim length2MBytesWriteLoop As Integer = (dataRunFile.dataRunLen(i) - 1S) \ CopyChunkClusters
                ' Chunk count and rest as in CopyLargeFileRecordNTFS: 1300 clusters at 512 per
                ' chunk give 2 chunks and 276 clusters.
                Dim IntegerModLen2MBytes As Integer = dataRunFile.dataRunLen(i) - length2MBytesWriteLoop * CopyChunkClusters
                If i <> dataRunFile.nDataRun - 1S Then
                    'Length to write bytes less than 2MB in iterate loop.
                    Dim j1 As Integer = 0S
                    If length2MBytesWriteLoop > 0S Then
                        For j1 = 0S To length2MBytesWriteLoop - 1S
                            'Give progress status
                            Application.DoEvents()
                            ' pgValue grows per chunk by 40 MiB * 1000 / fileSize: a 100 MiB file
                            ' adds 41943040000 \ 104857600 = 400 per chunk, 20000 over its 50
                            ' chunks.
                            pgValue = pgValue + CInt(40L * 1024 * 1024 * 1000 \ cNd.fileSize)
                            If dataRunFile.Invalid(i) = False Then
                                'Read Sector Data of ending iterate item
                                Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                            drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                            (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                If FxSetFilePointer(hDisk, _
                                                    sectorToRead * drvFul.bytesPerSector, _
                                                    0) = False Then
                                    ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                    GoTo errHandler
                                End If
                                If ReadFile(hDisk, _
                                            extractByte, _
                                            2 * 1024 * 1024, _
                                            0, _
                                            0) = 0 Then
                                    ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                    GoTo errHandler
                                End If
                            End If
                            'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                            Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, 2 * 1024 * 1024)
                            ' The whole chunk was copied to the result at the running offset,
                            ' which now moves 2 MB on.
                            allocateBytesBeforeRead = allocateBytesBeforeRead + 2 * 1024 * 1024
                        Next
                    End If
                    If IntegerModLen2MBytes > 0S Then
                        If dataRunFile.Invalid(i) = False Then
                            'Read Sector Data of ending iterate item
                            Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                        drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                        (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                            If FxSetFilePointer(hDisk, _
                                                sectorToRead * drvFul.bytesPerSector, _
                                                0) = False Then
                                ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                GoTo errHandler
                            End If
                            ' The read asks for a full 2 MB even for a shorter rest; only
                            ' IntegerModLen2MBytes * lenBlock bytes are copied into the result.
                            If ReadFile(hDisk, _
                                        extractByte, _
                                        2 * 1024 * 1024, _
                                        0, _
                                        0) = 0 Then
                                ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                GoTo errHandler
                            End If
                        End If
                        'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                        Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, IntegerModLen2MBytes * lenBlock)
                        allocateBytesBeforeRead = allocateBytesBeforeRead + IntegerModLen2MBytes * lenBlock
                    End If
                    'Ending iterate item
                Else
                    'Length to write bytes less than 2MB in iterate loop.
                    Dim j1 As Integer = 0S
                    ' Last run: the final piece copies only fileSize - allocateBytesBeforeRead
                    ' bytes, so the result is filled to its exact length.
                    If IntegerModLen2MBytes > 0S Then
                        If length2MBytesWriteLoop > 0S Then
                            For j1 = 0S To length2MBytesWriteLoop - 1S
                                'Give progress status
                                Application.DoEvents()
                                pgValue = pgValue + CInt(40L * 1024 * 1024 * 1000 \ cNd.fileSize)
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                End If
                                'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                                Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, 2 * 1024 * 1024)
                                allocateBytesBeforeRead = allocateBytesBeforeRead + 2 * 1024 * 1024
                            Next
                        End If
                        ' The final read starts after the last full chunk, as j1 equals the chunk
                        ' count after the loop.
                        If dataRunFile.Invalid(i) = False Then
                            'Read Sector Data of ending iterate item
                            Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                        drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                        (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                            If FxSetFilePointer(hDisk, _
                                                sectorToRead * drvFul.bytesPerSector, _
                                                0) = False Then
                                ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                GoTo errHandler
                            End If
                            If ReadFile(hDisk, _
                                        extractByte, _
                                        2 * 1024 * 1024, _
                                        0, _
                                        0) = 0 Then
                                ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                GoTo errHandler
                            End If
                        End If
                        'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                        Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, CInt(cNd.fileSize - allocateBytesBeforeRead))
                        allocateBytesBeforeRead = CInt(cNd.fileSize - allocateBytesBeforeRead)
                    Else
                        For j1 = 0S To length2MBytesWriteLoop - 1S
                            If j1 <> length2MBytesWriteLoop - 1S Then
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                End If
                                'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                                Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, 2 * 1024 * 1024)
                                allocateBytesBeforeRead = allocateBytesBeforeRead + 2 * 1024 * 1024
                            Else
                                If dataRunFile.Invalid(i) = False Then
                                    'Read Sector Data of ending iterate item
                                    Dim sectorToRead As Long = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                                                                drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * _
                                                                (dataRunFile.dataRun(i) + j1 * CopyChunkClusters)
                                    If FxSetFilePointer(hDisk, _
                                                        sectorToRead * drvFul.bytesPerSector, _
                                                        0) = False Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while setting file pointer" & vbCrLf
                                        GoTo errHandler
                                    End If
                                    If ReadFile(hDisk, _
                                                extractByte, _
                                                2 * 1024 * 1024, _
                                                0, _
                                                0) = 0 Then
                                        ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: Some errors have been occured while reading sector data" & vbCrLf
                                        GoTo errHandler
                                    End If
                                End If
                                'Replace data bytes to the output data of this function (ExtractLargeFileRecordNTFS) 
                                Array.Copy(extractByte, 0, ExtractLargeFileRecordNTFS, allocateBytesBeforeRead, CInt(cNd.fileSize - allocateBytesBeforeRead))
                                allocateBytesBeforeRead = CInt(cNd.fileSize - allocateBytesBeforeRead)
                            End If
                        Next
                    End If
                End If
            Next
            extractByte = Nothing
            ' Success returns the filled array; the code below runs only after a GoTo or an
            ' exception.
            Exit Function
        Catch ex As Exception
            ' After logging, control falls past End Try into errHandler, so an exception also
            ' yields Nothing.
            ErrInfo = ErrInfo & "modNTFS<ExtractLargeFileRecordNTFS>: " & ex.ToString & vbCrLf
        End Try

errHandler:
        'A file read only in part gives no content
        ExtractLargeFileRecordNTFS = Nothing
        extractByte = Nothing
        extractByte = Nothing
        If handleExtractByte.IsAllocated Then
            handleExtractByte.Free()
        End If
        pExtractByteArray = Nothing
        handleExtractByte = Nothing
    End Function

    '*** Save folder record found by the scan ***
    'A record goes first into the temporary records; a full block of them, or on the closing call
    '(parent record number -1) what is left of them, is handed on to the records sorted by parent
    Public Function SaveFolderNTFS(ByVal BFRN As BLK_FILE_REC_NTFS, ByVal pPartition As Integer) As Integer
        Const functionReturnValueOnError As Integer = -1
        SaveFolderNTFS = functionReturnValueOnError

        Try
            ' Copies the scan fields into a new REC_DIR_NTFS; its cNdMy stays Nothing until the
            ' tree is built.
            Dim recDir As New REC_DIR_NTFS
            recDir.fRecNum = BFRN.curFileRecordNumber
            recDir.fNameFileRec = BFRN.curFileName
            recDir.fModifiedTime = BFRN.curModifiedTime
            recDir.parRecNum = BFRN.curParentRecordNumber
            ' Lost folders go to the lost lists and deleted folders to the deleted lists of
            ' partition pPartition, counted from 1; a record with parent -1 is not stored but
            ' closes the buffer in SaveTmpRecordNTFS.
            If BFRN.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_DIR Then
                SaveTmpRecordNTFS(recDir, Function(r) r.parRecNum, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecDir, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.tmpLostRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nTmpLostRecDir)
            ElseIf BFRN.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_DIR Then
                SaveTmpRecordNTFS(recDir, Function(r) r.parRecNum, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecDir, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.tmpDelRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nTmpDelRecDir)
            Else
                ' Any other flag, including both file flags, is not stored and the result stays
                ' -1.
                Exit Function
            End If
            SaveFolderNTFS = 0
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<SaveFolderNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    '*** Save file record found by the scan ***
    Public Sub SaveFileNTFS(ByVal BFRN As BLK_FILE_REC_NTFS, ByVal pMFT As Integer, ByVal pPartition As Integer)
        Try
            Dim recFile As New REC_FILE_NTFS
            recFile.fRecNum = BFRN.curFileRecordNumber
            recFile.fNameFileRec = BFRN.curFileName
            recFile.fModifiedTime = BFRN.curModifiedTime
            recFile.parRecNum = BFRN.curParentRecordNumber
            ' pMFT is kept so the file's record can be found again through
            ' GetFileRecordSectorsNTFS when it is copied or extracted.
            recFile.pMFT = pMFT
            recFile.fSize = BFRN.curFileRealSize
            ' LOST_FILE and DEL_FILE records go to their lists; other flags are passed over
            ' without any error text.
            If BFRN.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.LOST_FILE Then
                SaveTmpRecordNTFS(recFile, Function(r) r.parRecNum, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecFile, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.tmpLostRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nTmpLostRecFile)
            ElseIf BFRN.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.DEL_FILE Then
                SaveTmpRecordNTFS(recFile, Function(r) r.parRecNum, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecFile, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.tmpDelRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nTmpDelRecFile)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<SaveFileNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Buffers rec in tmpRec; once TmpRecordNumNTFS (1000) records wait, or when a record with
    ''' parent -1 arrives, the buffer is sorted by parent record number and merged into sortRec,
    ''' which stays sorted by parent. parentOf reads the parent from a record, so one routine serves
    ''' both REC_DIR_NTFS and REC_FILE_NTFS. The list arguments are ByRef so the grown arrays and
    ''' counts reach drvFul.
    ''' </summary>
    Private Sub SaveTmpRecordNTFS(Of T)(ByVal rec As T, ByVal parentOf As Func(Of T, Long), ByRef sortRec() As T, ByRef numSortRec As Integer, ByRef tmpRec() As T, ByRef numTmpRec As Integer)
        Try
            If parentOf(rec) <> -1S Then
                ' Capacity grows 10 at a time: at counts 0, 10 and 20 the array is resized to
                ' count + 10 elements.
                If numTmpRec Mod 10S = 0S Then
                    ReDim Preserve tmpRec(numTmpRec + 9S)
                End If
                tmpRec(numTmpRec) = rec
                numTmpRec = numTmpRec + 1S
            End If
            ' Nothing is merged while fewer than 1000 records wait, unless this is the closing
            ' call; a closing call with an empty buffer does nothing.
            If numTmpRec = 0S Or (numTmpRec < TmpRecordNumNTFS And parentOf(rec) <> -1S) Then
                Exit Sub
            End If
            'Sort the temporary records by parent record number
            Dim keyParent(numTmpRec - 1S) As Long
            For i As Integer = 0S To numTmpRec - 1S
                ' Parent numbers are copied into a key array so Array.Sort can order the records
                ' by them.
                keyParent(i) = parentOf(tmpRec(i))
            Next
            ' Array.Sort(keys, items, 0, n) sorts the first n records by their keys; it is not a
            ' stable sort, so records of one parent within one batch may change order.
            Array.Sort(keyParent, tmpRec, 0, numTmpRec)
            'Merge them with the sorted records
            Dim mergeRec(numSortRec + numTmpRec - 1S) As T
            Dim j As Integer = 0S
            Dim k As Integer = 0S
            For i As Integer = 0S To numSortRec + numTmpRec - 1S
                ' Ties go to sortRec, so records merged earlier stay ahead of newer ones with the
                ' same parent. Example: sorted parents 5 and 9 with buffered parents 5 and 7 merge
                ' to 5 (old), 5 (new), 7, 9.
                If k >= numTmpRec OrElse (j < numSortRec AndAlso parentOf(sortRec(j)) <= parentOf(tmpRec(k))) Then
                    mergeRec(i) = sortRec(j)
                    j = j + 1S
                Else
                    mergeRec(i) = tmpRec(k)
                    k = k + 1S
                End If
            Next
            ' The merged array replaces sortRec; tmpRec keeps its elements, but a count of 0 marks
            ' it empty and the next records overwrite it from index 0.
            sortRec = mergeRec
            numSortRec = numSortRec + numTmpRec
            numTmpRec = 0S
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<SaveTmpRecordNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Fix the unexisted but lost and deleted folder info ***
    Public Sub FixFolderFileInfoNTFS()
        Try
            ' For each partition with any lost or deleted record, group 0 of both the lost and the
            ' deleted groups is given the root record number, so records whose parent is the root
            ' land there; then the four lists are grouped by parent. Folders are grouped before
            ' files, so files join the groups their sibling folders made.
            For i As Integer = 0 To tPartFul - 1S
                If drvFul.PartDirFileNTFS(i).recDirFile.nLostRecDir <> 0S Or _
                drvFul.PartDirFileNTFS(i).recDirFile.nDelRecDir <> 0S Or _
                drvFul.PartDirFileNTFS(i).recDirFile.nLostRecFile <> 0S Or _
                drvFul.PartDirFileNTFS(i).recDirFile.nDelRecFile <> 0S Then
                    drvFul.PartDirFileNTFS(i).nLostDir = 1S
                    ' Setting the count to 1 with room for 10 fits the grow-by-10 rule of
                    ' GetLostDirNTFS and GetDelDirNTFS; any groups from before are no longer
                    ' counted.
                    ReDim Preserve drvFul.PartDirFileNTFS(i).lostDir(9)
                    drvFul.PartDirFileNTFS(i).lostDir(0).parRecNum = ROOT_RECORD_NUM_NTFS
                    drvFul.PartDirFileNTFS(i).nDelDir = 1S
                    ReDim Preserve drvFul.PartDirFileNTFS(i).delDir(9)
                    drvFul.PartDirFileNTFS(i).delDir(0).parRecNum = ROOT_RECORD_NUM_NTFS
                    FixLostFolderInfoNTFS(i + 1S)
                    FixLostFileInfoNTFS(i + 1S)
                    FixDeletedFolderInfoNTFS(i + 1S)
                    FixDeletedFileInfoNTFS(i + 1S)
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<FixFolderFileInfoNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Group the lost folders by parent record number, lostDir(0) is the root ***
    Public Sub FixLostFolderInfoNTFS(ByVal pPartition As Integer)
        Try
            Dim i As Integer = 0S
            Dim pDir As Integer
            Dim folderScope As SortScope
            ' lostRecDir is sorted by parent, so each parent's records lie together; each pass
            ' copies one such range into its parent's group and jumps past it. Parents 5, 5, 5, 9,
            ' 12, 12 take three passes: ranges 0-2, 3-3 and 4-5. The parent looked up comes from
            ' the list itself, so the range is found.
            Do While i < drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecDir
                folderScope = GetFolderScope(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir(i).parRecNum, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir)
                pDir = GetLostDirNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir(i).parRecNum, pPartition)
                drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).nLostRecDir = folderScope.Finish - folderScope.Begin + 1S
                ' ReDim without Preserve: the group's folder array is replaced by exactly the
                ' range.
                ReDim drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).lostRecDir(folderScope.Finish - folderScope.Begin)
                Array.Copy(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir, folderScope.Begin, _
                drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).lostRecDir, 0S, folderScope.Finish - folderScope.Begin + 1S)
                i = folderScope.Finish + 1S
            Loop
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<FixLostFolderInfoNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Put the lost files into the groups of their parent record number ***
    Public Sub FixLostFileInfoNTFS(ByVal pPartition As Integer)
        Try
            Dim i As Integer = 0S
            Dim pDir As Integer
            Dim fileScope As SortScope
            ' Same grouping as FixLostFolderInfoNTFS for lost files; a group made for folders of
            ' the same parent is reused by GetLostDirNTFS.
            Do While i < drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecFile
                fileScope = GetFileScope(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecFile(i).parRecNum, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecFile)
                pDir = GetLostDirNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecFile(i).parRecNum, pPartition)
                drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).nLostRecFile = fileScope.Finish - fileScope.Begin + 1S
                ReDim drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).lostRecFile(fileScope.Finish - fileScope.Begin)
                Array.Copy(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecFile, fileScope.Begin, _
                drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(pDir).lostRecFile, 0S, fileScope.Finish - fileScope.Begin + 1S)
                i = fileScope.Finish + 1S
            Loop
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<FixLostFileInfoNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Group the deleted folders by parent record number, delDir(0) is the root ***
    Public Sub FixDeletedFolderInfoNTFS(ByVal pPartition As Integer)
        Try
            Dim i As Integer = 0S
            Dim pDir As Integer
            Dim folderScope As SortScope
            ' Same grouping for deleted folders, into delDir through GetDelDirNTFS.
            Do While i < drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecDir
                folderScope = GetFolderScope(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecDir(i).parRecNum, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecDir, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecDir)
                pDir = GetDelDirNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecDir(i).parRecNum, pPartition)
                drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).nDelRecDir = folderScope.Finish - folderScope.Begin + 1S
                ReDim drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).delRecDir(folderScope.Finish - folderScope.Begin)
                Array.Copy(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecDir, folderScope.Begin, _
                drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).delRecDir, 0S, folderScope.Finish - folderScope.Begin + 1S)
                i = folderScope.Finish + 1S
            Loop
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<FixDeletedFolderInfoNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '*** Put the deleted files into the groups of their parent record number ***
    Public Sub FixDeletedFileInfoNTFS(ByVal pPartition As Integer)
        Try
            Dim i As Integer = 0S
            Dim pDir As Integer
            Dim fileScope As SortScope
            ' Same grouping for deleted files into the deleted groups.
            Do While i < drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecFile
                fileScope = GetFileScope(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecFile(i).parRecNum, _
                drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nDelRecFile, drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecFile)
                pDir = GetDelDirNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecFile(i).parRecNum, pPartition)
                drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).nDelRecFile = fileScope.Finish - fileScope.Begin + 1S
                ReDim drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).delRecFile(fileScope.Finish - fileScope.Begin)
                Array.Copy(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.delRecFile, fileScope.Begin, _
                drvFul.PartDirFileNTFS(pPartition - 1S).delDir(pDir).delRecFile, 0S, fileScope.Finish - fileScope.Begin + 1S)
                i = fileScope.Finish + 1S
            Loop
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<FixDeletedFileInfoNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'Group of lost folders and files with this parent record number, a new one if none yet
    Private Function GetLostDirNTFS(ByVal parentRecordNum As Long, ByVal pPartition As Integer) As Integer
        GetLostDirNTFS = -1S
        Try
            ' Linear search over existing groups; without a match a new group is appended with
            ' parRecNum set, empty lists and bcNdCreated False.
            For i As Integer = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir - 1S
                If drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).parRecNum = parentRecordNum Then
                    GetLostDirNTFS = i
                    Exit Function
                End If
            Next
            ' Capacity grows 10 at a time: with 10 groups in use the array is resized to 20
            ' elements.
            If drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir Mod 10S = 0S Then
                ReDim Preserve drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir + 9S)
            End If
            drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir).parRecNum = parentRecordNum
            drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir = drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir + 1S
            GetLostDirNTFS = drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir - 1S
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetLostDirNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Group of deleted folders and files with this parent record number, a new one if none yet
    Private Function GetDelDirNTFS(ByVal parentRecordNum As Long, ByVal pPartition As Integer) As Integer
        GetDelDirNTFS = -1S
        Try
            ' Same search and grow-by-10 append as GetLostDirNTFS, over the deleted groups.
            For i As Integer = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir - 1S
                If drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).parRecNum = parentRecordNum Then
                    GetDelDirNTFS = i
                    Exit Function
                End If
            Next
            If drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir Mod 10S = 0S Then
                ReDim Preserve drvFul.PartDirFileNTFS(pPartition - 1S).delDir(drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir + 9S)
            End If
            drvFul.PartDirFileNTFS(pPartition - 1S).delDir(drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir).parRecNum = parentRecordNum
            drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir = drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir + 1S
            GetDelDirNTFS = drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir - 1S
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetDelDirNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    '*** Proceed folder and file to the screen ***
    Public Sub ProcessFolderFileNTFS()
        Try
            For i As Integer = 0 To tPartFul - 1S
                'Pseduo folders
                For j As Integer = 0S To drvFul.PartDirFileNTFS(i).nLostDir - 1S
                    ' Groups already built while another group was being built, as its parent,
                    ' have bcNdCreated set and are passed over.
                    If drvFul.PartDirFileNTFS(i).lostDir(j).bcNdCreated = False Then
                        ReadLostFileRecordDirectoryNTFS(drvFul.PartDirFileNTFS(i).lostDir(j), j, i + 1S)
                    End If
                Next
                'Deleted folder
                For j As Integer = 0S To drvFul.PartDirFileNTFS(i).nDelDir - 1S
                    If drvFul.PartDirFileNTFS(i).delDir(j).bcNdCreated = False Then
                        ReadDelFileRecordDirectoryNTFS(drvFul.PartDirFileNTFS(i).delDir(j), j, i + 1S)
                    End If
                Next
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ProcessFolderFileNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Private Sub ReadLostFileRecordDirectoryNTFS(ByRef foldersNTFS As LOST_DIR_NTFS, ByVal pointer As Integer, ByVal pPartition As Integer)
        Try
            ' The root group's entries hang straight under the partition's lost node; every other
            ' group first needs its parent folder's node.
            If foldersNTFS.parRecNum = ROOT_RECORD_NUM_NTFS Then
                GetLostFolderFileUnderLostNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).cNdLost, pPartition)
                foldersNTFS.bcNdCreated = True
            Else
                CreateLostFolderFileUnderLostParentNTFS(foldersNTFS, pointer, pPartition)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ReadLostFileRecordDirectoryNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Private Sub ReadDelFileRecordDirectoryNTFS(ByRef foldersNTFS As DEL_DIR_NTFS, ByVal pointer As Integer, ByVal pPartition As Integer)
        Try
            ' Same as the lost version, with the root group going under the partition's deleted
            ' node.
            If foldersNTFS.parRecNum = ROOT_RECORD_NUM_NTFS Then
                GetDelFolderFileUnderDelNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).cNdDeleted, pPartition)
                foldersNTFS.bcNdCreated = True
            Else
                CreateDelFolderFileUnderDelParentNTFS(foldersNTFS, pointer, pPartition)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<ReadDelFileRecordDirectoryNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '* Pseduo Folder & File ( children node on the summit of root node ) *
    Private Sub GetLostFolderFileUnderLostNodeNTFS(ByRef foldersNTFS As LOST_DIR_NTFS, ByRef cNdParent As dynNode, ByVal pPartition As Integer)
        Try
            Dim cNdChi As dynNode
            ' Folders are added first and their nodes stored in cNdMy, so groups whose parent is
            ' one of them can attach to it; files follow and also go through CreateNodeNTFS. Keys
            ' are 'LN' plus the shared counter nRecKey, which rises by one per node, and
            ' CreateLostFolderFileUnderLostParentNTFS reads the 'L' back.
            For i As Integer = 0S To foldersNTFS.nLostRecDir - 1S
                cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LN" & myPathType.nRecKey, foldersNTFS.lostRecDir(i).fNameFileRec)
                cNdChi.dirMark = True
                cNdChi.chkBoxChecked = True
                cNdChi.mTime = foldersNTFS.lostRecDir(i).fModifiedTime
                cNdChi.fileRecNumNTFS = foldersNTFS.lostRecDir(i).fRecNum
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 1
                foldersNTFS.lostRecDir(i).cNdMy = cNdChi
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                ' Progress is shown and window messages pumped once every 10 nodes, not for each
                ' node.
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(5) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
            Next
            For i As Integer = 0S To foldersNTFS.nLostRecFile - 1S
                cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LN" & myPathType.nRecKey, foldersNTFS.lostRecFile(i).fNameFileRec)
                cNdChi.dirMark = False
                cNdChi.chkBoxChecked = True
                cNdChi.fileSize = foldersNTFS.lostRecFile(i).fSize
                cNdChi.mTime = foldersNTFS.lostRecFile(i).fModifiedTime
                cNdChi.fileRecNumNTFS = foldersNTFS.lostRecFile(i).fRecNum
                cNdChi.pMFT = foldersNTFS.lostRecFile(i).pMFT
                cNdChi.pPart = pPartition
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 3
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(6) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
                CreateNodeNTFS(foldersNTFS.lostRecFile(i), ImageIndex.LostFile, pPartition)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetLostFolderFileUnderLostNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Private Sub GetLostFolderFileUnderDelNodeNTFS(ByRef foldersNTFS As LOST_DIR_NTFS, ByRef cNdParent As dynNode, ByVal pPartition As Integer)
        Try
            Dim cNdChi As dynNode
            ' Same as GetLostFolderFileUnderLostNodeNTFS, used for a lost group whose parent
            ' folder is in the deleted tree: keys start with 'DN', and the folder and file images
            ' are 2 and 4.
            For i As Integer = 0S To foldersNTFS.nLostRecDir - 1S
                cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN" & myPathType.nRecKey, foldersNTFS.lostRecDir(i).fNameFileRec)
                cNdChi.dirMark = True
                cNdChi.chkBoxChecked = True
                cNdChi.mTime = foldersNTFS.lostRecDir(i).fModifiedTime
                cNdChi.fileRecNumNTFS = foldersNTFS.lostRecDir(i).fRecNum
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 2
                foldersNTFS.lostRecDir(i).cNdMy = cNdChi
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(7) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
            Next
            For i As Integer = 0S To foldersNTFS.nLostRecFile - 1S
                cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN" & myPathType.nRecKey, foldersNTFS.lostRecFile(i).fNameFileRec)
                cNdChi.dirMark = False
                cNdChi.chkBoxChecked = True
                cNdChi.fileSize = foldersNTFS.lostRecFile(i).fSize
                cNdChi.mTime = foldersNTFS.lostRecFile(i).fModifiedTime
                cNdChi.fileRecNumNTFS = foldersNTFS.lostRecFile(i).fRecNum
                cNdChi.pMFT = foldersNTFS.lostRecFile(i).pMFT
                cNdChi.pPart = pPartition
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 4
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(8) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
                CreateNodeNTFS(foldersNTFS.lostRecFile(i), ImageIndex.DeletedFile, pPartition)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetLostFolderUnderDelNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Private Sub GetDelFolderFileUnderDelNodeNTFS(ByRef foldersNTFS As DEL_DIR_NTFS, ByRef cNdParent As dynNode, ByVal pPartition As Integer)
        Try
            Dim cNdChi As dynNode
            For i As Integer = 0S To foldersNTFS.nDelRecDir - 1S
                ' A folder record without a name is shown as 'MFT_' followed by its record number.
                If foldersNTFS.delRecDir(i).fNameFileRec Is Nothing Then
                    cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN" & myPathType.nRecKey, "MFT_" & foldersNTFS.delRecDir(i).fRecNum)
                Else
                    cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN" & myPathType.nRecKey, foldersNTFS.delRecDir(i).fNameFileRec)
                End If
                cNdChi.dirMark = True
                cNdChi.chkBoxChecked = True
                ' Deleted folders show 'N/A' as time instead of their record's time.
                cNdChi.mTime = "N/A"
                cNdChi.fileRecNumNTFS = foldersNTFS.delRecDir(i).fRecNum
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 2
                foldersNTFS.delRecDir(i).cNdMy = cNdChi
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(7) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
            Next
            For i As Integer = 0S To foldersNTFS.nDelRecFile - 1S
                cNdChi = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN" & myPathType.nRecKey, foldersNTFS.delRecFile(i).fNameFileRec)
                cNdChi.dirMark = False
                cNdChi.chkBoxChecked = True
                cNdChi.fileSize = foldersNTFS.delRecFile(i).fSize
                cNdChi.mTime = foldersNTFS.delRecFile(i).fModifiedTime
                cNdChi.fileRecNumNTFS = foldersNTFS.delRecFile(i).fRecNum
                cNdChi.pMFT = foldersNTFS.delRecFile(i).pMFT
                cNdChi.pPart = pPartition
                cNdChi.parRecNumNTFS = foldersNTFS.parRecNum
                cNdChi.imgIndex = 4
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(8) & ": " & cNdChi.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
                CreateNodeNTFS(foldersNTFS.delRecFile(i), ImageIndex.DeletedFile, pPartition)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetDelFolderFileUnderDelNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    '* Pseduo Folder & File ( children node on the summit of scatter nodes, whose parent folder was not found ) *
    Public Sub GetLostFolderFileUnderScatterNodeNTFS(ByRef foldersNTFS As LOST_DIR_NTFS, ByVal scatter As SCATTER_NUM, ByVal pPartition As Integer)
        Try
            ' Attaches the group under the placeholder folder for its missing parent, made under
            ' the partition's lost node with image 1 if no placeholder for that parent exists yet.
            Dim cNdSca As dynNode = GetScatterNodeNTFS(foldersNTFS.parRecNum, "LN", drvFul.PartDirFileNTFS(pPartition - 1S).cNdLost, 1, pPartition)
            GetLostFolderFileUnderLostNodeNTFS(foldersNTFS, cNdSca, pPartition)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetLostFolderFileUnderScatterNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Public Sub GetDelFolderFileUnderScatterNodeNTFS(ByRef foldersNTFS As DEL_DIR_NTFS, ByVal scatter As SCATTER_NUM, ByVal pPartition As Integer)
        Try
            ' Same for a deleted group, with the placeholder made under the deleted node with
            ' image 2 if none exists yet.
            Dim cNdSca As dynNode = GetScatterNodeNTFS(foldersNTFS.parRecNum, "DN", drvFul.PartDirFileNTFS(pPartition - 1S).cNdDeleted, 2, pPartition)
            GetDelFolderFileUnderDelNodeNTFS(foldersNTFS, cNdSca, pPartition)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetDelFolderFileUnderScatterNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'Placeholder folder for a missing parent under the lost or deleted node, made once and kept in scaDir,
    'so that the lost and deleted groups of the same parent share it
    Private Function GetScatterNodeNTFS(ByVal parentRecordNum As Long, ByVal keyHead As String, ByRef cNdParent As dynNode, ByVal imgIdx As Integer, ByVal pPartition As Integer) As dynNode
        GetScatterNodeNTFS = Nothing
        Try
            ' One placeholder per parent record number per partition: a later call for the same
            ' parent returns the node made first, even when keyHead, cNdParent or imgIdx differ.
            For i As Integer = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir - 1S
                If drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.scaDir(i).fRecNum = parentRecordNum Then
                    GetScatterNodeNTFS = drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.scaDir(i).cNdMy
                    Exit Function
                End If
            Next
            'A deleted record may have a lost parent folder: take its name, else the record number
            Dim cNdChi As dynNode = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, keyHead & myPathType.nRecKey, "MFT_" & parentRecordNum)
            ' Without a matching lost folder record, the node keeps the text 'MFT_' plus the
            ' number and shows 'N/A' as time.
            cNdChi.mTime = "N/A"
            For i As Integer = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nLostRecDir - 1S
                If drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir(i).fRecNum = parentRecordNum Then
                    cNdChi.text = drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir(i).fNameFileRec
                    cNdChi.mTime = drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.lostRecDir(i).fModifiedTime
                    Exit For
                End If
            Next
            cNdChi.dirMark = True
            cNdChi.chkBoxChecked = True
            cNdChi.fileRecNumNTFS = parentRecordNum
            cNdChi.imgIndex = imgIdx
            myPathType.pProg = myPathType.pProg + 1
            myPathType.nRecKey = myPathType.nRecKey + 1
            ' scaDir grows 10 entries at a time, like the group arrays.
            If drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir Mod 10S = 0S Then
                ReDim Preserve drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.scaDir(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir + 9S)
            End If
            drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.scaDir(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir).fRecNum = parentRecordNum
            drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.scaDir(drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir).cNdMy = cNdChi
            drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir = drvFul.PartDirFileNTFS(pPartition - 1S).recDirFile.nScaDir + 1S
            GetScatterNodeNTFS = cNdChi
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetScatterNodeNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    '* Pseduo Folder & File ( children node on the summit of non-root nodes ) *
    Private Sub CreateLostFolderFileUnderLostParentNTFS(ByRef foldersNTFS As LOST_DIR_NTFS, ByVal pointer As Integer, ByVal pPartition As Integer)
        Dim bFound As Boolean
        Dim i As Integer
        Dim j As Integer
        Try
            'Marked before its parent is looked for, so that a parent group waiting on this one is not read again
            foldersNTFS.bcNdCreated = True
            'Find parent if the folder under lost node
            bFound = False
            ' Searches the other lost groups for a folder whose record number is this group's
            ' parent; i and j keep the match, and without one i has run one past the last group.
            For i = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).nLostDir - 1S
                If i Mod 10S = 0S Then
                    Application.DoEvents()
                End If
                If i <> pointer Then
                    For j = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).nLostRecDir - 1S
                        If foldersNTFS.parRecNum = drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).fRecNum Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound = True Then
                        Exit For
                    End If
                End If
            Next
            'The parent's group is still being read and waits on this one (parents that point at each other): this group goes under a placeholder
            If bFound = True AndAlso drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).bcNdCreated = True AndAlso drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).cNdMy Is Nothing Then
                ' AndAlso keeps lostDir(i) from being read when nothing was found, where i is past
                ' the last group; with bFound cleared, the deleted groups are searched next.
                bFound = False
            End If
            If bFound = True Then
                ' A parent group not built yet is built now, which sets cNdMy of its folders, the
                ' one found included.
                If drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).cNdMy Is Nothing Then
                    ReadLostFileRecordDirectoryNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i), i, pPartition)
                End If
                ' The first letter of the parent node's key shows which tree it is in: 'L' for the
                ' lost tree, otherwise the deleted tree, whose builder uses 'DN' keys and deleted
                ' images.
                If Left(drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).cNdMy.key, 1S) = "L" Then
                    GetLostFolderFileUnderLostNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).cNdMy, pPartition)
                Else
                    GetLostFolderFileUnderDelNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).lostDir(i).lostRecDir(j).cNdMy, pPartition)
                End If
            Else
                'Find parent if the folder under deleted node
                bFound = False
                ' Deleted groups are searched the same way for the parent folder.
                For i = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir - 1S
                    If i Mod 10S = 0S Then
                        Application.DoEvents()
                    End If
                    If i <> pointer Then
                        For j = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).nDelRecDir - 1S
                            If foldersNTFS.parRecNum = drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).fRecNum Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If bFound = True Then
                            Exit For
                        End If
                    End If
                Next
                If bFound = True Then
                    If drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).cNdMy Is Nothing Then
                        ReadDelFileRecordDirectoryNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i), i, pPartition)
                    End If
                    GetLostFolderFileUnderDelNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).cNdMy, pPartition)
                Else
                    ' With no parent in either list, the group goes under a placeholder folder
                    ' under the lost node.
                    GetLostFolderFileUnderScatterNodeNTFS(foldersNTFS, SCATTER_NUM.FullScatter, pPartition)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CreateLostFolderFileUnderLostParentNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Private Sub CreateDelFolderFileUnderDelParentNTFS(ByRef foldersNTFS As DEL_DIR_NTFS, ByVal pointer As Integer, ByVal pPartition As Integer)
        Dim bFound As Boolean
        Dim i As Integer
        Dim j As Integer
        Try
            'Marked before its parent is looked for, so that a parent group waiting on this one is not read again
            foldersNTFS.bcNdCreated = True
            'Find parent if the folder under deleted node
            bFound = False
            ' Only deleted groups are searched for the parent; without a match, the group goes
            ' under a placeholder under the deleted node.
            For i = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).nDelDir - 1S
                If i Mod 10S = 0S Then
                    Application.DoEvents()
                End If
                If i <> pointer Then
                    For j = 0S To drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).nDelRecDir - 1S
                        If foldersNTFS.parRecNum = drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).fRecNum Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound = True Then
                        Exit For
                    End If
                End If
            Next
            'The parent's group is still being read and waits on this one (parents that point at each other): this group goes under a placeholder
            If bFound = True AndAlso drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).bcNdCreated = True AndAlso drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).cNdMy Is Nothing Then
                bFound = False
            End If
            If bFound = True Then
                If drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).cNdMy Is Nothing Then
                    ReadDelFileRecordDirectoryNTFS(drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i), i, pPartition)
                End If
                ' The parent node is in the deleted tree, so the deleted builder is used directly.
                GetDelFolderFileUnderDelNodeNTFS(foldersNTFS, drvFul.PartDirFileNTFS(pPartition - 1S).delDir(i).delRecDir(j).cNdMy, pPartition)
            Else
                GetDelFolderFileUnderScatterNodeNTFS(foldersNTFS, SCATTER_NUM.FullScatter, pPartition)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<CreateDelFolderFileUnderDelParentNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'Sort Key: parRecNum
    Private Structure SortScope
        ''' <summary>
        ''' Begin and Finish are inclusive indexes of one range of equal parent numbers; both are -1
        ''' when none matches.
        ''' </summary>
        Public Begin As Integer
        Public Finish As Integer
    End Structure

    'Folder scope with same parent record number
    Private Function GetFolderScope(ByVal parentRecordNum As Long, ByVal numSortFolder As Integer, ByRef sortFolder() As REC_DIR_NTFS) As SortScope
        GetFolderScope.Begin = -1S
        GetFolderScope.Finish = -1S
        Dim i, j As Integer
        Dim tmpBegin, tmpFinish As Integer
        Try
            'If no file exists in the sort file array
            If numSortFolder = 0S Then
                GetFolderScope = GetFolderScope
                Exit Function
            End If
            ' Binary search with 1-based bounds i and j; it stops when the middle element matches
            ' or the bounds are adjacent. Example: parents 3, 5, 5, 8 with target 5 give k = 2,
            ' matching index 1, and the scope then widens to indexes 1-2.
            i = 1
            j = numSortFolder
            Dim k As Integer = 1
            Do While j - i >= 2
                k = (i + j) \ 2S
                If parentRecordNum > sortFolder(k - 1).parRecNum Then
                    i = k
                ElseIf parentRecordNum < sortFolder(k - 1).parRecNum Then
                    j = k
                Else
                    Exit Do
                End If
            Loop
            'Find last value in the scope
            If parentRecordNum = sortFolder(k - 1S).parRecNum Then
                ' The middle element matches: the scope is widened both ways over equal
                ' neighbours.
                GetFolderScope.Begin = k - 1S
                GetFolderScope.Finish = k - 1S
                For tmpBegin = k - 2S To 0S Step -1S
                    If parentRecordNum <> sortFolder(tmpBegin).parRecNum Then
                        Exit For
                    Else
                        GetFolderScope.Begin = tmpBegin
                    End If
                Next
                For tmpFinish = k To numSortFolder - 1S
                    If parentRecordNum <> sortFolder(tmpFinish).parRecNum Then
                        Exit For
                    Else
                        GetFolderScope.Finish = tmpFinish
                    End If
                Next
            Else
                ' Otherwise only the two bound elements can match: target 8 in 3, 5, 5, 8 ends
                ' with i = 3 and j = 4, and index 3 is the scope. With one or two records the loop
                ' runs no pass and k stays 1.
                If parentRecordNum = sortFolder(i - 1S).parRecNum Then
                    GetFolderScope.Begin = i - 1S
                    GetFolderScope.Finish = i - 1S
                    If parentRecordNum = sortFolder(j - 1S).parRecNum Then
                        GetFolderScope.Finish = j - 1S
                    End If
                ElseIf parentRecordNum = sortFolder(j - 1S).parRecNum Then
                    GetFolderScope.Begin = j - 1S
                    GetFolderScope.Finish = j - 1S
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetFolderScope>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'File scope with same parent record number
    Private Function GetFileScope(ByVal parentRecordNum As Long, ByVal numSortFile As Integer, ByRef sortFile() As REC_FILE_NTFS) As SortScope
        GetFileScope.Begin = -1
        GetFileScope.Finish = -1
        Dim i, j As Integer
        Dim tmpBegin, tmpFinish As Integer
        Try
            'If no file exists in the sort file array
            If numSortFile = 0S Then
                GetFileScope = GetFileScope
                Exit Function
            End If
            ' Same search as GetFolderScope, over REC_FILE_NTFS records.
            i = 1S
            j = numSortFile
            Dim k As Integer = 1S
            Do While j - i >= 2S
                k = (i + j) \ 2S
                If parentRecordNum > sortFile(k - 1S).parRecNum Then
                    i = k
                ElseIf parentRecordNum < sortFile(k - 1S).parRecNum Then
                    j = k
                Else
                    Exit Do
                End If
            Loop
            'Find last value in the scope
            If parentRecordNum = sortFile(k - 1S).parRecNum Then
                GetFileScope.Begin = k - 1S
                GetFileScope.Finish = k - 1S
                For tmpBegin = k - 2S To 0S Step -1S
                    If parentRecordNum <> sortFile(tmpBegin).parRecNum Then
                        Exit For
                    Else
                        GetFileScope.Begin = tmpBegin
                    End If
                Next
                For tmpFinish = k To numSortFile - 1S
                    If parentRecordNum <> sortFile(tmpFinish).parRecNum Then
                        Exit For
                    Else
                        GetFileScope.Finish = tmpFinish
                    End If
                Next
            Else
                If parentRecordNum = sortFile(i - 1S).parRecNum Then
                    GetFileScope.Begin = i - 1S
                    GetFileScope.Finish = i - 1S
                    If parentRecordNum = sortFile(j - 1S).parRecNum Then
                        GetFileScope.Finish = j - 1S
                    End If
                ElseIf parentRecordNum = sortFile(j - 1S).parRecNum Then
                    GetFileScope.Begin = j - 1S
                    GetFileScope.Finish = j - 1S
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetFileScope>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Decodes into returnData, appending to what it already holds: index entries from
    ''' headerDataRunSmallIndex into recNum when that position is above 0, and a run list from
    ''' headerDataRunLargeIndex into dataRun, dataRunLen and Invalid when that position is above 0.
    ''' Runs are stored as absolute start clusters. Returns 0, or -1 after an exception such as an
    ''' index past sectorData.
    ''' </summary>
    Public Function GetDataRunLargeIndexNTFS(ByVal headerDataRunSmallIndex As Integer, ByVal headerDataRunLargeIndex As Integer, ByVal sectorData() As Byte, ByRef returnData As DATA_RUN_LARGE_INDEX_NTFS) As Integer
        Const functionReturnValueOnError As Integer = -1
        GetDataRunLargeIndexNTFS = functionReturnValueOnError

        Dim bFileExist As Boolean
        Dim position, hPosition, lPosition As Integer
        Dim i, j, lenItem, nDR, nLen As Integer
        Dim trDRecNum() As Long = New Long() {}
        Dim nDRecNum As Integer
        Dim sIndex As Boolean
        ' Run count on entry, so that within this call only the first new run is taken as absolute
        ' and the rest add to the run before them.
        Dim nDataRunBefore As Integer = returnData.nDataRun
        Try
            If headerDataRunSmallIndex > 0 Then
                position = headerDataRunSmallIndex
                Do
                    ' Each entry's length is the two bytes at offset 8; an entry of 81 bytes or
                    ' less ends the walk.
                    lenItem = sectorData(position + CInt(INDEX_NTFS.OFFSET_INDEX_SERIAL_HEADER_GET_SIZE_OF_INDEX_ALLOC_SERIAL)) + _
                    sectorData(position + CInt(INDEX_NTFS.OFFSET_INDEX_SERIAL_HEADER_GET_SIZE_OF_INDEX_ALLOC_SERIAL) + 1S) * 256
                    If lenItem > CInt(INDEX_NTFS.OFFSET_INDEX_SERIAL_HEADER_GET_FILE_NAME_SPACE) Then
                        ' Once an entry of name type DOS is met, sIndex stays True, and that entry
                        ' and every later one go to trDRecNum for the duplicate check below
                        ' instead of straight into recNum.
                        If sectorData(position + CInt(INDEX_NTFS.OFFSET_INDEX_SERIAL_HEADER_GET_FILE_NAME_SPACE)) = CInt(SPACE_FILE_NAME_NTFS.DOS) Then
                            sIndex = True
                        End If
                        If sIndex = True Then
                            nDRecNum = nDRecNum + 1S
                            ReDim Preserve trDRecNum(nDRecNum - 1S)
                            ' The record number is the four little-endian bytes at entry offset 0.
                            trDRecNum(nDRecNum - 1S) = sectorData(position) + _
                            sectorData(position + 1S) * 256& + _
                            sectorData(position + 2S) * 65536& + _
                            sectorData(position + 3S) * 16777216&
                        Else
                            returnData.nRecNum = returnData.nRecNum + 1S
                            ReDim Preserve returnData.recNum(returnData.nRecNum - 1S)
                            returnData.recNum(returnData.nRecNum - 1S) = sectorData(position) + _
                            sectorData(position + 1S) * 256& + _
                            sectorData(position + 2S) * 65536& + _
                            sectorData(position + 3S) * 16777216&
                        End If
                        position = position + lenItem
                        ' Four zero bytes where the next entry would start end the walk.
                        If sectorData(position) = Nothing And _
                        sectorData(position + 1S) = Nothing And _
                        sectorData(position + 2S) = Nothing And _
                        sectorData(position + 3S) = Nothing Then
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                'Remove duplicated file entry between small and large index
                For i = 0S To nDRecNum - 1S
                    ' Held-back numbers are added only when recNum does not hold them yet, so each
                    ' is added at most once.
                    bFileExist = False
                    For j = 0S To returnData.nRecNum - 1S
                        If returnData.recNum(j) = trDRecNum(i) Then
                            bFileExist = True
                            Exit For
                        End If
                    Next
                    If bFileExist = False Then
                        returnData.nRecNum = returnData.nRecNum + 1S
                        ReDim Preserve returnData.recNum(returnData.nRecNum - 1S)
                        returnData.recNum(returnData.nRecNum - 1S) = trDRecNum(i)
                    End If
                Next
            End If


            If headerDataRunLargeIndex > 0S Then
                hPosition = headerDataRunLargeIndex
                ' A zero header byte means an empty run list, and nothing is added.
                If sectorData(hPosition) <> Nothing Then
                    Do
                        'Get new length of byte
                        lPosition = hPosition + 1S
                        'Get length byte
                        nLen = sectorData(hPosition) Mod 16S
                        'Get how many bytes are consist of starting cluster
                        position = lPosition + nLen
                        'Get how many bytes are consist of cluster length
                        nDR = sectorData(hPosition) \ 16S
                        ' Header byte: its low 4 bits give the size of the length field, its high
                        ' 4 bits the size of the start field. 0x21 means a 1-byte length followed
                        ' by a 2-byte start.
                        returnData.nDataRun = returnData.nDataRun + 1S
                        ReDim Preserve returnData.dataRun(returnData.nDataRun - 1S)
                        ReDim Preserve returnData.dataRunLen(returnData.nDataRun - 1S)
                        ReDim Preserve returnData.Invalid(returnData.nDataRun - 1S)
                        'Get starting cluster
                        For i = 0S To nDR - 1S
                            ' The start field is little-endian: bytes 34 56 give 0x5634 = 22068.
                            returnData.dataRun(returnData.nDataRun - 1S) = returnData.dataRun(returnData.nDataRun - 1S) + sectorData(position + i) * CLng(256 ^ i)
                        Next
                        ' After the loop i equals nDR, so values at or above half of 256^nDR are
                        ' negative in two's complement: a 1-byte 0xF0 becomes 240 - 256 = -16.
                        If returnData.dataRun(returnData.nDataRun - 1S) >= 256 ^ i / 2 Then
                            returnData.dataRun(returnData.nDataRun - 1S) = returnData.dataRun(returnData.nDataRun - 1S) - CLng(256 ^ i)
                        End If
                        'If not first content of data run of this attribute: the first run of each extent counts from cluster 0
                        If returnData.nDataRun >= nDataRunBefore + 2S Then
                            ' A later run adds the previous run's absolute start: -16 after a run
                            ' at 22068 gives 22052.
                            returnData.dataRun(returnData.nDataRun - 1S) = returnData.dataRun(returnData.nDataRun - 1S) + returnData.dataRun(returnData.nDataRun - 2S)
                        End If
                        'Get length of cluster
                        For i = 0S To nLen - 1S
                            ' The length field is little-endian too: 0x18 gives 24 clusters.
                            returnData.dataRunLen(returnData.nDataRun - 1S) = returnData.dataRunLen(returnData.nDataRun - 1S) + CInt(sectorData(lPosition + i) * (256 ^ i))
                        Next
                        ' No start bytes (nDR = 0): the run is flagged Invalid and its start
                        ' equals the previous run's; the copy and extract routines write zeros for
                        ' it.
                        If nDR = 0S Then
                            returnData.Invalid(returnData.nDataRun - 1S) = True
                        End If
                        'Repeat for other data run content
                        hPosition = position + nDR
                    Loop While sectorData(hPosition) <> Nothing
                End If
            End If
            ' Reached only when both parts finished without an exception.
            GetDataRunLargeIndexNTFS = 0S
        Catch ex As Exception
            ErrInfo = ErrInfo & "modNTFS<GetDataRunLargeIndexNTFS>: " & ex.ToString & vbCrLf
        End Try
    End Function

    'Define the MFT number
    Public Const MFTMirrRecordNum As Integer = 4
    'Length of a resident attribute's header: its content starts there
    Public Const ResidentHeaderLength As Integer = 24
    'Each stride of this many bytes in a file record ends with a modified value (update sequence)
    Public Const ModifiedValueStride As Integer = 512
    'Temporary records kept before they are handed on to the records sorted by parent record number
    Public Const TmpRecordNumNTFS As Integer = 1000

    ''' <summary>
    ''' Scan state for one record. curFileName stays Nothing until Check0X30NTFS takes a name, and
    ''' whether it is Nothing decides if a DOS name may be used; curFileRecordNumber,
    ''' curParentRecordNumber, curModifiedTime, curFileRealSize and curFileDirectoryFlag are what
    ''' SaveFolderNTFS and SaveFileNTFS store.
    ''' </summary>
    Public Structure BLK_FILE_REC_NTFS
        Public firstSectorsNum As Long
        Public curModifiedTime As String
        Public curPointerRecord As Integer
        Public curFileRecordNumber As Long
        Public curFileDirectoryFlag As FILE_DIR_FLAG_NTFS
        Public curFileRealSize As Long
        Public curFound0X20 As Boolean
        Public curFileName As String
        Public curParentRecordNumber As Long
    End Structure

    ''' <summary>
    ''' Output of GetDataRunLargeIndexNTFS. recNum holds nRecNum record numbers from index entries;
    ''' dataRun, dataRunLen and Invalid are parallel arrays of nDataRun runs giving the absolute
    ''' start cluster, the length in clusters and whether the run has no start on disk. The copy and
    ''' extract routines may shrink nDataRun and the last used dataRunLen to fit the file size.
    ''' </summary>
    Public Structure DATA_RUN_LARGE_INDEX_NTFS
        Public nRecNum As Integer
        Public recNum() As Long
        Public nDataRun As Integer
        Public dataRun() As Long
        Public dataRunLen() As Integer
        Public Invalid() As Boolean
    End Structure

    ''' <summary>
    ''' A group of deleted folder and file records with parent parRecNum; bcNdCreated is set when
    ''' its nodes are being built or are built.
    ''' </summary>
    Public Structure DEL_DIR_NTFS
        Public bcNdCreated As Boolean
        Public parRecNum As Long
        Public nDelRecDir As Integer
        Public delRecDir() As REC_DIR_NTFS
        Public nDelRecFile As Integer
        Public delRecFile() As REC_FILE_NTFS
    End Structure

    ''' <summary>
    ''' Values of the flag byte at record offset 22 as GetFileDirectoryTypeNTFS returns them; 5 and
    ''' 13 are masked down to LOST_FILE.
    ''' </summary>
    Public Enum FILE_DIR_FLAG_NTFS
        NONE_FLAG = -1
        DEL_FILE = 0
        LOST_FILE = 1
        DEL_DIR = 2
        LOST_DIR = 3
        UNKNOWN1_FLAG = 5
        UNKNOWN2_FLAG = 13
    End Enum

    ''' <summary>
    ''' Byte offsets: FILERECORD ones count from the record start, the others from the start of an
    ''' attribute or list entry, and BODY ones from an attribute's content.
    ''' OFFSET_0X10_GET_0X10_HEADER_LENGTH (20) also serves as the record offset of the first
    ''' attribute.
    ''' </summary>
    Public Enum FILE_REC_NTFS
        OFFSET_FILERECORD_GET_MODIFIED_VALUE = 4
        OFFSET_FILERECORD_GET_MODIFIED_VALUE_NUMBER = 6
        OFFSET_FILERECORD_GET_0X10_HEADER = 20
        OFFSET_FILERECORD_GET_FILE_DIRECTORY_FLAG = 22
        OFFSET_FILERECORD_GET_MFT_REAL_LENGTH = 24
        OFFSET_FILERECORD_GET_MFT_ALLOCATE_LENGTH = 28
        OFFSET_FILERECORD_GET_FILE_RECORD_INDEX = 32
        OFFSET_FILERECORD_GET_MFT_FILE_RECORD = 44
        OFFSET_0X10_GET_0X10_LENGTH = 4
        OFFSET_0X10_GET_0X10_CONTENT_LENGTH = 16
        OFFSET_0X10_GET_0X10_HEADER_LENGTH = 20
        OFFSET_0X10_BODY_GET_FILE_CREATE_TIME = 0
        OFFSET_0X10_BODY_GET_FILE_MODIFIED_TIME = 8
        OFFSET_0X10_BODY_GET_MFT_MODIFIED_TIME = 16
        OFFSET_0X10_BODY_GET_FILE_READ_TIME = 24
        OFFSET_0X20_GET_0X20_LENGTH = 4
        OFFSET_0X20_GET_0X20_HEADER_LENGTH = 20
        OFFSET_0X30_GET_0X30_LENGTH = 4
        OFFSET_0X30_GET_RESIDENT_FLAG = 8
        OFFSET_0X30_GET_FILE_NAME_ATTRIB = 9
        OFFSET_0X30_GET_0X30_HEADER_LENGTH = 20
        OFFSET_0X30_BODY_GET_FILE_CREATE_TIME = 8
        OFFSET_0X30_BODY_GET_FILE_MODIFIED_TIME = 16
        OFFSET_0X30_BODY_GET_MFT_MODIFIED_TIME = 24
        OFFSET_0X30_BODY_GET_FILE_READ_TIME = 32
        OFFSET_0X30_BODY_GET_FILE_ALLOCATE_LENGTH = 40
        OFFSET_0X30_BODY_GET_FILE_REAL_LENGTH = 48
        OFFSET_0X30_BODY_GET_FILE_NAME_LENGTH = 64
        OFFSET_0X30_BODY_GET_FILE_NAME_TYPE = 65
        OFFSET_0X30_BODY_GET_FILE_NAME = 66
        OFFSET_0X40_GET_0X40_LENGTH = 4
        OFFSET_0X50_GET_0X50_LENGTH = 4
        OFFSET_0X60_GET_FILE_NAME_LENGTH = 16
        OFFSET_0X60_GET_FILE_NAME_HEADER = 24
        OFFSET_0X80_GET_0X80_LENGTH = 4
        OFFSET_0X80_GET_RESIDENT_FLAG = 8
        OFFSET_0X80_GET_FILE_NAME_ATTRIB = 9
        OFFSET_0X80_GET_RESIDENT_FILE_REAL_SIZE = 16
        OFFSET_0X80_GET_RESIDENT_FILE_HEADER = 20
        OFFSET_0X80_GET_ATTRIBUTE_NAME = 24
        OFFSET_0X80_GET_NO_RESIDENT_DATA_RUN_HEADER = 32
        OFFSET_0X80_GET_NO_RESIDENT_FILE_ALLOCATE_SIZE = 40
        OFFSET_0X80_GET_NO_RESIDENT_FILE_REAL_SIZE = 48
        OFFSET_0X80_INSIDE_0X20_GET_RECORD_NUM = 16
        OFFSET_0X90_GET_0X90_LENGTH = 4
        OFFSET_0X90_GET_BODY_LENGTH = 16
        OFFSET_0X90_GET_BODY_OFFSET = 20
        OFFSET_0X90_GET_INDEX_FLAG = 60
        OFFSET_0X90_GET_DATA_RUN_LENGTH = 8
        OFFSET_0XA0_GET_0XA0_LENGTH = 4
        OFFSET_0XA0_GET_DATA_RUN = 32
        OFFSET_0X100_GET_0X100_LENGTH = 4
    End Enum

    Private Enum INDEX_FLAG
        SMALL_INDEX = 0
        LARGE_INDEX = 1
    End Enum

    ''' <summary>
    ''' Offsets inside index entries; GetDataRunLargeIndexNTFS reads the entry length at 8 and the
    ''' name type at 81.
    ''' </summary>
    Private Enum INDEX_NTFS
        OFFSET_INDEX_HEADER_GET_SIZE_OF_INDEX_ALLOC = 28
        OFFSET_INDEX_HEADER_GET_MODIFIED_VALUE = 40
        OFFSET_INDEX_HEADER_GET_MODIFIED_VALUE_LENGTH = 6
        OFFSET_INDEX_HEADER_GET_HEADER_INDEX_ALLOC_SERIAL = 24
        OFFSET_INDEX_SERIAL_HEADER_GET_SIZE_OF_INDEX_ALLOC_SERIAL = 8
        OFFSET_INDEX_SERIAL_HEADER_GET_FILE_NAME_LENGTH = 80
        OFFSET_INDEX_SERIAL_HEADER_GET_FILE_NAME_SPACE = 81
        OFFSET_INDEX_SERIAL_HEADER_GET_FILE_NAME_HEADER = 82
        OFFSET_INDEX_SERIAL_HEADER_GET_PARENT_MFT_RECORD_NUM = 16
    End Enum

    ''' <summary>
    ''' INFO2 layout as read here: records of 800 bytes, with the ASCII path at 20, the number at
    ''' 280 and the UTF-16 path at 300 of each record.
    ''' </summary>
    Private Enum INFO2_INFO
        INFO2_HEADER_LENGTH = 16
        OFFSET_HEADER_OF_ASCII = 20
        OFFSET_HEADER_OF_UNICODE = 300
        OFFSET_HEADER_OF_NUMBER = 280
        INFO2_RECORD_LENGTH = 800
    End Enum

    ''' <summary>
    ''' A group of lost folder and file records with parent parRecNum; bcNdCreated marks it as being
    ''' built or built.
    ''' </summary>
    Public Structure LOST_DIR_NTFS
        Public bcNdCreated As Boolean
        Public parRecNum As Long
        Public nLostRecDir As Integer
        Public lostRecDir() As REC_DIR_NTFS
        Public nLostRecFile As Integer
        Public lostRecFile() As REC_FILE_NTFS
    End Structure

    ''' <summary>
    ''' Per-partition scan lists: for lost and deleted folders and files, a list kept sorted by
    ''' parent with its count, and a temporary buffer with its count filled by SaveTmpRecordNTFS.
    ''' scaDir holds the placeholder nodes made by GetScatterNodeNTFS, nScaDir how many are in use.
    ''' </summary>
    Public Structure REC_DIR_FILE_NTFS
        Public delRecDir() As REC_DIR_NTFS
        Public nDelRecDir As Integer
        Public tmpDelRecDir() As REC_DIR_NTFS
        Public nTmpDelRecDir As Integer
        Public lostRecDir() As REC_DIR_NTFS
        Public nLostRecDir As Integer
        Public tmpLostRecDir() As REC_DIR_NTFS
        Public nTmpLostRecDir As Integer
        Public delRecFile() As REC_FILE_NTFS
        Public nDelRecFile As Integer
        Public tmpDelRecFile() As REC_FILE_NTFS
        Public nTmpDelRecFile As Integer
        Public lostRecFile() As REC_FILE_NTFS
        Public nLostRecFile As Integer
        Public tmpLostRecFile() As REC_FILE_NTFS
        Public nTmpLostRecFile As Integer
        Public scaDir() As REC_DIR_SCA_NTFS
        Public nScaDir As Integer
    End Structure

    ''' <summary>
    ''' cNdMy stays Nothing until the record's tree node is made;
    ''' CreateLostFolderFileUnderLostParentNTFS tests it to see whether a parent folder is built
    ''' yet.
    ''' </summary>
    Public Structure REC_DIR_NTFS
        Public fRecNum As Long
        Public fNameFileRec As String
        Public fModifiedTime As String
        Public parRecNum As Long
        Public cNdMy As dynNode
    End Structure

    ''' <summary>
    ''' A placeholder entry: the parent record number it stands for and its node.
    ''' </summary>
    Public Structure REC_DIR_SCA_NTFS
        Public fRecNum As Long
        Public cNdMy As dynNode
    End Structure

    ''' <summary>
    ''' pMFT is the 1-based MFT fragment index passed to GetFileRecordSectorsNTFS; fSize is the real
    ''' size in bytes.
    ''' </summary>
    Public Structure REC_FILE_NTFS
        Public fRecNum As Long
        Public fNameFileRec As String
        Public fModifiedTime As String
        Public parRecNum As Long
        Public pMFT As Integer
        Public fSize As Long
    End Structure

    ''' <summary>
    ''' Name types found at body offset 65 of a 0x30 attribute; only DOS is compared in this module.
    ''' </summary>
    Private Enum SPACE_FILE_NAME_NTFS
        POSIX = 0
        WINS32 = 1
        DOS = 2
        WINS32DOS = 3
    End Enum
End Module
