Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Base for the FTP control connection: owns the socket and opens it asynchronously, retrying a set
''' number of times with a set delay.
''' </summary>
Public MustInherit Class ZSocket
    Private port As Integer

    Protected _socket As Socket
    Private m_timeout As Integer
    Private m_MaxRetries As Integer
    Private m_RetryDeelay As Integer
    Private m_LingerTime As Integer
    Private m_Error As Boolean
    Private m_ErrorDescription As String
    Private _disconnecting As Boolean = False
    Private ArrivoDaConnect As Boolean = False
    Sub New()
    End Sub
    Public ReadOnly Property Connected() As Boolean
        Get
            If _socket Is Nothing Then Return False
            If _socket.Connected = False Then Return False
            Try
                ' A pending socket error reported within 10 microseconds counts as disconnected,
                ' even if the Connected flag is still True.
                Return Not _socket.Poll(10, SelectMode.SelectError)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Property Timeout() As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored in milliseconds and the getter returns milliseconds, so setting
            ' 5 reads back as 5000.
            m_timeout = Value * 1000
        End Set
    End Property
    Public Property MaxRetries() As Integer
        Get
            Return m_MaxRetries
        End Get
        Set(ByVal Value As Integer)
            m_MaxRetries = Value
        End Set
    End Property
    Public Property RetryDeelay() As Integer
        Get
            Return m_RetryDeelay
        End Get
        Set(ByVal Value As Integer)
            m_RetryDeelay = Value
        End Set
    End Property
    Public Property LingerTime() As Integer
        Get
            Return m_LingerTime
        End Get
        Set(ByVal Value As Integer)
            m_LingerTime = Value
        End Set
    End Property
    ''' <summary>
    ''' Every path returns False, including when there is no socket.
    ''' </summary>
    Public Function Disconnect() As Boolean
        If _socket Is Nothing Then Return False
        _disconnecting = True
        Try
            _socket.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        Try
            _socket.Close()
            _socket = Nothing
            connectDone.Reset()
        Catch
        End Try
        _disconnecting = False
        Return _disconnecting
    End Function
    Private Sub ConnectMe(ByVal address As String, ByVal port As Integer)

        'If the socket is connected, it is disconnected
        Try
            ' A failure in this block, such as a DNS or parse error, is kept in GError and
            ' ErrorDescrition. Connect learns of it through Connected and then retries.
            Disconnect()
            'Locad ip for the address
            Dim adr As IPAddress
            Dim h As IPHostEntry
            ' Only text that IsNumeric accepts after trimming leading and trailing dots is parsed
            ' as an IP. Everything else goes to DNS, and the first address returned is used.
            If IsNumeric(address.Trim(".".ToCharArray)) Then
                adr = IPAddress.Parse(address)
            Else
                h = Dns.Resolve(address)
                adr = h.AddressList(0)
            End If
            Dim remoteEP As New IPEndPoint(adr, port)

            ' Create a TCP/IP socket.
            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' Connect to the remote endpoint.
            connectDone.Reset()
            _socket.BeginConnect(remoteEP, New AsyncCallback(AddressOf ConnectCallback), Nothing)

            ' BeginConnect returns at once. The handshake gets up to Timeout to finish before the
            ' linger option is set on the socket.
            connectDone.WaitOne(Timeout)

            'Setting the linger time (waits before closing the socket for sending the remaining datas)
            Dim lo As New LingerOption(True, LingerTime)

            ' LingerOption takes seconds.
            _socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, lo)
            Thread.Sleep(500)
        Catch ex As Exception
            GError = True
            ErrorDescrition = Err.Number & " " & ex.ToString
        End Try
    End Sub
    Property GError() As Boolean
        Get
            Return m_Error
        End Get
        Set(ByVal Value As Boolean)
            m_Error = Value
        End Set
    End Property
    Property ErrorDescrition() As String
        Get
            Return m_ErrorDescription
        End Get
        Set(ByVal Value As String)
            m_ErrorDescription = Value
        End Set
    End Property
    Public Overridable Function Connect(ByVal address As String, ByVal port As Integer) As Boolean
        'Resets the retry count
        Dim retries As Integer = 0

        'Try to connect (e.g. non blocking)
        ConnectMe(address, port)
        ' Attempts total MaxRetries + 2, with RetryDeelay seconds between them. For example,
        ' MaxRetries = 2 gives the first try plus 3 retries, 4 attempts in all.
        Thread.Sleep(500)
        'If we aren't connected yet and we haven't expired retry count
        Do Until (Connected = True OrElse (retries > MaxRetries))
            'Increment retry count
            retries += 1

            'Sleep thread for the number of seconds specified in RetryDelay
            Thread.Sleep(RetryDeelay * 1000)

            'Try to connect again (e.g. non blocking), unless the slow attempt connected meanwhile
            If Connected = False Then ConnectMe(address, port)
            Thread.Sleep(50)
        Loop

        'Give the user feedback as to if we are connected or not (e.g. blocking)
        Thread.Sleep(50)
        Return Connected
    End Function
    Private connectDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Connect failures are only printed to the console. The caller sees them as Connected = False.
    ''' Either way the wait in ConnectMe ends.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' Complete the connection.
        Try
            _socket.EndConnect(ar)
            connectDone.Set()
        Catch e As Exception
            Console.WriteLine(e.ToString)
            connectDone.Set()
        End Try
    End Sub
End Class
