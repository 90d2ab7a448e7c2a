' Shows the about box. The font is chosen by language, the captions come from the lanAbout and
' lanRegister arrays, and each control is centred across the client width while the form is
' hidden.
Option Explicit On
Option Strict On

Imports System.Drawing.Text

Public Class frmAbout

    ''' <summary>
    ''' For zh and zt, the installed families are searched for SimSun-ExtB; if it is missing,
    ''' myFontName keeps its previous value.
    ''' </summary>
    Private Sub SetDisplayFont()
        Dim Fonts() As FontFamily
        Dim objFont As FontFamily
        Dim objInstalledFonts As InstalledFontCollection

        If lang = "zh" Or lang = "zt" Then
            objInstalledFonts = New InstalledFontCollection
            Fonts = objInstalledFonts.Families
            For Each objFont In Fonts
                If objFont.Name = "SimSun-ExtB" Then
                    myFontName = objFont.Name
                    Exit For
                End If
            Next
            objInstalledFonts.Dispose()
        End If

        cmdOK.Font = New Font(myFontName, myFontSize)
        lblNote.Font = New Font(myFontName, myFontSize)
        lblSoftwareVersion.Font = New Font(myFontName, myFontSize)
    End Sub

    Private Sub frmAbout_Load(ByVal sender As System.Object,
    ByVal e As System.EventArgs) Handles MyBase.Load
        SetDisplayFont()

        ' The form stays hidden while fonts, texts and positions change, and it is shown once
        ' layout is done.
        Visible = False

        Text = lanAbout(0)
        cmdOK.Text = lanRegister(0)
        lblNote.Text = lanAbout(1)

        ' Each control's left edge is (Width - 2 × border - control width) / 2; for example, 400,
        ' 4 and 100 give 146.
        picMark.Left = CInt((Width - 2 * SystemInformation.FrameBorderSize.Width -
        picMark.Width) / 2)

        lblSoftwareVersion.Text = "GetLostData 3.6"
        lblSoftwareVersion.Left = CInt((Width - 2 * SystemInformation.FrameBorderSize.Width -
        lblSoftwareVersion.Width) / 2)

        lblNote.Left = CInt((Width - 2 * SystemInformation.FrameBorderSize.Width -
        lblNote.Width) / 2)

        cmdOK.Left = CInt((Width - 2 * SystemInformation.FrameBorderSize.Width -
        cmdOK.Width) / 2)
        lineSeperator.Location = New Point(
            CInt((Width - 2 * SystemInformation.FrameBorderSize.Width -
                    lineSeperator.Size.Width) / 2),
                lineSeperator.Location.Y)
        Visible = True
    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object,
    ByVal e As System.EventArgs) Handles cmdOK.Click
        Close()
    End Sub
End Class
