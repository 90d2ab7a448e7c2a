' The program as its start joins it: the main window loaded once (language file, drive list,
' registration state), shared by the tests that drive it.
Module Program
    Private loaded As Boolean

    Public ReadOnly Property Main As frmMain
        Get
            Dim form As frmMain = GetLostData.My.MyProject.Forms.frmMain
            If Not loaded Then
                form.Show()
                Application.DoEvents()
                loaded = True
            End If
            Return form
        End Get
    End Property

    Public ReadOnly Property Progress As frmProgress
        Get
            Return GetLostData.My.MyProject.Forms.frmProgress
        End Get
    End Property

    ''' <summary>The originals that make-images.sh copied into the images.</summary>
    Public Function Original(path As String) As String
        Return IO.Path.Combine(Environment.GetEnvironmentVariable("GETLOSTDATA_FILES"), path)
    End Function
End Module
