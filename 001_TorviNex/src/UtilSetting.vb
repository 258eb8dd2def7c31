' Returns the assembly CodeBase up to its last backslash, with that backslash left out, or "" when
' there is none.
Imports System.Reflection

Public Class UtilSetting

    Public Shared Function CurrentDirectory() As String
        Dim MyPath As String
        Dim i As Integer
        MyPath = Assembly.GetExecutingAssembly().GetName().CodeBase
        i = MyPath.LastIndexOf("\")
        If i = -1 Then
            Return ""
        Else
            Return MyPath.Substring(0, i)
        End If
    End Function

End Class
