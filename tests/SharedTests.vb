' The progress window's recover, the log and the language switch, on plain input.
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SharedTests

    ' A disk image of its own (same-names.img), listed for this test alone: two folders hold files
    ' of the same names, one with no extension and one with a "_" after its dot. By file type each
    ' pair goes to one folder, here under a target folder whose name has a dot, and the second of
    ' each pair is numbered.
    <Test> Public Sub RecoverByTypeNumbersSameNamedFiles()
        Dim target As String = Path.Combine(Path.GetTempPath(), "recovered." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
        OnImage("same-names.img", Sub()
            Program.Scan(1, 1, False)
            Program.Main.tabRecover.SelectedTab = Program.Main.tFileType
            copyFileFolder = target
            progType = PROGRESS_TYPE.RECOVER_FILE_PROGRESS
            Progress.ShowDialog()
            Dim recovered As String() = Directory.GetFiles(target, "*", SearchOption.AllDirectories)
            Assert.That(recovered.Select(Function(f) Path.GetFileName(f)), [Is].EquivalentTo({"to_do", "to_do_1", "list.b_c", "list_1.b_c"}))
            Assert.That(recovered.Select(Function(f) File.ReadAllText(f)), [Is].EquivalentTo(
                Directory.GetFiles(Original("same"), "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f))))
        End Sub)
        Directory.Delete(target, True)
    End Sub

    ' The log's file cannot be opened while its name is still empty: the error goes to ErrInfo.
    <Test> Public Sub SaveToLogReportsAFileItCannotOpen()
        Dim name As String = logFileName
        Try
            logFileName = ""
            SaveToLog("line")
            Assert.That(ErrInfo, Does.EndWith("modLog<SaveToLog>: Path is an empty string" & vbNewLine))
        Finally
            logFileName = name
        End Try
    End Sub

    ' Setting the language gives the main window's toolbar, a plain ToolStrip, its items' texts.
    <Test> Public Sub SetLanguageTranslatesToolbarItems()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim uiCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Using form As New frmMain()
                Dim text As String = form.btnClose.Text
                form.btnClose.Text = ""
                Assert.IsTrue(SetLanguage("en", form))
                Assert.AreEqual(text, form.btnClose.Text)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Threading.Thread.CurrentThread.CurrentUICulture = uiCulture
        End Try
    End Sub

End Class
