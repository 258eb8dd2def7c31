' ASCII conversions and a single line-feed terminator. FtpCommand uses these to end each command
' it sends and to find where replies end.
Imports System
Imports System.Text

Public Class Network
    Public Shared ReadOnly Property Terminator() As String
        Get
            Return Chr(10) ' Default line feed
        End Get
    End Property
    Public Shared ReadOnly Property TerminatorBytes() As Byte()
        Get
            Return Encoding.ASCII.GetBytes(Terminator)
        End Get
    End Property
    ''' <summary>
    ''' True only when the last byte equals the terminator. Nothing or an empty array gives False.
    ''' </summary>
    Public Shared Function CheckForTerminator(ByVal data() As Byte) As Boolean
        If Not data Is Nothing Then
            If data.Length >= Terminator.Length Then
                Return (Terminator.Equals(Encoding.ASCII.GetString(data, data.Length - Terminator.Length, Terminator.Length)))
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' ASCII decoding turns any byte above 127 into "?".
    ''' </summary>
    Public Shared Function GetString(ByVal Data() As Byte) As String
        Return Encoding.ASCII.GetString(Data, 0, Data.Length)
    End Function

    Public Shared Function GetBytes(ByVal Data As String) As Byte()
        Return Encoding.ASCII.GetBytes(Data)
    End Function
End Class
