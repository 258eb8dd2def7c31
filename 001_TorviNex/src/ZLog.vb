' Appends one line per call to a log file, joining module, caller, date, time, position and
' message with Chr(254). A call is written only when the configured level is at or above the
' message's level. After each call the file size is checked, and once past the limit the file is
' renamed to .old, replacing any earlier one, so at most one older file is kept.
Option Explicit On 
Option Strict On

' Questa classe serve per scrivere in un file di log...

Public Class ZLog

    Private Livello As Level = Level.Noise
    Private DimensioneMax As Integer
    Private FilePath As String
    Private MyLogNumber As String
    Private m_Creatore As String = ""
    Private m_ModuleName As String = ""

    Public Sub New(ByVal ModuleName As String)
        ' A path that starts with a backslash is rooted at the current drive.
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
        Me.SetMaxLogDimensionKB = MaxLogDimensionKB
        Me.ModuleName = ModuleName
    End Sub

    Public Sub New(ByVal Level As Level, ByVal MaxLogDimensionKB As Integer, ByVal ModuleName As String)
        Path = "\PelvaTor\ZLog.Log"
        SetLevel = Level
        Me.SetMaxLogDimensionKB = MaxLogDimensionKB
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

    'In KB
    Public Property SetMaxLogDimensionKB() As Integer
        Get
            Return DimensioneMax
        End Get
        Set(ByVal Value As Integer)
            ' Stores bytes, and the getter returns them unconverted, so setting 100 reads back as
            ' 100000.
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

    ''' <summary>
    ''' Creatore defaults to "", which gives an empty [] field.
    ''' </summary>
    Public Sub WriteLog(ByVal Position As String, ByVal MessaggioDaScrivere As String, ByVal TipoLivello As Level, Optional ByVal Creatore As String = "")
        Dim MyFileObject As System.IO.FileInfo
        Dim FileSize As Integer
        Dim FileOut As System.IO.StreamWriter

        Try
            If System.IO.File.Exists(Path) Then
                ' The file is opened or created before the level test, so a filtered call still
                ' creates the file and runs the size check.
                FileOut = New System.IO.StreamWriter(System.IO.File.Open(FilePath, System.IO.FileMode.Append))
            Else
                FileOut = New System.IO.StreamWriter(System.IO.File.Open(FilePath, System.IO.FileMode.Create))
            End If
        Catch
            ' Any failure to open shows a dialog and drops the message instead of throwing.
            MsgBox("There isn't Log File or Is Occurred an Unexpected Mistake; PATH:" & FilePath, MsgBoxStyle.Critical, "ERROR")
            Exit Sub
        End Try


        If Livello >= TipoLivello Then
            ' Only CR LF pairs become spaces, so a lone LF stays and splits the entry across
            ' lines.
            FileOut.WriteLine("[" & ModuleName & "]" & Chr(254) & "[" & Creatore & "]" & Chr(254) & "[" & CStr(Date.Today) & "]" & Chr(254) & "[" & Date.Now.ToString("HH.mm.ss") & "]" & Chr(254) & "[" & Position & "]" & Chr(254) & MessaggioDaScrivere.Replace(Chr(13) & Chr(10), " "))
        End If
        FileOut.Close()

        MyFileObject = New System.IO.FileInfo(Path)
        FileSize = CInt(MyFileObject.Length) ' In bytes

        ' With the default limit of 100, a file that reaches 100001 bytes moves C:\logs\LogFTP.log
        ' to C:\logs\LogFTP.old, and the next call starts a new file.
        If FileSize > DimensioneMax Then
            If System.IO.File.Exists(GetSubString(FilePath) & ".old") Then
                System.IO.File.Delete(GetSubString(FilePath) & ".old")
            End If
            System.IO.File.Move(FilePath, GetSubString(FilePath) & ".old")
        End If
    End Sub

    ''' <summary>
    ''' "C:\logs\LogFTP.log" gives "C:\logs\LogFTP". A file name with no dot comes back whole.
    ''' </summary>
    Private Function GetSubString(ByVal Path As String) As String
        'Prende tutta la stringa escludendo l'ultima estensione
        GetSubString = System.IO.Path.ChangeExtension(Path, Nothing)
    End Function

    ''' <summary>
    ''' Removes the current file only, and leaves any .old copy in place.
    ''' </summary>
    Public Sub DeleteFileLog()
        If System.IO.File.Exists(FilePath) Then
            System.IO.File.Delete(FilePath)
        End If
    End Sub

    Public Function Read() As String
        If System.IO.File.Exists(FilePath) Then
            Dim MyStreamReader As System.IO.StreamReader = New System.IO.StreamReader(FilePath)
            Dim Temp As String
            ' NUL characters are trimmed from both ends only.
            Temp = MyStreamReader.ReadToEnd().Trim(ControlChars.NullChar)
            MyStreamReader.Close()
            Return Temp
        Else
            Return ""
        End If
    End Function

End Class
