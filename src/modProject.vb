' Holds the shared state for two recovery views (one organized by path, one by file type), along
' with helpers for scans, copies, file matching, system details, mail, downloads and one label
' layout. InitScan is the entry point for a new scan. It resets drive-wide counters, then
' InitOther clears both view structures, then InitFrmMain builds one root per view, both in the
' dynNode model and in frmMain's two tree views. Routines that update a view pick myPathType or
' myFileType through a bPathType flag. Most routines append exceptions to ErrInfo instead of
' rethrowing, so a failure part-way leaves earlier assignments in place.
Imports System
Imports System.Windows.Forms
Imports System.Management
Imports System.Globalization
Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Module modProject

    ''' <summary>
    ''' State for the path-organized view: its root in both the dynNode model and the WinForms tree,
    ''' running totals of files, folders and checked items, copy progress counters and flags for
    ''' clicks in the tree and list. Initialize resets every field except mySortOrder and
    ''' ClickColumn, so the list's sort choice is kept across InitOther.
    ''' </summary>
    Public Structure PathType
        Dim RtNd As dynNode                         'Path类型树形菜单的根结点
        Dim tvRt As TreeNode                        'Path类型树形菜单的根结点
        Dim nRecKey As Integer                      '根据文件标识恢复的标记
        Dim tFileSize As Long                       'Path类型根结点总文件大小
        Dim tFolderNum As Integer                   'Path类型根结点总文件夹数
        Dim tFileNum As Integer                     'Path类型根结点总文件数

        Dim tSubFileSize As Long                    'Path类型根结点子孙辈总文件大小
        Dim tSubFileNum As Integer                  'Path类型根结点子孙辈总文件数
        Dim tSubFolderNum As Integer                'Path类型根结点子孙辈总文件夹数
        Dim tSubCheckedNum As Integer               'Path类型根结点子孙辈已复选的总文件(夹)数

        Dim tCopyFileSize As Long                   'Path类型根结点已复选文件的总大小
        Dim tCopyFileNum As Integer                 'Path类型根结点已复选文件的总数
        Dim tCopyFolderNum As Integer               'Path类型根结点已复选文件夹的总数
        Dim accCopyFileSize As Long                 'Path类型根结点已复制的文件的大小总和

        Dim tSearchNode As Integer                  'Path类型复选的节点数
        Dim pSearchNode As Integer                  'Path类型复选节点时要恢复文件的指针
        Dim SearchNode() As dynNode                  'Path类型要恢复文件的结点数组

        Dim bBlockItemCheck As Boolean              'Path类型禁止复选树形菜单及其列表视图的(子)项
        Dim bBlockAppFirstRun As Boolean            'Path类型禁止打开后弹出的第一个窗口
        Dim bBlockDblDisplay As Boolean             'Path类型禁止双击树形菜单弹出文件夹打开窗口
        Dim pProg As Integer
        Dim tProg As Integer
        ''' <summary>
        ''' bytesPerProg is the number of bytes per progress unit and is set by InitCopy. tProg is the total
        ''' in those units, and pProg starts at 0.
        ''' </summary>
        Dim bytesPerProg As Integer
        Dim mySortOrder As SortOrder                'Path类型列表视图是否排序以及为何种排序方式
        Dim ClickColumn As ListViewColumnClick      'Path类型列表视图排序的比较值
        Dim strFile As String                       'Path类型在下方显示的一条文件信息
        Dim strFileSize As String                   'Path类型在下方显示的一条文件的大小
        Dim strInfo As String                       'Path类型在最下方显示的信息
        Dim cNdClicked As dynNode                   'Path类型鼠标点击的结点
        Dim bDblClickOnListView As Boolean          '标记双击的元素
        Dim bDblClickOnCheckBox As Boolean          '标记双击checkBox
        Dim bCheckBoxClickOnListView As Boolean     '标记鼠标点击checkBox时所处的视图状态
        Dim DblClickOnCheckBoxIndex As Integer      '标记双击checkBox的索引号

        ''' <summary>
        ''' Counters go back to zero and references to Nothing. SearchNode is dropped as a whole, so
        ''' tSearchNode and pSearchNode are only meaningful again once a new array is built.
        ''' </summary>
        Public Sub Initialize()
            RtNd = Nothing
            tvRt = Nothing
            nRecKey = 0
            tFileSize = 0
            tFolderNum = 0
            tFileNum = 0

            tSubFileSize = 0
            tSubFileNum = 0
            tSubFolderNum = 0
            tSubCheckedNum = 0

            tCopyFileSize = 0
            tCopyFileNum = 0
            tCopyFolderNum = 0
            accCopyFileSize = 0

            tSearchNode = 0
            pSearchNode = 0
            SearchNode = Nothing

            bBlockItemCheck = False
            bBlockAppFirstRun = False
            bBlockDblDisplay = False
            pProg = 0
            tProg = 0
            bytesPerProg = 0

            strFile = Nothing
            strFileSize = Nothing
            strInfo = Nothing

            cNdClicked = Nothing
            bDblClickOnListView = False
            bDblClickOnCheckBox = False
            bCheckBoxClickOnListView = False
            DblClickOnCheckBoxIndex = 0
        End Sub

    End Structure

    ''' <summary>
    ''' A second-level tree root held by FileType. SecRt and tvSecRt are its model and tree nodes,
    ''' and Nd holds its nNd model nodes.
    ''' </summary>
    Public Structure RootFileType
        Dim SecRt As dynNode                                    'File类型二级树形菜单的根结点
        Dim tvSecRt As TreeNode                                         'File类型二级树形菜单的根结点
        Dim nNd As Integer                                                          'File类型二级树形菜单的根结点的节点总数
        Dim Nd() As dynNode                                             'File类型二级树形菜单的根结点的节点

        Public Sub Initialize()
            SecRt = Nothing
            tvSecRt = Nothing
            nNd = 0
            Nd = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Carries the same fields as PathType for the file-type view, plus SecNd, an array of nSecNd
    ''' second-level roots that Initialize resets one by one before dropping.
    ''' </summary>
    Public Structure FileType
        Dim RtNd As dynNode                                             'File类型树形菜单的根结点
        Dim tvRt As TreeNode                                                    'File类型树形菜单的根结点
        Dim nRecKey As Integer                                              '根据文件标识恢复的标记
        Dim tFileSize As Long                                               'File类型Root文件总大小
        Dim tFolderNum As Integer                                   'File类型Root文件夹总数
        Dim tFileNum As Integer                                             'File类型Root文件总数

        Dim tSubFileSize As Long                                    'File类型Root文件子孙总大小
        Dim tSubFileNum As Integer                                  'File类型Root文件子孙总数
        Dim tSubFolderNum As Integer                        'File类型Root文件夹子孙总数
        Dim tSubCheckedNum As Integer                       'File类型已复选的Root子结点总数

        Dim tCopyFileSize As Long                   'File类型已复选文件的总大小
        Dim tCopyFileNum As Integer                 'File类型已复选文件的总数
        Dim tCopyFolderNum As Integer               'File类型已复选文件夹的总数
        Dim accCopyFileSize As Long                 'File类型已复制的文件的大小总和

        Dim tSearchNode As Integer                         'File类型复选的节点数
        Dim pSearchNode As Integer                         'File类型复选节点时要恢复文件的指针
        Dim SearchNode() As dynNode                         'File类型要恢复文件的结点数组

        Dim bBlockItemCheck As Boolean              'File类型禁止复选树形菜单及其列表视图的(子)项
        Dim bBlockAppFirstRun As Boolean            'File类型禁止打开后弹出的第一个窗口
        Dim bBlockDblDisplay As Boolean             'File类型禁止双击树形菜单弹出文件夹打开窗口
        Dim pProg As Integer
        Dim tProg As Integer
        Dim bytesPerProg As Integer
        Dim mySortOrder As SortOrder                               'File类型列表视图是否排序以及为何种排序方式
        Dim ClickColumn As ListViewColumnClick                      'File类型列表视图排序的比较值
        Dim strFile As String                                               'File类型文件路径
        Dim strFileSize As String                                       'File类型文件大小
        Dim strInfo As String                                           'File类型最下面一排显示的信息
        Dim cNdClicked As dynNode                                       'File类型鼠标点击的结点
        Dim bDblClickOnListView As Boolean                      '标记双击的元素
        Dim bDblClickOnCheckBox As Boolean                      '标记双击checkBox
        Dim bCheckBoxClickOnListView As Boolean     '标记鼠标点击checkBox时所处的视图状态
        Dim DblClickOnCheckBoxIndex As Integer      '标记双击checkBox的索引号
        Dim SecNd() As RootFileType                                                '二级树的根节点
        Dim nSecNd As Integer                                               '二级树的根节点总数

        Public Sub Initialize()
            RtNd = Nothing
            tvRt = Nothing
            nRecKey = 0
            tFileSize = 0
            tFolderNum = 0
            tFileNum = 0

            tSubFileSize = 0
            tSubFileNum = 0
            tSubFolderNum = 0
            tSubCheckedNum = 0

            tCopyFileSize = 0
            tCopyFileNum = 0
            tCopyFolderNum = 0
            accCopyFileSize = 0

            tSearchNode = 0
            pSearchNode = 0
            SearchNode = Nothing

            bBlockItemCheck = False
            bBlockAppFirstRun = False
            bBlockDblDisplay = False
            pProg = 0
            tProg = 0
            bytesPerProg = 0

            strFile = Nothing
            strFileSize = Nothing
            strInfo = Nothing

            cNdClicked = Nothing
            bDblClickOnListView = False
            bDblClickOnCheckBox = False
            bCheckBoxClickOnListView = False
            DblClickOnCheckBoxIndex = 0

            ' Each second-level root is reset before the array is released. The loop relies on
            ' nSecNd matching the filled entries of SecNd. nSecNd is zeroed last, so a second call
            ' runs the loop zero times.
            Dim r As Integer

            For r = 0 To nSecNd - 1
                SecNd(r).Initialize()
            Next
            SecNd = Nothing
            nSecNd = 0

        End Sub
    End Structure

    Public Enum ListViewSortKey
        lvwName
        lvwSize
        lvwCreateTime
    End Enum

    Public Enum ListViewColumnClick
        ClickName            'Sort by name
        ClickSize            'Sort by size
        ClickDate            'Sort by date
    End Enum

    ''' <summary>
    ''' Tells the progress display which task it is tracking. InitScan sets it to
    ''' NO_PROCESS_PROGRESS before a new scan.
    ''' </summary>
    Public Enum PROGRESS_TYPE
        NO_PROCESS_PROGRESS
        SCAN_SYSTEM_PROGRESS
        RECOVER_FILE_PROGRESS
        ENUMATE_LISTVIEW_PROGRESS
        SEARCH_FILE_PROGRESS
        RECOVER_LAST_SEARCH_PROGRESS
        UNZIP_PROGRESS
    End Enum

    Public progType As PROGRESS_TYPE                                'progress bar type
    Public bShowLog As Boolean
    Public ErrInfo As String                                            '记录捕捉到的错误
    Public LogInfo As String                                            '记录log信息
    ''' <summary>
    ''' InitOther and InitCopy clear this flag before work starts, so a stop request from an earlier
    ''' run does not abort the next one.
    ''' </summary>
    Public bExit As Boolean                                                '是否应将复制文件终止
    Public myFontName As String = "Arial"                       'defined default font of this software
    Public myFontSize As Single = 11                                    'defined default font size of this software
    Public BeginTm As DateTime                                      '启动检测的时间

    Public tvNdDisk() As TreeNode                                       '磁盘结点数组
    Public tvNdDiskNum As Integer                                       '磁盘结点总数
    Public tvRetNdDisk As TreeNode                                  '磁盘结点位于treeView中的结点
    '在启动硬盘检测时,所有disk的信息都保存在modDisk.drvFast(pointer(0 To nDisk-1))数组中
    '而某个特定的disk在treeview中的结点则用tvRetNdDisk(doDrvFast(p1Nd+p2Nd).iPos)来表示
    '并且doDrvFast(p1Nd+p2Nd).iPos可在硬盘检测时保存
    Public myPathType As PathType
    ''' <summary>
    ''' Together with myPathType, this is the one module-level instance of each view's state.
    ''' Because these are structures held in module fields, the routines here change them in place.
    ''' </summary>
    Public myFileType As FileType
    ''' <summary>
    ''' (?is) makes matching ignore case and lets the lazy group span any characters. The $ anchor
    ''' means only the final extension counts. Example: with searchMatchFile, "Report.DOCX" matches,
    ''' while "report.doc.bak" does not, because BAK is not in the list.
    ''' </summary>
    Public Const documentsPattern As String = "(?is)([\s\S]*?)\.(3DA|3TF|3WS|BAS|C|CAL|CLS|CPP|CTL|DOC|" + _
                                              "DOCX|DOT|EPS|FMT|FRM|FRX|H|JOB|KEY|LOG|PDF|PLIST|POTX|" + _
                                              "PPT|PPTX|PUB|RESX|RTF|SCC|SIG|SLN|SUO|TXT|VBP|VBW|WK4|" + _
                                              "WPD|XLS|XLSX)$"
    ''' <summary>
    ''' Each category pattern has the same form as documentsPattern and differs only in its
    ''' extension list. A name is tested against each one separately.
    ''' </summary>
    Public Const audiosPattern As String = "(?is)([\s\S]*?)\.(AAC|AM|M4A|MID|MP3|RAM|WAV|WMA)$"
    Public Const databasePattern As String = "(?is)([\s\S]*?)\.(BTR|CAP|DB|DBF|EDB|LDF|MDB|MDF|RLL)$"
    Public Const emailsPattern As String = "(?is)([\s\S]*?)\.(DBX|MSG|WAB)$"
    Public Const imagesPattern As String = "(?is)([\s\S]*?)\.(ANI|ART|BMP|CGM|CUR|EMF|GIF|ICO|IMG|INX|JP2|" + _
                                           "JPEG|JPG|MB|MSP|OBJ|PCX|PNG|PSD|SRF|STP|TGA|TIF|TIFF|WMF|WPG)$"
    Public Const internetPattern As String = "(?is)([\s\S]*?)\.(ASPX|ELM|HTM|HTML|IQY|JSP|MHT|PHP|RDB|XML)$"
    Public Const videosPattern As String = "(?is)([\s\S]*?)\.(3GP|AVI|CPI|DRV-MS|F4V|FLV|M4V|MOD|MOV|" + _
                                           "MP4|MPEG|MPG|RM|RMVB|SCM|SWF|WMV|WTV)$"

    ''' <summary>
    ''' Archive and installer extensions, matched the same way as the other category patterns.
    ''' </summary>
    Public Const zipPattern As String = "(?is)([\s\S]*?)\.(CAB|MSI|PKG|RAR|SFX|ZIP)$"
    Public bDeepScan As Boolean = False                                 '标记硬盘检测时是否深度检测,初试值为否
    Public copyFileFolder As String = ""                                '标记父结点的绝对路径(复制文件时的根目录)
    Public Const MAX_FOLDER_FILE_LENGTH As Integer = 258
    Public Const MAX_FOLDER_LENGTH As Integer = 246
    Public BitArchitecture As String                                '系统是32位还是64位
    Public CountryName As String                                    '客户端所在的国家/地区
    Public CipherString As String = "PDR"                                 '压缩/解压文件的加密口令
    Public OSofComputer As String                               '记录客户端平台信息
    ''' <summary>
    ''' The factor by which InitCopy grows bytesPerProg.
    ''' </summary>
    Public Const MOD_SKIP As Integer = 10

    ''' <summary>
    ''' Starts a scan of the drive chosen by pDrvFast, which is used here as a one-based index. A
    ''' value of 0 throws at the first drvFast access, and that exception is only added to ErrInfo,
    ''' so the views are left unbuilt.
    ''' </summary>
    Public Sub InitScan()
        Try
            progType = PROGRESS_TYPE.NO_PROCESS_PROGRESS
            drvFul.Initialize()
            tPartFul = 0
            pPartFul = 0
            ' drvFul.Initialize runs first, so the sector size has to be copied back from the
            ' selected drvFast entry afterwards.
            drvFul.bytesPerSector = drvFast(pDrvFast - 1).bytesPerSector
            InitOther()
            InitFrmMain()
        Catch ex As Exception
            ErrInfo += "modProject<InitScan>: " + ex.ToString() + vbCrLf
        End Try
    End Sub
    ''' <summary>
    ''' Clears the stop flag and every per-scan structure: the first numFileHeadLocationFAT32
    ''' entries of FileHeadLocationsFAT32, both view states and myRecycler. Any array entries past
    ''' that count are left as they were.
    ''' </summary>
    Private Sub InitOther()
        Try
            bExit = False
            Dim n As Integer
            For n = 0 To numFileHeadLocationFAT32 - 1
                FileHeadLocationsFAT32(n).Initialize()
            Next
            myPathType.Initialize()
            myFileType.Initialize()
            myRecycler.Initialize()
        Catch ex As Exception
            ErrInfo += "modProject<InitOther>: " + ex.ToString() + vbCrLf
        End Try
    End Sub
    ''' <summary>
    ''' Builds matching roots for both views, in the node model through CreateNewRoot and in
    ''' frmMain's tvPathRecover and tvFileRecover. All four roots use key "ROOT" and the same
    ''' caption. A pPartFast of -1 means the whole physical drive, and the caption shows the model
    ''' and capacity. Otherwise pPartFast is a one-based partition index, and the caption shows that
    ''' partition's volume, name, size and format.
    ''' </summary>
    Private Sub InitFrmMain()
        Try
            ' These placeholders keep tvRt from being Nothing before the branch. Both are then
            ' replaced by the nodes that Nodes.Add returns.
            myPathType.tvRt = New TreeNode
            myFileType.tvRt = New TreeNode
            If pPartFast <> -1 Then
                ' The drive number shown is pDrvFast - 1, so the first drive reads "Disk 0". The
                ' size is in GiB with format "##,#0.0". For example, 536,870,912,000 bytes gives
                ' "500.0G" and 1,610,612,736,000 bytes gives "1,500.0G".
                myPathType.RtNd = CreateNewRoot("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & _
                drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & _
                Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G " & _
                drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                myFileType.RtNd = CreateNewRoot("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & _
                drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & _
                Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G " & _
                drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & _
                drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & _
                Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G " & _
                drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & _
                drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & _
                Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G " & _
                drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
            Else
                ' Whole-drive capacity is the sector count times the sector size. For example,
                ' 976,773,168 sectors of 512 bytes is 500,107,862,016 bytes, shown as "465.8G".
                myPathType.RtNd = CreateNewRoot("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).model & " " & _
                Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G")
                myFileType.RtNd = CreateNewRoot("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).model & " " & _
                Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G")
                myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).model & " " & _
                Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G")
                myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                drvFast(pDrvFast - 1).model & " " & _
                Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G")

            End If
            ' dirMark is what GetSubFolderFileNum uses to tell folders from files, so both roots
            ' count as folders from the start.
            myPathType.RtNd.dirMark = True
            myFileType.RtNd.dirMark = True
            myPathType.RtNd.keyChecks = False
            myFileType.RtNd.keyChecks = False

            ' The same image index is used for the normal and selected states, so the root's icon
            ' does not change when the root is selected.
            myPathType.tvRt.ImageIndex = 0
            myFileType.tvRt.ImageIndex = 0
            myPathType.tvRt.SelectedImageIndex = myPathType.tvRt.ImageIndex
            myFileType.tvRt.SelectedImageIndex = myFileType.tvRt.ImageIndex

            ' lanProject(2) labels a whole-drive scan, lanProject(1) a deep partition scan and
            ' lanProject(0) a partition scan without the deep flag. The message is shown on
            ' frmMain and also appended to LogInfo.
            If pPartFast = -1 Then
                infoScan = lanProject(2) + " " + drvFast(pDrvFast - 1).model
            Else
                If bDeepScan = True Then
                    infoScan = lanProject(1) + " " + drvFast(pDrvFast - 1).dskName(pPartFast - 1)
                Else
                    infoScan = lanProject(0) + " " + drvFast(pDrvFast - 1).dskName(pPartFast - 1)
                End If
            End If
            frmMain.DisplayScanInfo(infoScan, False)
            LogInfo += infoScan + vbCrLf
            ' The progress window title repeats the root caption in brackets after a fixed prefix,
            ' following the same whole-drive or partition choice as above.
            If pPartFast <> -1 Then
                frmProgress.Text = "GetLostData 3.6 [Disk " & (pDrvFast - 1).ToString & " " & _
                    drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & _
                    drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & _
                    Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G " & _
                    drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1) & "]"
            Else
                frmProgress.Text = "GetLostData 3.6 [Disk " & (pDrvFast - 1).ToString & " " & _
                    drvFast(pDrvFast - 1).model & " " & _
                    Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / (1024.0 * 1024.0 * 1024.0), "##,#0.0") & "G]"
            End If
        Catch ex As Exception
            ErrInfo += "modProject<InitFrmMain>: " + ex.ToString() + vbCrLf
        End Try
    End Sub
    ''' <summary>
    ''' Prepares copy progress for the view chosen by bPathType. It reads that view's tCopyFileSize,
    ''' so the total of the checked files must already be set. It then picks the unit size, clears
    ''' the accumulated copied bytes and sets the unit total.
    ''' </summary>
    Public Sub InitCopy(ByVal bPathType As Boolean)
        bExit = False
        If bPathType = True Then
            myPathType.bytesPerProg = 1
            ' bytesPerProg grows tenfold until the byte total divided by it is below Integer.MaxValue, so
            ' the CInt below cannot overflow. For 5,000,000,000 bytes one step is enough, giving
            ' bytesPerProg = 10 and 500,000,000 units.
            While (myPathType.tCopyFileSize \ myPathType.bytesPerProg >= Integer.MaxValue)
                myPathType.bytesPerProg = myPathType.bytesPerProg * MOD_SKIP
            End While
            myPathType.pProg = 0
            myPathType.accCopyFileSize = 0
            ' tProg is the ceiling of tCopyFileSize / bytesPerProg, so a partly filled last unit still
            ' counts. With 25 bytes and bytesPerProg = 10, (25 - 1) \ 10 + 1 = 3. With zero bytes, (0 - 1) \
            ' 1 + 1 = 0, so the total is 0.
            myPathType.tProg = CInt((myPathType.tCopyFileSize - 1) \ myPathType.bytesPerProg + 1)
        Else
            ' The file-type view is sized the same way, from its own tCopyFileSize.
            myFileType.bytesPerProg = 1
            While (myFileType.tCopyFileSize \ myFileType.bytesPerProg >= Integer.MaxValue)
                myFileType.bytesPerProg = myFileType.bytesPerProg * MOD_SKIP
            End While
            myFileType.pProg = 0
            myFileType.accCopyFileSize = 0
            myFileType.tProg = CInt((myFileType.tCopyFileSize - 1) \ myFileType.bytesPerProg + 1)
        End If
    End Sub
    ''' <summary>
    ''' Walks Parent's subtree depth-first, with children indexed from 1 to count, and adds to the
    ''' chosen view's totals. Each folder adds one to tSubFolderNum. Each file adds one to
    ''' tSubFileNum and its fileSize to tSubFileSize. Each checked item of either kind adds one to
    ''' tSubCheckedNum. Parent itself is not counted, and nothing is reset here, so callers zero the
    ''' totals first. Example: a checked folder holding files of 100 and 200 bytes, plus an
    ''' unchecked 50-byte file, gives 1 folder, 3 files, 350 bytes and 1 checked item.
    ''' </summary>
    Public Sub GetSubFolderFileNum(ByRef Parent As dynNode, ByVal bPathType As Boolean)
        Try

            Dim n, r As Integer
            Dim tmpNd As dynNode

            With Parent.nodes
                n = (.count)
                For r = 1 To n
                    tmpNd = Parent.nodes(r)
                    If tmpNd.dirMark = True Then    '文件夹类型
                        If bPathType = True Then
                            myPathType.tSubFolderNum = myPathType.tSubFolderNum + 1    '子孙辈文件夹总数加1
                        Else
                            myFileType.tSubFolderNum = myFileType.tSubFolderNum + 1    '子孙辈文件夹总数加1
                        End If

                        If tmpNd.chkBoxChecked = True Then
                            If bPathType = True Then    '已复选文件(夹)总数加1
                                myPathType.tSubCheckedNum = myPathType.tSubCheckedNum + 1
                            Else
                                myFileType.tSubCheckedNum = myFileType.tSubCheckedNum + 1
                            End If
                        End If

                        ' Only folders with children are entered, so an empty folder is counted
                        ' but not walked. If a nested call throws, that call logs the error and
                        ' returns, and this loop goes on with the next sibling, leaving partial
                        ' totals.
                        If tmpNd.children > 0 Then      '不是末端目录
                            GetSubFolderFileNum(tmpNd, bPathType)
                        End If
                    Else
                        If bPathType = True Then
                            myPathType.tSubFileNum = myPathType.tSubFileNum + 1    '子孙辈文件总数加1
                        Else
                            myFileType.tSubFileNum = myFileType.tSubFileNum + 1    '子孙辈文件总数加1
                        End If

                        If tmpNd.chkBoxChecked = True Then
                            If bPathType = True Then    '已复选文件(夹)总数加1
                                myPathType.tSubCheckedNum = myPathType.tSubCheckedNum + 1
                            Else
                                myFileType.tSubCheckedNum = myFileType.tSubCheckedNum + 1
                            End If
                        End If

                        If bPathType = True Then    '子孙辈文件总大小加上其文件大小
                            myPathType.tSubFileSize = myPathType.tSubFileSize + tmpNd.fileSize
                        Else
                            myFileType.tSubFileSize = myFileType.tSubFileSize + tmpNd.fileSize
                        End If

                    End If
                Next
            End With
        Catch ex As Exception
            ErrInfo += "modProject<GetSubFolderFileNum>: " + ex.ToString() + vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when Pattern finds a match anywhere in Text, for example "Photo.JPG" against
    ''' imagesPattern. The Regex is built before the Try, so an invalid pattern throws to the caller
    ''' instead of being logged.
    ''' </summary>
    Function searchMatchFile(ByRef Text As String, ByRef Pattern As String) As Boolean
        Dim re As Regex = New Regex(Pattern)
        Dim m As Match
        m = re.Match(Text)
        Try
            If m.Success Then
                searchMatchFile = True
                Exit Function
            End If
        Catch ex As Exception
            ErrInfo += "modProject<searchMatchFile>: " + ex.ToString + vbCrLf
        End Try
        searchMatchFile = False
    End Function

    ''' <summary>
    ''' Fills CountryName with the current culture name (such as en-US), OSofComputer with the label
    ''' from GetCurrentPlatform, and BitArchitecture from the environment. It then records all three
    ''' on one line of ErrInfo.
    ''' </summary>
    Public Sub GetSystemInfo()
        CountryName = CultureInfo.CurrentCulture.Name
        OSofComputer = GetCurrentPlatform()
        Dim s As String
        s = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        ' A missing variable, or a value whose first three characters equal x86 in any case, gives
        ' 32bit, and anything else, such as AMD64, gives 64bit. A 32-bit process on 64-bit Windows
        ' normally sees x86, so this reflects the architecture the process runs as.
        BitArchitecture = IIf(String.IsNullOrEmpty(s) OrElse
                              (String.Compare(s, 0, "x86", 0, 3, True) = 0), _
                              "32bit", "64bit")
        ErrInfo += CountryName + " " + OSofComputer + " " + BitArchitecture + _
                   vbCrLf
    End Sub

    ''' <summary>
    ''' Maps the platform and version numbers from Environment.OSVersion to a label. For NT, version
    ''' 6.0, 6.1 and 6.2 give Vista, 7 and 8, and an unmatched minor number gives "UnKnown". A major
    ''' version other than 3 to 6 matches no case, so the empty string is returned.
    ''' </summary>
    Private Function GetCurrentPlatform() As String
        Dim myos As OperatingSystem
        myos = System.Environment.OSVersion
        Dim name As String = ""

        Select Case myos.Platform
            Case PlatformID.Win32Windows
                Select Case myos.Version.Minor
                    Case 0
                        name = "Windows95"
                    Case 10
                        ' Build 2222 is what separates the Second Edition label from plain Windows
                        ' 98 when the minor version is 10.
                        If myos.Version.Build = 2222 Then
                            name = "Windows982ndEdition"
                        Else
                            name = "Windows98"
                        End If
                    Case 90
                        name = "WindowsME"
                    Case Else
                        name = "UnKnown"
                End Select
            Case PlatformID.Win32NT
                Select Case myos.Version.Major
                    Case 3
                        name = "WindowsNT351"
                    Case 4
                        name = "WindowsNT40"
                    Case 5
                        Select Case myos.Version.Minor
                            Case 0
                                name = "Windows2000"
                            Case 1
                                name = "WindowsXP"
                            Case 2
                                name = "Windows2003"
                            Case Else
                                name = "UnKnown"
                        End Select
                    Case 6
                        Select Case myos.Version.Minor
                            Case 0
                                name = "WindowsVista"
                            Case 1
                                name = "Windows7"
                            Case 2
                                name = "Windows8"
                            Case Else
                                name = "UnKnown"
                        End Select
                End Select
            Case PlatformID.WinCE
                name = "WindowsCE"
            Case Else
                name = "UnKnown"
        End Select
        Return name
    End Function

    ''' <summary>
    ''' Sends one plain-text message through the given SMTP host and port, with SSL when usesSSL is
    ''' set. It returns True on success. Any exception, such as a refused connection or failed
    ''' login, returns False and nothing is logged.
    ''' </summary>
    Function QuickiEMail(ByVal strFrom As String, _
                         ByVal strTo As String, _
                         ByVal strSubject As String, _
                         ByVal strBody As String, _
                         ByVal smtpHost As String, _
                         Optional ByVal smtpPort As Integer = 25, _
                         Optional ByVal usesSSL As Boolean = False, _
                         Optional ByVal SSLUsername As String = Nothing, _
                         Optional ByVal SSLPassword As String = Nothing, _
                         Optional ByVal SSLDomain As String = Nothing) As Boolean
        Try
            Dim eMail As New SmtpClient(smtpHost, smtpPort)
            eMail.EnableSsl = usesSSL

            ' Len treats Nothing as length 0, so omitted optionals count as empty. With neither a
            ' user name nor a password, the process's default credentials are used. With only a
            ' password, the sender address serves as the user name. Otherwise the given user name
            ' is used.
            If Len(SSLUsername) = 0 AndAlso Len(SSLPassword) = 0 Then
                eMail.UseDefaultCredentials = True
            Else
                If Len(SSLUsername) = 0 Then
                    eMail.Credentials = New NetworkCredential(strFrom, SSLPassword, SSLDomain)
                Else
                    eMail.Credentials = New NetworkCredential(SSLUsername, SSLPassword, SSLDomain)
                End If
            End If

            eMail.Send(strFrom, strTo, strSubject, strBody)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Fetches the link and places the whole response body in DownloadString, returning True. On
    ''' failure the error goes to ErrInfo, DownloadString keeps its earlier value and False is
    ''' returned. A malformed or non-HTTP link fails before the Try and throws to the caller.
    ''' StreamReader decodes as UTF-8 unless a byte-order mark says otherwise.
    ''' </summary>
    Public Function DownloadFile(ByVal link As String, ByRef DownloadString As String) As Boolean
        Dim bret As Boolean = False
        Dim uri As Uri = New Uri(link)
        Dim request As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
        request.KeepAlive = True
        Dim myResponse As HttpWebResponse = Nothing
        Dim stream As System.IO.Stream = Nothing
        Dim reader As System.IO.StreamReader = Nothing
        Try
            myResponse = CType(request.GetResponse, HttpWebResponse)
            stream = myResponse.GetResponseStream
            reader = New System.IO.StreamReader(stream)
            DownloadString = reader.ReadToEnd()
            bret = True
        Catch ex As Exception
            ErrInfo += "modProject<DownloadFile>: " + ex.ToString() + vbCrLf
        End Try
        ' Reader, stream and response are closed in reverse order of opening, whether the read
        ' succeeded or not, so the response is released in both cases.
        If reader IsNot Nothing Then
            reader.Close()
        End If
        If stream IsNot Nothing Then
            stream.Close()
        End If
        If myResponse IsNot Nothing Then
            myResponse.Close()
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Fits frmMain.lblHint inside Panel1 of SplitReview and centers it there. The label switches
    ''' between an auto-sized single line and a fixed block two thirds of the panel wide. Example:
    ''' in a 600-pixel panel, a label that auto-sizes to 650 becomes 400 wide with Left (600 - 400)
    ''' \ 2 = 100.
    ''' </summary>
    Public Sub ChangeLabelToFit()
        ' A label left in fixed mode by an earlier call goes back to auto-size, and the height
        ' doubled at that time is halved again.
        If frmMain.lblHint.AutoSize = False Then
            frmMain.lblHint.AutoSize = True
            frmMain.lblHint.Height = frmMain.lblHint.Height \ 2
        End If
        ' Once the auto-sized text is at least as wide as the panel, auto-size is turned off and
        ' the height doubled, so the text can wrap onto a second line within two thirds of the
        ' panel width.
        If frmMain.lblHint.Width >= frmMain.SplitReview.Panel1.Width Then
            frmMain.lblHint.AutoSize = False
            frmMain.lblHint.Height = 2 * frmMain.lblHint.Height
            frmMain.lblHint.Width = (frmMain.SplitReview.Panel1.Width * 2) \ 3
        End If
        ' Integer division splits the leftover width and height evenly on both sides, rounding
        ' down when the difference is odd.
        frmMain.lblHint.Left = (frmMain.SplitReview.Panel1.Width - _
                                frmMain.lblHint.Width) \ 2
        frmMain.lblHint.Top = (frmMain.SplitReview.Panel1.Height - _
                               frmMain.lblHint.Height) \ 2
    End Sub

End Module
