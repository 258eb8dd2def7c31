Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' A caller of either part: connects to the server that the part's Settings read from the file
''' Config in the working directory, lists a remote folder and downloads one file into the working
''' directory. Arguments: TorviNex|MeldaBex [folder] [file] [user] [password].
''' </summary>
Module Program

    ''' <summary>
    ''' Runs the job in order: connect, log in, change folder, list, download, close. It returns 2
    ''' for a missing or unknown part name, 1 when any step before the download fails or the
    ''' download fails, and 0 only when the download succeeds.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim folder As String = If(args.Length > 1, args(1), "/pub")
        Dim name As String = If(args.Length > 2, args(2), "readme.txt")
        Dim user As String = If(args.Length > 3, args(3), "anonymous")
        Dim password As String = If(args.Length > 4, args(4), "guest@example.com")
        Dim log As String = Path.Combine(Directory.GetCurrentDirectory(), "example.log")
        ' These are declared As Object so the one code path below can drive either part's types
        ' through late binding, since both parts offer the same member names.
        Dim ftp, list As Object
        Dim host As String
        Dim port As Integer
        ' With no arguments the empty string falls to Case Else, which prints the usage line.
        Select Case If(args.Length > 0, args(0), "")
            Case "TorviNex"
                ftp = New TorviNex.CustomFtp(log, 100, TorviNex.Level.Messages)
                list = New TorviNex.FTPListaFile
                host = TorviNex.module1.Settings.Ip
                port = TorviNex.module1.Settings.Porta
            Case "MeldaBex"
                ftp = New MeldaBex.CustomFtp(log, 100, MeldaBex.Level.Messages)
                list = New MeldaBex.FTPListaFile
                host = MeldaBex.module1.Settings.Ip
                port = MeldaBex.module1.Settings.Porta
            Case Else
                Console.WriteLine("usage: Example TorviNex|MeldaBex [folder] [file] [user] [password]")
                Return 2
        End Select

        ftp.FTP_StartCommInit(10, 1, 1, 0, 0)
        ' Report prints the step's outcome and hands back ok, so a failed step ends Main with 1
        ' before the next command is sent.
        If Not Report(ftp, "connect to " & host & ":" & port, ftp.Connect(host, port)) Then Return 1
        If Not Report(ftp, "login as " & user, ftp.FTP_LogicalConnect(user, password)) Then Return 1
        ' AndAlso skips the listing when the folder change fails.
        If Not Report(ftp, "list " & folder, ftp.FTP_Cwd(folder) AndAlso ftp.FTP_List(list)) Then Return 1
        ' This stays 0 when no listed entry has the requested name, and the download is still
        ' tried.
        Dim length As Long = 0
        For i As Integer = 0 To list.Count() - 1
            Dim f As Object = list(i)
            ' Entries whose Time is "XX:XX" show their year in that column instead, as the listing
            ' test expects for old files.
            Console.WriteLine("  {0} {1,10} {2} {3,2} {4,5}  {5}", f.IsADir, f.Lenght, f.Month, f.Day,
                              If(f.Time = "XX:XX", f.Year, f.Time), f.Name)
            If f.Name = name Then length = f.Lenght
        Next
        Dim bar As New ProgressBar()
        Dim got As Boolean = ftp.FTP_GetFile(folder, name, Path.Combine(Directory.GetCurrentDirectory(), name), bar, CInt(length))
        ' The close is attempted whatever the download returned, so the session ends even after a
        ' failure.
        Report(ftp, "download " & name & " (" & length & " bytes)", got)
        Report(ftp, "close", ftp.CloseConnection())
        Return If(got, 0, 1)
    End Function

    Private Function Report(ByVal ftp As Object, ByVal theStep As String, ByVal ok As Boolean) As Boolean
        Console.WriteLine(theStep & ": " & If(ok, "OK", "FAILED " & ftp.FTP_ErrorDescription))
        Return ok
    End Function

End Module
