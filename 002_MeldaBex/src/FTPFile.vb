' Holds one line of a Unix-style directory listing, mostly as strings, with no logic beyond get
' and set. CustomFtp's listing parser creates one per line and adds it to an FTPListaFile, and
' CMySort orders such lists by FileDate.
#Region "FTPFile"

Public Class FTPFile
    'EVENTUALE NOME FLAG USER VS SERVER
    Private m_IsADir As Char
    Private m_Attrib As String
    Private m_Block As String
    Private m_Owner As String
    Private m_Group As String
    Private m_Length As Long
    Private m_Month As String
    Private m_Day As String
    Private m_Year As String
    Private m_Time As String
    Private m_Name As String
    Private m_Extension As String
    Private m_FileDate As Date

    ''' <summary>
    ''' Holds the first character of the listing line, such as 'd' for a directory or '-' for a
    ''' file, not a Boolean. Callers compare it case-insensitively with "D" and "L".
    ''' </summary>
    Public Property IsADir() As Char
        Get
            Return m_IsADir
        End Get
        Set(ByVal Value As Char)
            m_IsADir = Value
        End Set
    End Property

    Public Property Attrib() As String
        Get
            Return m_Attrib
        End Get
        Set(ByVal Value As String)
            m_Attrib = Value
        End Set
    End Property

    ''' <summary>
    ''' For files the parser stores the last four characters of Name, so "report.txt" gives ".txt"
    ''' and "a.c" gives "a.c". Directories get an empty string.
    ''' </summary>
    Public Property Extension() As String
        Get
            Return m_Extension
        End Get
        Set(ByVal Value As String)
            m_Extension = Value
        End Set
    End Property

    Public Property Block() As String
        Get
            Return m_Block
        End Get
        Set(ByVal Value As String)
            m_Block = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return m_Owner
        End Get
        Set(ByVal Value As String)
            m_Owner = Value
        End Set
    End Property

    Public Property Group() As String
        Get
            Return m_Group
        End Get
        Set(ByVal Value As String)
            m_Group = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_Length. The parser fills it from the size column with Convert.ToInt64, so a
    ''' non-numeric column throws before the entry is added.
    ''' </summary>
    Public Property Lenght() As Long
        Get
            Return m_Length
        End Get
        Set(ByVal Value As Long)
            m_Length = Value
        End Set
    End Property

    Public Property Month() As String
        Get
            Return m_Month
        End Get
        Set(ByVal Value As String)
            m_Month = Value
        End Set
    End Property

    Public Property Day() As String
        Get
            Return m_Day
        End Get
        Set(ByVal Value As String)
            m_Day = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds either the listing's year column or, when the listing shows a time, the current year
    ''' less one for a month later than now.
    ''' </summary>
    Public Property Year() As String
        Get
            Return m_Year
        End Get
        Set(ByVal Value As String)
            m_Year = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the listing's hh:mm, or "XX:XX" when the listing gave a year instead of a time.
    ''' </summary>
    Public Property Time() As String
        Get
            Return m_Time
        End Get
        Set(ByVal Value As String)
            m_Time = Value
        End Set
    End Property

    Public Property FileDate() As Date
        Get
            Return m_FileDate
        End Get
        Set(ByVal Value As Date)
            m_FileDate = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
End Class

#End Region
