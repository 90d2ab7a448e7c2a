<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.SplitRecover = New System.Windows.Forms.SplitContainer()
        Me.tabRecover = New System.Windows.Forms.TabControl()
        Me.tFileType = New System.Windows.Forms.TabPage()
        Me.tvFileRecover = New System.Windows.Forms.TreeView()
        Me.ImageFolder = New System.Windows.Forms.ImageList(Me.components)
        Me.tPath = New System.Windows.Forms.TabPage()
        Me.tvPathRecover = New System.Windows.Forms.TreeView()
        Me.SplitReview = New System.Windows.Forms.SplitContainer()
        Me.panView = New System.Windows.Forms.Panel()
        Me.lblHint = New System.Windows.Forms.Label()
        Me.picFileDisplay = New System.Windows.Forms.PictureBox()
        Me.webBrowser = New System.Windows.Forms.WebBrowser()
        Me.lvZipView = New System.Windows.Forms.ListView()
        Me.ColNameZip = New System.Windows.Forms.ColumnHeader()
        Me.ColSizeZip = New System.Windows.Forms.ColumnHeader()
        Me.ColDateZip = New System.Windows.Forms.ColumnHeader()
        Me.chkFileSelect = New System.Windows.Forms.CheckBox()
        Me.chkPathSelect = New System.Windows.Forms.CheckBox()
        Me.tempFolderListView = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.tempFileListView = New System.Windows.Forms.ListView()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader()
        Me.tmrResize = New System.Windows.Forms.Timer(Me.components)
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.toolBar = New System.Windows.Forms.ToolStrip()
        Me.btnClose = New System.Windows.Forms.ToolStripButton()
        Me.btnUndo = New System.Windows.Forms.ToolStripButton()
        Me.btnRedo = New System.Windows.Forms.ToolStripButton()
        Me.cmbSearch = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSearch = New System.Windows.Forms.ToolStripButton()
        Me.btnRecover = New System.Windows.Forms.ToolStripButton()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLicense = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuBuyNow = New System.Windows.Forms.ToolStripMenuItem()
        Me.stsInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.stsFile = New System.Windows.Forms.ToolStripStatusLabel()
        Me.stsFileSize = New System.Windows.Forms.ToolStripStatusLabel()
        Me.stsBar = New System.Windows.Forms.StatusStrip()
        Me.btnScan = New System.Windows.Forms.Button()
        Me.btnGoback = New System.Windows.Forms.Button()
        Me.tmrSave = New System.Windows.Forms.Timer(Me.components)
        Me.btnLog = New System.Windows.Forms.Button()
        Me.tmrCheckUSB = New System.Windows.Forms.Timer(Me.components)
        Me.lblHardDiskDrives = New System.Windows.Forms.Label()
        Me.tvDisk = New System.Windows.Forms.TreeView()
        Me.lblLostDiskDrives = New System.Windows.Forms.Label()
        Me.tvLostDisk = New System.Windows.Forms.TreeView()
        Me.btnDeepScan = New System.Windows.Forms.Button()
        Me.ColNamePath = New System.Windows.Forms.ColumnHeader()
        Me.ColSizePath = New System.Windows.Forms.ColumnHeader()
        Me.ColDatePath = New System.Windows.Forms.ColumnHeader()
        Me.lvPathRecover = New System.Windows.Forms.ListView()
        Me.ColNameFile = New System.Windows.Forms.ColumnHeader()
        Me.ColSizeFile = New System.Windows.Forms.ColumnHeader()
        Me.ColDateFile = New System.Windows.Forms.ColumnHeader()
        Me.lvFileRecover = New System.Windows.Forms.ListView()
        Me.SplitRecover.Panel1.SuspendLayout()
        Me.SplitRecover.Panel2.SuspendLayout()
        Me.SplitRecover.SuspendLayout()
        Me.tabRecover.SuspendLayout()
        Me.tFileType.SuspendLayout()
        Me.tPath.SuspendLayout()
        Me.SplitReview.Panel1.SuspendLayout()
        Me.SplitReview.Panel2.SuspendLayout()
        Me.SplitReview.SuspendLayout()
        Me.panView.SuspendLayout()
        CType(Me.picFileDisplay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.toolBar.SuspendLayout()
        Me.MenuMain.SuspendLayout()
        Me.stsBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitRecover
        '
        resources.ApplyResources(Me.SplitRecover, "SplitRecover")
        Me.SplitRecover.BackColor = System.Drawing.SystemColors.Control
        Me.SplitRecover.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitRecover.Name = "SplitRecover"
        '
        'SplitRecover.Panel1
        '
        Me.SplitRecover.Panel1.Controls.Add(Me.tabRecover)
        '
        'SplitRecover.Panel2
        '
        Me.SplitRecover.Panel2.Controls.Add(Me.SplitReview)
        Me.SplitRecover.Panel2.Controls.Add(Me.tempFolderListView)
        Me.SplitRecover.Panel2.Controls.Add(Me.tempFileListView)
        '
        'tabRecover
        '
        Me.tabRecover.Controls.Add(Me.tFileType)
        Me.tabRecover.Controls.Add(Me.tPath)
        resources.ApplyResources(Me.tabRecover, "tabRecover")
        Me.tabRecover.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.tabRecover.Name = "tabRecover"
        Me.tabRecover.SelectedIndex = 0
        '
        'tFileType
        '
        Me.tFileType.BackColor = System.Drawing.SystemColors.Window
        Me.tFileType.Controls.Add(Me.tvFileRecover)
        resources.ApplyResources(Me.tFileType, "tFileType")
        Me.tFileType.Name = "tFileType"
        '
        'tvFileRecover
        '
        Me.tvFileRecover.BackColor = System.Drawing.SystemColors.Window
        Me.tvFileRecover.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.tvFileRecover, "tvFileRecover")
        Me.tvFileRecover.FullRowSelect = True
        Me.tvFileRecover.ImageList = Me.ImageFolder
        Me.tvFileRecover.Name = "tvFileRecover"
        '
        'ImageFolder
        '
        Me.ImageFolder.ImageStream = CType(resources.GetObject("ImageFolder.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageFolder.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageFolder.Images.SetKeyName(0, "disk")
        Me.ImageFolder.Images.SetKeyName(1, "LostFolder")
        Me.ImageFolder.Images.SetKeyName(2, "DeletedFolder")
        Me.ImageFolder.Images.SetKeyName(3, "LostFile")
        Me.ImageFolder.Images.SetKeyName(4, "DeletedFile")
        Me.ImageFolder.Images.SetKeyName(5, "LogicalDisk")
        '
        'tPath
        '
        Me.tPath.BackColor = System.Drawing.SystemColors.Window
        Me.tPath.Controls.Add(Me.tvPathRecover)
        resources.ApplyResources(Me.tPath, "tPath")
        Me.tPath.Name = "tPath"
        '
        'tvPathRecover
        '
        Me.tvPathRecover.BackColor = System.Drawing.SystemColors.Window
        Me.tvPathRecover.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.tvPathRecover, "tvPathRecover")
        Me.tvPathRecover.FullRowSelect = True
        Me.tvPathRecover.ImageList = Me.ImageFolder
        Me.tvPathRecover.Name = "tvPathRecover"
        '
        'SplitReview
        '
        Me.SplitReview.BackColor = System.Drawing.SystemColors.Control
        Me.SplitReview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        resources.ApplyResources(Me.SplitReview, "SplitReview")
        Me.SplitReview.Name = "SplitReview"
        '
        'SplitReview.Panel1
        '
        Me.SplitReview.Panel1.Controls.Add(Me.panView)
        '
        'SplitReview.Panel2
        '
        Me.SplitReview.Panel2.Controls.Add(Me.chkFileSelect)
        Me.SplitReview.Panel2.Controls.Add(Me.lvFileRecover)
        Me.SplitReview.Panel2.Controls.Add(Me.chkPathSelect)
        Me.SplitReview.Panel2.Controls.Add(Me.lvPathRecover)
        '
        'panView
        '
        Me.panView.Controls.Add(Me.lblHint)
        Me.panView.Controls.Add(Me.picFileDisplay)
        Me.panView.Controls.Add(Me.webBrowser)
        Me.panView.Controls.Add(Me.lvZipView)
        resources.ApplyResources(Me.panView, "panView")
        Me.panView.Name = "panView"
        '
        'lblHint
        '
        resources.ApplyResources(Me.lblHint, "lblHint")
        Me.lblHint.BackColor = System.Drawing.SystemColors.Control
        Me.lblHint.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblHint.Name = "lblHint"
        '
        'picFileDisplay
        '
        resources.ApplyResources(Me.picFileDisplay, "picFileDisplay")
        Me.picFileDisplay.Name = "picFileDisplay"
        Me.picFileDisplay.TabStop = False
        '
        'webBrowser
        '
        resources.ApplyResources(Me.webBrowser, "webBrowser")
        Me.webBrowser.MinimumSize = New System.Drawing.Size(17, 21)
        Me.webBrowser.Name = "webBrowser"
        Me.webBrowser.ScriptErrorsSuppressed = True
        '
        'lvZipView
        '
        Me.lvZipView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColNameZip, Me.ColSizeZip, Me.ColDateZip})
        resources.ApplyResources(Me.lvZipView, "lvZipView")
        Me.lvZipView.GridLines = True
        Me.lvZipView.Name = "lvZipView"
        Me.lvZipView.SmallImageList = Me.ImageFolder
        Me.lvZipView.UseCompatibleStateImageBehavior = False
        Me.lvZipView.View = System.Windows.Forms.View.Details
        '
        'ColNameZip
        '
        resources.ApplyResources(Me.ColNameZip, "ColNameZip")
        '
        'ColSizeZip
        '
        resources.ApplyResources(Me.ColSizeZip, "ColSizeZip")
        '
        'ColDateZip
        '
        resources.ApplyResources(Me.ColDateZip, "ColDateZip")
        '
        'chkFileSelect
        '
        resources.ApplyResources(Me.chkFileSelect, "chkFileSelect")
        Me.chkFileSelect.Name = "chkFileSelect"
        Me.chkFileSelect.UseVisualStyleBackColor = True
        '
        'chkPathSelect
        '
        resources.ApplyResources(Me.chkPathSelect, "chkPathSelect")
        Me.chkPathSelect.Name = "chkPathSelect"
        Me.chkPathSelect.UseVisualStyleBackColor = True
        '
        'tempFolderListView
        '
        Me.tempFolderListView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tempFolderListView.CheckBoxes = True
        Me.tempFolderListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.tempFolderListView.GridLines = True
        Me.tempFolderListView.HoverSelection = True
        resources.ApplyResources(Me.tempFolderListView, "tempFolderListView")
        Me.tempFolderListView.Name = "tempFolderListView"
        Me.tempFolderListView.UseCompatibleStateImageBehavior = False
        Me.tempFolderListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        resources.ApplyResources(Me.ColumnHeader1, "ColumnHeader1")
        '
        'ColumnHeader2
        '
        resources.ApplyResources(Me.ColumnHeader2, "ColumnHeader2")
        '
        'ColumnHeader3
        '
        resources.ApplyResources(Me.ColumnHeader3, "ColumnHeader3")
        '
        'tempFileListView
        '
        Me.tempFileListView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tempFileListView.CheckBoxes = True
        Me.tempFileListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        Me.tempFileListView.GridLines = True
        Me.tempFileListView.HoverSelection = True
        resources.ApplyResources(Me.tempFileListView, "tempFileListView")
        Me.tempFileListView.Name = "tempFileListView"
        Me.tempFileListView.UseCompatibleStateImageBehavior = False
        Me.tempFileListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        resources.ApplyResources(Me.ColumnHeader4, "ColumnHeader4")
        '
        'ColumnHeader5
        '
        resources.ApplyResources(Me.ColumnHeader5, "ColumnHeader5")
        '
        'ColumnHeader6
        '
        resources.ApplyResources(Me.ColumnHeader6, "ColumnHeader6")
        '
        'tmrResize
        '
        Me.tmrResize.Interval = 50
        '
        'toolBar
        '
        Me.toolBar.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me.toolBar, "toolBar")
        Me.toolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnClose, Me.btnUndo, Me.btnRedo, Me.cmbSearch, Me.btnSearch, Me.btnRecover})
        Me.toolBar.Name = "toolBar"
        '
        'btnClose
        '
        Me.btnClose.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnClose, "btnClose")
        Me.btnClose.Name = "btnClose"
        '
        'btnUndo
        '
        Me.btnUndo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnUndo, "btnUndo")
        Me.btnUndo.Name = "btnUndo"
        '
        'btnRedo
        '
        Me.btnRedo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRedo, "btnRedo")
        Me.btnRedo.Name = "btnRedo"
        '
        'cmbSearch
        '
        resources.ApplyResources(Me.cmbSearch, "cmbSearch")
        Me.cmbSearch.BackColor = System.Drawing.SystemColors.Window
        Me.cmbSearch.Name = "cmbSearch"
        '
        'btnSearch
        '
        Me.btnSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnSearch, "btnSearch")
        Me.btnSearch.Name = "btnSearch"
        '
        'btnRecover
        '
        Me.btnRecover.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRecover, "btnRecover")
        Me.btnRecover.Name = "btnRecover"
        '
        'mnuFile
        '
        resources.ApplyResources(Me.mnuFile, "mnuFile")
        Me.mnuFile.Name = "mnuFile"
        '
        'mnuLicense
        '
        resources.ApplyResources(Me.mnuLicense, "mnuLicense")
        Me.mnuLicense.Name = "mnuLicense"
        '
        'mnuAbout
        '
        resources.ApplyResources(Me.mnuAbout, "mnuAbout")
        Me.mnuAbout.Name = "mnuAbout"
        '
        'MenuMain
        '
        Me.MenuMain.BackColor = System.Drawing.SystemColors.InactiveCaption
        resources.ApplyResources(Me.MenuMain, "MenuMain")
        Me.MenuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuBuyNow, Me.mnuLicense, Me.mnuAbout})
        Me.MenuMain.Name = "MenuMain"
        '
        'mnuBuyNow
        '
        resources.ApplyResources(Me.mnuBuyNow, "mnuBuyNow")
        Me.mnuBuyNow.Name = "mnuBuyNow"
        '
        'stsInfo
        '
        resources.ApplyResources(Me.stsInfo, "stsInfo")
        Me.stsInfo.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.stsInfo.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.stsInfo.Margin = New System.Windows.Forms.Padding(1, 2, 1, 2)
        Me.stsInfo.Name = "stsInfo"
        '
        'stsFile
        '
        resources.ApplyResources(Me.stsFile, "stsFile")
        Me.stsFile.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.stsFile.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.stsFile.Margin = New System.Windows.Forms.Padding(1, 2, 1, 2)
        Me.stsFile.Name = "stsFile"
        '
        'stsFileSize
        '
        resources.ApplyResources(Me.stsFileSize, "stsFileSize")
        Me.stsFileSize.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.stsFileSize.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.stsFileSize.Margin = New System.Windows.Forms.Padding(1, 2, 1, 2)
        Me.stsFileSize.Name = "stsFileSize"
        '
        'stsBar
        '
        resources.ApplyResources(Me.stsBar, "stsBar")
        Me.stsBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stsInfo, Me.stsFile, Me.stsFileSize})
        Me.stsBar.Name = "stsBar"
        Me.stsBar.SizingGrip = False
        '
        'btnScan
        '
        resources.ApplyResources(Me.btnScan, "btnScan")
        Me.btnScan.Name = "btnScan"
        Me.btnScan.UseVisualStyleBackColor = True
        '
        'btnGoback
        '
        resources.ApplyResources(Me.btnGoback, "btnGoback")
        Me.btnGoback.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnGoback.Name = "btnGoback"
        Me.btnGoback.UseVisualStyleBackColor = True
        '
        'tmrSave
        '
        Me.tmrSave.Interval = 2000
        '
        'btnLog
        '
        Me.btnLog.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnLog, "btnLog")
        Me.btnLog.Name = "btnLog"
        Me.btnLog.UseVisualStyleBackColor = True
        '
        'tmrCheckUSB
        '
        Me.tmrCheckUSB.Interval = 1000
        '
        'lblHardDiskDrives
        '
        resources.ApplyResources(Me.lblHardDiskDrives, "lblHardDiskDrives")
        Me.lblHardDiskDrives.Name = "lblHardDiskDrives"
        '
        'tvDisk
        '
        resources.ApplyResources(Me.tvDisk, "tvDisk")
        Me.tvDisk.BackColor = System.Drawing.SystemColors.Window
        Me.tvDisk.HotTracking = True
        Me.tvDisk.ImageList = Me.ImageFolder
        Me.tvDisk.Name = "tvDisk"
        '
        'lblLostDiskDrives
        '
        resources.ApplyResources(Me.lblLostDiskDrives, "lblLostDiskDrives")
        Me.lblLostDiskDrives.ForeColor = System.Drawing.Color.FromArgb(255, 128, 0)
        Me.lblLostDiskDrives.Name = "lblLostDiskDrives"
        '
        'tvLostDisk
        '
        resources.ApplyResources(Me.tvLostDisk, "tvLostDisk")
        Me.tvLostDisk.BackColor = System.Drawing.SystemColors.Window
        Me.tvLostDisk.HotTracking = True
        Me.tvLostDisk.ImageList = Me.ImageFolder
        Me.tvLostDisk.Name = "tvLostDisk"
        '
        'btnDeepScan
        '
        resources.ApplyResources(Me.btnDeepScan, "btnDeepScan")
        Me.btnDeepScan.ForeColor = System.Drawing.Color.FromArgb(255, 128, 0)
        Me.btnDeepScan.Name = "btnDeepScan"
        Me.btnDeepScan.UseVisualStyleBackColor = True
        '
        'ColNamePath
        '
        resources.ApplyResources(Me.ColNamePath, "ColNamePath")
        '
        'ColSizePath
        '
        resources.ApplyResources(Me.ColSizePath, "ColSizePath")
        '
        'ColDatePath
        '
        resources.ApplyResources(Me.ColDatePath, "ColDatePath")
        '
        'lvPathRecover
        '
        Me.lvPathRecover.BackColor = System.Drawing.SystemColors.Window
        Me.lvPathRecover.CheckBoxes = True
        Me.lvPathRecover.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColNamePath, Me.ColSizePath, Me.ColDatePath})
        resources.ApplyResources(Me.lvPathRecover, "lvPathRecover")
        Me.lvPathRecover.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvPathRecover.FullRowSelect = True
        Me.lvPathRecover.GridLines = True
        Me.lvPathRecover.HideSelection = False
        Me.lvPathRecover.MultiSelect = False
        Me.lvPathRecover.Name = "lvPathRecover"
        Me.lvPathRecover.SmallImageList = Me.ImageFolder
        Me.lvPathRecover.UseCompatibleStateImageBehavior = False
        Me.lvPathRecover.View = System.Windows.Forms.View.Details
        '
        'ColNameFile
        '
        resources.ApplyResources(Me.ColNameFile, "ColNameFile")
        '
        'ColSizeFile
        '
        resources.ApplyResources(Me.ColSizeFile, "ColSizeFile")
        '
        'ColDateFile
        '
        resources.ApplyResources(Me.ColDateFile, "ColDateFile")
        '
        'lvFileRecover
        '
        Me.lvFileRecover.BackColor = System.Drawing.SystemColors.Window
        Me.lvFileRecover.CheckBoxes = True
        Me.lvFileRecover.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColNameFile, Me.ColSizeFile, Me.ColDateFile})
        resources.ApplyResources(Me.lvFileRecover, "lvFileRecover")
        Me.lvFileRecover.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvFileRecover.FullRowSelect = True
        Me.lvFileRecover.GridLines = True
        Me.lvFileRecover.HideSelection = False
        Me.lvFileRecover.MultiSelect = False
        Me.lvFileRecover.Name = "lvFileRecover"
        Me.lvFileRecover.SmallImageList = Me.ImageFolder
        Me.lvFileRecover.UseCompatibleStateImageBehavior = False
        Me.lvFileRecover.View = System.Windows.Forms.View.Details
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnLog
        Me.Controls.Add(Me.btnDeepScan)
        Me.Controls.Add(Me.tvLostDisk)
        Me.Controls.Add(Me.lblLostDiskDrives)
        Me.Controls.Add(Me.lblHardDiskDrives)
        Me.Controls.Add(Me.btnLog)
        Me.Controls.Add(Me.btnGoback)
        Me.Controls.Add(Me.btnScan)
        Me.Controls.Add(Me.toolBar)
        Me.Controls.Add(Me.SplitRecover)
        Me.Controls.Add(Me.stsBar)
        Me.Controls.Add(Me.MenuMain)
        Me.Controls.Add(Me.tvDisk)
        Me.MainMenuStrip = Me.MenuMain
        Me.Name = "frmMain"
        Me.SplitRecover.Panel1.ResumeLayout(False)
        Me.SplitRecover.Panel2.ResumeLayout(False)
        Me.SplitRecover.ResumeLayout(False)
        Me.tabRecover.ResumeLayout(False)
        Me.tFileType.ResumeLayout(False)
        Me.tPath.ResumeLayout(False)
        Me.SplitReview.Panel1.ResumeLayout(False)
        Me.SplitReview.Panel2.ResumeLayout(False)
        Me.SplitReview.Panel2.PerformLayout()
        Me.SplitReview.ResumeLayout(False)
        Me.panView.ResumeLayout(False)
        Me.panView.PerformLayout()
        CType(Me.picFileDisplay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.toolBar.ResumeLayout(False)
        Me.toolBar.PerformLayout()
        Me.MenuMain.ResumeLayout(False)
        Me.MenuMain.PerformLayout()
        Me.stsBar.ResumeLayout(False)
        Me.stsBar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents tmrResize As System.Windows.Forms.Timer
    Private WithEvents tempFileListView As System.Windows.Forms.ListView
    Private WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Private WithEvents tempFolderListView As System.Windows.Forms.ListView
    Private WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Private WithEvents SplitRecover As System.Windows.Forms.SplitContainer
    Friend WithEvents toolBar As System.Windows.Forms.ToolStrip
    Friend WithEvents btnClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnUndo As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRedo As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRecover As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmbSearch As System.Windows.Forms.ToolStripComboBox
    Private WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLicense As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents MenuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents stsInfo As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents stsFile As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents stsFileSize As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents stsBar As System.Windows.Forms.StatusStrip
    Private WithEvents btnScan As System.Windows.Forms.Button
    Friend WithEvents btnGoback As System.Windows.Forms.Button
    Friend WithEvents tmrSave As System.Windows.Forms.Timer
    Friend WithEvents chkPathSelect As System.Windows.Forms.CheckBox
    Friend WithEvents SplitReview As System.Windows.Forms.SplitContainer
    Friend WithEvents panView As System.Windows.Forms.Panel
    Friend WithEvents picFileDisplay As System.Windows.Forms.PictureBox
    Friend WithEvents lvZipView As System.Windows.Forms.ListView
    Friend WithEvents ColNameZip As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColSizeZip As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColDateZip As System.Windows.Forms.ColumnHeader
    Friend WithEvents webBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents tmrCheckUSB As System.Windows.Forms.Timer
    Friend WithEvents tabRecover As System.Windows.Forms.TabControl
    Friend WithEvents tFileType As System.Windows.Forms.TabPage
    Friend WithEvents tPath As System.Windows.Forms.TabPage
    Public WithEvents tvPathRecover As System.Windows.Forms.TreeView
    Public WithEvents tvFileRecover As System.Windows.Forms.TreeView
    Friend WithEvents chkFileSelect As System.Windows.Forms.CheckBox
    Friend WithEvents lblHardDiskDrives As System.Windows.Forms.Label
    Friend WithEvents tvDisk As System.Windows.Forms.TreeView
    Friend WithEvents lblLostDiskDrives As System.Windows.Forms.Label
    Friend WithEvents tvLostDisk As System.Windows.Forms.TreeView
    Friend WithEvents btnDeepScan As System.Windows.Forms.Button
    Friend WithEvents mnuBuyNow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lvFileRecover As System.Windows.Forms.ListView
    Friend WithEvents ColNameFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColSizeFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColDateFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvPathRecover As System.Windows.Forms.ListView
    Friend WithEvents ColNamePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColSizePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColDatePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageFolder As System.Windows.Forms.ImageList
End Class
