' Unpacks a replay input given as the first command-line argument into fixed folders under the
' current working directory and returns 0 on success or 1 on any failure. A .tgz or .tar.gz
' archive is handed to the external tar program and extracted into untgz. A .eq_recording.zip is
' copied into replay_zip and unpacked there with the external unzip program, then its contents are
' sorted into replay_frames. Every output folder is deleted and recreated on each run, so earlier
' results are not kept.
Imports System.IO

Module Program
    <STAThread>
    Function Main(args As String()) As Integer
        ' With no argument, the usage line is printed and the process exits with code 1, the same
        ' code used for every failure below.
        If args.Length = 0 Then
            Console.WriteLine("Usage: dotnet run -- <file>")
            Return 1
        End If
        
        Dim inputFile = args(0)
        
        If Not File.Exists(inputFile) Then
            Console.WriteLine($"Error: File '{inputFile}' does not exist.")
            Return 1
        End If
        
        Try
            ' The suffix checks are case-sensitive, so "archive.TGZ" falls through to the
            ' unsupported-extension branch.
            If inputFile.EndsWith(".tgz") OrElse inputFile.EndsWith(".tar.gz") Then
                Console.WriteLine($"Extracting {inputFile}...")
                
                ' Check if tar is available
                Dim tarCheck = Process.Start(New ProcessStartInfo With {
                    .FileName = "which",
                    .Arguments = "tar",
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                })
                ' If the which program itself cannot be started, Process.Start throws and the
                ' outer Catch reports the error and returns 1.
                tarCheck.WaitForExit()
                
                If tarCheck.ExitCode <> 0 Then
                    Console.WriteLine("Error: GNU tar is not available. Please install GNU tar.")
                    Return 1
                End If
                
                ' Create untgz output directory
                Dim untgzDir = "untgz"
                ' The recursive delete clears anything left by a previous run, so only the
                ' contents of this archive remain.
                If Directory.Exists(untgzDir) Then
                    Directory.Delete(untgzDir, True)
                End If
                Directory.CreateDirectory(untgzDir)
                
                ' Extract tar.gz using GNU tar
                Dim tarStartInfo = New ProcessStartInfo With {
                    .FileName = "tar",
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                ' ArgumentList passes each value as a separate argument, so paths containing
                ' spaces need no quoting.
                tarStartInfo.ArgumentList.Add("-xzf")
                tarStartInfo.ArgumentList.Add(inputFile)
                tarStartInfo.ArgumentList.Add("-C")
                tarStartInfo.ArgumentList.Add(untgzDir)
                Dim tarProcess = Process.Start(tarStartInfo)
                tarProcess.WaitForExit()
                
                ' Standard error is read only after tar has exited, and only on the failure path.
                If tarProcess.ExitCode <> 0 Then
                    Dim errorText = tarProcess.StandardError.ReadToEnd()
                    Console.WriteLine($"Error extracting tar.gz: {errorText}")
                    Return 1
                End If
                
                Console.WriteLine($"Extracted to {untgzDir}/")
                ' The tar branch ends here; no frames or JSON sorting is done for tar archives.
                Return 0
                
            ElseIf inputFile.EndsWith(".eq_recording.zip") Then
                Console.WriteLine($"Processing equirectangular recording {inputFile}...")
                
                ' Create replay_zip output directory
                Dim replayZipDir = "replay_zip"
                If Directory.Exists(replayZipDir) Then
                    Directory.Delete(replayZipDir, True)
                End If
                Directory.CreateDirectory(replayZipDir)
                
                ' Create replay_frames output directory
                Dim replayFramesDir = "replay_frames"
                If Directory.Exists(replayFramesDir) Then
                    Directory.Delete(replayFramesDir, True)
                End If
                Directory.CreateDirectory(replayFramesDir)
                
                ' Copy zip file to replay_zip
                Dim zipFilename = Path.GetFileName(inputFile)
                Dim zipDestPath = Path.Combine(replayZipDir, zipFilename)
                ' The copy overwrites any file of the same name, though the folder was just
                ' recreated and is empty.
                File.Copy(inputFile, zipDestPath, True)
                
                ' Extract zip file to replay_zip
                Dim unzipStartInfo = New ProcessStartInfo With {
                    .FileName = "unzip",
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                unzipStartInfo.ArgumentList.Add(zipDestPath)
                unzipStartInfo.ArgumentList.Add("-d")
                unzipStartInfo.ArgumentList.Add(replayZipDir)
                Dim unzipProcess = Process.Start(unzipStartInfo)
                ' Standard output is drained before waiting, so unzip cannot block on a full
                ' output pipe while WaitForExit waits for it.
                unzipProcess.StandardOutput.ReadToEnd()
                unzipProcess.WaitForExit()
                
                If unzipProcess.ExitCode <> 0 Then
                    Dim errorText = unzipProcess.StandardError.ReadToEnd()
                    Console.WriteLine($"Error extracting zip: {errorText}")
                    Return 1
                End If
                
                ' Create video subdirectory in replay_frames
                Dim videoDir = Path.Combine(replayFramesDir, "video")
                Directory.CreateDirectory(videoDir)
                
                ' Move numeric directories to replay_frames/video
                For Each dir In Directory.GetDirectories(replayZipDir)
                    Dim dirName = Path.GetFileName(dir)
                    If dirName.All(Function(c) Char.IsDigit(c)) Then
                        Dim destPath = Path.Combine(videoDir, dirName)
                        Directory.Move(dir, destPath)
                    End If
                Next
                
                ' Move gameObjectData.json to replay_frames
                Dim jsonSrc = Path.Combine(replayZipDir, "gameObjectData.json")
                Dim jsonDest = Path.Combine(replayFramesDir, "gameObjectData.json")
                ' The JSON file is optional; if it is present, the move replaces any existing copy
                ' in replay_frames.
                If File.Exists(jsonSrc) Then
                    File.Move(jsonSrc, jsonDest, True)
                End If
                
                Console.WriteLine($"Extracted zip to {replayZipDir}/ and processed contents")
                Return 0
                
            Else
                Console.WriteLine($"Error: Unsupported file extension for '{inputFile}'")
                Console.WriteLine("Supported extensions: .tgz, .tar.gz, .eq_recording.zip")
                Return 1
            End If
            
        Catch ex As Exception
            Console.WriteLine($"Error processing file: {ex.Message}")
            Return 1
        End Try
    End Function
End Module
