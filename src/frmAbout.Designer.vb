<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.lblSoftwareVersion = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblNote = New System.Windows.Forms.Label()
        Me.lineSeperator = New System.Windows.Forms.Label()
        Me.picMark = New System.Windows.Forms.PictureBox()
        CType(Me.picMark, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSoftwareVersion
        '
        resources.ApplyResources(Me.lblSoftwareVersion, "lblSoftwareVersion")
        Me.lblSoftwareVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblSoftwareVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSoftwareVersion.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblSoftwareVersion.Name = "lblSoftwareVersion"
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabStop = False
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'lblNote
        '
        resources.ApplyResources(Me.lblNote, "lblNote")
        Me.lblNote.BackColor = System.Drawing.Color.Transparent
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.ForeColor = System.Drawing.Color.White
        Me.lblNote.Name = "lblNote"
        '
        'lineSeperator
        '
        Me.lineSeperator.BackColor = System.Drawing.Color.White
        Me.lineSeperator.ForeColor = System.Drawing.Color.Black
        resources.ApplyResources(Me.lineSeperator, "lineSeperator")
        Me.lineSeperator.Name = "lineSeperator"
        '
        'picMark
        '
        Me.picMark.BackColor = System.Drawing.SystemColors.Window
        Me.picMark.Cursor = System.Windows.Forms.Cursors.Default
        Me.picMark.ForeColor = System.Drawing.SystemColors.WindowText
        Me.picMark.Image = My.Resources.Resources.GetLostData32
        resources.ApplyResources(Me.picMark, "picMark")
        Me.picMark.Name = "picMark"
        Me.picMark.TabStop = False
        '
        'frmAbout
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.Black
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.lineSeperator)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblNote)
        Me.Controls.Add(Me.picMark)
        Me.Controls.Add(Me.lblSoftwareVersion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        CType(Me.picMark, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblSoftwareVersion As Windows.Forms.Label
    Private WithEvents picMark As Windows.Forms.PictureBox
    Private WithEvents cmdOK As Windows.Forms.Button
    Private WithEvents lblNote As Windows.Forms.Label
    Private WithEvents lineSeperator As Windows.Forms.Label
End Class
