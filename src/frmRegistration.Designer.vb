<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmRegistration
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRegistration))
        Me.tmrCheck = New System.Windows.Forms.Timer(Me.components)
        Me.txtRegistration2 = New System.Windows.Forms.TextBox
        Me.txtRegistration1 = New System.Windows.Forms.TextBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.txtRegistration0 = New System.Windows.Forms.TextBox
        Me.lblSerial = New System.Windows.Forms.Label
        Me.lblNote = New System.Windows.Forms.Label
        Me.picMark = New System.Windows.Forms.PictureBox
        CType(Me.picMark, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tmrCheck
        '
        Me.tmrCheck.Interval = 50
        '
        'txtRegistration2
        '
        Me.txtRegistration2.AcceptsReturn = True
        Me.txtRegistration2.BackColor = System.Drawing.SystemColors.Window
        Me.txtRegistration2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRegistration2.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegistration2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRegistration2.Location = New System.Drawing.Point(304, 114)
        Me.txtRegistration2.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.txtRegistration2.MaxLength = 4
        Me.txtRegistration2.Name = "txtRegistration2"
        Me.txtRegistration2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRegistration2.Size = New System.Drawing.Size(57, 29)
        Me.txtRegistration2.TabIndex = 2
        Me.txtRegistration2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtRegistration1
        '
        Me.txtRegistration1.AcceptsReturn = True
        Me.txtRegistration1.BackColor = System.Drawing.SystemColors.Window
        Me.txtRegistration1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRegistration1.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegistration1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRegistration1.Location = New System.Drawing.Point(243, 114)
        Me.txtRegistration1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.txtRegistration1.MaxLength = 4
        Me.txtRegistration1.Name = "txtRegistration1"
        Me.txtRegistration1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRegistration1.Size = New System.Drawing.Size(57, 29)
        Me.txtRegistration1.TabIndex = 1
        Me.txtRegistration1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(253, 192)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 30)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Enabled = False
        Me.cmdOK.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(132, 192)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(89, 30)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'txtRegistration0
        '
        Me.txtRegistration0.AcceptsReturn = True
        Me.txtRegistration0.BackColor = System.Drawing.SystemColors.Window
        Me.txtRegistration0.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRegistration0.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegistration0.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRegistration0.Location = New System.Drawing.Point(182, 114)
        Me.txtRegistration0.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.txtRegistration0.MaxLength = 4
        Me.txtRegistration0.Name = "txtRegistration0"
        Me.txtRegistration0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRegistration0.Size = New System.Drawing.Size(57, 29)
        Me.txtRegistration0.TabIndex = 0
        Me.txtRegistration0.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblSerial
        '
        Me.lblSerial.AutoSize = True
        Me.lblSerial.BackColor = System.Drawing.Color.Black
        Me.lblSerial.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSerial.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerial.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblSerial.Location = New System.Drawing.Point(52, 115)
        Me.lblSerial.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSerial.Size = New System.Drawing.Size(49, 23)
        Me.lblSerial.TabIndex = 14
        Me.lblSerial.Text = "Serial"
        '
        'lblNote
        '
        Me.lblNote.AutoSize = True
        Me.lblNote.BackColor = System.Drawing.Color.Black
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNote.ForeColor = System.Drawing.Color.White
        Me.lblNote.Location = New System.Drawing.Point(41, 67)
        Me.lblNote.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNote.Size = New System.Drawing.Size(42, 23)
        Me.lblNote.TabIndex = 13
        Me.lblNote.Text = "Note"
        '
        'picMark
        '
        Me.picMark.BackColor = System.Drawing.Color.Black
        Me.picMark.Cursor = System.Windows.Forms.Cursors.Default
        Me.picMark.ForeColor = System.Drawing.SystemColors.WindowText
        Me.picMark.Image = My.Resources.Resources.GetLostData32
        Me.picMark.Location = New System.Drawing.Point(33, 16)
        Me.picMark.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.picMark.Name = "picMark"
        Me.picMark.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picMark.Size = New System.Drawing.Size(32, 32)
        Me.picMark.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picMark.TabIndex = 17
        Me.picMark.TabStop = False
        '
        'frmRegistration
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(471, 261)
        Me.Controls.Add(Me.picMark)
        Me.Controls.Add(Me.txtRegistration2)
        Me.Controls.Add(Me.txtRegistration1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtRegistration0)
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.lblNote)
        Me.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegistration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.picMark, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents picMark As System.Windows.Forms.PictureBox
    Private WithEvents tmrCheck As System.Windows.Forms.Timer
    Private WithEvents txtRegistration2 As System.Windows.Forms.TextBox
    Private WithEvents txtRegistration1 As System.Windows.Forms.TextBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents txtRegistration0 As System.Windows.Forms.TextBox
    Private WithEvents lblSerial As System.Windows.Forms.Label
    Private WithEvents lblNote As System.Windows.Forms.Label
#End Region
End Class
