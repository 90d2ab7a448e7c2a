' Places recovered FAT32 lost and deleted folder groups in the dynNode tree and repairs recovered
' files' start clusters. The Create routines find the record whose start cluster equals a group's
' parent cluster, read that record's group first if it has no node yet, and add the group's
' records beneath it or beneath a placeholder from GetScatterNodeFAT32. FileHeadMatchFAT32 and
' FileSizeMatchWithoutHeadFAT32 pick a full start cluster by testing with FileSizeMatchFAT32 where
' the file's last sector ends, and GetTableCluLink splits a FAT chain into runs. State sits per
' partition in drvFul, node keys come from myPathType.nRecKey, and caught errors are appended to
' ErrInfo.
Option Strict Off
Option Explicit On

Partial Module modFAT32

#Region "FAT32 Related"
#End Region

#Region "FAT32 related function"
    ''' <summary>
    ''' Attaches the records of lost group foldersFAT32 beneath its parent folder's node. The parent
    ''' is looked for first among the lost groups, then among the deleted groups, and a FullScatter
    ''' placeholder is used when neither has it. pointer is the group's own index in lostDir and is
    ''' skipped in the lost search so the group cannot match itself; the same index is skipped in
    ''' the deleted search as well. foldersFAT32 is ByRef so the cNdMy links and the bcNdCreated
    ''' flag written below reach the caller's record.
    ''' </summary>
    Private Sub CreateLostFolderFileUnderLostParentFAT32(ByRef foldersFAT32 As LOST_DIR_FAT32, ByVal pointer As Integer, ByVal pPart As Integer)
        Dim bRecParentFound As Boolean
        Dim i, j As Integer
        Try
            'adjust the lostNode under parent lostNode first
            bRecParentFound = False
            ' The Exit For statements leave i and j on the matching group and record, and the code
            ' after the loop indexes with them. On no match they run past the ends, but they are
            ' not used because bRecParentFound stays False.
            For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).nLostDir - 1
                ' Yields to the message loop every tenth group so the window keeps responding
                ' during long scans.
                If i Mod 10 = 0 Then System.Windows.Forms.Application.DoEvents()
                If i <> pointer Then
                    For j = 0 To drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).nLostRecDir - 1
                        If foldersFAT32.parCluNum = drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).startCluNum Then
                            bRecParentFound = True
                            Exit For
                        End If
                    Next
                    If bRecParentFound Then
                        Exit For
                    End If
                End If
            Next
            If bRecParentFound Then
                ' When the parent record has no node yet, its whole group is read first; the lines
                ' below then rely on cNdMy being set.
                If drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).cNdMy Is Nothing Then
                    ReadLostFileRecordDirectoryFAT32(drvFul.PartDirFileFAT32(pPart - 1).lostDir(i), i, pPart)
                End If
                'the lostFileRecordDirectory has already been read, and added into the treeview (linked node)
                If Left(drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).cNdMy.key, 1) = "L" Then
                    ' The parent's key decides the routine: an "L" key sends the children to the
                    ' lost-node routine, any other key to GetLostFolderFileUnderDelNodeFAT32,
                    ' which gives them "DF" keys and deleted icons.
                    GetLostFolderFileUnderLostNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).cNdMy, pPart)
                Else
                    GetLostFolderFileUnderDelNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).cNdMy, pPart)
                End If
            Else
                'adjust the lostNode under parent deletedNode
                bRecParentFound = False
                ' Second search over the deleted groups, with the same parent-cluster rule and the
                ' same use of Exit For to leave i and j on the match.
                For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).nDelDir - 1
                    If i Mod 10 = 0 Then System.Windows.Forms.Application.DoEvents()
                    If i <> pointer Then
                        For j = 0 To drvFul.PartDirFileFAT32(pPart - 1).delDir(i).nDelRecDir - 1
                            If foldersFAT32.parCluNum = drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).startCluNum Then
                                bRecParentFound = True
                                Exit For
                            End If
                        Next
                        If bRecParentFound Then
                            Exit For
                        End If
                    End If
                Next
                ' As above, the deleted parent's group is read first when its record has no node
                ' yet.
                If bRecParentFound Then
                    If drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).cNdMy Is Nothing Then
                        ReadDelFileRecordDirectoryFAT32(drvFul.PartDirFileFAT32(pPart - 1).delDir(i), i, pPart)
                    End If
                    'the deletedFileRecordDirectory has already been read, and added into the treeview (linked node)
                    GetLostFolderFileUnderDelNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).cNdMy, pPart)
                Else
                    'no matched parent node found
                    GetLostFolderFileUnderScatterNodeFAT32(foldersFAT32, SCATTER_NUM.FullScatter, pPart)
                End If
            End If
            ' Set only when no exception occurred, since a caught exception jumps past this line
            ' to the handler and leaves the flag unchanged.
            foldersFAT32.bcNdCreated = True
        Catch ex As Exception
            ' The error is appended to ErrInfo with the routine's name and not rethrown, so the
            ' caller sees no exception.
            ErrInfo = ErrInfo & "modFAT32<CreateLostFolderFileUnderLostParentFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Deleted-group counterpart of the lost routine. Parents are looked for only among the deleted
    ''' groups, with pointer, this group's own index in delDir, skipped so it cannot match itself.
    ''' When none matches, a FullScatter placeholder is used.
    ''' </summary>
    Private Sub CreateDelFolderFileUnderDelParentFAT32(ByRef foldersFAT32 As DEL_DIR_FAT32, ByVal pointer As Integer, ByVal pPart As Integer)
        Dim bRecParentFound As Boolean
        Dim i, j As Integer
        Try
            'adjust the deleteNode under parent deletedNode first
            bRecParentFound = False
            For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).nDelDir - 1
                If i Mod 10 = 0 Then System.Windows.Forms.Application.DoEvents()
                If i <> pointer Then
                    For j = 0 To drvFul.PartDirFileFAT32(pPart - 1).delDir(i).nDelRecDir - 1
                        If foldersFAT32.parCluNum = drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).startCluNum Then
                            bRecParentFound = True
                            Exit For
                        End If
                    Next
                    If bRecParentFound Then
                        Exit For
                    End If
                End If
            Next
            ' i and j still point at the matching record because of the Exit For statements; its
            ' group is read first when its record has no node yet.
            If bRecParentFound Then
                If drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).cNdMy Is Nothing Then
                    ReadDelFileRecordDirectoryFAT32(drvFul.PartDirFileFAT32(pPart - 1).delDir(i), i, pPart)
                End If
                'the deletedFileRecordDirectory has already been read, and added into the treeview (linked node)
                GetDelFolderFileUnderDelNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).delDir(i).delRecDir(j).cNdMy, pPart)
            Else
                ' With FullScatter the placeholder takes its name and time from a lost record with
                ' the same start cluster, if one exists.
                GetDelFolderFileUnderScatterNodeFAT32(foldersFAT32, SCATTER_NUM.FullScatter, pPart)
            End If
            foldersFAT32.bcNdCreated = True
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<CreateDelFolderFileUnderDelParentFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Places a lost folder's records whose parent folder was not found under the node that
    ''' GetScatterNodeFAT32 gives for that parent, as GetLostFolderFileUnderLostNodeFAT32 does
    ''' under a found one.
    ''' </summary>
    Public Sub GetLostFolderFileUnderScatterNodeFAT32(ByRef foldersFAT32 As LOST_DIR_FAT32, ByVal scatter As SCATTER_NUM, ByVal pPart As Integer)
        Try
            GetLostFolderFileUnderLostNodeFAT32(foldersFAT32, GetScatterNodeFAT32(foldersFAT32.parCluNum, scatter, False, pPart), pPart)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetLostFolderFileUnderScatterNodeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Same for a deleted folder's records, as GetDelFolderFileUnderDelNodeFAT32 does.
    ''' </summary>
    Public Sub GetDelFolderFileUnderScatterNodeFAT32(ByRef foldersFAT32 As DEL_DIR_FAT32, ByVal scatter As SCATTER_NUM, ByVal pPart As Integer)
        Try
            GetDelFolderFileUnderDelNodeFAT32(foldersFAT32, GetScatterNodeFAT32(foldersFAT32.parCluNum, scatter, True, pPart), pPart)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetDelFolderFileUnderScatterNodeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' The placeholder folder standing in for parent folder parCluNum of a deleted (bDel) or lost
    ''' group: the one registered for it in scaRecDelDirFAT32 or scaRecLostDirFAT32, else a new
    ''' one under the partition's deleted or lost node, keyed "DF" or "LF" and nRecKey, and
    ''' registered, so that later groups with the same parent share it. With FullScatter it takes
    ''' the name and time of a live folder with that cluster (a deleted group's parent was only
    ''' looked for among deleted folders); else it is named lanNTFS(7) or lanNTFS(5) and the
    ''' cluster.
    ''' </summary>
    Private Function GetScatterNodeFAT32(ByVal parCluNum As Long, ByVal scatter As SCATTER_NUM, ByVal bDel As Boolean, ByVal pPart As Integer) As dynNode
        ' Stays Nothing if an exception occurs before the node is added, and that Nothing is what
        ' gets returned.
        Dim cNdScatter As dynNode = Nothing
        Dim i, j As Integer
        Try
            If bDel Then
                For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecDelDirFAT32 - 1
                    ' An earlier placeholder for the same parent cluster is returned as it is,
                    ' without renaming, so every group with that parent shares one node.
                    If drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecDelDirFAT32(i).startCluNum = parCluNum Then Return drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecDelDirFAT32(i).cNdMy
                Next
                ' The key is "DF" plus the counter, e.g. "DF120" when nRecKey is 120. The counter
                ' is raised below so the next node gets a different key.
                cNdScatter = drvFul.PartDirFileFAT32(pPart - 1).cNdDeleted.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & myPathType.nRecKey, lanNTFS(7) & " " & parCluNum)
                cNdScatter.imgIndex = ImageIndex.DeletedFolder
            Else
                For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecLostDirFAT32 - 1
                    If drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecLostDirFAT32(i).startCluNum = parCluNum Then Return drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecLostDirFAT32(i).cNdMy
                Next
                cNdScatter = drvFul.PartDirFileFAT32(pPart - 1).cNdLost.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF" & myPathType.nRecKey, lanNTFS(5) & " " & parCluNum)
                cNdScatter.imgIndex = ImageIndex.Folder
            End If
            ' A placeholder is a checked folder whose time reads "N/A" until a named record is
            ' found below.
            cNdScatter.dirMark = True
            cNdScatter.chkBoxChecked = True
            cNdScatter.mTime = "N/A"
            cNdScatter.startCluNumFAT32 = parCluNum
            ' Raised here, before the optional naming, so the key just used is not handed out
            ' again.
            myPathType.nRecKey = myPathType.nRecKey + 1
            ' There is no Exit For, so if several lost records share parCluNum, the last one found
            ' supplies the name and time. Only lost records are searched, for deleted and lost
            ' placeholders alike.
            If scatter = SCATTER_NUM.FullScatter Then
                For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).nLostDir - 1
                    For j = 0 To drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).nLostRecDir - 1
                        If drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).startCluNum = parCluNum Then
                            cNdScatter.text = drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).fNameLong
                            cNdScatter.mTime = drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).lostRecDir(j).fModifiedTime
                        End If
                    Next
                Next
            End If
            ' Registers the placeholder by growing the list by one with ReDim Preserve and filling
            ' the new last slot; e.g. a count of 3 becomes 4 and slot 3 is written. The next call
            ' for the same cluster then returns this node early.
            If bDel Then
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecDelDirFAT32 += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecDelDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecDelDirFAT32 - 1)
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecDelDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecDelDirFAT32 - 1).startCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecDelDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecDelDirFAT32 - 1).cNdMy = cNdScatter
            Else
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecLostDirFAT32 += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecLostDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecLostDirFAT32 - 1)
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecLostDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecLostDirFAT32 - 1).startCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).recDirFile.scaRecLostDirFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nScaRecLostDirFAT32 - 1).cNdMy = cNdScatter
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetScatterNodeFAT32>: " & ex.ToString & vbNewLine
        End Try
        Return cNdScatter
    End Function
    ''' <summary>
    ''' Adds every record of lost group foldersFAT32 as a direct child of cNdParent: first the
    ''' folder records, then the file records, all with "DF" keys and deleted icons. Each child gets
    ''' its own start cluster and the group's parent cluster. Because these keys do not start with
    ''' "L", CopyFileRecordFAT32 sends files placed here to CopyDeletedFileFAT32.
    ''' </summary>
    Private Sub GetLostFolderFileUnderDelNodeFAT32(ByRef foldersFAT32 As LOST_DIR_FAT32, ByRef cNdParent As dynNode, ByVal pPart As Integer)
        Dim cNode As dynNode
        Dim i As Integer
        'Lost dir
        Try
            For i = 0 To foldersFAT32.nLostRecDir - 1
                cNode = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & myPathType.nRecKey, foldersFAT32.lostRecDir(i).fNameLong)
                cNode.dirMark = True
                cNode.chkBoxChecked = True
                cNode.mTime = foldersFAT32.lostRecDir(i).fModifiedTime
                cNode.startCluNumFAT32 = foldersFAT32.lostRecDir(i).startCluNum
                cNode.parCluNumFAT32 = foldersFAT32.parCluNum
                cNode.imgIndex = ImageIndex.DeletedFolder
                ' Stores the folder's node back into the group's record. The Create routines test
                ' this field to tell whether a parent's group still has to be read before children
                ' are attached.
                foldersFAT32.lostRecDir(i).cNdMy = cNode
                'display progress on the progressBar
                myPathType.pProg = myPathType.pProg + 1
                ' pProg counts placed records for the progress bar and nRecKey keeps keys unique;
                ' both rise by one per node.
                myPathType.nRecKey = myPathType.nRecKey + 1
                ' The bar is redrawn only when nRecKey is a multiple of 10; e.g. pProg 250 with
                ' tProg 1000 shows "25.00%".
                If myPathType.nRecKey Mod 10 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(7) & ": " & cNode.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
            Next
            'Lost file
            For i = 0 To foldersFAT32.nLostRecFile - 1
                cNode = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & myPathType.nRecKey, foldersFAT32.lostRecFile(i).fNameLong)
                cNode.dirMark = False
                cNode.chkBoxChecked = True
                cNode.fileSize = foldersFAT32.lostRecFile(i).fSize
                cNode.mTime = foldersFAT32.lostRecFile(i).fModifiedTime
                cNode.startCluNumFAT32 = foldersFAT32.lostRecFile(i).startCluNum
                cNode.parCluNumFAT32 = foldersFAT32.parCluNum
                ' Only file nodes get pPart here. CopyFileRecordFAT32 reads cNd.pPart to pick the
                ' partition table.
                cNode.pPart = pPart
                cNode.imgIndex = ImageIndex.DeletedFile
                'display progress on the progressBar
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If myPathType.nRecKey Mod 10 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(8) & ": " & cNode.text, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") & "%", True)
                End If
                'Put file icon in the icon collection
                CreateNodeFAT32(foldersFAT32.lostRecFile(i), ImageIndex.LostFile, pPart)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetLostFolderFileUnderDelNodeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the copy routine by node key. A key starting with "L", such as a lost placeholder's
    ''' "LF" key, goes to CopyLostFileFAT32 only when the partition's tableHeadSectorFAT32 is
    ''' nonzero; every other node goes to CopyDeletedFileFAT32. VB's And evaluates both sides, so
    ''' cNd.pPart must name a valid partition even for "D" keys; an invalid one throws and is
    ''' logged.
    ''' </summary>
    Public Sub CopyFileRecordFAT32(ByVal cNd As dynNode, ByVal CopyDestination As String, ByVal bPathType As Boolean)
        Try
            If Left(cNd.key, 1) = "L" And drvFul.TABLE(cNd.pPart - 1).tableHeadSectorFAT32 <> 0 Then
                CopyLostFileFAT32(cNd, CopyDestination, bPathType)
            Else
                CopyDeletedFileFAT32(cNd, CopyDestination, bPathType)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<CopyFileRecordFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Tries to recover recordFile's full start cluster from the unused entries of
    ''' FileHeadLocationsFAT32(tempFileHeadID) whose low 16 bits equal startCluNum. A candidate is
    ''' accepted when its end passes FileSizeMatchFAT32. That end is the sector where the file's
    ''' last byte would lie if the file ran contiguously from the candidate. Returns True when a
    ''' head entry fixed the cluster. Otherwise it hands over to FileSizeMatchWithoutHeadFAT32 and
    ''' returns False.
    ''' </summary>
    Private Function FileHeadMatchFAT32(ByVal tempFileHeadID As FILEHEAD_ID_FAT32, ByRef recordFile As REC_FILE_FAT32, ByVal refClusterNumber As Long) As Boolean
        Dim bFileHeadMatched, bNextClusterFind As Boolean
        Dim pTempFileHeadMatchFirst As Integer
        Dim lenFileInSectors As Long
        Dim pos As Integer
        Dim i, j As Integer
        Dim tempSectorNum As Long
        Dim dataBlock() As Byte
        bNextClusterFind = False
        bFileHeadMatched = False
        Try
            ' Sector count, rounded up: e.g. fSize 1300 with 512-byte sectors gives (1299 \ 512) +
            ' 1 = 3.
            lenFileInSectors = CInt((recordFile.fSize - 1) \ drvFul.bytesPerSector + 1)
            ReDim dataBlock(drvFul.bytesPerSector - 1)
            'To make sure that the file has been fully read, because the file may have been fragmented
            For i = 0 To FileHeadLocationsFAT32(tempFileHeadID).number - 1
                If Not FileHeadLocationsFAT32(tempFileHeadID).bUsed(i) Then
                    If recordFile.startCluNum = (FileHeadLocationsFAT32(tempFileHeadID).startClusterNumber(i) And &HFFFFL) Then
                        ' The first candidate's index is remembered only while matchedNum is 0,
                        ' for the fallback after the loop.
                        If recordFile.matchedNum = 0 Then pTempFileHeadMatchFirst = i
                        recordFile.matchedNum = recordFile.matchedNum + 1
                        'use directory record write in matchedStartCluNum
                        ReDim Preserve recordFile.matchedStartCluNum(recordFile.matchedNum - 1)
                        ' Every candidate that matches on the low bits is appended here, whether
                        ' or not its end check later passes.
                        recordFile.matchedStartCluNum(recordFile.matchedNum - 1) = FileHeadLocationsFAT32(tempFileHeadID).startClusterNumber(i)
                        'Value in the last sector is not equal to zero, the file size is matched
                        '+ 1 was for the consideration that the index start at 0
                        pos = recordFile.fSize - (lenFileInSectors - 1) * drvFul.bytesPerSector - 1
                        ' pos, set above, is the file's last byte inside its final sector: 1300 -
                        ' 2 * 512 - 1 = 275. j is that sector's last index, 511 for 512-byte
                        ' sectors.
                        j = drvFul.bytesPerSector - 1
                        ' Cluster to sector: the root folder's sector plus (cluster - root
                        ' cluster) * sectorsPerCluster, e.g. 16384 + (10 - 2) * 8 = 16448. The
                        ' partition here comes from pPartFul, not from a parameter.
                        tempSectorNum = drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 + _
                            (FileHeadLocationsFAT32(tempFileHeadID).startClusterNumber(i) - drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32) * drvFul.DBR(pPartFul - 1).sectorsPerCluster
                        'To make sure that the fileSize of the record folder is OK
                        If tempSectorNum + lenFileInSectors <= drvFul.TABLE(pPartFul - 1).lastSectorFAT32 Then 'Read the last sector
                            ' Seeks to the file's last sector, tempSectorNum + lenFileInSectors -
                            ' 1, as a byte offset. A seek or read failure leaves early, returning
                            ' False.
                            If Not FxSetFilePointer(hDisk, (tempSectorNum + lenFileInSectors - 1) * drvFul.bytesPerSector, FILE_BEGIN) Then
                                ErrInfo = ErrInfo & "modFAT32<FileHeadStructureMatchFAT32>: Some errors have been occured while setting file pointer" & vbNewLine
                                Exit Function
                            End If
                            If ReadFile(hDisk, dataBlock, drvFul.bytesPerSector, 0, 0) = 0 Then
                                ErrInfo = ErrInfo & "modFAT32<FileHeadStructureMatchFAT32>: Some errors have been occured while reading sector data" & vbNewLine
                                Exit Function
                            End If
                            ' There is no Exit For, so later candidates are still examined. After
                            ' a pass, startCluNum holds the full value, so when its high word is
                            ' nonzero later entries no longer compare equal to it.
                            If FileSizeMatchFAT32(dataBlock, pos, j) = CheckFileEndFAT32.FileEnd Then
                                recordFile.startCluNum = recordFile.matchedStartCluNum(recordFile.matchedNum - 1)
                                recordFile.cluFixStatus = CluFixStatusFAT32.Fixed
                                refClusterNumber = recordFile.startCluNum
                                ' The test above skips entries with bUsed set, so this entry
                                ' cannot be matched to another file.
                                FileHeadLocationsFAT32(tempFileHeadID).bUsed(i) = True
                                bNextClusterFind = True
                                bFileHeadMatched = True
                            End If
                        End If
                    End If
                End If
            Next
            'If next cluster number is not found, and the file is matched once, so the startClusterNumber of the file would change to that of the firstMacthedClusterNumber
            'to read the next logic data
            If Not bNextClusterFind Then
                ' Some candidate matched on the low bits but none passed the end check. The first
                ' one recorded, matchedStartCluNum(0), is taken, and the entry at
                ' pTempFileHeadMatchFirst is marked used.
                If recordFile.matchedNum > 0 Then 'Matched already
                    recordFile.startCluNum = recordFile.matchedStartCluNum(0)
                    recordFile.cluFixStatus = CluFixStatusFAT32.Fixed
                    refClusterNumber = recordFile.startCluNum
                    FileHeadLocationsFAT32(tempFileHeadID).bUsed(pTempFileHeadMatchFirst) = True
                    bFileHeadMatched = True
                Else
                    ' No head entry matched at all, so the start cluster is searched for by the
                    ' file's end alone; the function still returns False.
                    FileSizeMatchWithoutHeadFAT32(recordFile, refClusterNumber)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<FileHeadStructureMatchFAT32>: " & ex.ToString & vbNewLine
        End Try
        FileHeadMatchFAT32 = bFileHeadMatched
    End Function
    ''' <summary>
    ''' Decides from a file's final sector whether the file ends at byte pos, with posLastInsector
    ''' as the sector's last index. FileEnd is returned only when every byte after pos is zero and
    ''' at least one of the up to five bytes ending at pos is nonzero; otherwise the result is
    ''' UnKnown. E.g. with pos 275, bytes 276 to 511 must all be zero and one of bytes 271 to 275
    ''' nonzero.
    ''' </summary>
    Private Function FileSizeMatchFAT32(ByRef FileSizeMatchBytesBlock() As Byte, ByVal pos As Integer, ByVal posLastInsector As Integer) As CheckFileEndFAT32
        FileSizeMatchFAT32 = CheckFileEndFAT32.UnKnown 'Default value
        ' When the file fills its last sector exactly (pos 511 with 512-byte sectors), no trailing
        ' bytes are left to test, so the result stays UnKnown.
        If pos + 1 = drvFul.bytesPerSector Then Exit Function
        Dim bFileSizeMatched As Boolean
        Dim i As Integer
        Try
            'Detect if there is any value among bytes after the pos in order to decide whether the file size is matched
            bFileSizeMatched = False
            ' In this loop a True flag means a nonzero byte follows pos, which rules the end out;
            ' below, the same flag is reused with the opposite sense.
            For i = pos + 1 To posLastInsector
                If FileSizeMatchBytesBlock(i) <> 0 Then
                    bFileSizeMatched = True
                    Exit For
                End If
            Next
            If Not bFileSizeMatched Then
                'Detect end 4 bytes in order to judge whether this file could be continued or not
                If pos >= 4 Then
                    ' The later branches only keep the window inside the array; for pos under 4,
                    ' bytes 0 to pos are checked.
                    If (FileSizeMatchBytesBlock(pos - 4) <> 0) Or (FileSizeMatchBytesBlock(pos - 3) <> 0) Or (FileSizeMatchBytesBlock(pos - 2) <> 0) Or (FileSizeMatchBytesBlock(pos - 1) <> 0) Or (FileSizeMatchBytesBlock(pos) <> 0) Then
                        bFileSizeMatched = True
                    End If
                ElseIf pos >= 3 Then
                    If (FileSizeMatchBytesBlock(pos - 3) <> 0) Or (FileSizeMatchBytesBlock(pos - 2) <> 0) Or (FileSizeMatchBytesBlock(pos - 1) <> 0) Or (FileSizeMatchBytesBlock(pos) <> 0) Then
                        bFileSizeMatched = True
                    End If
                ElseIf pos >= 2 Then
                    If (FileSizeMatchBytesBlock(pos - 2) <> 0) Or (FileSizeMatchBytesBlock(pos - 1) <> 0) Or (FileSizeMatchBytesBlock(pos) <> 0) Then
                        bFileSizeMatched = True
                    End If
                ElseIf pos = 1 Then
                    If (FileSizeMatchBytesBlock(pos - 1) <> 0) Or (FileSizeMatchBytesBlock(pos) <> 0) Then
                        bFileSizeMatched = True
                    End If
                ElseIf FileSizeMatchBytesBlock(pos) <> 0 Then
                    bFileSizeMatched = True
                End If
                If bFileSizeMatched Then
                    FileSizeMatchFAT32 = CheckFileEndFAT32.FileEnd
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<FileSizeMatchWithHeadFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    ''' <summary>
    ''' Searches for the file's end without a head entry. It keeps the low 16 bits in startCluNum
    ''' and tries one high word after another. For each, it reads the sector where the file's last
    ''' byte would lie if the file were contiguous, and stops at the first sector FileSizeMatchFAT32
    ''' reports as FileEnd. The first pass starts at refClusterNumber's high word and runs to the
    ''' partition's last sector. If that high word was above 0, a second pass runs from 0 up to just
    ''' below it.
    ''' </summary>
    Private Sub FileSizeMatchWithoutHeadFAT32(ByRef recordFile As REC_FILE_FAT32, ByVal refClusterNumber As Long)
        Dim bSecondPass As Boolean
        Dim bFileEndFound As Boolean
        Dim higher16 As Long
        Dim lenFileInSectors As Long
        Dim posLastByte As Integer
        Dim i As Integer
        Dim tempSectorNum, tempSectorNumRaw As Long
        Dim dataBlock() As Byte
        Try
            bSecondPass = False
            'Get the cluster base high 16 bit
            higher16 = (refClusterNumber And &HFFFF0000) \ 65536
            ' higher16, set above, is refClusterNumber's high word, e.g. &H20005 gives 2. The
            ' literal is sign-extended to Long, so the And keeps bit 16 and up.
            ReDim dataBlock(drvFul.bytesPerSector - 1)
            lenFileInSectors = CInt((recordFile.fSize - 1) \ drvFul.bytesPerSector + 1)
            'Value in the last sector is not equal to zero, the file size is matched
            '+ 1 was for the consideration that the index start at 0
            posLastByte = recordFile.fSize - (lenFileInSectors - 1) * drvFul.bytesPerSector - 1
            ' posLastByte and i play the same roles as pos and j in FileHeadMatchFAT32.
            i = drvFul.bytesPerSector - 1
            ' Sector of the file's last byte for cluster startCluNum + higher16 * 65536. It is
            ' kept as tempSectorNumRaw to bound the second pass.
            tempSectorNumRaw = drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 + (recordFile.startCluNum + higher16 * 65536 - drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32) * drvFul.DBR(pPartFul - 1).sectorsPerCluster + lenFileInSectors - 1
            'When higher16 equals to zero, the head cluster number is considered to be the start file offset
            tempSectorNum = tempSectorNumRaw
            Do
                If Not FxSetFilePointer(hDisk, tempSectorNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<FileSizeMatchWithoutHeadFAT32>: Some errors have been occured while setting file pointer" & vbNewLine
                    Exit Sub
                End If
                If ReadFile(hDisk, dataBlock, drvFul.bytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<FileSizeMatchWithoutHeadFAT32>: Some errors have been occured while reading sector data" & vbNewLine
                    Exit Sub
                End If
                If FileSizeMatchFAT32(dataBlock, posLastByte, i) = CheckFileEndFAT32.FileEnd Then
                    bFileEndFound = True
                    Exit Do
                End If
                System.Windows.Forms.Application.DoEvents()
                'Get the next file offset
                tempSectorNum = tempSectorNum + (65536 * drvFul.DBR(pPartFul - 1).sectorsPerCluster)
                ' And binds tighter than Or, so this reads (inside the partition And first pass)
                ' Or (below the starting sector And second pass). Either case goes on to the next
                ' read.
                If tempSectorNum + lenFileInSectors <= drvFul.TABLE(pPartFul - 1).lastSectorFAT32 And Not bSecondPass Or _
                    tempSectorNum < tempSectorNumRaw And bSecondPass Then
                    'Add file offset is alternative with minus file offset
                    'So tempSector should divide by 2 when higher16 changes its operator from "+" to "-"
                ElseIf Not bSecondPass Then
                    ' After the first pass runs off the partition, a nonzero higher16 restarts at
                    ' high word 0 so the lower high words are tried too; bSecondPass marks
                    ' this second pass.
                    If higher16 > 0 Then
                        ' Restarts at high word 0; e.g. with higher16 = 2 the first pass tried 2,
                        ' 3 and onward, and this pass tries 0 and 1. With higher16 = 0 there is
                        ' nothing lower, so the search ends.
                        tempSectorNum = drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 + (recordFile.startCluNum - drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32) * drvFul.DBR(pPartFul - 1).sectorsPerCluster + lenFileInSectors - 1
                        bSecondPass = True
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            If Not bFileEndFound Then
                'Maybe some bad sectors
                recordFile.startCluNum = recordFile.startCluNum + higher16 * 65536
                ' Reached when no pass found the end: the start cluster takes refClusterNumber's
                ' high word without a matching sector.
                Exit Sub
            End If
            ' Converts the matched sector back to a cluster: subtract lenFileInSectors - 1 to
            ' reach the first sector, then invert the cluster-to-sector formula, e.g. (16450 - 2 -
            ' 16384) \ 8 + 2 = 10.
            recordFile.startCluNum = (tempSectorNum - (lenFileInSectors - 1) - drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32) \ drvFul.DBR(pPartFul - 1).sectorsPerCluster + drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32
            recordFile.cluFixStatus = CluFixStatusFAT32.Fixed
            refClusterNumber = recordFile.startCluNum
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<FileSizeMatchWithoutHeadFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Walks the FAT chain in a, four bytes per entry, from startCluNum. It returns the chain as
    ''' runs of adjacent clusters, each a head and a length. Every visited entry is zeroed in the
    ''' caller's array, because a is ByRef. A later walk that reaches a zeroed entry stops, which
    ''' also ends a chain that loops back. E.g. 5→6→7→end gives (5, 3); 5→9→end gives (5, 1), (9,
    ''' 1); 5→6→9→end gives (5, 2), (9, 1).
    ''' </summary>
    Private Function GetTableCluLink(ByRef a() As Byte, ByVal startCluNum As Integer) As TableCluLinkFAT32
        Dim nextCluNum As Long
        Dim bNewCluLink As Boolean
        GetTableCluLink = New TableCluLinkFAT32
        bNewCluLink = True
        Do
            ' Little-endian 32-bit entry: the bytes at startCluNum * 4 to + 3 are weighted 1, 256,
            ' 65536 and 16777216, so entry 6 reads bytes 24 to 27.
            nextCluNum = (a((startCluNum * 4)) + a((startCluNum * 4) + 1) * 256L + a((startCluNum * 4) + 2) * 65536L + a((startCluNum * 4) + 3) * 16777216L)
            Try
                ' An end-of-chain value closes the walk. A one-cluster run is added only when no
                ' run is open, since an open run already counted this cluster while its
                ' predecessor was visited.
                If nextCluNum >= SIGN_FAT32.STOP_CLUSTER_HEAD And nextCluNum <= SIGN_FAT32.STOP_CLUSTER_END Then
                    'Begin a new CluLink
                    If bNewCluLink Then
                        With GetTableCluLink
                            .numCluLink = .numCluLink + 1
                            ReDim Preserve .headCluLink(.numCluLink - 1)
                            ReDim Preserve .lenCluLink(.numCluLink - 1)
                            'The Head of Cluster Link
                            .headCluLink(.numCluLink - 1) = startCluNum
                            'The length of Cluster Link
                            .lenCluLink(.numCluLink - 1) = 1
                        End With
                    End If
                    ' Set the cluster to 0
                    a(startCluNum * 4) = 0
                    a(startCluNum * 4 + 1) = 0
                    a(startCluNum * 4 + 2) = 0
                    a(startCluNum * 4 + 3) = 0
                    Exit Do
                ElseIf nextCluNum <> 0 Then
                    ' A pending new run starts at the current cluster.
                    If bNewCluLink Then
                        'Begin a new CluLink
                        With GetTableCluLink
                            .numCluLink = .numCluLink + 1
                            ReDim Preserve .headCluLink(.numCluLink - 1)
                            ReDim Preserve .lenCluLink(.numCluLink - 1)
                            'The Head of Cluster Link
                            .headCluLink(.numCluLink - 1) = startCluNum
                            'The length of Cluster Link
                            If (nextCluNum - startCluNum) = 1 Then
                                ' An adjacent next cluster is counted now, giving length 2 ahead
                                ' of its visit. bNewCluLink then turns False, so later adjacent
                                ' steps extend this run.
                                .lenCluLink(.numCluLink - 1) = 2
                                bNewCluLink = False
                            Else
                                .lenCluLink(.numCluLink - 1) = 1
                            End If
                            ' Set the cluster part linked to 0
                            a(startCluNum * 4) = 0
                            a(startCluNum * 4 + 1) = 0
                            a(startCluNum * 4 + 2) = 0
                            a(startCluNum * 4 + 3) = 0
                            startCluNum = nextCluNum
                        End With
                    Else
                        'increasing the size of the clusterLink
                        If (nextCluNum - startCluNum) = 1 Then
                            ' Set the cluster to 0
                            a(startCluNum * 4) = 0
                            a(startCluNum * 4 + 1) = 0
                            a(startCluNum * 4 + 2) = 0
                            a(startCluNum * 4 + 3) = 0
                            ' Adjacent step inside an open run: the next cluster is added to the
                            ' length before it is visited.
                            GetTableCluLink.lenCluLink(GetTableCluLink.numCluLink - 1) = GetTableCluLink.lenCluLink(GetTableCluLink.numCluLink - 1) + 1
                            startCluNum = nextCluNum
                        Else
                            'the end of cluLink
                            ' Set the cluster to 0
                            a(startCluNum * 4) = 0
                            a(startCluNum * 4 + 1) = 0
                            a(startCluNum * 4 + 2) = 0
                            a(startCluNum * 4 + 3) = 0
                            ' A jump ends the open run at the current cluster, and the next
                            ' cluster starts a new run on the following pass.
                            startCluNum = nextCluNum
                            bNewCluLink = True
                        End If
                    End If
                Else
                    ' A free (0) entry ends the walk without adding a run, e.g. when startCluNum
                    ' was already zeroed by an earlier walk.
                    Exit Do
                End If
            Catch ex As Exception
                ' An exception inside the Try is logged and ends the walk, returning the runs
                ' gathered so far.
                ErrInfo = ErrInfo & "modFAT32<GetTableCluLink>: " & ex.ToString & vbNewLine
                Exit Do
            End Try
        Loop
    End Function
#End Region

End Module
