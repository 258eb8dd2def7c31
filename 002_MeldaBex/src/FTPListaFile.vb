#Region "ListafileFTP"

''' <summary>
''' Classe utilizzata per la gestione di collezioni di oggetti FTPFile.
''' </summary>
''' <remarks></remarks>
Public Class FTPListaFile

#Region "METODI PUBBLICI:"
    ''' <summary>
    ''' Metodo che resistuisce l'header del file l'n-simo.
    ''' </summary>
    ''' <value></value>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property Item(ByVal Index As Integer) As FTPFile
        Get
            ' An out-of-range index returns Nothing instead of throwing; the setter does throw.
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

    ''' <summary>
    ''' Aggiunge un nuovo elemento in coda all'array analogamente a quanto farebbe un'
    ''' oggetto ArrayList.
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Value As FTPFile)
        FileList.Add(Value)
    End Sub

    ''' <summary>
    ''' Per l'ordinamento della collezione.
    ''' </summary>
    ''' <param name="xlngSortOrder"></param>
    ''' <remarks></remarks>
    Public Sub Sort(ByVal xlngSortOrder As enuSortOrder)
        ' The list is sorted in place.
        FileList.Sort(New CMySort(xlngSortOrder))
    End Sub

    ''' <summary>
    ''' Per l'individuazione dell'estensione massima disponibile per una
    ''' denominazione di file.
    ''' </summary>
    ''' <param name="NomeFile">Nome file da ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNameFromMaxExtention(ByVal NomeFile As String) As String
        ' This sorts the list in place first, then counts only the entries after NomeFile whose
        ' name without extension matches. The count is formatted with three digits, e.g.
        ' NumeroTrovato 2 → "report.002". When NomeFile is not in the list, it is returned
        ' unchanged.
        Dim Index As Integer
        Dim FileTrovato As Boolean = False
        Dim NumeroTrovato As Integer = 0

        Sort(enuSortOrder.NameDesc)

        For Index = 0 To Count() - 1

            'La gestione numerica va comunque riconosciuta solo se ci sono i file da gestire
            If FileTrovato = True Then
                If NameWithoutExtention(Item(Index).Name) = NameWithoutExtention(NomeFile) Then
                    NumeroTrovato += 1
                End If
            End If

            If Item(Index).Name = NomeFile Then
                FileTrovato = True
            End If
        Next

        If FileTrovato = True Then

            Return NameWithoutExtention(NomeFile) & "." & Format(NumeroTrovato, "000")
        Else

            'Per file non trovato restituisce il nome inviato in ingresso
            Return NomeFile
        End If

    End Function

    Private Function NameWithoutExtention(ByVal NomeFile As String) As String
        'Restituisce il nome del file senza l'extention
        Dim Indice As Integer = NomeFile.LastIndexOf(".")
        ' A name with no dot is returned whole, and only the last dot counts, e.g. "a.tar.gz" →
        ' "a.tar".
        If Indice < 0 Then Return NomeFile
        Return NomeFile.Substring(0, Indice)
    End Function

    ''' <summary>
    ''' Svuota la collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        FileList.Clear()
    End Sub

    ''' <summary>
    ''' Rimuove un'elemento dalla collection tramite indice.
    ''' </summary>
    ''' <param name="Index">Indice dell'oggetto da rimuovere.</param>
    ''' <remarks></remarks>
    Public Sub RemoveAt(ByVal Index As Integer)
        FileList.RemoveAt(Index)
    End Sub

    ''' <summary>
    ''' Restituisce il conto degli elementi della collection.
    ''' </summary>
    ''' <returns>Numero di elementi.</returns>
    ''' <remarks></remarks>
    Public Function Count() As Integer
        Return FileList.Count
    End Function

    ''' <summary>
    ''' Inserisce un nuovo elemento in una posizione precisa.
    ''' </summary>
    ''' <param name="Index">Posizione dopo la quale inserire il nuovo elemento.</param>
    ''' <param name="Value">Oggetto FTPfile da inserire.</param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal Index As Integer, ByVal Value As FTPFile)
        FileList.Insert(Index, Value)
    End Sub

    ''' <summary>
    ''' Restituisce un indice relativo ad un file contenuto nella collection.
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IndexOf(ByVal Value As FTPFile) As Integer
        Return FileList.IndexOf(Value)
    End Function
#End Region

#Region "Protected and Private"
    ''' <summary>
    ''' The ArrayList is untyped. CMySort casts each item to FTPFile, so Friend code must add only
    ''' FTPFile objects.
    ''' </summary>
    Friend FileList As New ArrayList
#End Region

End Class

Public Class CMySort
    Implements IComparer

    Private intCompType As Integer

    Public Sub New(ByVal sortOrder As enuSortOrder)
        intCompType = sortOrder
    End Sub

    ''' <summary>
    ''' Only FileDateAsc compares anything; every other order treats all items as equal.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Select Case intCompType
            Case enuSortOrder.FileDateAsc
                Return CType(x, FTPFile).FileDate.CompareTo(CType(y, FTPFile).FileDate)

            Case Else
                Return 0
        End Select
    End Function
End Class

#End Region
