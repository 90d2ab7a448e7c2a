''' <summary>
''' Loads the program's interface strings from a per-language text file into public string arrays,
''' and re-applies designer resources to a form for a chosen culture. GetLangString takes the
''' language code from the registry, or picks the first language file found in the application
''' folder and saves that choice, then fills the arrays by position, one file line per entry.
''' SetLanguage switches the thread cultures and walks the form's controls, tool strips and
''' drop-down items through the ApplyResouce overloads. Errors are appended to the shared ErrInfo
''' text instead of being thrown, except in the steps of GetLangString that come before its Try.
''' </summary>
Module modLanguage
    ''' <summary>
    ''' Language code read from or saved to the registry; it also forms the name of the file lang
    ''' &amp; ".txt" that is read from the application folder.
    ''' </summary>
    Public lang As String
    ''' <summary>
    ''' The upper bounds fix how many lines GetLangString reads for each group, 94 in all, so adding
    ''' an entry means adding a read and a line at the matching position in the language file.
    ''' </summary>
    Public lanWMI(1) As String
    Public lanScanDisk(0) As String
    Public lanProject(2) As String
    Public lanNTFS(8) As String
    Public lanNode(0) As String
    Public lanGDI(0) As String
    Public lanFAT32(12) As String
    Public lanDisk(0) As String
    Public lanRegister(9) As String
    Public lanAbout(1) As String
    Public lanProgress(15) As String
    Public lanMain(34) As String

    Public Sub GetLangString()

        ' The same root, key path and value name are passed to SaveRegKey below, so a choice saved
        ' there is read back here on the next call.
        lang = GetRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang")

        ' The folder is probed only when no language is stored. The order of the checks is the
        ' priority, so en.txt wins whenever it exists, and the first match is saved so that later
        ' runs skip the probing. If no file matches, lang stays empty.
        If lang.Length = 0 Then

            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\en.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "en")
                lang = "en"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\de.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "de")
                lang = "de"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\fr.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "fr")
                lang = "fr"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\es.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "es")
                lang = "es"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\it.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "it")
                lang = "it"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\pt.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "pt")
                lang = "pt"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\ja.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "ja")
                lang = "ja"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\ru.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "ru")
                lang = "ru"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\zh.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "zh")
                lang = "zh"
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\zt.txt") = True Then
                SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, "Software\GetLostData\Language", "Lang", "zt")
                lang = "zt"
            End If

        End If

        ' The file is opened read-only with no sharing and outside the Try, so a missing or locked
        ' file raises to the caller instead of being logged.
        Dim myStream As New System.IO.FileStream(My.Application.Info.DirectoryPath & "\" & lang & ".txt", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Dim myReader As New System.IO.StreamReader(myStream)
        ' Lines are consumed strictly in order, so only a line's position decides which entry it
        ' fills. Mid(line, 5) keeps the text from the fifth character on and drops a
        ' four-character prefix: "abcdScan" yields "Scan". A failure part-way leaves the later
        ' entries with their earlier values.
        Try
            lanWMI(0) = Mid(myReader.ReadLine, 5)
            lanWMI(1) = Mid(myReader.ReadLine, 5)
            lanScanDisk(0) = Mid(myReader.ReadLine, 5)
            lanProject(0) = Mid(myReader.ReadLine, 5)
            lanProject(1) = Mid(myReader.ReadLine, 5)
            lanProject(2) = Mid(myReader.ReadLine, 5)
            lanNTFS(0) = Mid(myReader.ReadLine, 5)
            lanNTFS(1) = Mid(myReader.ReadLine, 5)
            lanNTFS(2) = Mid(myReader.ReadLine, 5)
            lanNTFS(3) = Mid(myReader.ReadLine, 5)
            lanNTFS(4) = Mid(myReader.ReadLine, 5)
            lanNTFS(5) = Mid(myReader.ReadLine, 5)
            lanNTFS(6) = Mid(myReader.ReadLine, 5)
            lanNTFS(7) = Mid(myReader.ReadLine, 5)
            lanNTFS(8) = Mid(myReader.ReadLine, 5)
            lanNode(0) = Mid(myReader.ReadLine, 5)
            lanGDI(0) = Mid(myReader.ReadLine, 5)
            lanFAT32(0) = Mid(myReader.ReadLine, 5)
            lanFAT32(1) = Mid(myReader.ReadLine, 5)
            lanFAT32(2) = Mid(myReader.ReadLine, 5)
            lanFAT32(3) = Mid(myReader.ReadLine, 5)
            lanFAT32(4) = Mid(myReader.ReadLine, 5)
            lanFAT32(5) = Mid(myReader.ReadLine, 5)
            lanFAT32(6) = Mid(myReader.ReadLine, 5)
            lanFAT32(7) = Mid(myReader.ReadLine, 5)
            lanFAT32(8) = Mid(myReader.ReadLine, 5)
            lanFAT32(9) = Mid(myReader.ReadLine, 5)
            lanFAT32(10) = Mid(myReader.ReadLine, 5)
            lanFAT32(11) = Mid(myReader.ReadLine, 5)
            lanFAT32(12) = Mid(myReader.ReadLine, 5)
            lanDisk(0) = Mid(myReader.ReadLine, 5)
            lanRegister(0) = Mid(myReader.ReadLine, 5)
            lanRegister(1) = Mid(myReader.ReadLine, 5)
            lanRegister(2) = Mid(myReader.ReadLine, 5)
            lanRegister(3) = Mid(myReader.ReadLine, 5)
            lanRegister(4) = Mid(myReader.ReadLine, 5)
            lanRegister(5) = Mid(myReader.ReadLine, 5)
            lanRegister(6) = Mid(myReader.ReadLine, 5)
            lanRegister(7) = Mid(myReader.ReadLine, 5)
            lanRegister(8) = Mid(myReader.ReadLine, 5)
            lanRegister(9) = Mid(myReader.ReadLine, 5)
            lanAbout(0) = Mid(myReader.ReadLine, 5)
            lanAbout(1) = Mid(myReader.ReadLine, 5)
            lanProgress(0) = Mid(myReader.ReadLine, 5)
            lanProgress(1) = Mid(myReader.ReadLine, 5)
            lanProgress(2) = Mid(myReader.ReadLine, 5)
            lanProgress(3) = Mid(myReader.ReadLine, 5)
            lanProgress(4) = Mid(myReader.ReadLine, 5)
            lanProgress(5) = Mid(myReader.ReadLine, 5)
            lanProgress(6) = Mid(myReader.ReadLine, 5)
            lanProgress(7) = Mid(myReader.ReadLine, 5)
            lanProgress(8) = Mid(myReader.ReadLine, 5)
            lanProgress(9) = Mid(myReader.ReadLine, 5)
            lanProgress(10) = Mid(myReader.ReadLine, 5)
            lanProgress(11) = Mid(myReader.ReadLine, 5)
            lanProgress(12) = Mid(myReader.ReadLine, 5)
            lanProgress(13) = Mid(myReader.ReadLine, 5)
            lanProgress(14) = Mid(myReader.ReadLine, 5)
            lanProgress(15) = Mid(myReader.ReadLine, 5)
            lanMain(0) = Mid(myReader.ReadLine, 5)
            lanMain(1) = Mid(myReader.ReadLine, 5)
            lanMain(2) = Mid(myReader.ReadLine, 5)
            lanMain(3) = Mid(myReader.ReadLine, 5)
            lanMain(4) = Mid(myReader.ReadLine, 5)
            lanMain(5) = Mid(myReader.ReadLine, 5)
            lanMain(6) = Mid(myReader.ReadLine, 5)
            lanMain(7) = Mid(myReader.ReadLine, 5)
            lanMain(8) = Mid(myReader.ReadLine, 5)
            lanMain(9) = Mid(myReader.ReadLine, 5)
            lanMain(10) = Mid(myReader.ReadLine, 5)
            lanMain(11) = Mid(myReader.ReadLine, 5)
            lanMain(12) = Mid(myReader.ReadLine, 5)
            lanMain(13) = Mid(myReader.ReadLine, 5)
            lanMain(14) = Mid(myReader.ReadLine, 5)
            lanMain(15) = Mid(myReader.ReadLine, 5)
            lanMain(16) = Mid(myReader.ReadLine, 5)
            lanMain(17) = Mid(myReader.ReadLine, 5)
            lanMain(18) = Mid(myReader.ReadLine, 5)
            lanMain(19) = Mid(myReader.ReadLine, 5)
            lanMain(20) = Mid(myReader.ReadLine, 5)
            lanMain(21) = Mid(myReader.ReadLine, 5)
            lanMain(22) = Mid(myReader.ReadLine, 5)
            lanMain(23) = Mid(myReader.ReadLine, 5)
            lanMain(24) = Mid(myReader.ReadLine, 5)
            lanMain(25) = Mid(myReader.ReadLine, 5)
            lanMain(26) = Mid(myReader.ReadLine, 5)
            lanMain(27) = Mid(myReader.ReadLine, 5)
            lanMain(28) = Mid(myReader.ReadLine, 5)
            lanMain(29) = Mid(myReader.ReadLine, 5)
            lanMain(30) = Mid(myReader.ReadLine, 5)
            lanMain(31) = Mid(myReader.ReadLine, 5)
            lanMain(32) = Mid(myReader.ReadLine, 5)
            lanMain(33) = Mid(myReader.ReadLine, 5)
            lanMain(34) = Mid(myReader.ReadLine, 5)
        Catch ex As Exception
            ErrInfo &= "modLanguage<GetLanguageString>: " & ex.ToString & vbNewLine
        End Try

        ' Runs even after a failed read because the Catch swallows the exception; closing the
        ' reader also closes the stream.
        myReader.Close()
        myStream.Close()
    End Sub

    ''' <summary>
    ''' Returns False if any step here throws, for example when GetCultureInfo gets an unknown name.
    ''' Failures inside the ApplyResouce walk are logged there and do not change the result. Both
    ''' thread cultures are set, so the thread also formats numbers and dates for that culture, and
    ''' the resource manager picks the matching resources for the form's type.
    ''' </summary>
    Public Function SetLanguage(ByVal languageName As String, ByVal frm As Form) As Boolean
        Try
            System.Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo(languageName)
            System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo(languageName)
            Dim manager As New ComponentModel.ComponentResourceManager(frm.GetType())
            ' "$this" is the name the Windows Forms designer gives the form itself, so the form's
            ' own properties are set before its children.
            manager.ApplyResources(frm, "$this")
            ApplyResouce(frm, manager)
            Return True
        Catch ex As Exception
            ErrInfo &= "modLanguage<SetLanguage> " & ex.ToString & vbNewLine
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Depth-first walk: each child gets resources by its Name, then its own children are visited,
    ''' then its items if it is a tool strip. The Try wraps the whole loop, so one failing child
    ''' stops the remaining siblings at this level.
    ''' </summary>
    Private Sub ApplyResouce(ByVal control As Control, ByVal res As ComponentModel.ComponentResourceManager)
        Try
            For Each x As Control In control.Controls
                res.ApplyResources(x, x.Name)
                ApplyResouce(x, res)
                ' ToolStrip items are not in Controls, so they need the ToolStrip overload. Plain
                ' ToolStrips and derived strips such as MenuStrip and StatusStrip take this branch.
                If TypeOf x Is ToolStrip Then
                    ApplyResouce(CType(x, ToolStrip), res)
                End If
            Next
        Catch ex As Exception
            ErrInfo &= "modLanguage<ApplyResouce>: " & ex.ToString & vbNewLine
        End Try

    End Sub

    ''' <summary>
    ''' Each item goes to the ToolStripItem overload, chosen by the item's static type, which
    ''' handles the nested drop-down levels.
    ''' </summary>
    Private Sub ApplyResouce(ByVal toolstrip As ToolStrip, ByVal resources As ComponentModel.ComponentResourceManager)
        Try
            If toolstrip.Items.Count > 0 Then
                For Each item As ToolStripItem In toolstrip.Items
                    ApplyResouce(item, resources)
                Next
            End If
        Catch ex As Exception
            ErrInfo &= "modLanguage<ApplyResouce>: " & ex.ToString & vbNewLine
        End Try

    End Sub

    Private Sub ApplyResouce(ByVal item As ToolStripItem, ByVal resources As ComponentModel.ComponentResourceManager)
        Try
            resources.ApplyResources(item, item.Name)
            ' True for menu items, drop-down buttons and split buttons, which own DropDownItems
            ' collections; recursion below reaches submenus at any depth.
            If item.GetType.IsSubclassOf(GetType(ToolStripDropDownItem)) Then
                Dim dropDownItem As ToolStripDropDownItem = CType(item, ToolStripDropDownItem)
                If dropDownItem.DropDownItems.Count > 0 Then
                    For Each childItem As ToolStripItem In dropDownItem.DropDownItems
                        ApplyResouce(childItem, resources)
                    Next
                End If
            End If
        Catch ex As Exception
            ErrInfo &= "modLanguage<ApplyResouce>: " & ex.ToString & vbNewLine
        End Try

    End Sub

    ''' <summary>
    ''' The Boolean result is discarded; SetLanguage already catches its own exceptions.
    ''' </summary>
    Public Sub ChangeLanguage(ByVal languageName As String, ByVal frm As Form)
        Try
            SetLanguage(languageName, frm)
        Catch ex As Exception
            ErrInfo &= "modLanguage<ChangeLanguage>: " & ex.ToString & vbNewLine
        End Try

    End Sub

End Module
