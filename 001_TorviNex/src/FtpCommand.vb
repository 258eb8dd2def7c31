Imports System.Threading

''' <summary>
''' Sends one command and blocks until its full reply arrives. Each instance has its own two signals,
''' so sessions at once do not disturb each other.
''' </summary>
Public Class FtpCommand

    Inherits ZSocket

    Private sendDone As New ManualResetEvent(False)
    Private receiveDone As New ManualResetEvent(False)
    ''' <summary>
    ''' True from BeginReceive until its callback runs; a read still pending after a timeout waits
    ''' for that command's late reply.
    ''' </summary>
    Private _receivePending As Boolean
    Private _sDataArrived As String = String.Empty
    ''' <summary>
    ''' A second complete reply that came in the same read as the one returned, such as the 226
    ''' after a 150 when a short transfer ends at once. The next DoCommand("") returns it.
    ''' </summary>
    Private _sNextReply As String
    ''' <summary>
    ''' The upper bound is 1024, so the buffer holds 1025 bytes.
    ''' </summary>
    Private _readBuffer(1024) As Byte
    Private m_dataReceive As String
    Friend m_log As New ZLog("PelneLia", UtilSetting.CurrentDirectory & "\LogFTP.log")
    Private m_ControlledError As Boolean
    Dim TimeoutTimerDelegate As System.Threading.TimerCallback
    Dim TimeoutTimer As Threading.Timer

    ''' <summary>
    ''' Fires when a send or receive has not completed within Timeout. It flags the error and
    ''' releases both waits so callers do not block forever, then disarms itself.
    ''' </summary>
    Private Sub TimeoutCheckStatus(ByVal state As Object)
        GError = True
        ErrorDescrition = "TIMEOUT"

        sendDone.Set() 'intende che ho finito...
        receiveDone.Set()

        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    Public Sub New()
        TimeoutTimerDelegate = New System.Threading.TimerCallback(AddressOf Me.TimeoutCheckStatus)
        ' Created disarmed; Send and Receive arm it.
        TimeoutTimer = New System.Threading.Timer(TimeoutTimerDelegate, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' After connecting, the server greeting is read and waited for here, so the first DoCommand
    ''' does not take it as its reply.
    ''' </summary>
    Public Overrides Function Connect(ByVal address As String, ByVal port As Integer) As Boolean
        Dim bConnection As Boolean
        bConnection = MyBase.Connect(address, port)
        If bConnection Then
            m_log.WriteLog("1.0", "CONNECT TO SERVER: " & address, Level.Messages)
        Else
            m_log.WriteLog("1.1", "CONNECTION REFUSED: " & address, Level.Messages)
        End If
        If bConnection Then
            receiveDone.Reset()
            Receive()
            receiveDone.WaitOne()
        End If
        Return bConnection
    End Function

    ''' <summary>
    ''' Starts one asynchronous read. If that fails, receiveDone is set at once. Timeout is already
    ''' in milliseconds, and a value of 0 fires the timer callback immediately.
    ''' </summary>
    Private Sub Receive()
        Try
            _receivePending = True
            _socket.BeginReceive(_readBuffer, 0, _readBuffer.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Me.ReceiveCallback), Nothing)
        Catch ex As Exception
            _receivePending = False
            ErrorDescrition = Err.Number & " " & ex.ToString
            receiveDone.Set()
        End Try
        Try
            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The timer is stopped first, so a late timeout cannot overwrite the state of this completed
    ''' read.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        _receivePending = False
        GError = False
        ErrorDescrition = ""
        Try
            TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        Catch
        End Try

        SyncLock Me
            Try
                Dim Lunghezza As Integer = _socket.EndReceive(ar)
                Dim indexTerminator As Integer = Array.IndexOf(_readBuffer, CType(Asc(Network.Terminator), Byte), 0, _readBuffer.Length)
                Dim tempData() As Byte = FtpTransferCmd.ResizeBuffer(_readBuffer, Lunghezza)
                ' A fresh buffer keeps bytes from this read out of the next terminator search.
                ReDim _readBuffer(1024)

                Dim strTemp As String = Network.GetString(tempData)
                Dim ArrArrivo() As String = strTemp.Split(Chr(10))
                Dim bolMore As Boolean
                Dim i As Integer
                ' Only the last line longer than three characters decides the result. "NNN-" means
                ' more lines follow, "NNN " ends the reply. "230-Hi\n230 OK\n" is complete.
                For i = 0 To ArrArrivo.Length - 1
                    If ArrArrivo(i).Trim.Length > 3 Then
                        If ArrArrivo(i).Chars(3) = "-"c Then
                            bolMore = True
                        Else
                            bolMore = False
                        End If
                    End If
                Next

                ' Complete reply. Accumulated text becomes m_dataReceive with CR and LF turned
                ' into spaces and NULs trimmed from both ends.
                If indexTerminator <> -1 AndAlso Not bolMore Then

                    'ha tutta la stringa...
                    strTemp = Network.GetString(tempData)
                    ' The first line "NNN text" ends the reply; complete lines after it are kept.
                    For i = 0 To ArrArrivo.Length - 2
                        If ArrArrivo(i).Length > 3 AndAlso IsNumeric(ArrArrivo(i).Substring(0, 3)) AndAlso ArrArrivo(i).Chars(3) = " "c Then
                            Dim sResto As String = String.Join(vbLf, ArrArrivo, i + 1, ArrArrivo.Length - i - 1)
                            If sResto.Trim(Chr(0)).Trim <> "" AndAlso strTemp.TrimEnd(Chr(0)).EndsWith(vbLf) Then
                                _sNextReply = FtpTransferCmd.PulisciStringa(sResto)
                                strTemp = String.Join(vbLf, ArrArrivo, 0, i + 1)
                            End If
                            Exit For
                        End If
                    Next
                    strTemp = FtpTransferCmd.PulisciStringa(strTemp)
                    _sDataArrived &= strTemp

                    m_dataReceive = _sDataArrived.Trim(Chr(0))
                    _sDataArrived = ""
                    Threading.Thread.Sleep(100)
                    receiveDone.Set() 'dico che ho finito...
                ElseIf Lunghezza > 0 Then
                    'Il messaggio non è completo...
                    'Aspetto solamente che arrivino gli altri dati...
                    If bolMore OrElse indexTerminator = -1 Then
                        ' More lines are pending, or the line has not ended, so the chunk is kept
                        ' and another read starts without releasing receiveDone.
                        strTemp = Network.GetString(tempData)
                        strTemp = FtpTransferCmd.PulisciStringa(strTemp)
                        _sDataArrived &= strTemp
                        Receive()
                    End If
                Else
                    ' Zero bytes: the server closed the connection, so no reply will come.
                    receiveDone.Set()
                End If
            Catch ex As Exception
                ErrorDescrition = Err.Number & " " & ex.ToString
                receiveDone.Set()
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The command and the terminator go out as two sends. Only the second has a callback, so
    ''' sendDone means the terminator was handed off.
    ''' </summary>
    Private Sub Send(ByVal data As String)

        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
        _socket.BeginSend(bytes, 0, bytes.Length, Net.Sockets.SocketFlags.None, Nothing, True)
        _socket.BeginSend(Network.TerminatorBytes, 0, Network.TerminatorBytes.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Me.SendCallback), True)
        Try
            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try
    End Sub

    Private Sub SendCallback(ByVal ar As IAsyncResult)
        GError = False
        ErrorDescrition = ""
        Try
            TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        Catch
        End Try

        Try
            _socket.EndSend(ar)
            sendDone.Set() 'intende che ho finito...
        Catch ex As Exception
            ErrorDescrition = Err.Number & " " & ex.ToString
            sendDone.Set() 'intende che ho finito...
        End Try
    End Sub

    ''' <summary>
    ''' Blank commands send nothing and just wait for the next reply. Returns "Error" when no reply
    ''' completed.
    ''' </summary>
    Public Function DoCommand(ByVal Comando As String) As String

        ' Stop the timer, reset both signals and clear the old reply first, so a stale signal or
        ' reply is not mistaken for this command's.
        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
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
        Threading.Thread.Sleep(50)
        If Comando.Trim <> "" Then
            Send(Comando)
            sendDone.WaitOne() 'aspetta che abbia finito...
            ' Passwords are masked so they never reach the log.
            If Comando.TrimStart.ToUpper.StartsWith("PASS ") Then
                m_log.WriteLog("2.0", "Sended:   PASS ****", Level.Messages)
            Else
                m_log.WriteLog("2.0", "Sended:   " & FtpTransferCmd.ClearNonValidValue(Comando), Level.Messages)
            End If
        End If
        Threading.Thread.Sleep(50)
        ' Reset again after the send, so the wait below ends only for this reply.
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

        Threading.Thread.Sleep(50)
        m_log.WriteLog("2.1", "Received:   " & FtpTransferCmd.ClearNonValidValue(m_dataReceive), Level.Messages)
        If GError = True Then
            m_log.WriteLog("2.2", "Errore: " & ErrorDescrition, Level.Messages)
        End If

        ' Nothing here means the read timed out or failed.
        If IsNothing(m_dataReceive) Then
            m_dataReceive = "Error"
        Else
            m_dataReceive = m_dataReceive.Trim(Chr(0))
        End If
        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) 'lo stoppo
        Return m_dataReceive
    End Function

End Class
