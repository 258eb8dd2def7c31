Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Connection base class with retries. Subclasses use _socket directly.
''' </summary>
Public MustInherit Class ZSocket

    Private port As Integer
    Private _disconnecting As Boolean = False
    Protected _socket As System.Net.Sockets.Socket
    Private m_timeout As Integer
    Private m_MaxRetries As Integer
    Private m_RetryDeelay As Integer

    Private ArrivoDaConnect As Boolean = False
    Private connectDone As New ManualResetEvent(False)

    ''' <summary>
    ''' True only when a socket exists, reports connected, and a 10-microsecond poll shows no
    ''' pending error.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            If _socket Is Nothing Then Return False
            If Not _socket.Connected Then Return False
            Try
                Return Not (_socket.Poll(10, Net.Sockets.SelectMode.SelectError))
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter takes seconds and the getter returns milliseconds: setting 30 reads back 30000.
    ''' Assigning Timeout to itself multiplies it again.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal Value As Integer)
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

    ''' <summary>
    ''' In seconds; Connect sleeps RetryDeelay * 1000 ms between attempts.
    ''' </summary>
    Public Property RetryDeelay() As Integer
        Get
            Return m_RetryDeelay
        End Get
        Set(ByVal Value As Integer)
            m_RetryDeelay = Value
        End Set
    End Property

    Private m_LingerTime As Integer
    ''' <summary>
    ''' Passed to LingerOption as seconds when the socket is created.
    ''' </summary>
    Public Property LingerTime() As Integer
        Get
            Return m_LingerTime
        End Get
        Set(ByVal Value As Integer)
            m_LingerTime = Value
        End Set
    End Property

    Private m_Error As Boolean
    Public Property GError() As Boolean
        Get
            Return m_Error
        End Get
        Set(ByVal Value As Boolean)
            m_Error = Value
        End Set
    End Property

    Private m_ErrorDescription As String
    Public Property ErrorDescrition() As String
        Get
            Return m_ErrorDescription
        End Get
        Set(ByVal Value As String)
            m_ErrorDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Always returns False, including when there is no socket. A failing Shutdown is ignored so
    ''' that Close still runs.
    ''' </summary>
    Public Function Disconnect() As Boolean
        If _socket Is Nothing Then
            Return False
        End If

        _disconnecting = True

        Try
            _socket.Shutdown(Net.Sockets.SocketShutdown.Both)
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

    ''' <summary>
    ''' An exception is kept in GError and ErrorDescrition, and Connected stays False. Values that
    ''' pass IsNumeric are parsed as address literals; anything else takes the first DNS address.
    ''' </summary>
    Private Sub ConnectMe(ByVal address As String, ByVal port As Integer)
        Try
            Disconnect()

            Dim ip As Net.IPAddress
            If IsNumeric(address.Trim(".".ToCharArray)) Then
                ip = Net.IPAddress.Parse(address)
            Else
                Dim host As Net.IPHostEntry = Net.Dns.Resolve(address)
                ip = host.AddressList(0)
            End If
            'connect on our remote machine

            Dim ep As IPEndPoint = New IPEndPoint(ip, port)

            _socket = New Socket(AddressFamily.InterNetwork, _
                SocketType.Stream, ProtocolType.Tcp)

            connectDone.Reset()
            _socket.BeginConnect(ep, _
                New AsyncCallback(AddressOf Me.ConnectCallback), Nothing)

            ' BeginConnect returns at once. The handshake gets up to Timeout to finish before the
            ' option is set, and the pause below before Connect checks Connected.
            connectDone.WaitOne(Timeout)
            Dim _
           lngrLinger As LingerOption = New LingerOption(True, LingerTime)

            _socket.SetSocketOption( _
              SocketOptionLevel.Socket, _
              SocketOptionName.Linger, _
              lngrLinger)

            Threading.Thread.Sleep(500)
        Catch ex As Exception
            GError = True
            ErrorDescrition = Err.Number & " " & ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' One attempt, then while not connected up to MaxRetries + 1 retries, because the loop tests
    ''' &lt;=. MaxRetries = 2 allows four attempts in all.
    ''' </summary>
    Public Overridable Function Connect(ByVal address As String, ByVal port As Integer) As Boolean
        Dim iRetries As Integer = 0
        ConnectMe(address, port)
        Threading.Thread.Sleep(500)
        While Not Connected AndAlso iRetries <= MaxRetries
            iRetries += 1
            Threading.Thread.Sleep(RetryDeelay * 1000)
            ' A slow attempt may have connected during the delay; a new one would close it.
            If Not Connected Then ConnectMe(address, port)
            Threading.Thread.Sleep(50)
        End While
        Threading.Thread.Sleep(50)
        Return Connected
    End Function

    ''' <summary>
    ''' A failed connect is only written to the console. Connected stays False and the retry loop
    ''' decides what happens next; either way the wait in ConnectMe ends.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            _socket.EndConnect(ar)
            connectDone.Set() 'intende che ho finito...
        Catch e As Exception
            Console.WriteLine(e.ToString())
            connectDone.Set()
        End Try
    End Sub

End Class
