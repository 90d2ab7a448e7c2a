' Runs one long job in a progress window and closes the window when the job ends. The jobs are a
' disk scan that builds the path and file-type trees, copying checked nodes to disk, filling a
' list view, a name or type search, restoring a stored search snapshot, and a zip display. Load
' sets fonts and label layout, then starts a one-shot timer. Its tick picks the job from the
' shared progType, runs it on the UI thread, then starts a second timer that closes the form. Jobs
' report through DisplayProgressBar, which reads the shared pProg and tProg counters of myPathType
' or myFileType and the shared BeginTm start time; the exit button only sets the shared bExit
' flag.
Option Strict Off
Option Explicit On
Public Class frmProgress
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lets SetValue call itself again on the form's thread. It takes no arguments because the
    ''' value to show is read from the shared pgValue.
    ''' </summary>
    Private Delegate Sub SetValueDelegate()

    'set display font, include lables, buttons
    Private Sub SetDisplayFont()
        ' For lang "zh" or "zt", the first installed family with the name below replaces
        ' myFontName. If none is found, myFontName stays as it was.
        If (lang = "zh") Or (lang = "zt") Then
            Dim installedFontCollection As New System.Drawing.Text.InstalledFontCollection
            Dim fontFamilies As FontFamily() = installedFontCollection.Families
            Dim family As FontFamily
            For Each family In fontFamilies
                If (family.Name = "SimSun-ExtB") Then
                    myFontName = family.Name
                    Exit For
                End If
            Next
            ' Only the family name string is kept from the loop, so the collection can be disposed
            ' as soon as the search ends.
            installedFontCollection.Dispose()
        End If
        ' Every label and the exit button get a new Font of the same name and size. Only the
        ' waiting label, shown in the unzip job, is four points larger.
        Me.btnExit.Font = New Font(myFontName, myFontSize) 'exit
        Me.lblElapsed.Font = New Font(myFontName, myFontSize)
        Me.lblElapsedTime.Font = New Font(myFontName, myFontSize)
        Me.lblEstimated.Font = New Font(myFontName, myFontSize)
        Me.lblEstimatedTime.Font = New Font(myFontName, myFontSize)
        Me.lblPercent.Font = New Font(myFontName, myFontSize)
        Me.lblProgress.Font = New Font(myFontName, myFontSize)
        Me.lblScan.Font = New Font(myFontName, myFontSize)
        Me.lblZipWaiting.Font = New Font(myFontName, myFontSize + 4)
    End Sub

    Private Sub frmProgress_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        SetDisplayFont()
        ' Captions come from the lanProgress table. The layout below runs after the text is set
        ' because label widths depend on the language.
        Me.lblElapsedTime.Text = lanProgress(4) & ":"
        Me.lblEstimatedTime.Text = lanProgress(5) & ":"
        Me.lblZipWaiting.Text = lanProgress(15)
        ' Turning AutoSize on lets the label take the width of its text, and the height is halved
        ' at the same time. If the text is then wider than the form, the label goes back to a
        ' fixed size at twice the height and two thirds of the form width, so the text wraps. For
        ' a 600-pixel form and a 700-pixel label, the width becomes 400 and the label sits at left
        ' 100.
        If Me.lblZipWaiting.AutoSize = False Then
            Me.lblZipWaiting.AutoSize = True
            Me.lblZipWaiting.Height = Me.lblZipWaiting.Height \ 2
        End If
        If Me.lblZipWaiting.Width >= Me.Width Then
            Me.lblZipWaiting.AutoSize = False
            Me.lblZipWaiting.Height = Me.lblZipWaiting.Height * 2
            Me.lblZipWaiting.Width = Me.Width * 2 \ 3
        End If
        ' Centres the label horizontally, then vertically in the space above the progress bar.
        ' With pgBar.Top 120 and a label height of 40, Top is 40.
        Me.lblZipWaiting.Left = (Me.Width - Me.lblZipWaiting.Width) \ 2
        Me.lblZipWaiting.Top = (Me.pgBar.Top - Me.lblZipWaiting.Height) \ 2
        Text = "GetLostData 3.6"
        ' The job does not start in Load. It starts in tmrWork's first tick, which can only come
        ' after Load has returned.
        Me.tmrWork.Enabled = True
    End Sub

    Private Sub tmrWork_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrWork.Tick
        ' Disabling the timer first makes this tick run once. The job below runs synchronously on
        ' the UI thread, and tmrClose is started only after the job returns.
        Me.tmrWork.Enabled = False
        Me.lblScan.Visible = False
        ' Value labels are placed five pixels to the right of their captions, whose widths were
        ' settled in Load.
        Me.lblElapsed.Left = Me.lblElapsedTime.Left + Me.lblElapsedTime.Width + 5
        Me.lblEstimated.Left = Me.lblEstimatedTime.Left + Me.lblEstimatedTime.Width + 5
        Me.lblZipWaiting.Left = (Me.Width - Me.lblZipWaiting.Width) \ 2
        Me.btnExit.Text = lanProgress(0)
        Me.btnExit.Left = (Me.Width - Me.btnExit.Width) \ 2
        Me.picLOGO.Visible = True
        Me.pgBar.Left = Me.picLOGO.Left
        ' progType is set by the caller before this form is shown. The cases differ only in which
        ' controls are shown and which worker runs. A value that matches no case runs nothing, and
        ' the form just closes.
        Select Case progType
            Case PROGRESS_TYPE.SCAN_SYSTEM_PROGRESS
                Me.btnExit.Visible = True
                Me.pgBar.Visible = True
                Me.lblElapsedTime.Visible = True
                Me.lblEstimatedTime.Visible = True
                Me.lblEstimated.Visible = True
                Me.lblElapsed.Visible = True
                ScanSystem()
            Case PROGRESS_TYPE.RECOVER_FILE_PROGRESS
                Me.btnExit.Visible = True
                Me.pgBar.Visible = True
                Me.lblElapsedTime.Visible = True
                Me.lblEstimatedTime.Visible = True
                Me.lblEstimated.Visible = True
                Me.lblElapsed.Visible = True
                CopyFile()
            Case PROGRESS_TYPE.ENUMATE_LISTVIEW_PROGRESS
                Me.pgBar.Visible = True
                Me.lblElapsedTime.Visible = True
                Me.lblEstimatedTime.Visible = True
                Me.lblEstimated.Visible = True
                Me.lblElapsed.Visible = True
                Enumate_Listview()
            Case PROGRESS_TYPE.SEARCH_FILE_PROGRESS
                Me.pgBar.Visible = True
                Me.lblElapsedTime.Visible = True
                Me.lblEstimatedTime.Visible = True
                Me.lblEstimated.Visible = True
                Me.lblElapsed.Visible = True
                SearchFile()
            Case PROGRESS_TYPE.RECOVER_LAST_SEARCH_PROGRESS
                Me.pgBar.Visible = True
                Me.lblElapsedTime.Visible = True
                Me.lblEstimatedTime.Visible = True
                Me.lblEstimated.Visible = True
                Me.lblElapsed.Visible = True
                ' The tab whose caption equals lanMain(16) is the path view, and any other tab
                ' means the file-type view. The entry at pSearchNode - 1 is the current point in
                ' the snapshot history. RtNd is passed ByRef, so RecoverLastSearch replaces the
                ' live root.
                If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                    RecoverLastSearch(myPathType.SearchNode(myPathType.pSearchNode - 1), myPathType.RtNd, True)
                Else
                    RecoverLastSearch(myFileType.SearchNode(myFileType.pSearchNode - 1), myFileType.RtNd, False)
                End If
            Case PROGRESS_TYPE.UNZIP_PROGRESS
                ' The unzip case hides the logo, shows the waiting text, centres the bar, and
                ' resets both the bar and pgValue to zero before the wait starts.
                Me.picLOGO.Visible = False
                Me.lblZipWaiting.Visible = True
                Me.pgBar.Value = 0
                Me.pgBar.Visible = True
                Me.pgBar.Left = (Me.Width - Me.pgBar.Width) \ 2
                pgValue = 0
                ' A System.Timers.Timer without a synchronizing object raises Elapsed on a pool
                ' thread every second while displayZip runs on this thread. Its handler pushes
                ' pgValue into the bar through SetValue. The timer is stopped and released as soon
                ' as displayZip returns.
                Dim waitTimer As New System.Timers.Timer
                AddHandler waitTimer.Elapsed, AddressOf Me.tmrWaiting_Tick
                waitTimer.Interval = 1000
                waitTimer.Start()
                If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                    displayZip(myPathType.cNdClicked)
                Else
                    displayZip(myFileType.cNdClicked)
                End If
                waitTimer.Close()
                waitTimer.Dispose()
                waitTimer = Nothing
        End Select
        ' Every case ends here, so the form closes on tmrClose's next tick after the job has
        ' finished.
        Me.tmrClose.Enabled = True
    End Sub
    Private Sub tmrWaiting_Tick(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' pgValue is written elsewhere while this timer runs. Clamping it to Maximum keeps the
        ' assignment in SetValue within the bar's range.
        If pgValue > Me.pgBar.Maximum Then
            pgValue = Me.pgBar.Maximum
        End If
        SetValue()
    End Sub
    Private Sub SetValue()
        ' Called from the timer's pool thread, InvokeRequired is True, so the call is posted to
        ' the form's thread through Invoke, which waits for it to finish. That second call takes
        ' the Else branch and sets the bar.
        If Me.InvokeRequired Then
            Me.Invoke(New SetValueDelegate(AddressOf SetValue))
        Else
            Me.pgBar.Value = pgValue
        End If
    End Sub

    Private Sub frmProgress_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Resets the shared job type on every close, however the form was closed.
        progType = PROGRESS_TYPE.NO_PROCESS_PROGRESS
    End Sub

    Private Sub btnExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExit.Click
        ' Only sets the shared stop flag and interrupts nothing directly. CopyAllCheckedNode
        ' returns before its next child once the flag is set, and ScanSystem and CopyFile add a
        ' note to ErrInfo.
        bExit = True
    End Sub

    Private Sub tmrClose_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrClose.Tick
        ' Disabled before Close so the tick cannot fire a second time while the form is closing.
        Me.tmrClose.Enabled = False
        Me.Close()
    End Sub

    'scan system to get folder file tree
    Private Sub ScanSystem()
        ' The steps run in a fixed order: open the disk, find records, build folder and file
        ' nodes, fix recycled names, close the disk, then fill the trees. A failure to open or
        ' close, or any exception, shows a message, and End then stops the whole application, not
        ' just this form.
        Try
            If OpenDisk(drvFast(pDrvFast - 1).drvHandle) = False Then 'can't open disk
                System.Windows.Forms.MessageBox.Show(lanProgress(9), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                End
            End If
            ScanDisk() 'search each sector node in the system
            ScanFolderFile() 'scan each sector node in the system
            FixRecyclerFolderFileInfoNTFS() 'restore the original names of recycled files
            If CloseDisk() = False Then 'can't close disk handle successfully
                System.Windows.Forms.MessageBox.Show(lanProgress(10), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                End
            End If
            CreateFolderFileTree() 'create folder and file tree, display them in the treeview
            ' bExit is only logged here. The trees are still built from whatever the scan found.
            If bExit = True Then
                ErrInfo = ErrInfo & "User presses the exit button while scanning files" & vbCrLf
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(lanProgress(11), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            End
        End Try
    End Sub
    'search the picked partition (quick or deep scan) or the whole lost disk for lost and deleted records
    Private Sub ScanDisk()
        ' These defaults cover the whole disk from sector 0.
        Dim startSector As Long = 0
        Dim nSectors As Long = drvFast(pDrvFast - 1).tSectors

        BeginTm = Now
        InitScan()
        ' pPartFast = -1 means no partition was picked. A picked partition without deep scan goes
        ' through its own file tables only. A deep scan of a partition reads every sector from the
        ' partition's start (absolute plus logical start sector) for its logical volume size, and
        ' with no partition the whole disk is read. tProg is a sector count, so progress is
        ' counted in sectors.
        If pPartFast <> -1 And bDeepScan = False Then
            ScanPartialPartition()
        Else
            If pPartFast <> -1 Then
                startSector = drvFast(pDrvFast - 1).MBR(pPartFast - 1).absoluteSectorsNum + drvFast(pDrvFast - 1).MBR(pPartFast - 1).logicalStartSectors
                nSectors = drvFast(pDrvFast - 1).MBR(pPartFast - 1).logicalSectorsVolume
            End If
            myPathType.tProg = nSectors
            ScanFullDisk(nSectors, 0, nSectors, startSector)
        End If
        ' These run after either branch, so NTFS results are finished and file information is
        ' fixed for both kinds of scan.
        finishScanNTFS()
        FixFolderFileInfo()
    End Sub
    'Fix each sector node file infomation in the system
    Private Sub FixFolderFileInfo()
        ' NTFS is fixed before FAT32. Neither call takes arguments, so both work on the shared
        ' drvFul state filled by the scan.
        FixFolderFileInfoNTFS()
        FixFolderFileInfoFAT32()
    End Sub

    'scan partial partition nodes, when we only reload one or more partition nodes after recovering
    Private Sub ScanPartialPartition()
        ' Turns drvFul into a one-partition view of the picked partition. tPartFul and pPartFul
        ' become 1, and ReDim Preserve cuts or grows every array to a single slot 0, keeping the
        ' first element when it shrinks.
        tPartFul = 1
        pPartFul = tPartFul
        ReDim Preserve drvFul.dskName(0)
        drvFul.dskName(0) = drvFast(pDrvFast - 1).dskName(pPartFast - 1)
        ReDim Preserve drvFul.dskPartFormat(0)
        drvFul.dskPartFormat(0) = drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1)
        ReDim Preserve drvFul.dskTotalSize(0)
        drvFul.dskTotalSize(0) = drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1)
        ReDim Preserve drvFul.dskVolume(0)
        drvFul.dskVolume(0) = drvFast(pDrvFast - 1).dskVolume(pPartFast - 1)
        ReDim Preserve drvFul.MBR(0)
        drvFul.MBR(0) = drvFast(pDrvFast - 1).MBR(pPartFast - 1)
        ReDim Preserve drvFul.DBR(0)
        drvFul.DBR(0) = drvFast(pDrvFast - 1).DBR(pPartFast - 1)
        ' The MFT slot is created for every partition type but is filled only for NTFS. The
        ' PartDirFile and TABLE slots start empty for the scan to fill.
        ReDim Preserve drvFul.MFT(0)
        If drvFul.MBR(0).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
            drvFul.MFT(0) = drvFast(pDrvFast - 1).MFT(pPartFast - 1)
        End If
        ReDim Preserve drvFul.PartDirFileNTFS(0)
        ReDim Preserve drvFul.PartDirFileFAT32(0)
        ReDim Preserve drvFul.TABLE(0)
        ' Partitions other than NTFS and FAT32 get their slot but no scan.
        If drvFul.MBR(0).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_NTFS Then
            ScanNTFSPartialPartition()
        ElseIf drvFul.MBR(0).partitionType = MBR_FILE_SYSTEM_FLAGS.PARTITION_FAT32 Then
            ' The FAT32 layout comes from the boot record. The last sector is start + volume - 1,
            ' the first FAT follows the reserved sectors, and the root folder follows all FAT
            ' copies. For start 2048, 32 reserved sectors, 2 FATs of 1000 sectors and a volume of
            ' 100000, these are 102047, 2080 and 4080.
            drvFul.TABLE(0).lastSectorFAT32 = drvFul.DBR(0).absoluteSectorsNum + drvFul.MBR(0).logicalSectorsVolume - 1
            drvFul.TABLE(0).tableHeadSectorFAT32 = drvFul.DBR(0).absoluteSectorsNum + drvFul.DBR(0).reservedSectors
            drvFul.TABLE(0).sectorNumRootFolderFAT32 = drvFul.TABLE(0).tableHeadSectorFAT32 + drvFul.DBR(0).numberFAT32Table * drvFul.DBR(0).sectorsPerFAT32Table
            ScanFAT32PartialPartition()
        End If
    End Sub

    Private Sub ScanNTFSPartialPartition()
        Dim tSector As Integer
        Dim i As Integer
        Dim llSectorNum As Long
        Dim llPhyLogiSector As Long
        Dim iMFT As Integer

        ' Sums sectors over all MFT runs first, so tProg holds the full total before any run is
        ' scanned.
        For i = 0 To drvFul.MFT(0).pMFT - 1
            tSector += drvFul.MFT(0).lenRecNumMFT(i) * drvFul.DBR(0).sectorsPerFileRecord
        Next i
        myPathType.tProg = tSector
        ' Each run is scanned from its own start sector, absoluteSectorsNum plus cluMFT, for its
        ' own length. The second argument is 0 for the first run and the previous run's sector
        ' count for the others. With runs of 100 and 50 records at 2 sectors each, tSector is 300
        ' and the calls are (200, 0, 300, s0) and (100, 200, 300, s1).
        For iMFT = 0 To drvFul.MFT(0).pMFT - 1
            llSectorNum = drvFul.MFT(0).lenRecNumMFT(iMFT) * drvFul.DBR(0).sectorsPerFileRecord
            llPhyLogiSector = drvFul.DBR(0).absoluteSectorsNum + drvFul.MFT(0).cluMFT(iMFT)
            If iMFT = 0 Then
                ScanFullDisk(llSectorNum, 0, tSector, llPhyLogiSector)
            Else
                ScanFullDisk(llSectorNum, drvFul.MFT(0).lenRecNumMFT(iMFT - 1) * drvFul.DBR(0).sectorsPerFileRecord, tSector, llPhyLogiSector)
            End If
        Next iMFT
    End Sub

    'Create folder and file tree, display them in the treeview
    Private Sub CreateFolderFileTree()
        Dim startTm As Date

        Try
            startTm = Now
            infoScan = lanProgress(6) & " ..."
            ' The same status text goes to the path view (True) and to the file-type view (False).
            frmMain.DisplayScanInfo(infoScan, True)
            frmMain.DisplayScanInfo(infoScan, False)
            'set myPathType tree and treeview
            myPathType.RtNd.SortChildren(True, False)
            ' Builds the TreeView from the sorted node tree and expands its root. The list view is
            ' set to sort by name, ascending, before it is filled.
            frmMain.EnumTV(myPathType.RtNd, myPathType.tvRt, 0)
            myPathType.tvRt.Expand()
            myPathType.ClickColumn = ListViewColumnClick.ClickName
            myPathType.mySortOrder = System.Windows.Forms.SortOrder.Ascending
            frmMain.EnumPathLV(myPathType.RtNd, frmMain.lvPathRecover)
            frmMain.chkPathSelect.Enabled = True
            ' Every found item starts checked, so a copy made right after the scan takes
            ' everything.
            frmMain.chkPathSelect.Checked = True
            ' GetSubFolderFileNum adds into the tSub fields. Its totals are copied into both the
            ' view totals and the copy totals, which start out equal.
            GetSubFolderFileNum(myPathType.RtNd, True)
            myPathType.tFileSize = myPathType.tSubFileSize
            myPathType.tFileNum = myPathType.tSubFileNum
            myPathType.tFolderNum = myPathType.tSubFolderNum
            myPathType.tCopyFileSize = myPathType.tSubFileSize
            myPathType.tCopyFileNum = myPathType.tSubFileNum
            myPathType.tCopyFolderNum = myPathType.tSubFolderNum
            ' Pushes a snapshot of the tree as a new history entry. pSearchNode moves forward,
            ' tSearchNode is set to it so the history ends at this entry, and the array grows to
            ' fit. The copy gets a fresh root with the same key, text, flags and time, and
            ' NodeTreeDuplicate fills in the rest of the tree below it.
            myPathType.pSearchNode = myPathType.pSearchNode + 1
            myPathType.tSearchNode = myPathType.pSearchNode
            ReDim Preserve myPathType.SearchNode(myPathType.pSearchNode - 1)
            myPathType.SearchNode(myPathType.pSearchNode - 1) = CreateNewRoot(myPathType.RtNd.key, myPathType.RtNd.text)
            myPathType.SearchNode(myPathType.pSearchNode - 1).dirMark = myPathType.RtNd.dirMark
            myPathType.SearchNode(myPathType.pSearchNode - 1).keyChecks = myPathType.RtNd.keyChecks
            myPathType.SearchNode(myPathType.pSearchNode - 1).chkBoxChecked = myPathType.RtNd.chkBoxChecked
            myPathType.SearchNode(myPathType.pSearchNode - 1).mTime = myPathType.RtNd.mTime
            NodeTreeDuplicate(myPathType.RtNd, myPathType.SearchNode(myPathType.pSearchNode - 1), True, True)
            'set myFileType tree and treeview
            myFileType.RtNd.SortChildren(True, False)
            ' The same steps for the file-type tree, with False selecting the file-type side in
            ' each helper.
            frmMain.EnumTV(myFileType.RtNd, myFileType.tvRt, 0)
            myFileType.tvRt.Expand()
            myFileType.ClickColumn = ListViewColumnClick.ClickName
            myFileType.mySortOrder = System.Windows.Forms.SortOrder.Ascending
            frmMain.EnumFileLV(myFileType.RtNd, frmMain.lvFileRecover)
            frmMain.chkFileSelect.Enabled = True
            frmMain.chkFileSelect.Checked = True
            GetSubFolderFileNum(myFileType.RtNd, False)
            myFileType.tFileSize = myFileType.tSubFileSize
            myFileType.tFileNum = myFileType.tSubFileNum
            myFileType.tFolderNum = myFileType.tSubFolderNum
            myFileType.tCopyFileSize = myFileType.tSubFileSize
            myFileType.tCopyFileNum = myFileType.tSubFileNum
            myFileType.tCopyFolderNum = myFileType.tSubFolderNum
            myFileType.pSearchNode = myFileType.pSearchNode + 1
            myFileType.tSearchNode = myFileType.pSearchNode
            ReDim Preserve myFileType.SearchNode(myFileType.pSearchNode - 1)
            myFileType.SearchNode(myFileType.pSearchNode - 1) = CreateNewRoot(myFileType.RtNd.key, myFileType.RtNd.text)
            myFileType.SearchNode(myFileType.pSearchNode - 1).dirMark = myFileType.RtNd.dirMark
            myFileType.SearchNode(myFileType.pSearchNode - 1).keyChecks = myFileType.RtNd.keyChecks
            myFileType.SearchNode(myFileType.pSearchNode - 1).chkBoxChecked = myFileType.RtNd.chkBoxChecked
            myFileType.SearchNode(myFileType.pSearchNode - 1).mTime = myFileType.RtNd.mTime
            NodeTreeDuplicate(myFileType.RtNd, myFileType.SearchNode(myFileType.pSearchNode - 1), False, True)
            ' The bar shows full once both trees are built.
            Me.pgBar.Value = Me.pgBar.Maximum
            LogInfo = LogInfo & "Elapsed time for enumating folders and files: " & _
                SecondToHHMMSS(DateDiff(DateInterval.Second, startTm, Now)) & vbCrLf
            LogInfo = LogInfo & "There are " & myPathType.tCopyFolderNum & " folders and " & myPathType.tCopyFileNum & _
                " files have been found in path type" & vbCrLf
            LogInfo = LogInfo & "There are " & myFileType.tCopyFolderNum & " folders and " & myFileType.tCopyFileNum & _
                " files have been found in file type" & vbCrLf
        Catch ex As Exception
            ' Errors are added to ErrInfo, and the form still closes normally through tmrClose.
            ErrInfo = ErrInfo & "frmProgress<CreateFolderFileTree>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'search filename or file type from the system
    Private Overloads Sub SearchFile()
        Dim strSearchExpression As String
        Dim userObject As String

        Try
            BeginTm = Now
            ' The search box text is compared, ignoring case, with the localized category names
            ' from lanFAT32. A match selects a fixed list of extensions.
            userObject = frmMain.cmbSearch.Text.Trim()
            Select Case userObject.ToUpper
                Case lanFAT32(4).ToUpper() 'audio file
                    ' (?is) makes the pattern ignore case and lets [\s\S] match any character. The
                    ' group takes the name up to an extension from the list that ends the text, so
                    ' "photo.JPG" matches the image pattern and "photo.jpg.bak" does not.
                    strSearchExpression = "(?is)([\s\S]*?)\.(AAC|AM|M4A|MID|MP3|RAM|WAV|WMA)$"
                Case lanFAT32(3).ToUpper() 'document file
                    strSearchExpression = "(?is)([\s\S]*?)\.(3DA|3TF|3WS|BAS|C|CAL|CLS|CPP|CTL|DOC|DOCX|DOT|EPS|FMT|FRM|FRX|H|JOB|KEY|LOG|PDF|PLIST|POTX|PPT|PPTX|PUB|RESX|RTF|SCC|SIG|SLN|SUO|TXT|VBP|VBW|WK4|WPD|XLS|XLSX)$"
                Case lanFAT32(6).ToUpper() 'email file
                    strSearchExpression = "(?is)([\s\S]*?)\.(DBX|MSG|WAB)$"
                Case lanFAT32(7).ToUpper() 'image file
                    strSearchExpression = "(?is)([\s\S]*?)\.(ANI|ART|BMP|CGM|CUR|EMF|GIF|ICO|IMG|INX|JP2|JPEG|JPG|MB|MSP|OBJ|PCX|PNG|PSD|SRF|STP|TGA|TIF|TIFF|WMF|WPG)$"
                Case lanFAT32(8).ToUpper() 'internet file
                    strSearchExpression = "(?is)([\s\S]*?)\.(ASPX|ELM|HTM|HTML|IQY|JSP|MHT|PHP|RDB|XML)$"
                Case lanFAT32(9).ToUpper() 'video file
                    strSearchExpression = "(?is)([\s\S]*?)\.(3GP|AVI|CPI|DRV-MS|F4V|FLV|M4V|MOD|MOV|MP4|MPEG|MPG|RM|RMVB|SCM|SWF|WMV|WTV)$"
                Case Else
                    ' Any other text becomes a pattern with only $, . and [ escaped, in that
                    ' order. Other regex characters such as * or ? keep their meaning. For
                    ' example, "a.b$" becomes "(?is)a\.b\$".
                    strSearchExpression = "(?is)" & Replace(Replace(Replace(userObject, "$", "\$"), ".", "\."), "[", "\[")
            End Select
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then 'search file in path type treeview
                ' Search runs on the selected view's tree. tProg is set to twice its item count,
                ' all nodes are unchecked, Search runs, KillChildNodeAllUnChecked removes the
                ' nodes left unchecked, and the TreeView is emptied so it can be rebuilt below.
                myPathType.pProg = 0
                myPathType.tProg = (myPathType.tFolderNum + myPathType.tFileNum) * 2
                frmMain.ChildNodeAllUnChecked(myPathType.RtNd, True)
                frmMain.Search(myPathType.RtNd, strSearchExpression)
                KillChildNodeAllUnChecked(myPathType.RtNd)
                frmMain.tvPathRecover.Nodes.Clear()
            Else 'search file in file type treeview
                myFileType.pProg = 0
                myFileType.tProg = (myFileType.tFolderNum + myFileType.tFileNum) * 2
                frmMain.ChildNodeAllUnChecked(myFileType.RtNd, False)
                frmMain.Search(myFileType.RtNd, strSearchExpression)
                KillChildNodeAllUnChecked(myFileType.RtNd)
                frmMain.tvFileRecover.Nodes.Clear()
            End If
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then ' search file in path type treeview
                ' Recreates the root TreeView node. With no partition picked, it shows the disk
                ' model and the disk size in GiB from tSectors times bytesPerSector; otherwise it
                ' shows the partition's volume, name, size and format. For example, 976773168
                ' sectors of 512 bytes show as 465.8G.
                If pPartFast = -1 Then
                    myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).model & " " & Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / 1024 ^ 3, "##,#0.0") & "G")
                Else
                    myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & Format((drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / 1024 ^ 3), "##,#0.0") & _
                        "G " & drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                End If
                myPathType.tvRt.ImageIndex = 0
                myPathType.tvRt.SelectedImageIndex = myPathType.tvRt.ImageIndex
                myPathType.RtNd.SortChildren(True, False)
                frmMain.EnumTV(myPathType.RtNd, myPathType.tvRt, 0)
                If myPathType.tvRt.IsExpanded = False Then myPathType.tvRt.Expand()
                If myPathType.tvRt.IsVisible = False Then myPathType.tvRt.EnsureVisible()
                frmMain.EnumPathLV(myPathType.RtNd, frmMain.lvPathRecover)
                ' Moves tProg from the old item count to the new one, since tFolderNum and
                ' tFileNum still hold the pre-search counts here. With 300 items before and 40
                ' after, tProg goes 600 - 300 + 40 = 340.
                myPathType.tProg = myPathType.tProg - (myPathType.tFolderNum + myPathType.tFileNum)
                ' The tSub fields are zeroed first because GetSubFolderFileNum adds to them rather
                ' than setting them.
                myPathType.tSubFileSize = 0
                myPathType.tSubFileNum = 0
                myPathType.tSubFolderNum = 0
                GetSubFolderFileNum(myPathType.RtNd, True)
                myPathType.tFileSize = myPathType.tSubFileSize
                myPathType.tFileNum = myPathType.tSubFileNum
                myPathType.tFolderNum = myPathType.tSubFolderNum
                myPathType.tCopyFileSize = myPathType.tSubFileSize
                myPathType.tCopyFileNum = myPathType.tSubFileNum
                myPathType.tCopyFolderNum = myPathType.tSubFolderNum
                myPathType.tProg = myPathType.tProg + (myPathType.tSubFolderNum + myPathType.tSubFileNum)
                ' The clicked node is cleared because the tree it pointed into has just been
                ' rebuilt.
                myPathType.cNdClicked = Nothing
                ' The search result is pushed as a new history entry, as in CreateFolderFileTree.
                ' Here the last argument to NodeTreeDuplicate is False, where the scan passes
                ' True.
                myPathType.pSearchNode = myPathType.pSearchNode + 1
                myPathType.tSearchNode = myPathType.pSearchNode
                ReDim Preserve myPathType.SearchNode(myPathType.pSearchNode - 1)
                myPathType.SearchNode(myPathType.pSearchNode - 1) = CreateNewRoot(myPathType.RtNd.key, myPathType.RtNd.text)
                myPathType.SearchNode(myPathType.pSearchNode - 1).dirMark = myPathType.RtNd.dirMark
                myPathType.SearchNode(myPathType.pSearchNode - 1).keyChecks = myPathType.RtNd.keyChecks
                myPathType.SearchNode(myPathType.pSearchNode - 1).chkBoxChecked = myPathType.RtNd.chkBoxChecked
                myPathType.SearchNode(myPathType.pSearchNode - 1).mTime = myPathType.RtNd.mTime
                NodeTreeDuplicate(myPathType.RtNd, myPathType.SearchNode(myPathType.pSearchNode - 1), True, False)
            Else ' search file in file type treeview
                If pPartFast = -1 Then
                    myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).model & " " & Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / 1024 ^ 3, "##,#0.0") & "G")
                Else
                    myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & Format((drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / 1024 ^ 3), "##,#0.0") & _
                        "G " & drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                End If
                myFileType.tvRt.ImageIndex = 0
                myFileType.tvRt.SelectedImageIndex = myFileType.tvRt.ImageIndex
                myFileType.RtNd.SortChildren(True, False)
                frmMain.EnumTV(myFileType.RtNd, myFileType.tvRt, 0)
                If myFileType.tvRt.IsExpanded = False Then myFileType.tvRt.Expand()
                If myFileType.tvRt.IsVisible = False Then myFileType.tvRt.EnsureVisible()
                frmMain.EnumFileLV(myFileType.RtNd, frmMain.lvFileRecover)
                myFileType.tProg = myFileType.tProg - (myFileType.tFolderNum + myFileType.tFileNum)
                myFileType.tSubFileSize = 0
                myFileType.tSubFileNum = 0
                myFileType.tSubFolderNum = 0
                GetSubFolderFileNum(myFileType.RtNd, False)
                myFileType.tFileSize = myFileType.tSubFileSize
                myFileType.tFileNum = myFileType.tSubFileNum
                myFileType.tFolderNum = myFileType.tSubFolderNum
                myFileType.tCopyFileSize = myFileType.tSubFileSize
                myFileType.tCopyFileNum = myFileType.tSubFileNum
                myFileType.tCopyFolderNum = myFileType.tSubFolderNum
                myFileType.tProg = myFileType.tProg + (myFileType.tSubFolderNum + myFileType.tSubFileNum)
                myFileType.cNdClicked = Nothing
                myFileType.pSearchNode = myFileType.pSearchNode + 1
                myFileType.tSearchNode = myFileType.pSearchNode
                ReDim Preserve myFileType.SearchNode(myFileType.pSearchNode - 1)
                myFileType.SearchNode(myFileType.pSearchNode - 1) = CreateNewRoot(myFileType.RtNd.key, myFileType.RtNd.text)
                myFileType.SearchNode(myFileType.pSearchNode - 1).dirMark = myFileType.RtNd.dirMark
                myFileType.SearchNode(myFileType.pSearchNode - 1).keyChecks = myFileType.RtNd.keyChecks
                myFileType.SearchNode(myFileType.pSearchNode - 1).chkBoxChecked = myFileType.RtNd.chkBoxChecked
                myFileType.SearchNode(myFileType.pSearchNode - 1).mTime = myFileType.RtNd.mTime
                NodeTreeDuplicate(myFileType.RtNd, myFileType.SearchNode(myFileType.pSearchNode - 1), False, False)
            End If
            ' A new search enables undo and disables redo, matching the history, which now ends at
            ' this entry.
            frmMain.btnUndo.Enabled = True
            frmMain.btnRedo.Enabled = False
            LogInfo = LogInfo & "Elapsed time for searching " & userObject & ": " & _
                SecondToHHMMSS(DateDiff(DateInterval.Second, BeginTm, Now)) & vbCrLf
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                ' The select box is unchecked when nothing was found and checked otherwise.
                If myPathType.tCopyFolderNum = 0 And myPathType.tCopyFileNum = 0 Then
                    frmMain.chkPathSelect.Checked = False
                Else
                    frmMain.chkPathSelect.Checked = True
                End If
                LogInfo = LogInfo & "There are " & myPathType.tCopyFolderNum & " folders and " & myPathType.tCopyFileNum & " files have been found in path type" & vbCrLf
            Else
                If myFileType.tCopyFolderNum = 0 And myFileType.tCopyFileNum = 0 Then
                    frmMain.chkFileSelect.Checked = False
                Else
                    frmMain.chkFileSelect.Checked = True
                End If
                LogInfo = LogInfo & "There are " & myFileType.tCopyFolderNum & " folders and " & myFileType.tCopyFileNum & " files have been found in file type" & vbCrLf
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmProgress<SearchFile>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'recover last search result, used in undo, redo buttons
    Private Sub RecoverLastSearch(ByRef cNdSource As dynNode, ByRef cNdTarget As dynNode, ByVal bPathType As Boolean)
        ' cNdSource is a stored snapshot and cNdTarget is the live root, passed ByRef so the
        ' caller's RtNd is replaced. The new live tree is built as a copy rather than by pointing
        ' at the snapshot.
        Try
            BeginTm = Now
            ' The progress total is the item count of the snapshot, counted before copying.
            If bPathType Then
                myPathType.tSubFileNum = 0
                myPathType.tSubFolderNum = 0
                GetSubFolderFileNum(cNdSource, True)
                myPathType.pProg = 0
                myPathType.tProg = myPathType.tSubFileNum + myPathType.tSubFolderNum
            Else
                myFileType.tSubFileNum = 0
                myFileType.tSubFolderNum = 0
                GetSubFolderFileNum(cNdSource, False)
                myFileType.pProg = 0
                myFileType.tProg = myFileType.tSubFileNum + myFileType.tSubFolderNum
            End If
            ' The reference is dropped first. A new root is then built with the snapshot's key,
            ' text, flags and time, and the tree below it is duplicated.
            cNdTarget = Nothing
            cNdTarget = CreateNewRoot(cNdSource.key, cNdSource.text)
            cNdTarget.dirMark = cNdSource.dirMark
            cNdTarget.keyChecks = cNdSource.keyChecks
            cNdTarget.chkBoxChecked = cNdSource.chkBoxChecked
            cNdTarget.mTime = cNdSource.mTime
            NodeTreeDuplicate(cNdSource, cNdTarget, bPathType, False)
            ' The TreeView is cleared, and its root node is rebuilt with the same disk or
            ' partition label that SearchFile uses.
            If bPathType Then 'display last search resul in path treeview
                frmMain.tvPathRecover.Nodes.Clear()
                If pPartFast = -1 Then
                    myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).model & " " & Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / 1024 ^ 3, "##,#0.0") & "G")
                Else
                    myPathType.tvRt = frmMain.tvPathRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & Format((drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / 1024 ^ 3), "##,#0.0") & _
                        "G " & drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                End If
                myPathType.tvRt.ImageIndex = 0
                myPathType.tvRt.SelectedImageIndex = myPathType.tvRt.ImageIndex
            Else 'display last search resul in file treeview
                frmMain.tvFileRecover.Nodes.Clear()
                If pPartFast = -1 Then
                    myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).model & " " & Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / 1024 ^ 3, "##,#0.0") & "G")
                Else
                    myFileType.tvRt = frmMain.tvFileRecover.Nodes.Add("ROOT", "Disk " & (pDrvFast - 1).ToString & " " & _
                        drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & " (" & drvFast(pDrvFast - 1).dskName(pPartFast - 1) & ") " & Format((drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / 1024 ^ 3), "##,#0.0") & _
                        "G " & drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1))
                End If
                myFileType.tvRt.ImageIndex = 0
                myFileType.tvRt.SelectedImageIndex = myFileType.tvRt.ImageIndex
            End If
            ' The tree is sorted before display. Counts are taken again from the new tree, so the
            ' view and copy totals match what is shown.
            cNdTarget.SortChildren(True, False)
            If bPathType Then  'reload last search result in path type treeview and listview
                frmMain.EnumTV(cNdTarget, myPathType.tvRt, 0)
                If myPathType.tvRt.IsExpanded = False Then myPathType.tvRt.Expand()
                If myPathType.tvRt.IsVisible = False Then myPathType.tvRt.EnsureVisible()
                frmMain.EnumPathLV(cNdTarget, frmMain.lvPathRecover)
                myPathType.tSubFileSize = 0
                myPathType.tSubFileNum = 0
                myPathType.tSubFolderNum = 0
                GetSubFolderFileNum(cNdTarget, True)
                myPathType.tFileSize = myPathType.tSubFileSize
                myPathType.tFileNum = myPathType.tSubFileNum
                myPathType.tFolderNum = myPathType.tSubFolderNum
                myPathType.tCopyFileSize = myPathType.tSubFileSize
                myPathType.tCopyFileNum = myPathType.tSubFileNum
                myPathType.tCopyFolderNum = myPathType.tSubFolderNum
                myPathType.cNdClicked = Nothing
            Else 'reload last search result in file type treeview and listview
                frmMain.EnumTV(cNdTarget, myFileType.tvRt, 0)
                If myFileType.tvRt.IsExpanded = False Then myFileType.tvRt.Expand()
                If myFileType.tvRt.IsVisible = False Then myFileType.tvRt.EnsureVisible()
                frmMain.EnumFileLV(cNdTarget, frmMain.lvFileRecover)
                myFileType.tSubFileSize = 0
                myFileType.tSubFileNum = 0
                myFileType.tSubFolderNum = 0
                GetSubFolderFileNum(cNdTarget, False)
                myFileType.tFileSize = myFileType.tSubFileSize
                myFileType.tFileNum = myFileType.tSubFileNum
                myFileType.tFolderNum = myFileType.tSubFolderNum
                myFileType.tCopyFileSize = myFileType.tSubFileSize
                myFileType.tCopyFileNum = myFileType.tSubFileNum
                myFileType.tCopyFolderNum = myFileType.tSubFolderNum
                myFileType.cNdClicked = Nothing
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<RecoverLastSearch>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'copy selected files from the disk to the target folder
    Private Sub CopyFile()
        Try
            BeginTm = Now
            ' InitCopy and the status text go to the view on the selected tab.
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                InitCopy(True)
                frmMain.DisplayScanInfo(lanProgress(8) & " ...", True)
            Else
                InitCopy(False)
                frmMain.DisplayScanInfo(lanProgress(8) & " ...", False)
            End If
            ' A disk that cannot be opened or closed shows a message, and End then stops the whole
            ' application.
            If OpenDisk(drvFast(pDrvFast - 1).drvHandle) = False Then 'can't open disk
                System.Windows.Forms.MessageBox.Show(lanProgress(9), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                End
            End If
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                ' Copying starts with the root's children, at level 0, into copyFileFolder.
                CopyAllCheckedNode(myPathType.RtNd, copyFileFolder, 0, True)
            Else
                CopyAllCheckedNode(myFileType.RtNd, copyFileFolder, 0, False)
            End If
            If bExit = True Then
                ErrInfo = ErrInfo & "User presses the exit button while recovering files" & vbCrLf
            End If
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                frmMain.DisplayScanInfo(lanProgress(2), True)
            Else
                frmMain.DisplayScanInfo(lanProgress(2), False)
            End If
            If CloseDisk() = False Then 'can't close disk handle successfully
                System.Windows.Forms.MessageBox.Show(lanProgress(10), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
                End
            End If
            LogInfo = LogInfo & "Elapsed time for copying folders and files: " & _
                SecondToHHMMSS(DateDiff(DateInterval.Second, BeginTm, Now)) & vbCrLf
            ' The logged counts are the copy totals of the selected view.
            If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
                LogInfo = LogInfo & _
                    myPathType.tCopyFolderNum & " folders and " & myPathType.tCopyFileNum & " files have been recovered in path type" & vbCrLf
            Else
                LogInfo = LogInfo & _
                    myFileType.tCopyFolderNum & " folders and " & myFileType.tCopyFileNum & " files have been recovered in file type" & vbCrLf
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(lanProgress(11), "GetLostData 3.6", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            End
        End Try
    End Sub

    'copy selected files in frmMain treeview to target folder
    Private Sub CopyAllCheckedNode(ByVal Parent As dynNode, ByVal Destination As String, ByVal level As Integer, ByVal bPathType As Boolean)
        Dim nCnt As Long
        Dim cName, Msg As String
        Dim strDestination As String
        Dim i As Integer
        Dim strExt As String
        Dim strRest As String
        Dim iCnt As Integer
        Dim iLastDash As Integer
        Dim iLast As Integer
        Dim strCnt As String

        Try
            ' Children are 1-based. bExit is checked before each child, so a stop takes effect
            ' between items, and each level of the recursion returns as its own loop sees the
            ' flag.
            For nCnt = 1 To Parent.children()
                If bExit = True Then
                    Exit Sub
                End If
                ' Only checked nodes are copied. An unchecked folder is skipped along with all of
                ' its children.
                If Parent.nodes.item(nCnt).chkBoxChecked = True Then
                    'To check out if the node text follows the restrictions, remind if not
                    Do While InStr(Parent.nodes.item(nCnt).text, "<") Or InStr(Parent.nodes.item(nCnt).text, ">") Or _
                        InStr(Parent.nodes.item(nCnt).text, "/") Or InStr(Parent.nodes.item(nCnt).text, "\") Or _
                        InStr(Parent.nodes.item(nCnt).text, "|") Or InStr(Parent.nodes.item(nCnt).text, ":") Or _
                        InStr(Parent.nodes.item(nCnt).text, "*") Or InStr(Parent.nodes.item(nCnt).text, """")
                        ' InStr gives a position or 0, and any nonzero result keeps the loop
                        ' going. The prompt repeats until the name contains none of < > / \ | : *
                        ' ". The new text is stored on the node itself.
                        Msg = lanProgress(12)
                        cName = "GetLostData " & lanProgress(14)
                        Parent.nodes.item(nCnt).text = InputBox(Msg, cName, Parent.nodes.item(nCnt).text)
                    Loop
                    strDestination = Destination & "\" & Parent.nodes.item(nCnt).text
                    ' Paths of 258 characters or more are cut to 251 characters and given "...",
                    ' making 254 in all. The string "..._xxx" only supplies the length 7.
                    If strDestination.Length >= 258 Then
                        strDestination = Strings.Left(strDestination, 258 - "..._xxx".Length) + "..."
                    End If
                    If Parent.nodes.item(nCnt).dirMark = True Then 'folder needed to be created
                        'if folder exist already, rename this folder
                        If IO.Directory.Exists(strDestination) = True Then
                            ' An existing folder is renamed using the last "_" in the whole path.
                            ' "Docs" becomes "Docs_1", then "Docs_2"; "Docs_" becomes "Docs_1";
                            ' "my_docs" becomes "my_docs_1". A "_" in a parent folder, as in
                            ' "a_b\Docs", leaves non-numeric text after it, so "_1" is added. The
                            ' loop stops at the first name that does not exist yet.
                            Do
                                i = InStrRev(strDestination, "_")
                                If i > 0 Then 'found "_" from the tail
                                    If i = strDestination.Length Then
                                        strDestination = strDestination & "1"
                                    Else
                                        strCnt = Mid(strDestination, i + 1)
                                        If IsNumeric(strCnt) Then
                                            iCnt = CInt(strCnt)
                                            iCnt += 1
                                            strDestination = Mid(strDestination, 1, i) & iCnt
                                        Else
                                            strDestination = strDestination & "_1"
                                        End If
                                    End If
                                Else 'not found "_" from the tail
                                    strDestination = strDestination & "_1"
                                End If
                            Loop While (IO.Directory.Exists(strDestination))
                        End If
                        'if folder didn't exist, create folder
                        If IO.Directory.Exists(strDestination) = False Then
                            ' A failed create is logged, and the recursion below still runs with
                            ' this path.
                            Try
                                IO.Directory.CreateDirectory(strDestination)
                            Catch exFolder As Exception
                                ErrInfo &= "frmProgress<CopyAllCheckedNode>: " & exFolder.ToString & vbCrLf
                            End Try
                        End If
                        ' The progress text names the folder. Percent is empty, so lblPercent
                        ' keeps its current text.
                        DisplayProgressBar(lanProgress(7) & " " & Parent.nodes.item(nCnt).text, "", bPathType)
                        ' Only top-level folders are written to ErrInfo, each prefixed with
                        ' lanNTFS(0).
                        If level = 0 Then
                            ErrInfo &= lanNTFS(0) & " " & Parent.nodes.item(nCnt).text & vbCrLf
                        End If
                        ' Children go into the possibly renamed path at level 1, so deeper folders
                        ' are not logged.
                        CopyAllCheckedNode(Parent.nodes.item(nCnt), strDestination, 1, bPathType)
                    Else 'File needed to be created
                        'if file exist already, rename this file
                        If IO.File.Exists(strDestination) = True Then
                            Dim newDestination As String
                            newDestination = strDestination
                            ' File renaming keeps the extension: "a.txt" becomes "a_1.txt", then
                            ' "a_2.txt"; "a_.txt" becomes "a_1.txt"; "my_file.txt" becomes
                            ' "my_file_1.txt"; "README" becomes "README_1". Only a dot in the file
                            ' name starts the extension, and only a "_" before it counts: "my.dir\to_do"
                            ' becomes "my.dir\to_do_1", "a.b_c" becomes "a_1.b_c".
                            Do
                                iLast = InStrRev(newDestination, ".")
                                iLastDash = InStrRev(newDestination, "_")
                                If iLast > InStrRev(newDestination, "\") Then 'extension needed to be considered
                                    strExt = Mid(newDestination, iLast)
                                    If iLastDash > 0 And iLastDash < iLast Then
                                        strRest = Mid(newDestination, iLastDash + 1, iLast - iLastDash - 1)
                                        If IsNumeric(strRest) Then
                                            iCnt = CInt(strRest)
                                            iCnt += 1
                                            newDestination = Mid(newDestination, 1, iLastDash) & CStr(iCnt) & strExt
                                        ElseIf strRest.Length = 0 Then
                                            newDestination = Mid(newDestination, 1, iLast - 1) & "1" & strExt
                                        Else
                                            newDestination = Mid(newDestination, 1, iLast - 1) & "_1" & strExt
                                        End If
                                    Else
                                        newDestination = Mid(newDestination, 1, iLast - 1) & "_1" & strExt
                                    End If
                                ElseIf iLastDash > 0 Then 'extension didn't exist, no need to consider 
                                    strRest = Mid(newDestination, iLastDash + 1)
                                    If IsNumeric(strRest) Then
                                        iCnt = CInt(strRest)
                                        iCnt += 1
                                        newDestination = Mid(newDestination, 1, iLastDash) & CStr(iCnt)
                                    Else
                                        newDestination = newDestination & "_1"
                                    End If
                                Else
                                    newDestination = newDestination & "_1"
                                End If
                            Loop While (IO.File.Exists(newDestination))
                            strDestination = newDestination
                        End If
                        ' The second character of the key picks the reader: "N" for NTFS and "F"
                        ' for FAT32, matching the "LN_" and "LF_" node keys made in
                        ' ScanFolderFile. Any other key copies nothing.
                        If Mid(Parent.nodes.item(nCnt).key, 2, 1) = "N" Then
                            CopyFileRecordNTFS(Parent.nodes.item(nCnt), strDestination, bPathType)
                        ElseIf Mid(Parent.nodes.item(nCnt).key, 2, 1) = "F" Then
                            CopyFileRecordFAT32(Parent.nodes.item(nCnt), strDestination, bPathType)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception ends this level's loop, and the caller's loop goes on with its next
            ' child.
            ErrInfo &= "frmProgress<CopyAllCheckedNode>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    'enumate ListView
    Private Overloads Sub Enumate_Listview()
        ' Fills the list view with the children of the node last clicked in the selected view.
        If frmMain.tabRecover.SelectedTab.Text = lanMain(16) Then
            frmMain.EnumPathLV(myPathType.cNdClicked, frmMain.lvPathRecover)
        Else
            frmMain.EnumFileLV(myFileType.cNdClicked, frmMain.lvFileRecover)
        End If
    End Sub

    'scan folder sectors and file sectors
    Private Sub ScanFolderFile()
        Dim startTm As Date
        Dim i, j As Integer

        Try
            For i = 0 To tPartFul - 1
                ' For each partition with deleted or lost folders, a node named by the volume is
                ' added under the root, keyed "LN_" plus the 1-based partition number. It gets a
                ' "Deleted" child keyed "DN_". Both are folders, checked, stamped with the current
                ' time, and given images 1 and 2.
                If drvFul.PartDirFileNTFS(i).nDelDir <> 0 Or drvFul.PartDirFileNTFS(i).nLostDir <> 0 Then
                    drvFul.PartDirFileNTFS(i).cNdLost = myPathType.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LN_" & i + 1, drvFul.dskVolume(i))
                    drvFul.PartDirFileNTFS(i).cNdLost.dirMark = True
                    drvFul.PartDirFileNTFS(i).cNdLost.chkBoxChecked = True
                    drvFul.PartDirFileNTFS(i).cNdLost.mTime = Format(Now, "yyyy/MM/dd HH:mm:ss")
                    drvFul.PartDirFileNTFS(i).cNdLost.imgIndex = 1
                    drvFul.PartDirFileNTFS(i).cNdDeleted = drvFul.PartDirFileNTFS(i).cNdLost.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DN_" & i + 1, "Deleted")
                    drvFul.PartDirFileNTFS(i).cNdDeleted.dirMark = True
                    drvFul.PartDirFileNTFS(i).cNdDeleted.chkBoxChecked = True
                    drvFul.PartDirFileNTFS(i).cNdDeleted.mTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")
                    drvFul.PartDirFileNTFS(i).cNdDeleted.imgIndex = 2
                End If
            Next i
            For j = 0 To tPartFul - 1
                ' The FAT32 pass builds the same pair of nodes, keyed "LF_" and "DF_".
                If drvFul.PartDirFileFAT32(j).nDelDir <> 0 Or drvFul.PartDirFileFAT32(j).nLostDir <> 0 Then
                    drvFul.PartDirFileFAT32(j).cNdLost = myPathType.RtNd.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "LF_" & j + 1, drvFul.dskVolume(j))
                    drvFul.PartDirFileFAT32(j).cNdLost.dirMark = True
                    drvFul.PartDirFileFAT32(j).cNdLost.chkBoxChecked = True
                    drvFul.PartDirFileFAT32(j).cNdLost.mTime = Format(Now, "yyyy/MM/dd HH:mm:ss")
                    drvFul.PartDirFileFAT32(j).cNdLost.imgIndex = 1
                    drvFul.PartDirFileFAT32(j).cNdDeleted = drvFul.PartDirFileFAT32(j).cNdLost.nodes.add(0L, dynNode.dynNodeRelationship.dynNodeChild, "DF_" & j + 1, "Deleted")
                    drvFul.PartDirFileFAT32(j).cNdDeleted.dirMark = True
                    drvFul.PartDirFileFAT32(j).cNdDeleted.chkBoxChecked = True
                    drvFul.PartDirFileFAT32(j).cNdDeleted.mTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")
                    drvFul.PartDirFileFAT32(j).cNdDeleted.imgIndex = 2
                End If
            Next j
            startTm = Now
            'process folder and file sectors, create folder and file node,
            'get folder, file attibute in the system volume information
            ProcessFolderFileFAT32()
            ' FAT32 is processed before NTFS, and both run after the lost and deleted nodes above
            ' exist. Only their combined time is logged.
            ProcessFolderFileNTFS()
            LogInfo &= "Elapsed time for creating folders and files: " & _
                SecondToHHMMSS(DateDiff(DateInterval.Second, startTm, Now)) & vbCrLf
        Catch ex As Exception
            ErrInfo &= "frmProgress<ScanFoldFile>: " & ex.ToString & vbCrLf
        End Try
    End Sub
    
    'display progress bar
    Public Sub DisplayProgressBar(ByVal Info As String, ByVal Percent As String, ByVal bPathType As Boolean)
        Dim elapseTicks, estimateTicks As Integer
        Dim elapseH, elapseM, elapseS As Integer
        Dim estimateH, estimateM, estimateS As Integer

        Try
            lblProgress.Text = Info
            ' Percent replaces the label only when it is non-empty, so callers pass "" to keep the
            ' current text.
            If Percent.Length <> 0 Then
                lblPercent.Text = Percent
            End If
            If bPathType Then
                ' Grows the total by 10% plus one at a time, using integer division, until it is at
                ' least the current position. For example, 1000 becomes 1101, and 8 becomes 9. This
                ' keeps the bar value below at or under Maximum when more items turn up than were
                ' counted.
                Do While myPathType.pProg > myPathType.tProg
                    myPathType.tProg += myPathType.tProg * 10 \ 100 + 1
                Loop
            Else
                Do While myFileType.pProg > myFileType.tProg
                    myFileType.tProg += myFileType.tProg * 10 \ 100 + 1
                Loop
            End If
            ' Elapsed whole seconds are split into hours, minutes and seconds, so 3725 seconds
            ' shows as 01:02:05.
            elapseTicks = CInt(DateDiff(DateInterval.Second, BeginTm, Now))
            elapseH = elapseTicks \ 3600
            elapseM = (elapseTicks - elapseH * 3600) \ 60
            elapseS = elapseTicks - elapseH * 3600 - elapseM * 60
            lblElapsed.Text = Format(elapseH, "00") & ":" & Format(elapseM, "00") & ":" & Format(elapseS, "00") 'elapsed time
            If bPathType Then ' set progress bar standard
                ' The bar position is (pProg + 1)/(tProg + 1) of Maximum, which cannot pass
                ' Maximum once the loop above has run. With pProg 49, tProg 99 and Maximum 100, it
                ' shows 50.
                pgBar.Value = (myPathType.pProg + 1) / (myPathType.tProg + 1) * pgBar.Maximum
                ' The estimate scales the elapsed time by remaining items over done items. With
                ' pProg 49, tProg 99 and 9 seconds elapsed, it is 50/50 x 10 = 10 seconds. The
                ' guard skips the estimate when the product could pass Integer.MaxValue, and the
                ' label is updated only for estimates under 24 hours; otherwise it keeps its last
                ' text.
                If elapseTicks < Integer.MaxValue / (myPathType.tProg - myPathType.pProg) * (myPathType.pProg + 1) - 1 Then
                    estimateTicks = (myPathType.tProg - myPathType.pProg) / (myPathType.pProg + 1) * (elapseTicks + 1)
                    estimateH = estimateTicks \ 3600
                    If estimateH < 24 Then 'division overflow
                        estimateM = (estimateTicks - estimateH * 3600) \ 60
                        estimateS = estimateTicks - estimateH * 3600 - estimateM * 60
                        lblEstimated.Text = Format(estimateH, "00") & ":" & Format(estimateM, "00") & ":" & Format(estimateS, "00")
                    End If
                End If
                ' The counts shown are the view's folder and file totals, not the progress
                ' counters.
                lblScan.Text = lanProgress(3) & ": " & myPathType.tFolderNum & ", " & lanProgress(1) & ": " & myPathType.tFileNum
            Else ' set progress bar standard
                ' The same steps for the file-type counters.
                pgBar.Value = (myFileType.pProg + 1) / (myFileType.tProg + 1) * pgBar.Maximum
                If elapseTicks < Integer.MaxValue / (myFileType.tProg - myFileType.pProg) * (myFileType.pProg + 1) - 1 Then
                    estimateTicks = (myFileType.tProg - myFileType.pProg) / (myFileType.pProg + 1) * (elapseTicks + 1)
                    estimateH = estimateTicks \ 3600
                    If estimateH < 24 Then 'division overflow
                        estimateM = (estimateTicks - estimateH * 3600) \ 60
                        estimateS = estimateTicks - estimateH * 3600 - estimateM * 60
                        lblEstimated.Text = Format(estimateH, "00") & ":" & Format(estimateM, "00") & ":" & Format(estimateS, "00")
                    End If
                End If
                lblScan.Text = lanProgress(3) & ": " & myFileType.tFolderNum & ", " & lanProgress(1) & ": " & myFileType.tFileNum
            End If
        Catch ex As Exception
            ' Display errors are added to ErrInfo, so a failed update never stops the job that
            ' called this method.
            ErrInfo &= "frmProgress<DisplayProgressBar>: " & ex.ToString & vbCrLf
        End Try
    End Sub

End Class
