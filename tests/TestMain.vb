
' Runs the tests of this assembly in its own process, so that the program's files (en.txt,
' libkernel32.so) are found beside the entry assembly as they are beside GetLostData.exe.
' An argument is a test name (or part of one) to run alone.
Module TestMain

    Private ReadOnly stdout As IO.TextWriter = Console.Out

    Private Class Listener
        Implements ITestListener
        Public Sub TestStarted(test As ITest) Implements ITestListener.TestStarted
        End Sub
        Public Sub TestFinished(result As ITestResult) Implements ITestListener.TestFinished
            If result.Test.IsSuite Then Return
            stdout.WriteLine("{0} {1}", result.ResultState.Status, result.Test.FullName)
            If result.ResultState.Status = TestStatus.Failed Then stdout.WriteLine(result.Message & vbLf & result.StackTrace)
        End Sub
        Public Sub TestOutput(output As TestOutput) Implements ITestListener.TestOutput
            stdout.Write(output.Text)
        End Sub
        Public Sub SendMessage(message As TestMessage) Implements ITestListener.SendMessage
        End Sub
    End Class

    Private Class NameFilter
        Inherits TestFilter
        Private ReadOnly part As String
        Public Sub New(part As String)
            Me.part = part
        End Sub
        Public Overrides Function Match(test As ITest) As Boolean
            Return test.FullName.Contains(part)
        End Function
        Public Overrides Function AddToXml(parentNode As TNode, recursive As Boolean) As TNode
            Return parentNode.AddElement("name", part)
        End Function
    End Class

    Function Main(args As String()) As Integer
        Dim runner As New NUnitTestAssemblyRunner(New DefaultTestAssemblyBuilder())
        runner.Load(GetType(TestMain).Assembly, New Dictionary(Of String, Object))
        Dim filter As TestFilter = If(args.Length = 0, TestFilter.Empty, New NameFilter(args(0)))
        Dim result As ITestResult = runner.Run(New Listener(), filter)
        Console.WriteLine("{0} passed, {1} failed", result.PassCount, result.FailCount)
        Console.Out.Flush()
        ' Ends at once: Mono's Environment.Exit can hang on the forms' and test workers' threads.
        _exit(If(result.FailCount = 0 AndAlso result.PassCount > 0, 0, 1))
        Return 0
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Sub _exit(status As Integer)
    End Sub

End Module
