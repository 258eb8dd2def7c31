' Holds one directory listing entry as plain values that callers fill in field by field, and
' nothing here parses or checks them. CMySort reads these properties to order an FTPListaFile.
' Option Strict means each setter accepts only its declared type.
Option Strict On
Public Class FTPFile

    ''' <summary>
    ''' A single character, compared by its code when sorting on DirAsc or DirDesc.
    ''' </summary>
    Dim m_IsADir As Char
    Dim m_Attrib As String
    Dim m_Block As String
    Dim m_Owner As String
    Dim m_Group As String
    ''' <summary>
    ''' Exposed through the property spelled Lenght, and held as a Long, so sizes above
    ''' Integer.MaxValue fit.
    ''' </summary>
    Dim m_Length As Long
    ''' <summary>
    ''' Month, Day, Year and Time stay text, so sorts on them are textual: a Year of "98" sorts
    ''' after "100".
    ''' </summary>
    Dim m_Month As String
    Dim m_Day As String
    Dim m_Year As String
    Dim m_Time As String
    Dim m_Name As String
    ''' <summary>
    ''' Kept apart from Name, so setting Name does not update it.
    ''' </summary>
    Dim m_Extension As String
    ''' <summary>
    ''' Stays at DateTime.MinValue until set, so unset entries sort first under FileDateAsc.
    ''' </summary>
    Dim m_FileDate As DateTime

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

    Public Property Year() As String
        Get
            Return m_Year
        End Get
        Set(ByVal Value As String)
            m_Year = Value
        End Set
    End Property

    Public Property Time() As String
        Get
            Return m_Time
        End Get
        Set(ByVal Value As String)
            m_Time = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter's Date and the getter's DateTime are the same type, so no conversion happens.
    ''' </summary>
    Public Property FileDate() As DateTime
        Get
            Return m_FileDate
        End Get
        Set(ByVal Value As Date)
            m_FileDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Strings start as Nothing, and CMySort calls CompareTo on Name, so Name must be set before
    ''' any sort by name or that sort throws.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

End Class
