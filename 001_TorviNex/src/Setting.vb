' Loads a host and a port from a file named Config when built, and Write stores a new pair in that
' file as two lines. module1 holds the one instance the program shares.
Imports System.Reflection
Public Class Setting

    Sub New()
        Read()
    End Sub

#Region "Inizialize File Setting"
    Function GetFilePath() As String
        Dim MyPath As String
        Dim i As Integer

        MyPath = Assembly.GetExecutingAssembly().GetName().CodeBase
        i = MyPath.LastIndexOf("\")
        ' If the CodeBase has no backslash, i is -1 and Left returns "", leaving the bare name
        ' Config, which resolves against the current directory.
        Return Left(MyPath, i + 1) & "Config"
    End Function

    ReadOnly Property FileExist() As Boolean
        Get
            Return System.IO.File.Exists(GetFilePath())
        End Get
    End Property
#End Region

    Sub Read()
        Dim MyStreamReader As System.IO.StreamReader
        Dim TempHost As String = ""
        Dim TempPort As String = ""

        If FileExist Then
            MyStreamReader = System.IO.File.OpenText(GetFilePath())

            ' Lines are read in pairs and appended, so a four-line file "h", "21", "x", "2" gives
            ' host "hx" and port 212.
            While MyStreamReader.Peek() >= 0
                TempHost &= MyStreamReader.ReadLine()
                TempPort &= MyStreamReader.ReadLine()
            End While
            MyStreamReader.Close()

            Ip = Trim(TempHost)
            ' An empty or non-numeric port makes CInt throw. With no file, Ip stays Nothing and
            ' Porta stays 0.
            Porta = CInt(Trim(TempPort))
        End If

    End Sub

    Public Sub Write(ByVal HostIp As String, ByVal Porta As String)
        Dim File As String = GetFilePath()
        Dim MyStreamWriter As System.IO.StreamWriter

        MyStreamWriter = System.IO.File.CreateText(File)
        MyStreamWriter.WriteLine(HostIp)
        ' Val keeps the leading number, so "21abc" is written as 21 and "" as 0.
        MyStreamWriter.WriteLine(Val(Porta))
        MyStreamWriter.Close()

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
