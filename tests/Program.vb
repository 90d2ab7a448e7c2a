' The program as its start joins it: the main window loaded once (language file, drive list,
' registration state), shared by the tests that drive it.
Module Program
    Private loaded As Boolean
    Private WithEvents messageTimer As New Timer With {.Interval = 50}

    ''' <summary>The texts of the message boxes shown so far; each is answered with Answer.</summary>
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK

    Public ReadOnly Property Main As frmMain
        Get
            Dim form As frmMain = GetLostData.My.MyProject.Forms.frmMain
            If Not loaded Then
                messageTimer.Start()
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

    ''' <summary>
    ''' A scan as btnScan / btnDeepScan start it: disk and partition picked (partition -1 = the
    ''' whole disk), then the progress window runs ScanSystem and closes.
    ''' </summary>
    Public Sub Scan(disk As Integer, partition As Integer, deep As Boolean)
        Dim form As frmMain = Program.Main
        pDrvFast = disk
        pPartFast = partition
        bDeepScan = deep
        progType = PROGRESS_TYPE.SCAN_SYSTEM_PROGRESS
        Progress.ShowDialog()
    End Sub

    ''' <summary>The node at a path of node texts below root, or Nothing.</summary>
    Public Function Find(root As dynNode, ParamArray path As String()) As dynNode
        Dim node As dynNode = root
        For Each text As String In path
            Dim child As dynNode = Nothing
            For i As Integer = 1 To node.nodes.count
                If node.nodes(i).text = text Then child = node.nodes(i) : Exit For
            Next
            If child Is Nothing Then Return Nothing
            node = child
        Next
        Return node
    End Function

    Private Sub messageTimer_Tick(sender As Object, e As EventArgs) Handles messageTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
            box.DialogResult = Answer
        Next
    End Sub

    ''' <summary>A control of a form by its name.</summary>
    Public Function Part(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Lets the program's timers and events run until done() holds (at most 10 s).</summary>
    Public Sub WaitFor(done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(10)
        Do Until done() OrElse Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Calls a form's event handler as the event does: handler is "control_Event", the sender the
    ''' control of that name.
    ''' </summary>
    Public Sub Raise(form As Form, handler As String, e As EventArgs)
        Dim method As Reflection.MethodInfo = form.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        method.Invoke(form, {form.Controls.Find(handler.Split("_"c)(0), True)(0), e})
    End Sub

    ''' <summary>
    ''' No HTML engine runs here, so a WebBrowser drops the page it is given. This gives it a host that
    ''' keeps the page, so that DocumentText reads back the text it was given.
    ''' </summary>
    Public Sub KeepPages(browser As WebBrowser)
        Dim host As Reflection.FieldInfo = GetType(WebBrowserBase).GetField("webHost", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        host.SetValue(browser, New PageHost(host.FieldType, {""}).GetTransparentProxy())
    End Sub

    ' Answers every member of the engine's interfaces with an empty value, another such host for
    ' an interface, and the page text for the document element's OuterHTML.
    Private Class PageHost
        Inherits Runtime.Remoting.Proxies.RealProxy
        Private ReadOnly page As String()
        Public Sub New(type As Type, page As String())
            MyBase.New(type)
            Me.page = page
        End Sub
        Public Overrides Function Invoke(msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
            Dim c = CType(msg, Runtime.Remoting.Messaging.IMethodCallMessage)
            Dim type As Type = CType(c.MethodBase, Reflection.MethodInfo).ReturnType
            Dim result As Object = Nothing
            If c.MethodName = "set_OuterHTML" Then page(0) = CStr(c.Args(0))
            If c.MethodName = "get_OuterHTML" Then
                result = page(0)
            ElseIf type.IsInterface AndAlso type.Namespace.StartsWith("Mono.WebBrowser") Then
                result = New PageHost(type, page).GetTransparentProxy()
            ElseIf type.IsValueType AndAlso type IsNot GetType(Void) Then
                result = Activator.CreateInstance(type)
            End If
            Return New Runtime.Remoting.Messaging.ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        End Function
    End Class

    ''' <summary>
    ''' Runs body with the drive list made from one image of tests/images alone (GETLOSTDATA_DISKS
    ''' names it), then lists the usual images again for the other tests.
    ''' </summary>
    Public Sub OnImage(image As String, body As Action)
        Dim disks As String = Environment.GetEnvironmentVariable("GETLOSTDATA_DISKS")
        Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", Path.Combine(Path.GetDirectoryName(disks.Split(":"c)(0)), image))
        Try
            Main.RefreshDriveInfo()
            body()
        Finally
            Environment.SetEnvironmentVariable("GETLOSTDATA_DISKS", disks)
            Main.RefreshDriveInfo()
        End Try
    End Sub

    ''' <summary>The originals that make-images.sh copied into the images.</summary>
    Public Function Original(path As String) As String
        Return IO.Path.Combine(Environment.GetEnvironmentVariable("GETLOSTDATA_FILES"), path)
    End Function
End Module
