' Runs the built part.exe as a user does, under the X display that xvfb-run gives, against a small site on 127.0.0.1.
Public Class UpdaterTests
    ''' <summary>
    ''' Caption of part.exe's main window, which WaitWindow looks for.
    ''' </summary>
    Const Title As String = "雷鸣工作室自动更新程序"
    ''' <summary>
    ''' Downloaded files must end with this UTC write time, which the site sends as Last-Modified.
    ''' </summary>
    Shared ReadOnly Stamp As New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)

    ' What the site answers to a request: the bytes to send, dated Stamp, or Nothing for 404. A path ending in .gz is sent as gzip.
    Shared answer As Func(Of HttpListenerRequest, Byte())
    ''' <summary>
    ''' Set once when the class is first used; it ends with a slash, so site paths are appended
    ''' directly.
    ''' </summary>
    Shared ReadOnly Url As String = Serve()

    ' One HTTP server on 127.0.0.1 for all the tests, since Mono may abort at exit after a second listener.
    Private Shared Function Serve() As String
        ' Binding port 0 lets the system choose a free port, which is then released for the
        ' HttpListener prefix, since a prefix needs a concrete port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' Requests are served one at a time, and answer is read anew for each, so tests can swap
        ' the site between runs.
        Dim t As New Thread(Sub()
                                While True
                                    Dim c As HttpListenerContext = listener.GetContext()
                                    Dim body() As Byte = answer(c.Request)
                                    If body Is Nothing Then
                                        c.Response.StatusCode = 404
                                    Else
                                        c.Response.ContentType = "text/plain; charset=utf-8"
                                        If c.Request.Url.AbsolutePath.EndsWith(".gz") Then c.Response.AddHeader("Content-Encoding", "gzip")
                                        c.Response.Headers.Add("Last-Modified", Stamp.ToString("R"))
                                        ' For a .gz path this is the compressed length, so the
                                        ' updater is told fewer bytes than it will write.
                                        c.Response.ContentLength64 = body.Length
                                        c.Response.OutputStream.Write(body, 0, body.Length)
                                    End If
                                    c.Response.Close()
                                End While
                            End Sub)
        ' Background, so the endless loop does not keep the test process alive.
        t.IsBackground = True
        t.Start()
        Return listener.Prefixes(0)
    End Function

    Private Shared Sub ServeSite(ByVal site As Dictionary(Of String, Byte()))
        ' A path missing from site gets Nothing and so a 404.
        answer = Function(r) If(site.ContainsKey(r.Url.AbsolutePath), site(r.Url.AbsolutePath), Nothing)
    End Sub

    Private Shared Function Run(ByVal file As String, ByVal args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Text.Encoding.UTF8})
        ' Reading all output before WaitForExit keeps a full pipe from stalling the child; UTF-8
        ' keeps Chinese window names comparable.
        Dim out As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return out
    End Function

    ' The id of the window named name, read window by window, since xdotool's search by a Chinese name finds nothing under Mono.
    Private Shared Function WaitWindow(ByVal name As String) As String
        ' Polls up to 300 times, 100 ms apart. "search --name ." lists every named window, one id
        ' per line, and the empty piece after the last line break is skipped.
        For n As Integer = 1 To 300
            For Each id As String In Run("xdotool", "search --name .").Split(ControlChars.Lf)
                If id <> "" AndAlso Run("xdotool", "getwindowname " & id).TrimEnd() = name Then Return id
            Next
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("no window " & name)
    End Function

    ' A program folder inside a fresh temporary folder, with an updateset.xml for site and an executable run.sh as EXENAME.
    Private Shared Function NewFolder(ByVal site As String) As String
        ' The random parent holds only app, so a test can check that nothing was written beside
        ' the program folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "app")
        Directory.CreateDirectory(dir)
        ' The site never serves notice.html. run.sh writes mark.txt, which shows that EXENAME was
        ' started.
        File.WriteAllText(Path.Combine(dir, "updateset.xml"), "<UPDATE><NoticUrl>" & site & "notice.html</NoticUrl><fileListUrl>" & site & "list.txt</fileListUrl><EXENAME>run.sh</EXENAME></UPDATE>")
        File.WriteAllText(Path.Combine(dir, "run.sh"), "#!/bin/sh" & vbLf & "echo ran > mark.txt" & vbLf)
        Run("chmod", "+x " & Path.Combine(dir, "run.sh"))
        Return dir
    End Function

    Private Shared Function StartPart(ByVal dir As String) As Process
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(UpdaterTests).Assembly.Location), "part.exe")
        ' The working directory is dir because the updater reads updateset.xml and places
        ' downloaded names relative to it.
        Return Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = dir, .UseShellExecute = False})
    End Function

    ' Starts part.exe in dir, presses 开始更新 and then Return on the dialog that follows.
    Private Shared Function Update(ByVal dir As String) As Process
        Dim p As Process = StartPart(dir)
        ' Space presses the focused button; the dialog's window is named part.
        Run("xdotool", "key --window " & WaitWindow(Title) & " space")
        Run("xdotool", "key --window " & WaitWindow("part") & " Return")
        Return p
    End Function

    <Fact>
    Public Sub StartOpensTheWindowAndKeepsABrokenUpdateset()
        ' Port 1 on loopback serves no notice page, yet the window must still open.
        Dim p As Process = StartPart(NewFolder("http://127.0.0.1:1/"))
        Try
            Assert.NotEqual("", WaitWindow(Title))
        Finally
            p.Kill()
            p.WaitForExit()
        End Try
        Dim dir As String = NewFolder("http://127.0.0.1:1/")
        ' A truncated updateset.xml must make the program exit within 30 s and be left exactly as
        ' written.
        File.WriteAllText(Path.Combine(dir, "updateset.xml"), "<UPDATE><EXENAME>run.sh</EXENAME>")
        Assert.True(StartPart(dir).WaitForExit(30000))
        Assert.Equal("<UPDATE><EXENAME>run.sh</EXENAME>", File.ReadAllText(Path.Combine(dir, "updateset.xml")))
    End Sub

    <Fact>
    Public Sub UpdateDownloadsChangedFilesStampsThemAndStartsExename()
        ' big(5000) holds 5001 bytes, and seed 1 makes them the same on every run.
        Dim big(5000) As Byte
        Call New Random(1).NextBytes(big)
        ' c.txt comes gzipped, so it arrives longer than the length the server gives.
        Dim plain() As Byte = Text.Encoding.ASCII.GetBytes(New String("c"c, 3000)), zipped As New MemoryStream
        Using z As New Compression.GZipStream(zipped, Compression.CompressionMode.Compress)
            z.Write(plain, 0, plain.Length)
        End Using
        Dim site As New Dictionary(Of String, Byte()) From {{"/a.txt", Text.Encoding.ASCII.GetBytes("new a")}, {"/b.bin", big}, {"/c.gz", zipped.ToArray()}}
        ' A header line, then three URL and name pairs joined by CRLF: a.txt is saved under a
        ' Chinese name and c.gz as c.txt. The updater splits this into 7 elements and fetches
        ' urlLine 1, 3 and 5.
        Dim list As String = "files" & vbCrLf & Url & "a.txt" & vbCrLf & "新.txt" & vbCrLf & Url & "b.bin" & vbCrLf & "b.bin" & vbCrLf & Url & "c.gz" & vbCrLf & "c.txt"
        site("/list.txt") = Text.Encoding.UTF8.GetBytes(list)
        ServeSite(site)
        Dim dir As String = NewFolder(Url)
        Dim p As Process = Update(dir)
        Assert.True(p.WaitForExit(30000))
        ' Each saved file must hold the served bytes (c.txt the unzipped ones) and carry Stamp
        ' from setLastModify.
        Dim want As New Dictionary(Of String, Byte()) From {{"新.txt", site("/a.txt")}, {"b.bin", big}, {"c.txt", plain}}
        For Each name As String In want.Keys
            Assert.Equal(want(name), File.ReadAllBytes(Path.Combine(dir, name)))
            Assert.Equal(Stamp, File.GetLastWriteTimeUtc(Path.Combine(dir, name)))
        Next
        Assert.True(File.Exists(Path.Combine(dir, "mark.txt")))

        ' Again with the same dates and a line break after the list: nothing is fetched, though the site's bytes differ, and EXENAME still starts.
        site("/a.txt") = Text.Encoding.ASCII.GetBytes("other")
        ' The trailing CRLF makes 8 elements, which the loop bound still reads as three pairs.
        site("/list.txt") = Text.Encoding.UTF8.GetBytes(list & vbCrLf)
        File.Delete(Path.Combine(dir, "mark.txt"))
        p = Update(dir)
        Assert.True(p.WaitForExit(30000))
        ' The old content proves that a.txt was skipped by its matching date.
        Assert.Equal("new a", File.ReadAllText(Path.Combine(dir, "新.txt")))
        Assert.True(File.Exists(Path.Combine(dir, "mark.txt")))
    End Sub

    <Fact>
    Public Sub UpdateStopsOnANameOutsideTheFolderOrAMissingFileOrList()
        Dim site As New Dictionary(Of String, Byte()) From {{"/x.txt", Text.Encoding.ASCII.GetBytes("x")}}
        ServeSite(site)
        ' The last, empty entry stands for a file list the site lacks.
        For Each entry As String In {Url & "x.txt" & vbCrLf & "../x.txt", Url & "gone.txt" & vbCrLf & "gone.txt", ""}
            site("/list.txt") = Text.Encoding.ASCII.GetBytes("files" & vbCrLf & entry)
            ' For the empty entry the list address points into gone/, which the site does not
            ' serve.
            Dim dir As String = NewFolder(If(entry = "", Url & "gone/", Url))
            Dim p As Process = Update(dir)
            Try
                ' A stopped update leaves part.exe open, so the process must still be running
                ' after 2 s.
                Assert.False(p.WaitForExit(2000))
                ' Only updateset.xml and run.sh remain in app, and only app remains in its parent:
                ' nothing was written inside or outside, and there is no mark.txt.
                Assert.Equal(2, Directory.GetFileSystemEntries(dir).Length)
                Assert.Single(Directory.GetFileSystemEntries(Path.GetDirectoryName(dir)))
            Finally
                If Not p.HasExited Then p.Kill()
                p.WaitForExit()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub WebUsePostsTheBodyAndRefusesOtherMethods()
        Dim calls As Integer = 0
        ' The site echoes each request body and counts requests.
        answer = Function(r)
                     Interlocked.Increment(calls)
                     Using body As New MemoryStream
                         r.InputStream.CopyTo(body)
                         Return body.ToArray()
                     End Using
                 End Function
        Dim web As New 雷鸣软件更新程序.WebUSE, reply As String = "", none() As Byte = Nothing
        web.MySend_Recv("POST", Url, "name=abc", none, New CookieContainer, reply, False)
        Assert.Equal("name=abc", reply)
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes("bytes=1")
        ' An empty string with a byte array posts the bytes instead.
        web.MySend_Recv("POST", Url, "", bytes, New CookieContainer, reply, False)
        Assert.Equal("bytes=1", reply)
        ' PUT yields Nothing, and the count of 2 shows it never reached the site.
        Assert.Null(web.MySend_Recv("PUT", Url, "put", none, New CookieContainer, reply, False))
        Assert.Equal(2, calls)
    End Sub
End Class
