Partial Module modFAT32
    ''' <summary>
    ''' Copies the file at node cNd to CopyDestination by walking its cluster chain in the table on
    ''' hDisk. Each pass writes one run of consecutive clusters, so reads are large. bPathType picks
    ''' whether myPathType or myFileType takes the progress. Any seek or read failure, or any
    ''' exception, appends to ErrInfo, closes the stream and deletes the partial output.
    ''' </summary>
    Private Sub CopyLostFileFAT32(ByVal cNd As dynNode, ByVal CopyDestination As String, ByVal bPathType As Boolean)
        ' FileMode.Create truncates an existing file, so even the zero-size and error paths leave
        ' a fresh file (later deleted on error).
        Dim fs As New System.IO.FileStream(CopyDestination, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
        Dim bytChkAllocBuff() As Byte
        Dim bNextCluExist As Boolean
        Dim curEntryOffset As Integer
        Dim fileName As String
        Dim tmpFSize As Long
        Dim nxtCluNum As Long
        Dim fSize As Long
        Dim tmpBytes() As Byte
        Dim tmpSectNum As Long
        Dim curCluNum As Long
        Dim lenCluLink As Integer
        Dim bytFileBuff() As Byte
        Dim nxtSectNum As Long
        Dim trSize As Integer
        Try

            bNextCluExist = True
            ' The number of whole clusters in one copy chunk. For example, a 65536-byte chunk with
            ' 512-byte sectors and 8 sectors per cluster gives 128 \ 8 = 16 clusters. pPart is
            ' 1-based, hence pPart - 1 throughout.
            CopyChunkClusters = (CopyChunkBytes \ drvFul.bytesPerSector) \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            curCluNum = cNd.startCluNumFAT32
            fSize = cNd.fileSize
            fileName = cNd.text
            ' A zero-size file needs no chain walk; the destination stays as the empty file Create
            ' made.
            If fSize = 0 Then
                If fs IsNot Nothing Then fs.Close()
                Return
            End If

            ' bytFileBuff holds one full chunk of data, and tmpBytes holds one sector of the
            ' table.
            ReDim bytFileBuff(CopyChunkBytes - 1)
            ReDim tmpBytes(drvFul.bytesPerSector - 1)

            Do
                ' Each table entry is 4 bytes, which gives the table sector and the byte offset of
                ' curCluNum's entry. For cluster 300 with 512-byte sectors: 1200 \ 512 = 2, offset
                ' 1200 - 1024 = 176.
                tmpSectNum = (4 * curCluNum) \ drvFul.bytesPerSector
                curEntryOffset = 4 * curCluNum - drvFul.bytesPerSector * tmpSectNum
                ' The table sector index is relative to tableHeadSectorFAT32, so it is made
                ' absolute before seeking.
                nxtSectNum = drvFul.TABLE(cNd.pPart - 1).tableHeadSectorFAT32 + tmpSectNum
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                Else
                    ' Only the one table sector holding curCluNum's entry is loaded. Entries
                    ' beyond it are handled by NextSectCopy.
                    If ReadFile(hDisk, tmpBytes, drvFul.bytesPerSector, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        If fs IsNot Nothing Then
                            fs.Close()
                            IO.File.Delete(CopyDestination)
                        End If
                        Return
                    End If
                End If
                ' nxtSectNum now becomes the data sector of curCluNum, counted in clusters from
                ' the root folder's sector and cluster.
                nxtSectNum = drvFul.TABLE(cNd.pPart - 1).sectorNumRootFolderFAT32 + _
                    (curCluNum - drvFul.DBR(cNd.pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                ' lenCluLink counts how many clusters after curCluNum continue the run one by one.
                ' Its entries are read at offset curEntryOffset + 4 * lenCluLink in the loaded
                ' sector.
                lenCluLink = 0
                Do
                    ' The next entry lies in the following table sector. The lenCluLink clusters
                    ' found so far are written, and the outer loop reloads the table from the
                    ' first cluster not yet written.
                    If curEntryOffset + lenCluLink * 4 >= drvFul.bytesPerSector Then GoTo NextSectCopy
                    ' The four bytes are assembled little-endian into the next cluster number.
                    nxtCluNum = CLng(tmpBytes(curEntryOffset + lenCluLink * 4)) + _
                        CLng(tmpBytes(curEntryOffset + lenCluLink * 4 + 1)) * 256& + _
                        CLng(tmpBytes(curEntryOffset + lenCluLink * 4 + 2)) * 65536& + _
                        CLng(tmpBytes(curEntryOffset + lenCluLink * 4 + 3)) * 16777216&
                    ' An end-of-chain value means the current run is the file's last.
                    ' NextNoCluCopy writes it trimmed to the file size.
                    If ((nxtCluNum >= SIGN_FAT32.STOP_CLUSTER_HEAD And nxtCluNum <= SIGN_FAT32.STOP_CLUSTER_END)) Then
                        GoTo NextNoCluCopy
                    ElseIf nxtCluNum - curCluNum <> lenCluLink + 1 Then
                        GoTo NextAnySectCopy
                    End If
                    lenCluLink = lenCluLink + 1
                    ' A run as long as a chunk is written as one full chunk. nxtCluNum is then cur
                    ' + CopyChunkClusters, the first cluster after it.
                    If lenCluLink = CopyChunkClusters Then Exit Do
                    Application.DoEvents()
                Loop
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                End If
                ' The full-chunk case reads exactly CopyChunkBytes, matching bytFileBuff's size.
                If ReadFile(hDisk, bytFileBuff, CopyChunkBytes, 0, 0) = 0 Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                Else
                    ' Waits, still pumping UI messages, until the stream reports it can be
                    ' written.
                    Do While Not fs.CanWrite
                        Application.DoEvents()
                    Loop
                    fs.Write(bytFileBuff, 0, CopyChunkBytes)
                    If bPathType Then
                        myPathType.accCopyFileSize += CopyChunkBytes
                        ' pProg is the number of whole progress units done, and the percentage
                        ' shown is pProg / tProg * 100. The - 1 keeps an exact multiple of
                        ' bytesPerProg in the lower unit.
                        myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg
                        ' tmpFSize counts this file's bytes written so far. The last run uses it
                        ' to know how many bytes remain.
                        tmpFSize += CopyChunkBytes
                        frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                    Else
                        myFileType.accCopyFileSize += CopyChunkBytes
                        myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg
                        tmpFSize += CopyChunkBytes
                        frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                    End If
                End If
                ' The walk resumes at the cluster right after the chunk, with a new table lookup.
                curCluNum = nxtCluNum
                Application.DoEvents()
                Continue Do
NextAnySectCopy:
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                Else
                    ' The run includes the cluster whose entry broke contiguity, hence lenCluLink
                    ' + 1. For example, 3 clusters of 8 sectors at 512 bytes gives 12288 bytes.
                    trSize = (lenCluLink + 1) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
                    ' The buffer is sized exactly to the run so the whole array is read and
                    ' written.
                    ReDim bytChkAllocBuff(trSize - 1)
                    If ReadFile(hDisk, bytChkAllocBuff, trSize, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        If fs IsNot Nothing Then
                            fs.Close()
                            IO.File.Delete(CopyDestination)
                        End If
                        Return
                    Else
                        Do While Not fs.CanWrite
                            Application.DoEvents()
                        Loop
                        fs.Write(bytChkAllocBuff, 0, trSize)
                        If bPathType Then
                            myPathType.accCopyFileSize += trSize
                            myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg
                            tmpFSize += trSize
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                        Else
                            myFileType.accCopyFileSize += trSize
                            myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg
                            tmpFSize += trSize
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                        End If
                        ' The walk jumps to the cluster the breaking entry pointed at.
                        curCluNum = nxtCluNum
                        Continue Do
                    End If
                End If
NextNoCluCopy:
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                Else
                    ' The last run also counts the cluster holding the end mark. It is no longer
                    ' than a chunk, so it fits in bytFileBuff.
                    trSize = (lenCluLink + 1) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
                    If ReadFile(hDisk, bytFileBuff, trSize, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        If fs IsNot Nothing Then
                            fs.Close()
                            IO.File.Delete(CopyDestination)
                        End If
                        Return
                    Else
                        Do While Not fs.CanWrite
                            Application.DoEvents()
                        Loop
                        ' Only the bytes still owed are written, dropping the last cluster's
                        ' slack. For a 10000-byte file in 4096-byte clusters 5→6→7→end, the run is
                        ' 12288 bytes but 10000 - 0 = 10000 are written.
                        fs.Write(bytFileBuff, 0, fSize - tmpFSize)
                        If bPathType Then
                            myPathType.accCopyFileSize += (fSize - tmpFSize)
                            myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                        Else
                            myFileType.accCopyFileSize += (fSize - tmpFSize)
                            myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                        End If
                        ' Reaching the end mark is the normal exit of the outer loop.
                        Exit Do
                    End If
                End If
NextSectCopy:
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    If fs IsNot Nothing Then
                        fs.Close()
                        IO.File.Delete(CopyDestination)
                    End If
                    Return
                Else
                    ' Unlike the other cases, only lenCluLink clusters are counted here. The
                    ' cluster whose entry was not yet read is left for the next pass.
                    trSize = lenCluLink * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
                    ReDim bytChkAllocBuff(trSize - 1)
                    If ReadFile(hDisk, bytChkAllocBuff, trSize, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<CopyLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        If fs IsNot Nothing Then
                            fs.Close()
                            IO.File.Delete(CopyDestination)
                        End If
                        Return
                    Else
                        Do While Not fs.CanWrite
                            Application.DoEvents()
                        Loop
                        fs.Write(bytChkAllocBuff, 0, trSize)
                        If bPathType Then
                            myPathType.accCopyFileSize += trSize
                            myPathType.pProg = (myPathType.accCopyFileSize - 1) \ myPathType.bytesPerProg
                            tmpFSize += trSize
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myPathType.pProg / myPathType.tProg * 100, "00.00") + "%", True)
                        Else
                            myFileType.accCopyFileSize += trSize
                            myFileType.pProg = (myFileType.accCopyFileSize - 1) \ myFileType.bytesPerProg
                            tmpFSize += trSize
                            frmProgress.DisplayProgressBar(lanNTFS(0) + " " + fileName, Format(myFileType.pProg / myFileType.tProg * 100, "00.00") + "%", False)
                        End If
                        ' nxtCluNum is still the last entry read, cur + lenCluLink, which is the
                        ' first cluster not written.
                        curCluNum = nxtCluNum
                        Application.DoEvents()
                    End If
                End If
            Loop

            ' The normal path closes the stream and keeps the file.
            If fs IsNot Nothing Then fs.Close()

        Catch exc As Exception
            ' The exception path also deletes the partial destination, so a failed copy leaves no
            ' file.
            ErrInfo += "modFAT32<CopyLostFileFAT32>: " & exc.ToString & vbCrLf
            If fs IsNot Nothing Then
                fs.Close()
                IO.File.Delete(CopyDestination)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads the whole file of cNd into memory, following the run list GetTableCluLink builds from
    ''' the first table. A seek or read failure returns Nothing, and an exception returns the array
    ''' as filled so far.
    ''' </summary>
    Public Function ExtractLostFileFAT32(ByVal cNd As dynNode) As Byte()
        Dim prtStart As IntPtr
        Dim bytFileBuff() As Byte
        Dim tmpPtr As Integer
        Dim tmpHandle As System.Runtime.InteropServices.GCHandle
        Dim bytReturn() As Byte = Nothing
        ' A zero-size file returns Nothing, since bytReturn is still unset.
        If cNd.fileSize = 0 Then Return bytReturn
        ' The result is sized to the exact file size, and every copy below is clamped to it.
        ReDim bytReturn(cNd.fileSize - 1)
        ReDim bytFileBuff(CopyChunkBytes - 1)
        Try

            Dim nxtSectNum As Long
            ' The first table starts right after the partition's reserved sectors, counted from
            ' the partition's absolute start.
            nxtSectNum = drvFul.DBR(cNd.pPart - 1).absoluteSectorsNum + _
                         drvFul.DBR(cNd.pPart - 1).reservedSectors
            If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                GoTo ReturnWithNothing
            End If
            ' The whole table is read into memory at once, sectorsPerFAT32Table sectors long.
            Dim bytTableBuff(drvFul.DBR(cNd.pPart - 1).sectorsPerFAT32Table * drvFul.bytesPerSector - 1) As Byte
            If ReadFile(hDisk, bytTableBuff, drvFul.DBR(cNd.pPart - 1).sectorsPerFAT32Table * drvFul.bytesPerSector, 0, 0) = 0 Then
                ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                GoTo ReturnWithNothing
            End If
            ' 5.get table in cluster head link;
            Dim tmpTableCluLink As TableCluLinkFAT32 = GetTableCluLink(bytTableBuff, cNd.startCluNumFAT32)
            ' The table buffer is released once the run list holds what is needed.
            bytTableBuff = Nothing
            bytTableBuff = Nothing
            ' 6.get file;
            Dim i As Integer
            Dim cpyLen As Long
            CopyChunkClusters = (CopyChunkBytes \ drvFul.bytesPerSector) \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            ' Each run i starts at headCluLink(i) and spans lenCluLink(i) consecutive clusters.
            For i = 0 To tmpTableCluLink.numCluLink - 1
' Control returns here while the current run still holds at least one full chunk.
NextChunkCopy:
                ' Long runs are consumed a chunk at a time, with head and length advanced after
                ' each. The leftover shorter than a chunk falls to the ElseIf branch.
                If tmpTableCluLink.lenCluLink(i) >= CopyChunkClusters Then
                    Application.DoEvents()
                    ' pgValue grows per chunk by a fixed amount divided by the file size, computed
                    ' in Long and then narrowed by CInt.
                    pgValue += CInt(40 * 1000 * 1024& * 1024& \ cNd.fileSize)
                    ' The data sector of the run's current head cluster, counted from the root
                    ' folder's sector and cluster.
                    nxtSectNum = drvFul.TABLE(cNd.pPart - 1).sectorNumRootFolderFAT32 + _
                            (tmpTableCluLink.headCluLink(i) - drvFul.DBR(cNd.pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                    If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                        ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                        GoTo ReturnWithNothing
                    Else
                        If ReadFile(hDisk, bytFileBuff, CopyChunkBytes, 0, 0) = 0 Then
                            ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                            GoTo ReturnWithNothing
                        Else
                            ' The buffer is pinned to obtain an address for Marshal.Copy, and the
                            ' pin is freed right after the copy.
                            tmpHandle = System.Runtime.InteropServices.GCHandle.Alloc(bytFileBuff, Runtime.InteropServices.GCHandleType.Pinned)
                            prtStart = tmpHandle.AddrOfPinnedObject
                            cpyLen = CopyChunkBytes
                            ' The last chunk is clamped to the bytes still missing. For a
                            ' 100000-byte file with 65536 already copied, 34464 are taken.
                            If cpyLen > cNd.fileSize - tmpPtr Then cpyLen = cNd.fileSize - tmpPtr
                            System.Runtime.InteropServices.Marshal.Copy(prtStart, bytReturn, tmpPtr, CInt(cpyLen))
                            tmpHandle.Free()
                            tmpPtr += CInt(cpyLen)
                            ' Advancing the head and shrinking the length lets the same run be
                            ' revisited from NextChunkCopy.
                            tmpTableCluLink.headCluLink(i) += CopyChunkClusters
                            tmpTableCluLink.lenCluLink(i) -= CopyChunkClusters
                            GoTo NextChunkCopy
                        End If
                    End If
                ElseIf tmpTableCluLink.lenCluLink(i) <> 0 Then
                    ' This is the remainder of a run, shorter than a chunk, so it fits in
                    ' bytFileBuff.
                    nxtSectNum = drvFul.TABLE(cNd.pPart - 1).sectorNumRootFolderFAT32 + _
                            (tmpTableCluLink.headCluLink(i) - drvFul.DBR(cNd.pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                    If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                        ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                        GoTo ReturnWithNothing
                    Else
                        If ReadFile(hDisk, bytFileBuff, tmpTableCluLink.lenCluLink(i) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector, 0, 0) = 0 Then
                            ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                            GoTo ReturnWithNothing
                        Else
                            tmpHandle = System.Runtime.InteropServices.GCHandle.Alloc(bytFileBuff, Runtime.InteropServices.GCHandleType.Pinned)
                            prtStart = tmpHandle.AddrOfPinnedObject
                            cpyLen = CLng(tmpTableCluLink.lenCluLink(i)) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector
                            ' The copy length is clamped first to the buffer and then to the bytes
                            ' the file still needs.
                            If cpyLen > bytFileBuff.Length Then cpyLen = bytFileBuff.Length
                            If cpyLen > cNd.fileSize - tmpPtr Then cpyLen = cNd.fileSize - tmpPtr
                            System.Runtime.InteropServices.Marshal.Copy(prtStart, bytReturn, tmpPtr, CInt(cpyLen))
                            tmpHandle.Free()
                            tmpPtr += CInt(cpyLen)
                            ' The run is marked consumed, and its length drops to 0.
                            tmpTableCluLink.headCluLink(i) += tmpTableCluLink.lenCluLink(i)
                            tmpTableCluLink.lenCluLink(i) -= tmpTableCluLink.lenCluLink(i)
                            GoTo NextBigClusID
                        End If
                    End If
                End If
NextBigClusID:
            Next
        Catch exc As Exception
            ErrInfo += "modFAT32<ExtractLostFileFAT32>: " & exc.ToString & vbCrLf
        End Try
        ' Cleanup after the loop. A handle still pinned because an exception came between Alloc
        ' and Free is released here.
        bytFileBuff = Nothing
        bytFileBuff = Nothing
        If tmpHandle.IsAllocated Then tmpHandle.Free()
        prtStart = Nothing
        tmpHandle = Nothing
        ' On an exception, this returns the partly filled array instead of Nothing.
        Return bytReturn
' Seek and read failures jump here and return Nothing rather than partial data.
ReturnWithNothing:
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads a deleted file whose table chain is no longer usable, assuming its clusters lie
    ''' consecutively from startCluNum. It reads the size rounded up to whole clusters, in full
    ''' chunks followed by one last piece. It returns Nothing on seek or read failure.
    ''' </summary>
    Public Function ExtractDeletedFileFAT32(ByVal cNd As dynNode) As Byte()
        Dim prtStart As IntPtr
        Dim bytFileBuff() As Byte
        Dim tmpPtr As Integer
        Dim tmpHandle As System.Runtime.InteropServices.GCHandle
        Dim bytReturn() As Byte = Nothing
        If cNd.fileSize = 0 Then Return bytReturn
        ReDim bytReturn(cNd.fileSize - 1)
        Try

            Dim startCluNum As Long, tpfSize As Long, tpfChunks As Integer, tpfOdd As Integer
            Dim i As Integer, nxtSectNum As Long
            ' The number of whole clusters in one chunk, as in the other copy routines.
            CopyChunkClusters = (CopyChunkBytes \ drvFul.bytesPerSector) \ drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            startCluNum = cNd.startCluNumFAT32
            ' The cluster count is the size rounded up: a 10000-byte file in 4096-byte clusters
            ' gives 9999 \ 4096 + 1 = 3.
            tpfSize = (cNd.fileSize - 1) \ (drvFul.bytesPerSector * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster) + 1
            ' The - 1 makes the last piece never empty: with 16 clusters per chunk, 40 clusters
            ' give 2 chunks plus 8, and 32 clusters give 1 chunk plus 16.
            tpfChunks = (tpfSize - 1) \ CopyChunkClusters
            tpfOdd = tpfSize - tpfChunks * CopyChunkClusters
            ' The start sector is set one chunk before startCluNum's sector, because each read
            ' first advances by a chunk.
            nxtSectNum = drvFul.TABLE(cNd.pPart - 1).sectorNumRootFolderFAT32 + _
                        (startCluNum - CopyChunkClusters - drvFul.DBR(cNd.pPart - 1).clusterNumRootFolderFAT32) * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
            ReDim bytFileBuff(CopyChunkBytes - 1)
            For i = 0 To tpfChunks - 1
                Application.DoEvents()
                pgValue += CInt(40 * 1000 * 1024& * 1024& \ cNd.fileSize)
                ' Each step moves exactly one chunk of clusters forward on disk.
                nxtSectNum += CopyChunkClusters * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<ExtractDeletedFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    GoTo ReturnWithNothing
                Else
                    If ReadFile(hDisk, bytFileBuff, CopyChunkBytes, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<ExtractDeletedFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        GoTo ReturnWithNothing
                    Else
                        tmpHandle = System.Runtime.InteropServices.GCHandle.Alloc(bytFileBuff, Runtime.InteropServices.GCHandleType.Pinned)
                        prtStart = tmpHandle.AddrOfPinnedObject
                        ' Full chunks are copied whole, since at least one piece follows them.
                        System.Runtime.InteropServices.Marshal.Copy(prtStart, bytReturn, tmpPtr, CopyChunkBytes)
                        tmpHandle.Free()
                        tmpPtr += CopyChunkBytes
                    End If
                End If
            Next
            If tpfOdd > 0 Then
                ' The last piece starts right after the last full chunk.
                nxtSectNum += CopyChunkClusters * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster
                If Not FxSetFilePointer(hDisk, nxtSectNum * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo += "modFAT32<ExtractDeletedFileFAT32>: " & "Some errors have been occured while setting file pointer" & vbCrLf
                    GoTo ReturnWithNothing
                Else
                    ' Only tpfOdd clusters are read, which is at most one chunk and fits in
                    ' bytFileBuff.
                    If ReadFile(hDisk, bytFileBuff, tpfOdd * drvFul.DBR(cNd.pPart - 1).sectorsPerCluster * drvFul.bytesPerSector, 0, 0) = 0 Then
                        ErrInfo += "modFAT32<ExtractDeletedFileFAT32>: " & "Some errors have been occured while reading sector data" & vbCrLf
                        GoTo ReturnWithNothing
                    Else
                        tmpHandle = System.Runtime.InteropServices.GCHandle.Alloc(bytFileBuff, Runtime.InteropServices.GCHandleType.Pinned)
                        prtStart = tmpHandle.AddrOfPinnedObject
                        ' Only the bytes up to the file size are kept, dropping the slack of the
                        ' last cluster.
                        System.Runtime.InteropServices.Marshal.Copy(prtStart, bytReturn, tmpPtr, cNd.fileSize - tmpPtr)
                        tmpHandle.Free()
                        tmpPtr = cNd.fileSize - tmpPtr
                    End If
                End If
            End If

        Catch exc As Exception
            ErrInfo += "modFAT32<ExtractDeletedFileFAT32>: " & exc.ToString & vbCrLf
        End Try
        bytFileBuff = Nothing
        bytFileBuff = Nothing
        ' Releases a pin left held when an exception came between Alloc and Free.
        If tmpHandle.IsAllocated Then tmpHandle.Free()
        prtStart = Nothing
        tmpHandle = Nothing
        Return bytReturn
' Seek and read failures return Nothing instead of the partly filled array.
ReturnWithNothing:
        Return Nothing
    End Function

End Module
