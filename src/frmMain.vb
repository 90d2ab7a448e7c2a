Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Drives a disk-recovery window. On load it localises captions, sets fonts and lists the drives in
''' two trees: partitions in one, whole disks without partitions in the other. It then polls for
''' changes in the number of drives. Scanning, searching, undo/redo, archive preview and recovery
''' all run inside the modal frmProgress, chosen through the shared progType. Results appear in two
''' parallel tree-and-list pairs, one for the path tab and one for the file-type tab. Each pair is
''' backed by a dynNode tree and its own state record (myPathType or myFileType), and checking items
''' updates running totals of selected folders, files and bytes. Errors are appended to ErrInfo
''' instead of being shown, and every exit path ends in Shutdown.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Height of the form minus the height of SplitRecover, captured at load; tmrResize_Tick uses
    ''' it to set the splitter height again after clamping the form to its minimum height.
    ''' </summary>
    Private btHSplit As Integer
    ''' <summary>
    ''' Combined width of the two fixed status panels (file count and file size); stsInfo is given
    ''' the remaining form width minus a 20-pixel margin.
    ''' </summary>
    Private btWStatusBar As Integer

    ''' <summary>
    ''' Written by GetPath on every non-root level of its recursion, so after a call it holds the
    ''' path of the node passed in, with a trailing backslash.
    ''' </summary>
    Private filePath As String
    ''' <summary>
    ''' For the "zh" and "zt" languages, scans the installed font families for one exact family name
    ''' and, if it is found, overwrites the shared myFontName. Otherwise myFontName keeps whatever
    ''' it already held. Every listed control then gets a new Font built from myFontName and
    ''' myFontSize; the three large labels get the size plus 4 points.
    ''' </summary>
    Private Sub SetDisplayFont()
        Dim lStr As String = ""

        If lang = "zh" Or lang = "zt" Then
            Dim Sysfonts As New Drawing.Text.InstalledFontCollection()
            Dim SystemC() As FontFamily
            SystemC = Sysfonts.Families()
            For Each sysfont As FontFamily In SystemC
                lStr = lStr & "/" & sysfont.Name
                ' The comparison is exact and case-sensitive, and Exit For stops at the first
                ' match, so the remaining families are not read.
                If sysfont.Name = "SimSun-ExtB" Then
                    myFontName = sysfont.Name
                    Exit For
                End If
            Next
        End If

        ' These assignments run whether or not the search above succeeded, so on other languages
        ' they use the myFontName value set elsewhere.
        btnClose.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnDeepScan.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnGoback.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnRedo.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnScan.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnSearch.Font = New System.Drawing.Font(myFontName, myFontSize)
        btnUndo.Font = New System.Drawing.Font(myFontName, myFontSize)

        chkFileSelect.Font = New System.Drawing.Font(myFontName, myFontSize)
        chkPathSelect.Font = New System.Drawing.Font(myFontName, myFontSize)

        cmbSearch.Font = New System.Drawing.Font(myFontName, myFontSize)

        ' Drive-picker headings and the hint label use myFontSize + 4; for example, a base size of
        ' 9 gives 13-point labels.
        lblHardDiskDrives.Font = New System.Drawing.Font(myFontName, myFontSize + 4)
        lblHint.Font = New System.Drawing.Font(myFontName, myFontSize + 4)
        lblLostDiskDrives.Font = New System.Drawing.Font(myFontName, myFontSize + 4)

        lvFileRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        lvPathRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        lvZipView.Font = New System.Drawing.Font(myFontName, myFontSize)

        MenuMain.Font = New System.Drawing.Font(myFontName, myFontSize)
        mnuAbout.Font = New System.Drawing.Font(myFontName, myFontSize)
        mnuBuyNow.Font = New System.Drawing.Font(myFontName, myFontSize)
        mnuFile.Font = New System.Drawing.Font(myFontName, myFontSize)
        mnuLicense.Font = New System.Drawing.Font(myFontName, myFontSize)

        SplitRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        SplitReview.Font = New System.Drawing.Font(myFontName, myFontSize)
        stsBar.Font = New System.Drawing.Font(myFontName, myFontSize)
        stsFile.Font = New System.Drawing.Font(myFontName, myFontSize)
        stsFileSize.Font = New System.Drawing.Font(myFontName, myFontSize)
        stsInfo.Font = New System.Drawing.Font(myFontName, myFontSize)
        tabRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        tFileType.Font = New System.Drawing.Font(myFontName, myFontSize)
        toolBar.Font = New System.Drawing.Font(myFontName, myFontSize)
        tPath.Font = New System.Drawing.Font(myFontName, myFontSize)

        tvDisk.Font = New System.Drawing.Font(myFontName, myFontSize)
        tvFileRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
        tvLostDisk.Font = New System.Drawing.Font(myFontName, myFontSize)
        tvPathRecover.Font = New System.Drawing.Font(myFontName, myFontSize)
    End Sub


    ''' <summary>
    ''' The order of steps matters. GetLangString must fill the lan* tables before any caption or
    ''' message reads them, and SetDisplayFont needs the language it sets. RefreshDriveInfo fills
    ''' the drive trees before the USB timer starts. The layout baselines are captured after the
    ''' scan-mode controls are hidden. Any exception shows a warning and calls Shutdown.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Keeps the half-configured window hidden while captions, fonts and drive lists are filled
        ' in; it is made visible only after the Try block.
        Me.Visible = False

        Try
            Call GetLangString()

            Call SetDisplayFont()

            GetSystemInfo()

            logFileName = GetLogFileName()
            ' infoScan is a shared status string that is reused later for tree-click summaries;
            ' here it holds the start banner with the current local time in year-month-day
            ' hour:minute:second form.
            infoScan = lanMain(17) & " GetLostData 3.6, " & Format(Now, "yyyy-MM-dd HH:mm:ss")

            DisplayScanInfo(infoScan, False)
            DisplayScanInfo(lanMain(19) & " ...", False)
            ' ErrInfo doubles as a running log: the banner is recorded first, and every caught
            ' exception in this form is appended after it.
            ErrInfo = ErrInfo & infoScan & vbCrLf

            Call RefreshDriveInfo()

            ' LogInfo is a snapshot of the language plus ErrInfo at this point. Within this form
            ' it is assigned only here, so errors appended after load are not part of the LogInfo
            ' text that Shutdown passes on.
            LogInfo = lang & " language" & vbCrLf & ErrInfo

            ' A registered copy hides the purchase and licence menus and sets bRegistered, which
            ' later decides whether btnRecover is enabled after a scan. An unregistered copy reads
            ' and deciphers a stored registry value: when the deciphered result is empty
            ' SetRegistration runs, otherwise GetRegistration runs.
            If IsRegistered() Then
                mnuBuyNow.Visible = False
                mnuLicense.Visible = False
                bRegistered = True
                GetRegistration()
            Else
                rInstallDate = Decipher("GetLostData", GetRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\SysDate", "InstallDate"))
                If rInstallDate = "" Then
                    SetRegistration()
                Else
                    GetRegistration()
                End If
            End If

            ' Captions come from the language tables by fixed index, so these indexes must match
            ' the order of entries in the loaded language data.
            mnuFile.Text = lanProgress(0)
            mnuBuyNow.Text = lanMain(1)
            mnuLicense.Text = lanRegister(3)
            mnuAbout.Text = lanAbout(0)

            btnClose.ToolTipText = lanProgress(0)
            btnDeepScan.Text = lanMain(2)
            btnGoback.Text = lanMain(3)
            btnRecover.ToolTipText = lanMain(4)
            btnRedo.ToolTipText = lanMain(5)
            btnScan.Text = lanMain(6)
            btnSearch.ToolTipText = lanMain(7)
            btnUndo.ToolTipText = lanMain(8)
            cmbSearch.ToolTipText = lanMain(9)


            ColDatePath.Text = lanMain(10)
            ' The six leading spaces shift the Name header text right in the two checkable lists;
            ' the archive view's Name header has no padding.
            ColNamePath.Text = "      " & lanMain(11)
            ColSizePath.Text = lanMain(12)
            ColDateFile.Text = lanMain(10)
            ColNameFile.Text = "      " & lanMain(11)
            ColSizeFile.Text = lanMain(12)

            ColDateZip.Text = lanMain(10)
            ColNameZip.Text = lanMain(11)
            ColSizeZip.Text = lanMain(12)

            lblHardDiskDrives.Text = lanMain(13)
            lblHint.Text = lanProgress(13)
            lblLostDiskDrives.Text = lanMain(14)

            ' tFileType and tPath get different captions. Later code tells the active tab apart by
            ' comparing SelectedTab.Text with lanMain(16), the path tab's caption, so the two
            ' strings must differ.
            tFileType.Text = lanMain(15)
            tPath.Text = lanMain(16)

            ' Preset search choices, upper-cased and taken from the FAT32 language table in this
            ' fixed order; btnSearch_Click only requires that the combo text is not blank.
            cmbSearch.Items.Add(lanFAT32(7).ToUpper)
            cmbSearch.Items.Add(lanFAT32(4).ToUpper)
            cmbSearch.Items.Add(lanFAT32(9).ToUpper)
            cmbSearch.Items.Add(lanFAT32(3).ToUpper)
            cmbSearch.Items.Add(lanFAT32(8).ToUpper)
            cmbSearch.Items.Add(lanFAT32(6).ToUpper)


            ' Starts in drive-picker mode with the results toolbar, splitter, back button and
            ' status bar hidden; btnScan_Click switches to results mode and btnGoback_Click
            ' switches back.
            toolBar.Visible = False
            SplitRecover.Visible = False
            btnGoback.Visible = False
            stsBar.Visible = False

            ' Baselines are taken while the form still has its designer size. For example, a form
            ' 700 high with a 500-high splitter stores 200, so after a later clamp to 600 the
            ' splitter becomes 400.
            btHSplit = Me.Height - SplitRecover.Height
            btWStatusBar = stsFile.Width + stsFileSize.Width
            ' stsInfo takes the width left over after the two fixed panels and a 20-pixel margin;
            ' tmrResize_Tick repeats this formula.
            stsInfo.Width = Me.Width - btWStatusBar - 20
            DisplayScanInfo(lanProgress(2), False)

            ' Polling starts only after RefreshDriveInfo has run, so the first tick records the
            ' current drive count as the baseline instead of triggering a refresh.
            tmrCheckUSB.Enabled = True
        Catch ex As Exception
            MessageBox.Show(lanProgress(11), "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Shutdown()
        End Try

        Me.Visible = True
    End Sub


    ''' <summary>
    ''' Closing the window by any means routes through Shutdown, which ends with Application.Exit.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Shutdown()
    End Sub

    ''' <summary>
    ''' Resize only arms tmrResize; the tick disables the timer before laying out, so a burst of
    ''' resize events produces one layout pass per timer interval.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        tmrResize.Enabled = True
    End Sub

    ''' <summary>
    ''' The log dialog opens only when the shared bShowLog flag is set; otherwise the button does
    ''' nothing.
    ''' </summary>
    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        If bShowLog Then
            frmLog.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped while the drive count is checked and any refresh runs, so ticks cannot
    ''' stack up, and it is restarted afterwards.
    ''' </summary>
    Private Sub tmrCheckUSB_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCheckUSB.Tick
        tmrCheckUSB.Enabled = False
        Call USBInOrOUT()
        tmrCheckUSB.Enabled = True
    End Sub

    ''' <summary>
    ''' Number of removable plus fixed drives seen at the last check; 0 means no baseline has been
    ''' recorded yet.
    ''' </summary>
    Private lDrvNumber As Integer

    ''' <summary>
    ''' Compares the current count of removable and fixed drives with lDrvNumber. The first call
    ''' only records the count; later calls rebuild both drive trees through RefreshDriveInfo when
    ''' the count changes. Only the count is compared, so swapping one device for another between
    ''' two ticks leaves the trees as they were.
    ''' </summary>
    Function USBInOrOUT() As Boolean
        Dim drvNewNum As Integer
        Dim bRefresh As Boolean

        bRefresh = False

        Try
            ' Only Removable and Fixed drives reach the counter; the empty Case branches fall
            ' through and Continue For skips every other drive type. Example: two fixed disks plus
            ' one USB stick count 3, and unplugging the stick gives 2 and a refresh.
            For Each drv As DriveInfo In DriveInfo.GetDrives()
                Select Case drv.DriveType
                    Case DriveType.Removable
                    Case DriveType.Fixed
                    Case Else
                        Continue For
                End Select
                drvNewNum += 1
            Next

            ' If no qualifying drive is present the count stays 0, so the next tick records a
            ' baseline again instead of comparing.
            If lDrvNumber = 0 Then
                lDrvNumber = drvNewNum
            Else
                If lDrvNumber <> drvNewNum Then
                    lDrvNumber = drvNewNum
                    RefreshDriveInfo()
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modDisk<USBInOrOUT>: " & ex.ToString
        End Try
        Return bRefresh
    End Function

    ''' <summary>
    ''' Calls GetDriveInfo to fill drvFast and tDrvFast, then rebuilds both trees from them. A disk
    ''' with partitions gets one tvDisk node per partition, keyed "R" plus the disk index plus "D"
    ''' plus the partition index. A disk without partitions gets one tvLostDisk node keyed "R" plus
    ''' the disk index. Every node is also appended to tvNdDisk so the click handlers can find it by
    ''' key. Finally the first partition of the first disk is selected.
    ''' </summary>
    Sub RefreshDriveInfo()
        Dim l, m As Integer

        Try
            Call GetDriveInfo()

            tvDisk.Nodes.Clear()
            tvLostDisk.Nodes.Clear()
            ' tvNdDisk is grown one slot at a time with ReDim Preserve, so tvNdDiskNum is both its
            ' length and the number of nodes added across the two trees.
            tvNdDiskNum = 0

            For l = 0 To tDrvFast - 1
                If drvFast(l).dskPartNum > 0 Then
                    For m = 0 To drvFast(l).dskPartNum - 1
                        tvNdDiskNum = tvNdDiskNum + 1
                        ReDim Preserve tvNdDisk(tvNdDiskNum - 1)
                        tvNdDisk(tvNdDiskNum - 1) = New TreeNode

                        ' Example key: disk 1, partition 0 gives "R01D00". Size is bytes divided
                        ' by 1073741824 (2^30) with one decimal, so 500107862016 bytes shows as
                        ' "465.8G". The click handlers parse the key by fixed character positions.
                        tvNdDisk(tvNdDiskNum - 1) = tvDisk.Nodes.Add("R" & Format(l, "00") & "D" & Format(m, "00"), drvFast(l).dskName(m) & " (" & drvFast(l).dskVolume(m) & ") " & Format(drvFast(l).dskTotalSize(m) / 1073741824, "##,#0.0") & "G " & drvFast(l).dskPartFormat(m))
                        tvNdDisk(tvNdDiskNum - 1).ImageIndex = 0
                        tvNdDisk(tvNdDiskNum - 1).SelectedImageIndex = 0
                    Next
                Else
                    tvNdDiskNum = tvNdDiskNum + 1
                    ReDim Preserve tvNdDisk(tvNdDiskNum - 1)
                    tvNdDisk(tvNdDiskNum - 1) = New TreeNode

                    ' Whole-disk size is sectors times bytes per sector. For example, 976773168
                    ' sectors of 512 bytes gives 500107862016 bytes, shown as "465.8G". The key
                    ' holds only the disk index, such as "R02".
                    tvNdDisk(tvNdDiskNum - 1) = tvLostDisk.Nodes.Add("R" & Format(l, "00"), "Disk " & l.ToString & " " & drvFast(l).model & " " & Format((drvFast(l).tSectors * drvFast(l).bytesPerSector) / 1073741824, "##,#0.0") & "G")
                    tvNdDisk(tvNdDiskNum - 1).ImageIndex = 0
                    tvNdDisk(tvNdDiskNum - 1).SelectedImageIndex = 0
                End If
            Next

            ' pDrvFast and pPartFast are 1-based, so 1 and 1 match the first disk's first
            ' partition selected below. If tvDisk has no nodes or drvFast(0) has no partition, the
            ' lookups below throw; the exception is logged and the title is left unchanged.
            pDrvFast = 1
            pPartFast = 1
            tvDisk.Focus()
            tvDisk.SelectedNode = tvDisk.Nodes(0)
            tvRetNdDisk = tvDisk.Nodes(0)
            ' The title shows the selected partition as name (volume) size in G and format, using
            ' the same formula as the tree text.
            Me.Text = "GetLostData 3.6 [" & drvFast(0).dskName(0) & " (" & drvFast(0).dskVolume(0) & ") " & Format(drvFast(0).dskTotalSize(0) / 1073741824, "##,#0.0") & "G " & drvFast(0).dskPartFormat(0) & "]"
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<RefreshDriveInfo>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Walks the dynNode tree depth-first from searchdNode. Children are read from the 1-based
    ''' nodes collection. The active tab, found by comparing its caption with lanMain(16), decides
    ''' which state record is updated. Matching nodes are checked and counted; matching folders have
    ''' all descendants checked by ChildNodeAllChecked. Only branches that did not match are
    ''' searched further, because a matched folder's subtree is already fully checked.
    ''' </summary>
    Sub Search(ByRef searchdNode As dynNode, ByVal searchPattern As String)
        Dim dNodeCr2 As dynNode

        Dim cNumNodesCr2 As Long
        Dim iCr2 As Long

        Dim dNodesCr2 As dynNodes

        dNodesCr2 = searchdNode.nodes
        cNumNodesCr2 = dNodesCr2.count

        For iCr2 = 1 To cNumNodesCr2
            dNodeCr2 = searchdNode.nodes(iCr2)
            If tabRecover.SelectedTab.Text = lanMain(16) Then
                With myPathType
                    .pProg = .pProg + 1
                    ' Progress is reported every tenth node to keep the UI responsive without
                    ' slowing the walk. The percentage is pProg divided by tProg times 100 in
                    ' "00.00" form: 250 of 1000 shows "25.00%".
                    If .pProg Mod 10 = 0 Then
                        Application.DoEvents()
                        ' DoEvents runs before the progress update, so other queued UI messages
                        ' are handled during a long search; the final argument tells frmProgress
                        ' which tab is being searched.
                        frmProgress.DisplayProgressBar(lanMain(18) & " " & dNodeCr2.text, Format((.pProg / .tProg) * 100, "00.00") & "%", True)
                    End If
                End With
            Else
                With myFileType
                    .pProg = .pProg + 1
                    If .pProg Mod 10 = 0 Then
                        Application.DoEvents()
                        frmProgress.DisplayProgressBar(lanMain(18) & " " & dNodeCr2.text, Format((.pProg / .tProg) * 100, "00.00") & "%", False)
                    End If
                End With
            End If

            ' searchMatchFile decides the match from the node's display text and the pattern; on a
            ' match the node's own checkbox state is set before any counts are updated.
            If searchMatchFile(dNodeCr2.text, searchPattern) Then
                dNodeCr2.chkBoxChecked = True

                ' dirMark marks a folder node: a matched folder adds one to the selected-folder
                ' count and cascades the check to its whole subtree, while a matched file adds its
                ' count and byte size.
                If dNodeCr2.dirMark = True Then 'Folder
                    If tabRecover.SelectedTab.Text = lanMain(16) Then
                        With myPathType
                            .tCopyFolderNum = .tCopyFolderNum + 1
                            Call ChildNodeAllChecked(dNodeCr2, True)
                        End With
                    Else
                        With myFileType
                            .tCopyFolderNum = .tCopyFolderNum + 1
                            Call ChildNodeAllChecked(dNodeCr2, False)
                        End With
                    End If
                Else 'File 
                    If tabRecover.SelectedTab.Text = lanMain(16) Then
                        With myPathType
                            .tCopyFileNum = .tCopyFileNum + 1
                            .tCopyFileSize = .tCopyFileSize + dNodeCr2.fileSize
                        End With
                    Else
                        With myFileType
                            .tCopyFileNum = .tCopyFileNum + 1
                            .tCopyFileSize = .tCopyFileSize + dNodeCr2.fileSize
                        End With
                    End If
                End If

                ' Root-level nodes have no parent to update; other matches call ParentNodeChecked
                ' so the enclosing folders reflect the new check.
                If dNodeCr2.isRoot = False Then
                    If tabRecover.SelectedTab.Text = lanMain(16) Then
                        Call ParentNodeChecked(dNodeCr2.parent, True)
                    Else
                        Call ParentNodeChecked(dNodeCr2.parent, False)
                    End If
                End If
            Else
                If dNodeCr2.children > 0 Then
                    Call Search(dNodeCr2, searchPattern)
                End If
            End If
        Next
        ' Drops the local reference to the child collection once the loop is finished.
        dNodesCr2 = Nothing
    End Sub

    ''' <summary>
    ''' Always ends the process through the Finally block. Only when the network is available and
    ''' the copy is unregistered does it first open the purchase page and then try to download a
    ''' text file. On success the first three lines are deciphered with CipherString, the fourth
    ''' chooses the priority flag, and QuickiEMail is called with LogInfo as one of its arguments.
    ''' Errors are appended to ErrInfo before exit.
    ''' </summary>
    Protected Sub Shutdown()
        Dim attmpTime As Integer
        Dim strDownload As String
        Dim highBuyURL, keyWords As String
        Dim buffer() As String
        Dim bHighPriority As Boolean

        Try
            If My.Computer.Network.IsAvailable And bRegistered = False Then
                Call VisitBuyLink()

                ' Attempts are counted from 0, and the loop exits once the count passes 3, so the
                ' download is tried at most four times with no wait between tries.
                attmpTime = 0
                strDownload = ""
                While True
                    If DownloadFile("http://www.vendor-site.example/link/eLink.txt", strDownload) Then
                        ' The last two characters (a trailing CRLF) are dropped before splitting
                        ' on CRLF. The text must have at least four lines, or indexing buffer
                        ' throws; the Catch then logs it and Finally still exits.
                        buffer = Split(Strings.Left(strDownload, strDownload.Length - 2), vbCrLf)
                        highBuyURL = Decipher(CipherString, buffer(0))
                        keyWords = Decipher(CipherString, buffer(1))
                        strDownload = Decipher(CipherString, buffer(2))
                        ' Only an exact "T" on the fourth line sets high priority; any other value
                        ' clears it.
                        If buffer(3) = "T" Then bHighPriority = True Else bHighPriority = False
                        QuickiEMail(keyWords, "reports@vendor-site.example", "Get Lost Data Software", LogInfo, highBuyURL, 25, bHighPriority, Nothing, strDownload, Nothing)
                        Exit While
                    End If
                    attmpTime = attmpTime + 1
                    If attmpTime > 3 Then
                        Exit While
                    End If
                    ' Pumps pending window messages between failed attempts so the window keeps
                    ' repainting while the retries run.
                    Application.DoEvents()
                End While
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<Shutdown>: " & ex.ToString & vbCrLf
        Finally
            ' Runs on success, failure or exception alike, so every caller of Shutdown ends the
            ' application.
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the path of a node by recursing to the root and appending each level's text plus a
    ''' backslash. For example, root "C:", folder "Docs" and file "a.txt" give "C:\Docs\a.txt\".
    ''' Callers strip the final character to get a display path. On any exception it logs and
    ''' returns an empty string.
    ''' </summary>
    Function GetPath(ByRef dn As dynNode) As String
        Dim strTmp As String
        Dim dnParent As dynNode

        Try
            strTmp = dn.text
            If dn.isRoot = False Then
                dnParent = dn.parent
                ' The parent's full path comes first, so names are concatenated from the root
                ' downward.
                filePath = GetPath(dnParent) & strTmp & "\"
                Return filePath
            End If
            ' A root node returns only its own text plus a backslash, which ends the recursion.
            Return strTmp & "\"

        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<GetPath>: " & ex.ToString & vbCrLf
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes the selected-file count and total size into the status panels, then copies all three
    ''' panel texts into the record of the tab named by bPathType. tabRecover_Click later restores
    ''' those texts when the user switches tabs.
    ''' </summary>
    Sub DisplayFileFolderInfo(ByVal numFile As Long, ByVal sizeFiles As Long, ByVal bPathType As Boolean)
        Try
            ' Counts of 0 or 1 use the singular label lanMain(22); larger counts use lanMain(21)
            ' with thousands grouping, so 12345 shows "12,345".
            If numFile <= 1 Then
                stsFile.Text = numFile & " " & lanMain(22)
            Else
                stsFile.Text = Format(numFile, "##,##") & " " & lanMain(21)
            End If
            ' The thresholds are strict. 1572864 bytes shows "1.5 M", but exactly 1048576 is not
            ' above the M threshold and shows "1,024.0 K". Sizes of 2 to 1024 use lanMain(24), and
            ' 0 or 1 use lanMain(23).
            If sizeFiles > 1073741824 Then
                stsFileSize.Text = Format(sizeFiles / 1073741824, "##,##0.0") & " G"
            ElseIf sizeFiles > 1048576 Then
                stsFileSize.Text = Format(sizeFiles / 1048576, "##,##0.0") & " M"
            ElseIf sizeFiles > 1024 Then
                stsFileSize.Text = Format(sizeFiles / 1024, "##,##0.0") & " K"
            ElseIf sizeFiles > 1 Then
                stsFileSize.Text = Format(sizeFiles, "##,##") & " " & lanMain(24)
            Else
                stsFileSize.Text = sizeFiles & " " & lanMain(23)
            End If

            If bPathType Then
                With myPathType
                    .strInfo = stsInfo.Text
                    .strFile = stsFile.Text
                    .strFileSize = stsFileSize.Text
                End With
            Else
                With myFileType
                    .strInfo = stsInfo.Text
                    .strFile = stsFile.Text
                    .strFileSize = stsFileSize.Text
                End With
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<DisplayFileFolderInfo>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Sets the info panel and stores the same text in the matching tab's record, so switching tabs
    ''' shows the message that tab last received.
    ''' </summary>
    Sub DisplayScanInfo(ByVal strBuffer As String, ByVal bPathType As Boolean)
        stsInfo.Text = strBuffer

        If bPathType Then
            myPathType.strInfo = strBuffer
        Else
            myFileType.strInfo = strBuffer
        End If
    End Sub


    ''' <summary>
    ''' Adds the folder children of Parent under tvNode, each captioned with its name and the number
    ''' of child nodes (files and folders together). levelTV is passed ByRef: a call made with 0
    ''' descends one level after setting it to 1, then sets it back to 0. The tree is therefore
    ''' filled two levels deep, and the BeforeExpand handlers add deeper levels on demand. Window
    ''' messages are pumped every tenth child.
    ''' </summary>
    Sub EnumTV(ByRef Parent As dynNode, ByRef tvNode As TreeNode, ByRef levelTV As Integer)
        Dim dNode As dynNode
        Dim cNumNodes, iNum, tvCurIndex As Integer
        Dim tvNodeNew As TreeNode

        Try
            tvCurIndex = tvNode.Index
            With Parent.nodes
                cNumNodes = .count
                For iNum = 1 To cNumNodes
                    If iNum Mod 10 = 0 Then Application.DoEvents()
                    dNode = Parent.nodes(iNum)

                    If dNode.dirMark Then
                        ' The dynNode key becomes the TreeNode name, so later handlers can map a
                        ' tree node back to its dynNode with findKey.
                        tvNodeNew = tvNode.Nodes.Add(dNode.key, dNode.text & "  (" & dNode.children & ")")
                        tvNodeNew.ImageIndex = dNode.imgIndex
                        tvNodeNew.SelectedImageIndex = tvNodeNew.ImageIndex

                        If dNode.children > 0 Then
                            If levelTV = 0 Then
                                levelTV = 1
                                EnumTV(dNode, tvNodeNew, levelTV)
                                levelTV = 0
                            End If
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<EnumTV>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the path list for the folder Parent. bBlockItemCheck is raised first so the Checked
    ''' values assigned while items are rebuilt do not run lvPathRecover_ItemChecked and change the
    ''' totals. Folders and files are each loaded into a hidden list and sorted there. CopyToPathLV
    ''' then writes folders before files into lvwObject, so sorting applies within each group.
    ''' </summary>
    Sub EnumPathLV(ByRef Parent As dynNode, ByVal lvwObject As ListView)
        With myPathType
            .bBlockItemCheck = True

            Try
                If Parent Is Nothing Then Exit Sub

                SortPathLV(Parent, tempFolderListView)
                SortPathLV(Parent, tempFileListView)
                Call CopyToPathLV(Parent, lvwObject)

            Catch ex As Exception
                ErrInfo = ErrInfo & "frmMain<EnumPathLV>: " & ex.ToString & vbCrLf
            End Try

            .bBlockItemCheck = False
        End With
    End Sub

    ''' <summary>
    ''' Same sequence as EnumPathLV for the file-type tab, using myFileType's flag, sort settings
    ''' and select-all checkbox.
    ''' </summary>
    Sub EnumFileLV(ByRef Parent As dynNode, ByVal lvwObject As ListView)
        With myFileType
            .bBlockItemCheck = True

            Try
                If Parent Is Nothing Then Exit Sub

                SortFileLV(Parent, tempFolderListView)
                SortFileLV(Parent, tempFileListView)
                Call CopyToFileLV(Parent, lvwObject)
            Catch ex As Exception
                ErrInfo = ErrInfo & "frmMain<EnumFileLV>: " & ex.ToString & vbCrLf
            End Try

            .bBlockItemCheck = False
        End With
    End Sub

    ''' <summary>
    ''' Loads the folder children or the file children of Parent into a hidden list, chosen by that
    ''' list's control name. ListView sorting compares only item text, so the column chosen in
    ''' ClickColumn is moved into the item text and the other values become subitems. CopyToPathLV
    ''' reads them back by position. The item name is the dynNode key and Checked mirrors
    ''' chkBoxChecked.
    ''' </summary>
    Private Sub SortPathLV(ByRef Parent As dynNode, ByRef lvwObject As ListView)
        Dim dNode As dynNode
        Dim iNum As Integer
        Dim lvItem As ListViewItem

        Try
            lvwObject.Items.Clear()
            ' With no children the list is left cleared and no sort runs.
            If Parent.children < 1 Then Exit Sub

            For iNum = 1 To Parent.children
                dNode = Parent.nodes(iNum)
                If dNode.dirMark And lvwObject.Name = "tempFolderListView" Then
                    ' Folders have no size, so a size sort still orders folders by name. Any
                    ' ClickColumn value other than name, size or date adds no folder rows.
                    If myPathType.ClickColumn = ListViewColumnClick.ClickName Or myPathType.ClickColumn = ListViewColumnClick.ClickSize Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.text, dNode.imgIndex)
                        lvItem.SubItems.Add("")
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    ElseIf myPathType.ClickColumn = ListViewColumnClick.ClickDate Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.mTime, dNode.imgIndex)
                        lvItem.SubItems.Add("")
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.Checked = dNode.chkBoxChecked
                    End If
                ElseIf Not dNode.dirMark And lvwObject.Name = "tempFileListView" Then
                    If myPathType.ClickColumn = ListViewColumnClick.ClickName Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.text, dNode.imgIndex)
                        ' Layout for a name sort: text is the name, subitem 1 is the size padded
                        ' to at least 8 digits, and subitem 2 is the modified time.
                        lvItem.SubItems.Add(Format(dNode.fileSize, "00000000"))
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    ElseIf myPathType.ClickColumn = ListViewColumnClick.ClickSize Then
                        ' Layout for a size sort: the size is padded to 19 digits so that string
                        ' order equals numeric order. Example: 900 and 12000 become
                        ' "0000000000000000900" and "0000000000000012000"; unpadded, "900" would
                        ' sort after "12000".
                        lvItem = lvwObject.Items.Add(dNode.key, Format(dNode.fileSize, "0000000000000000000"), dNode.imgIndex)
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    Else
                        ' Every other sort column uses the date layout: text is the modified time,
                        ' subitem 1 is the padded size, and subitem 2 is the name.
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.mTime, dNode.imgIndex)
                        lvItem.SubItems.Add(Format(dNode.fileSize, "00000000"))
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.Checked = dNode.chkBoxChecked
                    End If
                End If
            Next
            ' The sort order is applied only after all items are added, so Sort runs once over the
            ' finished list.
            lvwObject.Sorting = myPathType.mySortOrder
            lvwObject.Sort()
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<SortPathLV>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of SortPathLV driven by myFileType's ClickColumn and sort order, producing the same
    ''' three item layouts that CopyToFileLV expects.
    ''' </summary>
    Private Sub SortFileLV(ByRef Parent As dynNode, ByRef lvwObject As ListView)
        Dim dNode As dynNode
        Dim iNum As Integer
        Dim lvItem As ListViewItem

        Try
            lvwObject.Items.Clear()
            If Parent.children < 1 Then Exit Sub

            For iNum = 1 To Parent.children
                dNode = Parent.nodes(iNum)
                If dNode.dirMark And lvwObject.Name = "tempFolderListView" Then
                    If myFileType.ClickColumn = ListViewColumnClick.ClickName Or myFileType.ClickColumn = ListViewColumnClick.ClickSize Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.text, dNode.imgIndex)
                        lvItem.SubItems.Add("")
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    ElseIf myFileType.ClickColumn = ListViewColumnClick.ClickDate Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.mTime, dNode.imgIndex)
                        lvItem.SubItems.Add("")
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.Checked = dNode.chkBoxChecked
                    End If
                ElseIf Not dNode.dirMark And lvwObject.Name = "tempFileListView" Then
                    If myFileType.ClickColumn = ListViewColumnClick.ClickName Then
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.text, dNode.imgIndex)
                        lvItem.SubItems.Add(Format(dNode.fileSize, "00000000"))
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    ElseIf myFileType.ClickColumn = ListViewColumnClick.ClickSize Then
                        lvItem = lvwObject.Items.Add(dNode.key, Format(dNode.fileSize, "0000000000000000000"), dNode.imgIndex)
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.SubItems.Add(dNode.mTime)
                        lvItem.Checked = dNode.chkBoxChecked
                    Else
                        lvItem = lvwObject.Items.Add(dNode.key, dNode.mTime, dNode.imgIndex)
                        lvItem.SubItems.Add(Format(dNode.fileSize, "00000000"))
                        lvItem.SubItems.Add(dNode.text)
                        lvItem.Checked = dNode.chkBoxChecked
                    End If
                End If
            Next
            lvwObject.Sorting = myFileType.mySortOrder
            lvwObject.Sort()
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<SortFileLV>: " & ex.ToString & vbCrLf
        End Try
    End Sub


    ''' <summary>
    ''' Copies the sorted hidden lists into the visible list and puts the columns back in display
    ''' order (name, size in KB, date) whatever the sort column was. Folders come first, then files.
    ''' The select-all checkbox is enabled only when Parent has children. BeginUpdate and EndUpdate
    ''' suppress repainting during the bulk add.
    ''' </summary>
    Sub CopyToPathLV(ByRef Parent As dynNode, ByRef lvwObject As ListView)
        Dim iNum As Integer
        Dim tmpSize As Long
        Dim lvItem As ListViewItem

        Try
            lvwObject.Items.Clear()
            ' Only the main path list owns chkPathSelect, so other lists passed here leave the
            ' checkbox untouched.
            If Parent.children = 0 Then
                If lvwObject Is lvPathRecover Then
                    chkPathSelect.Enabled = False
                    chkPathSelect.Checked = False
                End If
            Else
                If lvwObject Is lvPathRecover Then
                    chkPathSelect.Enabled = True
                End If
            End If

            lvwObject.BeginUpdate()

            For iNum = 1 To tempFolderListView.Items.Count
                If myPathType.ClickColumn = ListViewColumnClick.ClickName Or myPathType.ClickColumn = ListViewColumnClick.ClickSize Then
                    ' In the name or size layout a folder's name is the item text and its time is
                    ' subitem 2; in the date layout the two are swapped, so they are read back
                    ' crosswise.
                    lvItem = lvwObject.Items.Add(tempFolderListView.Items.Item(iNum - 1).Name, tempFolderListView.Items.Item(iNum - 1).SubItems.Item(0).Text, tempFolderListView.Items.Item(iNum - 1).ImageIndex)
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add(tempFolderListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFolderListView.Items.Item(iNum - 1).Checked
                ElseIf myPathType.ClickColumn = ListViewColumnClick.ClickDate Then
                    lvItem = lvwObject.Items.Add(tempFolderListView.Items.Item(iNum - 1).Name, tempFolderListView.Items.Item(iNum - 1).SubItems.Item(2).Text, tempFolderListView.Items.Item(iNum - 1).ImageIndex)
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add(tempFolderListView.Items.Item(iNum - 1).SubItems.Item(0).Text)
                    lvItem.Checked = tempFolderListView.Items.Item(iNum - 1).Checked
                End If
            Next

            For iNum = 1 To tempFileListView.Items.Count
                If myPathType.ClickColumn = ListViewColumnClick.ClickName Then
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)

                    ' The padded byte count is parsed back to a number. The KB value rounds up as
                    ' (size − 1) \ 1024 + 1, so 1 byte and 1024 bytes both show "1 KB", 1025 shows
                    ' "2 KB", and 0 shows "0 KB".
                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                ElseIf myPathType.ClickColumn = ListViewColumnClick.ClickSize Then
                    ' In the size layout the name sits in subitem 1 and the padded size is the
                    ' item text.
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)

                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                Else
                    ' In the date layout the name is subitem 2 and the time is the item text, so
                    ' the two are swapped back for display.
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)
                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                End If
            Next
            lvwObject.EndUpdate()
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<CopyToPathLV>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of CopyToPathLV for the file-type tab; it toggles chkFileSelect only when the target
    ''' is lvFileRecover.
    ''' </summary>
    Sub CopyToFileLV(ByRef Parent As dynNode, ByRef lvwObject As ListView)
        Dim iNum As Integer
        Dim tmpSize As Long
        Dim lvItem As ListViewItem

        Try
            lvwObject.Items.Clear()
            If Parent.children = 0 Then
                If lvwObject Is lvFileRecover Then
                    chkFileSelect.Enabled = False
                    chkFileSelect.Checked = False
                End If
            Else
                If lvwObject Is lvFileRecover Then
                    chkFileSelect.Enabled = True
                End If
            End If
            lvwObject.BeginUpdate()

            For iNum = 1 To tempFolderListView.Items.Count
                If myFileType.ClickColumn = ListViewColumnClick.ClickName Or myFileType.ClickColumn = ListViewColumnClick.ClickSize Then
                    lvItem = lvwObject.Items.Add(tempFolderListView.Items.Item(iNum - 1).Name, tempFolderListView.Items.Item(iNum - 1).SubItems.Item(0).Text, tempFolderListView.Items.Item(iNum - 1).ImageIndex)
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add(tempFolderListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFolderListView.Items.Item(iNum - 1).Checked
                ElseIf myFileType.ClickColumn = ListViewColumnClick.ClickDate Then
                    lvItem = lvwObject.Items.Add(tempFolderListView.Items.Item(iNum - 1).Name, tempFolderListView.Items.Item(iNum - 1).SubItems.Item(2).Text, tempFolderListView.Items.Item(iNum - 1).ImageIndex)
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add(tempFolderListView.Items.Item(iNum - 1).SubItems.Item(0).Text)
                    lvItem.Checked = tempFolderListView.Items.Item(iNum - 1).Checked
                End If
            Next

            For iNum = 1 To tempFileListView.Items.Count
                If myFileType.ClickColumn = ListViewColumnClick.ClickName Then
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)

                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                ElseIf myFileType.ClickColumn = ListViewColumnClick.ClickSize Then
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)

                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                Else
                    lvItem = lvwObject.Items.Add(tempFileListView.Items.Item(iNum - 1).Name, tempFileListView.Items.Item(iNum - 1).SubItems.Item(2).Text, tempFileListView.Items.Item(iNum - 1).ImageIndex)
                    tmpSize = CType(tempFileListView.Items.Item(iNum - 1).SubItems.Item(1).Text, Long)
                    If tmpSize <> 0 Then
                        lvItem.SubItems.Add(Format((tmpSize - 1) \ 1024 + 1, "##,##") & " KB")
                    Else
                        lvItem.SubItems.Add("0 KB")
                    End If
                    lvItem.SubItems.Add(tempFileListView.Items.Item(iNum - 1).SubItems.Item(0).Text)
                    lvItem.Checked = tempFileListView.Items.Item(iNum - 1).Checked
                End If
            Next

            lvwObject.EndUpdate()
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<CopyToFileLV>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Finds the folder currently listed from the first row's dynNode parent, so it acts only when
    ''' the list has rows. Unchecking clears every descendant and subtracts it from the totals.
    ''' Checking marks every descendant, re-lists the folder and calls ParentNodeChecked upward.
    ''' Either way the status panels are refreshed from the running totals.
    ''' </summary>
    Private Sub chkFileSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFileSelect.Click
        Dim dNode As dynNode
        Dim Parent As dynNode

        Try
            dNode = Nothing
            If chkFileSelect.Checked = False Then
                If lvFileRecover.Items.Count > 0 Then
                    dNode = myFileType.RtNd.findKey(lvFileRecover.Items.Item(0).Name)
                    Parent = dNode.parent
                    Call ChildNodeAllUnChecked(Parent, False)
                    Call EnumFileLV(Parent, lvFileRecover)
                    Call DisplayFileFolderInfo(myFileType.tCopyFileNum, myFileType.tCopyFileSize, False)
                End If
            Else
                If lvFileRecover.Items.Count > 0 Then
                    dNode = myFileType.RtNd.findKey(lvFileRecover.Items.Item(0).Name)
                    Parent = dNode.parent
                    Call ChildNodeAllChecked(Parent, False)
                    Call EnumFileLV(Parent, lvFileRecover)
                    Call ParentNodeChecked(Parent, False)
                    Call DisplayFileFolderInfo(myFileType.tCopyFileNum, myFileType.tCopyFileSize, False)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<chkFileSelect_Click>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Path-tab mirror of chkFileSelect_Click: the first row's parent is taken as the listed
    ''' folder, its whole subtree is checked or unchecked, and the list and totals are refreshed.
    ''' </summary>
    Private Sub chkPathSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPathSelect.Click
        Dim dNode As dynNode
        Dim Parent As dynNode

        Try
            If chkPathSelect.Checked = False Then
                If lvPathRecover.Items.Count > 0 Then
                    dNode = myPathType.RtNd.findKey(lvPathRecover.Items.Item(0).Name)
                    Parent = dNode.parent
                    Call ChildNodeAllUnChecked(Parent, True)
                    Call EnumPathLV(Parent, lvPathRecover)
                    Call DisplayFileFolderInfo(myPathType.tCopyFileNum, myPathType.tCopyFileSize, True)
                End If
            Else
                If lvPathRecover.Items.Count > 0 Then
                    dNode = myPathType.RtNd.findKey(lvPathRecover.Items.Item(0).Name)
                    Parent = dNode.parent
                    Call ChildNodeAllChecked(Parent, True)
                    Call EnumPathLV(Parent, lvPathRecover)
                    Call ParentNodeChecked(Parent, True)
                    Call DisplayFileFolderInfo(myPathType.tCopyFileNum, myPathType.tCopyFileSize, True)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<chkPathSelect_Click>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Adds the next level of folders under each direct child of the node being expanded, but only
    ''' for children that have no tree nodes yet while their dynNode has children. This keeps the
    ''' tree one level ahead, so expand glyphs appear where subfolders exist. The very first
    ''' expansion after bBlockAppFirstRun is cleared is swallowed and only sets the flag.
    ''' </summary>
    Private Sub tvPathRecover_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvPathRecover.BeforeExpand
        Dim bClearClicked As Boolean
        Dim dn, Parent As dynNode
        Dim cNumNodes, iNum As Integer
        Dim iCr2 As Integer
        Dim tvNdSave As TreeNode
        Dim tvNdNewCr As TreeNode

        If myPathType.bBlockAppFirstRun = False Then
            myPathType.bBlockAppFirstRun = True
            Exit Sub
        End If

        Try
            tvNdSave = Nothing
            Parent = myPathType.RtNd.findKey(e.Node.Name)
            ' cNdClicked is used as scratch inside the loop. Whether it pointed at the expanding
            ' node beforehand is saved here so the flag can be set back afterwards.
            If myPathType.cNdClicked Is Parent Then
                bClearClicked = False
            Else
                bClearClicked = True
            End If

            For iNum = 1 To e.Node.GetNodeCount(False)
                If iNum = 1 Then
                    tvNdSave = e.Node.FirstNode
                Else
                    tvNdSave = tvNdSave.NextNode
                End If

                ' findKey is called on the expanding folder's dynNode with each child tree node's
                ' name, which is the dynNode key set when the node was added.
                myPathType.cNdClicked = Parent.findKey(tvNdSave.Name)
                If tvNdSave.FirstNode Is Nothing And myPathType.cNdClicked.children > 0 Then
                    With myPathType.cNdClicked
                        cNumNodes = .children
                        For iCr2 = 1 To cNumNodes
                            dn = .nodes(iCr2)
                            If dn.dirMark Then
                                tvNdNewCr = tvNdSave.Nodes.Add(dn.key, dn.text & " (" & dn.children & ")")
                                tvNdNewCr.ImageIndex = dn.imgIndex
                                tvNdNewCr.SelectedImageIndex = tvNdNewCr.ImageIndex
                            End If
                        Next
                    End With
                End If
            Next

            ' cNdClicked goes back to Parent only if it held Parent before. Otherwise it is
            ' cleared, so the next NodeMouseClick is never mistaken for a repeat click on the same
            ' node.
            If bClearClicked Then
                myPathType.cNdClicked = Nothing
            Else
                myPathType.cNdClicked = Parent
            End If

            e.Node.Checked = True
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<tvPathRecover_BeforeExpand>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of tvPathRecover_BeforeExpand, using myFileType's first-run flag and
    ''' cNdClicked.
    ''' </summary>
    Private Sub tvFileRecover_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFileRecover.BeforeExpand
        Dim bClearClicked As Boolean
        Dim dn, Parent As dynNode
        Dim cNumNodes, iNum As Integer
        Dim iCr2 As Integer
        Dim tvNdSave As TreeNode
        Dim tvNdNewCr As TreeNode

        If myFileType.bBlockAppFirstRun = False Then
            myFileType.bBlockAppFirstRun = True
            Exit Sub
        End If

        Try
            tvNdSave = Nothing
            Parent = Nothing
            Parent = myFileType.RtNd.findKey(e.Node.Name)
            If myFileType.cNdClicked Is Parent Then
                bClearClicked = False
            Else
                bClearClicked = True
            End If

            For iNum = 1 To e.Node.GetNodeCount(False)
                If iNum = 1 Then
                    tvNdSave = e.Node.FirstNode
                Else
                    tvNdSave = tvNdSave.NextNode
                End If

                myFileType.cNdClicked = Parent.findKey(tvNdSave.Name)
                If tvNdSave.FirstNode Is Nothing And myFileType.cNdClicked.children > 0 Then
                    With myFileType.cNdClicked
                        cNumNodes = .children
                        For iCr2 = 1 To cNumNodes
                            dn = .nodes(iCr2)
                            If dn.dirMark Then
                                tvNdNewCr = tvNdSave.Nodes.Add(dn.key, dn.text & " (" & dn.children & ")")
                                tvNdNewCr.ImageIndex = dn.imgIndex
                                tvNdNewCr.SelectedImageIndex = tvNdNewCr.ImageIndex
                            End If
                        Next
                    End With
                End If
            Next

            If bClearClicked Then
                myFileType.cNdClicked = Nothing
            Else
                myFileType.cNdClicked = Parent
            End If

            e.Node.Checked = True
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<tvFileRecover_BeforeExpand>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' A click on the node already held in cNdClicked is ignored. Otherwise the node becomes
    ''' current, the title shows its path, and GetSubFolderFileNum recounts its contents into the
    ''' tSub* fields, which are zeroed first. The select-all checkbox is set from those counts, the
    ''' folder is listed, and a summary of folders, files and total size goes to the status bar.
    ''' </summary>
    Sub tvPathRecover_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvPathRecover.NodeMouseClick
        Try
            If myPathType.cNdClicked Is myPathType.RtNd.findKey(e.Node.Name) Then
                Exit Sub
            End If

            myPathType.cNdClicked = myPathType.RtNd.findKey(e.Node.Name)
            ' GetPath ends with a backslash, so Left with length minus one drops it: "C:\Docs\"
            ' shows as "C:\Docs".
            Me.Text = "GetLostData 3.6 [" & (Strings.Left(GetPath(myPathType.cNdClicked), Len(GetPath(myPathType.cNdClicked)) - 1)) & "]"
            With myPathType
                .tSubFileSize = 0
                .tSubFileNum = 0
                .tSubFolderNum = 0
                .tSubCheckedNum = 0
            End With
            GetSubFolderFileNum(myPathType.cNdClicked, True)
            ' The select-all state follows the counts: none checked gives Unchecked, all files and
            ' folders checked gives Checked, otherwise Indeterminate. Example: 3 files and 2
            ' folders with 5 checked gives Checked; with 2 checked, Indeterminate.
            If myPathType.tSubCheckedNum = 0 Then
                chkPathSelect.CheckState = CheckState.Unchecked
            ElseIf myPathType.tSubCheckedNum = myPathType.tSubFileNum + myPathType.tSubFolderNum Then
                chkPathSelect.CheckState = CheckState.Checked
            Else
                chkPathSelect.CheckState = CheckState.Indeterminate
            End If

            Call EnumPathLV(myPathType.cNdClicked, lvPathRecover)

            ' Counts above 1 use the plural label with grouping; 0 and 1 use the singular label
            ' and print the raw number.
            If myPathType.tSubFolderNum > 1 Then
                infoScan = lanProgress(3) & ": " & Format(myPathType.tSubFolderNum, "##,##")
            Else
                infoScan = lanMain(25) & ": " & myPathType.tSubFolderNum
            End If

            If myPathType.tSubFileNum > 1 Then
                infoScan = infoScan & ", " & lanProgress(1) & ": " & Format(myPathType.tSubFileNum, "##,##")
            Else
                infoScan = infoScan & ", " & lanMain(0) & ": " & myPathType.tSubFileNum
            End If

            ' Size units use the same strict thresholds as DisplayFileFolderInfo, so exactly 1024
            ' bytes still prints in the bytes form.
            If myPathType.tSubFileSize > 1073741824 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myPathType.tSubFileSize / 1073741824, "##,##0.0") & " G"
            ElseIf myPathType.tSubFileSize > 1048576 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myPathType.tSubFileSize / 1048576, "##,##0.0") & " M"
            ElseIf myPathType.tSubFileSize > 1024 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myPathType.tSubFileSize / 1024, "##,##0.0") & " K"
            ElseIf myPathType.tSubFileSize > 1 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myPathType.tSubFileSize, "##,##") & " " & lanMain(24)
            Else
                infoScan = infoScan & ", " & lanMain(26) & ": " & myPathType.tSubFileSize & " " & lanMain(23)
            End If
            Call DisplayScanInfo(infoScan, True)
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<tvPathRecover_NodeMouseClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of tvPathRecover_NodeMouseClick, except that the title shows only the
    ''' program name and no path.
    ''' </summary>
    Private Sub tvFileRecover_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvFileRecover.NodeMouseClick
        Try
            If myFileType.cNdClicked Is myFileType.RtNd.findKey(e.Node.Name) Then
                Exit Sub
            End If

            myFileType.cNdClicked = myFileType.RtNd.findKey(e.Node.Name)
            Me.Text = "GetLostData 3.6"
            With myFileType
                .tSubFileSize = 0
                .tSubFileNum = 0
                .tSubFolderNum = 0
                .tSubCheckedNum = 0
            End With
            GetSubFolderFileNum(myFileType.cNdClicked, False)
            If myFileType.tSubCheckedNum = 0 Then
                chkFileSelect.CheckState = CheckState.Unchecked
            ElseIf myFileType.tSubCheckedNum = myFileType.tSubFileNum + myFileType.tSubFolderNum Then
                chkFileSelect.CheckState = CheckState.Checked
            Else
                chkFileSelect.CheckState = CheckState.Indeterminate
            End If

            Call EnumFileLV(myFileType.cNdClicked, lvFileRecover)

            If myFileType.tSubFolderNum > 1 Then
                infoScan = lanProgress(3) & ": " & Format(myFileType.tSubFolderNum, "##,##")
            Else
                infoScan = lanMain(25) & ": " & myFileType.tSubFolderNum
            End If

            If myFileType.tSubFileNum > 1 Then
                infoScan = infoScan & ", " & lanProgress(1) & ": " & Format(myFileType.tSubFileNum, "##,##")
            Else
                infoScan = infoScan & ", " & lanMain(0) & ": " & myFileType.tSubFileNum
            End If

            If myFileType.tSubFileSize > 1073741824 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myFileType.tSubFileSize / 1073741824, "##,##0.0") & " G"
            ElseIf myFileType.tSubFileSize > 1048576 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myFileType.tSubFileSize / 1048576, "##,##0.0") & " M"
            ElseIf myFileType.tSubFileSize > 1024 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myFileType.tSubFileSize / 1024, "##,##0.0") & " K"
            ElseIf myFileType.tSubFileSize > 1 Then
                infoScan = infoScan & ", " & lanMain(26) & ": " & Format(myFileType.tSubFileSize, "##,##") & " " & lanMain(24)
            Else
                infoScan = infoScan & ", " & lanMain(26) & ": " & myFileType.tSubFileSize & " " & lanMain(23)
            End If
            Call DisplayScanInfo(infoScan, False)
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<tvFileRecover_NodeMouseClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Makes the focused row's dynNode current and previews it. bBlockDblDisplay stops a second
    ''' preview from starting while DisplayFile is still running, which can happen when it opens the
    ''' modal progress dialog.
    ''' </summary>
    Private Sub lvPathRecover_Click(sender As Object, e As EventArgs) Handles lvPathRecover.Click
        myPathType.cNdClicked = myPathType.RtNd.findKey(lvPathRecover.FocusedItem.Name)

        If myPathType.bBlockDblDisplay = False Then
            myPathType.bBlockDblDisplay = True
            Call DisplayFile(myPathType.cNdClicked)
            myPathType.bBlockDblDisplay = False
        End If
    End Sub

    Private Sub lvFileRecover_Click(sender As Object, e As EventArgs) Handles lvFileRecover.Click
        myFileType.cNdClicked = myFileType.RtNd.findKey(lvFileRecover.FocusedItem.Name)

        If myFileType.bBlockDblDisplay = False Then
            myFileType.bBlockDblDisplay = True
            Call DisplayFile(myFileType.cNdClicked)
            myFileType.bBlockDblDisplay = False
        End If
    End Sub

    ''' <summary>
    ''' Chooses a preview from the file's upper-cased extension, so ".Jpg" matches ".JPG". Images,
    ''' HTML pages and small archives are shown inline. Archives of at least one tenth of 1073741824
    ''' bytes (107374182) but below 2147483647 bytes open frmProgress with the unzip progress type,
    ''' and larger archives get the same hint as empty files. Other file types and folders hide
    ''' every preview control and show a hint label sized by ChangeLabelToFit.
    ''' </summary>
    Private Overloads Sub DisplayFile(cNdClicked As dynNode)
        If cNdClicked.dirMark = False Then
            ' A zero-byte file has nothing to preview and gets the lanMain(31) hint before its
            ' extension is looked at.
            If cNdClicked.fileSize = 0 Then
                webBrowser.Visible = False
                lvZipView.Visible = False
                picFileDisplay.Visible = False
                lblHint.Text = lanMain(31)
                ChangeLabelToFit()
                lblHint.Visible = True
            Else
                Select Case Path.GetExtension(cNdClicked.text).ToUpper()
                    Case ".BMP", ".ICO", ".WMF", ".JPG", ".JPEG", ".PNG", ".EMF", ".TIF", ".TIFF"
                        displayPicture(cNdClicked)
                    Case ".HTM", ".HTML"
                        displayHTML(cNdClicked)
                    Case ".ZIP", ".RAR", ".7Z"
                        If cNdClicked.fileSize < 107374182 Then
                            displayZip(cNdClicked)
                        ElseIf cNdClicked.fileSize < 2147483647 Then
                            progType = PROGRESS_TYPE.UNZIP_PROGRESS
                            frmProgress.ShowDialog()
                        Else
                            webBrowser.Visible = False
                            lvZipView.Visible = False
                            picFileDisplay.Visible = False
                            lblHint.Text = lanMain(31)
                            ChangeLabelToFit()
                            lblHint.Visible = True
                        End If
                    Case Else
                        webBrowser.Visible = False
                        lvZipView.Visible = False
                        picFileDisplay.Visible = False
                        lblHint.Text = lanMain(32)
                        ChangeLabelToFit()
                        lblHint.Visible = True
                End Select
            End If
        Else
            picFileDisplay.Visible = False
            lvZipView.Visible = False
            webBrowser.Visible = False
            lblHint.Text = lanProgress(13)
            ChangeLabelToFit()
            lblHint.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' KeyDown fires before the list moves its focus, so the row that will become focused is taken
    ''' as index −1 for Up or +1 for Down and previewed directly. The checks stop at the first and
    ''' last rows, and other keys are ignored.
    ''' </summary>
    Private Sub lvPathRecover_KeyDown(sender As Object, e As KeyEventArgs) Handles lvPathRecover.KeyDown
        If lvPathRecover.FocusedItem Is Nothing Then Exit Sub
        If e.KeyCode = Keys.Up Then
            If lvPathRecover.FocusedItem.Index > 0 Then
                myPathType.cNdClicked = myPathType.RtNd.findKey(lvPathRecover.Items(lvPathRecover.FocusedItem.Index - 1).Name)
                Call DisplayFile(myPathType.cNdClicked)
            End If
        ElseIf e.KeyCode = Keys.Down Then
            If lvPathRecover.FocusedItem.Index < lvPathRecover.Items.Count - 1 Then
                myPathType.cNdClicked = myPathType.RtNd.findKey(lvPathRecover.Items(lvPathRecover.FocusedItem.Index + 1).Name)
                Call DisplayFile(myPathType.cNdClicked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of lvPathRecover_KeyDown.
    ''' </summary>
    Private Sub lvFileRecover_KeyDown(sender As Object, e As KeyEventArgs) Handles lvFileRecover.KeyDown
        If lvFileRecover.FocusedItem Is Nothing Then Exit Sub
        If e.KeyCode = Keys.Up Then
            If lvFileRecover.FocusedItem.Index > 0 Then
                myFileType.cNdClicked = myFileType.RtNd.findKey(lvFileRecover.Items(lvFileRecover.FocusedItem.Index - 1).Name)
                Call DisplayFile(myFileType.cNdClicked)
            End If
        ElseIf e.KeyCode = Keys.Down Then
            If lvFileRecover.FocusedItem.Index < lvFileRecover.Items.Count - 1 Then
                myFileType.cNdClicked = myFileType.RtNd.findKey(lvFileRecover.Items(lvFileRecover.FocusedItem.Index + 1).Name)
                Call DisplayFile(myFileType.cNdClicked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips ascending and descending; a new column starts
    ''' ascending. The ListViewColumnClick value is compared with and assigned from the column index
    ''' directly, so its members must carry the column numbers. The folder is found from the first
    ''' row's parent and re-listed; an empty list does nothing.
    ''' </summary>
    Private Sub lvFileRecover_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvFileRecover.ColumnClick
        Try
            If lvFileRecover.Items.Count > 0 Then
                If CType(myFileType.ClickColumn, Integer) = e.Column Then
                    If myFileType.mySortOrder = SortOrder.Ascending Then
                        myFileType.mySortOrder = SortOrder.Descending
                    Else
                        myFileType.mySortOrder = SortOrder.Ascending
                    End If
                Else
                    myFileType.mySortOrder = SortOrder.Ascending
                    myFileType.ClickColumn = CType(e.Column, ListViewColumnClick)
                End If

                myFileType.cNdClicked = myFileType.RtNd.findKey(lvFileRecover.Items.Item(0).Name).parent
                Call EnumFileLV(myFileType.cNdClicked, lvFileRecover)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvFileRecover_ColumnClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Path-tab mirror of lvFileRecover_ColumnClick, driving myPathType's sort column and order.
    ''' </summary>
    Private Sub lvPathRecover_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvPathRecover.ColumnClick
        Try
            If lvPathRecover.Items.Count > 0 Then
                If CType(myPathType.ClickColumn, Integer) = e.Column Then
                    If myPathType.mySortOrder = SortOrder.Ascending Then
                        myPathType.mySortOrder = SortOrder.Descending
                    Else
                        myPathType.mySortOrder = SortOrder.Ascending
                    End If
                Else
                    myPathType.mySortOrder = SortOrder.Ascending
                    myPathType.ClickColumn = CType(e.Column, ListViewColumnClick)
                End If

                myPathType.cNdClicked = myPathType.RtNd.findKey(lvPathRecover.Items.Item(0).Name).parent
                Call EnumPathLV(myPathType.cNdClicked, lvPathRecover)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvPathRecover_ColumnClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Tells apart a double-click on a row from a second click on a checkbox. ItemChecked sets
    ''' bCheckBoxClickOnListView, so on a double-click without it ItemChecked is detached until
    ''' MouseUp. The check toggles made during the double-click therefore do not change the totals.
    ''' After a checkbox click, DoubleClick is detached instead, and MouseUp reverses the extra
    ''' toggle. Any single click clears the checkbox flag.
    ''' </summary>
    Private Sub lvPathRecover_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvPathRecover.MouseDown
        Try
            If e.Clicks = 2 Then
                If myPathType.bCheckBoxClickOnListView = False Then
                    myPathType.bDblClickOnListView = True
                    ' Each RemoveHandler here must be matched by exactly one AddHandler in
                    ' MouseUp; otherwise the handler runs twice or not at all on later events.
                    RemoveHandler lvPathRecover.ItemChecked, AddressOf Me.lvPathRecover_ItemChecked
                Else
                    myPathType.bDblClickOnCheckBox = True
                    RemoveHandler lvPathRecover.DoubleClick, AddressOf Me.lvPathRecover_DoubleClick
                End If
            Else
                myPathType.bCheckBoxClickOnListView = False
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvPathRecover_MouseDown>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of lvPathRecover_MouseDown.
    ''' </summary>
    Private Sub lvFileRecover_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvFileRecover.MouseDown
        Try
            If e.Clicks = 2 Then
                If myFileType.bCheckBoxClickOnListView = False Then
                    myFileType.bDblClickOnListView = True
                    RemoveHandler lvFileRecover.ItemChecked, AddressOf Me.lvFileRecover_ItemChecked
                Else
                    myFileType.bDblClickOnCheckBox = True
                    RemoveHandler lvFileRecover.DoubleClick, AddressOf Me.lvFileRecover_DoubleClick
                End If
            Else
                myFileType.bCheckBoxClickOnListView = False
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvFileRecover_MouseDown>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Flips the focused row's checkbox, then, for rows with image index 1 or 2, makes that row's
    ''' node current, shows its path in the title and lists its contents.
    ''' </summary>
    Private Sub lvPathRecover_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvPathRecover.DoubleClick
        Try
            lvPathRecover.Items(lvPathRecover.FocusedItem.Index).Checked = Not lvPathRecover.Items(lvPathRecover.FocusedItem.Index).Checked
            If lvPathRecover.FocusedItem.ImageIndex = 2 Or lvPathRecover.FocusedItem.ImageIndex = 1 Then
                myPathType.cNdClicked = myPathType.RtNd.findKey(lvPathRecover.FocusedItem.Name)
                Me.Text = "GetLostData 3.6 [" & (Strings.Left(GetPath(myPathType.cNdClicked), Len(GetPath(myPathType.cNdClicked)) - 1)) & "]"
                Call EnumPathLV(myPathType.cNdClicked, lvPathRecover)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvPathRecover_DoubleClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of lvPathRecover_DoubleClick.
    ''' </summary>
    Private Sub lvFileRecover_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvFileRecover.DoubleClick
        Try
            lvFileRecover.Items.Item(lvFileRecover.FocusedItem.Index).Checked = Not lvFileRecover.Items.Item(lvFileRecover.FocusedItem.Index).Checked
            If lvFileRecover.FocusedItem.ImageIndex = 2 Or lvFileRecover.FocusedItem.ImageIndex = 1 Then
                myFileType.cNdClicked = myFileType.RtNd.findKey(lvFileRecover.FocusedItem.Name)
                Me.Text = "GetLostData 3.6 [" & (Strings.Left(GetPath(myFileType.cNdClicked), Len(GetPath(myFileType.cNdClicked)) - 1)) & "]"
                Call EnumFileLV(myFileType.cNdClicked, lvFileRecover)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvFileRecover_DoubleClick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Finishes the pairing begun in MouseDown. After a row double-click it re-attaches
    ''' ItemChecked. After a checkbox double-click it flips the item recorded in
    ''' DblClickOnCheckBoxIndex once more, which runs ItemChecked and updates the totals, then
    ''' clears both flags and re-attaches DoubleClick.
    ''' </summary>
    Private Sub lvPathRecover_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvPathRecover.MouseUp
        Try
            If myPathType.bDblClickOnListView = True Then
                myPathType.bDblClickOnListView = False
                AddHandler lvPathRecover.ItemChecked, New ItemCheckedEventHandler(AddressOf Me.lvPathRecover_ItemChecked)
            Else
                If myPathType.bCheckBoxClickOnListView And myPathType.bDblClickOnCheckBox Then
                    lvPathRecover.Items.Item(myPathType.DblClickOnCheckBoxIndex).Checked = Not lvPathRecover.Items.Item(myPathType.DblClickOnCheckBoxIndex).Checked
                    myPathType.bCheckBoxClickOnListView = False
                    myPathType.bDblClickOnCheckBox = False
                    AddHandler lvPathRecover.DoubleClick, New System.EventHandler(AddressOf Me.lvPathRecover_DoubleClick)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvPathRecover_MouseUp>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of lvPathRecover_MouseUp.
    ''' </summary>
    Private Sub lvFileRecover_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvFileRecover.MouseUp
        Try
            If myFileType.bDblClickOnListView = True Then
                myFileType.bDblClickOnListView = False
                AddHandler lvFileRecover.ItemChecked, New ItemCheckedEventHandler(AddressOf Me.lvFileRecover_ItemChecked)
            Else
                If myFileType.bCheckBoxClickOnListView And myFileType.bDblClickOnCheckBox Then
                    lvFileRecover.Items.Item(myFileType.DblClickOnCheckBoxIndex).Checked = Not lvFileRecover.Items.Item(myFileType.DblClickOnCheckBoxIndex).Checked
                    myFileType.bCheckBoxClickOnListView = False
                    myFileType.bDblClickOnCheckBox = False
                    AddHandler lvFileRecover.DoubleClick, New System.EventHandler(AddressOf Me.lvFileRecover_DoubleClick)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvFileRecover_MouseUp>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Ignored while EnumPathLV is rebuilding the list. It records the click for the double-click
    ''' logic and applies the new check state to the dynNode. A folder adjusts the folder count and
    ''' cascades to its subtree; a file adjusts the file count and byte total. The parent folder is
    ''' then recounted to set the select-all checkbox, and the status panels are refreshed.
    ''' </summary>
    Private Sub lvPathRecover_ItemChecked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvPathRecover.ItemChecked
        Dim dNode, Parent As dynNode

        If myPathType.bBlockItemCheck Then Exit Sub
        Try
            myPathType.bCheckBoxClickOnListView = True
            myPathType.DblClickOnCheckBoxIndex = e.Item.Index
            e.Item.Selected = True
            dNode = myPathType.RtNd.findKey(e.Item.Name)
            If e.Item.Checked Then
                dNode.chkBoxChecked = True
                If dNode.dirMark = True Then
                    myPathType.tCopyFolderNum += 1
                    ChildNodeAllChecked(dNode, True)
                Else
                    myPathType.tCopyFileNum += 1
                    myPathType.tCopyFileSize = myPathType.tCopyFileSize + dNode.fileSize
                End If
                Parent = dNode.parent
                Call ParentNodeChecked(Parent, True)

                myPathType.tSubFileSize = 0
                myPathType.tSubFileNum = 0
                myPathType.tSubFolderNum = 0
                myPathType.tSubCheckedNum = 0
                ' Only the first branch calls ParentNodeChecked. Here Checked is chosen only when
                ' every file and folder under the parent is checked, and otherwise Indeterminate,
                ' since at least this item is checked.
                GetSubFolderFileNum(Parent, True)
                If myPathType.tSubCheckedNum = myPathType.tSubFileNum + myPathType.tSubFolderNum Then
                    chkPathSelect.CheckState = CheckState.Checked
                Else
                    chkPathSelect.CheckState = CheckState.Indeterminate
                End If
            Else
                dNode.chkBoxChecked = False
                If dNode.dirMark = True Then
                    myPathType.tCopyFolderNum -= 1
                    ChildNodeAllUnChecked(dNode, True)
                Else
                    myPathType.tCopyFileNum -= 1
                    myPathType.tCopyFileSize = myPathType.tCopyFileSize - dNode.fileSize
                End If
                Parent = dNode.parent
                myPathType.tSubFileSize = 0
                myPathType.tSubFileNum = 0
                myPathType.tSubFolderNum = 0
                myPathType.tSubCheckedNum = 0
                GetSubFolderFileNum(Parent, True)
                ' After an uncheck the parent cannot be fully checked, so the choice is only
                ' between Unchecked (nothing left) and Indeterminate.
                If myPathType.tSubCheckedNum = 0 Then
                    chkPathSelect.CheckState = CheckState.Unchecked
                Else
                    chkPathSelect.CheckState = CheckState.Indeterminate
                End If
            End If
            Call DisplayFileFolderInfo(myPathType.tCopyFileNum, myPathType.tCopyFileSize, True)
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvPathRecover_ItemChecked>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' File-type-tab mirror of lvPathRecover_ItemChecked, guarded by myFileType.bBlockItemCheck.
    ''' </summary>
    Private Sub lvFileRecover_ItemChecked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvFileRecover.ItemChecked
        Dim dNode, Parent As dynNode

        If myFileType.bBlockItemCheck Then Exit Sub
        Try
            dNode = Nothing
            myFileType.bCheckBoxClickOnListView = True
            myFileType.DblClickOnCheckBoxIndex = e.Item.Index
            e.Item.Selected = True
            dNode = myFileType.RtNd.findKey(e.Item.Name)
            If e.Item.Checked Then
                dNode.chkBoxChecked = True
                If dNode.dirMark = True Then
                    myFileType.tCopyFolderNum += 1
                    ChildNodeAllChecked(dNode, False)
                Else
                    myFileType.tCopyFileNum += 1
                    myFileType.tCopyFileSize = myFileType.tCopyFileSize + dNode.fileSize
                End If

                Parent = dNode.parent
                Call ParentNodeChecked(Parent, False)

                myFileType.tSubFileSize = 0
                myFileType.tSubFileNum = 0
                myFileType.tSubFolderNum = 0
                myFileType.tSubCheckedNum = 0
                GetSubFolderFileNum(Parent, False)
                If myFileType.tSubCheckedNum = myFileType.tSubFileNum + myFileType.tSubFolderNum Then
                    chkFileSelect.CheckState = CheckState.Checked
                Else
                    chkFileSelect.CheckState = CheckState.Indeterminate
                End If
            Else
                dNode.chkBoxChecked = False
                If dNode.dirMark = True Then
                    myFileType.tCopyFolderNum -= 1
                    ChildNodeAllUnChecked(dNode, False)
                Else
                    myFileType.tCopyFileNum -= 1
                    myFileType.tCopyFileSize = myFileType.tCopyFileSize - dNode.fileSize
                End If

                Parent = dNode.parent
                myFileType.tSubFileSize = 0
                myFileType.tSubFileNum = 0
                myFileType.tSubFolderNum = 0
                myFileType.tSubCheckedNum = 0
                GetSubFolderFileNum(Parent, False)

                If myFileType.tSubCheckedNum = 0 Then
                    chkFileSelect.CheckState = CheckState.Unchecked
                Else
                    chkFileSelect.CheckState = CheckState.Indeterminate
                End If
            End If
            Call DisplayFileFolderInfo(myFileType.tCopyFileNum, myFileType.tCopyFileSize, False)
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<lvFileRecover_ItemChecked>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Clears every descendant of dn recursively. Counts and sizes are subtracted only for nodes
    ''' that were checked, so the totals stay in step with the tree. Example: a folder of three
    ''' files of which two, of 100 and 200 bytes, were checked lowers the file count by 2 and the
    ''' size by 300.
    ''' </summary>
    Sub ChildNodeAllUnChecked(ByRef dn As dynNode, ByVal bPathType As Boolean)
        Dim iCr2 As Integer
        Dim bChked As Boolean

        Try
            For iCr2 = 1 To dn.children
                bChked = dn.nodes(iCr2).chkBoxChecked
                dn.nodes(iCr2).chkBoxChecked = False
                If dn.nodes(iCr2).dirMark Then
                    If bChked Then
                        If bPathType Then
                            myPathType.tCopyFolderNum -= 1
                        Else
                            myFileType.tCopyFolderNum -= 1
                        End If
                    End If
                    ' Recursion into subfolders happens whether or not the folder itself was
                    ' checked, since a partly checked folder can still hold checked files.
                    Call ChildNodeAllUnChecked(dn.nodes(iCr2), bPathType)
                Else
                    If bChked Then
                        If bPathType Then
                            myPathType.tCopyFileNum -= 1
                            myPathType.tCopyFileSize = myPathType.tCopyFileSize - dn.nodes(iCr2).fileSize
                        Else
                            myFileType.tCopyFileNum -= 1
                            myFileType.tCopyFileSize = myFileType.tCopyFileSize - dn.nodes(iCr2).fileSize
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<ChildNodeAllUnChecked>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Marks every descendant of dn checked recursively, adding to the folder count, file count and
    ''' byte total only for nodes that were not already checked, so calling it on a partly checked
    ''' folder does not count a node twice.
    ''' </summary>
    Sub ChildNodeAllChecked(ByRef dn As dynNode, ByVal bPathType As Boolean)
        Dim iCr2 As Integer
        Dim bChked As Boolean

        Try
            For iCr2 = 1 To dn.children
                bChked = dn.nodes(iCr2).chkBoxChecked
                dn.nodes(iCr2).chkBoxChecked = True
                If dn.nodes(iCr2).dirMark Then
                    If Not bChked Then
                        If bPathType Then
                            myPathType.tCopyFolderNum += 1
                        Else
                            myFileType.tCopyFolderNum += 1
                        End If
                    End If
                    Call ChildNodeAllChecked(dn.nodes(iCr2), bPathType)
                Else
                    If Not bChked Then
                        If bPathType Then
                            myPathType.tCopyFileNum += 1
                            myPathType.tCopyFileSize = myPathType.tCopyFileSize + dn.nodes(iCr2).fileSize
                        Else
                            myFileType.tCopyFileNum += 1
                            myFileType.tCopyFileSize = myFileType.tCopyFileSize + dn.nodes(iCr2).fileSize
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<ChildNodeAllChecked>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Enforces a minimum window of 800 by 600. Clamping the height resets the splitter from the
    ''' baseline in btHSplit. Clamping the width resets the first column of all three lists to 205.
    ''' Otherwise the active tab's list sets the first column to its width minus the other two
    ''' columns and 36 pixels. For example, 700 minus 100 minus 150 minus 36 gives 414, which the
    ''' other lists copy along with the width.
    ''' </summary>
    Private Sub tmrResize_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrResize.Tick
        Try
            tmrResize.Enabled = False

            If Me.Height <= 600 Then
                Me.Height = 600
                SplitRecover.Height = Me.Height - btHSplit
            End If
            If Me.Width <= 800 Then
                Me.Width = 800
                stsInfo.Width = Me.Width - btWStatusBar - 20

                lvFileRecover.Columns(0).Width = 205
                lvPathRecover.Columns(0).Width = 205
                lvZipView.Columns(0).Width = 205
            Else
                stsInfo.Width = Me.Width - btWStatusBar - 20
                If tabRecover.SelectedTab.Text = lanMain(16) Then
                    lvPathRecover.Columns(0).Width = lvPathRecover.Width - lvPathRecover.Columns(1).Width - lvPathRecover.Columns(2).Width - 36
                    lvFileRecover.Columns(0).Width = lvPathRecover.Columns(0).Width
                    lvZipView.Columns(0).Width = lvPathRecover.Columns(0).Width

                    lvFileRecover.Width = lvPathRecover.Width
                    lvZipView.Width = lvPathRecover.Width
                Else
                    lvFileRecover.Columns(0).Width = lvFileRecover.Width - lvFileRecover.Columns(1).Width - lvFileRecover.Columns(2).Width - 36
                    lvPathRecover.Columns(0).Width = lvFileRecover.Columns(0).Width
                    lvZipView.Columns(0).Width = lvFileRecover.Columns(0).Width

                    lvPathRecover.Width = lvFileRecover.Width
                    lvZipView.Width = lvFileRecover.Width
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<tmrResize_Tick>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a destination folder, stores it in the shared copyFileFolder and asks for
    ''' confirmation. It then runs the copy inside frmProgress with the recover progress type. USB
    ''' polling is paused while the modal dialog runs so the drive trees are not rebuilt during the
    ''' copy.
    ''' </summary>
    Private Sub btnRecover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecover.Click
        Dim yesNoDialogResult As DialogResult

        FolderBrowserDialog.Description = lanMain(27)
        If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
            copyFileFolder = FolderBrowserDialog.SelectedPath
            yesNoDialogResult = MessageBox.Show(lanMain(28) & ": """ & copyFileFolder & """, " & lanMain(29) & " ?", "GetLostData 3.6", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If yesNoDialogResult = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.RECOVER_FILE_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Steps the active tab back one entry in its search history and lets frmProgress restore that
    ''' state. Entry 1 is the oldest, so reaching it disables Undo, and Redo is always enabled
    ''' afterwards. Setting Checked on the select-all box does not raise its Click event, so
    ''' chkPathSelect_Click and chkFileSelect_Click do not run here.
    ''' </summary>
    Private Sub btnUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUndo.Click
        If tabRecover.SelectedTab.Text = lanMain(16) Then
            myPathType.pSearchNode = myPathType.pSearchNode - 1
            If myPathType.pSearchNode = 1 Then
                btnUndo.Enabled = False
            End If
            btnRedo.Enabled = True
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.RECOVER_LAST_SEARCH_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            DisplayScanInfo(lanProgress(2), True)
            DisplayFileFolderInfo(myPathType.tFileNum, myPathType.tFileSize, True)
            chkPathSelect.Checked = True
        Else
            myFileType.pSearchNode = myFileType.pSearchNode - 1
            If myFileType.pSearchNode = 1 Then
                btnUndo.Enabled = False
            End If
            btnRedo.Enabled = True
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.RECOVER_LAST_SEARCH_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            DisplayScanInfo(lanProgress(2), False)
            DisplayFileFolderInfo(myFileType.tFileNum, myFileType.tFileSize, False)
            chkFileSelect.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Steps forward one history entry. Reaching tSearchNode, the newest, disables Redo; Undo is
    ''' always enabled afterwards. The status and select-all box are refreshed as in btnUndo_Click.
    ''' </summary>
    Private Sub btnRedo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRedo.Click
        If tabRecover.SelectedTab.Text = lanMain(16) Then
            myPathType.pSearchNode = myPathType.pSearchNode + 1
            If myPathType.pSearchNode = myPathType.tSearchNode Then
                btnRedo.Enabled = False
            End If
            btnUndo.Enabled = True
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.RECOVER_LAST_SEARCH_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            DisplayScanInfo(lanProgress(2), True)
            DisplayFileFolderInfo(myPathType.tFileNum, myPathType.tFileSize, True)
            chkPathSelect.Checked = True
        Else
            myFileType.pSearchNode = myFileType.pSearchNode + 1
            If myFileType.pSearchNode = myFileType.tSearchNode Then
                btnRedo.Enabled = False
            End If
            btnUndo.Enabled = True
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.RECOVER_LAST_SEARCH_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            DisplayScanInfo(lanProgress(2), False)
            DisplayFileFolderInfo(myFileType.tFileNum, myFileType.tFileSize, False)
            chkFileSelect.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' A pattern that is empty or only whitespace is refused with a warning. Otherwise frmProgress
    ''' runs the search with USB polling paused, then the active tab's status panels are refreshed.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        If cmbSearch.Text.Trim().Length <> 0 Then
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.SEARCH_FILE_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            If tabRecover.SelectedTab.Text = lanMain(16) Then
                DisplayScanInfo(lanProgress(2), True)
                DisplayFileFolderInfo(myPathType.tFileNum, myPathType.tFileSize, True)
            Else
                DisplayScanInfo(lanProgress(2), False)
                DisplayFileFolderInfo(myFileType.tFileNum, myFileType.tFileSize, False)
            End If
        Else
            MessageBox.Show(lanMain(20) & " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Call Shutdown()
    End Sub

    ''' <summary>
    ''' The node key is "R" plus a two-digit disk index, so Mid from position 2 gives the digits:
    ''' "R02" gives pDrvFast 3. pPartFast −1 marks a whole-disk selection, which btnScan_Click and
    ''' btnGoback_Click both check. The matching tvNdDisk entry is remembered in tvRetNdDisk for the
    ''' way back.
    ''' </summary>
    Private Sub tvLostDisk_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvLostDisk.NodeMouseClick
        Dim l As Integer

        pDrvFast = CType(Mid(e.Node.Name, 2), Integer) + 1
        pPartFast = -1

        For l = 0 To tvNdDiskNum - 1
            If tvNdDisk(l).Name = e.Node.Name Then
                tvLostDisk.SelectedNode = tvNdDisk(l)
                tvRetNdDisk = tvNdDisk(l)
                Exit For
            End If
        Next
        Me.Text = "GetLostData 3.6 [Disk " & (pDrvFast - 1).ToString & " " & (drvFast(pDrvFast - 1).model) & " " & Format((drvFast(pDrvFast - 1).tSectors * drvFast(pDrvFast - 1).bytesPerSector) / 1073741824, "##,#0.0") & "G]"
    End Sub

    ''' <summary>
    ''' Parses keys like "R01D03" at fixed positions: characters 2–3 give disk 1, so pDrvFast is 2,
    ''' and characters 5–6 give partition 3, so pPartFast is 4. The fixed positions assume two-digit
    ''' indices from 0 to 99, as written by RefreshDriveInfo.
    ''' </summary>
    Private Sub tvDisk_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvDisk.NodeMouseClick
        Dim l As Integer

        pDrvFast = CType(Mid(e.Node.Name, 2, 2), Integer) + 1
        pPartFast = CType(Mid(e.Node.Name, 5, 2), Integer) + 1

        For l = 0 To tvNdDiskNum - 1
            If tvNdDisk(l).Name = e.Node.Name Then
                tvDisk.SelectedNode = tvNdDisk(l)
                tvRetNdDisk = tvNdDisk(l)
                Exit For
            End If
        Next
        Me.Text = "GetLostData 3.6 [" & (drvFast(pDrvFast - 1).dskName(pPartFast - 1)) & " (" & drvFast(pDrvFast - 1).dskVolume(pPartFast - 1) & ") " & Format(drvFast(pDrvFast - 1).dskTotalSize(pPartFast - 1) / 1073741824, "##,#0.0") & "G " & drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1) & "]"
    End Sub

    ''' <summary>
    ''' Switches to results mode and runs the scan in frmProgress with USB polling paused. Deep scan
    ''' is offered only when a partition is selected; a whole-disk selection shows the lanMain(33)
    ''' warning first. Recover stays disabled unless bRegistered. Both tabs' status panels are then
    ''' refreshed, and a partition scan ends with the lanMain(34) message.
    ''' </summary>
    Private Sub btnScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScan.Click
        Try
            If pPartFast <> -1 Then
                Select Case drvFast(pDrvFast - 1).dskPartFormat(pPartFast - 1)
                    Case "NTFS"
                    Case "FAT32"
                    Case Else
                End Select
                btnDeepScan.Visible = True
            Else
                MessageBox.Show(lanMain(33), "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                btnDeepScan.Visible = False
            End If

            lblHint.Visible = False
            webBrowser.Visible = False
            lvZipView.Visible = False
            picFileDisplay.Visible = False
            toolBar.Visible = True
            SplitRecover.Visible = True
            stsBar.Visible = True
            btnGoback.Visible = True
            lblHardDiskDrives.Visible = False
            lblLostDiskDrives.Visible = False
            btnScan.Visible = False
            tvDisk.Visible = False
            tvLostDisk.Visible = False

            ' The counters show literal "0" until DisplayFileFolderInfo replaces them after the
            ' scan.
            stsFile.Text = "0"
            stsFileSize.Text = "0"

            tvPathRecover.Nodes.Clear()
            tvFileRecover.Nodes.Clear()
            lvPathRecover.Items.Clear()

            btnRecover.Enabled = False
            btnSearch.Enabled = False
            btnRedo.Enabled = False
            btnUndo.Enabled = False
            tmrCheckUSB.Enabled = False
            progType = PROGRESS_TYPE.SCAN_SYSTEM_PROGRESS
            frmProgress.ShowDialog()
            tmrCheckUSB.Enabled = True
            If bRegistered Then
                btnRecover.Enabled = True
            End If
            btnSearch.Enabled = True


            DisplayScanInfo(lanProgress(2), True)
            DisplayScanInfo(lanProgress(2), False)
            DisplayFileFolderInfo(myPathType.tFileNum, myPathType.tFileSize, True)
            DisplayFileFolderInfo(myFileType.tFileNum, myFileType.tFileSize, False)

            lblHint.Text = lanProgress(13)
            ChangeLabelToFit()
            lblHint.Visible = True

            If pPartFast <> -1 Then
                MessageBox.Show(lanMain(34), "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<btnScan_Click>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Sets the shared bDeepScan flag and repeats the scan sequence with the scan buttons disabled.
    ''' The flag is cleared only by btnGoback_Click, so any scan run before going back keeps deep
    ''' mode.
    ''' </summary>
    Private Sub btnDeepScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeepScan.Click
        bDeepScan = True

        lblHint.Visible = False
        webBrowser.Visible = False
        lvZipView.Visible = False
        picFileDisplay.Visible = False

        stsFile.Text = "0"
        stsFileSize.Text = "0"
        tvPathRecover.Nodes.Clear()
        tvFileRecover.Nodes.Clear()
        lvPathRecover.Items.Clear()
        btnRecover.Enabled = False
        btnSearch.Enabled = False
        btnDeepScan.Enabled = False
        btnRedo.Enabled = False
        btnUndo.Enabled = False
        tmrCheckUSB.Enabled = False
        progType = PROGRESS_TYPE.SCAN_SYSTEM_PROGRESS
        frmProgress.ShowDialog()
        tmrCheckUSB.Enabled = True
        If bRegistered Then
            btnRecover.Enabled = True
        End If
        btnSearch.Enabled = True
        btnDeepScan.Enabled = True
        DisplayScanInfo(lanProgress(2), True)
        DisplayScanInfo(lanProgress(2), False)
        DisplayFileFolderInfo(myPathType.tFileNum, myPathType.tFileSize, True)
        DisplayFileFolderInfo(myFileType.tFileNum, myFileType.tFileSize, False)
    End Sub

    ''' <summary>
    ''' Returns to the drive picker on the first tab, clears deep-scan mode, and puts focus and
    ''' selection back on the node saved in tvRetNdDisk. A pPartFast of −1 means that node is in
    ''' tvLostDisk; otherwise it is in tvDisk.
    ''' </summary>
    Private Sub btnGoback_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoback.Click
        tabRecover.SelectTab(0)
        toolBar.Visible = False
        SplitRecover.Visible = False
        stsBar.Visible = False
        btnGoback.Visible = False
        btnDeepScan.Visible = False
        lblHardDiskDrives.Visible = True
        lblLostDiskDrives.Visible = True
        btnScan.Visible = True
        tvDisk.Visible = True
        tvLostDisk.Visible = True
        bDeepScan = False
        tvDisk.Focus()
        If pPartFast = -1 Then
            tvLostDisk.Focus()
            tvLostDisk.SelectedNode = tvRetNdDisk
        Else
            tvDisk.Focus()
            tvDisk.SelectedNode = tvRetNdDisk
        End If
    End Sub

    ''' <summary>
    ''' One-shot: the timer disables itself before calling the recover handler, so the folder dialog
    ''' is not opened again on the next tick.
    ''' </summary>
    Private Sub tmrSave_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSave.Tick
        tmrSave.Enabled = False
        Call btnRecover_Click(sender, e)
    End Sub

    Private Sub mnuFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFile.Click
        Call Shutdown()
    End Sub
    Private Sub mnuAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        frmAbout.ShowDialog()
    End Sub
    Private Sub mnuLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLicense.Click
        frmRegistration.ShowDialog()
    End Sub
    ''' <summary>
    ''' The purchase page opens only when a network is reported available; otherwise the lanMain(30)
    ''' warning is shown.
    ''' </summary>
    Private Sub mnuBuyNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuyNow.Click
        Try
            If My.Computer.Network.IsAvailable Then
                Call VisitBuyLink()
            Else
                MessageBox.Show(lanMain(30), "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "frmMain<mnuBuyNow_Click>: " & ex.ToString & vbCrLf
        End Try

    End Sub
    ''' <summary>
    ''' Builds the help page address, inserting the language code as a path segment for "zh" and
    ''' "zt", and hands it to Process.Start, which opens it with the system's default handler.
    ''' </summary>
    Private Sub VisitHelpLink()
        Dim tmpStr As String = "http://www.vendor-site.example/"

        Select Case lang
            Case "zh", "zt"
                tmpStr = tmpStr & lang & "/Lab/How to Recover Lost Data.html"
            Case Else
                tmpStr = tmpStr & "Lab/How to Recover Lost Data.html"
        End Select

        System.Diagnostics.Process.Start(tmpStr)
    End Sub

    ''' <summary>
    ''' Same address rule as VisitHelpLink for the purchase page; it is used by the buy menu and by
    ''' Shutdown for unregistered copies.
    ''' </summary>
    Private Sub VisitBuyLink()
        Dim tmpStr As String = "http://www.vendor-site.example/"

        Select Case lang
            Case "zh", "zt"
                tmpStr = tmpStr & lang & "/purchase.html"
            Case Else
                tmpStr = tmpStr & "purchase.html"
        End Select
        System.Diagnostics.Process.Start(tmpStr)
    End Sub

    ''' <summary>
    ''' Shows the list and select-all box of the tab just clicked and restores its saved status
    ''' texts. Undo and Redo are set from the tab's position pSearchNode within 1..tSearchNode: with
    ''' one entry both are off, at 1 only Redo, at the newest only Undo, and anywhere between both.
    ''' </summary>
    Private Sub tabRecover_Click(sender As Object, e As EventArgs) Handles tabRecover.Click
        If tabRecover.SelectedTab.Text = lanMain(16) Then
            chkFileSelect.Visible = False
            lvFileRecover.Visible = False
            chkPathSelect.Visible = True
            lvPathRecover.Visible = True
            stsInfo.Text = myPathType.strInfo
            stsFile.Text = myPathType.strFile
            stsFileSize.Text = myPathType.strFileSize
            If myPathType.tSearchNode = 1 Then
                btnRedo.Enabled = False
                btnUndo.Enabled = False
            ElseIf myPathType.pSearchNode = 1 Then
                btnRedo.Enabled = True
                btnUndo.Enabled = False
            ElseIf myPathType.pSearchNode = myPathType.tSearchNode Then
                btnRedo.Enabled = False
                btnUndo.Enabled = True
            Else
                btnRedo.Enabled = True
                btnUndo.Enabled = True
            End If
        Else
            chkPathSelect.Visible = False
            lvPathRecover.Visible = False
            chkFileSelect.Visible = True
            lvFileRecover.Visible = True
            stsInfo.Text = myFileType.strInfo
            stsFile.Text = myFileType.strFile
            stsFileSize.Text = myFileType.strFileSize
            If myFileType.tSearchNode = 1 Then
                btnRedo.Enabled = False
                btnUndo.Enabled = False
            ElseIf myFileType.pSearchNode = 1 Then
                btnRedo.Enabled = True
                btnUndo.Enabled = False
            ElseIf myFileType.pSearchNode = myFileType.tSearchNode Then
                btnRedo.Enabled = False
                btnUndo.Enabled = True
            Else
                btnRedo.Enabled = True
                btnUndo.Enabled = True
            End If
        End If
    End Sub

    Private Sub tabRecover_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles tabRecover.DrawItem
        Call TabHeader(sender, e, tabRecover)
    End Sub

    ''' <summary>
    ''' Owner-draws a tab header. The selected tab is filled with its page's BackColor and labelled
    ''' in its ForeColor; other tabs get a WhiteSmoke fill with black text. The fill starts 4 pixels
    ''' in from the left edge, and the text rectangle is moved 2 pixels down and centred
    ''' horizontally.
    ''' </summary>
    Private Sub TabHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal TabControl1 As System.Windows.Forms.TabControl)
        Dim tBrush As Brush
        Dim g As Graphics = e.Graphics
        Dim tp As System.Windows.Forms.TabPage = TabControl1.TabPages(e.Index)
        Dim stf As StringFormat = New StringFormat()
        Dim headerText As String
        Dim rect As RectangleF = New RectangleF(e.Bounds.X, e.Bounds.Y + 2, e.Bounds.Width, e.Bounds.Height - 2)
        stf.Alignment = StringAlignment.Center

        Dim tabRect As Rectangle = e.Bounds
        tabRect.Location = New Point(tabRect.X + 4, tabRect.Y)
        tabRect.Size = New Size(tabRect.Width - 4, tabRect.Height)
        headerText = tp.Text

        If TabControl1.SelectedIndex = e.Index Then
            tBrush = New SolidBrush(tp.BackColor)
            g.FillRectangle(tBrush, tabRect)
            ' Each brush is disposed before the variable is reused, and the last one is disposed
            ' after the branch, so every SolidBrush created here is released.
            tBrush.Dispose()
            tBrush = New SolidBrush(tp.ForeColor)
            g.DrawString(headerText, TabControl1.Font, tBrush, rect, stf)
        Else
            tBrush = New SolidBrush(Color.WhiteSmoke)
            g.FillRectangle(tBrush, tabRect)
            tBrush.Dispose()
            tBrush = New SolidBrush(Color.Black)
            g.DrawString(headerText, TabControl1.Font, tBrush, rect, stf)
        End If
        tBrush.Dispose()
        stf.Dispose()
    End Sub
End Class
