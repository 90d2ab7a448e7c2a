' Maps a file name to a FILEHEAD_ID_FAT32 value by looking only at the text after its last dot,
' and computes an 8-bit rotating checksum over a name's bytes. The extension lookup is one
' case-insensitive Select Case, so several extensions can share one ID and any unlisted extension
' falls to H_ELSE. The checksum walks the name's Latin-1 bytes from first to last, rotating the
' running sum right by one bit before adding each byte, and uses ShiftRightFAT32 for the shift.
' The two routines share no state and need no call order.
Partial Module modFAT32

    'ファイル拡張子からシグネチャの調査
    Private Function FileExtensionIsExistFAT32(ByVal FileName As String) As FILEHEAD_ID_FAT32
        Dim extName As String = "" '拡張子

        'ファイル拡張子の位置を調べる
        Dim dotIndex As Integer = InStrRev(FileName, ".")
        If dotIndex = 0 Then
            Return FILEHEAD_ID_FAT32.H_ELSE
        Else
            ' A trailing dot leaves an empty extension, which matches no case below and returns
            ' H_ELSE.
            extName = Mid(FileName, dotIndex + 1)
        End If

        ' Lowercasing makes "JPG" and "jpg" match the same case, which is why every list below is
        ' written in lowercase.
        Select Case extName.ToLower()
            Case "jpg", "jpeg"
                Return FILEHEAD_ID_FAT32.HJPG
            Case "png"
                Return FILEHEAD_ID_FAT32.HPNG
            Case "bmp"
                Return FILEHEAD_ID_FAT32.HBMP
            Case "gif"
                Return FILEHEAD_ID_FAT32.HGIF
            Case "tif"
                Return FILEHEAD_ID_FAT32.HTIF
            Case "art"
                Return FILEHEAD_ID_FAT32.HART
            Case "pcx"
                Return FILEHEAD_ID_FAT32.HPCX
            Case "wmf"
                Return FILEHEAD_ID_FAT32.HWMF
            Case "emf"
                Return FILEHEAD_ID_FAT32.HEMF
            Case "cdr"
                Return FILEHEAD_ID_FAT32.HCDR
            Case "eml"
                Return FILEHEAD_ID_FAT32.HEML
            Case "dbx"
                Return FILEHEAD_ID_FAT32.HDBX
            Case "pst"
                Return FILEHEAD_ID_FAT32.HPST
            ' Every extension in this list returns the one ID HDOC, so the result alone cannot
            ' tell them apart.
            Case "doc", "xls", "dot", "ppt", "xla", "ppa", "pps", "pot", "msi", "sdw", "db"
                Return FILEHEAD_ID_FAT32.HDOC
            Case "rtf"
                Return FILEHEAD_ID_FAT32.HRTF
            Case "wpd"
                Return FILEHEAD_ID_FAT32.HWPD
            Case "psd"
                Return FILEHEAD_ID_FAT32.HPSD
            Case "pdf"
                Return FILEHEAD_ID_FAT32.HPDF
            Case "eps", "ps"
                Return FILEHEAD_ID_FAT32.HEPS
            Case "dwg"
                Return FILEHEAD_ID_FAT32.HDWG
            Case "zip", "jar"
                Return FILEHEAD_ID_FAT32.HZIP
            Case "rar"
                Return FILEHEAD_ID_FAT32.HRAR
            Case "arj"
                Return FILEHEAD_ID_FAT32.HARJ
            Case "gz", "tgz"
                Return FILEHEAD_ID_FAT32.HGZ
            Case "bz2"
                Return FILEHEAD_ID_FAT32.HBZ2
            Case "wav"
                Return FILEHEAD_ID_FAT32.HWAV
            Case "mid"
                Return FILEHEAD_ID_FAT32.HMID
            Case "ram", "ra"
                Return FILEHEAD_ID_FAT32.HRAM
            Case "avi"
                Return FILEHEAD_ID_FAT32.HAVI
            Case "mov"
                Return FILEHEAD_ID_FAT32.HMOV
            Case "fm"
                Return FILEHEAD_ID_FAT32.HFM
            Case "rm"
                Return FILEHEAD_ID_FAT32.HRM
            Case "mpg", "mpeg"
                Return FILEHEAD_ID_FAT32.HMPG
            Case "asf"
                Return FILEHEAD_ID_FAT32.HASF
            Case "mdb", "mda", "mde", "mdt"
                Return FILEHEAD_ID_FAT32.HMDB
            Case "sxw"
                Return FILEHEAD_ID_FAT32.HSXW
            Case "sxc"
                Return FILEHEAD_ID_FAT32.HSXC
            Case "sxm"
                Return FILEHEAD_ID_FAT32.HSXM
            Case "sxi"
                Return FILEHEAD_ID_FAT32.HSXI
            Case "sxd"
                Return FILEHEAD_ID_FAT32.HSXD
            Case "qdf"
                Return FILEHEAD_ID_FAT32.HQDF
            Case "qbb"
                Return FILEHEAD_ID_FAT32.HQBB
            Case "pwl"
                Return FILEHEAD_ID_FAT32.HPWL
            Case "sly", "srt", "slt"
                Return FILEHEAD_ID_FAT32.HSLY
            Case "wk1"
                Return FILEHEAD_ID_FAT32.HWK1
            Case "wk3"
                Return FILEHEAD_ID_FAT32.HWK3
            Case "wk4"
                Return FILEHEAD_ID_FAT32.HWK4
            Case "123"
                Return FILEHEAD_ID_FAT32.H123
            Case "lwp"
                Return FILEHEAD_ID_FAT32.HLWP
            Case "elf"
                Return FILEHEAD_ID_FAT32.HELF
            ' The line continuation keeps this a single Case, and every extension in it returns
            ' HEXE.
            Case "exe", "dll", "olb", "tpl", "scr", "drv", "vxd", "ocx", "vbx", _
                 "ax", "cpl", "rll", "lex", "ime", "tsp", "iec", "mui", "acm", "tlb", "sys"
                Return FILEHEAD_ID_FAT32.HEXE
            Case "pdb"
                Return FILEHEAD_ID_FAT32.HPDB
            Case "bas"
                Return FILEHEAD_ID_FAT32.HBAS
            Case "frx"
                Return FILEHEAD_ID_FAT32.HFRX
            Case "frm"
                Return FILEHEAD_ID_FAT32.HFRM
            Case "vbp"
                Return FILEHEAD_ID_FAT32.HVBP
            Case "swf"
                Return FILEHEAD_ID_FAT32.HSWF
            Case "class"
                Return FILEHEAD_ID_FAT32.HCLASS
            ' Unlisted extensions and empty ones land here.
            Case Else
                Return FILEHEAD_ID_FAT32.H_ELSE
        End Select
    End Function

#Region "ChkSum"
    ''' <summary>
    ''' Returns an 8-bit checksum of the name in the range 0 to 255. An empty name returns 0.
    ''' Each character counts as one byte (Latin-1), so the 11 bytes of a short entry, read as
    ''' Latin-1, give the checksum its long-name entries hold.
    ''' </summary>
    Private Function ChkSumFAT32(ByVal FileName As String) As Integer
        Dim return_value As Integer = 0
        Dim buffer As Integer = 0
        Dim szAsciiByte() As Byte '文字列が格納されるバイト配列変数を宣言
        Dim Size As Integer

        ' Size counts characters, and it matches the byte count below because code page 28591
        ' gives one byte per character.
        Size = FileName.Length '文字列の長さを取得
        szAsciiByte = System.Text.Encoding.GetEncoding(28591).GetBytes(FileName) 'バイト配列に変換

        '/*ファイル名を一文字ずつ取り出し、ビットをずらしながら計算する*/
        For i As Integer = Size - 1 To 0 Step -1
            ' Testing the low bit before the shift carries it into bit 7, which makes each step a
            ' one-bit right rotation of an 8-bit value.
            If (return_value And &H1) Then
                buffer = &H80
            Else
                buffer = &H0
            End If
            ' Worked example for "AB": starting at 0, adding 0x41 gives 0x41; its low bit is 1, so
            ' the next step is 0x80 + 0x20 + 0x42 = 0xE2. The And &HFF keeps the sum within one
            ' byte.
            return_value = (buffer + ShiftRightFAT32(return_value) + szAsciiByte(Size - 1 - i)) And &HFF
        Next
        Return return_value
    End Function
#End Region

    '単純な右ビットシフトではうまくいかない場合があるので自作
    Private Function ShiftRightFAT32(ByVal value As Integer) As Integer
        ' Integer division by 2 equals a one-bit right shift for the values 0 to 255 that
        ' ChkSumFAT32 passes in.
        Return value \ 2
    End Function
End Module
