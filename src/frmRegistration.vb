''' <summary>
''' Collects a three-part registration code, checks it against a code list downloaded from the
''' vendor site, and on a match e-mails the code with a machine code, saves the machine code to the
''' registry and unlocks main-form features. Each text box's TextChanged handler upper-cases the
''' input and arms tmrCheck. Its tick checks the segment last edited for four characters, and cmdOK
''' is enabled only while R1, R2 and R3 are all set. cmdOK_Click downloads the code list while nCode
''' is 0 and the mail settings while Password is Nothing, then keeps both in fields for later
''' clicks.
''' </summary>
Public Class frmRegistration
    Inherits System.Windows.Forms.Form

#Region "Global Registration Variables"
    ' Variables used in this class module:
    Private rTryNum As Integer
    Private RegCode As String
    ''' <summary>
    ''' Machine code built from the hard disk serial; compared with list entries, sent in the mail
    ''' and written to the registry.
    ''' </summary>
    Private SaveCode As String
    ''' <summary>
    ''' Number of entries in the downloaded code list; 0 means not loaded yet, so the next OK click
    ''' downloads it.
    ''' </summary>
    Private nCode As Integer
    ''' <summary>
    ''' Parallel to mMachine by index: entry i pairs serial mSerialCode(i) with optional machine
    ''' code mMachine(i).
    ''' </summary>
    Private mSerialCode() As String
    Private mMachine() As String
    Private SMTPHost As String
    Private Account As String
    ''' <summary>
    ''' Nothing marks the mail settings as not yet loaded, which triggers the eLink download.
    ''' </summary>
    Private Password As String = Nothing
    Private bSSL As Boolean
    ''' <summary>
    ''' Per-segment completeness flags for the three boxes, set and cleared by tmrCheck.
    ''' </summary>
    Private R1 As Boolean
    Private R2 As Boolean
    Private R3 As Boolean
    ''' <summary>
    ''' Index 0 to 2 of the box edited last, telling tmrCheck which segment to check.
    ''' </summary>
    Private RegSegment As Integer
#End Region

    ''' <summary>
    ''' For the "zh" and "zt" languages, replaces myFontName with SimSun-ExtB when that family is
    ''' installed; otherwise myFontName is left as is.
    ''' </summary>
    Private Sub SetDisplayFont()
        If lang = "zh" Or lang = "zt" Then
            Dim fonts As System.Drawing.Text.InstalledFontCollection
            Dim fontFamilies() As System.Drawing.FontFamily
            fonts = New System.Drawing.Text.InstalledFontCollection
            fontFamilies = fonts.Families
            Dim fontFamily As System.Drawing.FontFamily
            For Each fontFamily In fontFamilies
                If fontFamily.Name = "SimSun-ExtB" Then
                    myFontName = fontFamily.Name
                    Exit For
                End If
            Next fontFamily
        End If
        Me.Font = New System.Drawing.Font(myFontName, myFontSize)
        cmdCancel.Font = New System.Drawing.Font(myFontName, myFontSize)
        cmdOK.Font = New System.Drawing.Font(myFontName, myFontSize)
        lblNote.Font = New System.Drawing.Font(myFontName, myFontSize)
        lblSerial.Font = New System.Drawing.Font(myFontName, myFontSize)
    End Sub

    Private Sub frmRegister_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetDisplayFont()
        ' The form stays hidden while its texts and positions are set, then is shown.
        Visible = False
        Text = lanRegister(3)

        lblNote.Text = lanRegister(4)
        lblNote.Left = (Width - lblNote.Width) \ 2

        lblSerial.Text = lanRegister(2)
        ' Right-aligns the serial label 10 pixels left of the first code box.
        lblSerial.Left = txtRegistration0.Left - lblSerial.Width - 10

        cmdOK.Text = (lanRegister(0))
        cmdCancel.Text = (lanRegister(1))

        ' Centres the picture inside the frame borders, e.g. width 400, border 4, picture 100
        ' gives (400 - 8 - 100) / 2 = 146.
        picMark.Left = (Width - 2 * SystemInformation.FrameBorderSize.Width - picMark.Width) / 2

        Visible = True
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim SendMailOK As Boolean, bRegSerial As Boolean, bRegMachine As Boolean, bRegMail As Boolean
        ' Disabled first so the click cannot run again while DoEvents pumps messages during
        ' downloads.
        cmdOK.Enabled = False
        If (My.Computer.Network.IsAvailable) = True Then
            txtRegistration0.Text = Trim(txtRegistration0.Text)
            txtRegistration1.Text = Trim(txtRegistration1.Text)
            txtRegistration2.Text = Trim(txtRegistration2.Text)
            ' E.g. "ab12", "cd34", "ef56" become "AB12-CD34-EF56".
            RegCode = UCase(txtRegistration0.Text + "-" + txtRegistration1.Text + "-" + txtRegistration2.Text)
            SaveCode = GenRegCode(GetHardDiskSerialNumber)
            ' Check PDR Serial Code: aLink.txt
            Dim aString As String = Nothing
            If nCode = 0 Then
                rTryNum = 0
                While True
                    If DownloadFile("http://www.vendor.example/link/aLink.txt", aString) = True Then
                        ' Each CRLF line is one entry, "SERIAL" or "SERIAL MACHINE"; an empty line
                        ' left by a trailing CRLF gives a serial of "", which never equals a
                        ' hyphenated RegCode.
                        Dim aSegment() As String = Split(Strings.Left(aString, aString.Length), vbCrLf)
                        nCode = aSegment.GetUpperBound(0) + 1
                        ReDim Preserve mSerialCode(nCode - 1), mMachine(nCode - 1)
                        For i As Integer = 0 To nCode - 1
                            Dim bSegment() As String = Split(aSegment(i), " ")
                            mSerialCode(i) = bSegment(0)
                            ' A machine code is stored only when the line has exactly two
                            ' space-separated fields; otherwise mMachine(i) stays Nothing.
                            If bSegment.GetUpperBound(0) = 1 Then
                                mMachine(i) = bSegment(1)
                            End If
                        Next
                        Exit While
                    Else
                        rTryNum = rTryNum + 1
                        If rTryNum > 2 Then
                            MessageBox.Show(lanRegister(7) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        ' Keeps the form responsive between attempts; attempts follow each other
                        ' with no delay.
                        Application.DoEvents()
                    End If
                End While
            End If
            ' Get mail server settings: eLink.txt
            If Password Is Nothing Then
                rTryNum = 0
                aString = ""
                While True
                    If DownloadFile("http://www.vendor.example/link/eLink.txt", aString) = True Then
                        ' Drops the final two characters (a trailing CRLF) before splitting and
                        ' expects four lines: host, account, password and an SSL flag of "T". This
                        ' local array shadows the RegSegment field.
                        Dim RegSegment() As String = Split(Strings.Left(aString, aString.Length - 2), vbCrLf)
                        SMTPHost = Decipher(CipherString, RegSegment(0))
                        Account = Decipher(CipherString, RegSegment(1))
                        Password = Decipher(CipherString, RegSegment(2))
                        If RegSegment(3) = "T" Then
                            bSSL = True
                        Else
                            bSSL = False
                        End If
                        Exit While
                    Else
                        rTryNum = rTryNum + 1
                        If rTryNum > 2 Then
                            MessageBox.Show(lanRegister(7) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        Application.DoEvents()
                    End If
                End While
            End If
            ' Check Serial Code...
            bRegMachine = False
            bRegSerial = False
            bRegMail = False
            ' A serial match sets bRegSerial; the scan stops at the first matching entry that has
            ' no machine code or whose code equals SaveCode, so a serial listed only for other
            ' machines leaves bRegMachine False.
            For i As Integer = 0 To nCode - 1
                If RegCode = mSerialCode(i) Then
                    bRegSerial = True
                    If mMachine(i) Is Nothing Then
                        bRegMachine = True
                        Exit For
                    End If
                    If mMachine(i) = SaveCode Then
                        bRegMachine = True
                        Exit For
                    End If
                End If
            Next
            If Not Password Is Nothing Then
                bRegMail = True
            End If
            ' Warnings are checked in order: unknown serial, wrong machine, then missing mail
            ' settings.
            If bRegSerial = False Then
                MessageBox.Show(lanRegister(5) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ElseIf bRegMachine = False Then
                MessageBox.Show(lanRegister(6) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ElseIf bRegMail = False Then
                MessageBox.Show(lanRegister(7) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Dim AuthUser As String = Account
                Dim AuthPassword As String = Password
                ' Send register Email
                SendMailOK = QuickiEMail(AuthUser, "orders@vendor.example", "PDR serial code/" + RegCode + " " + SaveCode, CountryName + ", " + OSofComputer + " " + BitArchitecture, SMTPHost, 25, bSSL, Nothing, AuthPassword, Nothing)
                If SendMailOK Then
                    ' SaveCode is written under HKLM and main-form features are unlocked only
                    ' after the mail is sent.
                    SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Reg", "RegCode", SaveCode)
                    MessageBox.Show(lanRegister(9) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                    frmMain.mnuBuyNow.Visible = False
                    frmMain.mnuLicense.Visible = False
                    If frmMain.btnGoback.Visible = True Then
                        frmMain.btnRecover.Enabled = True
                    End If
                    bRegistered = True
                    Me.Close()
                Else
                    MessageBox.Show(lanRegister(7) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
            ' Clearing the boxes raises TextChanged, which re-arms tmrCheck and clears R3 on its
            ' next tick.
            txtRegistration0.Text = ""
            txtRegistration1.Text = ""
            txtRegistration2.Text = ""
        Else
            ' Without a network connection the form warns, clears the boxes and closes.
            MessageBox.Show(lanRegister(8) + " !", "GetLostData 3.6", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtRegistration0.Text = ""
            txtRegistration1.Text = ""
            txtRegistration2.Text = ""
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub tmrCheck_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCheck.Tick
        ' Runs once per edit: the timer turns itself off, and the next TextChanged re-arms it.
        tmrCheck.Enabled = False
        Select Case RegSegment
            Case 0
                If txtRegistration0.Text.Length = 4 Then
                    R1 = True
                    ' A full four-character segment moves focus to the next box, wrapping from the
                    ' third back to the first.
                    txtRegistration1.Focus()
                Else
                    R1 = False
                End If
            Case 1
                If txtRegistration1.Text.Length = 4 Then
                    R2 = True
                    txtRegistration2.Focus()
                Else
                    R2 = False
                End If
            Case 2
                If txtRegistration2.Text.Length = 4 Then
                    R3 = True
                    txtRegistration0.Focus()
                Else
                    R3 = False
                End If
        End Select
        ' Flags for other segments keep their last values, so shortening box 1 after all three
        ' were full clears only R1 and disables OK.
        If R1 And R2 And R3 Then
            cmdOK.Enabled = True
            cmdOK.Focus()
        Else
            cmdOK.Enabled = False
        End If
    End Sub

    Private Sub txtRegistration0_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRegistration0.TextChanged
        tmrCheck.Enabled = True
        RegSegment = 0
        txtRegistration0.Text = txtRegistration0.Text.ToUpper
        ' Writing the upper-case text back resets the caret, so it is moved to the end to let
        ' typing continue.
        txtRegistration0.SelectionStart = txtRegistration0.Text.Length
    End Sub

    Private Sub txtRegistration1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRegistration1.TextChanged
        tmrCheck.Enabled = True
        RegSegment = 1
        txtRegistration1.Text = txtRegistration1.Text.ToUpper
        txtRegistration1.SelectionStart = txtRegistration1.Text.Length
    End Sub

    Private Sub txtRegistration2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRegistration2.TextChanged
        tmrCheck.Enabled = True
        RegSegment = 2
        txtRegistration2.Text = txtRegistration2.Text.ToUpper
        txtRegistration2.SelectionStart = txtRegistration2.Text.Length
    End Sub

End Class
