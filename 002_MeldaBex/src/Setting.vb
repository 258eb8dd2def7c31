' Keeps a host IP and port in a text file named Config beside the executing assembly. The file is
' read once on construction and rewritten by Write, with the IP on one line and the port on the
' next. Read appends every odd line to the IP and every even line to the port, so a file of more
' than two lines merges values.
Imports System.IO

Public Class Setting

    Public Sub New()
        Read()
    End Sub

    ''' <summary>
    ''' Cuts the assembly CodeBase after its last backslash and appends "Config". With no backslash,
    ''' nPos is -1 and the result is just "Config".
    ''' </summary>
    Public Function GetFilePath() As String
        Dim thisAssemblyCodeBase As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        Dim nPos As Integer

        nPos = thisAssemblyCodeBase.LastIndexOf("\")
        Return thisAssemblyCodeBase.Substring(0, nPos + 1) & "Config"
    End Function


    Public ReadOnly Property FileExist() As Boolean
        Get
            Return File.Exists(Me.GetFilePath)
        End Get
    End Property

    Public Sub Read()
        Dim hIp As String = ""
        Dim hPort As String = ""
        Dim SbReader As StreamReader

        If FileExist = False Then Exit Sub

        SbReader = File.OpenText(GetFilePath)

        ' Each pass reads two lines. With an odd line count the last ReadLine returns Nothing,
        ' which &= adds as an empty string.
        Do While (SbReader.Peek >= 0)
            hIp &= SbReader.ReadLine
            hPort &= SbReader.ReadLine
        Loop

        SbReader.Close()

        'Casting dati letti
        Me.Ip = hIp.Trim
        ' Convert.ToInt32 throws on an empty or non-numeric port text, so a one-line file makes
        ' the constructor fail.
        Me.Porta = Convert.ToInt32(hPort.Trim)
    End Sub

    Public Sub Write(ByVal HostIp As String, ByVal Porta As String)
        Dim FileName As String = Me.GetFilePath
        Dim SbWrite As StreamWriter
        SbWrite = File.CreateText(FileName)

        SbWrite.WriteLine(HostIp)
        ' Val keeps only the leading number, so "21abc" is written as 21 and text with no leading
        ' digits as 0.
        SbWrite.WriteLine(Val(Porta))
        SbWrite.Close()
    End Sub

    Private sIP As String
    Public Property Ip() As String
        Get
            Return sIP
        End Get
        Set(ByVal Value As String)
            sIP = Value
        End Set
    End Property


    Private PortaLocale As Integer
    Public Property Porta() As Integer
        Get
            Return PortaLocale
        End Get
        Set(ByVal Value As Integer)
            PortaLocale = Value
        End Set
    End Property


    Public Function Format(ByVal FirstByte As String, ByVal SecondByte As String, ByVal ThirdByte As String, ByVal LatestByte As String) As String

        Return String.Format("{0}.{1}.{2}.{3}", FirstByte, SecondByte, ThirdByte, LatestByte)

    End Function

    Public Function Format(ByVal [sByte] As String) As String

        Return [sByte]

    End Function

End Class
