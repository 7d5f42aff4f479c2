' Each test runs Program.Main in a fresh temporary working folder; the tests of this class run
' one after another, since the working folder and the console belong to the whole process.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Captured at construction, before the constructor switches folders, so Dispose can restore
    ''' the process-wide working folder.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly standardOut As TextWriter = Console.Out
    Private ReadOnly output As New StringWriter()

    Public Sub New()
        ' Relative paths in each test resolve inside this new temporary folder.
        Directory.SetCurrentDirectory(Directory.CreateTempSubdirectory().FullName)
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(standardOut)
        Directory.SetCurrentDirectory(startFolder)
    End Sub

    <Fact>
    Public Sub ExtractsTarGzIntoAnEmptiedUntgz()
        Directory.CreateDirectory("in/sub")
        File.WriteAllText("in/a.txt", "a")
        File.WriteAllText("in/sub/b.txt", "b")
        ' Using disposes gzip before archive, so the compressed stream ends before the file
        ' closes.
        Using archive = File.Create("r.tar.gz"), gzip = New GZipStream(archive, CompressionMode.Compress)
            ' False keeps "in" out of entry names, so entries sit at the archive root, as
            ' untgz/a.txt expects.
            TarFile.CreateFromDirectory("in", gzip, False)
        End Using
        Directory.CreateDirectory("untgz")
        ' Its absence afterwards shows Main empties untgz before extracting.
        File.WriteAllText("untgz/old.txt", "from an earlier run")

        Assert.Equal(0, Program.Main({"r.tar.gz"}))
        Assert.Equal("a", File.ReadAllText("untgz/a.txt"))
        Assert.Equal("b", File.ReadAllText("untgz/sub/b.txt"))
        Assert.False(File.Exists("untgz/old.txt"))
    End Sub

    <Fact>
    Public Sub SortsAnEquirectangularRecording()
        For Each folder In {"in/0001", "in/0002", "in/other"}
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "f"), folder)
        Next
        File.WriteAllText("in/gameObjectData.json", "{}")
        ' Entries again sit at the root; numbered folders are expected under replay_frames/video,
        ' the JSON in replay_frames, and the rest left in replay_zip.
        ZipFile.CreateFromDirectory("in", "r.eq_recording.zip")

        Assert.Equal(0, Program.Main({"r.eq_recording.zip"}))
        Assert.Equal("in/0001", File.ReadAllText("replay_frames/video/0001/f"))
        Assert.Equal("in/0002", File.ReadAllText("replay_frames/video/0002/f"))
        Assert.Equal("{}", File.ReadAllText("replay_frames/gameObjectData.json"))
        Assert.Equal({"replay_zip/other"}, Directory.GetDirectories("replay_zip"))
        Assert.True(File.Exists("replay_zip/r.eq_recording.zip"))
    End Sub

    <Fact>
    Public Sub FailsWithExitCode1AndItsMessage()
        ' Empty and with an upper-case extension, this file is expected to be refused as
        ' unsupported rather than opened.
        File.WriteAllText("r.TGZ", "")
        File.WriteAllText("corrupt.tgz", "not an archive")
        Assert.Equal(1, Program.Main({}))
        Assert.Equal(1, Program.Main({"missing.tgz"}))
        Assert.Equal(1, Program.Main({"r.TGZ"}))
        Assert.Equal(1, Program.Main({"corrupt.tgz"}))
        ' All four runs write to one captured output, so each message is checked in the combined
        ' text.
        Dim text = output.ToString()
        Assert.Contains("Usage: dotnet run -- <file>", text)
        Assert.Contains("Error: File 'missing.tgz' does not exist.", text)
        Assert.Contains("Error: Unsupported file extension for 'r.TGZ'", text)
        Assert.Contains("Error extracting tar.gz: ", text)
    End Sub
End Class
