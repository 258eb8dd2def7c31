' Downloads a file, uploads a file or reads a directory listing over an already-connected socket,
' turning asynchronous Begin/End socket calls into blocking loops. Receive or Send starts one
' chunk, its callback completes it and sets receiveDone or sendDone, and the calling loop waits on
' that event before handling the next chunk. A timer armed with each chunk calls
' TimeoutCheckStatus if no callback disarms it in time. GError, ErrorDescrition, the buffers and
' _EndOfFile are shared by the caller, the callbacks and the timer thread. GetFile, PutFile and
' GetList each close the connection when they finish, so Connect must come first.
Imports System.Net.Sockets 
Imports System.Threading
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Data
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms


Public Class FtpData
    Inherits ZSocket


    Private Const DIMBYTE As Integer = 4096
    Private _sDataArrived As String = ""
    ''' <summary>
    ''' Because VB array bounds are upper indexes, each buffer is 4097 bytes long, one more than
    ''' DIMBYTE.
    ''' </summary>
    Dim _readBuffer As Byte() = New Byte(DIMBYTE) {}
    ''' <summary>
    ''' Holds only the bytes of the latest receive, and is read by GetFile and GetList after
    ''' receiveDone is set.
    ''' </summary>
    Private _BufferDataReceived As Byte() = New Byte(DIMBYTE) {}
    Private _BufferDataToSend As Byte() = New Byte(DIMBYTE) {}
    ''' <summary>
    ''' Set by ReceiveCallback when a receive returns zero bytes, which ends the GetFile and GetList
    ''' loops.
    ''' </summary>
    Private _EndOfFile As Boolean
    Private BNwriter As BinaryWriter
    Private frd As FileStream
    ''' <summary>
    ''' Each FtpData instance signals and waits on its own two events.
    ''' </summary>
    Private ReadOnly sendDone As ManualResetEvent = New ManualResetEvent(False)
    Private ReadOnly receiveDone As ManualResetEvent = New ManualResetEvent(False)

    Private TimeoutTimerDelegate As TimerCallback
    Private TimeoutTimer As System.Threading.Timer

    Public Sub New()
        TimeoutTimerDelegate = New TimerCallback(AddressOf Me.TimeoutCheckStatus)
        ' Due time and period are both Infinite, so the timer stays idle until Receive or Send
        ' arms it.
        TimeoutTimer = New System.Threading.Timer(TimeoutTimerDelegate, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs on a timer thread when no callback disarmed the timer within Timeout milliseconds. It
    ''' sets both events so any waiting loop wakes and sees GError, then disarms the periodic timer.
    ''' </summary>
    Private Sub TimeoutCheckStatus(ByVal state As Object)

        GError = True
        ErrorDescrition = "TIMEOUT"
        sendDone.Set()
        receiveDone.Set()
        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

    End Sub 'TimeoutCheckStatus

    Overloads Overrides Function Connect(ByVal address As String, ByVal port As Integer) As Boolean

        Return MyBase.Connect(address, port)

    End Function 'Connect

    ''' <summary>
    ''' If BeginReceive throws, the error is recorded and receiveDone is set so the caller's WaitOne
    ''' does not block forever.
    ''' </summary>
    Private Sub Receive()
        Try


            _socket.BeginReceive(_readBuffer, 0, _readBuffer.Length, SocketFlags.None, AddressOf ReceiveCallback, Nothing)

        Catch e As Exception

            GError = True
            ErrorDescrition = Err.Number & " " & e.ToString()
            receiveDone.Set()

        End Try
        Try

            ' Timeout serves as both due time and period, and any exception from Change is
            ' ignored.
            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try

    End Sub 'Receive

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        Dim TmpLen As Integer
        ' Clearing the error here means the flag the waiting loop reads reflects this receive.
        GError = False
        ErrorDescrition = ""

        Try

            TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        Catch
        End Try

        ' PutFile also locks Me, so a receive completion cannot run in the middle of an upload.
        SyncLock Me
            Try
                'Convert the BufferReceive
                TmpLen = _socket.EndReceive(ar)
                ' Passes TmpLen - 1, the last index of received data: 1460 bytes received gives
                ' 1459, and zero bytes gives -1.
                _BufferDataReceived = FtpTransferCmd.ResizeBuffer(_readBuffer, TmpLen - 1)

                ' EndReceive returns 0 once the remote side has closed the data connection, which
                ' ends the GetFile and GetList loops. It is set before the waiter is released.
                If TmpLen = 0 Then
                    _EndOfFile = True
                End If

                receiveDone.Set()

            Catch e As Exception
                GError = True
                ErrorDescrition = Err.Number & " " & e.ToString()
                receiveDone.Set()
            End Try
        End SyncLock

    End Sub 'ReceiveCallback

    ''' <summary>
    ''' BeginSend is outside a Try, so a failure here propagates to PutFile's Catch.
    ''' </summary>
    Private Sub Send(ByVal byteData As Byte())

        ' Begin sending the data to the remote device.
        _socket.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, AddressOf SendCallback, True)

        Try

            TimeoutTimer.Change(Timeout, Timeout)
        Catch
        End Try

    End Sub 'Send

    ''' <summary>
    ''' A failed EndSend fills ErrorDescrition and still releases sendDone, so PutFile moves on to
    ''' the next chunk.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)

        ' Complete sending the data to the remote device.

        ErrorDescrition = ""
        GError = False

        Try

            TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        Catch
        End Try

        Try
            _socket.EndSend(ar)
            sendDone.Set()
            ' Signal that all bytes have been sent.

        Catch e As Exception
            ErrorDescrition = Err.Number & " " & e.ToString()
            sendDone.Set()
        End Try


    End Sub 'SendCallback

    ''' <summary>
    ''' Creates or truncates PathDestinaz and writes chunks until the peer closes the connection. It
    ''' returns True only when that end was reached without an error.
    ''' </summary>
    Public Function GetFile(ByVal PathDestinaz As String, ByVal Progress As ProgressBar, ByVal ActivateProgress As Boolean) As Boolean

        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        Try
            _EndOfFile = False
            ' Resetting before the first Receive keeps a leftover signal from releasing the wait
            ' early.
            receiveDone.Reset()
            BNwriter = New BinaryWriter(File.Open(PathDestinaz, FileMode.Create))

            Do

                Receive()

                'Aspetto il risultato
                receiveDone.WaitOne()
                ' Resetting after each wait makes the next iteration block until its own callback
                ' runs.
                receiveDone.Reset()
                ' A timeout or socket error ends the download, which then fails.
                If Gerror Then Exit Do
                System.Threading.Thread.Sleep(40)

                ' The final zero-length receive writes nothing.
                BNwriter.Write(_BufferDataReceived)

                If ActivateProgress Then
                    ' The bar advances only if it stays within Maximum. With Value 9000, Maximum
                    ' 10000 and a 1460-byte chunk, 10460 exceeds the limit, so Value stays 9000.
                    If (Progress.Value + _BufferDataReceived.Length > Progress.Maximum) = False Then
                        Progress.Value = Progress.Value + _BufferDataReceived.Length
                    End If
                End If
            Loop While _EndOfFile = False

            System.Threading.Thread.Sleep(40)
            BNwriter.Close()
            Disconnect()

            System.Threading.Thread.Sleep(40)

            If Gerror OrElse _EndOfFile = False Then
                Return False
            End If

            TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

            Return True

        Catch

            ' The writer is closed only if File.Open succeeded.
            If Not BNwriter Is Nothing Then BNwriter.Close()
            Disconnect()
            Return False

        End Try

    End Function 'GetFile


    ''' <summary>
    ''' Sends the file in chunks of at most DIMBYTE bytes, waiting on sendDone after each one, and
    ''' holds the lock on Me for the whole upload.
    ''' </summary>
    Public Function PutFile(ByVal PathFileSource As String, ByVal Progress As ProgressBar, ByVal ActivateProgress As Boolean) As Boolean
        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        SyncLock Me
            Try

                Dim PosFile As Integer = 0

                sendDone.Reset()
                frd = File.OpenRead(PathFileSource)

                While (frd.Length > PosFile)

                    sendDone.Reset()
                    System.Threading.Thread.Sleep(70)
                    _BufferDataToSend = New Byte(DIMBYTE) {}
                    ' For a 10000-byte file, the reads start at 0, 4096 and 8192 and return 4096,
                    ' 4096 and 1808 bytes; at 12288 the loop ends.
                    frd.Seek(PosFile, SeekOrigin.Begin)

                    Dim TmpLen As Integer
                    TmpLen = frd.Read(_BufferDataToSend, 0, DIMBYTE)

                    ' Trimming to the bytes actually read makes the last chunk 1808 bytes rather
                    ' than a padded buffer.
                    ReDim Preserve _BufferDataToSend(TmpLen - 1)


                    Send(_BufferDataToSend)

                    sendDone.WaitOne()

                    If ActivateProgress Then
                        If (Progress.Value + TmpLen > Progress.Maximum) = False Then
                            Progress.Value = Progress.Value + TmpLen
                        End If
                    End If


                    System.Threading.Thread.Sleep(70)
                    PosFile += DIMBYTE

                End While

                frd.Close()
                ' In FTP stream mode, closing the data connection marks the end of the uploaded
                ' file for the server.
                _socket.Close()
                If Gerror Then
                    Return False
                End If

                TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                System.Threading.Thread.Sleep(1000)
                Return True
            Catch
                If Not frd Is Nothing Then frd.Close()
                Disconnect()
                ' Shows a blocking message box on the calling thread before returning False.
                MessageBox.Show("ERROR")
                Return False
            End Try
        End SyncLock

     End Function

    ''' <summary>
    ''' Appends decoded chunks until the peer closes the connection or an error occurs, then splits
    ''' the text into lines. A timeout yields whatever text arrived, with no failure signal.
    ''' </summary>
    Public Function GetList() As String()

        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        Dim response As String = ""
        _EndOfFile = False

        System.Threading.Thread.Sleep(200)
        Do
            receiveDone.Reset()
            Receive()
            receiveDone.WaitOne()

            ' GError is set by a timeout or a socket error, and the listing stops there.
            If Gerror Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(70)

            ' Strips NUL characters only at the ends of the accumulated text.
            response = (response & Network.GetString(_BufferDataReceived)).Trim(New Char() {Chr(0)})
            System.Threading.Thread.Sleep(70)
        Loop While (_EndOfFile = False)

        System.Threading.Thread.Sleep(100)
        Disconnect()

        Dim split As String()
        ' Splitting on LF alone leaves the CR of CRLF line ends: "a" CR LF "b" CR LF gives "a" CR,
        ' "b" CR and a final empty string.
        split = response.Split(Chr(10))

        TimeoutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        System.Threading.Thread.Sleep(100)
        Return split

    End Function

End Class
