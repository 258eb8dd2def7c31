Imports System
Imports System.Net.Sockets
Imports System.Threading


''' <summary>
''' Sends one command at a time and blocks the caller until the full reply, timeout or socket error.
''' </summary>
Public Class FtpCommand
    Inherits ZSocket
    Dim m_dataReceive As String
    ''' <summary>
    ''' The log is always written next to the application's current directory.
    ''' </summary>
    Friend m_log As New ZLog("Z Ftp", UtilSetting.CurrentDirectory & "\LogFTP.log")
    Private m_ControlledError As Boolean
    Private TimeoutTimerDelegate As TimerCallback
    Private TimeoutTimer As Threading.Timer


    Public Sub New()
        TimeoutTimerDelegate = New TimerCallback(AddressOf TimeoutCheckStatus)
        ' Created disarmed. Send and Receive arm it, and each callback disarms it.
        TimeoutTimer = New Threading.Timer(TimeoutTimerDelegate, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' On expiry this releases both waits so DoCommand cannot hang. It flags the error and stops
    ''' the timer.
    ''' </summary>
    Private Sub TimeoutCheckStatus(ByVal state As Object)
        GError = True
        ErrorDescrition = "TIMEOUT"
        sendDone.Set()
        receiveDone.Set()
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub
    Public Overrides Function Connect(ByVal address As String, ByVal port As Integer) As Boolean
        Dim connesso As Boolean = MyBase.Connect(address, port)
        If connesso = True Then
            m_log.WriteLog("1.0", "CONNECT TO SERVER: " & address, Level.Messages, "")
        Else
            m_log.WriteLog("1.1", "CONNECTION REFUSED: " & address, Level.Messages, "")
        End If
        If connesso = True Then
            ' Reads the server's greeting so the first DoCommand gets its own reply and not the
            ' greeting.
            receiveDone.Reset()
            Receive()
            receiveDone.WaitOne()
        End If

        Return connesso
    End Function


    ''' <summary>
    ''' A second complete reply that came in the same read as the one returned, such as the 226
    ''' after a 150 when a short transfer ends at once. The next DoCommand("") returns it.
    ''' </summary>
    Private _sNextReply As String
    Private _sDataArrived As String = ""
    ''' <summary>
    ''' True from BeginReceive until its callback runs; a read still pending after a timeout waits
    ''' for that command's late reply.
    ''' </summary>
    Private _receivePending As Boolean
    Private Sub Receive()
        Try
            _receivePending = True
            _socket.BeginReceive(_readBuffer, 0, _readBuffer.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), Nothing)
        Catch sockex As Exception
            _receivePending = False
            ErrorDescrition = Err.Number & " " & sockex.ToString
            receiveDone.Set()
        End Try
        Try
            ' Timeout is already in milliseconds. With an equal period the timer keeps firing
            ' until it is disarmed.
            TimeoutTimer.Change(Timeout, Timeout)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' VB bounds are inclusive, so this holds 1025 bytes.
    ''' </summary>
    Private _readBuffer(1024) As Byte

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        ' Read data from the remote device.
        _receivePending = False
        GError = False
        ErrorDescrition = ""
        Try
            TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Catch

        End Try
        Dim Str As String
        Dim Strs() As String
        Dim i As Integer
        Dim CodaAcapo As Boolean = False
        SyncLock Me
            Try
                Dim BytesRead As Integer = _socket.EndReceive(ar)
                ' The search covers the whole buffer. This is valid only because the buffer is
                ' replaced with a zeroed one after every read.
                Dim TerminatorPosition As Integer = Array.IndexOf(_readBuffer, CByte(Asc(Network.Terminator)), 0, _readBuffer.Length)
                Dim DataArrived() As Byte
                ' Keeps BytesRead + 1 bytes (indices 0..BytesRead). For example, 10 bytes read
                ' gives 11, the last one zero and trimmed later.
                DataArrived = FtpTransferCmd.ResizeBuffer(_readBuffer, BytesRead)
                ReDim _readBuffer(1024)
                Str = Network.GetString(DataArrived)

                ' The last line longer than 3 characters decides. A '-' at index 3 ("230-...")
                ' means the multi-line reply continues. "220-Hi\n220 Ready\n" ends on "220 Ready",
                ' so it is complete.
                Strs = Str.Split(Chr(10))
                For i = 0 To Strs.Length - 1
                    If Strs(i).Trim.Length > 3 Then
                        If Strs(i)(3) = "-" Then
                            CodaAcapo = True
                        Else
                            CodaAcapo = False
                        End If
                    End If
                Next
                ' Complete when the chunk holds an LF and the last line is not a continuation. The
                ' accumulated text becomes the reply.
                If Not (TerminatorPosition = -1 OrElse CodaAcapo = True) Then
                    ' The first line "NNN text" ends the reply; complete lines after it are kept.
                    For i = 0 To Strs.Length - 2
                        If Strs(i).Length > 3 AndAlso IsNumeric(Strs(i).Substring(0, 3)) AndAlso Strs(i)(3) = " " Then
                            Dim Resto As String = String.Join(vbLf, Strs, i + 1, Strs.Length - i - 1)
                            If Resto.Trim(Chr(0)).Trim <> "" AndAlso Str.TrimEnd(Chr(0)).EndsWith(vbLf) Then
                                _sNextReply = FtpTransferCmd.PulisciStringa(Resto)
                                Str = String.Join(vbLf, Strs, 0, i + 1)
                            End If
                            Exit For
                        End If
                    Next
                    'Rimuove eventuali interruzioni di linea
                    'ho provato a togliere il codice nella risposta ed ho avuto problemi (IMPORTANTE)
                    Str = FtpTransferCmd.PulisciStringa(Str)
                    _sDataArrived &= Str
                    m_dataReceive = _sDataArrived.Trim(Chr(0))
                    _sDataArrived = ""
                    Thread.Sleep(100)
                    receiveDone.Set()
                ElseIf BytesRead > 0 Then
                    ' A continuation line follows, or the line has not ended yet: keep the chunk.
                    Str = FtpTransferCmd.PulisciStringa(Network.GetString(DataArrived))
                    _sDataArrived &= Str
                    Receive()
                Else
                    ' Zero bytes: the server closed the connection, so no reply will come.
                    receiveDone.Set()
                End If
            Catch sockex As Exception
                ErrorDescrition = Err.Number & " " & sockex.ToString
                receiveDone.Set()
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Command and LF go out as two sends. Only the second signals sendDone.
    ''' </summary>
    Private Sub Send(ByVal data As String)

        Dim Buffer() As Byte
        Buffer = System.Text.Encoding.ASCII.GetBytes(data)
        ' Begin sending the data to the remote device.
        _socket.BeginSend(Buffer, 0, Buffer.Length, SocketFlags.None, Nothing, True)
        _socket.BeginSend(Network.TerminatorBytes, 0, Network.TerminatorBytes.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), True)
        Try
            TimeoutTimer.Change(Timeout, Timeout)
        Catch

        End Try
    End Sub
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        GError = False
        ErrorDescrition = ""
        Try
            TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Catch

        End Try
        ' Complete sending the data to the remote device.
        Try
            _socket.EndSend(ar)
            sendDone.Set()
        Catch ex As Exception
            ErrorDescrition = Err.Number & " " & ex.ToString
            sendDone.Set()
        End Try

    End Sub

    ''' <summary>
    ''' Each instance has its own, so two FtpCommand objects do not signal each other's waits.
    ''' </summary>
    Private sendDone As New ManualResetEvent(False)
    Private receiveDone As New ManualResetEvent(False)



    ''' <summary>
    ''' A blank command sends nothing and only waits for a reply. A missing reply is returned as
    ''' "Error". Reply lines are joined with spaces.
    ''' </summary>
    Public Function DoCommand(ByVal Comando As String) As String

        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        ' A read still pending was left by a command that timed out. It gets Timeout more for that
        ' command's late reply, which is then dropped below.
        If _receivePending Then
            receiveDone.Reset()
            TimeoutTimer.Change(Timeout, Timeout)
            receiveDone.WaitOne()
        End If
        receiveDone.Reset()
        sendDone.Reset()
        m_dataReceive = Nothing
        ' A blank command takes the reply held back from the last read; a new command drops it.
        Dim sHeld As String = If(Comando.Trim = "", _sNextReply, Nothing)
        _sNextReply = Nothing
        Thread.Sleep(50)
        If Not Comando.Trim = "" Then
            Send(Comando)
            sendDone.WaitOne()
            m_log.WriteLog("2.0", "Sended:   " & FtpTransferCmd.ClearNonValidValue(Comando), Level.Messages, "")
        End If
        Thread.Sleep(50)

        ' Reset again so a signal left over from the send phase cannot release the receive wait
        ' early.
        receiveDone.Reset()
        sendDone.Reset()
        ' A held reply answers at once. A read that is still pending takes this reply; a second
        ' one would share its buffer.
        If sHeld <> "" Then
            m_dataReceive = sHeld
            receiveDone.Set()
        ElseIf _receivePending Then
            TimeoutTimer.Change(Timeout, Timeout)
        Else
            Receive()
        End If
        receiveDone.WaitOne()
        Thread.Sleep(50)
        m_log.WriteLog("2.1", "Received:   " & FtpTransferCmd.ClearNonValidValue(m_dataReceive), Level.Messages, "")
        ' Only the timeout leaves GError True here, because ReceiveCallback clears it.
        If Not GError = False Then
            m_log.WriteLog("2.2", "Errore: " & ErrorDescrition, Level.Messages, "")
        End If
        If m_dataReceive Is Nothing Then
            m_dataReceive = "Error"
        Else
            m_dataReceive = m_dataReceive.Trim(Chr(0))
        End If
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Return m_dataReceive

    End Function

End Class
