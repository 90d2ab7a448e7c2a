' Builds the recovered-file tree for FAT32 and declares the record types and constants that FAT32
' recovery code uses. CreateNodeFAT32 turns a file's long-name extension into a category label,
' then passes the module-level myFileType to CreateNode. CreateNode files each record into that
' tree under a category node and an extension node, creating either level the first time it is
' needed. It also keeps the tree's folder, file and leaf-key counters up to date. Most of the
' structures below pair an array with a count field, and the count must be kept equal to the array
' length.
Partial Module modFAT32
    Private Sub CreateNodeFAT32(ByRef recFile As REC_FILE_FAT32, ByVal imgIndex As ImageIndex, ByVal pPart As Integer)
        Dim extName As String
        Dim RtText As String

        Dim fileExtensionLocation As Integer
        ' InStrRev returns 0 when there is no dot, so the If below treats any nonzero position as
        ' true. The last dot wins, so "a.tar.ZIP" yields "ZIP".
        fileExtensionLocation = InStrRev(recFile.fNameLong, ".")
        extName = ""
        If fileExtensionLocation Then
            ' Uppercasing makes the match case-insensitive, so "photo.jpg" and "PHOTO.JPG" both
            ' give "JPG". A name that ends in a dot yields an empty string here and falls into the
            ' Case "" branch.
            extName = Mid(recFile.fNameLong, fileExtensionLocation + 1).ToUpper()
        End If

        '---- 文档 ----
        Select Case extName
            ' Select Case stops at the first list that matches. "EPS" is listed both here and
            ' among the picture types, so an EPS file always lands in this document category.
            Case "3DA", "3TF", "3WS", "BAS", "C", "CAL", "CLS", "CPP", "CTL", "DAT", "DOC", "DOCX", "DOT", "EPS", "FMT", "FRM", "FRX", "H", "JOB", "KEY", "LOG", "PDF", "PLIST", "POTX", "PPT", "PPTX", "PUB", "RESX", "RTF", "SCC", "SIG", "SLN", "SUO", "TXT", "VBP", "VBW", "WK4", "WPD", "XLS", "XLSX"
                RtText = lanFAT32(3)
                '---- 音频 ----
            Case "AAC", "AM", "M4A", "MID", "MIDI", "MP3", "RAM", "WAV", "WMA"
                RtText = lanFAT32(4)
                '---- 数据库 ----
            Case "BTR", "CAP", "DB", "DBF", "EDB", "LDF", "MDB", "MDF", "RLL"
                RtText = lanFAT32(5)
                '---- 邮件 ----
            Case "DBX", "MSG", "WAB"
                RtText = lanFAT32(6)
                '---- 图片 ----
            Case "ANI", "ART", "BMP", "CGM", "CUR", "DCF", "EMF", "EPS", "GIF", "ICO", "IMG", "INX", "JP2", "JPEG", "JPG", "MB", "MSP", "OBJ", "PCX", "PNG", "PSD", "SCR", "SHP", "SRF", "STP", "SVG", "TGA", "TIF", "TIFF", "WMF", "WPG"
                RtText = lanFAT32(7)
                '---- 网页 ----
            Case "ASPX", "ELM", "HTM", "HTML", "IQY", "JSP", "MHT", "PHP", "RDB", "XML"
                RtText = lanFAT32(8)
                '---- 视频 ----
            Case "3GP", "AVI", "CPI", "DRV-MS", "F4V", "FLV", "M4V", "MOD", "MOV", "MP4", "MPEG", "MPG", "RM", "RMVB", "SCM", "SWF", "WMV", "WTV"
                RtText = lanFAT32(9)
            ' Archive extensions use label index 12, because indexes 10 and 11 are taken by the
            ' no-extension and fallback branches below.
            Case "7Z", "CAB", "MSI", "PKG", "RAR", "SFX", "ZIP"
                RtText = lanFAT32(12)

            Case ""
                RtText = lanFAT32(10)
                ' A file with no extension gets the category label as its extension folder text
                ' too, so it sits in a named folder rather than one with empty text.
                extName = lanFAT32(10)
            Case Else
                ' An unlisted extension keeps its own text as the folder name. For example,
                ' "data.XYZ" goes under the fallback category in a folder named "XYZ".
                RtText = lanFAT32(11)
        End Select

        ' The ToUpper call leaves the text unchanged, since extName is already uppercase or is a
        ' label. myFileType is passed ByRef, so the counters and node arrays that CreateNode
        ' changes belong to the module-level tree.
        CreateNode(recFile, imgIndex, pPart, myFileType, RtText, extName.ToUpper())
    End Sub

    ''' <summary>
    ''' Places one file on a three-level path: a category node keyed by RtText, then an extension
    ''' node keyed "LF" plus NdText, then a leaf keyed by the running counter nRecKey. All changes
    ''' are made through mFT, which refers to the caller's variable.
    ''' </summary>
    Private Sub CreateNode(ByVal recFile As REC_FILE_FAT32, ByVal imgIndex As ImageIndex, ByVal pPart As Integer, ByRef mFT As FileType, ByVal RtText As String, ByVal NdText As String)
        Dim SecNo As Integer
        Dim NodeNo As Integer
        'Make a new node for the file
        Dim newNode As dynNode
        Dim bFound As Boolean

        Try

            '---- 查找是否有同框架结构的节点 ----
            bFound = False
            '---- 查找该类型文件节点 ----
            For SecNo = 0 To mFT.nSecNd - 1
                ' This is a linear search by key. On a hit, Exit For leaves SecNo at the matching
                ' index, and the code below relies on that.
                If mFT.SecNd(SecNo).SecRt.key = RtText Then
                    bFound = True
                    Exit For
                End If
            Next
            '---- 未找到，新建一个文件类型节点 ----
            If bFound = False Then
                ' The count and the array grow together by one, which keeps nSecNd equal to the
                ' array length. SecNo is then pointed at the new slot explicitly.
                mFT.nSecNd = mFT.nSecNd + 1
                ReDim Preserve mFT.SecNd(mFT.nSecNd - 1)
                '---- 文件分类节点 ----
                mFT.SecNd(mFT.nSecNd - 1).SecRt = mFT.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, RtText, RtText)
                mFT.SecNd(mFT.nSecNd - 1).SecRt.dirMark = True
                mFT.SecNd(mFT.nSecNd - 1).SecRt.chkBoxChecked = True
                mFT.SecNd(mFT.nSecNd - 1).SecRt.imgIndex = ImageIndex.ClosedFolder
                ' tFolderNum counts every category node and extension node created, not files.
                mFT.tFolderNum = mFT.tFolderNum + 1
                SecNo = mFT.nSecNd - 1
            End If

            '---- 查找目录节点 ----
            bFound = False
            For NodeNo = 0 To mFT.SecNd(SecNo).nNd - 1
                ' Extension nodes are searched only within the chosen category, so the same
                ' extension text can appear under two categories.
                If mFT.SecNd(SecNo).Nd(NodeNo).key = "LF" & NdText Then
                    bFound = True
                    Exit For
                End If
            Next
            '---- 未找到，则新建一个目录节点 ----
            If bFound = False Then
                mFT.SecNd(SecNo).nNd = mFT.SecNd(SecNo).nNd + 1
                ReDim Preserve mFT.SecNd(SecNo).Nd(mFT.SecNd(SecNo).nNd - 1)
                '---- 文件目录节点 ----
                mFT.SecNd(SecNo).Nd(mFT.SecNd(SecNo).nNd - 1) = mFT.SecNd(SecNo).SecRt.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF" & NdText, NdText)
                mFT.SecNd(SecNo).Nd(mFT.SecNd(SecNo).nNd - 1).dirMark = True
                mFT.SecNd(SecNo).Nd(mFT.SecNd(SecNo).nNd - 1).chkBoxChecked = True
                mFT.SecNd(SecNo).Nd(mFT.SecNd(SecNo).nNd - 1).imgIndex = ImageIndex.ClosedFolder
                mFT.tFolderNum = mFT.tFolderNum + 1
                NodeNo = mFT.SecNd(SecNo).nNd - 1
            End If

            ' Lost files get a leaf key prefixed "LF", and all others get "DF". The numeric part
            ' comes from nRecKey, which goes up by one after every file, so no two leaves share a
            ' key. Extension nodes also use the "LF" prefix, but they live one level higher.
            If imgIndex = ImageIndex.LostFile Then
                newNode = mFT.SecNd(SecNo).Nd(NodeNo).nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF" & mFT.nRecKey, recFile.fNameLong)
            Else
                newNode = mFT.SecNd(SecNo).Nd(NodeNo).nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF" & mFT.nRecKey, recFile.fNameLong)
            End If
            newNode.dirMark = False
            newNode.chkBoxChecked = True
            ' The leaf copies the record's size, modified time, start and parent cluster numbers
            ' and the partition index, so that later code can work from the node alone.
            newNode.fileSize = recFile.fSize
            newNode.mTime = recFile.fModifiedTime
            newNode.startCluNumFAT32 = recFile.startCluNum
            newNode.parCluNumFAT32 = recFile.parCluNum
            newNode.pPart = pPart
            newNode.imgIndex = imgIndex
            ' The file counter and the key counter advance only after the leaf is fully set. If an
            ' exception occurs earlier, they stay unchanged for this file, but any category or
            ' extension nodes already added remain.
            mFT.tFileNum = mFT.tFileNum + 1
            mFT.nRecKey = mFT.nRecKey + 1
        Catch ex As Exception
            ' Errors are appended to ErrInfo and not rethrown, so the caller carries on as if the
            ' file had been added.
            ErrInfo = ErrInfo & "modFAT32<CreateNode>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' The two arrays are parallel: startClusterNumber(i) goes with bUsed(i), and number is their
    ''' shared count.
    ''' </summary>
    Public Structure FileHeadLocationFAT32
        Public number As Integer
        Public startClusterNumber() As Long
        Public bUsed() As Boolean

        ''' <summary>
        ''' Both arrays are set to Nothing, so they must be ReDim'd before any element is written,
        ''' and number restarts at 0.
        ''' </summary>
        Public Sub Initialize()
            number = 0
            startClusterNumber = Nothing
            bUsed = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' headCluLink(i) and lenCluLink(i) describe the same chain entry, and numCluLink counts the
    ''' entries.
    ''' </summary>
    Public Structure TableCluLinkFAT32
        Public headCluLink() As Long
        Public lenCluLink() As Integer
        Public numCluLink As Integer

        Public Sub Initialize()
            numCluLink = 0
            headCluLink = Nothing
            lenCluLink = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' UnKnown is a third result beside yes and no, for when the end of a file cannot be decided.
    ''' </summary>
    Public Enum CheckFileEndFAT32 As Integer
        NotFileEnd = 0
        FileEnd = 1
        UnKnown = 2
    End Enum

    Public Structure CluBottomFAT32
        Public lenRec As Integer
        Public lenHead As Integer
        Public fNameLong As String
        Public chkSum As Integer
        Public createdTime As String
        Public lastRecordType As CluLastRecTypeFAT32
    End Structure

    Public Enum CluFirstRecTypeFAT32 As Integer
        CluFirstRecInvalid = 0
        CluFirstRecFull = 1
        CluFirstRecOnlyShort = 2
        CluFirstRecSpan = 3
        CluFirstRecDelSpan = 4
    End Enum

    Public Enum CluFixStatusFAT32 As Integer
        unFix = 0
        Fixed = 1
    End Enum

    ''' <summary>
    ''' cluTop and cluBottom hold the record fragments read at the start and end of the cluster,
    ''' using the same types as CluLinkFAT32 so the two can be compared.
    ''' </summary>
    Public Structure CluHeadFAT32
        Public startCluNum As Long
        Public parCluNum As Long
        Public bNoLinkPage As Boolean
        Public bParCluUsed As Boolean
        Public sectorsNum As Long
        Public fSectorsNumSerial As String
        Public cluTop As CluTopFAT32
        Public cluBottom As CluBottomFAT32
        Public bottomFileNameLeft As String
    End Structure

    Public Enum CluLastRecTypeFAT32 As Integer
        CluLastRecInvalid = 0
        CluLastRecFinished = 1
        CluLastRecOnlyLong = 2
        CluLastRecSpan = 3
        CluLastRecFull = 4
        CluLastRecDel = 5
    End Enum

    ''' <summary>
    ''' Each of the four record arrays has its own n count, which must be raised together with a
    ''' ReDim of that array.
    ''' </summary>
    Public Structure CluLinkFAT32
        Public linkFixStatus As CluFixStatusFAT32
        Public firstCluRecType As CluTypeFAT32
        Public sectorsNum As Long
        Public fSectorsNumSerial As String
        Public cluTop As CluTopFAT32
        Public cluBottom As CluBottomFAT32
        Public nDelDir As Integer
        Public delDir() As REC_DIR_FAT32
        Public nLostDir As Integer
        Public lostDir() As REC_DIR_FAT32
        Public nDelFile As Integer
        Public delFile() As REC_FILE_FAT32
        Public nLostFile As Integer
        Public lostFile() As REC_FILE_FAT32
        Public bottomFileNameLeft As String
    End Structure

    Public Enum CluPageTypeFAT32 As Integer
        InvalidLinkPage = 0
        HeadPage = 1
        LinkPage = 2
    End Enum

    Public Structure CluTopFAT32
        Public lenLink As Integer
        Public fNameShort As String
        Public fNameExtension As String
        Public fNameLongLeft As String
        Public createdTime As String
        Public chkSum As Integer
        Public firstRecordType As CluFirstRecTypeFAT32
    End Structure

    Public Enum CluTypeFAT32 As Integer
        LostDir = 0
        DelDir = 1
        LostFile = 2
        DelFile = 3
    End Enum

    ''' <summary>
    ''' Deleted and lost directory groups share this layout: a parent cluster, a head start cluster
    ''' and count/array pairs for child directories and files.
    ''' </summary>
    Public Structure DEL_DIR_FAT32
        Public bcNdCreated As Boolean
        Public parCluNum As Long
        Public headStartCluNum As Long
        Public nDelRecDir As Integer
        Public delRecDir() As REC_DIR_FAT32
        Public nDelRecFile As Integer
        Public delRecFile() As REC_FILE_FAT32
    End Structure

    Public Enum FILEHEAD_ID_FAT32 As Integer
        HJPG = 0
        HPNG = 1
        HBMP = 2
        HGIF = 3
        HTIF = 4
        HART = 5
        HPCX = 6
        HWMF = 7
        HEMF = 8
        HCDR = 9
        HEML = 10
        HDBX = 11
        HPST = 12
        HDOC = 13
        HRTF = 14
        HWPD = 15
        HPSD = 16
        HPDF = 17
        HEPS = 18
        HDWG = 19
        HZIP = 20
        HRAR = 21
        HARJ = 22
        HGZ = 23
        HBZ2 = 24
        HWAV = 25
        HMID = 26
        HRAM = 27
        HAVI = 28
        HMOV = 29
        HFM = 30
        HRM = 31
        HMPG = 32
        HASF = 33
        HMDB = 34
        HSXW = 35
        HSXC = 36
        HSXM = 37
        HSXI = 38
        HSXD = 39
        HQDF = 40
        HQBB = 41
        HPWL = 42
        HSLY = 43
        HWK1 = 44
        HWK3 = 45
        HWK4 = 46
        H123 = 47
        HLWP = 48
        HELF = 49
        HEXE = 50
        HPDB = 51
        HBAS = 52
        HFRX = 53
        HFRM = 54
        HVBP = 55
        HSWF = 56
        HCLASS = 57
        H_ELSE = -1
    End Enum

    Public Structure LOST_DIR_FAT32
        Public bcNdCreated As Boolean
        Public parCluNum As Long
        Public headStartCluNum As Long
        Public nLostRecDir As Integer
        Public lostRecDir() As REC_DIR_FAT32
        Public nLostRecFile As Integer
        Public lostRecFile() As REC_FILE_FAT32
    End Structure

    Public Enum PARENT_TYPE_FAT32 As Integer
        Lost = 0
        Deleted = 1
    End Enum

    Public Structure REC_DIR_FAT32
        Public startCluNum As Long
        Public fNameShort As String
        Public fNameExtension As String
        Public fNameLong As String
        Public fVisitedTime As String
        Public fCreatedTime As String
        Public fModifiedTime As String
        Public parCluNum As Long
        Public cNdMy As dynNode
    End Structure

    ''' <summary>
    ''' Holds four count/array pairs for the scan results: head clusters, link clusters, and
    ''' scattered deleted and lost directories.
    ''' </summary>
    Public Structure REC_DIR_FILE_FAT32
        Public nCluHeadFAT32 As Integer
        Public clusHeadFAT32() As CluHeadFAT32
        Public nCluLinkFAT32 As Integer
        Public clusLinkFAT32() As CluLinkFAT32
        Public nScaRecDelDirFAT32 As Integer
        Public scaRecDelDirFAT32() As REC_DIR_SCA_FAT32
        Public nScaRecLostDirFAT32 As Integer
        Public scaRecLostDirFAT32() As REC_DIR_SCA_FAT32
    End Structure

    Public Structure REC_DIR_SCA_FAT32
        Public startCluNum As Long
        Public cNdMy As dynNode
    End Structure

    ''' <summary>
    ''' matchedStartCluNum is sized by matchedNum, and cluFixStatus records whether this record's
    ''' cluster chain has been fixed.
    ''' </summary>
    Public Structure REC_FILE_FAT32
        Public startCluNum As Long
        Public fNameLong As String
        Public fNameShort As String
        Public fNameExtension As String
        Public fVisitedTime As String
        Public fCreatedTime As String
        Public fModifiedTime As String
        Public parCluNum As Long
        Public fSize As Long
        Public cluFixStatus As CluFixStatusFAT32
        Public matchedNum As Integer
        Public matchedStartCluNum() As Long
    End Structure

    Public Enum SCATTER_NUM As Integer
        PartialScatter = 0
        FullScatter = 1
    End Enum

    ''' <summary>
    ''' These are the widths of a FAT 8.3 short directory entry: 8 name characters, 3 extension
    ''' characters and 1 attribute byte.
    ''' </summary>
    Public Enum SHORT_DIRECTORY_FAT32 As Integer
        MAIN_FILE_NAME_LENGTH = 8
        FILE_EXTENSION_NAME_LENGTH = 3
        FILE_ATTRIBUTE = 1
    End Enum

    ''' <summary>
    ''' These are FAT32 table entry values. FAT32 uses only the low 28 bits of each entry, so the
    ''' largest value here, 268435455, is 2^28 − 1 with all 28 bits set.
    ''' </summary>
    Public Enum SIGN_FAT32 As Integer
        NOT_USED_CLUSTER = 0
        USED_CLUSTER_HEAD = 2
        USED_CLUSTER_END = 268435454
        RESERVED_CLUSTER_HEAD = 268435440
        RESERVED_CLUSTER_END = 268435446
        BAD_CLUSTER = 268435447
        STOP_CLUSTER_HEAD = 268435448
        STOP_CLUSTER_END = 268435455
    End Enum

End Module
