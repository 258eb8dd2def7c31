Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Xunit

''' <summary>The jobs of ../shared/JOBS.md that talk to vsftpd, each run for both parts.</summary>
<Collection("ftp")>
Public Class JobTests

    ''' <summary>
    ''' Covers a session's life against both servers: a real login and close, a second connect on
    ''' the same object, and two sessions running at once.
    ''' </summary>
    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub OpenAndCloseSession(ByVal part As String)
        Dim ftp As Object = Make(part, "CustomFtp", LogPath(part), 100, Lvl(part, "Messages"))
        ' The first argument is the one the Connected helper fills from its timeout, here 5.
        ftp.FTP_StartCommInit(5, 1, 1, 0, 0)
        Assert.True(ftp.Connect("127.0.0.1", FtpServer.Port))
        ' True only when USER got 331, PASS 230, PWD 257 and SYST 215, the greeting read before.
        Assert.True(ftp.FTP_LogicalConnect("anonymous", "tester@example.com"))
        Assert.True(ftp.Autenticated)
        Assert.True(ftp.CloseConnection())

        ' Connecting again waits for a late greeting, so USER gets its own 331.
        Assert.True(ftp.Connect("127.0.0.1", FakeFtp.Start(2000, Nothing, "|220 Ready", "331 Password", "230 In", "257 ""/"" is current", "215 UNIX Type: L8")))
        ' The fake pauses 2000 ms before the greeting. Within fails the test after 20 s rather
        ' than letting a wrong wait hang it.
        Assert.True(Within(Function() ftp.FTP_LogicalConnect("anonymous", "x")))

        ' A session that waits for a slow reply is not woken by another session's replies.
        Dim slow As Object = Connected(part, FakeFtp.Start(3000, Nothing, "220 Ready", "|200 Slow"))
        ' Runs on another thread because the fake holds "200 Slow" back for 3000 ms after the NOOP
        ' arrives.
        Dim reply As Task(Of Object) = Task.Run(Function() slow.FTP_DoCommand("NOOP"))
        ' A separate vsftpd session logs in and closes during that wait, and its replies must not
        ' end the slow session's wait.
        Assert.True(Session(part).CloseConnection())
        ' Result blocks until the NOOP returns, so the slow session's own reply is what gets
        ' checked.
        Assert.StartsWith("200 Slow", CStr(reply.Result))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub RefusedLoginAndClosedPort(ByVal part As String)
        Dim ftp As Object = Connected(part, FtpServer.Port)
        ' The test expects vsftpd to refuse this user and the call to return False rather than
        ' throw.
        Assert.False(ftp.FTP_LogicalConnect("nobody", "secret"))
        Assert.False(ftp.Autenticated)
        ftp.CloseConnection()

        ' Listening on port 0 takes a free port from the system, and stopping the listener leaves
        ' nothing on it, so the connect is refused.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim closedPort As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Assert.False(ftp.Connect("127.0.0.1", closedPort))

        ' A server whose accept queue is full takes the handshake only at the SYN sent again after
        ' 3 s; Connect waits for it rather than closing it and starting over.
        Dim busy As New TcpListener(IPAddress.Loopback, 0)
        ' A backlog of 0, with the filler client already queued, leaves no room for the session's
        ' handshake.
        busy.Start(0)
        Dim filler As New TcpClient("127.0.0.1", CType(busy.LocalEndpoint, IPEndPoint).Port)
        Task.Run(Sub()
                     ' 2700 ms frees the queue before that resend. The filler is accepted and
                     ' closed first, so the second accept is the session under test, which
                     ' receives the greeting.
                     Threading.Thread.Sleep(2700)
                     busy.AcceptSocket().Close()
                     busy.AcceptSocket().Send(Text.Encoding.ASCII.GetBytes("220 Ready" & vbCrLf))
                 End Sub)
        Assert.True(ftp.Connect("127.0.0.1", CType(busy.LocalEndpoint, IPEndPoint).Port))
        busy.Stop()

        ' A PWD refused with no quoted path makes the login False, not an exception.
        ftp = Connected(part, FakeFtp.Start(0, Nothing, "220 Ready", "331 Password", "230 In", "550 No directory", "215 UNIX Type: L8"))
        ' The fake answers PWD with 550 instead of 257.
        Assert.False(Within(Function() ftp.FTP_LogicalConnect("anonymous", "x")))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub ListFolder(ByVal part As String)
        ' Folder gives each part a fresh writable folder, so the two runs never see each other's
        ' files.
        Dim dir As String = FtpServer.Folder(part & "-list")
        File.WriteAllBytes(FtpServer.Local(dir & "/report.txt"), Bytes(1234))
        ' A date years in the past makes the listing show a year and no time. The new folder "sub"
        ' shows a time and the current year instead.
        File.SetLastWriteTimeUtc(FtpServer.Local(dir & "/report.txt"), New Date(2020, 3, 5, 12, 0, 0))
        Directory.CreateDirectory(FtpServer.Local(dir & "/sub"))
        ' A name with a space checks that the whole name is kept.
        File.WriteAllText(FtpServer.Local(dir & "/my notes.txt"), "notes")
        Dim ftp As Object = Session(part)
        Dim list As Object = Make(part, "FTPListaFile")
        Assert.True(ftp.FTP_Cwd(dir))
        ' A culture whose calendar cannot read the listing's English dates.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ar-SA")
        Try
            Assert.True(ftp.FTP_List(list))
        Finally
            ' Restored in Finally so a failure here does not leave later tests under ar-SA.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ftp.CloseConnection()

        ' Keyed by name because the test does not rely on the order in which the server lists
        ' entries.
        Dim byName As New Dictionary(Of String, Object)
        For i As Integer = 0 To list.Count() - 1
            byName(list(i).Name) = list(i)
        Next
        Assert.Equal(3, list.Count())
        Assert.Equal(5L, byName("my notes.txt").Lenght)
        Dim f As Object = byName("report.txt")
        Dim d As Object = byName("sub")
        Assert.Equal("-"c, f.IsADir)
        Assert.Equal("rw-r--r--", f.Attrib)
        Assert.Equal("0", f.Owner)
        Assert.Equal("0", f.Group)
        Assert.Equal(1234L, f.Lenght)
        Assert.Equal("Mar", f.Month)
        Assert.Equal("05", f.Day)
        Assert.Equal("2020", f.Year)
        Assert.Equal("XX:XX", f.Time)
        Assert.Equal(".txt", f.Extension)
        Assert.Equal("d"c, d.IsADir)
        Assert.Equal("sub", d.Name)
        Assert.Equal("", d.Extension)
        Assert.Equal(CStr(Now.Year), d.Year)
        Assert.Matches("^\d\d:\d\d$", CStr(d.Time))

        ' A listing in two pieces is read once each; a listing that the server aborts fails.
        Dim line As String = "-rw-r--r--    1 0        0               1 Mar 05  2020 "
        ' "{0}" becomes "127,0,0,1,hi,lo" with hi = port \ 256 and lo = port Mod 256, e.g. port
        ' 50000 gives 195,80. The replies answer the greeting, the type command, PASV and the
        ' listing, which gets 150 at once and 426 after 2500 ms. The data sends a.txt, waits 2500
        ' ms, then sends b.txt.
        ftp = Connected(part, FakeFtp.Start(2500, line & "a.txt" & vbCrLf & "|" & line & "b.txt" & vbCrLf,
            "220 Ready", "200 Type", "227 Entering Passive Mode ({0})", "150 Here" & vbCrLf & "|426 Aborted"))
        list = Make(part, "FTPListaFile")
        ' The listing fails on 426, yet both entries read before it stay in the list.
        Assert.False(Within(Function() ftp.FTP_List(list)))
        Assert.Equal(2, list.Count())
        Assert.Equal("b.txt", list(1).Name)
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub DownloadFile(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-get")
        ' Bytes seeds Random with the count, so the same 10000 bytes come back on every run.
        Dim data As Byte() = Bytes(10000)
        File.WriteAllBytes(FtpServer.Local(dir & "/data.bin"), data)
        Dim target As String = Path.Combine(FtpServer.Base, part & "-data.bin")
        Dim missing As String = Path.Combine(FtpServer.Base, part & "-missing.bin")
        Dim bar As New ProgressBar()
        Dim ftp As Object = Session(part)

        ' The last argument is the expected size. The bar's Maximum is expected to equal it, and
        ' its Value to be 0 afterwards.
        Assert.True(ftp.FTP_GetFile(dir, "data.bin", target, bar, data.Length))
        Assert.Equal(data, File.ReadAllBytes(target))
        Assert.Equal(data.Length, bar.Maximum)
        Assert.Equal(0, bar.Value)
        ' The closing 226 was read, so the next command gets its own reply.
        Assert.StartsWith("200", ftp.FTP_DoCommand("NOOP"))

        ' A Nothing bar is accepted, and a failed download must leave no local file.
        Assert.False(ftp.FTP_GetFile(dir, "missing.bin", missing, Nothing, 0))
        Assert.False(File.Exists(missing))
        ftp.CloseConnection()

        ' A data connection that stalls past Timeout fails the download.
        ftp = Connected(part, FakeFtp.Start(4000, New String("a"c, 100) & "|" & New String("b"c, 100),
            "220 Ready", "250 Ok", "200 Binary", "227 Entering Passive Mode ({0})", "150 Sending" & vbCrLf & "|226 Done"), 1)
        ' Timeout is 1 s here while the data pauses 4000 ms between its two 100-byte halves, so
        ' the wait runs out mid-transfer.
        Assert.False(Within(Function() ftp.FTP_GetFile("/x", "data.bin", target, Nothing, 0)))

        ' A download that the server aborts (426) fails.
        ftp = Connected(part, FakeFtp.Start(500, "part of it", "220 Ready", "250 Ok", "200 Binary",
            "227 Entering Passive Mode ({0})", "150 Sending" & vbCrLf & "|426 Aborted"))
        ' Here the 426 arrives 500 ms after the 150, once a few data bytes are already sent.
        Assert.False(Within(Function() ftp.FTP_GetFile("/x", "data.bin", target, Nothing, 0)))

        ' A short transfer can end before the 150 is read, so one read holds the 150 and the 226.
        ftp = Connected(part, FakeFtp.Start(0, "all of it", "220 Ready", "250 Ok", "200 Binary",
            "227 Entering Passive Mode ({0})", "150 Sending" & vbCrLf & "226 Done", "200 Noop"))
        ' With no pause, the 150 and 226 go out in one send, and "200 Noop" is left for the NOOP
        ' below.
        Assert.True(Within(Function() ftp.FTP_GetFile("/x", "data.bin", target, Nothing, 0)))
        Assert.Equal("all of it", File.ReadAllText(target))
        ' A "200" here shows the 226 was consumed inside the download.
        Assert.StartsWith("200", ftp.FTP_DoCommand("NOOP"))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub UploadFile(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-put")
        Dim data As Byte() = Bytes(20000)
        Dim source As String = Path.Combine(FtpServer.Base, part & "-up.bin")
        File.WriteAllBytes(source, data)
        Dim ftp As Object = Session(part)

        ' After a successful upload the server's copy must match the source byte for byte.
        Assert.True(ftp.FTP_PutFile(dir, "up.bin", source, Nothing, 0))
        Assert.Equal(data, File.ReadAllBytes(FtpServer.Local(dir & "/up.bin")))
        ' A folder missing on the server makes the upload return False.
        Assert.False(ftp.FTP_PutFile(dir & "/nowhere", "up.bin", source, Nothing, 0))
        ftp.CloseConnection()

        ' An upload that the server fails after the data (451) fails.
        ftp = Connected(part, FakeFtp.Start(500, "", "220 Ready", "250 Ok", "200 Binary",
            "227 Entering Passive Mode ({0})", "150 Ok" & vbCrLf & "|451 Failure writing"))
        ' An empty Data means the fake's data socket sends nothing and reads the upload until the
        ' client closes. The 451 arrives 500 ms after the 150.
        Assert.False(Within(Function() ftp.FTP_PutFile("/x", "up.bin", source, Nothing, 0)))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub DeleteFile(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-dele")
        File.WriteAllText(FtpServer.Local(dir & "/old.txt"), "old")
        Dim ftp As Object = Session(part)

        Assert.True(ftp.FTP_DeleteFile(dir, "old.txt"))
        Assert.False(File.Exists(FtpServer.Local(dir & "/old.txt")))
        ' The second delete of the same name is expected to fail.
        Assert.False(ftp.FTP_DeleteFile(dir, "old.txt"))
        ftp.CloseConnection()
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub RenameFile(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-ren")
        File.WriteAllText(FtpServer.Local(dir & "/a.txt"), "content")
        Dim ftp As Object = Session(part)

        ' Folder and name are passed separately, each folder with a trailing "/". The files are
        ' checked after the session closes.
        Assert.True(ftp.FTP_RenameFile(dir & "/", "a.txt", dir & "/", "b.txt"))
        ftp.CloseConnection()
        Assert.False(File.Exists(FtpServer.Local(dir & "/a.txt")))
        Assert.Equal("content", File.ReadAllText(FtpServer.Local(dir & "/b.txt")))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub WorkWithFolders(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-dirs")
        Dim ftp As Object = Session(part)

        Assert.True(ftp.FTP_MakeDirectory(dir, "made"))
        Assert.True(Directory.Exists(FtpServer.Local(dir & "/made")))
        Assert.True(ftp.FTP_Cwd(dir & "/made"))
        Assert.True(ftp.FTP_RemoveDirectory(dir, "made"))
        Assert.False(Directory.Exists(FtpServer.Local(dir & "/made")))
        ' Once the folder is removed, changing into it fails.
        Assert.False(ftp.FTP_Cwd(dir & "/made"))
        ftp.CloseConnection()
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub EmptyFolder(ByVal part As String)
        Dim dir As String = FtpServer.Folder(part & "-empty")
        File.WriteAllText(FtpServer.Local(dir & "/one.txt"), "1")
        File.WriteAllText(FtpServer.Local(dir & "/two.txt"), "2")
        Directory.CreateDirectory(FtpServer.Local(dir & "/keep"))
        Dim ftp As Object = Session(part)

        Assert.True(ftp.FTP_DeleteAllFilesInDir(dir))
        ' Files are deleted but subfolders stay, so only "keep" remains.
        Assert.Equal({FtpServer.Local(dir & "/keep")}, Directory.GetFileSystemEntries(FtpServer.Local(dir)))

        ' The server denies *.held (tests/FtpServer.vb): one failed delete fails the whole, the rest go.
        File.WriteAllText(FtpServer.Local(dir & "/a.held"), "1")
        File.WriteAllText(FtpServer.Local(dir & "/b.txt"), "2")
        ' The server refuses a.held, so the call returns False, while b.txt is still deleted, as
        ' the two checks after closing show.
        Assert.False(ftp.FTP_DeleteAllFilesInDir(dir))
        ftp.CloseConnection()
        Assert.True(File.Exists(FtpServer.Local(dir & "/a.held")))
        Assert.False(File.Exists(FtpServer.Local(dir & "/b.txt")))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub RawCommandAndTimeout(ByVal part As String)
        ' A 1 s timeout keeps the blank-command wait below short.
        Dim ftp As Object = Session(part, timeout:=1)

        Assert.StartsWith("200", ftp.FTP_DoCommand("NOOP"))
        Assert.False(ftp.FTP_Error)
        ' A blank command sends nothing and waits for a reply that never comes.
        Assert.Equal("Error", ftp.FTP_DoCommand(""))
        Assert.True(ftp.FTP_Error)
        ' A successful NOOP leaves FTP_Error False, while a timeout sets it and the description
        ' "TIMEOUT".
        Assert.Equal("TIMEOUT", ftp.FTP_ErrorDescription)
        ftp.CloseConnection()

        ' A reply in two pieces is read whole; a server that closes gives "Error", not a hang.
        ftp = Connected(part, FakeFtp.Start(700, Nothing, "220 Ready", "200 N|OOP ok"))
        Assert.StartsWith("200 NOOP ok", CStr(Within(Function() ftp.FTP_DoCommand("NOOP"))))
        ' The fake has no replies left and has shut its side.
        Assert.Equal("Error", Within(Function() ftp.FTP_DoCommand("NOOP")))

        ' A reply later than Timeout is dropped, not taken as the next command's.
        ftp = Connected(part, FakeFtp.Start(1500, Nothing, "220 Ready", "|200 Late", "200 Second"), 1)
        Assert.Equal("Error", ftp.FTP_DoCommand("NOOP"))
        ' The late line is discarded, and the second NOOP gets "200 Second", the reply meant for
        ' it.
        Assert.StartsWith("200 Second", CStr(Within(Function() ftp.FTP_DoCommand("NOOP"))))
    End Sub

    ''' <summary>
    ''' The two parts log PASS differently: TorviNex masks the password, and MeldaBex writes it as
    ''' sent.
    ''' </summary>
    <Theory, InlineData("TorviNex", "PASS ****"), InlineData("MeldaBex", "PASS tester@example.com")>
    Public Sub KeepLog(ByVal part As String, ByVal passLine As String)
        Dim log As String = LogPath(part)
        Dim ftp As Object = Session(part, log)

        Dim text As String = ftp.ReadLogFile()
        Assert.Contains("Sended:   USER anonymous", text)
        Assert.Contains("Received:   331", text)
        Assert.Contains("Sended:   " & passLine, text)
        ' The password appears in the log text exactly when the PASS line is not masked.
        Assert.Equal(passLine = "PASS ****", Not text.Contains("tester@example.com"))
        ' The session logs at Messages, so an entry at Fatal is written and one at Junk is
        ' dropped.
        ftp.WriteLogFile("9.1", "written at Fatal", Lvl(part, "Fatal"))
        ftp.WriteLogFile("9.2", "dropped at Junk", Lvl(part, "Junk"))
        text = ftp.ReadLogFile()
        Assert.Contains("written at Fatal", text)
        Assert.DoesNotContain("dropped at Junk", text)

        ftp.FTP_MaxLogDimensionKB = 1
        ' Setting 1 is expected to read back as 1000.
        Assert.Equal(1000, ftp.FTP_MaxLogDimensionKB)
        ' A 1200-character entry is expected to push the log over that limit. After that the log
        ' file is gone and its content, this entry included, sits under the same name with
        ' extension ".old".
        ftp.WriteLogFile("9.3", New String("x"c, 1200), Lvl(part, "Fatal"))
        Assert.False(File.Exists(log))
        Assert.Contains(New String("x"c, 1200), File.ReadAllText(Path.ChangeExtension(log, ".old")))
        ftp.CloseConnection()
    End Sub
End Class
