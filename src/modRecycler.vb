Imports VB = Microsoft.VisualBasic

Module modRecycler

    ''' <summary>
    ''' Module-wide result of the scan. Nothing in this module calls Initialize, so counts and
    ''' arrays carry over from one partition to the next within a pass. The collect functions need
    ''' its arrays to be either Nothing or sized in blocks of ten, matching their counts.
    ''' </summary>
    Public myRecycler As RECYCLER

    Private Enum RECYCLER_TYPE
        TYPE_RECYCLER = 0
        TYPE_RECYCLER_BIN = 1
    End Enum


    ''' <summary>
    ''' Visits partitions 0 to tPartFul - 1 and dispatches on the upper-cased name of each top-level
    ''' child of a partition's cNdLost node. The match is exact, so only these two names are
    ''' handled. A -1 from a collector only adds a line to ErrInfo and the loop goes on, while an
    ''' exception ends the whole pass after logging.
    ''' </summary>
    Public Sub FixRecyclerFolderFileInfoNTFS()
        Try
            Dim cNdRecycler As dynNode = Nothing
            Dim iFile As Integer
            Dim iFileCount As Integer

            Dim cNdS_R As dynNode = Nothing
            Dim pDR As Integer
            For pDR = 0 To tPartFul - 1
                ' A partition with no NTFS records (a FAT32 one) has no cNdLost node.
                If drvFul.PartDirFileNTFS(pDR).cNdLost Is Nothing Then Continue For

                ' The nodes collection is walked from 1 to count, so it is 1-based.
                iFileCount = drvFul.PartDirFileNTFS(pDR).cNdLost.nodes.count

                For iFile = 1 To iFileCount
                    cNdRecycler = drvFul.PartDirFileNTFS(pDR).cNdLost.nodes(iFile)

                    '开始处理RECYCLER\S-1-5-21-1063502441-964766451-682353524-1003\Info2
                    If cNdRecycler.text.ToUpper = "RECYCLER" Then
                        ' Collect_RECYCLER_S_NTFS returns -1 for a missing INFO2, for a failed
                        ' parse and after an exception alike, so this message does not tell them
                        ' apart.
                        If Collect_RECYCLER_S_NTFS(cNdRecycler) = -1 Then
                            ErrInfo = ErrInfo + "modRecycler<FixRecyclerFolderFileInfoNTFS>: " + _
                                      "Some errors have been occured while scanning Recycler" + vbCrLf
                        End If
                    ElseIf cNdRecycler.text.ToUpper = "$RECYCLE.BIN" Then
                        '处理$RECYCLE.BIN
                        If Collect_RECYCLEBIN_S_NTFS(cNdRecycler) = -1 Then
                            ErrInfo = ErrInfo + "modRecycler<FixRecyclerFolderFileInfoNTFS>: " + _
                                      "Some errors have been occured while scanning RecycleBin" + vbCrLf
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<FixRecyclerFolderFileInfoNTFS>: " + ex.ToString + vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Records each child whose name begins with "S-" as a new RECYCLER entry, lists its other
    ''' contents, then parses its INFO2 record. Children without that prefix are skipped. The first
    ''' S- folder without INFO2, or whose INFO2 fails to parse, returns -1 at once, so later S-
    ''' folders of this RECYCLER are not recorded. The result is 0 only when all were handled.
    ''' </summary>
    Private Function Collect_RECYCLER_S_NTFS(ByVal cNdRecycler As dynNode) As Integer
        Dim retValue As Integer = -1
        Try
            Dim cNdS_XXXX_ As dynNode
            Dim iFileCount As Integer
            Dim iFile As Integer

            iFileCount = cNdRecycler.nodes.count
            For iFile = 1 To iFileCount
                cNdS_XXXX_ = cNdRecycler.nodes.Item(iFile)
                '开始处理RECYCLER\S-1-5-21-1063502441-964766451-682353524-1003\Info2
                If VB.Left(cNdS_XXXX_.text, 2) = "S-" Then


                    ' 处理S-1-....
                    myRecycler.pointerRecycler = myRecycler.pointerRecycler + 1
                    ' Ten-slot growth: the ReDim runs when the new count is 1, 11, 21 and so on,
                    ' and sets the upper bound to count + 8. Count 1 gives indices 0 to 9, and
                    ' count 11 gives 0 to 19. New recyclerDelete elements start with pointer 0 and
                    ' arrays Nothing, which Collect_RECYCLER_INFO2_NTFS relies on.
                    If (myRecycler.pointerRecycler - 1) Mod 10 = 0 Then
                        ReDim Preserve myRecycler.recyclerFileName(myRecycler.pointerRecycler + 8)
                        ReDim Preserve myRecycler.recyclerRecordNum(myRecycler.pointerRecycler + 8)
                        ReDim Preserve myRecycler.recyclerModifiedTime(myRecycler.pointerRecycler + 8)

                        ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler + 8)
                    End If
                    ' The slot for this S- folder is count - 1. Collect_RECYCLER_INFO2_NTFS finds
                    ' the same slot through myRecycler.pointerRecycler, so the counter must be
                    ' raised before that call.
                    myRecycler.recyclerFileName(myRecycler.pointerRecycler - 1) = cNdS_XXXX_.text
                    myRecycler.recyclerRecordNum(myRecycler.pointerRecycler - 1) = cNdS_XXXX_.fileRecNumNTFS
                    myRecycler.recyclerModifiedTime(myRecycler.pointerRecycler - 1) = cNdS_XXXX_.mTime

                    ' Must run after the slot above exists, because it appends the folder's other
                    ' children to recyclerDelete(pointerRecycler - 1).
                    Dim cNdInfo2 As dynNode = Collect_RECYCLER_INFO2_NTFS(cNdS_XXXX_)

                    If cNdInfo2 IsNot Nothing Then
                        ' Passes the count itself, not count - 1, as the sub-recycler index.
                        ' ReadINFO20NTFS forwards it unchanged to Check0X80NTFS.
                        If ReadINFO20NTFS(cNdInfo2, myRecycler.pointerRecycler) <> -1 Then
                            '成功
                        Else
                            Return retValue
                        End If
                    Else
                        Return retValue
                    End If
                End If
            Next

            retValue = 0
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<Collect_RECYCLER_S_NTFS>: " + ex.ToString + vbCrLf
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Scans one S- folder of RECYCLER. It returns the child named exactly "INFO2" (the last one if
    ''' several match, Nothing if none is found before the end or an exception) and skips
    ''' "desktop.ini". Every other child is appended to recyclerDelete(pointerRecycler - 1), with
    ''' folderIs telling directories from files. These name tests are case-sensitive, unlike the
    ''' upper-cased test on the RECYCLER folder itself.
    ''' </summary>
    Private Function Collect_RECYCLER_INFO2_NTFS(ByVal cNdS_ As dynNode) As dynNode
        Dim cNdINFO2 As dynNode = Nothing
        Try
            Dim iFileCount As Integer
            Dim iFile As Integer
            Dim cNdEntry As dynNode
            iFileCount = cNdS_.nodes.count
            For iFile = 1 To iFileCount
                cNdEntry = cNdS_.nodes.Item(iFile)
                If cNdEntry.text = "INFO2" Then
                    cNdINFO2 = cNdEntry
                ElseIf cNdEntry.text = "desktop.ini" Then
                    '系统文档,无他用!
                Else
                    If cNdEntry.dirMark = True Then
                        '找到目录
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer = myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 1
                        ' Same ten-slot growth as the S- arrays, applied to this entry's five
                        ' parallel arrays. Every field is written through the full
                        ' myRecycler.recyclerDelete(...) path because RECYCLER_DELETE is a
                        ' structure: a local copy would be updated instead of the stored element.
                        If (myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) Mod 10 = 0 Then
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).modifiedTime(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).recordNum(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).fileName(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).folderIs(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).cNd(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                        End If
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).modifiedTime(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.mTime
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).recordNum(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.fileRecNumNTFS
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).fileName(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.text
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).folderIs(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = True
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).cNd(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry
                    Else
                        '找到文件
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer = myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 1
                        ' The file branch repeats the directory branch, and only folderIs differs
                        ' (False here).
                        If (myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) Mod 10 = 0 Then
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).modifiedTime(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).recordNum(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).fileName(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).folderIs(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                            ReDim Preserve myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).cNd(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer + 8)
                        End If
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).modifiedTime(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.mTime
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).recordNum(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.fileRecNumNTFS
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).fileName(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry.text
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).folderIs(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = False
                        myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).cNd(myRecycler.recyclerDelete(myRecycler.pointerRecycler - 1).pointer - 1) = cNdEntry
                    End If
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<Collect_RECYCLER_INFO2_NTFS>: " + ex.ToString + vbCrLf
        End Try
        Return cNdINFO2
    End Function

    ''' <summary>
    ''' Reads the MFT file record of an INFO2 node and passes it through a fixed chain of checks.
    ''' Each step returns the offset of the next attribute header in B, or -1, which aborts with -1.
    ''' The result is 0 only when Check0X80NTFS also succeeds.
    ''' </summary>
    Private Function ReadINFO20NTFS(ByVal INFO2cNd As dynNode, ByVal pointerSubRecycler As Integer) As Integer
        Dim retValue As Integer = -1
        Try
            Dim pHead0X10 As Integer
            Dim pHead0X20 As Integer
            Dim pHead0X30 As Integer
            Dim pHead0X40 As Integer
            Dim pHead0X50 As Integer

            Dim iRecordLen As Integer

            Dim B() As Byte
            Dim curBlkFileRec As BLK_FILE_REC_NTFS

            ' One file record is sectorsPerFileRecord × BytesPerSector bytes, for example 2 × 512
            ' = 1024, so B spans indices 0 to 1023. DBR is indexed with pPart - 1, so pPart counts
            ' partitions from 1.
            iRecordLen = drvFul.DBR(INFO2cNd.pPart - 1).sectorsPerFileRecord * drvFul.DBR(INFO2cNd.pPart - 1).BytesPerSector
            ReDim B(iRecordLen - 1)

            curBlkFileRec = New BLK_FILE_REC_NTFS
            ' Maps the record number to its first sector through the node's own pMFT and
            ' partition, then reads iRecordLen bytes from there into B.
            curBlkFileRec.firstSectorsNum = GetFileRecordSectorsNTFS(INFO2cNd.fileRecNumNTFS, INFO2cNd.pMFT, INFO2cNd.pPart)
            If ReadFileRecordSectorsNTFS(B, curBlkFileRec.firstSectorsNum, iRecordLen, INFO2cNd.pPart) = -1 Then
                Return retValue
            End If
            ' The record fields start empty or zero so the checks below fill them from this record
            ' alone. curFound0X20 and curFileRealSize go to Check0X20NTFS, and curFileRealSize
            ' later goes to Check0X80NTFS.
            curBlkFileRec.curFileRecordNumber = INFO2cNd.fileRecNumNTFS
            curBlkFileRec.curFileRealSize = 0
            curBlkFileRec.curModifiedTime = ""
            curBlkFileRec.curFound0X20 = False

            curBlkFileRec.curFileName = ""

            curBlkFileRec.curPointerRecord = 0
            ' curPointerRecord is the start of the record in B, 0 here, and the header offsets
            ' below are added to it.
            If CheckFileRecordNTFS(B, curBlkFileRec.curFileRecordNumber, curBlkFileRec.curPointerRecord) = -1 Then
                Return retValue
            End If

            ' A record flagged as neither file nor directory (NONE_FLAG) is rejected before any
            ' attribute is read.
            curBlkFileRec.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(B, curBlkFileRec.curPointerRecord)
            If curBlkFileRec.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                Return retValue
            End If
            If CheckModifiedValueNTFS(B, curBlkFileRec.curPointerRecord, INFO2cNd.pPart) = -1 Then
                Return retValue
            End If
            ' The file record header holds the offset to its first attribute at 0x14. Only the low
            ' byte is read here. For example, a value of 0x38 with curPointerRecord 0 gives pHead0X10 =
            ' 56.
            pHead0X10 = B(curBlkFileRec.curPointerRecord + &H14) + curBlkFileRec.curPointerRecord
            ' The attribute walk follows NTFS type order 0x10, 0x20, 0x30, 0x40, 0x50, 0x80. Each
            ' check starts from the offset the previous one returned, so the calls cannot be
            ' reordered or skipped.
            pHead0X20 = Check0X10NTFS(B, pHead0X10, curBlkFileRec.curModifiedTime)
            If pHead0X20 = -1 Then
                Return retValue
            End If
            pHead0X30 = Check0X20NTFS(B, pHead0X20, curBlkFileRec.curFound0X20, curBlkFileRec.curFileRealSize, INFO2cNd.pMFT, INFO2cNd.pPart)
            If pHead0X30 = -1 Then
                Return retValue
            End If

            ' Check0X30NTFS is the only step handed the whole curBlkFileRec.
            pHead0X40 = Check0X30NTFS(B, pHead0X30, curBlkFileRec)
            If pHead0X40 = -1 Then
                Return retValue
            End If
            pHead0X50 = Check0X40NTFS(B, pHead0X40)
            If pHead0X50 = -1 Then
                Return retValue
            End If
            Dim pHead0X80 As Integer = Check0X50NTFS(B, pHead0X50)
            If pHead0X80 = -1 Then
                Return retValue
            End If

            Dim ret0X80 As Integer = Check0X80NTFS(B, curBlkFileRec.curFileRealSize, curBlkFileRec.curPointerRecord, pHead0X80, pointerSubRecycler, -1, INFO2cNd.pMFT, INFO2cNd.pPart)
            If ret0X80 = -1 Then
                Return retValue
            End If
            retValue = 0
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<ReadINFO20NTFS>: " + ex.ToString + vbCrLf
        End Try
        Return retValue
    End Function

    Private Function Collect_RECYCLEBIN_S_NTFS(ByVal cNdRecycleBin As dynNode) As Integer
        Dim retValue As Integer = -1
        Try
            Dim cNdS_XXXX_ As dynNode
            Dim iFileCount As Integer

            Dim p As Integer
            iFileCount = cNdRecycleBin.nodes.count
            For p = 1 To iFileCount
                cNdS_XXXX_ = cNdRecycleBin.nodes(p)

                If VB.Left(cNdS_XXXX_.text, 2) = "S-" Then

                    ' 处理S-1-....
                    myRecycler.pointerRecyclerBin = myRecycler.pointerRecyclerBin + 1
                    ' Same ten-slot growth as for pointerRecycler: count 1 gives indices 0 to 9,
                    ' and count 11 gives 0 to 19. New recyclerBinDelete elements start with
                    ' pointerSI and pointerSR at 0.
                    If (myRecycler.pointerRecyclerBin - 1) Mod 10 = 0 Then
                        ReDim Preserve myRecycler.recyclerBinFileName(myRecycler.pointerRecyclerBin + 8)
                        ReDim Preserve myRecycler.recyclerBinRecordNum(myRecycler.pointerRecyclerBin + 8)
                        ReDim Preserve myRecycler.recyclerBinModifiedTime(myRecycler.pointerRecyclerBin + 8)

                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin + 8)
                    End If
                    myRecycler.recyclerBinFileName(myRecycler.pointerRecyclerBin - 1) = cNdS_XXXX_.text
                    myRecycler.recyclerBinRecordNum(myRecycler.pointerRecyclerBin - 1) = cNdS_XXXX_.fileRecNumNTFS
                    myRecycler.recyclerBinModifiedTime(myRecycler.pointerRecyclerBin - 1) = cNdS_XXXX_.mTime

                    If Collect_RECYCLEBIN_INFO2_NTFS(cNdS_XXXX_) Then
                        '读取回收站里的信息
                        Dim i, j As Integer, pIt As Integer
                        Dim jCount As Integer
                        For pIt = 0 To myRecycler.pointerRecyclerBin - 1
                            For i = 0 To myRecycler.recyclerBinDelete(pIt).pointerSI - 1
                                '恢复元数据
                                RecoverRecyclerBinSI(pIt, i)
                            Next
                        Next

                        '剔除$I文件,因为还原元数据时，已经考虑了对DATA的恢复，故可以删除$I文件的条目
                        j = 1
                        ' jCount is read once and lowered on each removal, so the loop bound
                        ' follows the shrinking collection.
                        jCount = cNdS_XXXX_.nodes.count
                        ' j advances only when nothing was removed, because Remove shifts the next
                        ' node into position j. For example, with children $IX, $RX and
                        ' desktop.ini, $IX is removed (jCount 2, j stays 1). Then $RX and
                        ' desktop.ini are kept, and their file-type twins take their names.
                        Do While j <= jCount
                            ' Unlike the upper-cased test in Collect_RECYCLEBIN_INFO2_NTFS, this
                            ' prefix test is case-sensitive, and it also matches directories.
                            If VB.Left(cNdS_XXXX_.nodes(j).text, 2) = "$I" Then
                                ' The file-type twin is handled first, while the node is still
                                ' reachable through nodes(j) for its key.
                                RecycleFileTypeNodeNTFS(cNdS_XXXX_.nodes(j), True)
                                cNdS_XXXX_.nodes.Remove(cNdS_XXXX_.nodes(j).key)
                                jCount = jCount - 1
                            Else
                                RecycleFileTypeNodeNTFS(cNdS_XXXX_.nodes(j), False)
                                j = j + 1
                            End If
                        Loop
                    End If

                End If
            Next

            retValue = 0
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<Collect_RECYCLEBIN_S_NTFS>: " + ex.ToString + vbCrLf
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' CreateNodeNTFS filed each file in the "by file type" tree before this pass. The node filed
    ''' there for the same record as cNd takes cNd's restored name, or goes with it (bRemove).
    ''' </summary>
    Private Sub RecycleFileTypeNodeNTFS(ByVal cNd As dynNode, ByVal bRemove As Boolean)
        ' Searches sections, then groups, then nodes of myFileType for a non-directory node with
        ' the same partition and record number. Only the first match is changed.
        Try
            Dim i, j, k As Integer
            Dim cNdType As dynNode
            For i = 0 To myFileType.nSecNd - 1
                For j = 0 To myFileType.SecNd(i).nNd - 1
                    For k = 1 To myFileType.SecNd(i).Nd(j).nodes.count
                        cNdType = myFileType.SecNd(i).Nd(j).nodes(k)
                        If cNdType.pPart = cNd.pPart And cNdType.fileRecNumNTFS = cNd.fileRecNumNTFS And cNdType.dirMark = False Then
                            If bRemove Then
                                myFileType.SecNd(i).Nd(j).nodes.Remove(cNdType.key)
                            Else
                                cNdType.text = cNd.text
                            End If
                            ' Leaving right after the change also matters when a node was removed.
                            ' The For k bound was fixed when the loop began, so continuing after
                            ' Remove could index past the shortened collection.
                            Exit Sub
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<RecycleFileTypeNodeNTFS>: " + ex.ToString + vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Lists one S- folder of $RECYCLE.BIN into recyclerBinDelete(pointerRecyclerBin - 1). Files
    ''' starting "$I" go to the SI arrays. Files and directories starting "$R" go to the SR arrays,
    ''' with folderIsSR recording which they were. Everything else, including directories starting
    ''' "$I", is ignored. Prefix tests use the upper-cased name, while the "desktop.ini" test does
    ''' not. Returns True once anything is listed, even if a later child throws.
    ''' </summary>
    Private Function Collect_RECYCLEBIN_INFO2_NTFS(ByVal cNdS_ As dynNode) As Boolean
        Dim retValue As Boolean = False
        Try
            Dim iFileCount As Integer
            Dim iFile As Integer
            Dim cNdEntry As dynNode
            iFileCount = cNdS_.nodes.count
            For iFile = 1 To iFileCount
                cNdEntry = cNdS_.nodes.Item(iFile)
                If cNdEntry.text = "desktop.ini" Then
                    '系统文档,无他用!
                    Continue For
                End If

                If cNdEntry.dirMark = True Then
                    If VB.Left(cNdEntry.text.ToUpper, 2) = "$R" Then

                        retValue = True
                        '找到DATA索引文件目录,则建立回收站的所有者条目
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR = myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 1
                        ' Ten-slot growth for the SR arrays of the current bin entry. Each write
                        ' goes through the full array path, so the stored structure, not a copy,
                        ' is changed.
                        If (myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) Mod 10 = 0 Then
                            ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                            ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                            ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                            ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                            ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                        End If
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.mTime
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.fileRecNumNTFS
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.text
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = True
                        myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry
                    End If
                ElseIf VB.Left(cNdEntry.text.ToUpper, 2) = "$I" Then

                    retValue = True

                    '找到INDEX文件，则建立回收站的所有者条目
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI = myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 1
                    ' Same growth for the SI arrays. Slot pointerSI - 1 is the index
                    ' RecoverRecyclerBinSI later receives as pointerDeleteSI.
                    If (myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) Mod 10 = 0 Then
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumberSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI + 8)
                    End If
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) = cNdEntry.mTime
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumberSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) = cNdEntry.fileRecNumNTFS
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) = cNdEntry.text
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) = False
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSI(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSI - 1) = cNdEntry
                ElseIf VB.Left(cNdEntry.text.ToUpper, 2) = "$R" Then

                    retValue = True
                    '找到DATA索引文件目录,则建立回收站的所有者条目
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR = myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 1
                    If (myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) Mod 10 = 0 Then
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                        ReDim Preserve myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR + 8)
                    End If
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).modifiedTimeSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.mTime
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).recordNumSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.fileRecNumNTFS
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).fileNameSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry.text
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).folderIsSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = False
                    myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).cNdSR(myRecycler.recyclerBinDelete(myRecycler.pointerRecyclerBin - 1).pointerSR - 1) = cNdEntry
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<Collect_RECYCLEBIN_INFO2_NTFS>: " + ex.ToString + vbCrLf
        End Try
        Return retValue
    End Function

    Private Function RecoverRecyclerBinSI(ByVal pointerSubRecyclerBin As Integer, ByVal pointerDeleteSI As Integer) As Integer
        Dim retValue As Integer = -1
        Try
            Dim pHead0X10 As Integer
            Dim pHead0X20 As Integer
            Dim pHead0X40 As Integer
            Dim pHead0X50 As Integer
            Dim pHead0X80 As Integer

            Dim iFileRecordNumber As Long
            Dim iRecordLen As Integer

            Dim B() As Byte
            Dim curBlkFileRec As BLK_FILE_REC_NTFS

            iFileRecordNumber = myRecycler.recyclerBinDelete(pointerSubRecyclerBin).recordNumberSI(pointerDeleteSI)
            iRecordLen = drvFul.DBR(myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart - 1).sectorsPerFileRecord * drvFul.DBR(myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart - 1).BytesPerSector
            ReDim B(iRecordLen - 1)

            curBlkFileRec = New BLK_FILE_REC_NTFS
            curBlkFileRec.firstSectorsNum = GetFileRecordSectorsNTFS(iFileRecordNumber, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pMFT, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart)
            If ReadFileRecordSectorsNTFS(B, curBlkFileRec.firstSectorsNum, iRecordLen, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart) = -1 Then
                Return retValue
            End If
            curBlkFileRec.curFileRecordNumber = iFileRecordNumber
            curBlkFileRec.curFileRealSize = 0
            curBlkFileRec.curModifiedTime = ""
            curBlkFileRec.curFound0X20 = False
            curBlkFileRec.curFileName = ""
            curBlkFileRec.curPointerRecord = 0
            If CheckFileRecordNTFS(B, curBlkFileRec.curFileRecordNumber, curBlkFileRec.curPointerRecord) = -1 Then
                Return retValue
            End If

            curBlkFileRec.curFileDirectoryFlag = GetFileDirectoryTypeNTFS(B, curBlkFileRec.curPointerRecord)
            If curBlkFileRec.curFileDirectoryFlag = FILE_DIR_FLAG_NTFS.NONE_FLAG Then
                Return retValue
            End If
            If CheckModifiedValueNTFS(B, curBlkFileRec.curPointerRecord, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart) = -1 Then
                Return retValue
            End If
            pHead0X10 = B(curBlkFileRec.curPointerRecord + &H14) + curBlkFileRec.curPointerRecord
            pHead0X20 = Check0X10NTFS(B, pHead0X10, curBlkFileRec.curModifiedTime)
            If pHead0X20 = -1 Then
                Return retValue
            End If
            Dim pHead0X30 As Integer = Check0X20NTFS(B, pHead0X20, curBlkFileRec.curFound0X20, curBlkFileRec.curFileRealSize, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pMFT, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart)
            If pHead0X30 = -1 Then
                Return retValue
            End If
            pHead0X40 = Check0X30NTFS(B, pHead0X30, curBlkFileRec)
            If pHead0X40 = -1 Then
                Return retValue
            End If
            pHead0X50 = Check0X40NTFS(B, pHead0X40)
            If pHead0X50 = -1 Then
                Return retValue
            End If
            pHead0X80 = Check0X50NTFS(B, pHead0X50)
            If pHead0X80 = -1 Then
                Return retValue
            End If

            Dim ret0X80 As Integer = Check0X80NTFS(B, curBlkFileRec.curFileRealSize, curBlkFileRec.curPointerRecord, pHead0X80, pointerSubRecyclerBin, pointerDeleteSI, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pMFT, myRecycler.recyclerBinDelete(pointerSubRecyclerBin).cNdSI(pointerDeleteSI).pPart)
            If ret0X80 = -1 Then
                Return retValue
            End If
            retValue = 0
        Catch ex As Exception
            ErrInfo = ErrInfo + "modRecycler<RecoverRecyclerBinSI>: " + ex.ToString + vbCrLf
        End Try
        Return retValue

    End Function

    ''' <summary>
    ''' SI信息
    ''' </summary>
    Public Enum SI_INFO
        ''' <summary>
        ''' 路径信息开始偏移
        ''' </summary>
        ''' <remarks></remarks>
        OFFSET_HEADER_FILE_NAME = 24
    End Enum
    ''' <summary>
    ''' 回收站信息
    ''' </summary>
    ''' <remarks></remarks>
    Structure RECYCLER
        ''' <summary>
        ''' Count of filled RECYCLER S- entries. The four recycler arrays below use it as their
        ''' length in use, while their capacity is rounded up to a multiple of ten.
        ''' </summary>
        Dim pointerRecycler As Integer
        Dim recyclerFileName() As String
        Dim recyclerRecordNum() As Long
        Dim recyclerModifiedTime() As String
        Dim recyclerDelete() As RECYCLER_DELETE

        ''' <summary>
        ''' Same role as pointerRecycler, for the four recyclerBin arrays.
        ''' </summary>
        Dim pointerRecyclerBin As Integer
        Dim pointerMFT() As Integer
        '可能多个回收站的情况：
        ' 1> 每个盘一个回收站
        ' 2> 每个用户一个回收站，每个用户可能存在对分区的许可，导致多个用户的回收站中存在同一分区的删除记录
        Dim recyclerBinFileName() As String
        Dim recyclerBinRecordNum() As Long
        Dim recyclerBinModifiedTime() As String
        Dim recyclerBinDelete() As RECYCLER_BIN__DELETE

        ''' <summary>
        ''' Resets both counts to 0 and drops every array, so the next recorded S- entry triggers
        ''' the first ten-slot ReDim at count 1.
        ''' </summary>
        Sub Initialize()
            pointerRecycler = 0
            recyclerFileName = Nothing
            recyclerRecordNum = Nothing
            recyclerModifiedTime = Nothing
            recyclerDelete = Nothing

            pointerRecyclerBin = 0
            pointerMFT = Nothing
            recyclerBinFileName = Nothing
            recyclerBinRecordNum = Nothing
            recyclerBinModifiedTime = Nothing
            recyclerBinDelete = Nothing
        End Sub
    End Structure
    Structure RECYCLER_BIN__DELETE
        '一个INFO2文件有一个条目信息元组，
        '而在原回收站删除文件中，会同时删除$I,$R
        '所以，INFO2文件条目信息要包含$I,$R信息
        'INFO2信息
        Dim pointerSI As Integer
        Dim cNdSI() As dynNode
        Dim modifiedTimeSI() As String
        Dim recordNumberSI() As Long
        Dim fileNameSI() As String
        Dim folderIsSI() As Boolean 'True表示目录,False表示文件
        '$R信息
        Dim pointerSR As Integer
        Dim cNdSR() As dynNode
        Dim modifiedTimeSR() As String
        Dim recordNumSR() As Long
        Dim fileNameSR() As String
        Dim folderIsSR() As Boolean 'True表示目录,False表示文件
    End Structure
    ''' <summary>
    ''' One element per S- folder under RECYCLER, listing its children other than INFO2 and
    ''' desktop.ini. The arrays are parallel and filled from index 0 to pointer - 1.
    ''' </summary>
    Structure RECYCLER_DELETE
        Dim pointer As Integer
        Dim cNd() As dynNode
        Dim modifiedTime() As String
        Dim recordNum() As Long
        Dim fileName() As String
        Dim folderIs() As Boolean 'True表示目录，False表示文件
    End Structure

End Module
