' Each test runs the built program as the front end does: its own process, from a folder of its own.
Public Class ProgramTests
    ''' <summary>
    ''' Expected file contents end with the platform newline, so the comparisons work on both
    ''' Windows and Unix line endings.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    ' A copy of the program in a new folder; the program keeps its files beside itself.
    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each test gets a separate folder
        ' and no two tests share program files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "fakeblinky-" + Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each name As String In {"fakeblinky.dll", "fakeblinky.runtimeconfig.json"}
            ' Copying the dll and its runtimeconfig into dir is enough for the dotnet host to
            ' launch the program from there.
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(dir, name))
        Next
        Return dir
    End Function

    Private Shared Sub Run(ByVal dir As String, ByVal ParamArray args() As String)
        ' ArgumentList passes each argument as given, so titles containing spaces or "&" reach the
        ' program unchanged.
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = dir}
        info.ArgumentList.Add(Path.Combine(dir, "fakeblinky.dll"))
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        Using p As Process = Process.Start(info)
            ' WaitForExit returns False after 30 seconds, which fails the test instead of hanging
            ' it; a run only passes with exit code 0.
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Private Shared Function Read(ByVal dir As String, ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(dir, name))
    End Function

    ' Opens a listener on 127.0.0.1 for one GET and sets it as geturl in dir's fbconfig.txt; the task gives the request line.
    Private Shared Function Listen(ByVal dir As String) As Task(Of String)
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint once
        ' Start has bound it.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        ' The URL ends in "?" so the program's parameters follow it directly, as in
        ' "/?status=1&plat=NES&title=...".
        File.WriteAllText(Path.Combine(dir, "fbconfig.txt"), "geturl=http://127.0.0.1:" & CType(server.LocalEndpoint, IPEndPoint).Port & "/?" & NL)
        Return Task.Run(Function()
                            Using client As TcpClient = server.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                                Dim reader As New StreamReader(stream)
                                Dim requestline As String = reader.ReadLine()
                                ' This skips header lines up to the blank line that ends them. At
                                ' end of stream ReadLine gives Nothing, which VB compares as equal
                                ' to "", so a closed connection also ends the loop.
                                Do While reader.ReadLine() <> ""
                                Loop
                                ' A zero Content-Length and "Connection: close" let the program
                                ' finish the request without waiting for a body.
                                Dim answer() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                stream.Write(answer, 0, answer.Length)
                                ' The listener takes one connection only, so just the first
                                ' request line is returned.
                                server.Stop()
                                Return requestline
                            End Using
                        End Function)
    End Function

    <Fact>
    Public Sub SelectSavesCleanedTitleAndPlatformAndEmptiesOverlay()
        Dim dir As String = NewFolder()
        File.WriteAllText(Path.Combine(dir, "obsargs1.txt"), "Old title")
        File.WriteAllText(Path.Combine(dir, "obsargs2.txt"), "Old platform")
        ' The "9" run turns underscores into spaces and drops the bracketed part, so
        ' "Super_Tetris[Spanish]" is saved as "Super Tetris". The overlay files, seeded with old
        ' text, must come back empty.
        Run(dir, "9", "Super_Tetris[Spanish]", "Game_Boy")
        Assert.Equal("Super Tetris" & NL, Read(dir, "args1.txt"))
        Assert.Equal("Game Boy" & NL, Read(dir, "args2.txt"))
        Assert.Equal("", Read(dir, "obsargs1.txt"))
        Assert.Equal("", Read(dir, "obsargs2.txt"))
    End Sub

    <Fact>
    Public Sub StartShowsSelectionAndSendsStatus()
        Dim dir As String = NewFolder()
        Dim request As Task(Of String) = Listen(dir)
        Run(dir, "9", "Tom_&_Jerry", "NES")
        ' The "3" run takes the title and platform saved by the "9" run before it.
        Run(dir, "3")
        Assert.Equal("Tom & Jerry" & NL, Read(dir, "obsargs1.txt"))
        Assert.Equal("NES" & NL, Read(dir, "obsargs2.txt"))
        Assert.True(request.Wait(10000))
        ' In the query, spaces are sent as "+" and "&" as "%26".
        Assert.Equal("GET /?status=1&plat=NES&title=Tom+%26+Jerry HTTP/1.1", request.Result)
    End Sub

    <Fact>
    Public Sub ExitEmptiesOverlayKeepsSelectionAndSendsStatus()
        Dim dir As String = NewFolder()
        Dim request As Task(Of String) = Listen(dir)
        For Each name As String In {"args1.txt", "obsargs1.txt"}
            File.WriteAllText(Path.Combine(dir, name), "Tetris" & NL)
        Next
        For Each name As String In {"args2.txt", "obsargs2.txt"}
            File.WriteAllText(Path.Combine(dir, name), "NES" & NL)
        Next
        ' "4" runs with no title or platform arguments; the seeded selection files must stay
        ' unchanged.
        Run(dir, "4")
        Assert.Equal("", Read(dir, "obsargs1.txt"))
        Assert.Equal("", Read(dir, "obsargs2.txt"))
        Assert.Equal("Tetris" & NL, Read(dir, "args1.txt"))
        Assert.Equal("NES" & NL, Read(dir, "args2.txt"))
        Assert.True(request.Wait(10000))
        ' Exit sends status 99 with plat and title present but empty.
        Assert.Equal("GET /?status=99&plat=&title= HTTP/1.1", request.Result)
    End Sub

    <Fact>
    Public Sub SettingsSetOverlayPathsAndLogLevel()
        Dim dir As String = NewFolder()
        Dim overlay As String = Directory.CreateDirectory(Path.Combine(dir, "overlay")).FullName
        ' The spaces around "=" in the second setting still give a working path. With log=1, INFO
        ' entries are written but DEBUG entries are not.
        File.WriteAllLines(Path.Combine(dir, "fbconfig.txt"), {
            "obscurrenttitle=" & Path.Combine(overlay, "title.txt"),
            "obscurrentplatform = " & Path.Combine(overlay, "platform.txt"),
            "log=1"})
        Run(dir, "9", "Tetris", "NES")
        Run(dir, "3")
        Assert.Equal("Tetris" & NL, Read(overlay, "title.txt"))
        Assert.Equal("NES" & NL, Read(overlay, "platform.txt"))
        ' Once overlay paths are set, the default obsargs1.txt is not created at all.
        Assert.False(File.Exists(Path.Combine(dir, "obsargs1.txt")))
        Dim log As String = Read(dir, "log.txt")
        Assert.Contains("INFO: Game started", log)
        Assert.DoesNotContain("DEBUG", log)
    End Sub

    ' Comments and lines without "=" are skipped; a line with more than one "=" stops reading.
    <Fact>
    Public Sub SettingsSkipCommentsAndStopAtLineWithSeveralEquals()
        Dim dir As String = NewFolder()
        ' The commented geturl is ignored. log=2 takes effect and turns on DEBUG entries. Reading
        ' stops at the geturl line with two "=", so obscurrenttitle is never applied and the title
        ' goes to obsargs1.txt instead of title.txt.
        File.WriteAllLines(Path.Combine(dir, "fbconfig.txt"), {
            "# geturl=http://127.0.0.1:1/?a=b",
            "no setting here",
            "log=2",
            "geturl=http://127.0.0.1:1/?a=b",
            "obscurrenttitle=" & Path.Combine(dir, "title.txt")})
        Run(dir, "9", "Tetris", "NES")
        Assert.Contains("DEBUG: 2 - Tetris", Read(dir, "log.txt"))
        Assert.True(File.Exists(Path.Combine(dir, "obsargs1.txt")))
        Assert.False(File.Exists(Path.Combine(dir, "title.txt")))
    End Sub
End Class
