' Reads a recovered file's bytes from the physical drive and shows them on the main form as a
' picture, an HTML page or an archive listing. Each display routine follows the same order: it
' opens the disk handle, picks an extractor from the node key, renders the buffer, and then closes
' the disk. Each routine leaves exactly one of the picture box, zip list view, web browser or hint
' label visible. Errors are appended to ErrInfo, but a failed open or close ends the whole
' application. SetPosition scales and centres the picture box inside its panel.
Option Explicit On

Imports System.IO

Module modGDI

    Public Enum SystemType As Integer '影像磁碟系統類別
        NTFS      '指 NTFS 檔案系統
        FAT32Del  '指 FAT32 檔案系統（已刪除範圍）
        FAT32Lost '指 FAT32 檔案系統（已遺失範圍）
    End Enum

    Public Enum DispType As Integer '要顯示影像檔的種類
        FilePicture '一般影像檔案
        FileZip     '內含影像壓縮檔案
        FileHtml    'Html 檔案
        FileDoc     'Doc 檔案
    End Enum

    Private Const EightMiBZIP As Integer = 8388608
    Public Const pgMaxim As Integer = 20000 '控制 Meter 最大值
    Public pgValue As Integer '控制 Meter 值

    '----------------------------------------------------------------------
    Public Sub displayPicture(ByVal cNd As dynNode)
        Dim OutBuffer() As Byte = {}


        Try
            Dim dstStream As MemoryStream = Nothing
            ' The drive handle comes from drvFast at index pDrvFast - 1, so pDrvFast counts from 1
            ' here.
            If Not OpenDisk(drvFast(pDrvFast - 1).drvHandle) Then
                ' A drive that cannot be opened is fatal: the End below stops the application
                ' instead of returning to the caller.
                ErrInfo &= "modGDI<displayPicture>: Some errors have been occured while getting PhysicalDrive device handle" & vbCrLf
                End
            End If

            ' The key's second character selects the file system. Under "F", only a key starting
            ' with "L" on a partition whose tableHeadSectorFAT32 is nonzero uses the lost-file
            ' extractor, so "LF…" with a zero head sector falls back to the deleted-file path.
            ' Because And does not short-circuit, drvFul.TABLE(cNd.pPart - 1) is indexed for every
            ' "F" key. Any other second character leaves the buffer empty.
            If Mid(cNd.key, 2, 1) = "N" Then
                OutBuffer = ExtractFileRecordNTFS(cNd)
            ElseIf Mid(cNd.key, 2, 1) = "F" Then
                If Left(cNd.key, 1) = "L" And drvFul.TABLE(cNd.pPart - 1).tableHeadSectorFAT32 <> 0 Then
                    OutBuffer = ExtractLostFileFAT32(cNd)
                Else
                    OutBuffer = ExtractDeletedFileFAT32(cNd)
                End If
            End If
            ' An empty or non-image buffer makes FromStream throw, which the inner Catch turns
            ' into the hint label.
            dstStream = New MemoryStream(OutBuffer)
            If dstStream IsNot Nothing Then
                Try
                    ' Wrapping the decoded image in a new Bitmap copies it, so the picture no
                    ' longer depends on the memory stream.
                    frmMain.picFileDisplay.Image = New System.Drawing.Bitmap(System.Drawing.Bitmap.FromStream(dstStream))
                    SetPosition(frmMain.panView, frmMain.picFileDisplay)
                    dstStream = Nothing
                    frmMain.lblHint.Visible = False
                    frmMain.lvZipView.Visible = False
                    frmMain.webBrowser.Visible = False
                    frmMain.picFileDisplay.Visible = True
                Catch ex As Exception
                    ' If decoding fails, the localized hint lanGDI(0) is shown in place of all the
                    ' viewers.
                    frmMain.picFileDisplay.Visible = False
                    frmMain.lvZipView.Visible = False
                    frmMain.webBrowser.Visible = False
                    frmMain.lblHint.Text = lanGDI(0)
                    ChangeLabelToFit()
                    frmMain.lblHint.Visible = True
                End Try
            End If

        Catch ex As Exception
            ErrInfo &= "modGDI<displayPicture>: " & ex.ToString & vbCrLf
        End Try
        ' This runs after both success and failure, so the disk handle is closed on every path
        ' that reaches here.
        OutBuffer = Nothing
        If Not CloseDisk() Then
            ErrInfo &= "modGDI<displayPicture>: Some errors have been occured while closing device handle" & vbCrLf
            End
        End If
    End Sub

    '----------------------------------------------------------------------
    Public Sub displayHTML(ByVal cNd As dynNode)
        Dim outBuffer() As Byte = {}

        Try
            Dim dstStream As MemoryStream = Nothing
            If Not OpenDisk(drvFast(pDrvFast - 1).drvHandle) Then
                ErrInfo &= "modGDI<displayHTML>: Some errors have been occured while getting PhysicalDrive device handle" & vbCrLf
                End
            End If

            If Mid(cNd.key, 2, 1) = "N" Then
                outBuffer = ExtractFileRecordNTFS(cNd)
            ElseIf Mid(cNd.key, 2, 1) = "F" Then
                If Left(cNd.key, 1) = "L" And drvFul.TABLE(cNd.pPart - 1).tableHeadSectorFAT32 <> 0 Then
                    outBuffer = ExtractLostFileFAT32(cNd)
                Else
                    outBuffer = ExtractDeletedFileFAT32(cNd)
                End If
            End If

            dstStream = New MemoryStream(outBuffer)
            ' Encoding.Default is the system ANSI code page, but StreamReader still honours a
            ' byte-order mark, so UTF-8 or UTF-16 files that have one decode correctly.
            Dim myReader As StreamReader = New StreamReader(dstStream, System.Text.Encoding.Default)
            ' There is no fallback hint here: any exception goes to the outer Catch, which only
            ' logs it and leaves the previous viewer visible.
            frmMain.webBrowser.DocumentText = myReader.ReadToEnd()
            frmMain.lblHint.Visible = False
            frmMain.picFileDisplay.Visible = False
            frmMain.lvZipView.Visible = False
            frmMain.webBrowser.Visible = True

        Catch ex As Exception
            ErrInfo &= "modGDI<displayHTML>: " & ex.ToString & vbCrLf
        End Try

        outBuffer = Nothing
        If Not CloseDisk() Then
            ErrInfo &= "modGDI<displayHTML>: Some errors have been occured while closing device handle" & vbCrLf
            End
        End If
    End Sub

    '----------------------------------------------------------------------
    Public Sub displayZip(ByVal cNd As dynNode)
        Dim OutBuffer() As Byte = {}
        Dim ZipObjs As SevenZip.ArchiveFileInfo() = Nothing
        Try
            Dim dstStream As MemoryStream = Nothing
            If Not OpenDisk(drvFast(pDrvFast - 1).drvHandle) Then
                ErrInfo &= "modGDI<displayZip>: Some errors have been occured while getting PhysicalDrive device handle" & vbCrLf
                End
            End If

            If Mid(cNd.key, 2, 1) = "N" Then
                OutBuffer = ExtractFileRecordNTFS(cNd)
            ElseIf Mid(cNd.key, 2, 1) = "F" Then
                If Left(cNd.key, 1) = "L" And drvFul.TABLE(cNd.pPart - 1).tableHeadSectorFAT32 <> 0 Then
                    OutBuffer = ExtractLostFileFAT32(cNd)
                Else
                    OutBuffer = ExtractDeletedFileFAT32(cNd)
                End If
            End If

            Try
                ' Any failure while reading the archive or filling the list falls to the Catch
                ' below, which shows the hint label.
                ZipObjs = GetZipArchives(New MemoryStream(OutBuffer))
                Dim lst As ListViewItem = Nothing
                With frmMain.lvZipView
                    .Items.Clear()
                    Dim i As Integer
                    For i = 0 To ZipObjs.GetUpperBound(0)
                        ' The node's imgIndex picks between two icon sets: 1 for folders and 3 for
                        ' files when it is 3, otherwise 2 and 4.
                        If cNd.imgIndex = 3 Then
                            If ZipObjs(i).IsDirectory Then
                                lst = .Items.Add(ZipObjs(i).FileName, 1)
                            Else
                                lst = .Items.Add(ZipObjs(i).FileName, 3)
                            End If
                        Else
                            If ZipObjs(i).IsDirectory Then
                                lst = .Items.Add(ZipObjs(i).FileName, 2)
                            Else
                                lst = .Items.Add(ZipObjs(i).FileName, 4)
                            End If
                        End If

                        If ZipObjs(i).IsDirectory Then
                            lst.SubItems.Add("0")
                        Else
                            ' The size is rounded up to whole kilobytes: 1 byte gives (0 \ 1024) +
                            ' 1 = 1 KB, 1024 gives 1 KB, and 1025 gives 2 KB. A 2,097,152-byte
                            ' entry shows as "2,048 KB".
                            lst.SubItems.Add(Format(((CLng(ZipObjs(i).Size) - 1) \ 1024) + 1, "##,##") & " KB")
                        End If
                        lst.SubItems.Add(Format(ZipObjs(i).LastWriteTime, "yyyy/MM/dd HH:mm:ss"))
                    Next
                End With
                frmMain.lblHint.Visible = False
                frmMain.webBrowser.Visible = False
                frmMain.picFileDisplay.Visible = False
                frmMain.lvZipView.Visible = True
            Catch ex As Exception
                frmMain.picFileDisplay.Visible = False
                frmMain.lvZipView.Visible = False
                frmMain.webBrowser.Visible = False
                frmMain.lblHint.Text = lanGDI(0)
                ChangeLabelToFit()
                frmMain.lblHint.Visible = True
            Finally
            End Try
        Catch ex As Exception
            ErrInfo &= "modGDI<displayZip>: " & ex.ToString & vbCrLf
        End Try

        ' Dropping the references lets the buffer and archive list be collected before the disk is
        ' closed.
        OutBuffer = Nothing
        ZipObjs = Nothing
        If Not CloseDisk() Then
            ErrInfo &= "modGDI<displayZip>: Some errors have been occured while closing device handle" & vbCrLf
            End
        End If
    End Sub

    '----------------------------------------------------------------------
    Public Sub SetPosition(ByVal picPanel As System.Windows.Forms.Control, ByVal picDisp As System.Windows.Forms.PictureBox)
        Try
            ' The box stays hidden while it is resized and moved. If an exception occurs, for
            ' example when Image is Nothing, it remains hidden.
            picDisp.Visible = False
            Dim CntrWidth As Integer = picPanel.Width
            Dim CntrHeight As Integer = picPanel.Height
            Dim DispWidth As Integer = picDisp.Image.Width
            Dim DispHeight As Integer = picDisp.Image.Height
            Dim NewLeft As Integer
            Dim NewTop As Integer
            Dim NewWidth As Integer
            Dim NewHeight As Integer

            ' An image that fits both dimensions is shown at natural size. Otherwise the aspect
            ' ratios decide whether width or height is clamped to the panel.
            If (DispWidth <= CntrWidth And DispHeight <= CntrHeight) Then
                picDisp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
            Else
                ' The box leaves auto-size mode first, or it would snap back to the image size.
                picDisp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
                ' Floating-point division is used here. For example, a panel of 400x300 (ratio
                ' 1.33) and an image of 800x400 (ratio 2) give a box 400 wide and 400*400/800 =
                ' 200 high.
                If DispWidth / DispHeight >= CntrWidth / CntrHeight Then
                    picDisp.Width = CntrWidth
                    picDisp.Height = CInt((CntrWidth * DispHeight) / DispWidth)
                Else
                    picDisp.Width = CInt((CntrHeight * DispWidth) / DispHeight)
                    picDisp.Height = CntrHeight
                End If
            End If

            NewWidth = picDisp.Width
            NewHeight = picDisp.Height
            ' Centring uses the final box size. In the example above, Left = 0 and Top =
            ' (300-200)/2 = 50. CInt rounds half to even, so an offset of 50.5 becomes 50.
            NewLeft = CInt((CntrWidth - NewWidth) / 2.0)
            NewTop = CInt((CntrHeight - NewHeight) / 2.0)
            picDisp.Left = NewLeft
            picDisp.Top = NewTop
            picDisp.Visible = True

        Catch ex As Exception
            ErrInfo &= "modGDI<SetPosition>: " & ex.ToString & vbCrLf
        End Try
    End Sub
End Module
