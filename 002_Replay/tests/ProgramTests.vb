' Each test runs Program.Main against the gclib stand-in in a fresh temporary working folder,
' with what it prints and what the controller is told captured; the tests of this class run one
' after another, since the working folder and the console belong to the whole process.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly standardOut As TextWriter = Console.Out
    Private ReadOnly standardError As TextWriter = Console.Error
    Private ReadOnly output As New StringWriter()
    Private ReadOnly told As New StringWriter()

    Public Sub New()
        Directory.SetCurrentDirectory(Directory.CreateTempSubdirectory().FullName)
        Console.SetOut(output)
        Console.SetError(told)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(standardOut)
        Console.SetError(standardError)
        Directory.SetCurrentDirectory(startFolder)
    End Sub

    ' Runs record with the address and fails, rather than hangs, when it never ends.
    Private Function Record(ParamArray args As String()) As Integer
        Dim run = Task.Run(Function() Program.Main(args))
        Assert.True(run.Wait(TimeSpan.FromSeconds(30)), "record did not end")
        Return run.Result
    End Function

    Private Function ControllerLines() As String()
        Return told.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ReplaysARecordingLongerThanTheBuffer()
        File.WriteAllLines("positions.txt", Enumerable.Range(0, 700).Select(Function(i) CStr(1000 + i * (i Mod 7))))

        Assert.Equal(0, Record("127.0.0.1"))
        Dim lines = ControllerLines()
        Assert.Contains("DT 1", lines)
        Assert.Equal($"axis A at {699 * (699 Mod 7)}", lines.Last())
    End Sub

    <Fact>
    Public Sub ReplaysARecordingShorterThanTheBuffer()
        File.WriteAllLines("positions.txt", {"100", "130", "90", "250"})

        Assert.Equal(0, Record("127.0.0.1"))
        Assert.Equal({"CD 30", "CD -40", "CD 160"}, ControllerLines().Where(Function(l) l.StartsWith("CD ") AndAlso l <> "CD 0=0"))
        Assert.Equal("axis A at 150", ControllerLines().Last())
    End Sub

    <Fact>
    Public Sub WithoutControllerOrPositionsFailsButClosesAndWithWrongArgumentsPrintsUsage()
        File.WriteAllLines("positions.txt", {"100", "130"})
        Assert.Equal(1, Record("controller.invalid"))
        Assert.Contains("no controller answers at controller.invalid", output.ToString())
        Assert.Equal("axis A at 0", ControllerLines().Last())

        File.Delete("positions.txt")
        Assert.Equal(1, Record("127.0.0.1"))
        Assert.Contains("Failed to open positions.txt", output.ToString())
        Assert.Contains("MO", ControllerLines())

        Assert.Equal(1, Record())
        Assert.Contains("Usage: record.exe ADDRESS", output.ToString())
    End Sub
End Class
