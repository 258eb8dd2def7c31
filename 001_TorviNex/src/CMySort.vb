''' <summary>
''' Orders FTPFile entries for ArrayList.Sort by the one field picked when the comparer is built.
''' Each case casts both arguments to FTPFile and calls CompareTo on that field, and the descending
''' cases swap x and y. An order value outside the listed cases falls through and returns 0, so all
''' entries compare as equal.
''' </summary>
Public Class CMySort
    Implements IComparer

    ''' <summary>
    ''' Holds the enum as a plain Integer, and without Option Strict the assignment from
    ''' enuSortOrder converts implicitly.
    ''' </summary>
    Private intCompType As Integer

    Public Sub New(ByVal sortOrder As enuSortOrder)
        Me.intCompType = sortOrder
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Select Case intCompType
            Case enuSortOrder.FileDateAsc
                Return CType(x, FTPFile).FileDate.CompareTo(CType(y, FTPFile).FileDate)

            Case enuSortOrder.LengthDesc
                Return CType(y, FTPFile).Lenght.CompareTo(CType(x, FTPFile).Lenght)

            Case enuSortOrder.LengthAsc
                Return CType(x, FTPFile).Lenght.CompareTo(CType(y, FTPFile).Lenght)

            ' Compares x to y, so NameDesc puts names in rising order, and NameAsc, which swaps
            ' them, puts them in falling order.
            Case enuSortOrder.NameDesc
                Return CType(x, FTPFile).Name.CompareTo(CType(y, FTPFile).Name)

            Case enuSortOrder.NameAsc
                Return CType(y, FTPFile).Name.CompareTo(CType(x, FTPFile).Name)

            Case enuSortOrder.AttribDesc
                Return CType(y, FTPFile).Attrib.CompareTo(CType(x, FTPFile).Attrib)

            Case enuSortOrder.AttribAsc
                Return CType(x, FTPFile).Attrib.CompareTo(CType(y, FTPFile).Attrib)

            ' IsADir is a Char, so entries order by character code, for example '-' before 'd'.
            Case enuSortOrder.DirAsc
                Return CType(x, FTPFile).IsADir.CompareTo(CType(y, FTPFile).IsADir)

            Case enuSortOrder.DirDesc
                Return CType(y, FTPFile).IsADir.CompareTo(CType(x, FTPFile).IsADir)

            ' Day, Month, Year and Time are strings, so they order as text: a Day of "10" sorts
            ' before "9".
            Case enuSortOrder.DayAsc
                Return CType(x, FTPFile).Day.CompareTo(CType(y, FTPFile).Day)

            Case enuSortOrder.DayDesc
                Return CType(y, FTPFile).Day.CompareTo(CType(x, FTPFile).Day)

            Case enuSortOrder.MonthAsc
                Return CType(x, FTPFile).Month.CompareTo(CType(y, FTPFile).Month)

            Case enuSortOrder.MonthDesc
                Return CType(y, FTPFile).Month.CompareTo(CType(x, FTPFile).Month)

            Case enuSortOrder.TimeAsc
                Return CType(x, FTPFile).Time.CompareTo(CType(y, FTPFile).Time)

            Case enuSortOrder.TimeDesc
                Return CType(y, FTPFile).Time.CompareTo(CType(x, FTPFile).Time)

            Case enuSortOrder.YearAsc
                Return CType(x, FTPFile).Year.CompareTo(CType(y, FTPFile).Year)

            Case enuSortOrder.YearDesc
                Return CType(y, FTPFile).Year.CompareTo(CType(x, FTPFile).Year)

        End Select
    End Function

End Class
