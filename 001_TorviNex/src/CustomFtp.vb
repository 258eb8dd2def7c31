' Drives an FTP session over two channels: FtpCommand sends commands and returns replies, and
' FtpData opens a data connection for each listing or transfer. Each operation sends commands in
' order and compares the three-digit code from GetCode with the expected one. The shared field
' Corretto records success, and the operation returns it. Listings and transfers follow one
' sequence: TYPE, PASV, PrendiPorta to get the port, an FtpData connection to the host given to
' Connect, then LIST, RETR or STOR, the data itself, and a final empty DoCommand to read the
' closing reply. Connect and then FTP_LogicalConnect must run first, because login caches the
' working directory that FTP_Cwd compares against and detects the server system that listing
' parsing checks.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Public Class CustomFtp
#Region "Variabili"

    ''' <summary>
    ''' Carries every control command and owns the log (m_log) that the log methods and the
    ''' constructor configure.
    ''' </summary>
    Private FtpCommand As New FtpCommand
    Private FtpData As New FtpData
    ''' <summary>
    ''' Risposta holds the latest reply and Corretto the running result. Both are shared by all
    ''' methods, so a nested call such as FTP_Cwd overwrites Corretto for its caller.
    ''' </summary>
    Private Risposta As String
    Private Corretto As Boolean
    Private m_autenticated As Boolean
    Private m_dataport As Integer
    ''' <summary>
    ''' Set by Connect. Data connections go to this host, and the host numbers in the PASV reply are
    ''' ignored.
    ''' </summary>
    Private AddressInUse As String
    Private m_CurrentDirectory As String
    Private IpPortaDati As Integer
    ''' <summary>
    ''' Stays FTP_Unknown until login detection finds a known name. SetFilesItems skips every entry
    ''' when it is FTP_WindowsNT.
    ''' </summary>
    Private m_CurrentSystem As SystemTypeFtp = SystemTypeFtp.FTP_Unknown
#End Region

    ''' <summary>
    ''' Stores the address before opening the control channel, because each later data connection
    ''' reuses it.
    ''' </summary>
    Function Connect(ByVal Address As String, ByVal Port As Integer) As Boolean
        AddressInUse = Address
        Return FtpCommand.Connect(Address, Port)
    End Function
    Private Function Disconnect() As Boolean
        Return FtpCommand.Disconnect()
    End Function

    Function FTP_DoCommand(ByVal Command As String) As String
        Return FtpCommand.DoCommand(Command)
    End Function
#Region "Property"
    ReadOnly Property Autenticated() As Boolean
        Get
            Return m_autenticated
        End Get
    End Property
    ''' <summary>
    ''' A data-channel error takes precedence. Otherwise the command channel's flag is reported.
    ''' </summary>
    ReadOnly Property FTP_Error() As Boolean
        Get
            If FtpData.GError = True Then
                Return FtpData.GError
            Else
                Return FtpCommand.GError
            End If

        End Get
    End Property
    ReadOnly Property FTP_ErrorDescription() As String
        Get
            If FtpData.GError = True Then
                Return FtpData.ErrorDescrition
            Else
                Return FtpCommand.ErrorDescrition
            End If

        End Get
    End Property
    Property FTP_MaxLogDimensionKB() As Integer
        Set(ByVal Value As Integer)
            FtpCommand.m_log.SetMaxLogDimensionKB = Value
        End Set
        Get
            Return FtpCommand.m_log.SetMaxLogDimensionKB
        End Get
    End Property
#End Region
#Region "CloseConnection"
    ''' <summary>
    ''' The socket is closed even when QUIT does not get 221, and the result is then False.
    ''' </summary>
    Function CloseConnection() As Boolean
        Corretto = True
        Risposta = FtpCommand.DoCommand("QUIT")
        If GetCode(Risposta) <> "221" Then
            Corretto = False
        End If
        Disconnect()
        Return Corretto
    End Function

#End Region
#Region "FTP_StartCommInit"
    ''' <summary>
    ''' Copies the same timing values to both channels so they behave alike, and always returns
    ''' True.
    ''' </summary>
    Function FTP_StartCommInit(ByVal Timeout As Integer, ByVal Passive As Byte, ByVal LingerTime As Integer, ByVal MaxRetries As Integer, ByVal RetryDeelay As Integer) As Boolean
        FtpCommand.Timeout = Timeout
        FtpCommand.LingerTime = LingerTime
        FtpCommand.MaxRetries = MaxRetries
        FtpCommand.RetryDeelay = RetryDeelay

        FtpData.Timeout = Timeout
        FtpData.LingerTime = LingerTime
        FtpData.MaxRetries = MaxRetries
        FtpData.RetryDeelay = RetryDeelay
        Return True
    End Function
#End Region
#Region "FTP_LogicalConnect"
    ''' <summary>
    ''' A wrong code for USER only marks failure, and PASS is still sent. A PASS reply other than
    ''' 230 returns False at once and leaves Autenticated False. The later steps cache the directory
    ''' and detect the system.
    ''' </summary>
    Function FTP_LogicalConnect(ByVal User As String, ByVal Password As String) As Boolean
        Corretto = True
        Risposta = FtpCommand.DoCommand("USER " & User)
        If GetCode(Risposta) <> "331" Then
            Corretto = False
        End If
        Thread.Sleep(25)
        Risposta = FtpCommand.DoCommand("PASS " & Password)
        If GetCode(Risposta) <> "230" Then
            Return False
        End If
        Thread.Sleep(25)
        Risposta = FtpCommand.DoCommand("PWD")
        If GetCode(Risposta) <> "257" Then
            Corretto = False  'ERRORE BLOC NON GESTITO
        End If
        ' PrendiDir takes the quoted path, for example /home from 257 "/home". It returns Nothing
        ' when the reply has no pair of quotes, so FTP_Cwd then always sends CWD.
        m_CurrentDirectory = PrendiDir(Risposta, """")
        Risposta = FtpCommand.DoCommand("SYST")
        If GetCode(Risposta) <> "215" Then
            Corretto = False  'ERRORE
        End If
        Thread.Sleep(50)
        ' A reply reading exactly "Error" skips detection and leaves the system unknown.
        If Risposta.Trim.Equals("Error") = False Then
            GetSystemInfo(Risposta)
        End If
        Thread.Sleep(50)
        ' The HELP text is searched only when SYST gave no known name.
        If m_CurrentSystem = SystemTypeFtp.FTP_Unknown Then
            Risposta = FtpCommand.DoCommand("HELP")
            ' Corretto here also reflects earlier USER, PWD or SYST failures, so any of them also
            ' keeps HELP from being parsed.
            If GetCode(Risposta) <> "211" Then
                Corretto = False  'ERRORE BLOC NON GESTITO
            End If
            If Corretto Then
                GetSystemInfo(Risposta)
            End If

            Risposta = FtpCommand.DoCommand("SITE DIRSTYLE")
            ' IsDosDirOn needs the whole reply to equal its text exactly, so any other reply leads
            ' to a second command being sent.
            If (IsDosDirOn(Risposta) = False) Then
                Risposta = FtpCommand.DoCommand("QUOTE SITE DIRSTYLE")
            End If
        End If
        ' Set even when Corretto is False. Only a PASS failure avoids it.
        m_autenticated = True
        Return Corretto
    End Function
    ''' <summary>
    ''' Uppercases the reply and tests substrings in a fixed order, and the first match wins. A
    ''' reply holding both BSD-44 and UNIX therefore gets FTP_UnixBsd44. For example, "215 UNIX
    ''' Type: L8" gives FTP_Unix, and a reply containing Windows_NT gives FTP_WindowsNT.
    ''' </summary>
    Private Function GetSystemInfo(ByVal Risposta As String) As Boolean
        Risposta = Risposta.ToUpper
        If Risposta.IndexOf("bsd-199306".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd199306
        ElseIf Risposta.IndexOf("bsd-199103".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd199103
        ElseIf Risposta.IndexOf("bsd-44".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd44
        ElseIf Risposta.IndexOf("osf/1".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_UnixOSF1
        ElseIf Risposta.IndexOf("unix".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Unix
        ElseIf Risposta.IndexOf("clix".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Clix
        ElseIf Risposta.IndexOf("ultrix".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Unix
        ElseIf Risposta.IndexOf("windows_nt".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_WindowsNT
        ElseIf Risposta.IndexOf("mvs".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Ibm_Mvs
        ElseIf Risposta.IndexOf("qvt".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Qvt
        ElseIf Risposta.IndexOf("ncsa".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Ncsa
        ElseIf Risposta.IndexOf("chamaleon".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Chamaleon
        ElseIf Risposta.IndexOf("vms".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Vms_Ucx
        Else
            m_CurrentSystem = SystemTypeFtp.FTP_Unknown
        End If
        Thread.Sleep(50)

    End Function
    ''' <summary>
    ''' The comparison is exact and case-sensitive, so a leading reply code or a trailing line break
    ''' makes it False.
    ''' </summary>
    Private Function IsDosDirOn(ByVal sStr As String) As Boolean
        Return sStr.Equals("MSDOS-LIKE DIRECTORY OUTPUT IS ON")
    End Function

#End Region
#Region "FTP_List"
    ''' <summary>
    ''' Returns False for a Nothing list, a refused PASV or a failed data connection. A wrong TYPE
    ''' or LIST code only marks failure, and the listing is still read. Parsed entries are appended
    ''' to ListaFile without clearing it.
    ''' </summary>
    Function FTP_List(ByVal ListaFile As FTPListaFile) As Boolean
        Dim sTuttiIfile As String()
        Corretto = True
        If IsNothing(ListaFile) Then Return False
        Risposta = FtpCommand.DoCommand("TYPE A")
        If GetCode(Risposta) <> "200" Then
            Corretto = False
        End If
        Risposta = FtpCommand.DoCommand("PASV")
        If GetCode(Risposta) <> "227" Then
            Return False
        End If
        IpPortaDati = PrendiPorta(Risposta)
        If FtpData.Connect(AddressInUse, IpPortaDati) = False Then
            Return False
        End If
        Risposta = FtpCommand.DoCommand("LIST")
        If ResponceControls(Risposta, "125,150") = False Then
            Corretto = False
        End If
        ' Blocks until the server closes the data connection or an error occurs.
        sTuttiIfile = FtpData.GetList

        ' Sent after the data connection has closed. A reply other than 226 or 250 means the
        ' transfer was cut short.
        Risposta = FtpCommand.DoCommand("")
        If ResponceControls(Risposta, "226,250") = False Then
            Corretto = False
        End If
        SetFilesItems(sTuttiIfile, ListaFile)

        Return Corretto
    End Function
    ''' <summary>
    ''' Accepts any code in a comma-separated list, with spaces trimmed. For example, "125,150"
    ''' accepts "150 Opening".
    ''' </summary>
    Private Function ResponceControls(ByVal Risposta As String, ByVal RisposteConsentite As String) As Boolean
        Dim sElencoRisp As String()
        sElencoRisp = RisposteConsentite.Split(",".ToCharArray)
        Dim sRisposta As String = GetCode(Risposta)
        Dim i As Integer
        For i = 0 To sElencoRisp.Length - 1
            If sRisposta = sElencoRisp(i).Trim Then
                Return True
            End If
        Next i
        Return False
    End Function
    ''' <summary>
    ''' Parses Unix-style long listing lines from the right end: name, then year or time, day,
    ''' month, size, group and owner. Lines of 35 characters or fewer are skipped, as are links
    ''' ("l"), and the whole listing is skipped on FTP_WindowsNT.
    ''' </summary>
    Private Function SetFilesItems(ByVal sTuttiIfile() As String, ByVal ListaFile As FTPListaFile) As Boolean
        Dim Data As String
        Dim cs() As Char = {Chr(10), Chr(0), " "c}

        For i As Integer = 0 To sTuttiIfile.Length - 1
            Dim sString As String
            sString = sTuttiIfile(i)

            sString = sString.TrimEnd(cs)
            If sString.Length > 35 Then
                If m_CurrentSystem <> SystemTypeFtp.FTP_WindowsNT Then
                    Dim FFTP_File As New FTPFile
                    ' Holds the first character: "d" for a directory, "-" for a file.
                    FFTP_File.IsADir = sString.Substring(0, 1)
                    If UCase(FFTP_File.IsADir) <> "L" Then

                        ' Holds the nine permission characters after the type character, for
                        ' example "rwxr-xr-x".
                        FFTP_File.Attrib = sString.Substring(1, 9).Trim

                        Dim ch() As Char = {Chr(10)}
                        Dim ch2() As Char = {Chr(13)}
                        ' An empty array makes TrimStart and TrimEnd remove white space.
                        Dim ch3() As Char = {}
                        Data = sString.TrimEnd(ch).TrimEnd(ch2).TrimEnd(ch3).TrimStart(ch3)
                        '1 ATTRIB
                        '2 Link attrib
                        '3 Owner(username)Group(10excpetdir) Lenght Month Day Year/Time filename
                        '10 16 5 4  2(forse ce ne sono di piu) 5 31
                        ' The name is all that follows the eighth field, so it may hold spaces.
                        Dim iName As Integer = Text.RegularExpressions.Regex.Match(sString, "^(\S+\s+){8}").Length - 1
                        ' With fewer than eight fields the match is empty (length 0), so iName is
                        ' -1 and the name becomes the text after the last space. For "-rw-r--r-- 1
                        ' u g 1024 Mar 05 10:30 my file.txt", the match ends after "10:30 ", and
                        ' the name is "my file.txt".
                        If iName < 0 Then iName = sString.LastIndexOf(" ")
                        Data = sString.Substring(iName)
                        sString = sString.Remove(iName, sString.Length - iName)
                        FFTP_File.Name = Data.TrimStart(ch3).TrimEnd(ch3)
                        sString = sString.TrimEnd(ch3)
                        If UCase(FFTP_File.IsADir) <> "D" Then
                            ' Right gives the last four characters: ".txt" from "a.txt", "t.gz"
                            ' from "r.gz"-style longer names, and the whole name when it is
                            ' shorter than four characters.
                            FFTP_File.Extension = Right(FFTP_File.Name, 4)
                        Else
                            FFTP_File.Extension = ""
                        End If

                        ' Each following group takes the token after the last space, removes it
                        ' from the line and trims, moving leftward one field at a time.
                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        Dim sYear As String
                        sYear = Data.TrimStart(ch3)
                        sString = sString.TrimEnd(ch3)
                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        FFTP_File.Day = Data.TrimStart(ch3)
                        sString = sString.TrimEnd(ch3)
                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        FFTP_File.Month = Data.TrimStart(ch3)
                        sString = sString.TrimEnd(ch3)
                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        ' A non-numeric size token makes CLng throw, and the exception leaves
                        ' SetFilesItems and FTP_List.
                        FFTP_File.Lenght = CLng(Data.TrimStart(ch3))
                        sString = sString.TrimEnd(ch3)
                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        FFTP_File.Group = Data.TrimStart(ch3)
                        sString = sString.TrimEnd(ch3)

                        Data = sString.Substring(sString.LastIndexOf(" "))
                        sString = sString.Remove(sString.LastIndexOf(" "), sString.Length - sString.LastIndexOf(" "))
                        FFTP_File.Owner = Data.TrimStart(ch3)
                        sString = sString.TrimEnd(ch3)


                        ' A colon means the token is a time, for example "10:30", as listings show
                        ' for recent files. The year is then taken from the local clock, less one
                        ' for a month after this one (Dec listed in January).
                        If sYear.LastIndexOf(":") > -1 Then
                            ' The month's position divided by 3, plus 1, gives its number. "Dec"
                            ' is 33\3+1 = 12, which exceeds 1 in January, so the year is reduced
                            ' by one. IndexOf is case-sensitive, and a month it cannot find (-1)
                            ' counts as month 1.
                            FFTP_File.Year = Now.Year - If("JanFebMarAprMayJunJulAugSepOctNovDec".IndexOf(FFTP_File.Month) \ 3 + 1 > Now.Month, 1, 0)
                            FFTP_File.Time = sYear
                        Else
                            FFTP_File.Year = sYear
                            FFTP_File.Time = "XX:XX"
                        End If

                        'controllo data per eventuali data inesistenti
                        Dim DataTest As Date
                        ' An invalid date raises no error here, and the entry is added either way.
                        ' CDate reads the text with the current culture.
                        On Error Resume Next
                        DataTest = CDate(FFTP_File.Day & "/" & FFTP_File.Month & "/" & FFTP_File.Year)
                        On Error GoTo 0

                        ListaFile.Add(FFTP_File)
                    End If
                End If


            End If

        Next
        Return True
    End Function

#End Region
#Region "FTP_GetFile"
    ''' <summary>
    ''' Progress is shown only when a bar and a positive length are both given. A failed CWD, TYPE
    ''' or PASV only marks failure and the steps continue. A refused RETR returns before any data is
    ''' read.
    ''' </summary>
    Function FTP_GetFile(ByVal theDir As String, ByVal theName As String, ByVal PathDestinaz As String, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal FileLenght As Integer = 0) As Boolean
        Dim ProgressActive As Boolean = False
        Corretto = True
        If Not IsNothing(Progress) Then
            If FileLenght > 0 Then
                ProgressActive = True
            End If
        End If
        '***********progress******************
        If ProgressActive Then
            Progress.Minimum = 0
            Progress.Maximum = FileLenght
            Progress.Value = 0
            Progress.Refresh()
        End If
        Corretto = FTP_Cwd(theDir)
        Risposta = FtpCommand.DoCommand("TYPE I")
        If GetCode(Risposta) <> "200" Then
            Corretto = False
        End If
        Risposta = FtpCommand.DoCommand("PASV")
        If GetCode(Risposta) <> "227" Then
            Corretto = False
        End If
        IpPortaDati = PrendiPorta(Risposta)
        If FtpData.Connect(AddressInUse, IpPortaDati) = False Then
            Return False
        End If
        Risposta = FtpCommand.DoCommand("RETR " & theName)
        If ResponceControls(Risposta, "125,150") = False Then
            Corretto = False
            Return Corretto
        End If
        ' The local file at PathDestinaz is created or overwritten.
        If FtpData.GetFile(PathDestinaz, Progress, ProgressActive) = False Then
            Corretto = False
        End If
        ' An empty command sends nothing and reads the transfer's closing reply.
        Risposta = FtpCommand.DoCommand("")
        If ResponceControls(Risposta, "226,250") = False Then
            Corretto = False
        End If

        If ProgressActive Then
            Progress.Value = 0
            Progress.Refresh()
        End If

        Return Corretto
    End Function

#End Region
#Region "FTP_PutFile"
    ''' <summary>
    ''' Holds a lock on this instance for the whole upload, so two uploads through one object cannot
    ''' interleave. Unlike FTP_GetFile, a failed CWD or PASV returns at once. The local source is
    ''' the file named by PathDestinaz.
    ''' </summary>
    Function FTP_PutFile(ByVal theDir As String, ByVal theName As String, ByVal PathDestinaz As String, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal FileLenght As Integer = 0) As Boolean
        SyncLock Me
            Dim ProgressActive As Boolean = False
            Corretto = True
            If Not IsNothing(Progress) Then
                If FileLenght > 0 Then
                    ProgressActive = True
                End If
            End If
            '***********progress******************
            If ProgressActive Then
                Progress.Minimum = 0
                Progress.Maximum = FileLenght
                Progress.Value = 0
                Progress.Refresh()
            End If
            Corretto = FTP_Cwd(theDir)
            If Corretto = False Then Return False
            Risposta = FtpCommand.DoCommand("TYPE I")
            If GetCode(Risposta) <> "200" Then
                Corretto = False
            End If
            Risposta = FtpCommand.DoCommand("PASV")
            If GetCode(Risposta) <> "227" Then
                Return False
            End If
            IpPortaDati = PrendiPorta(Risposta)
            If FtpData.Connect(AddressInUse, IpPortaDati) = False Then
                Return False
            End If
            Risposta = FtpCommand.DoCommand("STOR " & theName)
            ' A refused STOR returns before FtpData.PutFile sends anything.
            If ResponceControls(Risposta, "125,150") = False Then
                Corretto = False
                Return Corretto
            End If
            If FtpData.PutFile(PathDestinaz, Progress, ProgressActive) = False Then
                Corretto = False
            End If
            Risposta = FtpCommand.DoCommand("")
            If ResponceControls(Risposta, "226,250") = False Then
                Corretto = False
            End If
            If ProgressActive Then
                Progress.Value = 0
                Progress.Refresh()
            End If
            Return Corretto
        End SyncLock
    End Function
#End Region
#Region "FTP_DeleteFile"
    ''' <summary>
    ''' Returns True only when both CWD and DELE succeed, because a CWD failure leaves Corretto
    ''' False.
    ''' </summary>
    Function FTP_DeleteFile(ByVal theDir As String, ByVal theName As String) As Boolean
        Corretto = True
        Corretto = FTP_Cwd(theDir)
        Risposta = FtpCommand.DoCommand("DELE " & theName)
        If GetCode(Risposta) <> "250" Then
            Corretto = False
        End If
        Return Corretto
    End Function

#End Region
#Region "FTP_RenameFile"
    ''' <summary>
    ''' A reply of 350 or 450 to RNFR is accepted, and RNTO is sent regardless. Directory and name
    ''' are joined with no separator, so each directory needs its own trailing "/", for example
    ''' "/pub/" &amp; "a.txt".
    ''' </summary>
    Function FTP_RenameFile(ByVal theDirOld As String, ByVal theNameOld As String, ByVal theDirNew As String, ByVal theNameNew As String) As Boolean
        Corretto = True
        Risposta = FtpCommand.DoCommand("RNFR " & theDirOld & theNameOld)
        If ResponceControls(Risposta, "450,350") = False Then
            Corretto = False
        End If
        Risposta = FtpCommand.DoCommand("RNTO " & theDirNew & theNameNew)
        If GetCode(Risposta) <> "250" Then
            Corretto = False
        End If
        Return Corretto

    End Function
#End Region
#Region "FTP_Cwd"
    ''' <summary>
    ''' Skips CWD when theDir equals the cached text exactly, so "/pub" and "/pub/" count as
    ''' different. The cache changes only after a 250 reply.
    ''' </summary>
    Function FTP_Cwd(ByVal theDir As String) As Boolean
        Corretto = True
        If theDir.Equals(m_CurrentDirectory) = False Then
            Risposta = FtpCommand.DoCommand("CWD " & theDir)
            If GetCode(Risposta) <> "250" Then
                Corretto = False
            End If
            If Corretto = True Then
                m_CurrentDirectory = theDir
            End If
        End If
        Return Corretto
    End Function
#End Region
#Region "FTP_MakeDirectory"
    ''' <summary>
    ''' MKD runs relative to theDirCurrentWork after the CWD. The result is True only if both steps
    ''' succeed.
    ''' </summary>
    Function FTP_MakeDirectory(ByVal theDirCurrentWork As String, ByVal theDir As String) As Boolean
        Corretto = True
        Corretto = FTP_Cwd(theDirCurrentWork)
        Risposta = FTP_DoCommand("MKD " & theDir)
        If GetCode(Risposta) <> "257" Then
            Corretto = False
        End If
        Return Corretto
    End Function
#End Region
#Region "FTP_RemoveDirectory"
    ''' <summary>
    ''' RMD runs relative to theDirCurrentWork, and 250 is the expected reply.
    ''' </summary>
    Function FTP_RemoveDirectory(ByVal theDirCurrentWork As String, ByVal theDir As String) As Boolean
        Corretto = True
        Corretto = FTP_Cwd(theDirCurrentWork)
        Risposta = FTP_DoCommand("RMD " & theDir)
        If GetCode(Risposta) <> "250" Then
            Corretto = False
        End If
        Return Corretto
    End Function
#End Region
#Region "DeleteAllFilesInDir"
    ''' <summary>
    ''' Deletes only non-directory entries of theDir. The loop keeps going after a failed deletion,
    ''' and the result is then False.
    ''' </summary>
    Function FTP_DeleteAllFilesInDir(ByVal theDir As String) As Boolean
        Dim ListaFile As New FTPListaFile
        Dim Ok As Boolean = False

        Corretto = True
        Corretto = FTP_Cwd(theDir)
        If Corretto = False Then Return False

        Corretto = FTP_List(ListaFile)
        If Corretto = False Then Return False
        For i As Integer = 0 To ListaFile.Count - 1
            If UCase(ListaFile.Item(i).IsADir) <> "D" Then
                ' Corretto is read before FTP_DeleteFile resets it, so an earlier failure stays.
                Ok = Corretto And FTP_DeleteFile(theDir, ListaFile.Item(i).Name)
                If Ok = False Then
                    Corretto = False
                End If
            End If
        Next
        Return Corretto
    End Function
#End Region
#Region "FUNZIONI Comuni"
    ''' <summary>
    ''' For "227 Entering Passive Mode (h1,h2,h3,h4,19,137)", fields 4 and 5 give 19*256+137 = 5001.
    ''' Any parse error returns 0.
    ''' </summary>
    Private Function PrendiPorta(ByVal sData As String) As Integer
        Try
            m_dataport = 0
            Dim ii As Integer = sData.IndexOf("(")
            Dim ff As Integer = sData.IndexOf(")")
            sData = sData.Substring(ii + 1, ff - (ii + 1))
            Dim s As String() = sData.Split(",".ToCharArray)
            m_dataport = CInt((CDbl(s(4)) * 256) + CDbl(s(5)))
            Return m_dataport
        Catch
            Return m_dataport
        End Try
    End Function
    ''' <summary>
    ''' Returns the text between the first and the last double quote, for example "/pub" from 257
    ''' "/pub" is current directory, or Nothing when the reply holds no such pair.
    ''' </summary>
    Private Function PrendiDir(ByVal sData As String, ByVal Delimitatore As String) As String
        Dim ii, ff As Integer
        ii = sData.IndexOf(Chr(34))
        ff = sData.LastIndexOf(Chr(34))
        If ff <= ii Then Return Nothing
        sData = sData.Substring(ii + 1, ff - (ii + 1))
        Return sData
    End Function
#End Region
    Function ReadLogFile() As String
        Return FtpCommand.m_log.Read
    End Function

    Sub WriteLogFile(ByVal Position As String, ByVal MessageToWrite As String, ByVal Level As Level)
        FtpCommand.m_log.WriteLog(Position, MessageToWrite, Level, "")
    End Sub

    ''' <summary>
    ''' The log is configured before first use. A blank LogPath keeps the log's own path, and Trim
    ''' needs LogPath not to be Nothing.
    ''' </summary>
    Sub New(ByVal LogPath As String, ByVal LogDimension As Integer, ByVal LogLevel As Level)
        FtpCommand.m_log.SetLevel = LogLevel
        FtpCommand.m_log.SetMaxLogDimensionKB = LogDimension
        If LogPath.Trim <> "" Then
            FtpCommand.m_log.Path = LogPath
        End If

    End Sub
    ''' <summary>
    ''' Leaves the log at its defaults.
    ''' </summary>
    Sub New()

    End Sub

End Class
