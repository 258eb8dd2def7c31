Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>The jobs that need no server: listing order and names, settings, reply and buffer helpers.</summary>
<Collection("ftp")>
Public Class HelperTests

    ''' <summary>
    ''' Joins entry names in the list's current order with single spaces, e.g. "b.txt a.txt a.zip",
    ''' so one string compare checks a whole ordering.
    ''' </summary>
    Private Shared Function Names(ByVal list As Object) As String
        Dim s As New List(Of String)
        For i As Integer = 0 To list.Count() - 1
            s.Add(list(i).Name)
        Next
        Return String.Join(" ", s)
    End Function

    ''' <summary>
    ''' Runs once per part. The expected orders that differ between parts come from the InlineData,
    ''' and the rest are the same for both.
    ''' </summary>
    <Theory>
    <InlineData("TorviNex", "a.txt a.zip b.txt", "b.txt a.txt a.zip", "a.zip")>
    <InlineData("MeldaBex", "b.txt a.txt a.zip", "b.txt a.txt a.zip", "b.txt")>
    Public Sub OrderAndNameListedFiles(ByVal part As String, ByVal nameDesc As String, ByVal lengthDesc As String, ByVal dirDescFirst As String)
        Dim list As Object = Make(part, "FTPListaFile")
        ' Each row is name, length, "d" for a folder or "-" for a file, and year. Only a.zip is a
        ' folder, and dates, lengths and names rank the three entries differently.
        For Each e As String() In {({"b.txt", "300", "-", "2021"}), ({"a.zip", "100", "d", "2023"}), ({"a.txt", "200", "-", "2022"})}
            Dim f As Object = Make(part, "FTPFile")
            f.Name = e(0)
            f.Lenght = CLng(e(1))
            f.IsADir = CChar(e(2))
            f.FileDate = New Date(CInt(e(3)), 1, 1)
            list.Add(f)
        Next
        Dim order As Type = Type.GetType(part & ".enuSortOrder, " & part, True)

        ' Years 2021, 2022 and 2023 give b.txt, a.txt, a.zip ascending. LengthDesc below ranks
        ' 300, 200, 100 into the same order.
        list.Sort([Enum].Parse(order, "FileDateAsc"))
        Assert.Equal("b.txt a.txt a.zip", Names(list))
        list.Sort([Enum].Parse(order, "NameDesc"))
        Assert.Equal(nameDesc, Names(list))
        list.Sort([Enum].Parse(order, "LengthDesc"))
        Assert.Equal(lengthDesc, Names(list))
        list.Sort([Enum].Parse(order, "DirDesc"))
        Assert.Equal(dirDescFirst, list(0).Name)

        ' A name already in the list is expected back with extension "001", while a name not in
        ' the list comes back unchanged.
        Assert.Equal("a.001", list.GetNameFromMaxExtention("a.txt"))
        Assert.Equal("c.txt", list.GetNameFromMaxExtention("c.txt"))
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub KeepServerAddress(ByVal part As String)
        Dim setting As Object = Make(part, "Setting")
        ' Setting reads and writes "Config" in the working directory.
        setting.Write("127.0.0.1", "2121abc")
        Dim settings As Object = Type.GetType(part & ".module1, " & part, True).GetField("Settings").GetValue(Nothing)
        settings.Read()
        Assert.Equal("127.0.0.1", settings.Ip)
        Assert.Equal(2121, settings.Porta)
        Assert.Equal("127.0.0.1", setting.Format("127", "0", "0", "1"))
        ' Removes Config so the working directory is left as it was.
        File.Delete("Config")
    End Sub

    <Theory, InlineData("TorviNex"), InlineData("MeldaBex")>
    Public Sub ReplyAndBufferHelpers(ByVal part As String)
        Dim cmd As Object = Make(part, "FtpTransferCmd")
        ' The reply helpers split "220 Ready" into its three-character code, the text after the
        ' space, and everything after the code. A line with no code, like "NOOP", comes back
        ' whole.
        Assert.Equal("220", cmd.GetCode("220 Ready"))
        Assert.Equal("Ready", cmd.GetData("220 Ready"))
        Assert.Equal(" Ready", cmd.GetCommand("220 Ready"))
        Assert.Equal("NOOP", cmd.GetCommand("NOOP"))
        Assert.Equal(" Ready", cmd.GetCommand(Encoding.ASCII.GetBytes("220 Ready")))
        Assert.Equal("CWD /pub", cmd.Concat("CWD", "/pub"))
        ' CR and LF each become a space. ClearNonValidValue below does the same to NUL and turns
        ' Nothing into "Error".
        Assert.Equal("220 Hi  ", cmd.PulisciStringa("220 Hi" & vbCrLf))
        Assert.Equal(New Byte() {65, 10}, cmd.ResizeBuffer(New Byte() {65, 10, 66, 10}))
        Assert.Equal(New Byte() {65, 10, 66}, cmd.ResizeBuffer(New Byte() {65, 10, 66, 10}, 2))
        Assert.Equal("Error", cmd.ClearNonValidValue(Nothing))
        Assert.Equal("a  b ", cmd.ClearNonValidValue("a" & vbCrLf & "b" & vbNullChar))

        Dim net As Object = Make(part, "Network")
        ' Lines end with LF alone, and CheckForTerminator is expected False for bytes without it
        ' and for Nothing.
        Assert.Equal(vbLf, net.Terminator)
        Assert.True(net.CheckForTerminator(net.GetBytes("NOOP" & vbLf)))
        Assert.False(net.CheckForTerminator(net.GetBytes("NOOP")))
        Assert.False(net.CheckForTerminator(Nothing))
        Assert.Equal("NOOP", net.GetString(net.GetBytes("NOOP")))
    End Sub
End Class
