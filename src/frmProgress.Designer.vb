<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents tmrClose As System.Windows.Forms.Timer
	Friend WithEvents tmrWork As System.Windows.Forms.Timer
	Friend WithEvents lblPercent As System.Windows.Forms.Label
	Friend WithEvents lblScan As System.Windows.Forms.Label
	Friend WithEvents lblZipWaiting As System.Windows.Forms.Label
	Friend WithEvents picLOGO As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
        Me.btnExit = New System.Windows.Forms.Button
        Me.pgBar = New System.Windows.Forms.ProgressBar
        Me.lblHide = New System.Windows.Forms.Label
        Me.lblEstimated = New System.Windows.Forms.Label
        Me.lblElapsed = New System.Windows.Forms.Label
        Me.lblEstimatedTime = New System.Windows.Forms.Label
        Me.lblElapsedTime = New System.Windows.Forms.Label
        Me.lblProgress = New System.Windows.Forms.Label
        Me.tmrClose = New System.Windows.Forms.Timer(Me.components)
        Me.tmrWork = New System.Windows.Forms.Timer(Me.components)
        Me.lblPercent = New System.Windows.Forms.Label
        Me.lblScan = New System.Windows.Forms.Label
        Me.lblZipWaiting = New System.Windows.Forms.Label
        Me.picLOGO = New System.Windows.Forms.PictureBox
        CType(Me.picLOGO, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.BackColor = System.Drawing.SystemColors.Control
        Me.btnExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnExit.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnExit.Location = New System.Drawing.Point(200, 205)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnExit.Size = New System.Drawing.Size(81, 30)
        Me.btnExit.TabIndex = 10
        Me.btnExit.UseVisualStyleBackColor = False
        Me.btnExit.Visible = False
        '
        'pgBar
        '
        Me.pgBar.Location = New System.Drawing.Point(27, 122)
        Me.pgBar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pgBar.Maximum = 20000
        Me.pgBar.Name = "pgBar"
        Me.pgBar.Size = New System.Drawing.Size(380, 25)
        Me.pgBar.TabIndex = 9
        Me.pgBar.Visible = False
        '
        'lblHide
        '
        Me.lblHide.BackColor = System.Drawing.SystemColors.Control
        Me.lblHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHide.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHide.Location = New System.Drawing.Point(406, 9)
        Me.lblHide.Name = "lblHide"
        Me.lblHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHide.Size = New System.Drawing.Size(112, 48)
        Me.lblHide.TabIndex = 15
        '
        'lblEstimated
        '
        Me.lblEstimated.AutoSize = True
        Me.lblEstimated.BackColor = System.Drawing.SystemColors.Control
        Me.lblEstimated.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEstimated.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEstimated.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEstimated.Location = New System.Drawing.Point(227, 55)
        Me.lblEstimated.Name = "lblEstimated"
        Me.lblEstimated.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEstimated.Size = New System.Drawing.Size(72, 23)
        Me.lblEstimated.TabIndex = 14
        Me.lblEstimated.Text = "00:10:00"
        Me.lblEstimated.Visible = False
        '
        'lblElapsed
        '
        Me.lblElapsed.AutoSize = True
        Me.lblElapsed.BackColor = System.Drawing.SystemColors.Control
        Me.lblElapsed.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblElapsed.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblElapsed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblElapsed.Location = New System.Drawing.Point(228, 90)
        Me.lblElapsed.Name = "lblElapsed"
        Me.lblElapsed.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblElapsed.Size = New System.Drawing.Size(72, 23)
        Me.lblElapsed.TabIndex = 13
        Me.lblElapsed.Text = "00:00:00"
        Me.lblElapsed.Visible = False
        '
        'lblEstimatedTime
        '
        Me.lblEstimatedTime.AutoSize = True
        Me.lblEstimatedTime.BackColor = System.Drawing.SystemColors.Control
        Me.lblEstimatedTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEstimatedTime.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEstimatedTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEstimatedTime.Location = New System.Drawing.Point(105, 55)
        Me.lblEstimatedTime.Name = "lblEstimatedTime"
        Me.lblEstimatedTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEstimatedTime.Size = New System.Drawing.Size(0, 23)
        Me.lblEstimatedTime.TabIndex = 12
        Me.lblEstimatedTime.Visible = False
        '
        'lblElapsedTime
        '
        Me.lblElapsedTime.AutoSize = True
        Me.lblElapsedTime.BackColor = System.Drawing.SystemColors.Control
        Me.lblElapsedTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblElapsedTime.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblElapsedTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblElapsedTime.Location = New System.Drawing.Point(105, 90)
        Me.lblElapsedTime.Name = "lblElapsedTime"
        Me.lblElapsedTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblElapsedTime.Size = New System.Drawing.Size(0, 23)
        Me.lblElapsedTime.TabIndex = 11
        Me.lblElapsedTime.Visible = False
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.BackColor = System.Drawing.SystemColors.Control
        Me.lblProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgress.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgress.Location = New System.Drawing.Point(105, 22)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgress.Size = New System.Drawing.Size(0, 23)
        Me.lblProgress.TabIndex = 8
        '
        'tmrClose
        '
        '
        'tmrWork
        '
        '
        'lblPercent
        '
        Me.lblPercent.AutoSize = True
        Me.lblPercent.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPercent.Location = New System.Drawing.Point(424, 124)
        Me.lblPercent.Name = "lblPercent"
        Me.lblPercent.Size = New System.Drawing.Size(0, 23)
        Me.lblPercent.TabIndex = 16
        Me.lblPercent.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblScan
        '
        Me.lblScan.AutoSize = True
        Me.lblScan.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScan.Location = New System.Drawing.Point(23, 161)
        Me.lblScan.Name = "lblScan"
        Me.lblScan.Size = New System.Drawing.Size(0, 23)
        Me.lblScan.TabIndex = 17
        '
        'lblZipWaiting
        '
        Me.lblZipWaiting.AutoSize = True
        Me.lblZipWaiting.Font = New System.Drawing.Font("Arial Narrow", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZipWaiting.Location = New System.Drawing.Point(40, 85)
        Me.lblZipWaiting.Name = "lblZipWaiting"
        Me.lblZipWaiting.Size = New System.Drawing.Size(0, 33)
        Me.lblZipWaiting.TabIndex = 18
        Me.lblZipWaiting.Visible = False
        '
        'picLOGO
        '
        Me.picLOGO.Image = My.Resources.Resources.GetLostData64
        Me.picLOGO.Location = New System.Drawing.Point(27, 22)
        Me.picLOGO.Name = "picLOGO"
        Me.picLOGO.Size = New System.Drawing.Size(64, 64)
        Me.picLOGO.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLOGO.TabIndex = 19
        Me.picLOGO.TabStop = False
        '
        'frmProgress
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(498, 261)
        Me.ControlBox = False
        Me.Controls.Add(Me.picLOGO)
        Me.Controls.Add(Me.lblZipWaiting)
        Me.Controls.Add(Me.lblScan)
        Me.Controls.Add(Me.lblPercent)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.pgBar)
        Me.Controls.Add(Me.lblHide)
        Me.Controls.Add(Me.lblEstimated)
        Me.Controls.Add(Me.lblElapsed)
        Me.Controls.Add(Me.lblEstimatedTime)
        Me.Controls.Add(Me.lblElapsedTime)
        Me.Controls.Add(Me.lblProgress)
        Me.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.Name = "frmProgress"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.picLOGO, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnExit As System.Windows.Forms.Button
    Public WithEvents pgBar As System.Windows.Forms.ProgressBar
    Private WithEvents lblHide As System.Windows.Forms.Label
    Private WithEvents lblEstimated As System.Windows.Forms.Label
    Private WithEvents lblElapsed As System.Windows.Forms.Label
    Private WithEvents lblEstimatedTime As System.Windows.Forms.Label
    Private WithEvents lblElapsedTime As System.Windows.Forms.Label
    Private WithEvents lblProgress As System.Windows.Forms.Label
#End Region
End Class
