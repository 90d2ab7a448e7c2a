''' <summary>
''' These tests drive the registration and About windows as a user would. Registration is tried with
''' no server to reach, the message box is caught by Program's timer, and the check is that the
''' program stays unregistered. About is opened, its version and note texts are checked, and OK must
''' hide it.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class LicenseTests

    <Test> Public Sub RegistrationRefusesCodeWhenServerUnreachable()
        Dim main As frmMain = Program.Main
        Dim registration As frmRegistration = GetLostData.My.MyProject.Forms.frmRegistration
        Dim boxes = {"txtRegistration0", "txtRegistration1", "txtRegistration2"}.Select(Function(n) Part(Of TextBox)(registration, n)).ToArray()
        Dim ok As Button = Part(Of Button)(registration, "cmdOK")
        Messages.Clear()
        registration.Show()
        ' Once a box holds four characters, focus moves on to the next one, and the text is turned
        ' to capitals, as checked below.
        boxes(0).Text = "abcd"
        WaitFor(Function() boxes(1).Focused)
        boxes(1).Text = "EFGH"
        WaitFor(Function() boxes(2).Focused)
        Assert.IsFalse(ok.Enabled, "OK waits for all three boxes")
        boxes(2).Text = "IJKL"
        WaitFor(Function() ok.Enabled)
        Assert.AreEqual("ABCD", boxes(0).Text)
        ' With no server to reach, OK shows exactly one message box, which Program's timer records
        ' and answers.
        ok.PerformClick()
        registration.Close()
        Assert.AreEqual({lanRegister(7) & " !"}, Messages.ToArray())
        Assert.IsFalse(bRegistered)
        ' Registration failed, so both the buy and the license menu items stay visible.
        Assert.IsTrue(main.mnuBuyNow.Visible AndAlso main.mnuLicense.Visible)
    End Sub

    <Test> Public Sub AboutShowsVersionAndText()
        Dim about As frmAbout = GetLostData.My.MyProject.Forms.frmAbout
        about.Show()
        ' The version label is compared with a fixed text, so it must change with the program's
        ' version.
        Assert.AreEqual("GetLostData 3.6", Part(Of Label)(about, "lblSoftwareVersion").Text)
        Assert.AreEqual(lanAbout(1), Part(Of Label)(about, "lblNote").Text)
        Part(Of Button)(about, "cmdOK").PerformClick()
        Assert.IsFalse(about.Visible)
    End Sub

End Class
