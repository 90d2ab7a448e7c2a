' Sorts raw FAT32 directory sectors into head, link and invalid pages, joins link pages to the
' folders they continue, and turns the lost and deleted folder groups into tree nodes.
' CheckClusterValid and CheckFolderFileRecordFAT32 apply the same attribute tests to the 32-byte
' entries of one sector. The first reads its sector through the drvFast state; the second tests a
' sector already in a scan buffer. A link page is joined either by following its folder's FAT
' chain through GetNextClusterSectorNumber or by a long-name record split across a cluster
' boundary. FixFolderFileInfoFAT32 runs that joining for each FAT32 partition before
' FixHighClusterNumberZero, and ProcessFolderFileFAT32 feeds each group not yet built to the lost
' or deleted node builders, which share myPathType's progress and key counters and append failures
' to ErrInfo.
Partial Module modFAT32
    ''' <summary>
    ''' Reads only the first sector of cluster CluNum, on the drive and partition picked by pDrvFast
    ''' and pPartFast (both 1-based), and returns True when it looks like directory data; a failed
    ''' seek or read, a rejected entry or an exception leaves the default False.
    ''' </summary>
    Private Function CheckClusterValid(ByVal CluNum As Long) As Boolean
        Dim bRecFolderRdFAT32 As Boolean
        Dim I As Integer
        Dim bVolumeLabelFound As Boolean
        Dim J As Integer

        Dim bBuf() As Byte
        ' The buffer holds exactly one sector, so the entry loops below reach at most byte
        ' BytesPerSector - 1.
        ReDim bBuf(drvFast(pDrvFast - 1).DBR(pPartFast - 1).BytesPerSector - 1)

        Try
            Dim iStartSector As Long
            ' Clusters are counted from the root folder's first cluster, whose sector is known:
            ' with the root at sector 16384 and cluster 2 and 8 sectors per cluster, cluster 10
            ' starts at 16384 + (10 - 2) * 8 = 16448.
            iStartSector = (drvFast(pDrvFast - 1).TABLE(pPartFast - 1).sectorNumRootFolderFAT32 + _
              (CluNum - drvFast(pDrvFast - 1).DBR(pPartFast - 1).clusterNumRootFolderFAT32) * drvFast(pDrvFast - 1).DBR(pPartFast - 1).sectorsPerCluster)

            ' The pointer is a byte offset, so the sector number is multiplied by the sector size:
            ' 16448 * 512 = 8421376.
            If Not FxSetFilePointer(hDisk, iStartSector * drvFast(pDrvFast - 1).DBR(pPartFast - 1).BytesPerSector, FILE_BEGIN) Then
                ErrInfo = ErrInfo + "modFAT32<CheckClusterValid>: Some errors have been occured while setting file pointer" & vbCrLf
                Exit Function
            End If
            ' A zero return from ReadFile means the sector was not read, and the function leaves
            ' with False.
            If ReadFile(hDisk, bBuf, drvFast(pDrvFast - 1).DBR(pPartFast - 1).BytesPerSector, 0, 0) = 0 Then
                ErrInfo = ErrInfo + "modFAT32<CheckClusterValid>: Some errors have been occured while reading sector data" & vbCrLf
                Exit Function
            End If

            ' Determine the block contains file and folder entries we are interested in.
            bVolumeLabelFound = False
            ' A sector whose first two entries carry the dot and dot-dot names is accepted at once
            ' without testing the rest.
            If (bBuf(0) = 46) And (bBuf(1) = 32) And (bBuf(2) = 32) And (bBuf(3) = 32) And _
                (bBuf(4) = 32) And (bBuf(32) = 46) And (bBuf(33) = 46) And _
                (bBuf(34) = 32) And (bBuf(35) = 32) And (bBuf(36) = 32) Then
                CheckClusterValid = True
                Exit Function
            End If

            bRecFolderRdFAT32 = False
            ' Entries are 32 bytes, so a 512-byte sector holds 16; byte 11 is the FAT attribute
            ' byte, and the first name byte must be nonzero for every recognised kind except the
            ' end-of-listing case.
            For I = 0 To drvFast(pDrvFast - 1).DBR(pPartFast - 1).BytesPerSector \ 32 - 1
                ' Check whether a valid folder/file.
                If (bBuf(11 + I * 32) = 8) And (bBuf(12 + I * 32) = 0) And (bBuf(I * 32) <> 0) Then ' normal
                    If Not bVolumeLabelFound Then
                        bVolumeLabelFound = True
                    Else
                        Exit Function
                    End If
                ElseIf (bBuf(11 + I * 32) = 207) And (bBuf(12 + I * 32) = 0) And (bBuf(I * 32) <> 0) Then ' normal
                    ' Lost folder directory.
                ElseIf (bBuf(11 + I * 32) = 15) And (bBuf(12 + I * 32) = 0) And (bBuf(I * 32) <> 0) Then ' system
                    ' Lost folder directory.
                ElseIf ((bBuf(11 + I * 32) = 16) Or (bBuf(11 + I * 32) = 20) Or _
                (bBuf(11 + I * 32) = 21) Or (bBuf(11 + I * 32) = 22) Or _
                (bBuf(11 + I * 32) = 48)) _
                And ((bBuf(12 + I * 32) = 0) Or (bBuf(12 + I * 32) = 8) Or _
                (bBuf(12 + I * 32) = 64)) _
                And (bBuf(I * 32) <> 0) Then ' folder
                    ' To determine whether the entry contains valid information time or not
                    If GetFileCreatedTimeFAT32(bBuf, I * 32, 13) = "N/A" Then Exit Function
                    If GetFileVisitedTimeFAT32(bBuf, I * 32, 18) = "N/A" Then Exit Function
                    If GetFileModifiedTimeFAT32(bBuf, I * 32, 22) = "N/A" Then Exit Function
                ElseIf ((bBuf(11 + I * 32) = 32) Or (bBuf(11 + I * 32) = 33) Or _
                (bBuf(11 + I * 32) = 34) Or (bBuf(11 + I * 32) = 38) Or _
                (bBuf(11 + I * 32) = 39)) _
                And ((bBuf(12 + I * 32) = 0) Or (bBuf(12 + I * 32) = 8) Or _
                (bBuf(12 + I * 32) = 16) Or (bBuf(12 + I * 32) = 24) Or _
                (bBuf(12 + I * 32) = 64)) _
                And (bBuf(I * 32) <> 0) Then ' normal file
                    ' To determine whether the entry contains valid information time or not
                    If GetFileCreatedTimeFAT32(bBuf, I * 32, 13) = "N/A" Then Exit Function
                    If GetFileVisitedTimeFAT32(bBuf, I * 32, 18) = "N/A" Then Exit Function
                    If GetFileModifiedTimeFAT32(bBuf, I * 32, 22) = "N/A" Then Exit Function
                ElseIf (bBuf(11 + I * 32) = 0) And (bBuf(12 + I * 32) = 0) And (I <> 0) Then ' system
                    ' An attribute and byte 12 both zero after the first entry ends the listing:
                    ' from here on the first four bytes of every remaining entry must be zero or
                    ' the sector is rejected. At I = 0 this case falls to the Else, so a sector
                    ' that starts blank is invalid.
                    For J = I To drvFast(pDrvFast - 1).DBR(pPartFast - 1).BytesPerSector \ 32 - 1
                        If Not ((bBuf(J * 32) = 0) And (bBuf(J * 32 + 1) = 0) _
                        And (bBuf(J * 32 + 2) = 0) And (bBuf(J * 32 + 3) = 0)) Then Exit Function
                    Next
                    ' The remaining entries are already proven blank, so the loop stops and the
                    ' True result is reached.
                    Exit For
                Else
                    ' Any combination not listed, including a folder or file entry with an
                    ' unlisted byte 12, rejects the whole sector.
                    Exit Function
                End If
            Next
            ' Reached when every entry passed, or when the listing ended early with blank entries
            ' after it.
            CheckClusterValid = True
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<CheckClusterValid>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' The in-buffer twin of CheckClusterValid, for the sector at buffer(pos) of a scan: HeadPage
    ''' when it starts with "." and "..", LinkPage when every entry of the sector passes the same
    ''' tests, InvalidLinkPage otherwise. Before it answers a directory page it makes a FAT32
    ''' partition current through ExtractFAT32, so that pPartFul points at it.
    ''' </summary>
    Public Function CheckFolderFileRecordFAT32(ByRef buffer() As Byte, ByVal sector As Long, ByVal pos As Integer) As CluPageTypeFAT32
        Dim I As Integer
        Dim J As Integer
        Dim bVolumeLabelFound As Boolean

        ' Setting the result first makes every Exit Function below, and the Catch, answer
        ' InvalidLinkPage.
        CheckFolderFileRecordFAT32 = CluPageTypeFAT32.InvalidLinkPage
        Try
            ' All offsets are relative to pos, so buffer must hold a whole sector from pos onward;
            ' a shorter buffer throws, and the Catch leaves InvalidLinkPage.
            If (buffer(pos) = 46) And (buffer(pos + 1) = 32) And (buffer(pos + 2) = 32) And (buffer(pos + 3) = 32) And _
                (buffer(pos + 4) = 32) And (buffer(pos + 32) = 46) And (buffer(pos + 33) = 46) And _
                (buffer(pos + 34) = 32) And (buffer(pos + 35) = 32) And (buffer(pos + 36) = 32) Then
                ExtractFAT32(sector)
                Return CluPageTypeFAT32.HeadPage
            End If

            bVolumeLabelFound = False
            ' Same entry tests as CheckClusterValid, with the entry count taken from drvFul's
            ' sector size.
            For I = 0 To drvFul.bytesPerSector \ 32 - 1
                If (buffer(pos + 11 + I * 32) = 8) And (buffer(pos + 12 + I * 32) = 0) And (buffer(pos + I * 32) <> 0) Then ' volume label
                    If Not bVolumeLabelFound Then
                        bVolumeLabelFound = True
                    Else
                        Exit Function
                    End If
                ElseIf (buffer(pos + 11 + I * 32) = 207) And (buffer(pos + 12 + I * 32) = 0) And (buffer(pos + I * 32) <> 0) Then
                ElseIf (buffer(pos + 11 + I * 32) = 15) And (buffer(pos + 12 + I * 32) = 0) And (buffer(pos + I * 32) <> 0) Then ' long name
                ElseIf ((buffer(pos + 11 + I * 32) = 16) Or (buffer(pos + 11 + I * 32) = 20) Or _
                (buffer(pos + 11 + I * 32) = 21) Or (buffer(pos + 11 + I * 32) = 22) Or _
                (buffer(pos + 11 + I * 32) = 48)) _
                And ((buffer(pos + 12 + I * 32) = 0) Or (buffer(pos + 12 + I * 32) = 8) Or _
                (buffer(pos + 12 + I * 32) = 64)) _
                And (buffer(pos + I * 32) <> 0) Then ' folder
                    ' IsValidDateTimeFAT32 takes the sector start and the entry index instead of a
                    ' byte offset; a false result rejects the page as the "N/A" checks do in
                    ' CheckClusterValid.
                    If Not IsValidDateTimeFAT32(buffer, pos, I) Then Exit Function
                ElseIf ((buffer(pos + 11 + I * 32) = 32) Or (buffer(pos + 11 + I * 32) = 33) Or _
                (buffer(pos + 11 + I * 32) = 34) Or (buffer(pos + 11 + I * 32) = 38) Or _
                (buffer(pos + 11 + I * 32) = 39)) _
                And ((buffer(pos + 12 + I * 32) = 0) Or (buffer(pos + 12 + I * 32) = 8) Or _
                (buffer(pos + 12 + I * 32) = 16) Or (buffer(pos + 12 + I * 32) = 24) Or _
                (buffer(pos + 12 + I * 32) = 64)) _
                And (buffer(pos + I * 32) <> 0) Then ' normal file
                    If Not IsValidDateTimeFAT32(buffer, pos, I) Then Exit Function
                ElseIf (buffer(pos + 11 + I * 32) = 0) And (buffer(pos + 12 + I * 32) = 0) And (I <> 0) Then
                    ' The end of the listing: the rest of the sector must be empty.
                    For J = I To drvFul.bytesPerSector \ 32 - 1
                        If Not ((buffer(pos + J * 32) = 0) And (buffer(pos + J * 32 + 1) = 0) _
                        And (buffer(pos + J * 32 + 2) = 0) And (buffer(pos + J * 32 + 3) = 0)) Then Exit Function
                    Next
                    Exit For
                Else
                    Exit Function
                End If
            Next
            ' ExtractFAT32 is reached only after the whole sector has passed, so a rejected sector
            ' never calls it.
            ExtractFAT32(sector)
            CheckFolderFileRecordFAT32 = CluPageTypeFAT32.LinkPage
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<CheckFolderFileRecordFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Follows the FAT chain from parentCluNum and returns the first sector of each cluster after
    ''' it, in chain order, stopping at an end-of-chain mark; the starting cluster is left out.
    ''' Returns Nothing when the chain ends at once, a seek or read fails or an exception occurs, so
    ''' callers must test for Nothing.
    ''' </summary>
    Private Function GetNextClusterSectorNumber(ByVal pPart As Integer, ByVal parentCluNum As Long) As Long()
        Dim bufTable() As Byte
        GetNextClusterSectorNumber = Nothing

        Dim iOffSet As Long
        Dim iTableSector As Long
        Dim iSector As Long
        Dim iBlock As Integer
        Dim iElement As Integer
        Dim idx As Integer
        Dim aryLong() As Long
        Dim nCluNum As Long
        ReDim bufTable(drvFul.bytesPerSector - 1)
        aryLong = Nothing

        idx = 0

        Try
            ' The loop ends only through the Exit Function lines or an exception.
            Do While True
                ' Each FAT32 entry is 4 bytes, so iTableSector is the sector within the FAT and iBlock the
                ' byte offset inside it. With 512-byte sectors, cluster 1000 gives 4000 \ 512 =
                ' sector 7 and offset 4000 - 3584 = 416.
                iTableSector = (4 * parentCluNum) \ drvFul.bytesPerSector
                iBlock = (4 * parentCluNum) - (drvFul.bytesPerSector * iTableSector)

                ' tableHeadSectorFAT32 is the first sector of the FAT, so adding iTableSector
                ' gives the FAT sector to read; a sector is read again for every step of the
                ' chain.
                iSector = drvFul.TABLE(pPart - 1).tableHeadSectorFAT32 + iTableSector

                If Not FxSetFilePointer(hDisk, iSector * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo + "modFAT32<GetNextClusterSectorNumber>: Some errors have been occured while setting file pointer" & vbCrLf
                    Exit Function
                End If
                If ReadFile(hDisk, bufTable, drvFul.bytesPerSector, 0, 0) = 0 Then
                    ErrInfo = ErrInfo + "modFAT32<GetNextClusterSectorNumber>: Some errors have been occured while reading sector data" & vbCrLf
                    Exit Function
                End If

                iOffSet = drvFul.TABLE(pPart - 1).sectorNumRootFolderFAT32 + _
                  (parentCluNum - drvFul.DBR(pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(pPart - 1).sectorsPerCluster

                For iElement = 0 To 0
                    ' The entry is read as a 4-byte little-endian number: bytes 16, 39, 0, 0 give
                    ' 16 + 39 * 256 = 10000.
                    If iBlock + iElement * 4 < drvFul.bytesPerSector Then
                        ' This formular is important since it is used to find the next cluster number 
                        ' The next cluster logical number 
                        nCluNum = CLng(bufTable(iBlock + iElement * 4)) + CLng(bufTable(iBlock + iElement * 4 + 1)) * 256 + _
                                 CLng(bufTable(iBlock + iElement * 4 + 2)) * 65536 + CLng(bufTable(iBlock + iElement * 4 + 3)) * 16777216

                        'calculate the records belong to which cluster in a main folder void.
                        Dim parentCluSectNum As Long
                        ' Same cluster-to-sector formula as CheckClusterValid, applied to the next
                        ' cluster, so the array collects the sectors of the clusters after
                        ' parentCluNum.
                        parentCluSectNum = drvFul.TABLE(pPart - 1).sectorNumRootFolderFAT32 + _
                        (nCluNum - drvFul.DBR(pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(pPart - 1).sectorsPerCluster

                        ' Cluster numbers from 268435448 to 268435455 mark the end of the chain.
                        If Not ((nCluNum >= SIGN_FAT32.STOP_CLUSTER_HEAD) And (nCluNum <= SIGN_FAT32.STOP_CLUSTER_END)) Then
                            ' The array grows ten slots at a time: idx 1 makes indices 0 to 9 and
                            ' idx 11 makes 0 to 19; the spare slots are trimmed when the chain
                            ' ends.
                            idx = idx + 1
                            If ((idx - 1) Mod 10) = 0 Then ReDim Preserve aryLong(idx + 8)
                            aryLong(idx - 1) = parentCluSectNum
                        Else

                            ' to eliminate unwanted blank elements from the end of array to avoid problems.
                            If idx > 0 Then ReDim Preserve aryLong(idx - 1)
                            ' With idx still 0, aryLong is Nothing, and Nothing is returned.
                            GetNextClusterSectorNumber = aryLong
                            Exit Function
                        End If
                    End If
                Next
                ' The next FAT entry read is that of the cluster just found, so the walk moves one
                ' link per pass.
                parentCluNum = nCluNum
            Loop
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<GetNextClusterSectorNumber>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Joins each link page of partition pPart (1-based) to the folder it continues: the root or
    ''' a head page's folder when the FAT chain from its first cluster reaches the page, else the
    ''' folder of the page just before it on the disk when a record is split across the boundary
    ''' (that page ends in part of a long name, this one starts with the rest and the checksums
    ''' agree). The split record gets its whole long name, the page's records go into the folder's
    ''' lost and deleted groups and the page is marked fixed. A page matched neither way still
    ''' becomes a group, its own cluster as parCluNum, whose parent the tree will not find.
    ''' </summary>
    Public Sub FixFolderFileMoreCluster(ByVal pPart As Integer)
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Dim nLink As Integer
        Dim ownerCluNum() As Long
        Dim prevSector() As Long
        Dim bJoined() As Boolean
        Dim chainSectors() As Long
        Dim lastSector As Long
        Dim myCluBottom As CluBottomFAT32
        Try
            ' nLink counts the link pages gathered for this partition; with none there is nothing
            ' to join or add.
            nLink = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluLinkFAT32
            If nLink = 0 Then Exit Sub
            ' These three arrays run parallel to clusLinkFAT32: the owner folder's cluster, the
            ' sector of the page before it in its folder (-1 when none) and whether a match was
            ' found.
            ReDim ownerCluNum(nLink - 1)
            ReDim prevSector(nLink - 1)
            ReDim bJoined(nLink - 1)
            ' By chain. The root's first cluster is a link page itself; a head page's chain goes on
            ' from the head. K = -1 stands for the root.
            For K = -1 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluHeadFAT32 - 1
                If K = -1 Then
                    lastSector = -1
                    ' The root's chain is fetched from its first cluster, and since
                    ' GetNextClusterSectorNumber leaves that cluster out, its sector is put in
                    ' front below.
                    chainSectors = GetNextClusterSectorNumber(pPart, drvFul.DBR(pPart - 1).clusterNumRootFolderFAT32)
                    If chainSectors Is Nothing Then ReDim chainSectors(-1)
                    ' Grow by one and shift right by one to free slot 0: chain [A, B] becomes [A,
                    ' B, 0], then [A, A, B], then [root, A, B]; an empty chain becomes [root].
                    ' Array.Copy handles the overlapping ranges.
                    ReDim Preserve chainSectors(chainSectors.Length)
                    Array.Copy(chainSectors, 0, chainSectors, 1, chainSectors.Length - 1)
                    chainSectors(0) = drvFul.TABLE(pPart - 1).sectorNumRootFolderFAT32
                Else
                    ' For a head page, the head's own sector is the page before the first chain
                    ' page, so that page's split record can be completed from the head's bottom.
                    lastSector = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).sectorsNum
                    ' A head's parCluNum serves as its first cluster here, so the chain yields the
                    ' clusters after the head page.
                    chainSectors = GetNextClusterSectorNumber(pPart, drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).parCluNum)
                    If chainSectors Is Nothing Then ReDim chainSectors(-1)
                End If
                For J = 0 To chainSectors.Length - 1
                    For I = 0 To nLink - 1
                        ' Each chain sector claims at most one unmatched link page, the first in
                        ' list order, and a page already joined is never taken again by a later
                        ' chain.
                        If Not bJoined(I) AndAlso drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).sectorsNum = chainSectors(J) Then
                            bJoined(I) = True
                            prevSector(I) = lastSector
                            If K = -1 Then
                                ownerCluNum(I) = ROOT_RECORD_NUM_FAT32
                            Else
                                ownerCluNum(I) = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).parCluNum
                            End If
                            Exit For
                        End If
                    Next
                    ' lastSector advances even when no page matched, so prevSector is the true
                    ' chain predecessor and may be a sector absent from the link list.
                    lastSector = chainSectors(J)
                Next
            Next
            ' By the split record, page after page in disk order, so that the page before is
            ' settled first; an unmatched page becomes the folder of its own cluster.
            For I = 0 To nLink - 1
                If Not bJoined(I) Then
                    ' Without a chain match, the candidate predecessor is the cluster just before
                    ' on disk: a page at sector 16448 with 8 sectors per cluster looks at 16440.
                    prevSector(I) = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).sectorsNum - drvFul.DBR(pPart - 1).sectorsPerCluster
                    ' Every head at that sector is tested, and the last one that fits sets the
                    ' owner.
                    For K = 0 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluHeadFAT32 - 1
                        If drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).sectorsNum = prevSector(I) AndAlso _
                            SplitRecordFitsFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).cluBottom, drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).cluTop) Then
                            ownerCluNum(I) = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).parCluNum
                            bJoined(I) = True
                        End If
                    Next
                    For J = 0 To nLink - 1
                        ' A link page can lend its owner only if it comes earlier in the list or
                        ' is already joined, so its ownerCluNum is set; with the list in disk
                        ' order, a run of split pages passes one owner along.
                        If Not bJoined(I) AndAlso J <> I AndAlso (J < I OrElse bJoined(J)) AndAlso drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(J).sectorsNum = prevSector(I) AndAlso _
                            SplitRecordFitsFAT32(drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(J).cluBottom, drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).cluTop) Then
                            ownerCluNum(I) = ownerCluNum(J)
                            bJoined(I) = True
                        End If
                    Next
                    ' With no match at all, prevSector -1 keeps the name repair below from running
                    ' for this page.
                    If Not bJoined(I) Then
                        prevSector(I) = -1
                        ' Inverse of the cluster-to-sector formula: with the root at sector 16384
                        ' and cluster 2 and 8 sectors per cluster, sector 16448 gives (16448 -
                        ' 16384) \ 8 + 2 = 10.
                        ownerCluNum(I) = (drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).sectorsNum - drvFul.TABLE(pPart - 1).sectorNumRootFolderFAT32) \ drvFul.DBR(pPart - 1).sectorsPerCluster + drvFul.DBR(pPart - 1).clusterNumRootFolderFAT32
                    End If
                End If
            Next
            ' This pass completes the split names and hands every page, joined or not, to
            ' AddFolderFileGroupFAT32.
            For I = 0 To nLink - 1
                ' The split record is the page's first: its name begins here (fNameLongLeft, empty
                ' when only the short entry is here) and ends in the page before.
                If prevSector(I) <> -1 Then
                    ' The bottom is looked up among heads, then links, so a link page at the same
                    ' sector wins; if no page sits at prevSector, the fresh CluBottomFAT32 is what
                    ' gets tested.
                    myCluBottom = New CluBottomFAT32
                    For K = 0 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluHeadFAT32 - 1
                        If drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).sectorsNum = prevSector(I) Then myCluBottom = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).cluBottom
                    Next
                    For J = 0 To nLink - 1
                        If drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(J).sectorsNum = prevSector(I) Then myCluBottom = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(J).cluBottom
                    Next
                    With drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I)
                        ' The fit is checked again because chain-joined pages were matched on
                        ' sectors alone, not on the split record.
                        If SplitRecordFitsFAT32(myCluBottom, .cluTop) Then
                            ' firstCluRecType tells which group holds the page's first record,
                            ' which is element 0 of that group; the count test skips an empty
                            ' group.
                            Select Case .firstCluRecType
                                Case CluTypeFAT32.LostDir : If .nLostDir > 0 Then .lostDir(0).fNameLong = .cluTop.fNameLongLeft & myCluBottom.fNameLong
                                Case CluTypeFAT32.DelDir : If .nDelDir > 0 Then .delDir(0).fNameLong = .cluTop.fNameLongLeft & myCluBottom.fNameLong
                                Case CluTypeFAT32.LostFile : If .nLostFile > 0 Then .lostFile(0).fNameLong = .cluTop.fNameLongLeft & myCluBottom.fNameLong
                                Case CluTypeFAT32.DelFile : If .nDelFile > 0 Then .delFile(0).fNameLong = .cluTop.fNameLongLeft & myCluBottom.fNameLong
                            End Select
                        End If
                    End With
                End If
                ' Root-owned pages pass the root's first cluster as the third argument while
                ' ownerCluNum keeps ROOT_RECORD_NUM_FAT32; other pages pass their owner cluster
                ' twice.
                If ownerCluNum(I) = ROOT_RECORD_NUM_FAT32 Then
                    AddFolderFileGroupFAT32(pPart, ownerCluNum(I), drvFul.DBR(pPart - 1).clusterNumRootFolderFAT32, drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I), False)
                Else
                    AddFolderFileGroupFAT32(pPart, ownerCluNum(I), ownerCluNum(I), drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I), False)
                End If
                ' Only a matched page is marked Fixed; an unmatched page was still added above
                ' under its own cluster.
                If bJoined(I) Then drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusLinkFAT32(I).linkFixStatus = CluFixStatusFAT32.Fixed
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<FixFolderFileMoreCluster>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Whether a record is split between a page ending in cluBottom and the next starting with
    ''' cluTop: the last record lacks its short entry (and maybe some long-name parts), the first
    ''' is the rest of one, and where both hold long-name parts their checksums agree.
    ''' </summary>
    Private Function SplitRecordFitsFAT32(ByVal cluBottom As CluBottomFAT32, ByVal cluTop As CluTopFAT32) As Boolean
        ' The earlier page must end in one of three kinds of open record, and the next must begin
        ' in one of three kinds of continuation; any other pairing is not a split.
        If cluBottom.lastRecordType <> CluLastRecTypeFAT32.CluLastRecSpan And cluBottom.lastRecordType <> CluLastRecTypeFAT32.CluLastRecOnlyLong And _
            cluBottom.lastRecordType <> CluLastRecTypeFAT32.CluLastRecDel Then Return False
        If cluTop.firstRecordType <> CluFirstRecTypeFAT32.CluFirstRecSpan And cluTop.firstRecordType <> CluFirstRecTypeFAT32.CluFirstRecDelSpan And _
            cluTop.firstRecordType <> CluFirstRecTypeFAT32.CluFirstRecOnlyShort Then Return False
        ' With lenLink below 2 the checksums are not compared, and the type tests alone decide.
        Return cluTop.lenLink < 2 OrElse cluTop.chkSum = cluBottom.chkSum
    End Function
    ' Matches deleted folders whose high cluster word is zero to a parent cluster,
    ' then matches the deleted files to their clusters.
    Private Sub FixHighClusterNumberZero(ByVal pPart As Integer)
        Dim I As Integer
        Dim J As Integer
        Dim m As Integer
        Dim K As Integer
        Dim delta As Long
        Dim aryItemNum() As Integer
        Dim createdGap As Long
        Dim n As Integer
        Dim fileHeadID As FILEHEAD_ID_FAT32
        Try
            ' delta holds the high 16 bits of the last parent cluster matched; it is set to 0 once
            ' and carries over into later records and groups.
            delta = 0
            For I = 0 To drvFul.PartDirFileFAT32(pPart - 1).nDelDir - 1
                ' pProg advances once per deleted group; DoEvents and the progress bar run on
                ' every tenth step, keeping the window responsive without a redraw on each step.
                myPathType.pProg = myPathType.pProg + 1
                If (myPathType.pProg Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanFAT32(1), Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
                For J = 0 To drvFul.PartDirFileFAT32(pPart - 1).delDir(I).nDelRecDir - 1
                    ' Search in all directory clusters to find out parent entry.
                    m = 0
                    aryItemNum = Nothing
                    For K = 0 To drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluHeadFAT32 - 1
                        If Not drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).bParCluUsed Then
                            ' Only a start cluster that fits in 16 bits is considered, and it must
                            ' equal the low 16 bits of the head's parCluNum: a head at cluster
                            ' &H12345 matches a record whose start reads &H2345.
                            If ((drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum And &HFFFF0000) = 0) AndAlso _
                                (drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum = _
                                (drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).parCluNum And &HFFFF)) Then

                                ' A head counts as the parent only when this gap, in seconds from
                                ' the record's creation to the head's, lies between 0 and
                                ' JustifiedTime, so a head created before the record is not taken.
                                createdGap = DateDiff("s", _
                                                    drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).fCreatedTime, _
                                                    drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).cluTop.createdTime)

                                If (createdGap <= JustifiedTime) And (createdGap >= 0) Then
                                    ' Assign the varification of parent cluster to the leaving entry.
                                    ' If it is the valid one, then get out the loop. Or check other
                                    ' clusters within the created time period.
                                    drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum = _
                                    drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(K).parCluNum
                                    ' This variable is used to find out whether this entry is
                                    ' actually a parent entry corresponds to child entry which
                                    ' should be compared with this one. Later, if the child entry
                                    ' has High Cluster Number 0 which is equal to this one, then 
                                    ' the parent cluster is valid only if the numbers are equal.
                                    delta = drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum And &HFFFF0000
                                    Exit For
                                Else
                                    ' A head that matches on the low word but fails on time is
                                    ' kept as a fallback in aryItemNum, which grows ten slots at a
                                    ' time like the array in GetNextClusterSectorNumber.
                                    m = m + 1
                                    If ((m - 1) Mod 10) = 0 Then ReDim Preserve aryItemNum(m + 8)
                                    aryItemNum(m - 1) = K
                                End If
                            End If
                            ' Fallbacks are weighed only once the last head has been seen, and
                            ' only when no head matched on time, since a timed match leaves the
                            ' loop early.
                            If (K = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.nCluHeadFAT32 - 1) And (m > 0) Then
                                For n = 0 To m - 1
                                    ' A fallback is taken when its parCluNum equals the start as
                                    ' it stands, with delta added, or with &H10000 plus delta
                                    ' added: with delta &H10000 and start &H2345, a parCluNum of
                                    ' &H12345 or &H22345 fits.
                                    If (drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(aryItemNum(n)).parCluNum) Or _
                                        ((delta + drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum) = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(aryItemNum(n)).parCluNum) Or _
                                        ((&H10000 + delta + drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum) = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(aryItemNum(n)).parCluNum) Then
                                        ' The record's start is rewritten to the full parent
                                        ' cluster, and delta takes its high word for the records
                                        ' that follow.
                                        drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum = drvFul.PartDirFileFAT32(pPart - 1).recDirFile.clusHeadFAT32(aryItemNum(n)).parCluNum
                                        delta = drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecDir(J).startCluNum And &HFFFF0000
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            Next

            ' A second pass over the same groups places the deleted files after all folder records
            ' have been handled.
            For I = 0 To drvFul.PartDirFileFAT32(pPart - 1).nDelDir - 1
                myPathType.pProg = myPathType.pProg + 1
                If (myPathType.pProg Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanFAT32(0), Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
                For J = 0 To drvFul.PartDirFileFAT32(pPart - 1).delDir(I).nDelRecFile - 1
                    ' Only files with data and a start cluster under 16 bits are matched; empty
                    ' files and those with a nonzero high word keep their start cluster.
                    If (drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecFile(J).fSize > 0) And _
                        ((drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecFile(J).startCluNum And &HFFFF0000) = 0) Then
                        ' The name picks the matcher: a recognised header ID goes to
                        ' FileHeadMatchFAT32 and H_ELSE goes to FileSizeMatchWithoutHeadFAT32,
                        ' both given the group's headStartCluNum.
                        fileHeadID = FileExtensionIsExistFAT32(drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecFile(J).fNameLong)
                        If fileHeadID <> FILEHEAD_ID_FAT32.H_ELSE Then
                            FileHeadMatchFAT32(fileHeadID, drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecFile(J), drvFul.PartDirFileFAT32(pPart - 1).delDir(I).headStartCluNum)
                        Else
                            FileSizeMatchWithoutHeadFAT32(drvFul.PartDirFileFAT32(pPart - 1).delDir(I).delRecFile(J), drvFul.PartDirFileFAT32(pPart - 1).delDir(I).headStartCluNum)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<FixHighClusterNumberZero>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Runs both fix-ups on each partition whose MBR type is FAT32, link pages first, so the groups
    ''' added from them are in place before FixHighClusterNumberZero walks the deleted groups.
    ''' </summary>
    Public Sub FixFolderFileInfoFAT32()
        Dim pPart As Integer

        Try
            For pPart = 0 To tPartFul - 1
                If drvFul.MBR(pPart).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
                    ' The loop index is 0-based for the MBR array, but both fix-ups take a 1-based
                    ' partition number.
                    FixFolderFileMoreCluster(pPart + 1)
                    FixHighClusterNumberZero(pPart + 1)
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<FixFolderFileInfoFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Builds nodes for the lost groups, then the deleted groups, of each partition, skipping
    ''' groups with no records or with bcNdCreated set, so that no group is built twice.
    ''' </summary>
    Public Sub ProcessFolderFileFAT32()
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Try
            For I = 0 To tPartFul - 1
                For J = 0 To drvFul.PartDirFileFAT32(I).nLostDir - 1
                    If ((drvFul.PartDirFileFAT32(I).lostDir(J).nLostRecDir <> 0) Or _
                            (drvFul.PartDirFileFAT32(I).lostDir(J).nLostRecFile <> 0)) _
                            AndAlso Not (drvFul.PartDirFileFAT32(I).lostDir(J).bcNdCreated) Then
                        ' The group's index J goes along with the 1-based partition number.
                        ReadLostFileRecordDirectoryFAT32(drvFul.PartDirFileFAT32(I).lostDir(J), J, I + 1)
                    End If
                Next
                For K = 0 To drvFul.PartDirFileFAT32(I).nDelDir - 1
                    If ((drvFul.PartDirFileFAT32(I).delDir(K).nDelRecDir <> 0) Or _
                            (drvFul.PartDirFileFAT32(I).delDir(K).nDelRecFile <> 0)) _
                            AndAlso Not (drvFul.PartDirFileFAT32(I).delDir(K).bcNdCreated) Then
                        ReadDelFileRecordDirectoryFAT32(drvFul.PartDirFileFAT32(I).delDir(K), K, I + 1)
                    End If
                Next
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<ProcessFolderFileFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Root-owned groups go straight under the partition's lost node and are flagged as built here;
    ''' other groups are passed on with their index.
    ''' </summary>
    Private Sub ReadLostFileRecordDirectoryFAT32(ByRef foldersFAT32 As LOST_DIR_FAT32, ByVal pointer As Integer, ByVal pPart As Integer)
        Try
            If foldersFAT32.parCluNum = ROOT_RECORD_NUM_FAT32 Then
                GetLostFolderFileUnderLostNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).cNdLost, pPart)
                foldersFAT32.bcNdCreated = True
            Else
                CreateLostFolderFileUnderLostParentFAT32(foldersFAT32, pointer, pPart)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<ReadLostFileRecordDirectoryFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Deleted-group twin of ReadLostFileRecordDirectoryFAT32, using the partition's deleted node.
    ''' </summary>
    Private Sub ReadDelFileRecordDirectoryFAT32(ByRef foldersFAT32 As DEL_DIR_FAT32, ByVal pointer As Integer, ByVal pPart As Integer)
        Try
            If foldersFAT32.parCluNum = ROOT_RECORD_NUM_FAT32 Then
                GetDelFolderFileUnderDelNodeFAT32(foldersFAT32, drvFul.PartDirFileFAT32(pPart - 1).cNdDeleted, pPart)
                foldersFAT32.bcNdCreated = True
            Else
                CreateDelFolderFileUnderDelParentFAT32(foldersFAT32, pointer, pPart)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<ReadDelFileRecordDirectoryFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Adds one child node under cNdParent per lost folder record, then one per lost file record,
    ''' so folders come first.
    ''' </summary>
    Private Sub GetLostFolderFileUnderLostNodeFAT32(ByRef foldersFAT32 As LOST_DIR_FAT32, ByRef cNdParent As dynNode, ByVal pPart As Integer)
        Dim cNdLostChild As dynNode
        Dim I As Integer
        Try
            For I = 0 To foldersFAT32.nLostRecDir - 1
                If foldersFAT32.lostRecDir(I).fNameLong = "deskmate" Then foldersFAT32.lostRecDir(I).fNameLong = "deskmate"
                ' Keys are "LF" plus nRecKey, and nRecKey advances after each node, so the nodes
                ' added here get distinct keys.
                cNdLostChild = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF" & myPathType.nRecKey, foldersFAT32.lostRecDir(I).fNameLong)
                cNdLostChild.dirMark = True
                cNdLostChild.chkBoxChecked = True
                cNdLostChild.mTime = foldersFAT32.lostRecDir(I).fModifiedTime
                ' The node carries the record's start cluster and the group's parent cluster, the
                ' latter shared by every node of the group.
                cNdLostChild.startCluNumFAT32 = foldersFAT32.lostRecDir(I).startCluNum
                cNdLostChild.parCluNumFAT32 = foldersFAT32.parCluNum
                cNdLostChild.imgIndex = ImageIndex.Folder
                ' Assock the folders noed to folder's structure.
                foldersFAT32.lostRecDir(I).cNdMy = cNdLostChild
                ' The percentage is pProg against tProg, while the refresh every tenth node is
                ' keyed on nRecKey.
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If (myPathType.nRecKey Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(5) & ": " & cNdLostChild.text, Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
            Next

            For I = 0 To foldersFAT32.nLostRecFile - 1
                cNdLostChild = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF" & myPathType.nRecKey, foldersFAT32.lostRecFile(I).fNameLong)
                cNdLostChild.dirMark = False
                cNdLostChild.chkBoxChecked = True
                cNdLostChild.fileSize = foldersFAT32.lostRecFile(I).fSize
                cNdLostChild.mTime = foldersFAT32.lostRecFile(I).fModifiedTime
                cNdLostChild.startCluNumFAT32 = foldersFAT32.lostRecFile(I).startCluNum
                cNdLostChild.parCluNumFAT32 = foldersFAT32.parCluNum
                ' Only file nodes get pPart; folder nodes are left without it.
                cNdLostChild.pPart = pPart
                cNdLostChild.imgIndex = ImageIndex.LostFile
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If (myPathType.nRecKey Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(6) & ": " & cNdLostChild.text, Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
                ' After the tree node is made, CreateNodeFAT32 gets the same file record with the
                ' LostFile image.
                CreateNodeFAT32(foldersFAT32.lostRecFile(I), ImageIndex.LostFile, pPart)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<GetLostFolderFileUnderLostNodeFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Same as the lost builder for a deleted group: keys start with "DF", folders get the
    ''' DeletedFolder image, and file nodes show RecoverableFile while CreateNodeFAT32 is given
    ''' DeletedFile.
    ''' </summary>
    Private Sub GetDelFolderFileUnderDelNodeFAT32(ByRef foldersFAT32 As DEL_DIR_FAT32, ByRef cNdParent As dynNode, ByVal pPart As Integer)
        Dim cNdDelChild As dynNode
        Dim I As Integer
        Try
            For I = 0 To foldersFAT32.nDelRecDir - 1
                cNdDelChild = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & myPathType.nRecKey, foldersFAT32.delRecDir(I).fNameLong)
                cNdDelChild.dirMark = True
                cNdDelChild.chkBoxChecked = True
                cNdDelChild.mTime = foldersFAT32.delRecDir(I).fModifiedTime
                cNdDelChild.startCluNumFAT32 = foldersFAT32.delRecDir(I).startCluNum
                cNdDelChild.parCluNumFAT32 = foldersFAT32.parCluNum
                cNdDelChild.imgIndex = ImageIndex.DeletedFolder
                ' Assock the folders noed to folder's structure.
                foldersFAT32.delRecDir(I).cNdMy = cNdDelChild
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If (myPathType.nRecKey Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(7) & ": " & cNdDelChild.text, Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
            Next

            For I = 0 To foldersFAT32.nDelRecFile - 1
                cNdDelChild = cNdParent.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & myPathType.nRecKey, foldersFAT32.delRecFile(I).fNameLong)
                cNdDelChild.dirMark = False
                cNdDelChild.chkBoxChecked = True
                cNdDelChild.fileSize = foldersFAT32.delRecFile(I).fSize
                cNdDelChild.mTime = foldersFAT32.delRecFile(I).fModifiedTime
                cNdDelChild.startCluNumFAT32 = foldersFAT32.delRecFile(I).startCluNum
                cNdDelChild.parCluNumFAT32 = foldersFAT32.parCluNum
                cNdDelChild.pPart = pPart
                cNdDelChild.imgIndex = ImageIndex.RecoverableFile
                myPathType.pProg = myPathType.pProg + 1
                myPathType.nRecKey = myPathType.nRecKey + 1
                If (myPathType.nRecKey Mod 10) = 0 Then
                    Application.DoEvents()
                    frmProgress.DisplayProgressBar(lanNTFS(8) & ": " & cNdDelChild.text, Format((myPathType.pProg / myPathType.tProg) * 100, "00.00") & "%", True)
                End If
                CreateNodeFAT32(foldersFAT32.delRecFile(I), ImageIndex.DeletedFile, pPart)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo + "modFAT32<GetDelFolderFileUnderDelNodeFAT32>: " & ex.ToString & vbCrLf
        End Try
    End Sub

End Module
