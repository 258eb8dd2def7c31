' Gives the directory part of the executing assembly's CodeBase, cut at its last backslash, or an
' empty string when there is no backslash.
Imports System.Reflection

Public Class UtilSetting

    Public Shared Function CurrentDirectory() As String
        Dim thisAssemblyCodeBase As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
        Dim nPos As Integer

        nPos = thisAssemblyCodeBase.LastIndexOf("\")
        If nPos = -1 Then Return ""
        Return thisAssemblyCodeBase.Substring(0, nPos)
    End Function

End Class
