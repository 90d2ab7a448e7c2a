<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ExitTests

    ' Exiting closes every form, so each way runs in a test process of its own (ExitBy below).
    ' The values the program writes on its first start are written here first, and put on disk:
    ' Mono writes them only seconds after they are set, and a child would see the key without them.
    <Test> Public Sub EachWayOfExitingEndsTheProgram()
        Dim main As frmMain = Program.Main
        FlushKeys(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\GetLostData"))
        For Each way In {"menu", "toolbar", "closebox"}
            Dim start As New ProcessStartInfo("mono", """" & GetType(ExitTests).Assembly.Location & """ ExitTests.ExitBy") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("GETLOSTDATA_EXIT_BY") = way
            Using child As Process = Process.Start(start)
                Dim output As String = child.StandardOutput.ReadToEnd()
                Assert.IsTrue(child.WaitForExit(60000), way)
                Assert.AreEqual(0, child.ExitCode, way & ": " & output)
            End Using
        Next
    End Sub

    Private Shared Sub FlushKeys(key As Microsoft.Win32.RegistryKey)
        key.Flush()
        For Each name As String In key.GetSubKeyNames()
            FlushKeys(key.OpenSubKey(name))
        Next
    End Sub

    <Test> Public Sub ExitBy()
        Dim way As String = Environment.GetEnvironmentVariable("GETLOSTDATA_EXIT_BY")
        If way Is Nothing Then Assert.Ignore("run by EachWayOfExitingEndsTheProgram")
        Dim main As frmMain = Program.Main
        Select Case way
            Case "menu" : main.Controls.OfType(Of MenuStrip)().First().Items("mnuFile").PerformClick()
            Case "toolbar" : main.btnClose.PerformClick()
            Case "closebox" : main.Close()
        End Select
        Application.DoEvents()
        Assert.AreEqual(0, Application.OpenForms.Count)
    End Sub

End Class
