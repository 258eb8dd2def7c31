' Static helpers that split FTP reply text and tidy received bytes and strings. FtpCommand uses
' PulisciStringa, ResizeBuffer and ClearNonValidValue while reading and logging replies.
Imports System
Imports System.Net.Sockets

Public Class FtpTransferCmd
    ''' <summary>
    ''' Returns the three-digit reply code. A string shorter than three characters makes Substring
    ''' throw.
    ''' </summary>
    Public Shared Function GetCode(ByVal Code As String) As String
        Return Code.Substring(0, 3)
    End Function
    Public Shared Function GetData(ByVal Str As String) As String
        Dim i As Integer
        ' With no space IndexOf gives -1, so Substring(0) returns the whole string. "230 Logged
        ' in" gives "Logged in".
        i = Str.IndexOf(" ")
        Return Str.Substring(i + 1)
    End Function


    ''' <summary>
    ''' The result keeps the leading space. With no space, the whole string is returned.
    ''' </summary>
    Public Shared Function GetCommand(ByVal code As String) As String
        Dim i As Integer
        i = code.IndexOf(" ")
        If i = -1 Then Return code
        Return (code.Substring(i))
    End Function
    Public Shared Function GetCommand(ByVal code() As Byte) As String
        Return GetCommand(Network.GetString(code))

    End Function
    Public Shared Function Concat(ByVal Comando As String, ByVal Dati As String) As String
        Return Comando & " " & Dati
    End Function

    ''' <summary>
    ''' Each LF and CR becomes a space, so the length stays the same: "226 OK" plus CR LF becomes
    ''' "226 OK" plus two spaces.
    ''' </summary>
    Public Shared Function PulisciStringa(ByVal Str As String) As String
        Str = Str.Replace(Chr(10), " ")
        Return Str.Replace(Chr(13), " ")

    End Function
    Public Shared Function ResizeBuffer(ByVal Data() As Byte) As Byte()
        Dim TerminatorPosition As Integer = Array.IndexOf(Data, CByte(Asc(Network.Terminator)), 0, Data.Length)
        ' Keeps bytes up to and including the first terminator. With none, the position is -1 and
        ' the result is empty.
        ReDim Preserve Data(TerminatorPosition)
        Return Data
    End Function
    Public Shared Function ResizeBuffer(ByVal Data() As Byte, ByVal Index As Integer) As Byte()
        ' Keeps Index + 1 elements. Given a byte count, the result is one byte longer than the
        ' data read.
        ReDim Preserve Data(Index)
        Return Data
    End Function

    ''' <summary>
    ''' Unlike PulisciStringa, this also blanks NUL bytes and turns Nothing into "Error", so log
    ''' lines always carry text.
    ''' </summary>
    Public Shared Function ClearNonValidValue(ByVal Str As String) As String
        If Str Is Nothing Then
            Return "Error"

        End If
        Str = Str.Replace(Chr(10), " ")
        Str = Str.Replace(Chr(13), " ")
        Str = Str.Replace(Chr(0), " ")
        Return Str
    End Function
End Class
