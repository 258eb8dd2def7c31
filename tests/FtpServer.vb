Imports System.IO
Imports System.Net.Sockets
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
        Server = Process.Start("vsftpd", String.Format("{0} -oanon_root={1} -osecure_chroot_dir={2} -olisten_port={3}",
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

    ''' <summary>A caller's session, connected and logged in as anonymous.</summary>
    Public Function Session(ByVal part As String, Optional ByVal log As String = Nothing, Optional ByVal timeout As Integer = 5) As Object
        Dim ftp As Object = Make(part, "CustomFtp", If(log, LogPath(part)), 100, Lvl(part, "Messages"))
        ftp.FTP_StartCommInit(timeout, 1, 1, 0, 0)
        Assert.True(ftp.Connect("127.0.0.1", FtpServer.Port))
        Assert.True(ftp.FTP_LogicalConnect("anonymous", "tester@example.com"))
        Return ftp
    End Function

    Public Function Bytes(ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Call New Random(count).NextBytes(b)
        Return b
    End Function
End Module
