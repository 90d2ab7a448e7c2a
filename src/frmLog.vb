' Shows the error text, a blank line, then the log text.
Option Explicit On
Option Strict On

Friend Class frmLog

    Private Sub frmLog_Load(ByVal sender As System.Object,
    ByVal e As System.EventArgs) Handles MyBase.Load
        txtLogInfo.Text = ErrInfo & vbCrLf & vbCrLf & LogInfo
    End Sub

End Class
