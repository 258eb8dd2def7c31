' Appends level-filtered, timestamped lines to a log file, opening and closing the file on each
' WriteLog call, so no handle stays open between calls. The constructors set the path, level and
' size limit; unless given, these are level Noise and 100 KB. After each write the file size is
' checked. A file past the limit is renamed to a single .old backup, replacing any earlier one, so
' the next write starts a new file.
Imports System
Imports System.IO

Public Class ZLog
    ''' <summary>
    ''' Limit in bytes, not KB: the setter multiplies by 1000.
    ''' </summary>
    Private DimensioneMax As Integer
    Private FilePath As String
    Private MyLogNumber As String
    Private Livello As Level = Level.Noise
    Private m_Creatore As String = ""
    Private m_ModuleName As String = ""
    Public Sub New(ByVal ModuleName As String)
        Path = "\Pelvator\ZLog.Log"
        SetLevel = Level.Noise
        SetMaxLogDimensionKB = 100
        Me.ModuleName = ModuleName
    End Sub
    Public Sub New(ByVal ModuleName As String, ByVal Path As String)

        Me.Path = Path
        SetLevel = Level.Noise
        SetMaxLogDimensionKB = 100
        Me.ModuleName = ModuleName
    End Sub
    Public Sub New(ByVal Level As Level, ByVal ModuleName As String)
        Path = "\PelvaTor\ZLog.Log"
        SetLevel = Level
        SetMaxLogDimensionKB = 100
        Me.ModuleName = ModuleName
    End Sub
    Public Sub New(ByVal MaxLogDimensionKB As Integer, ByVal ModuleName As String)
        Path = "\PelvaTor\ZLog.Log"
        SetLevel = Level.Noise
        SetMaxLogDimensionKB = MaxLogDimensionKB
        Me.ModuleName = ModuleName
    End Sub
    Public Sub New(ByVal Level As Level, ByVal MaxLogDimensionKB As Integer, ByVal ModuleName As String)
        Path = "\PelvaTor\ZLog.Log"
        SetLevel = Level
        SetMaxLogDimensionKB = MaxLogDimensionKB
        Me.ModuleName = ModuleName
    End Sub

    Public Property ModuleName() As String
        Get
            Return m_ModuleName
        End Get
        Set(ByVal Value As String)
            m_ModuleName = Value
        End Set
    End Property


    Public Property SetLevel() As Level
        Get
            Return Livello
        End Get

        Set(ByVal Value As Level)
            Livello = Value
        End Set
    End Property


    ''' <summary>
    ''' Reading this back gives bytes: setting 100 then reading returns 100000.
    ''' </summary>
    Public Property SetMaxLogDimensionKB() As Integer
        Get
            Return DimensioneMax
        End Get

        Set(ByVal Value As Integer)
            DimensioneMax = Value * 1000
        End Set
    End Property

    Public Property Path() As String
        Get
            Return FilePath
        End Get
        Set(ByVal Value As String)
            FilePath = Value
        End Set
    End Property

    Public Sub WriteLog(ByVal Position As String, ByVal MessaggioDaScrivere As String, ByVal TipoLivello As Level, ByVal Creatore As String)
        Dim outputStream As StreamWriter

        Try
            ' The file is opened, or created, even when the level check below drops the message.
            If File.Exists(Path) Then
                outputStream = New StreamWriter(File.Open(FilePath, FileMode.Append))
            Else
                outputStream = New StreamWriter(File.Open(FilePath, FileMode.Create))
            End If
        Catch
            MsgBox("There isn't Log File or Is Occurred an Unexpected Mistake; PATH:" & FilePath, MsgBoxStyle.Critical, "ERROR")
            Exit Sub
        End Try

        ' A message is written only when the configured level compares greater than or equal to
        ' the message's level.
        If Livello >= TipoLivello Then
            ' Fields are split by Chr(254). The date field comes from Today, so its time part is
            ' zero; the time of day is the separate HH.mm.ss field. Only CR LF pairs in the
            ' message become a space; a lone CR or LF stays.
            outputStream.WriteLine("[" & ModuleName & "]" & Chr(254) & "[" & Creatore & "]" & Chr(254) & "[" & System.DateTime.Today.ToString() & "]" & Chr(254) & "[" & System.DateTime.Now.ToString("HH.mm.ss") & "]" & Chr(254) & "[" & Position & "]" & Chr(254) & MessaggioDaScrivere.Replace(Chr(13) & Chr(10), " "))
        End If

        outputStream.Close()

        Dim FI As New FileInfo(Path)
        ' Example: with the default 100000-byte limit, a LogFTP.log of 100050 bytes is moved to
        ' LogFTP.old in the same folder.
        If FI.Length > DimensioneMax Then
            If File.Exists(GetSubString(FilePath) & ".old") Then File.Delete(GetSubString(FilePath) & ".old")
            File.Move(FilePath, GetSubString(FilePath) & ".old")
        End If

    End Sub
    ''' <summary>
    ''' Cuts the extension of the file name. A file name with no dot comes back whole.
    ''' </summary>
    Private Function GetSubString(ByVal Path As String) As String
        'Recuperare il percorso del file senza estensione.
        Return System.IO.Path.ChangeExtension(Path, Nothing)
    End Function
    ''' <summary>
    ''' Does nothing when the file is missing.
    ''' </summary>
    Public Sub DeleteFileLog()
        If File.Exists(FilePath) Then File.Delete(FilePath)
    End Sub

    Public Function Read() As String
        If File.Exists(FilePath) = True Then
            Dim st As New StreamReader(FilePath)
            Dim Letto As String
            ' Returns the whole file with NUL characters trimmed from both ends. A missing file
            ' gives an empty string.
            Letto = st.ReadToEnd().Trim(Chr(0))
            st.Close()
            Return Letto
        Else
            Return ""
        End If
    End Function
End Class
