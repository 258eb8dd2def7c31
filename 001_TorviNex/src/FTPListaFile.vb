' Keeps FTPFile entries in an ArrayList, sorts them in place through CMySort, and derives a
' numbered file name from what the list holds. GetNameFromMaxExtention first re-sorts the list by
' NameDesc, which changes the order callers see afterwards.
Option Strict On
Public Class FTPListaFile

    Friend FileList As ArrayList = New ArrayList

    ''' <summary>
    ''' A bad index or a non-FTPFile entry reads as Nothing, but the setter has no such guard and
    ''' throws.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As FTPFile
        Get
            Try
                Return CType(FileList(Index), FTPFile)
            Catch
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As FTPFile)
            FileList(Index) = Value
        End Set
    End Property

    Sub Add(ByVal Value As FTPFile)
        FileList.Add(Value)
    End Sub

    Public Sub Sort(ByVal xlngSortOrder As enuSortOrder)
        FileList.Sort(New CMySort(xlngSortOrder))
    End Sub

    Public Function GetNameFromMaxExtention(ByVal NomeFile As String) As String
        Dim blnFile As Boolean = False
        Dim i As Integer = 0
        Dim intCount As Integer = 0

        Sort(enuSortOrder.NameDesc)

        ' Entries are counted only after the one equal to NomeFile has been passed, and that entry
        ' itself is not counted, because the flag is set after the count check.
        For i = 0 To Count() - 1
            If blnFile Then
                If NameWithoutExtention(Me.Item(i).Name) = NameWithoutExtention(NomeFile) Then
                    intCount += 1
                End If
            End If
            If Me.Item(i).Name = NomeFile Then
                blnFile = True
            End If
        Next

        If blnFile Then
            ' With only "a.txt" in the list, nothing follows it, so the count is 0 and the result
            ' is "a.000".
            Return NameWithoutExtention(NomeFile) & "." & Format(intCount, "000")
        Else
            Return NomeFile
        End If
    End Function

    Private Function NameWithoutExtention(ByVal NomeFile As String) As String
        Dim pos As Integer = NomeFile.LastIndexOf(".")
        If pos = -1 Then Return NomeFile
        Return NomeFile.Substring(0, pos)
    End Function

    Public Sub Clear()
        FileList.Clear()
    End Sub

    Public Sub RemoveAt(ByVal Index As Integer)
        FileList.RemoveAt(Index)
    End Sub

    Public Function Count() As Integer
        Return FileList.Count
    End Function

    Public Sub Insert(ByVal Index As Integer, ByVal Value As FTPFile)
        FileList.Insert(Index, Value)
    End Sub

    Public Function IndexOf(ByVal Value As FTPFile) As Integer
        Return FileList.IndexOf(Value)
    End Function

End Class
