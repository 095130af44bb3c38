' Each test runs the built program as a user does, through stubs/start in an empty folder, against
' stubs/update-server, and answers its dialogs on the X display with xdotool.
Public Class JobTests
    Implements IDisposable

    Const Port As String = "8079"
    Const Unpacked As String = "c:\briviniakit\cd7.2.9.11\"
    ''' <summary>
    ''' Four levels above the test binaries' folder is taken as the checkout that holds stubs and
    ''' src.
    ''' </summary>
    Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary
    ''' folder, which Dispose deletes.
    ''' </summary>
    ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ReadOnly Run As String = Directory.CreateDirectory(Path.Combine(Root, "run")).FullName
    ''' <summary>
    ''' On Unix the backslashes in Unpacked are ordinary characters, so Saved is one file named with
    ''' them, lying beside the folder named Unpacked rather than inside it.
    ''' </summary>
    ReadOnly Saved As String = Path.Combine(Run, Unpacked & "u7.2.9.11.zip")
    ''' <summary>
    ''' The fixed seed makes the package identical in every run, and the 300,000 random bytes do not
    ''' compress, so the zip stays large enough for a slow download to be caught midway.
    ''' </summary>
    ReadOnly Package As Byte() = MakePackage()
    Dim Server As Process

    Shared Function MakePackage() As Byte()
        Dim data(299999) As Byte
        Call New Random(7).NextBytes(data)
        Using buffer As New MemoryStream()
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create)
                Using writer As New StreamWriter(zip.CreateEntry("INSTALL.vbs").Open())
                    writer.Write("WScript.Echo ""upgrade""")
                End Using
                Using stream = zip.CreateEntry("data.bin").Open()
                    stream.Write(data, 0, data.Length)
                End Using
            End Using
            Return buffer.ToArray()
        End Using
    End Function

    Shared Function Launch(file As String, args As String, folder As String, ParamArray env As String()) As Process
        Dim info As New ProcessStartInfo(file, args) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' The port is set before the name/value pairs are applied, so a pair could override it.
        info.EnvironmentVariables("UPDATE_SERVER_PORT") = Port
        ' env holds alternating names and values: ("HOME", Run) sets HOME. An odd count would
        ' index past the end.
        For i = 0 To env.Length - 1 Step 2
            info.EnvironmentVariables(env(i)) = env(i + 1)
        Next
        Return Process.Start(info)
    End Function

    Shared Function Sh(command As String) As String
        ' The command is wrapped in double quotes, so callers quote inside it with single quotes
        ' only.
        Dim p = Launch("sh", "-c """ & command & """", "")
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        ' Polls every 200 ms, and the failed assertion ends the test after 30 seconds.
        Dim deadline = Now.AddSeconds(30)
        Do Until condition()
            Assert.True(Now < deadline, "timed out waiting for " & what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Sub Serve(content As Byte(), Optional rate As String = "1m")
        Dim downloads = Directory.CreateDirectory(Path.Combine(Root, "srv/downloads")).FullName
        If content IsNot Nothing Then File.WriteAllBytes(Path.Combine(downloads, "u7.2.9.11.zip"), content)
        Server = Launch(Path.Combine(Repo, "stubs/update-server"), Path.Combine(Root, "srv"), Root, "UPDATE_SERVER_RATE", rate)
        ' The /dev/tcp redirect succeeds only once something accepts connections on the port, and
        ' only then is "up" echoed.
        WaitFor(Function() Sh("bash -c ': > /dev/tcp/127.0.0.1/" & Port & "' 2>/dev/null && echo up") = "up", "the update server")
    End Sub

    Function AccessLog() As String
        ' The server's output is read only after it is killed, so the log is complete. A second
        ' call would find the stream already read.
        Sh("kill " & Server.Id)
        Dim log = Server.StandardOutput.ReadToEnd()
        Server.WaitForExit()
        Return log
    End Function

    Function Start(ParamArray env As String()) As Process
        Return Launch(Path.Combine(Repo, "stubs/start"), "", Run, env)
    End Function

    ' Waits for the window titled title, then clicks its button until the button is gone.
    Shared Sub Click(title As String, button As String)
        Dim clicked = False
        WaitFor(Function()
                    ' The first search only checks that the dialog is shown. The button is then
                    ' found by its own name, and the last match is used.
                    Dim id = Sh($"xdotool search --name '^{title}$' >/dev/null && xdotool search --name '^{button}$' | tail -n 1")
                    If id <> "" Then Sh($"xdotool mousemove --window {id} 10 8 click 1") : clicked = True
                    ' Done only once the button has vanished after at least one click, so a click
                    ' that missed is repeated.
                    Return id = "" AndAlso clicked
                End Function, title & " / " & button)
    End Sub

    Shared Function Finish(program As Process) As String
        ' Reading starts before the wait so a full output pipe cannot block the program from
        ' exiting.
        Dim output = program.StandardOutput.ReadToEndAsync()
        Assert.True(program.WaitForExit(60000), "the program did not close on its own")
        Assert.Equal(0, program.ExitCode)
        Return output.Result
    End Function

    Sub AssertUnpackedAndStarted(output As String)
        Assert.True(File.Exists(Path.Combine(Run, Unpacked, "data.bin")))
        ' The trailing line feed makes the check match the whole folder path, not a prefix of it.
        Assert.Contains("INSTALL.vbs started in " & Path.Combine(Run, Unpacked) & vbLf, output)
    End Sub

    Sub AssertNothingStarted(output As String)
        Assert.False(File.Exists(Path.Combine(Run, Unpacked, "data.bin")))
        Assert.DoesNotContain("INSTALL.vbs", output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing AndAlso Not Server.HasExited Then AccessLog()
        ' The [.] still matches the dot in the process name, yet this command line does not match
        ' its own pattern, so pkill spares the shell running it.
        Sh("pkill -KILL -f 'UpdateDownloader[.]exe'; rm -rf '" & Root & "'")
    End Sub

    <Fact>
    Sub FreshDownloadIsSavedUnpackedAndStarted()
        Serve(Package)
        Dim output = Finish(Start())
        Assert.Equal(Package, File.ReadAllBytes(Saved))
        AssertUnpackedAndStarted(output)

        ' as on Windows, the package lies in the folder it is unpacked into, and a later start resumes it there
        File.Delete(Saved)
        ' A 1,000-byte stub placed inside the unpack folder, reached through a link at Saved, must
        ' be completed to the full package there.
        File.WriteAllBytes(Path.Combine(Run, Unpacked, "u7.2.9.11.zip"), Package.Take(1000).ToArray())
        Sh($"ln -s '{Unpacked}/u7.2.9.11.zip' '{Saved}'")
        output = Finish(Start())
        Assert.Equal(Package, File.ReadAllBytes(Saved))
        AssertUnpackedAndStarted(output)
    End Sub

    <Fact>
    Sub PartialPackageIsResumedWithARangeRequest()
        Serve(Package)
        ' With an N-byte package, half is N\2, so the log must show status 206 with N - N\2 bytes
        ' sent.
        Dim half = Package.Length \ 2
        File.WriteAllBytes(Saved, Package.Take(half).ToArray())
        Dim output = Finish(Start())
        Assert.Equal(Package, File.ReadAllBytes(Saved))
        Assert.Contains($""" 206 {Package.Length - half} ", AccessLog())
        AssertUnpackedAndStarted(output)
    End Sub

    <Fact>
    Sub CompletePackageIsNotDownloadedAgain()
        Serve(Package)
        File.WriteAllBytes(Saved, Package)
        Dim output = Finish(Start())
        ' Exactly one line in the access log: the program made a single request and fetched
        ' nothing more.
        Assert.Single(AccessLog().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal(Package, File.ReadAllBytes(Saved))
        AssertUnpackedAndStarted(output)
    End Sub

    <Fact>
    Sub CancelLeavesThePartialPackage()
        ' The slow rate keeps the download running long enough to press cancel during it.
        Serve(Package, "20k")
        Dim program = Start()
        WaitFor(Function() File.Exists(Saved) AndAlso New FileInfo(Saved).Length > 0, "the download")
        Click("Descarcare fisier upgrade", "Renunta")
        AssertNothingStarted(Finish(program))
        ' The file is neither empty nor complete: the cancelled part stays on disk.
        Assert.InRange(New FileInfo(Saved).Length, 1, Package.Length - 1)
    End Sub

    <Fact>
    Sub ServerErrorIsReportedThenTheUserChooses()
        ' No package is written, so the server cannot supply it and the program shows an error.
        Serve(Nothing)
        Dim program = Start()
        Click("Eroare", "OK")
        Click("UpdateDownloader", "No")
        AssertNothingStarted(Finish(program))

        ' With a complete package already saved, answering Yes after the error unpacks and starts
        ' it.
        File.WriteAllBytes(Saved, Package)
        program = Start()
        Click("Eroare", "OK")
        Click("UpdateDownloader", "Yes")
        AssertUnpackedAndStarted(Finish(program))
    End Sub

    <Fact>
    Sub CorruptPackageIsReportedAndDeleted()
        ' The server sends bytes that are not a zip, so unpacking fails and the saved file must be
        ' removed.
        Serve(Text.Encoding.ASCII.GetBytes("not a zip"))
        Dim program = Start()
        Click("Eroare", "OK")
        AssertNothingStarted(Finish(program))
        Assert.False(File.Exists(Saved))
    End Sub

    <Fact>
    Sub UserOutsideAdministratorsIsRefused()
        Serve(Package)
        ' that user may not read the checkout: it runs a copy
        Sh($"cd '{Repo}' && cp -r --parents stubs src/bin/Debug/net48 '{Root}' && chmod -R a+rwX '{Root}'")
        ' The copy is run as nobody, with HOME pointing into the run folder.
        Dim program = Launch("runuser", $"-u nobody -- {Root}/stubs/start", Run, "HOME", Run)
        Click("UpdateDownloader", "OK")
        AssertNothingStarted(Finish(program))
        ' An empty log shows the refusal happened before any request was made.
        Assert.Equal("", AccessLog())
    End Sub

    <Fact>
    Sub PackageIsSavedBesideTheOdbcDatabase()
        Serve(Package)
        ' This folder layout stands for the LocalMachine registry key that MONO_REGISTRY_PATH
        ' points the program at.
        Dim key = Directory.CreateDirectory(Path.Combine(Root, "registry/LocalMachine/software/odbc/odbc.ini/brivinia3")).FullName
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""SourceDB"" type=""string"">db\data\x.fdb</value></values>")
        File.WriteAllText(Path.Combine(Run, "db\data\x.fdb"), "")
        Dim output = Finish(Start("MONO_REGISTRY_PATH", Path.Combine(Root, "registry")))
        Assert.Equal(Package, File.ReadAllBytes(Path.Combine(Run, "db\u7.2.9.11.zip")))
        Assert.False(File.Exists(Saved))
        AssertUnpackedAndStarted(output)
    End Sub
End Class
