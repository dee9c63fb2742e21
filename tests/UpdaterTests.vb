''' <summary>
''' Tests run the built updater.exe under mono in a fresh temporary program folder, then check its
''' combined output and which files it changed. Folder builds both that program folder and a release
''' folder. When a release is given, Run serves it through StartServer and points http_proxy at that
''' server, so any host named in the argument reaches it. Each server runs on a background thread
''' inside the test process and is never stopped. Run also asserts exit code zero for every call.
''' </summary>
Public Class UpdaterTests
    ' Runs the built updater.exe with mono in a new program folder, the stand-ins for cmd and the update server (or the given proxy) on PATH and http_proxy.
    Private Shared Function Run(folder As String, argument As String, Optional release As String = Nothing, Optional proxy As String = Nothing) As String
        Dim start As New ProcessStartInfo("mono") With {.WorkingDirectory = folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' MONO_IOMAP=all makes mono match file paths without regard to case or slash direction, so
        ' Windows-style paths inside updater.exe resolve here.
        start.Environment("MONO_IOMAP") = "all"
        ' The test output folder comes first on the colon-separated PATH, so the cmd executable
        ' copied there is found before any other.
        start.Environment("PATH") = AppContext.BaseDirectory & ":" & Environment.GetEnvironmentVariable("PATH")
        If release IsNot Nothing Then proxy = "http://127.0.0.1:" & StartServer(release)
        If proxy IsNot Nothing Then start.Environment("http_proxy") = proxy
        start.ArgumentList.Add("updater.exe")
        If argument <> "" Then start.ArgumentList.Add(argument)
        Using updater = Process.Start(start)
            ' Standard output comes first, then standard error, so callers search the joined text
            ' rather than relying on line order across the two streams.
            Dim output = updater.StandardOutput.ReadToEnd() & updater.StandardError.ReadToEnd()
            updater.WaitForExit()
            Assert.True(updater.ExitCode = 0, output)
            Return output
        End Using
    End Function

    Private Shared Function StartServer(release As String) As Integer
        ' Port 0 makes the system pick a free port; the listener is stopped again so the server
        ' can bind that same port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim server As New Threading.Thread(Sub() Global.UpdateServer.Program.Main({port.ToString(), release})) With {.IsBackground = True}
        server.Start()
        ' Connecting succeeds only once the server's listener is up; 100 tries at 100 ms each give
        ' it about ten seconds.
        For tries = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return port
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("the update server did not start")
    End Function

    ' A new folder holding the given files, as pairs of name and text; a program folder also holds updater.exe and the program's stand-in.
    Private Shared Function Folder(program As Boolean, ParamArray namesAndTexts As String()) As String
        Dim made = Directory.CreateTempSubdirectory("updater").FullName
        ' Name at even index i, its text at i + 1.
        For i = 0 To namesAndTexts.Length - 1 Step 2
            Dim file = Path.Combine(made, namesAndTexts(i))
            ' Names containing "/" such as "bin/lib.dll" get their subfolders created first.
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, namesAndTexts(i + 1))
        Next
        If program Then
            For Each name In {"updater.exe", "MinoMex.exe"}
                IO.File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(made, name))
            Next
        End If
        Return made
    End Function

    <Fact>
    Public Sub NoArgumentEndsAtOnceAndChangesNothing()
        Dim program = Folder(True, "a.txt", "old")
        Assert.Equal("", Run(program, ""))
        ' Ordinal order sorts uppercase before lowercase, which puts the program's executable
        ' ahead of "a.txt".
        Assert.Equal({"MinoMex.exe", "a.txt", "updater.exe"}, Directory.GetFileSystemEntries(program).Select(AddressOf Path.GetFileName).Order(StringComparer.Ordinal))
        Assert.Equal("old", File.ReadAllText(Path.Combine(program, "a.txt")))
    End Sub

    <Fact>
    Public Sub UpdatesTheProgramFolder()
        ' The release also holds update.xml and updater.exe with different contents, so the later
        ' asserts show those two are never taken from the server.
        Dim release = Folder(False, "a.txt", "new", "b.txt", "same", "update.xml", "server's", "updater.exe", "server's", "old/a.txt", "stale")
        Dim program = Folder(True, "a.txt", "old", "b.txt", "same", "c.txt", "not on the server", "update.xml", "mine", "tmp/a.txt", "left from an earlier run")
        Dim lines = Run(program, "updates.example/", release).Split(Chr(10))
        Assert.Contains("a.txt " & Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes("new"))) & " download....", lines)
        Assert.Equal({"Update a.txt"}, lines.Where(Function(line) line.StartsWith("Update ")))
        Assert.Equal(3, lines.Count(Function(line) line = "ok"))
        Assert.Equal("new", File.ReadAllText(Path.Combine(program, "a.txt")))
        Assert.Equal("same", File.ReadAllText(Path.Combine(program, "b.txt")))
        Assert.Equal("not on the server", File.ReadAllText(Path.Combine(program, "c.txt")))
        Assert.Equal("mine", File.ReadAllText(Path.Combine(program, "update.xml")))
        Assert.Equal(File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "updater.exe")), File.ReadAllBytes(Path.Combine(program, "updater.exe")))
        Assert.False(Directory.Exists(Path.Combine(program, "tmp")))
        ' A download that does not have the MD5 the server gave is not installed.
        program = Folder(True, "a.txt", "old")
        Run(program, "updates.example/old/", release)
        Assert.Equal("old", File.ReadAllText(Path.Combine(program, "a.txt")))
    End Sub

    <Fact>
    Public Sub UpdatesBin()
        Dim release = Folder(False, "bin/lib.dll", "new", "bin/same.dll", "same", "old/bin/lib.dll", "stale")
        Dim program = Folder(True, "bin/lib.dll", "old", "bin/same.dll", "same")
        Dim lines = Run(program, "updates.example/", release).Split(Chr(10))
        Assert.Equal({"Update lib.dll"}, lines.Where(Function(line) line.StartsWith("Update ")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(program, "bin", "lib.dll")))
        Assert.Equal("same", File.ReadAllText(Path.Combine(program, "bin", "same.dll")))
        Assert.False(Directory.Exists(Path.Combine(program, "tmp")))
        ' The same hash mismatch as above, applied to a file under bin.
        program = Folder(True, "bin/lib.dll", "old")
        Run(program, "updates.example/old/", release)
        Assert.Equal("old", File.ReadAllText(Path.Combine(program, "bin", "lib.dll")))
    End Sub

    <Fact>
    Public Sub StopsTheProgramThenStartsItAgain()
        Dim output = Run(Folder(True, "a.txt", "old"), "updates.example/", Folder(False, "a.txt", "new"))
        Assert.Contains("cmd /ctaskkill /f /im MinoMex.exe" & Chr(10), output)
        ' IndexOf returns -1 when a text is absent, so the range check fails unless "Update a.txt"
        ' is present and comes before the restart line.
        Assert.InRange(output.IndexOf("Update a.txt"), 0, output.IndexOf("MinoMex.exe started") - 1)
        ' With the update server out of reach, nothing changes and the program is started again.
        Dim program = Folder(True, "a.txt", "old", "bin/lib.dll", "old")
        ' The test expects nothing to answer on this proxy address, so every request fails; the
        ' program must still be started and a.txt left as it was.
        Assert.Contains("MinoMex.exe started", Run(program, "updates.example/", proxy:="http://127.0.0.1:9"))
        Assert.Equal("old", File.ReadAllText(Path.Combine(program, "a.txt")))
    End Sub
End Class
