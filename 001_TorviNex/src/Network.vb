''' <summary>
''' Defines LF alone as the line terminator and converts between bytes and text as ASCII, where
''' bytes above 127 decode as '?'.
''' </summary>
Public Class Network

    Public Shared ReadOnly Property Terminator() As String
        Get
            Return Chr(10)
        End Get
    End Property

    Public Shared ReadOnly Property TerminatorBytes() As Byte()
        Get
            ' Builds a new one-byte array on every call.
            Return System.Text.Encoding.ASCII.GetBytes(Terminator)
        End Get
    End Property

    Public Shared Function CheckForTerminator(ByVal data() As Byte) As Boolean
        ' True only when the last byte is LF, and Nothing or an empty array gives False.
        If data Is Nothing OrElse data.Length < Terminator.Length Then
            Return False
        Else
            Dim strDataEnd As String = System.Text.Encoding.ASCII.GetString(data, data.Length - Terminator.Length, Terminator.Length)
            Return Terminator.Equals(strDataEnd)
        End If
    End Function

    Public Shared Function GetString(ByVal Data() As Byte) As String
        Return System.Text.Encoding.ASCII.GetString(Data, 0, Data.Length)
    End Function

    Public Shared Function GetBytes(ByVal Data As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(Data)
    End Function

End Class
