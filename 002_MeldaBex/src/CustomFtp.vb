Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Windows.Forms

#Region "CustomFtp"

''' <summary>
''' Classe Principale, contenente i metodi di gestione ftp
''' </summary>
''' <remarks></remarks>
Public Class CustomFtp

#Region "Objects"
    ''' <summary>
    ''' FtpCommand carries the control connection and its log, FtpData the passive data connection.
    ''' FTP_StartCommInit gives both channels the same timing values.
    ''' </summary>
    Private FtpCommand As New FtpCommand
    Private FtpData As New FtpData
#End Region

#Region "Declarations"
    ' Variabili per comunicazione con riga comando
    Private Risposta As String
    ''' <summary>
    ''' Each public method sets this to True on entry and to False on any unexpected reply code, so
    ''' most methods keep going after a failed step and report the combined result. Nested calls
    ''' such as FTP_Cwd assign it too, so read it only as the return of the method that set it last.
    ''' </summary>
    Private Corretto As Boolean

#Region "Variables"
    ''' <summary>
    ''' This stays FTP_Unknown until GetSystemInfo matches a SYST or HELP reply. When it is
    ''' FTP_WindowsNT, SetFilesItems skips every listing line.
    ''' </summary>
    Private m_CurrentSystem As SystemTypeFtp = SystemTypeFtp.FTP_Unknown
    Private m_autenticated As Boolean
    Private m_dataport As Integer
#End Region

#End Region


#Region "ClassInit"

    ''' <summary>
    ''' Inizializza un nuovo oggetto con i dati di log relativi alla classe chiamante.
    ''' </summary>
    ''' <param name="LogPath">Percorso di scrittura del file di log</param>
    ''' <param name="LogDimension">Dimensione massima del file di log in kilobytes</param>
    ''' <param name="LogLevel">Livello di informazioni da inserire nel file di log</param>
    Public Sub New(ByVal LogPath As String, ByVal LogDimension As Integer, ByVal LogLevel As Level)
        ' Only the command channel's log is configured here. LogPath must not be Nothing, because
        ' Trim is called on it; a blank or whitespace path leaves the log path as it was.
        Me.FtpCommand.m_log.SetLevel = LogLevel
        Me.FtpCommand.m_log.SetMaxLogDimensionKB = LogDimension

        If LogPath.Trim <> "" Then
            Me.FtpCommand.m_log.Path = LogPath
        End If
    End Sub

    ''' <summary>
    ''' Log settings stay at FtpCommand's own defaults.
    ''' </summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property Autenticated() As Boolean
        Get
            Return m_autenticated
        End Get
    End Property

    ''' <summary>
    ''' A data-channel error takes priority; the command-channel error is reported only when the
    ''' data channel has none.
    ''' </summary>
    Public ReadOnly Property FTP_Error() As Boolean
        Get
            If Me.FtpData.GError = True Then
                Return Me.FtpData.GError
            Else
                Return Me.FtpCommand.GError
            End If
        End Get
    End Property

    ''' <summary>
    ''' The description comes from the same channel that FTP_Error chooses, so the two always agree.
    ''' </summary>
    Public ReadOnly Property FTP_ErrorDescription() As String
        Get
            If Me.FtpData.GError = True Then
                Return Me.FtpData.ErrorDescrition
            Else
                Return Me.FtpCommand.ErrorDescrition
            End If
        End Get
    End Property

    Public Property FTP_MaxLogDimensionKB() As Integer
        Get
            Return Me.FtpCommand.m_log.SetMaxLogDimensionKB
        End Get
        Set(ByVal Value As Integer)
            Me.FtpCommand.m_log.SetMaxLogDimensionKB = Value
        End Set
    End Property

#End Region

#Region "ControlMthod"
    ' Connect to the selected server... 
    Public Function Connect(ByVal Address As String, ByVal Port As Integer) As Boolean
        ' Every passive data connection goes to this same host, and the address inside the 227
        ' reply is ignored.
        AddressInUse = Address
        Return FtpCommand.Connect(Address, Port)
    End Function

    Private Function Disconnect() As Boolean
        Return FtpCommand.Disconnect()
    End Function

    ''' <summary>
    ''' This runs on the finalizer thread at an unpredictable time. CloseConnection is the orderly
    ''' way to end a session.
    ''' </summary>
    Protected Overloads Overrides Sub Finalize()
        If FtpCommand.Connected Then
            FtpCommand.Disconnect()
        End If
        FtpCommand.m_log.DeleteFileLog()
    End Sub

    ''' <summary>
    ''' The raw reply is returned unchecked; callers must read the code themselves.
    ''' </summary>
    Public Function FTP_DoCommand(ByVal Command As String) As String
        'Classe di servizio per invio comandi ftp (non ufficiali).
        Return Me.FtpCommand.DoCommand(Command)
    End Function
#End Region

#Region "FTP COMMAND"

    'Variabili per connessione dati
    Private AddressInUse As String
    Private m_CurrentDirectory As String
    Private IpPortaDati As Integer


    Public Sub WriteLogFile(ByVal Position As String, ByVal MessageToWrite As String, ByVal Level As Level)
        Me.FtpCommand.m_log.WriteLog(Position, MessageToWrite, Level, "")
    End Sub

    Public Function ReadLogFile() As String
        Return Me.FtpCommand.m_log.Read()
    End Function

    ''' <summary>
    ''' Metodo per la chiusura della connessione internet
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CloseConnection() As Boolean
        ' 221 is the expected reply to QUIT. The socket is closed whatever the reply, so a False
        ' result still leaves the connection down.
        Corretto = True
        Risposta = FtpCommand.DoCommand("QUIT")
        If FtpTransferCmd.GetCode(Risposta) <> "221" Then Corretto = False
        Disconnect()

        Return Corretto
    End Function

    ''' <summary>
    ''' Funzione che ha lo scopo di modificare i parametri di connessione in funzione 
    ''' del tipo di comunicazione perviste.
    ''' </summary>
    ''' <param name="Timeout">Intervallo (in millisecondi) di tempo massimo entro il quale ricevere una risposta ad un comando.</param>
    ''' <param name="Passive"></param>
    ''' <param name="LingerTime">Intervallo (in millisecondi) di tempo entro il quale è possibile ricevere datati senza inviare nulla</param>
    ''' <param name="MaxRetries">Numero massimo di tentativi di connessione e/o scrittura</param>
    ''' <param name="RetryDeelay">Intervallo (in millisecondi) tra due successivi tentativi di scrittura</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FTP_StartCommInit(ByVal Timeout As Integer, ByVal Passive As Byte, ByVal LingerTime As Integer, ByVal MaxRetries As Integer, ByVal RetryDeelay As Integer) As Boolean
        ' The same values go to both channels, so command and data connections time out and retry
        ' alike.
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

    ''' <summary>
    ''' Metodo per la gestione delle autorizzazioni di comunicazione
    ''' </summary>
    ''' <param name="User">Nome utente per connessione</param>
    ''' <param name="Password">Password per connessione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FTP_LogicalConnect(ByVal User As String, ByVal Password As String) As Boolean
        ' Expected codes are 331 after USER, 230 after PASS, 257 after PWD and 215 after SYST.
        ' Only a PASS reply other than 230 aborts; every other mismatch only clears Corretto.
        ' Autenticated becomes True whenever PASS got 230, even if the function returns False.
        Corretto = True

        'Invio Utente
        Risposta = FtpCommand.DoCommand("USER " & User)

        If FtpTransferCmd.GetCode(Risposta) <> "331" Then Corretto = False
        Thread.Sleep(25)

        'Invio Password
        Risposta = FtpCommand.DoCommand("PASS " & Password)
        If FtpTransferCmd.GetCode(Risposta) <> "230" Then Return False
        System.Threading.Thread.Sleep(25)

        'Pwd
        Risposta = FtpCommand.DoCommand("PWD")
        If FtpTransferCmd.GetCode(Risposta) <> "257" Then Corretto = False
        ' The 257 reply gives the baseline directory that FTP_Cwd compares against, e.g. 257
        ' "/home/data" is current → /home/data.
        m_CurrentDirectory = PrendiDir(Risposta, Chr(34))

        'Prendo info su server (per esclusione dal giro...)
        Risposta = FtpCommand.DoCommand("SYST")
        If FtpTransferCmd.GetCode(Risposta) <> "215" Then Corretto = False
        System.Threading.Thread.Sleep(50)
        ' A reply that is exactly "Error" after trimming is not searched for a system type.
        If Risposta.Trim <> "Error" Then GetSystemInfo(Risposta)
        System.Threading.Thread.Sleep(50)

        ' The HELP fallback runs only when SYST gave nothing recognizable. Because Corretto
        ' accumulates, the HELP text is parsed only if every earlier step also succeeded.
        If m_CurrentSystem = SystemTypeFtp.FTP_Unknown Then
            Risposta = FtpCommand.DoCommand("HELP")
            If FtpTransferCmd.GetCode(Risposta) <> "211" Then Corretto = False
            If Corretto = True Then GetSystemInfo(Risposta)
            Risposta = FtpCommand.DoCommand("SITE DIRSTYLE")
            ' IsDosDirOn needs the whole reply to equal the message exactly, with no code prefix
            ' and the same case. Otherwise the QUOTE form is sent as well.
            If IsDosDirOn(Risposta) = False Then Risposta = FtpCommand.DoCommand("QUOTE SITE DIRSTYLE")
        End If
        m_autenticated = True

        Return Corretto
    End Function

#Region "System type"
    'Definizione tipi sistemi
    Private Function GetSystemInfo(ByVal Risposta As String) As Boolean
        'Tabella tipi response
        '------------------------
        '365 System type response
        Risposta = Risposta.ToUpper '214 The following are recognized commands:
        'CWD       CDUP      XCWD      XCUP      PWD       XPWD      QUIT
        'REIN      USER      PORT      PASV      TYPE      STRU      MODE
        'RETR      STOR      STOU      APPE      ALLO      REST      RNFR
        'RNTO      ABOR      DELE      RMD       XRMD      MKD       XMKD
        'LIST      NLST      SITE      SYST      STAT      HELP      NOOP
        'TERMINI_______________________
        'BSD-199306
        'BSD-199103
        'BSD-44
        'OSF/1
        'UNIX
        'CLIX
        'ULTRIX
        'WINDOWS_NT
        'NCSA
        'WebSTAR
        'qvt
        'MVS
        'SYSTEM STATUS

        If Risposta.IndexOf("bsd-199306".ToUpper) > -1 Then
            '(bsd-199306)
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd199306
        ElseIf Risposta.IndexOf("bsd-199103".ToUpper) > -1 Then
            '(bsd-199103)
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd199103
        ElseIf Risposta.IndexOf("bsd-44".ToUpper) > -1 Then
            '(bsd-44)
            m_CurrentSystem = SystemTypeFtp.FTP_UnixBsd44
        ElseIf Risposta.IndexOf("osf/1".ToUpper) > -1 Then
            ' The branches are tested top to bottom and the first substring match wins. That is
            ' why the specific BSD and OSF/1 names come before the generic UNIX test.
            m_CurrentSystem = SystemTypeFtp.FTP_UnixOSF1
            '(unix)
        ElseIf Risposta.IndexOf("unix".ToUpper) > -1 Then
            ' Any reply containing UNIX anywhere lands here, e.g. 215 UNIX Type: L8.
            m_CurrentSystem = SystemTypeFtp.FTP_Unix
        ElseIf Risposta.IndexOf("clix".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Clix
        ElseIf Risposta.IndexOf("ultrix".ToUpper) > -1 Then
            ' ULTRIX is given the plain FTP_Unix type.
            m_CurrentSystem = SystemTypeFtp.FTP_Unix
            '(WINDOWS_NT)
        ElseIf Risposta.IndexOf("windows_nt".ToUpper) > -1 Then
            ' With this type, SetFilesItems adds no entries, so FTP_List returns an empty list for
            ' such servers.
            m_CurrentSystem = SystemTypeFtp.FTP_WindowsNT
            '(MVS) Devono ancora implementare il formato directory.
        ElseIf Risposta.IndexOf("mvs".ToUpper) > -1 Then
            'Risponde con(IBM MVS SYSTEM TYPE: OS/390)
            m_CurrentSystem = SystemTypeFtp.FTP_Ibm_Mvs
        ElseIf Risposta.IndexOf("qvt".ToUpper) > -1 Then
            m_CurrentSystem = SystemTypeFtp.FTP_Qvt
        ElseIf Risposta.IndexOf("ncsa".ToUpper) > -1 Then
            'NCSA_Version_1.
            m_CurrentSystem = SystemTypeFtp.FTP_Ncsa
        ElseIf Risposta.IndexOf("chamaleon".ToUpper) > -1 Then
            'Il formato è praticamente quello della UNIX_BSD
            m_CurrentSystem = SystemTypeFtp.FTP_Chamaleon
        ElseIf Risposta.IndexOf("vms".ToUpper) > -1 Then
            'Protocollo DEC VAX-VMS, VMS TCP/IP and UCX TCP/IP(Vms)
            'Il formato è praticamente quello della UNIX_BSD
            m_CurrentSystem = SystemTypeFtp.FTP_Vms_Ucx
        Else
            'Altro Sistema
            m_CurrentSystem = SystemTypeFtp.FTP_Unknown
        End If
        System.Threading.Thread.Sleep(50)

        ' The result is always False; the detected type is available only through m_CurrentSystem.
        Return False
    End Function

    'If response to site dirstyle in 200, but the listing really is MS style, you are using DOSLIKE FTP, with UNIX messages
    Private Function IsDosDirOn(ByVal sStr As String) As Boolean
        Return sStr.Equals("MSDOS-LIKE DIRECTORY OUTPUT IS ON")
    End Function

#End Region


#Region "Gestione File"
    ''' <summary>
    ''' ListaFile must not be Nothing. Entries are appended, never cleared, so reusing a list
    ''' without Clear gives duplicates. A PASV reply other than 227 or a failed data connection
    ''' returns False before anything is added.
    ''' </summary>
    Public Function FTP_List(ByVal ListaFile As FTPListaFile) As Boolean

        Dim sTutti_i_file() As String
        Corretto = True

        If ListaFile Is Nothing Then Return False

        Risposta = FtpCommand.DoCommand("TYPE A")
        If FtpTransferCmd.GetCode(Risposta) <> "200" Then Corretto = False
        Risposta = FtpCommand.DoCommand("PASV")

        'Prendo e uso le info sulla porta dati da utilizzare
        If FtpTransferCmd.GetCode(Risposta) <> "227" Then Return False
        ' PrendiPorta returns 0 when the 227 text cannot be parsed.
        IpPortaDati = PrendiPorta(Risposta)

        If FtpData.Connect(AddressInUse, IpPortaDati) = False Then Return False

        Risposta = FtpCommand.DoCommand("LIST")
        'Devo anche controllare che arrivi una risposta di tipo 150 o prossima
        If ResponceControls(Risposta, "125,150") = False Then Corretto = False

        'Passo a prendere la risposta dal canale dati
        sTutti_i_file = FtpData.GetList()

        'Aspetto terminazione della trasmissione ed pulisco il canale di comando
        Risposta = FtpCommand.DoCommand("")
        If ResponceControls(Risposta, "226,250") = False Then Corretto = False
        ' The empty command above reads the transfer-complete reply so it is not taken as the
        ' answer to the next command; another code means the listing was cut short. A listing
        ' line that fails to parse throws out of FTP_List, and entries added before it stay in
        ' ListaFile.
        SetFilesItems(sTutti_i_file, ListaFile)
        Return Corretto

    End Function


    'Controllo di corrispondenza delle risposte attese a quelle ricevute dal server....
    Private Function ResponceControls(ByVal Risposta As String, ByVal RisposteConsentite As String) As Boolean
        Dim sRisconsent() As String
        Dim sRisposta As String
        Dim iCount As Integer

        ' Allowed codes are comma-separated, and spaces around each are ignored. For example,
        ' "125,150" accepts a reply whose code is 150.
        sRisconsent = RisposteConsentite.Split(",".ToCharArray)
        sRisposta = FtpTransferCmd.GetCode(Risposta)

        iCount = 0
        While iCount <= sRisconsent.Length - 1
            If sRisposta = sRisconsent(iCount).Trim Then Return True
            iCount = iCount + 1
        End While

        Return False
    End Function

    ''' <summary>
    ''' This reads Unix-style long listing lines from right to left. Example: "-rw-r--r--   1 ftp
    ''' ftp  1024 Mar  5 14:30 report.txt" gives Name report.txt, Time 14:30, Day 5, Month Mar,
    ''' Lenght 1024, Group ftp, Owner ftp and Attrib rw-r--r--. Lines of 35 characters or fewer,
    ''' such as "total 12", are skipped.
    ''' </summary>
    Private Function SetFilesItems(ByVal sTuttiIfile() As String, ByVal ListaFile As FTPListaFile) As Boolean
        Dim iCount As Integer
        Dim sReturn As String
        Dim sTmpStr As String
        Dim sDelimeters As Char() = {Chr(10), Chr(0), " "c}
        Dim ftpFile As FTPFile
        Dim sDate As String
        Dim sTime As String
        Dim dtFILEdata As Date

        iCount = 0

        Do Until iCount > sTuttiIfile.Length - 1
            sReturn = sTuttiIfile(iCount)
            sReturn = sReturn.TrimEnd(sDelimeters)    'tolgo il nl

            If sReturn.Length > 35 AndAlso m_CurrentSystem <> SystemTypeFtp.FTP_WindowsNT Then
                'Stringa corretta
                ftpFile = New FTPFile

                ' The first character is the entry type, e.g. 'd' for a directory, 'l' for a link
                ' and '-' for a file. It is compared case-insensitively through UCase.
                ftpFile.IsADir = Convert.ToChar(sReturn.Substring(0, 1))

                'Controllo che il file non sia un link simbolico
                If UCase(ftpFile.IsADir) <> "L"c Then

                    ftpFile.Attrib = sReturn.Substring(1, 9).Trim

                    sTmpStr = sReturn.TrimEnd(Chr(10)).TrimEnd(Chr(13)).TrimEnd.TrimStart
                    ' The name is all that follows the eighth field, so it may hold spaces; a line
                    ' with fewer fields is cut at the last space.
                    Dim iNome As Integer = Text.RegularExpressions.Regex.Match(sReturn, "^(\S+\s+){8}").Length - 1
                    If iNome < 0 Then iNome = sReturn.LastIndexOf(" ")
                    sTmpStr = sReturn.Substring(iNome)
                    sReturn = sReturn.Remove(iNome, sReturn.Length - iNome)

                    ftpFile.Name = sTmpStr.TrimStart.TrimEnd

                    sReturn = sReturn.TrimEnd
                    If UCase(ftpFile.IsADir) <> "D"c Then
                        ' Right takes the last four characters, so "report.txt" → ".txt", while
                        ' "a.gz" → "a.gz" and names shorter than four characters come back whole.
                        ftpFile.Extension = Right(ftpFile.Name, 4)
                    Else
                        ftpFile.Extension = ""
                    End If
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    sTime = sTmpStr.TrimStart
                    sReturn = sReturn.TrimEnd
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    ftpFile.Day = sTmpStr.TrimStart

                    sReturn = sReturn.TrimEnd
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    ftpFile.Month = sTmpStr.TrimStart

                    sReturn = sReturn.TrimEnd
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    ' The size column must be numeric, otherwise Convert.ToInt64 throws.
                    ftpFile.Lenght = Convert.ToInt64(sTmpStr.TrimStart)

                    sReturn = sReturn.TrimEnd
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    ftpFile.Group = sTmpStr.TrimStart

                    sReturn = sReturn.TrimEnd
                    sTmpStr = sReturn.Substring(sReturn.LastIndexOf(" "))
                    sReturn = sReturn.Remove(sReturn.LastIndexOf(" "), sReturn.Length - sReturn.LastIndexOf(" "))
                    ftpFile.Owner = sTmpStr.TrimStart
                    sReturn = sReturn.TrimEnd

                    ' Recent entries show a time instead of a year. In that case the current year
                    ' is assumed, less one for a month after this one (Dec listed in January);
                    ' otherwise the token is the year and Time becomes "XX:XX".
                    If sTime.LastIndexOf(":") > -1 Then
                        ftpFile.Year = (System.DateTime.Now.Year - If("JanFebMarAprMayJunJulAugSepOctNovDec".IndexOf(ftpFile.Month) \ 3 + 1 > System.DateTime.Now.Month, 1, 0)).ToString
                        ftpFile.Time = sTime
                    Else
                        ftpFile.Year = sTime
                        ftpFile.Time = "XX:XX"
                    End If
                    sDate = ftpFile.Day & "/" & ftpFile.Month & "/" & ftpFile.Year
                    ' The English month names are parsed with the invariant culture, and a failure
                    ' throws out of the listing.
                    dtFILEdata = Convert.ToDateTime(sDate, Globalization.CultureInfo.InvariantCulture)

                    ListaFile.Add(ftpFile)
                End If
            End If
            iCount = iCount + 1
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Metodo per la ricezione da canale remoto di un file.
    ''' </summary>
    ''' <param name="theDir">Directory di ricerca file</param>
    ''' <param name="theName">Nome del file da scaricare</param>
    ''' <param name="PathDestinaz">Path locale in cui salvare il file scaricato</param>
    ''' <param name="Progress">Barra di progessione del download (se desiderata)</param>
    ''' <param name="FileLenght">Dimensione del file per il calcolo della progress-bar</param>
    ''' <returns>True se l'operazione va a buon fine.</returns>
    ''' <remarks></remarks>
    Public Function FTP_GetFile _
    (ByVal theDir As String, ByVal theName As String, ByVal PathDestinaz As String _
    , ByRef Progress As ProgressBar, ByVal FileLenght As Integer) As Boolean

        Dim SenzBar As Boolean
        Corretto = True

        ' The bar is used only when one is supplied and FileLenght is above zero. Its Maximum is
        ' the byte count.
        If Progress Is Nothing OrElse FileLenght <= 0 Then SenzBar = True

        'Descrizione del processo via progressbar
        If SenzBar = False Then
            Progress.Minimum = 0
            Progress.Maximum = FileLenght
            Progress.Value = 0
            Progress.Refresh()
        End If

        'Selezione della directory remota
        Corretto = FTP_Cwd(theDir)

        'Setto tipo di trasferimento
        Risposta = FtpCommand.DoCommand("TYPE I")
        If FtpTransferCmd.GetCode(Risposta) <> "200" Then Corretto = False

        Risposta = FtpCommand.DoCommand("PASV")
        'Prendo info sulla porta dati
        If FtpTransferCmd.GetCode(Risposta) <> "227" Then Corretto = False
        IpPortaDati = PrendiPorta(Risposta)

        'Avvio connesione dati per Get
        If FtpData.Connect(AddressInUse, IpPortaDati) = False Then Return False

        'Gestione della prassi sul canale del comando.
        Risposta = FtpCommand.DoCommand("RETR " & theName)

        'Risposte consentite in ricezione file..prima della fine file          
        If ResponceControls(Risposta, "125,150") = False Then Return False

        'Scrivo il contenuto del canale dati nel file locale
        If FtpData.GetFile(PathDestinaz, Progress, Not SenzBar) = False Then Corretto = False

        'Terminazione del processo di trasferimento e pulizia  del canale di comando
        Risposta = FtpCommand.DoCommand("")
        If ResponceControls(Risposta, "226,250") = False Then Corretto = False

        If SenzBar = False Then
            Progress.Value = 0
            Progress.Refresh()
        End If

        Return Corretto
    End Function

    ''' <summary>
    ''' Metodo per l'invio sul canale remoto di un file.
    ''' </summary>
    ''' <param name="theDir">Directory in cui inviare il file</param>
    ''' <param name="theName">Nome del file da inviare</param>
    ''' <param name="PathDestinaz">Path locale di salvataggio sul canale remoto</param>
    ''' <param name="Progress">Barra di progessione del download (se desiderata)</param>
    ''' <param name="FileLenght">Dimensione del file per il calcolo della progress-bar</param>
    ''' <returns>True se l'operazione va a buon fine.</returns>
    ''' <remarks></remarks>
    Public Function FTP_PutFile _
    (ByVal theDir As String, ByVal theName As String, ByVal PathDestinaz As String _
    , ByRef Progress As ProgressBar, ByVal FileLenght As Integer) As Boolean

        ' Only this method takes the lock, so other methods on the same instance can still
        ' interleave on the shared control channel. Progress is updated directly, so a bar must be
        ' passed from the thread that owns it.
        SyncLock Me
            Dim ConBar As Boolean = False
            Corretto = True

            If Not (Progress Is Nothing OrElse FileLenght <= 0) Then ConBar = True

            'Descrizione del processo via progressbar
            If ConBar = True Then
                Progress.Minimum = 0
                Progress.Maximum = FileLenght
                Progress.Value = 0
                Progress.Refresh()
            End If

            'Selezione della directory remota
            Corretto = FTP_Cwd(theDir)
            ' A failed CWD aborts before any data connection is opened. A TYPE failure below only
            ' clears Corretto.
            If Corretto = False Then Return False


            'Setto tipo di trasferimento
            Risposta = FtpCommand.DoCommand("TYPE I")
            If FtpTransferCmd.GetCode(Risposta) <> "200" Then Corretto = False

            Risposta = FtpCommand.DoCommand("PASV")
            'Prendo info sulla porta dati
            If FtpTransferCmd.GetCode(Risposta) <> "227" Then Return False
            IpPortaDati = PrendiPorta(Risposta)

            'Apro connesione dati per Put
            If FtpData.Connect(AddressInUse, IpPortaDati) = False Then Return False

            'Gestione della prassi sul canale del comando.
            Risposta = FtpCommand.DoCommand("STOR " & theName)

            'Risposte consentite in invio file..prima della fine file          
            If ResponceControls(Risposta, "125,150") = False Then Return False

            'Inserisco contenuto file in canale dati
            If FtpData.PutFile(PathDestinaz, Progress, ConBar) = False Then Corretto = False

            'Terminazione del processo di trasferimento e pulizia  del canale di comando
            Risposta = FtpCommand.DoCommand("")
            If ResponceControls(Risposta, "226,250") = False Then Corretto = False

            ' The bar is reset whether or not the transfer succeeded. This line is reached only
            ' when no early return happened.
            If ConBar = True Then
                Progress.Value = 0
                Progress.Refresh()
            End If

            Return Corretto
        End SyncLock
    End Function

    ''' <summary>
    ''' DELE is sent even if the CWD failed, but the result is then False.
    ''' </summary>
    Public Function FTP_DeleteFile(ByVal theDir As String, ByVal theName As String) As Boolean
        Corretto = True

        'Se occorre cambia dir remota
        Corretto = FTP_Cwd(theDir)

        'Cancella il file
        Risposta = FtpCommand.DoCommand("DELE " & theName)
        If FtpTransferCmd.GetCode(Risposta) <> "250" Then Corretto = False

        Return Corretto
    End Function

    ''' <summary>
    ''' Metodo per la rinonima di un file remoto.
    ''' </summary>
    ''' <param name="theDirOld">Directory del file da modificare</param>
    ''' <param name="theNameOld">Nome del file corrente</param>
    ''' <param name="theDirNew">Directory del file dopo la modifica</param>
    ''' <param name="theNameNew">Nuovo nome del file</param>
    ''' <returns>True se il metodo va a buon fine.</returns>
    ''' <remarks>
    ''' In genere directory remota del file prima della modifica e dopo la modifica
    ''' corrispondono, ma questo non è un dato reale. E' infatti possibile, con un 
    ''' ottimo motovo dello stesso server remoto, configurare l'ftp per accettare 
    ''' una modifica di directory remota (in tal modo un file CIAO, verra rinominato
    ''' (spostato) dalla directory .\ZIO al file .\PIPPO\PLUTO
    ''' </remarks>
    Public Function FTP_RenameFile(ByVal theDirOld As String, ByVal theNameOld As String, _
    ByVal theDirNew As String, ByVal theNameNew As String) As Boolean
        ' Directory and name are joined with no separator, so a directory must end in "/" when
        ' given, e.g. "in/" & "a.txt" → "in/a.txt". Both 350 and 450 count as acceptance of RNFR,
        ' RNTO is sent either way, and only 250 counts as success.
        Corretto = True

        'Selezione Nome in file
        Risposta = FtpCommand.DoCommand("RNFR " & theDirOld & theNameOld)
        'Attendo risposta alla selezione del nome del file.....
        If ResponceControls(Risposta, "450,350") = False Then Corretto = False
        'Battezzo....
        Risposta = FtpCommand.DoCommand("RNTO " & theDirNew & theNameNew)
        If FtpTransferCmd.GetCode(Risposta) <> "250" Then Corretto = False
        Return Corretto

    End Function

    ''' <summary>
    ''' This is an exact, case-sensitive comparison with the cached directory, so "/a" and "/a/"
    ''' differ and cause a CWD. The cache changes only on a 250 reply.
    ''' </summary>
    Public Function FTP_Cwd(ByVal theDir As String) As Boolean
        Corretto = True
        'Se occorre cambia dir remota
        If theDir.Equals(m_CurrentDirectory) = False Then
            Risposta = FtpCommand.DoCommand("CWD " & theDir)
            If FtpTransferCmd.GetCode(Risposta) <> "250" Then Corretto = False
            If Corretto = False Then Return False
            m_CurrentDirectory = theDir
        End If
        Return Corretto
    End Function

    ''' <summary>
    ''' 257 is the success code for MKD. MKD is sent even if the CWD failed.
    ''' </summary>
    Public Function FTP_MakeDirectory(ByVal theDirCurrentWork As String, ByVal theDir As String) As Boolean
        Corretto = True

        'Se occorre cambia dir remota
        Corretto = FTP_Cwd(theDirCurrentWork)

        Risposta = FTP_DoCommand("MKD " & theDir)
        If FtpTransferCmd.GetCode(Risposta) <> "257" Then Corretto = False
        Return Corretto
    End Function

    ''' <summary>
    ''' 250 is the success code for RMD. RMD is sent even if the CWD failed.
    ''' </summary>
    Public Function FTP_RemoveDirectory(ByVal theDirCurrentWork As String, ByVal theDir As String) As Boolean
        Corretto = True

        'Se occorre cambia dir remota
        Corretto = FTP_Cwd(theDirCurrentWork)

        Risposta = FTP_DoCommand("RMD " & theDir)
        If FtpTransferCmd.GetCode(Risposta) <> "250" Then Corretto = False
        Return Corretto
    End Function

    ''' <summary>
    ''' Metodo disponibile per la canccllazione di tutti i file contenuti
    ''' in una data directory remota
    ''' </summary>
    ''' <param name="theDir">Directory remota da ripulire, esempio "ARCHIVIO"</param>
    ''' <returns>True se l'operazione va a buon fine</returns>
    ''' <remarks>Ripulisce la directory indicata in "theDir" dai file in essa
    ''' contenuti, la metodologia di cancellazione non tiene conto delle eventuali 
    ''' sottodirectory. Quindi se il contenuto di "theDir" comprende sottodirectory
    ''' non verranno cancellate.</remarks>
    Public Function FTP_DeleteAllFilesInDir(ByVal theDir As String) As Boolean
        ' theDir matches the cached directory after the first CWD, so deleting each file sends no
        ' further CWD. Links were already dropped by the listing parser, so they are neither
        ' deleted nor counted, and one failed delete does not stop the loop.
        Dim ListFils As New FTPListaFile
        Dim Indice As Integer
        Dim ReturnValue As Boolean = False
        Corretto = True

        'Se occorre cambia dir remota
        Corretto = FTP_Cwd(theDir)
        If Corretto = False Then Return False

        'Cerco la lista dei file da cancellare
        Corretto = FTP_List(ListFils)
        If Corretto = False Then Return False

        'Cancello i file che non siano directory...lasciando le dir
        Indice = 0
        Do Until Indice > ListFils.Count - 1
            If UCase(ListFils(Indice).IsADir) <> "D"c Then
                ' Corretto is read before FTP_DeleteFile resets it, so an earlier failure stays.
                ReturnValue = Corretto And FTP_DeleteFile(theDir, ListFils(Indice).Name)
                If ReturnValue = False Then Corretto = False
            End If
            Indice += 1
        Loop

        Return Corretto

    End Function
#End Region

#Region "Conversione dati"
    ''' <summary>
    ''' In "227 Entering Passive Mode (192,168,1,10,195,80)" the port is 195*256+80 = 50000, and the
    ''' four host numbers are ignored. Missing parentheses or fewer than six fields give 0.
    ''' </summary>
    Private Function PrendiPorta(ByVal sData As String) As Integer
        Try
            m_dataport = 0
            'sData= (a1,a2,a3,a4,p1,p2)
            Dim iIndex As Integer = sData.IndexOf("(")
            Dim iIndex2 As Integer = sData.IndexOf(")")
            sData = sData.Substring(iIndex + 1, iIndex2 - (iIndex + 1))
            Dim args() As String = sData.Split(",".ToCharArray)
            m_dataport = Convert.ToInt32((Convert.ToDouble(args(4)) * 256) + (Convert.ToDouble(args(5))))
            Return m_dataport
        Catch
            Return m_dataport
        End Try
    End Function

    ''' <summary>
    ''' This returns the text between the first and last double quote, so a doubled inner quote
    ''' stays doubled, e.g. 257 "/a""b" → /a""b. A reply without such a pair gives Nothing.
    ''' </summary>
    Private Function PrendiDir(ByVal sData As String, ByVal Delimitatore As String) As String
        Dim iIndex As Integer = sData.IndexOf(Chr(34))
        Dim iIndex2 As Integer = sData.LastIndexOf(Chr(34))
        If iIndex2 <= iIndex Then Return Nothing
        sData = sData.Substring(iIndex + 1, iIndex2 - (iIndex + 1))
        Return sData
    End Function


#End Region


#End Region


End Class

#End Region
