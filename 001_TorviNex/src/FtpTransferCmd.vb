''' <summary>
''' Shared helpers that split reply text into a code and the rest, flatten line breaks, and trim
''' received byte buffers.
''' </summary>
Public Class FtpTransferCmd

    Public Shared Function GetCode(ByVal Code As String) As String
        ' Takes the three-digit reply code, and strings shorter than three characters throw.
        Return Code.Substring(0, 3)
    End Function

    Public Shared Function GetData(ByVal Str As String) As String
        Dim i As Integer = Str.IndexOf(" ")
        ' With no space, IndexOf gives -1, so Substring(0) returns the whole string.
        GetData = Str.Substring(i + 1)
    End Function

    ''' <summary>
    ''' Unlike GetData, the result keeps the leading space: "220 Ready" gives " Ready". With no space
    ''' the whole string comes back, as from GetData.
    ''' </summary>
    Public Shared Function GetCommand(ByVal code As String) As String
        Dim i As Integer = code.IndexOf(" ")
        If i = -1 Then Return code
        Return code.Substring(i)
    End Function

    Public Shared Function GetCommand(ByVal code() As Byte) As String
        Return GetCommand(Network.GetString(code))
    End Function

    Public Shared Function Concat(ByVal Comando As String, ByVal Dati As String) As String
        Return Comando & " " & Dati
    End Function

    Public Shared Function PulisciStringa(ByVal Str As String) As String
        ' "220 Ok" followed by CR LF becomes "220 Ok" plus two spaces, so the length is kept.
        Str = Str.Replace(Chr(10), " ")
        Str = Str.Replace(Chr(13), " ")
        Return Str
    End Function

    Public Shared Function ResizeBuffer(ByVal Data() As Byte) As Byte()
        Dim intIndex As Integer = Array.IndexOf(Data, _
            CType(Asc(Network.Terminator), Byte), _
            0, Data.Length)
        ' Keeps indexes 0 through the LF, so the terminator stays in the result. With no LF the
        ' index is -1 and an empty array comes back.
        ReDim Preserve Data(intIndex)
        Return Data
    End Function

    Public Shared Function ResizeBuffer(ByVal Data() As Byte, ByVal Index As Integer) As Byte()
        ' Keeps Index + 1 bytes, so passing a count of 5 yields 6 bytes.
        ReDim Preserve Data(Index)
        Return Data
    End Function

    Public Shared Function ClearNonValidValue(ByVal Str As String) As String
        If IsNothing(Str) Then
            Return "Error"
        Else
            Str = Str.Replace(Chr(10), " ")
            Str = Str.Replace(Chr(13), " ")
            Str = Str.Replace(Chr(0), " ")
            Return Str
        End If
    End Function

End Class
