Partial Module modFAT32

    ''' <summary>
    ''' Decodes the first record of the cluster at pos, which may continue an entry begun in the
    ''' previous cluster, and returns its type, names, checksum and creation time. On any failure
    ''' the link is returned as filled so far.
    ''' </summary>
    Private Function CreateClusterLinkPageFAT32(ByRef a() As Byte, ByVal pos As Integer) As CluLinkFAT32
        Dim myCluLink As New CluLinkFAT32
        Try
            Dim myFlagDel As Boolean, myFlagDir As Boolean, j As Integer, m As Integer
            Dim myCluHead As New CluHeadFAT32
            'Lay ban ghi cuoi cua Cluster
            myCluHead = GetClusterLastRecordFAT32(a, pos)
            ' An invalid last record means the cluster is not a directory page, and an empty link
            ' is returned.
            If myCluHead.cluBottom.lastRecordType = CluLastRecTypeFAT32.CluLastRecInvalid Then
                Return myCluLink
            End If
            myCluLink.cluBottom = myCluLink.cluBottom
            myCluLink.cluBottom = myCluHead.cluBottom
            m = 0
            ' m is the offset inside the record, and offset 11 is the attribute byte.
            If a(pos + m + 8 + 3) = &HCF Then
                pos = pos + 32 'Con tro dang stackdown sai viec Long bind short
                myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecFull
            End If
            myFlagDir = False
            myFlagDel = False
            j = 0
            If a(pos + m + 8 + 3) = &HF Then 'Kiem tra long bind short
                ' A clear 40 bit in the sequence byte means this is not the first stored entry of
                ' its chain, so the chain began in the previous cluster and only its tail is here.
                If (a(pos + m) And (&H40)) = 0 Then 'O day bi ngat vi chua doc toi ban ghi chua tran cluster truoc do
                    'Neu day la Long bind short, bi ngat => Trang truoc.Cluster sau
                    myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecSpan
                    Do
                        j = j + 1
                    Loop Until a(pos + m + j * &H20 + 8 + 3) <> &HF
                    myCluLink.cluTop.fNameLongLeft = GetFileNameLongFAT32(a, pos, j)
                    ' Offset 13 of a long-name entry holds the short-name checksum.
                    myCluLink.cluTop.chkSum = a(pos + 13)
                    myCluLink.cluTop.lenLink = j + 1
                    pos = pos + j * &H20
                Else 'O day ban ghi truoc do bi nguoc day. 
                    ' A deleted entry has lost its sequence number to &HE5, so the entries are
                    ' counted by scanning instead.
                    If a(pos + m) = &HE5 Then
                        Do
                            j = j + 1
                        Loop Until a(pos + m + j * &H20 + 8 + 3) <> &HF
                        ' Keeps CluFirstRecFull if the &HCF test above already set it.
                        If myCluLink.cluTop.firstRecordType <> CluFirstRecTypeFAT32.CluFirstRecFull Then
                            myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecDelSpan
                        End If
                    Else
                        ' The low five bits of the first stored entry are the number of long-name
                        ' entries. &H43 means 3, so the short entry is at pos + 96.
                        j = (a(pos + m) And &H1F)
                        myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecFull
                    End If
                    myCluLink.cluTop.fNameLongLeft = GetFileNameLongFAT32(a, pos + m, j)
                    myCluLink.cluTop.chkSum = a(pos + m + 13)
                    myCluLink.cluTop.lenLink = j + 1
                    pos = pos + j * &H20
                End If
            Else
                myCluLink.cluTop.lenLink = 1
                myCluLink.cluTop.fNameShort = GetFileNameShortFAT32(a, pos, m)
                If myCluLink.cluTop.fNameShort.Length = 0 Then
                    Return myCluLink 'Ten file khong dung
                End If
                'Kiem tra kieu cua ban ghi tuong ung tuong ung voi ten long
                If InStr(myCluLink.cluTop.fNameShort, "~") <> 0 Then
                    If a(pos + m) = &HE5 Then
                        myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecDelSpan
                    Else
                        myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecOnlyShort
                    End If
                Else
                    myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecFull
                End If
            End If
            ' pos now points at the short entry, so the deleted mark and the directory bit (&H10)
            ' are read there and not from a long-name entry.
            If a(pos + m) = &HE5 Then myFlagDel = True
            If (a(pos + m + 8 + 3) And (&H10)) = &H10 Then myFlagDir = True
            If myFlagDir = True Then
                If myFlagDel = True Then
                    '32byte 0E5 10 -> Deleted Dir
                    myCluLink.firstCluRecType = CluTypeFAT32.DelDir
                Else
                    '32byte 10-> Lost Dir
                    myCluLink.firstCluRecType = CluTypeFAT32.LostDir
                End If
            Else
                If myFlagDel = True Then
                    '32byte 0E5 10 -> Deleted File
                    myCluLink.firstCluRecType = CluTypeFAT32.DelFile
                Else
                    '32byte 10-> Lost File
                    myCluLink.firstCluRecType = CluTypeFAT32.LostFile
                End If
            End If
            'Lay ten file Short
            myCluLink.cluTop.fNameShort = GetFileNameShortFAT32(a, pos, m)
            If myCluLink.cluTop.fNameShort.Length = 0 Then
                Return myCluLink 'Ten file khong dung
            End If
            'Lay phan mo rong ten File
            m = &H8
            myCluLink.cluTop.fNameExtension = GetFileNameExtensionFAT32(a, pos, m)
            'Lay ngay file duoc tao
            m = &HD
            Dim recCreatedTime As String = GetFileCreatedTimeFAT32(a, pos, m)
            If recCreatedTime <> "N/A" Then
                myCluLink.cluTop.createdTime = recCreatedTime
            Else
                ' A bad creation time marks the whole record invalid.
                myCluLink.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecInvalid
                Return myCluLink 'Thoi gian file khong dung => Ban ghi loi.
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<CreateClusterLinkPageFAT32>: " & ex.ToString & vbNewLine
        End Try
        Return myCluLink
    End Function
    ''' <summary>
    ''' Decodes the directory cluster that CheckFolderFileRecordFAT32 found at buffer(pos), at
    ''' sector on the disk, in the current partition. A head page ("." and "..") opens the lost
    ''' and deleted groups of its folder, the cluster in "." being their parCluNum, and is kept as
    ''' a CluHeadFAT32 with that parCluNum, ".." as startCluNum and its last record as cluBottom.
    ''' A link page, whose folder is not known yet, is kept with its records as a CluLinkFAT32
    ''' for FixFolderFileMoreCluster, with its first and last records as cluTop and cluBottom.
    ''' bWithDeleted False leaves the deleted entries out.
    ''' </summary>
    Public Sub ParseOneClusterFAT32(ByRef buffer() As Byte, ByVal sector As Long, ByVal pos As Integer, ByVal pageType As CluPageTypeFAT32, ByVal bWithDeleted As Boolean)
        Dim myCluHead As CluHeadFAT32
        Dim myCluLink As CluLinkFAT32
        Dim nEntries As Integer
        Try
            nEntries = (drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector) \ 32
            If pageType = CluPageTypeFAT32.HeadPage Then
                myCluHead = GetClusterLastRecordFAT32(buffer, pos)
                ' The cluster fields of "." (this folder) and ".." (its parent, 0 for the root):
                ' high word at bytes 20-21, low word at 26-27.
                myCluHead.parCluNum = 65536L * (buffer(pos + 20) + 256 * buffer(pos + 21)) + buffer(pos + 26) + 256 * buffer(pos + 27)
                myCluHead.startCluNum = 65536L * (buffer(pos + 52) + 256 * buffer(pos + 53)) + buffer(pos + 58) + 256 * buffer(pos + 59)
                myCluHead.sectorsNum = sector
                myCluHead.cluTop.lenLink = 1
                myCluHead.cluTop.fNameShort = "."
                myCluHead.cluTop.createdTime = GetFileCreatedTimeFAT32(buffer, pos, 13)
                myCluHead.cluTop.firstRecordType = CluFirstRecTypeFAT32.CluFirstRecFull
                myCluLink = New CluLinkFAT32
                GetClusterRecordsFAT32(buffer, pos, nEntries, bWithDeleted, myCluLink)
                AddFolderFileGroupFAT32(pPartFul, myCluHead.parCluNum, myCluHead.parCluNum, myCluLink, True)
                drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluHeadFAT32 += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.clusHeadFAT32(drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluHeadFAT32 - 1)
                drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.clusHeadFAT32(drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluHeadFAT32 - 1) = myCluHead
            ElseIf pageType = CluPageTypeFAT32.LinkPage Then
                myCluLink = CreateClusterLinkPageFAT32(buffer, pos)
                myCluLink.sectorsNum = sector
                myCluLink.linkFixStatus = CluFixStatusFAT32.unFix
                ' A first record begun in the previous cluster is decoded with the part of its
                ' long name found here; FixFolderFileMoreCluster completes it.
                GetClusterRecordsFAT32(buffer, pos, nEntries, bWithDeleted, myCluLink)
                drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluLinkFAT32 += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.clusLinkFAT32(drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluLinkFAT32 - 1)
                drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.clusLinkFAT32(drvFul.PartDirFileFAT32(pPartFul - 1).recDirFile.nCluLinkFAT32 - 1) = myCluLink
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<ParseOneClusterFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Decodes the complete records among nEntries 32-byte entries from pos into the lost and
    ''' deleted lists of cluLink. A record is the run of long-name entries (0F) before a short
    ''' entry: the long name is kept when the run's checksum fits the short name (or the entry is
    ''' deleted, E5, its first byte lost), else the 8.3 name is used; the 10 bit marks a folder.
    ''' "." and "..", volume labels and entries whose times do not decode are passed over, and so
    ''' is a long-name run cut off by the end. A first byte of 0 ends the listing. bWithDeleted False
    ''' leaves the deleted entries out.
    ''' </summary>
    Private Sub GetClusterRecordsFAT32(ByRef a() As Byte, ByVal pos As Integer, ByVal nEntries As Integer, ByVal bWithDeleted As Boolean, ByRef cluLink As CluLinkFAT32)
        Dim i, p, nLong, posLong As Integer
        Dim bDel As Boolean
        Dim fNameShort, fNameExtension, fNameLong As String
        Dim myRecDir As REC_DIR_FAT32
        Dim myRecFile As REC_FILE_FAT32
        Try
            nLong = 0
            For i = 0 To nEntries - 1
                p = pos + i * 32
                If a(p) = 0 Then Exit For
                If a(p + 11) = &HF Then
                    If nLong = 0 Then posLong = p
                    nLong += 1
                    Continue For
                End If
                bDel = (a(p) = &HE5)
                ' Attribute bit 8 is set in volume labels and in the CF entries passed over by
                ' GetClusterLastRecordFAT32.
                If a(p) <> &H2E AndAlso (a(p + 11) And &H8) = 0 AndAlso (bWithDeleted Or Not bDel) AndAlso IsValidDateTimeFAT32(a, pos, i) Then
                    fNameShort = GetFileNameShortFAT32(a, p, 0)
                    fNameExtension = GetFileNameExtensionFAT32(a, p, 8)
                    fNameLong = ""
                    If nLong > 0 AndAlso (bDel OrElse ChkSumFAT32(System.Text.Encoding.GetEncoding(28591).GetString(a, p, 11)) = a(posLong + 13)) Then
                        fNameLong = GetFileNameLongFAT32(a, posLong, nLong)
                    End If
                    If fNameLong.Length = 0 Then
                        If fNameExtension.Length = 0 Then fNameLong = fNameShort Else fNameLong = fNameShort & "." & fNameExtension
                    End If
                    If fNameShort.Length <> 0 Then
                        If (a(p + 11) And &H10) = &H10 Then
                            myRecDir = New REC_DIR_FAT32
                            myRecDir.startCluNum = 65536L * (a(p + 20) + 256 * a(p + 21)) + a(p + 26) + 256 * a(p + 27)
                            myRecDir.fNameShort = fNameShort
                            myRecDir.fNameExtension = fNameExtension
                            myRecDir.fNameLong = fNameLong
                            myRecDir.fCreatedTime = GetFileCreatedTimeFAT32(a, p, 13)
                            myRecDir.fVisitedTime = GetFileVisitedTimeFAT32(a, p, 18)
                            myRecDir.fModifiedTime = GetFileModifiedTimeFAT32(a, p, 22)
                            If bDel Then
                                cluLink.nDelDir += 1
                                ReDim Preserve cluLink.delDir(cluLink.nDelDir - 1)
                                cluLink.delDir(cluLink.nDelDir - 1) = myRecDir
                            Else
                                cluLink.nLostDir += 1
                                ReDim Preserve cluLink.lostDir(cluLink.nLostDir - 1)
                                cluLink.lostDir(cluLink.nLostDir - 1) = myRecDir
                            End If
                        Else
                            myRecFile = New REC_FILE_FAT32
                            myRecFile.startCluNum = 65536L * (a(p + 20) + 256 * a(p + 21)) + a(p + 26) + 256 * a(p + 27)
                            myRecFile.fNameShort = fNameShort
                            myRecFile.fNameExtension = fNameExtension
                            myRecFile.fNameLong = fNameLong
                            myRecFile.fCreatedTime = GetFileCreatedTimeFAT32(a, p, 13)
                            myRecFile.fVisitedTime = GetFileVisitedTimeFAT32(a, p, 18)
                            myRecFile.fModifiedTime = GetFileModifiedTimeFAT32(a, p, 22)
                            ' Size: four little-endian bytes at 28.
                            myRecFile.fSize = CLng(a(p + 28)) + CLng(a(p + 29)) * 256 + CLng(a(p + 30)) * 65536 + CLng(a(p + 31)) * 16777216
                            If bDel Then
                                cluLink.nDelFile += 1
                                ReDim Preserve cluLink.delFile(cluLink.nDelFile - 1)
                                cluLink.delFile(cluLink.nDelFile - 1) = myRecFile
                            Else
                                cluLink.nLostFile += 1
                                ReDim Preserve cluLink.lostFile(cluLink.nLostFile - 1)
                                cluLink.lostFile(cluLink.nLostFile - 1) = myRecFile
                            End If
                        End If
                    End If
                End If
                nLong = 0
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetClusterRecordsFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Adds the records of cluLink, with parCluNum as their parent, to the lost and the deleted
    ''' group of the folder parCluNum in partition pPart (1-based). bNewGroup True, or no group for
    ''' that folder yet, appends a new pair of groups, so lostDir(k) and delDir(k) always belong to
    ''' one folder. Returns k.
    ''' </summary>
    Private Function AddFolderFileGroupFAT32(ByVal pPart As Integer, ByVal parCluNum As Long, ByVal headStartCluNum As Long, ByRef cluLink As CluLinkFAT32, ByVal bNewGroup As Boolean) As Integer
        Dim k, i As Integer
        k = 0
        Try
            k = drvFul.PartDirFileFAT32(pPart - 1).nLostDir
            If Not bNewGroup Then
                For i = 0 To drvFul.PartDirFileFAT32(pPart - 1).nLostDir - 1
                    If drvFul.PartDirFileFAT32(pPart - 1).lostDir(i).parCluNum = parCluNum Then
                        k = i
                        Exit For
                    End If
                Next
            End If
            If k = drvFul.PartDirFileFAT32(pPart - 1).nLostDir Then
                drvFul.PartDirFileFAT32(pPart - 1).nLostDir += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).lostDir(k)
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).headStartCluNum = headStartCluNum
                drvFul.PartDirFileFAT32(pPart - 1).nDelDir += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).delDir(k)
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).headStartCluNum = headStartCluNum
            End If
            For i = 0 To cluLink.nLostDir - 1
                cluLink.lostDir(i).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecDir += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).lostRecDir(drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecDir - 1)
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).lostRecDir(drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecDir - 1) = cluLink.lostDir(i)
            Next
            For i = 0 To cluLink.nLostFile - 1
                cluLink.lostFile(i).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecFile += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).lostRecFile(drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecFile - 1)
                drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).lostRecFile(drvFul.PartDirFileFAT32(pPart - 1).lostDir(k).nLostRecFile - 1) = cluLink.lostFile(i)
            Next
            For i = 0 To cluLink.nDelDir - 1
                cluLink.delDir(i).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecDir += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).delDir(k).delRecDir(drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecDir - 1)
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).delRecDir(drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecDir - 1) = cluLink.delDir(i)
            Next
            For i = 0 To cluLink.nDelFile - 1
                cluLink.delFile(i).parCluNum = parCluNum
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecFile += 1
                ReDim Preserve drvFul.PartDirFileFAT32(pPart - 1).delDir(k).delRecFile(drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecFile - 1)
                drvFul.PartDirFileFAT32(pPart - 1).delDir(k).delRecFile(drvFul.PartDirFileFAT32(pPart - 1).delDir(k).nDelRecFile - 1) = cluLink.delFile(i)
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<AddFolderFileGroupFAT32>: " & ex.ToString & vbNewLine
        End Try
        Return k
    End Function
    Public Sub ScanFAT32PartialPartition()
        Dim myRootSector As Long = drvFul.TABLE(0).sectorNumRootFolderFAT32
        Dim myRootCluster As Long = drvFul.DBR(0).clusterNumRootFolderFAT32
        Dim myStartSector As Long
        Dim myClusterSectorNumber() As Long = Nothing
        Dim myArrClusterDone() As Long = {}, myDone As Boolean = False
        myPathType.pProg = 0
        myPathType.tProg = 1
        Try
            'Chi quet Cluster trong cua RDB
            myStartSector = myRootSector
            myClusterSectorNumber = GetNextClusterSectorNumber(1, myRootCluster)
            ParseClusterFAT32(myStartSector, myClusterSectorNumber, True)
            myPathType.tProg = myPathType.tProg + drvFul.PartDirFileFAT32(0).lostDir(0).nLostRecDir + drvFul.PartDirFileFAT32(0).delDir(0).nDelRecDir
            ReDim myArrClusterDone(9) 'Mang rong 10 ban ghi
            Dim myAddArrClusDoneLen As Integer = 1
            myArrClusterDone(0) = myStartSector
            Dim A, I, J As Integer
            I = 0
            Do
                For J = 0 To drvFul.PartDirFileFAT32(0).lostDir(I).nLostRecDir - 1
                    ' A start cluster becomes a sector by counting clusters from the root. For
                    ' root sector 16384, root cluster 2, 8 sectors per cluster and cluster 10:
                    ' 16384 + 8*8 = 16448.
                    myStartSector = myRootSector + (drvFul.PartDirFileFAT32(0).lostDir(I).lostRecDir(J).startCluNum - myRootCluster) * drvFul.DBR(0).sectorsPerCluster
                    myDone = False
                    ' Linear search of the start sectors already parsed, so a cluster reached from
                    ' several entries is parsed once.
                    For A = 0 To myAddArrClusDoneLen - 1
                        If myArrClusterDone(A) = myStartSector Then
                            myDone = True
                            Exit For
                        End If
                    Next
                    If Not myDone Then
                        myAddArrClusDoneLen = myAddArrClusDoneLen + 1
                        ' The done list grows by 10 slots. At count 11 it is resized to 20 entries
                        ' before slot 10 is written.
                        If (myAddArrClusDoneLen - 1) Mod 10 = 0 Then
                            ReDim Preserve myArrClusterDone(myAddArrClusDoneLen + 8)
                        End If
                        myArrClusterDone(myAddArrClusDoneLen - 1) = myStartSector
                        myClusterSectorNumber = GetNextClusterSectorNumber(1, drvFul.PartDirFileFAT32(0).lostDir(I).lostRecDir(J).startCluNum)
                        ParseClusterFAT32(myStartSector, myClusterSectorNumber, True)
                        ' tProg grows with the record counts of the last lostDir and delDir groups
                        ' after each parse.
                        myPathType.tProg = myPathType.tProg + drvFul.PartDirFileFAT32(0).lostDir(drvFul.PartDirFileFAT32(0).nLostDir - 1).nLostRecDir + drvFul.PartDirFileFAT32(0).delDir(drvFul.PartDirFileFAT32(0).nDelDir - 1).nDelRecDir
                    End If
                    myPathType.pProg = myPathType.pProg + 1
                    ' The form is refreshed and DoEvents called only every 10 records. pProg
                    ' counts records handled.
                    If myPathType.pProg Mod 10 = 0 Then
                        Application.DoEvents()
                        frmProgress.DisplayProgressBar(lanScanDisk(0), Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                    End If
                Next
                'Scan file trong phan mo rong cua Lost Directory
                For J = 0 To drvFul.PartDirFileFAT32(0).delDir(I).nDelRecDir - 1
                    myStartSector = myRootSector + (drvFul.PartDirFileFAT32(0).delDir(I).delRecDir(J).startCluNum - myRootCluster) * drvFul.DBR(0).sectorsPerCluster
                    myDone = False
                    For A = 0 To myAddArrClusDoneLen - 1
                        If myArrClusterDone(A) = myStartSector Then
                            myDone = True
                            Exit For
                        End If
                    Next
                    If Not myDone Then
                        myAddArrClusDoneLen = myAddArrClusDoneLen + 1
                        If (myAddArrClusDoneLen - 1) Mod 10 = 0 Then
                            ReDim Preserve myArrClusterDone(myAddArrClusDoneLen + 8)
                        End If
                        myArrClusterDone(myAddArrClusDoneLen - 1) = myStartSector
                        ' The sector is marked done even when the cluster fails this check, so it
                        ' is not tested again.
                        If CheckClusterValid(drvFul.PartDirFileFAT32(0).delDir(I).delRecDir(J).startCluNum) Then
                            myClusterSectorNumber = GetNextClusterSectorNumber(1, drvFul.PartDirFileFAT32(0).delDir(I).delRecDir(J).startCluNum)
                            ParseClusterFAT32(myStartSector, myClusterSectorNumber, True)
                            myPathType.tProg = myPathType.tProg + drvFul.PartDirFileFAT32(0).lostDir(drvFul.PartDirFileFAT32(0).nLostDir - 1).nLostRecDir + drvFul.PartDirFileFAT32(0).delDir(drvFul.PartDirFileFAT32(0).nDelDir - 1).nDelRecDir
                        End If
                    End If
                    myPathType.pProg = myPathType.pProg + 1
                    If myPathType.pProg Mod 10 = 0 Then
                        Application.DoEvents()
                        frmProgress.DisplayProgressBar(lanScanDisk(0), Format(myPathType.pProg / myPathType.tProg * 100, "0.00") & "%", True)
                    End If
                Next
                I = I + 1
            Loop Until I = drvFul.PartDirFileFAT32(0).nLostDir
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<ScanFAT32PartialPartition>:" & ex.ToString & vbNewLine
        End Try
    End Sub
    ''' <summary>
    ''' Reads one folder of the current partition: its first cluster at startSector, then the
    ''' clusters of its chain at nextClusterSectors (GetNextClusterSectorNumber; Nothing for a
    ''' one-cluster folder) up to the first that is not a directory page, since a deleted folder's
    ''' chain is free in the table. Appends one lost and one deleted group for it, so the caller
    ''' finds them last: parCluNum is the folder's cluster, ROOT_RECORD_NUM_FAT32 for the root.
    ''' bWithDeleted False leaves the deleted entries out.
    ''' </summary>
    Public Sub ParseClusterFAT32(ByVal startSector As Long, ByVal nextClusterSectors() As Long, ByVal bWithDeleted As Boolean)
        Dim cluBytes, nClu As Integer
        Dim cluBuf() As Byte
        Dim dirBuf() As Byte = Nothing
        Dim mySector, myCluNum, myParCluNum As Long
        Dim myCluLink As New CluLinkFAT32
        Try
            cluBytes = drvFul.DBR(pPartFul - 1).sectorsPerCluster * drvFul.bytesPerSector
            ReDim cluBuf(cluBytes - 1)
            nClu = 0
            Do
                If nClu = 0 Then mySector = startSector Else mySector = nextClusterSectors(nClu - 1)
                If Not FxSetFilePointer(hDisk, mySector * drvFul.bytesPerSector, FILE_BEGIN) Then
                    ErrInfo = ErrInfo & "modFAT32<ParseClusterFAT32>: Some errors have been occured while setting file pointer" & vbNewLine
                    Exit Do
                End If
                If ReadFile(hDisk, cluBuf, cluBytes, 0, 0) = 0 Then
                    ErrInfo = ErrInfo & "modFAT32<ParseClusterFAT32>: Some errors have been occured while reading sector data" & vbNewLine
                    Exit Do
                End If
                If nClu > 0 AndAlso CheckFolderFileRecordFAT32(cluBuf, mySector, 0) <> CluPageTypeFAT32.LinkPage Then Exit Do
                nClu += 1
                ReDim Preserve dirBuf(nClu * cluBytes - 1)
                Array.Copy(cluBuf, 0, dirBuf, (nClu - 1) * cluBytes, cluBytes)
            Loop While nextClusterSectors IsNot Nothing AndAlso nClu <= nextClusterSectors.Length
            ' The records of all clusters are decoded as one listing, so a record split across a
            ' cluster boundary is read whole.
            If nClu > 0 Then GetClusterRecordsFAT32(dirBuf, 0, nClu * cluBytes \ 32, bWithDeleted, myCluLink)
            myCluNum = (startSector - drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32) \ drvFul.DBR(pPartFul - 1).sectorsPerCluster + drvFul.DBR(pPartFul - 1).clusterNumRootFolderFAT32
            If startSector = drvFul.TABLE(pPartFul - 1).sectorNumRootFolderFAT32 Then myParCluNum = ROOT_RECORD_NUM_FAT32 Else myParCluNum = myCluNum
            AddFolderFileGroupFAT32(pPartFul, myParCluNum, myCluNum, myCluLink, True)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<ParseClusterFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Sub
    Private Function GetFileNameLongFAT32(ByRef Data() As Byte, ByVal pos As Integer, ByVal lenLongfNameRec As Integer) As String
        Dim I As Integer, j As Integer, m As Integer
        GetFileNameLongFAT32 = ""
        Try
            Dim s() As Byte = {}
            j = 1
            For I = 0 To lenLongfNameRec - 1
                m = 1
                Do
                    ' j is always odd, so this grows the buffer in 10-byte steps: j = 1 gives 10
                    ' bytes and j = 11 gives 20, before s(j) is written.
                    If (j - 1) Mod 10 = 0 Then ReDim Preserve s(j + 8) 'Du ra 9 ky tu
                    ' Long-name entries are stored last part first. The read offset stays on the
                    ' last entry of the block while pos steps back 32 each pass, so characters are
                    ' gathered from the nearest-to-short entry outward.
                    s(j - 1) = Data(pos + m + 32 * (lenLongfNameRec - 1))
                    s(j) = Data(pos + (m + 1) + 32 * (lenLongfNameRec - 1))
                    m = m + 2
                    j = j + 2
                    ' Name characters sit at offsets 1-10, 14-25 and 28-31. Offset 11 jumps to 14
                    ' past attribute, type and checksum, and offset 26 jumps to 28 past the
                    ' cluster field.
                    If m = 11 Then
                        m = m + 3
                    ElseIf m = 26 Then
                        m = m + 2
                    End If
                Loop Until (Data(pos + m + 32 * (lenLongfNameRec - 1)) = 0 And Data(pos + (m + 1) + 32 * (lenLongfNameRec - 1)) = 0) Or m = 32 'Ket thuc ten long
                pos = pos - 32
            Next
            ' Only characters whose first byte is zero are tested. Their second byte must fall in
            ' 33-168 or 224-240, otherwise the whole name is dropped.
            For I = 0 To (j - 3) \ 2
                If s(I * 2) = 0 Then
                    If Not ((s(I * 2 + 1) >= 33 And s(I * 2 + 1) <= 168) Or (s(I * 2 + 1) >= 224 And s(I * 2 + 1) <= 240)) Then
                        'Giua day co chu ky khong phai chu thuong hoac chu HOA
                        GetFileNameLongFAT32 = ""
                        Return ""
                    End If
                End If
            Next
            ' j - 1 bytes were written. For "AB", j ends at 5 and s keeps 4 bytes, one UTF-16 code
            ' unit per character.
            ReDim Preserve s(j - 2)
            GetFileNameLongFAT32 = System.Text.UnicodeEncoding.Unicode.GetString(s)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileNameLongFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    Private Function GetFileNameShortFAT32(ByRef a() As Byte, ByVal posRecord As Integer, ByVal posInRecord As Integer) As String
        GetFileNameShortFAT32 = ""
        Try
            ' A deleted entry's first byte is &HE5, so it is shown as "_" and skipped.
            If a(posRecord + posInRecord) = &HE5 Then
                posInRecord = posInRecord + 1
                GetFileNameShortFAT32 = "_"
            End If
            Do
                If a(posRecord + posInRecord) > 127 And posInRecord < 7 And Not System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).IsSingleByte Then
                    ' A byte above 127 is taken with the next byte as one double-byte character
                    ' where the code page has them (Chr takes none on a single-byte one); the
                    ' name's last byte has no next byte in the name and is taken alone.
                    GetFileNameShortFAT32 = GetFileNameShortFAT32 & Chr(256 * a(posRecord + posInRecord) + a(posRecord + posInRecord + 1))
                    posInRecord = posInRecord + 2
                ElseIf a(posRecord + posInRecord) <> &H20 Then
                    If Not ((a(posRecord + posInRecord) >= 33 And a(posRecord + posInRecord) <= 168) Or (a(posRecord + posInRecord) >= 224 And a(posRecord + posInRecord) <= 240)) Then
                        'Giua day co chu ky khong phai chu thuong hoac chu HOA
                        GetFileNameShortFAT32 = ""
                        Return ""
                    End If
                    GetFileNameShortFAT32 = GetFileNameShortFAT32 & Chr(a(posRecord + posInRecord))
                    posInRecord = posInRecord + 1
                Else
                    ' A space ends the name part.
                    posInRecord = &H8
                End If
            Loop Until posInRecord = &H8 'Ket thuc phan tho
            posInRecord = &HC
            ' Offset 12 is the case byte. 8 or 24 means the base name is stored upper case but
            ' shown lower case.
            Select Case a(posRecord + posInRecord)
                Case 8, 24 : GetFileNameShortFAT32 = GetFileNameShortFAT32.ToLower
            End Select
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileNameShortFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    Private Function GetFileNameExtensionFAT32(ByRef a() As Byte, ByVal posRecord As Integer, ByVal posInRecord As Integer) As String
        Try
            GetFileNameExtensionFAT32 = ""
            Do
                ' As in the name, the extension's last byte is taken alone.
                If a(posRecord + posInRecord) > 127 And posInRecord < 10 And Not System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).IsSingleByte Then
                    GetFileNameExtensionFAT32 = GetFileNameExtensionFAT32 & Chr(256 * a(posRecord + posInRecord) + a(posRecord + posInRecord + 1))
                    posInRecord = posInRecord + 2
                ElseIf a(posRecord + posInRecord) <> &H20 Then
                    If Not ((a(posRecord + posInRecord) >= 33 And a(posRecord + posInRecord) <= 168) Or (a(posRecord + posInRecord) >= 224 And a(posRecord + posInRecord) <= 240)) Then
                        'Giua day co chu ky khong phai chu thuong hoac chu HOA
                        GetFileNameExtensionFAT32 = ""
                        Return ""
                    End If
                    GetFileNameExtensionFAT32 = GetFileNameExtensionFAT32 & Chr(a(posRecord + posInRecord))
                    posInRecord = posInRecord + 1
                Else
                    posInRecord = &HB
                End If
            Loop Until posInRecord = &HB 'Ket thuc phan tho
            posInRecord = &HC
            Select Case a(posRecord + posInRecord)
                ' 16 or 24 in the case byte means the extension is shown lower case.
                Case 16, 24 : GetFileNameExtensionFAT32 = GetFileNameExtensionFAT32.ToLower
            End Select
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileNameExtensionFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    Private Function GetFileCreatedTimeFAT32(ByRef a() As Byte, ByVal posRecord As Integer, ByVal posInRecord As Integer) As String
        Dim i As Integer, d As Integer, m As Integer, h As Integer, n As Integer, s As Integer, y As Integer
        GetFileCreatedTimeFAT32 = "N/A"
        Try
            ' Offset 13 holds creation time in 10 ms units. Offsets 14-15 hold the time and 16-17
            ' the date.
            n = a(posRecord + posInRecord) * 10 'nMsCreatedTimeFAT32
            posInRecord = posInRecord + 1
            s = (a(posRecord + posInRecord) And &H1F) * 2 'nStCreatedTimeFAT32*2 S l n v  ( 0-29 ) 
            i = (a(posRecord + posInRecord) And &HE0)
            posInRecord = posInRecord + 1
            ' Worked example: time bytes &H6B &H5A give seconds (&H6B And &H1F)*2 = 22, minutes
            ' &H60\32 + (&H5A And 7)*8 = 19 and hours &H58\8 = 11, so 11:19:22.
            i = (a(posRecord + posInRecord) And &H7) * 8 + i \ 32
            h = (a(posRecord + posInRecord) And &HF8) \ 8
            posInRecord = posInRecord + 1
            d = (a(posRecord + posInRecord) And &H1F)
            m = (a(posRecord + posInRecord) And &HE0)
            posInRecord = posInRecord + 1
            ' The month's fourth bit is bit 0 of the high date byte. Date bytes &H21 &H4F give day
            ' 1, month 1 + 8 = 9 and year &H4E\2 + 1980 = 2019.
            m = (a(posRecord + posInRecord) And &H1) * 8 + m \ 32
            y = (a(posRecord + posInRecord) And &HFE) \ 2 + 1980
            GetFileCreatedTimeFAT32 = y & "-" & m & "-" & d & " " & h & ":" & i & ":" & s
            ' IsDate rejects impossible fields such as month 0 or 13, day 0, or an hour from 24 to
            ' 31, so garbage bytes come back as "N/A".
            If IsDate(GetFileCreatedTimeFAT32) = False Then
                GetFileCreatedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            If DateDiff("d", "1980-01-01", GetFileCreatedTimeFAT32, vbSunday, vbFirstJan1) >= 0 And DateDiff("d", GetFileCreatedTimeFAT32, "2054-12-31", vbSunday, vbFirstJan1) <= 0 Then
                GetFileCreatedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            GetFileCreatedTimeFAT32 = Format(CDate(GetFileCreatedTimeFAT32), "yyyy/MM/dd HH:mm:ss")
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileCreatedTimeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    Private Function GetFileVisitedTimeFAT32(ByRef a() As Byte, ByVal posRecord As Integer, ByVal posInRecord As Integer) As String
        Dim d As Integer, m As Integer, y As Integer
        GetFileVisitedTimeFAT32 = "N/A"
        Try
            ' Access stamp is date only, so the formatted time is always 00:00:00.
            d = (a(posRecord + posInRecord) And &H1F)
            m = (a(posRecord + posInRecord) And &HE0)
            posInRecord = posInRecord + 1
            m = (a(posRecord + posInRecord) And &H1) * 8 + m \ 32
            y = (a(posRecord + posInRecord) And &HFE) \ 2 + 1980
            GetFileVisitedTimeFAT32 = y & "-" & m & "-" & d
            If IsDate(GetFileVisitedTimeFAT32) = False Then
                GetFileVisitedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            If DateDiff("d", "1980-01-01", GetFileVisitedTimeFAT32, vbSunday, vbFirstJan1) >= 0 And DateDiff("d", GetFileVisitedTimeFAT32, "2054-12-31", vbSunday, vbFirstJan1) <= 0 Then
                GetFileVisitedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            GetFileVisitedTimeFAT32 = Format(CDate(GetFileVisitedTimeFAT32), "yyyy/MM/dd HH:mm:ss")
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileVisitedTimeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    Private Function GetFileModifiedTimeFAT32(ByRef a() As Byte, ByVal posRecord As Integer, ByVal posInRecord As Integer) As String
        Dim i As Integer, d As Integer, m As Integer, h As Integer, s As Integer, y As Integer
        GetFileModifiedTimeFAT32 = "N/A"
        Try
            ' The modified stamp has no 10 ms byte: time at offsets 22-23 and date at 24-25.
            s = (a(posRecord + posInRecord) And &H1F) * 2 'nStCreatedTimeFAT32*2 S l n v  ( 0-29 ) 
            i = (a(posRecord + posInRecord) And &HE0)
            posInRecord = posInRecord + 1
            i = (a(posRecord + posInRecord) And &H7) * 8 + i \ 32
            h = (a(posRecord + posInRecord) And &HF8) \ 8
            posInRecord = posInRecord + 1
            d = (a(posRecord + posInRecord) And &H1F)
            m = (a(posRecord + posInRecord) And &HE0)
            posInRecord = posInRecord + 1
            m = (a(posRecord + posInRecord) And &H1) * 8 + m \ 32
            y = (a(posRecord + posInRecord) And &HFE) \ 2 + 1980
            GetFileModifiedTimeFAT32 = y & "-" & m & "-" & d & " " & h & ":" & i & ":" & s
            If IsDate(GetFileModifiedTimeFAT32) = False Then
                GetFileModifiedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            If DateDiff("d", "1980-01-01", GetFileModifiedTimeFAT32, vbSunday, vbFirstJan1) >= 0 And DateDiff("d", GetFileModifiedTimeFAT32, "2054-12-31", vbSunday, vbFirstJan1) <= 0 Then
                GetFileModifiedTimeFAT32 = "N/A"
                Return "N/A"
            End If
            GetFileModifiedTimeFAT32 = Format(CDate(GetFileModifiedTimeFAT32), "yyyy/MM/dd HH:mm:ss")
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<GetFileModifiedTimeFAT32>: " & ex.ToString & vbNewLine
        End Try
    End Function
    ''' <summary>
    ''' i is the record index in the block. All three stamps must decode for the record to count as
    ''' valid.
    ''' </summary>
    Private Function IsValidDateTimeFAT32(ByRef a() As Byte, ByVal pos As Integer, ByVal i As Integer) As Boolean
        Try
            Dim posInRecord As Integer = &HD
            If GetFileCreatedTimeFAT32(a, pos + i * 32, posInRecord) = "N/A" Then
                Return False
            End If
            posInRecord = &H12
            If GetFileVisitedTimeFAT32(a, pos + i * 32, posInRecord) = "N/A" Then
                Return False
            End If
            posInRecord = &H16
            If GetFileModifiedTimeFAT32(a, pos + i * 32, posInRecord) = "N/A" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            ErrInfo = ErrInfo & "modFAT32<IsValidDateTimeFAT32>: " & ex.ToString & vbNewLine
            Return False
        End Try
    End Function
End Module
