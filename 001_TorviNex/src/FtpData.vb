' Moves bytes over one FTP data connection, using the socket and error fields from ZSocket. Each
' read or write starts an asynchronous socket call, arms a timeout timer and blocks on a
' ManualResetEvent. The callback, or the timer when it expires, sets that event. The callbacks
' leave the chunk and the end-of-file flag in shared fields, which GetFile and GetList read after
' the wait. The caller connects first and then uses one of GetFile, PutFile or GetList, each of
' which closes the connection when it finishes.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports System.IO

 
Public Class FtpData
    Inherits ZSocket
    ''' <summary>
    ''' Chunk size. VB arrays declared with (DIMBYTE) have DIMBYTE+1 elements.
    ''' </summary>
    Private Const DIMBYTE As Integer = 4096
    Private _sDataArrived As String = String.Empty
    Private _readBuffer(DIMBYTE) As Byte
    Private _BufferDataReceived(DIMBYTE) As Byte
    Private _BufferDataToSend(DIMBYTE) As Byte
    Private _EndOfFile As Boolean
    Private BNwriter As BinaryWriter
    Private frd As FileStream

    Public Sub New()
        ' Created disarmed (Infinite). Only Receive and Send arm it.
        TimeoutTimer = New Threading.Timer(TimeoutTimerDelegate, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

    End Sub
    Private TimeoutTimerDelegate As New TimerCallback(AddressOf TimeoutCheckStatus)
    Private TimeoutTimer As Threading.Timer

    ' Thread signal.
    Private sendDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Each FtpData instance has its own two signals.
    ''' </summary>
    Private receiveDone As New ManualResetEvent(False)

    ''' <summary>
    ''' Runs on a timer thread and marks the error before releasing both waits, so the blocked loop
    ''' sees GError and exits. It then disarms itself.
    ''' </summary>
    Private Sub TimeoutCheckStatus(ByVal state As Object)
        Me.GError = True
        Me.ErrorDescrition = "TIMEOUT"
        sendDone.Set()
        receiveDone.Set()
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub

    Public Overrides Function Connect(ByVal address As String, ByVal port As Integer) As Boolean
        Return MyBase.Connect(address, port)

    End Function
    ''' <summary>
    ''' If BeginReceive throws, the waiter is released at once with the error set. The timer is
    ''' armed afterwards with Timeout as both delay and period.
    ''' </summary>
    Private Sub Receive()
        Try
            ' Begin receiving the data from the remote device.
            _socket.BeginReceive(_readBuffer, 0, _readBuffer.Length, SocketFlags.None, _
             AddressOf ReceiveCallback, Nothing)
        Catch ex As Exception
            GError = True
            ErrorDescrition = Err.Number & " " & ex.ToString
            receiveDone.Set()
        End Try
        Try
            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Clears the error flag and disarms the timer before reading the result. The chunk kept comes
    ''' from ResizeBuffer with i - 1 as its last index.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        GError = False
        ErrorDescrition = ""
        Try
            TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Catch
        End Try
        SyncLock Me
            Try
                ' Read data from the remote device.
                Dim i As Integer = _socket.EndReceive(ar)

                Dim Buffer() As Byte
                Buffer = ResizeBuffer(_readBuffer, i - 1)
                _BufferDataReceived = Buffer
                ' Set before the waiter is released, so its loop sees the end.
                If i = 0 Then
                    _EndOfFile = True
                End If
                receiveDone.Set()
            Catch ex As Exception
                GError = True
                ErrorDescrition = Err.Number & " " & ex.ToString
                receiveDone.Set()
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Arms the timer after starting the send, so a send that never completes ends through
    ''' TimeoutCheckStatus.
    ''' </summary>
    Private Sub Send(ByVal byteData() As Byte)
        ' Begin sending the data to the remote device.
        _socket.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, _
            AddressOf SendCallback, True)
        Try
            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try

    End Sub

    Private Sub SendCallback(ByVal ar As IAsyncResult)
        ErrorDescrition = ""
        GError = False
        Try
            TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Catch
        End Try


        Try
            ' Complete sending the data to the remote device.
            _socket.EndSend(ar)


            ' Signal that all bytes have been sent.
            sendDone.Set()
        Catch ex As Exception
            ErrorDescrition = Err.Number & " " & ex.ToString
            sendDone.Set()
        End Try

    End Sub

    ''' <summary>
    ''' The server marks the end of the file by closing the data connection, so chunks are written
    ''' until a zero-byte read; a timeout or socket error ends the loop and the result is False.
    ''' FileMode.Create overwrites an existing destination. When ActivateProgress is True, Progress
    ''' must not be Nothing.
    ''' </summary>
    Public Function GetFile(ByVal PathDestinaz As String, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal ActivateProgress As Boolean = False) As Boolean
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Try
            _EndOfFile = False
            receiveDone.Reset()

            BNwriter = New BinaryWriter(File.Open(PathDestinaz, FileMode.Create))
            Do
                Receive()
                receiveDone.WaitOne()
                ' Reset right after each wait, so the next Receive blocks anew.
                receiveDone.Reset()
                If GError Then Exit Do
                Thread.Sleep(40)

                BNwriter.Write(_BufferDataReceived)
                If ActivateProgress Then
                    ' The bar advances only while it stays within Maximum, so a file longer than
                    ' the given length leaves the bar at the last value that fit.
                    If Progress.Value + _BufferDataReceived.Length <= Progress.Maximum Then
                        Progress.Value += _BufferDataReceived.Length
                    End If
                End If
            Loop Until _EndOfFile
            Thread.Sleep(40)
            BNwriter.Close()
            Disconnect()
            Thread.Sleep(40)
            ' Also False when the loop ended without reaching end-of-file.
            If Me.GError OrElse Not _EndOfFile Then
                Return False
            Else
                TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                Return True
            End If
        Catch ex As Exception
            If Not BNwriter Is Nothing Then BNwriter.Close()
            Disconnect()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the source in DIMBYTE chunks from an offset that grows by DIMBYTE. A 10000-byte file
    ''' sends 4096, 4096 and 1808 bytes, and the loop stops at offset 12288. An empty file sends
    ''' nothing and still returns True.
    ''' </summary>
    Public Function PutFile(ByVal PathFileSource As String, Optional ByRef Progress As ProgressBar = Nothing, Optional ByVal ActivateProgress As Boolean = False) As Boolean
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        SyncLock Me
            Dim bytesRead As Int32
            Dim BytesOffset As Integer
            Try
                BytesOffset = 0
                sendDone.Reset() 'resetta evento
                frd = File.OpenRead(PathFileSource)
                Do Until frd.Length <= BytesOffset
                    sendDone.Reset()
                    Thread.Sleep(70)
                    _BufferDataToSend = New Byte(DIMBYTE) {}
                    frd.Seek(BytesOffset, SeekOrigin.Begin)
                    bytesRead = frd.Read(_BufferDataToSend, 0, DIMBYTE)
                    ' Shrinks the buffer to the bytes actually read, so the last chunk carries no
                    ' padding.
                    ReDim Preserve _BufferDataToSend(bytesRead - 1)
                    Send(_BufferDataToSend)
                    sendDone.WaitOne()
                    If ActivateProgress Then
                        If Progress.Value + bytesRead <= Progress.Maximum Then

                            Progress.Value += bytesRead
                        End If
                    End If
                    Thread.Sleep(70)
                    BytesOffset += DIMBYTE
                Loop
                frd.Close()
                ' Closing the socket tells the server the upload has ended.
                _socket.Close()
                If Me.GError Then
                    Return False
                Else
                    TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    Thread.Sleep(1000)
                    Return True
                End If
            Catch ex As Exception
                If Not frd Is Nothing Then frd.Close()
                Disconnect()
                ' Any exception shows a message box and returns False.
                MessageBox.Show("ERROR")
                Return False
            End Try
        End SyncLock

    End Function
    ''' <summary>
    ''' Appends each chunk as text, trims NULs at both ends after each append, and splits on LF when
    ''' the connection closes. An error ends the loop and returns the lines gathered so far, each
    ''' keeping any CR.
    ''' </summary>
    Public Function GetList() As String()
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Dim sTuttiDati As String = ""
        _EndOfFile = False
        Thread.Sleep(200)
        Do
            receiveDone.Reset()
            Receive()
            receiveDone.WaitOne()
            If GError = True Then
                Exit Do
            End If
            Thread.Sleep(70)
            sTuttiDati = (sTuttiDati & GetString(_BufferDataReceived)).Trim(vbNullChar)
            Thread.Sleep(70)
        Loop Until _EndOfFile
        Thread.Sleep(100)
        Disconnect()

        Dim sTuttiIfile() As String = sTuttiDati.Split(vbLf)
        TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Thread.Sleep(100)
        Return sTuttiIfile
    End Function
End Class
