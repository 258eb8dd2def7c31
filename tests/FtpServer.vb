Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts vsftpd with the repo's vsftpd.conf on its own port and folders, and stops it at the end.
''' Its folder pub, owned by user ftp, takes the writes; Folder gives each test its own place in it.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    Public Const Port As Integer = 2122
    Public Shared ReadOnly Base As String = Path.Combine(Path.GetTempPath(), "ftptests" & Process.GetCurrentProcess().Id)
    Public Shared ReadOnly Pub As String = Path.Combine(Base, "root", "pub")
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Pub)
        Directory.CreateDirectory(Path.Combine(Base, "empty"))
        Run("chown", "ftp " & Pub)
        Dim conf As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vsftpd.conf")
        Server = Process.Start("vsftpd", String.Format("{0} -oanon_root={1} -osecure_chroot_dir={2} -olisten_port={3} -odeny_file={{*.held}}",
                                                       conf, Path.Combine(Base, "root"), Path.Combine(Base, "empty"), Port))
        For i As Integer = 1 To 50
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Sub Run(ByVal cmd As String, ByVal args As String)
        Process.Start(cmd, args).WaitForExit()
    End Sub

    ''' <summary>A fresh folder under pub, writable by ftp; returns its remote path.</summary>
    Public Shared Function Folder(ByVal name As String) As String
        Dim local As String = Path.Combine(Pub, name)
        If Directory.Exists(local) Then Directory.Delete(local, True)
        Directory.CreateDirectory(local)
        Run("chown", "ftp " & local)
        Return "/pub/" & name
    End Function

    ''' <summary>The local path of a remote one.</summary>
    Public Shared Function Local(ByVal remote As String) As String
        Return Path.Combine(Base, "root") & remote
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Base, True)
    End Sub
End Class

''' <summary>
''' A scripted server for the replies vsftpd never gives. It sends Replies(0) on connect and the next one
''' for each command line, then shuts its side. A "|" in a reply or in Data is a pause of Pause ms; "{0}"
''' in a reply names its passive port, which sends Data, shuts its side and reads until the client closes.
''' </summary>
Public Module FakeFtp
    Public Function Start(ByVal pause As Integer, ByVal data As String, ByVal ParamArray replies() As String) As Integer
        Dim control As New TcpListener(IPAddress.Loopback, 0), passive As New TcpListener(IPAddress.Loopback, 0)
        control.Start()
        passive.Start()
        Dim p As Integer = CType(passive.LocalEndpoint, IPEndPoint).Port
        Dim send = Sub(s As Socket, text As String)
                       Dim parts As String() = text.Split("|"c)
                       For i As Integer = 0 To parts.Length - 1
                           If i > 0 Then Threading.Thread.Sleep(pause)
                           s.Send(Encoding.ASCII.GetBytes(parts(i)))
                       Next
                   End Sub
        Background(Sub()
                       Using c As Socket = control.AcceptSocket(), r As New StreamReader(New NetworkStream(c))
                           For i As Integer = 0 To replies.Length - 1
                               If i > 0 Then r.ReadLine()
                               send(c, String.Format(replies(i), "127,0,0,1," & (p \ 256) & "," & (p Mod 256)) & vbCrLf)
                           Next
                           c.Shutdown(SocketShutdown.Send)
                           r.ReadLine()
                       End Using
                       control.Stop()
                   End Sub)
        If data IsNot Nothing Then
            Background(Sub()
                           Using s As Socket = passive.AcceptSocket()
                               send(s, data)
                               s.Shutdown(SocketShutdown.Send)
                               While s.Receive(New Byte(4095) {}) > 0
                               End While
                           End Using
                           passive.Stop()
                       End Sub)
        End If
        Return CType(control.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Background(ByVal work As Threading.ThreadStart)
        Dim t As New Threading.Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>Runs a call of the library and fails the test if it has not ended within 20 s.</summary>
    Public Function Within(ByVal work As Func(Of Object)) As Object
        Dim t As Task(Of Object) = Task.Run(work)
        Assert.True(t.Wait(20000), "no answer within 20 s")
        Return t.Result
    End Function
End Module

<CollectionDefinition("ftp")>
Public Class FtpCollection
    Implements ICollectionFixture(Of FtpServer)
End Class

''' <summary>
''' Both parts offer the same members, so a test names the part and calls them late-bound.
''' </summary>
Public Module Parts
    Public Function Make(ByVal part As String, ByVal typeName As String, ByVal ParamArray args() As Object) As Object
        Return Activator.CreateInstance(Type.GetType(part & "." & typeName & ", " & part, True), args)
    End Function

    Public Function Lvl(ByVal part As String, ByVal name As String) As Object
        Return [Enum].Parse(Type.GetType(part & ".Level, " & part, True), name)
    End Function

    Public Function LogPath(ByVal part As String) As String
        Return Path.Combine(FtpServer.Base, part & Guid.NewGuid().ToString("N") & ".log")
    End Function

    ''' <summary>A caller's session, connected to port on this machine.</summary>
    Public Function Connected(ByVal part As String, ByVal port As Integer, Optional ByVal timeout As Integer = 5, Optional ByVal log As String = Nothing) As Object
        Dim ftp As Object = Make(part, "CustomFtp", If(log, LogPath(part)), 100, Lvl(part, "Messages"))
        ftp.FTP_StartCommInit(timeout, 1, 1, 0, 0)
        Assert.True(ftp.Connect("127.0.0.1", port))
        Return ftp
    End Function

    ''' <summary>A caller's session, connected to vsftpd and logged in as anonymous.</summary>
    Public Function Session(ByVal part As String, Optional ByVal log As String = Nothing, Optional ByVal timeout As Integer = 5) As Object
        Dim ftp As Object = Connected(part, FtpServer.Port, timeout, log)
        Assert.True(ftp.FTP_LogicalConnect("anonymous", "tester@example.com"))
        Return ftp
    End Function

    Public Function Bytes(ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Call New Random(count).NextBytes(b)
        Return b
    End Function
End Module
