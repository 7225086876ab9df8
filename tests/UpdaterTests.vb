'Runs the built seDirectorUpdater.exe under Mono as a user does, with a local HTTP server on 127.0.0.1
'and the seDirector stand-in from stubs/seDirector as the main program.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, named by a fresh
    ''' GUID, and its own listener.
    ''' </summary>
    ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "seDirectorUpdater.Tests", Guid.NewGuid().ToString("N"))
    ReadOnly Server As New Net.HttpListener
    ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Closing the listener makes the pending GetContext in the serving loop fail, which ends that
    ''' background task.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        ' Recursive delete removes every installed copy and download made under Root.
        Directory.Delete(Root, True)
    End Sub

    Function Folder(name As String) As String
        Return Directory.CreateDirectory(Path.Combine(Root, name)).FullName
    End Function

    'A folder holding the updater, with seDirector.exe beside it or not; returns the updater's path
    Function InstallUpdater(Optional withSeDirector As Boolean = False) As String
        ' The "app" folder gets seDirector.exe beside the updater and "bare" does not. A second
        ' call with the same flag in one test would copy onto files that already exist, and
        ' File.Copy throws on that.
        Dim app = Folder(If(withSeDirector, "app", "bare"))
        For Each name In Directory.GetFiles(Built).Select(AddressOf Path.GetFileName)
            ' Besides the updater itself, this copies any file whose name begins with its name and
            ' the System.*.dll files it ships with from the build output.
            If name.StartsWith("seDirectorUpdater.exe") OrElse (name.StartsWith("System.") AndAlso name.EndsWith(".dll")) OrElse (withSeDirector AndAlso name = "seDirector.exe") Then
                File.Copy(Path.Combine(Built, name), Path.Combine(app, name))
            End If
        Next
        Return Path.Combine(app, "seDirectorUpdater.exe")
    End Function

    'DIR: seDirector.exe and an old top.txt
    Function InstallDir() As String
        Dim dir = Folder("dir")
        ' seDirector.exe lets the updater find and restart the main program in DIR, and the "old"
        ' text shows whether the zip overwrote top.txt.
        File.Copy(Path.Combine(Built, "seDirector.exe"), Path.Combine(dir, "seDirector.exe"))
        File.WriteAllText(Path.Combine(dir, "top.txt"), "old")
        Return dir
    End Function

    'Runs an exe under Mono until it exits by itself; one that hangs fails the test
    Function Run(exe As String, args As String) As TimeSpan
        Dim sw = Stopwatch.StartNew()
        ' The exe path is quoted so folder names with spaces survive. UseShellExecute False starts
        ' mono directly.
        Using p = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {args}") With {.UseShellExecute = False})
            ' The hung process is killed before the assertion fails, so it does not outlive the
            ' test. The elapsed time is returned for the tests that check timing.
            If Not p.WaitForExit(45000) Then
                p.Kill()
                Assert.True(False, $"{exe} {args} did not exit by itself")
            End If
        End Using
        Return sw.Elapsed
    End Function

    'Serves content at every address of a local HTTP server; returns the address of name
    Function Serve(name As String, content As Byte()) As String
        ' Binding port 0 lets the operating system choose a free port, which is read and released
        ' so HttpListener can claim it.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        ' The listener is shared by the instance, so each test calls Serve at most once.
        Server.Prefixes.Add($"http://127.0.0.1:{port}/")
        Server.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do
                                         Dim response = Server.GetContext().Response
                                         response.ContentLength64 = content.Length
                                         response.OutputStream.Write(content, 0, content.Length)
                                         response.Close()
                                     Loop
                                 End Sub)
        Return $"http://127.0.0.1:{port}/{name}"
    End Function

    'The line that the seDirector stand-in in dir wrote when it was started
    Function SeDirectorLog(dir As String) As String
        Dim log = Path.Combine(dir, "seDirector.log")
        Dim sw = Stopwatch.StartNew()
        ' Polls every 100 ms until the log exists and holds text, or 20 seconds pass. If no file
        ' ever appears, the empty string makes the caller's Equal fail.
        Do Until (File.Exists(log) AndAlso New FileInfo(log).Length > 0) OrElse sw.Elapsed.TotalSeconds > 20
            Threading.Thread.Sleep(100)
        Loop
        ' Trim drops the trailing newline, so a single start yields just its arguments, for
        ' example -StartedFromUpdate.
        Return If(File.Exists(log), File.ReadAllText(log).Trim(), "")
    End Function

    Function UpdateZip() As Byte()
        Using ms As New MemoryStream
            ' leaveOpen True keeps ms usable after the archive is disposed. Disposal writes the
            ' zip's central directory, so ToArray must come after the inner Using ends.
            Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
                ' A directory entry with no content, which AssertUpdated expects to become the
                ' folder empty.
                zip.CreateEntry("empty/")
                For Each name In {"top.txt", "sub/s.txt"}
                    Using w As New StreamWriter(zip.CreateEntry(name).Open())
                        w.Write("new " & name)
                    End Using
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Sub AssertUpdated(dir As String)
        Assert.Equal("-StartedFromUpdate", SeDirectorLog(dir))
        Assert.Equal("new top.txt", File.ReadAllText(Path.Combine(dir, "top.txt")))
        Assert.Equal("new sub/s.txt", File.ReadAllText(Path.Combine(dir, "sub", "s.txt")))
        Assert.True(Directory.Exists(Path.Combine(dir, "empty")))
        ' The downloaded zip must be removed once it has been unpacked.
        Assert.False(File.Exists(Path.Combine(dir, "seDirector_Update.zip")))
    End Sub

    <Fact>
    Sub DownloadOneFile_SavesTheServedBytesAndExits()
        ' The 300000 bytes cycle through 0 to 250, so a chunk saved at the wrong offset would
        ' differ from the expected bytes.
        Dim content = Enumerable.Range(0, 300000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim dir = Folder("dir")
        Run(InstallUpdater(), $"-dodownload -url {Serve("file.bin", content)} -directory ""{dir}"" -downloadfilename file.bin")
        Assert.Equal(content, File.ReadAllBytes(Path.Combine(dir, "file.bin")))
        ' Only file.bin may remain in dir, with no leftover temporary files.
        Assert.Equal({"file.bin"}, Directory.GetFileSystemEntries(dir).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Sub MissingArguments_EndAtOnceDoingNothing()
        Dim dir = InstallDir()
        Dim before = Directory.GetFileSystemEntries(dir)
        Dim updater = InstallUpdater()
        Dim url = Serve("file.bin", {1, 2, 3})
        ' The first set lacks -downloadfilename and the second lacks -url. Each run must end
        ' within 10 seconds.
        For Each args In {$"-dodownload -url {url} -directory ""{dir}""", $"-directory ""{dir}"""}
            Assert.InRange(Run(updater, args).TotalSeconds, 0, 10)
        Next
        ' Gives anything the updater started two seconds to touch dir before the listing is
        ' compared.
        Threading.Thread.Sleep(2000)
        Assert.Equal(before, Directory.GetFileSystemEntries(dir))
    End Sub

    <Fact>
    Sub Update_DownloadsUnpacksOverDirAndStartsSeDirector()
        Dim dir = InstallDir()
        Run(InstallUpdater(), $"-url {Serve("update.zip", UpdateZip())} -directory ""{dir}""")
        AssertUpdated(dir)
    End Sub

    <Fact>
    Sub LocalUpdate_UnpacksTheZipAlreadyInDirWithoutServer()
        Dim dir = InstallDir()
        File.WriteAllBytes(Path.Combine(dir, "seDirector_Update.zip"), UpdateZip())
        Dim updater = InstallUpdater()
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(updater), "do.localupdate"), "")
        ' No server from this test answers here, so the update can only come from the zip already
        ' in dir, which do.localupdate beside the updater selects.
        Run(updater, $"-url http://127.0.0.1:9/none.zip -directory ""{dir}""")
        AssertUpdated(dir)
    End Sub

    <Fact>
    Sub BadZip_IsDeletedAndSeDirectorStartedAgain()
        Dim dir = InstallDir()
        ' The body is not a zip, so DIR must keep its old files, lose the download and still get
        ' seDirector restarted.
        Run(InstallUpdater(), $"-url {Serve("update.zip", Text.Encoding.ASCII.GetBytes("no zip"))} -directory ""{dir}"" -automatic")
        Assert.Equal("-StartedFromUpdate", SeDirectorLog(dir))
        ' Ordinal sorting makes the check independent of the order in which the file system lists
        ' entries.
        Assert.Equal({"seDirector.exe", "seDirector.log", "top.txt"}, Directory.GetFileSystemEntries(dir).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Equal("old", File.ReadAllText(Path.Combine(dir, "top.txt")))
    End Sub

    <Fact>
    Sub Launch_StartsSeDirectorBesideTheUpdater_ElseJustExits()
        ' With no seDirector.exe beside the updater, -launch must just exit within 10 seconds.
        Assert.InRange(Run(InstallUpdater(), "-launch").TotalSeconds, 0, 10)
        Dim updater = InstallUpdater(True)
        Run(updater, "-launch")
        Assert.Equal("-StartedFromUpdate", SeDirectorLog(Path.GetDirectoryName(updater)))
    End Sub

    <Fact>
    Sub RunningSeDirector_IsKilledAfterAboutTenSecondsThenStarted()
        ' A copy of /bin/sleep named seDirector runs for 120 seconds. The 10 to 30 second run time
        ' and HasExited show that the updater waited, killed it, then started its own seDirector.
        Dim sleeper = Path.Combine(Folder("native"), "seDirector")
        File.Copy("/bin/sleep", sleeper)
        Using running = Process.Start(sleeper, "120")
            Dim updater = InstallUpdater(True)
            Assert.InRange(Run(updater, "-launch").TotalSeconds, 10, 30)
            Assert.True(running.HasExited)
            Assert.Equal("-StartedFromUpdate", SeDirectorLog(Path.GetDirectoryName(updater)))
        End Using
    End Sub

End Class
