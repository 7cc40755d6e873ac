' Stand-in for the commercial SocketTools .NET component, which is not to be had here: its
' SocketWrench class (a TCP client socket) and its IcmpClient class (ping), with only the members
' that the library and the tray program call. The work is done over System.Net: TCP through
' System.Net.Sockets.TcpClient and Socket, echo requests through System.Net.NetworkInformation.Ping.
'
' Initialize is the component's runtime licence check. No licence key can be made for this
' stand-in, so Initialize refuses every key: it returns False and sets LastError and
' LastErrorString to a licence error. Every other operation on an object whose Initialize has not
' succeeded fails the way the callers check for: False or -1, with LastError set to that error.
'
' Units follow the callers: Timeout is in milliseconds, and the optional timeout argument of
' Connect is in seconds. Error codes are Windows Sockets codes, as System.Net reports them.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading

Namespace SocketTools

    ''' <summary>
    ''' A TCP client connection. In blocking mode Read waits for data up to Timeout; otherwise a
    ''' background thread raises OnRead whenever data is waiting, and OnDisconnect when the remote
    ''' host closes the connection.
    ''' </summary>
    Public Class SocketWrench

        ''' <summary>
        ''' Where OnRead and OnDisconnect, noticed by the background thread, are raised.
        ''' </summary>
        Public Enum ThreadingModel
            ''' <summary>On the thread that called Connect, through its SynchronizationContext when it has one.</summary>
            Single_Thread = 0
            ''' <summary>On the background thread itself.</summary>
            Any_Thread = 1
        End Enum

        ''' <summary>
        ''' The codes this stand-in sets by name. Other codes are Windows Sockets codes passed on
        ''' from System.Net unchanged.
        ''' </summary>
        Public Enum ErrorCode
            errorNone = 0
            ''' <summary>An echo request got no reply (the tray program's "errorInvalidAddress").</summary>
            errorInvalidAddress = 10039
            errorConnectionClosed = 10054
            errorNotConnected = 10057
            errorTimeout = 10060
            ''' <summary>This stand-in's own code: no runtime licence.</summary>
            errorInvalidLicense = 20001
        End Enum

        Public Class ErrorEventArgs
            Inherits EventArgs

            Public Sub New(code As ErrorCode, description As String)
                Me.Error = code
                Me.Description = description
            End Sub

            Public ReadOnly Property [Error] As ErrorCode
            Public ReadOnly Property Description As String
        End Class

        Friend Const LicenceErrorText As String = "No valid runtime licence key: this stand-in accepts none."
        Private Const DefaultTimeout As Integer = 5000

        Public Event OnConnect As EventHandler
        ''' <summary>Raised when the remote host closes the connection, not by Disconnect.</summary>
        Public Event OnDisconnect As EventHandler
        ''' <summary>Raised when System.Net reports a socket error.</summary>
        Public Event OnError As EventHandler(Of ErrorEventArgs)
        ''' <summary>Raised when Connect, Read or Write runs out of time.</summary>
        Public Event OnTimeout As EventHandler
        ''' <summary>Raised in non-blocking mode when data is waiting to be read.</summary>
        Public Event OnRead As EventHandler

        Private m_Initialized As Boolean
        Private m_Client As TcpClient
        Private m_Context As SynchronizationContext
        Private ReadOnly m_Lock As New Object
        Private m_LastError As Integer
        Private m_LastErrorString As String = ""

        ''' <summary>
        ''' False makes Read return at once when nothing is waiting, and makes Connect start the
        ''' background thread that raises OnRead.
        ''' </summary>
        Public Property Blocking As Boolean = True
        Public Property ThreadModel As ThreadingModel = ThreadingModel.Single_Thread
        ''' <summary>The trace settings are kept for the caller; nothing is traced.</summary>
        Public Property Trace As Boolean
        Public Property TraceFile As String = ""
        Public Property TraceFlags As Integer
        ''' <summary>Milliseconds for Connect, Read and Write; 0 or less waits without limit.</summary>
        Public Property Timeout As Integer = DefaultTimeout

        Public ReadOnly Property LastError As Integer
            Get
                Return m_LastError
            End Get
        End Property

        Public ReadOnly Property LastErrorString As String
            Get
                Return m_LastErrorString
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Dim client As TcpClient = m_Client
                Return client IsNot Nothing AndAlso client.Connected
            End Get
        End Property

        ''' <summary>
        ''' The runtime licence check. It refuses every key, because none can be made for this
        ''' stand-in.
        ''' </summary>
        Public Function Initialize(key As String) As Boolean
            m_Initialized = False
            SetError(ErrorCode.errorInvalidLicense, LicenceErrorText)
            Return False
        End Function

        ''' <summary>Closes any connection and clears the last error.</summary>
        Public Sub Reset()
            Disconnect()
            SetError(ErrorCode.errorNone, "")
        End Sub

        ''' <summary>
        ''' Connects to address:port. timeout is in seconds; without it, Timeout (milliseconds)
        ''' applies. Any earlier connection is closed first.
        ''' </summary>
        Public Function Connect(address As String, port As Integer, Optional timeout As Integer = 0) As Boolean
            If Not m_Initialized Then
                SetError(ErrorCode.errorInvalidLicense, LicenceErrorText)
                Return False
            End If
            Disconnect()

            Dim client As New TcpClient()
            Try
                Dim pending As IAsyncResult = client.BeginConnect(address, port, Nothing, Nothing)
                If Not pending.AsyncWaitHandle.WaitOne(WaitMilliseconds(If(timeout > 0, timeout * 1000, Me.Timeout))) Then
                    client.Close()
                    SetError(ErrorCode.errorTimeout, "The connection to " & address & ":" & port & " timed out.")
                    RaiseEvent OnTimeout(Me, EventArgs.Empty)
                    Return False
                End If
                client.EndConnect(pending)
                client.Client.SendTimeout = Math.Max(0, Me.Timeout)
            Catch ex As SocketException
                client.Close()
                Fail(CInt(ex.SocketErrorCode), ex.Message)
                Return False
            Catch ex As ArgumentException
                ' An empty address or a port out of range.
                client.Close()
                Fail(CInt(SocketError.InvalidArgument), ex.Message)
                Return False
            End Try

            SyncLock m_Lock
                m_Client = client
            End SyncLock
            m_Context = SynchronizationContext.Current
            SetError(ErrorCode.errorNone, "")
            RaiseEvent OnConnect(Me, EventArgs.Empty)
            If Not Blocking Then
                Dim reader As New Thread(Sub() WatchForData(client)) With {.IsBackground = True}
                reader.Start()
            End If
            Return True
        End Function

        ''' <summary>Closes the connection, if any. It raises no event.</summary>
        Public Sub Disconnect()
            Dim client As TcpClient
            SyncLock m_Lock
                client = m_Client
                m_Client = Nothing
            End SyncLock
            If client IsNot Nothing Then
                client.Close()
            End If
        End Sub

        ''' <summary>The number of bytes waiting to be read, or -1 on error.</summary>
        Public Function Peek() As Integer
            Dim socket As Socket = ConnectedSocket()
            If socket Is Nothing Then Return -1
            Try
                Return socket.Available
            Catch ex As SocketException
                Fail(CInt(ex.SocketErrorCode), ex.Message)
                Return -1
            Catch ex As ObjectDisposedException
                SetError(ErrorCode.errorNotConnected, "The socket is not connected.")
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Reads up to length bytes, one character per byte, into buffer and returns how many
        ''' were read. In blocking mode it waits up to Timeout for data; otherwise it returns 0 when
        ''' nothing is waiting. -1 means an error, a timeout or a connection closed by the remote
        ''' host, with LastError set.
        ''' </summary>
        Public Function Read(ByRef buffer As String, length As Integer) As Integer
            buffer = ""
            Dim socket As Socket = ConnectedSocket()
            If socket Is Nothing Then Return -1
            If length < 1 Then Return 0
            Try
                If Blocking Then
                    If Not socket.Poll(PollMicroseconds(Me.Timeout), SelectMode.SelectRead) Then
                        SetError(ErrorCode.errorTimeout, "No data arrived within the timeout.")
                        RaiseEvent OnTimeout(Me, EventArgs.Empty)
                        Return -1
                    End If
                ElseIf socket.Available = 0 Then
                    Return 0
                End If

                Dim bytes(length - 1) As Byte
                Dim count As Integer = socket.Receive(bytes, 0, length, SocketFlags.None)
                If count = 0 Then
                    ClosedByPeer()
                    RaiseOnDisconnect()
                    Return -1
                End If
                buffer = Latin1.GetString(bytes, 0, count)
                Return count
            Catch ex As SocketException
                Fail(CInt(ex.SocketErrorCode), ex.Message)
                Return -1
            Catch ex As ObjectDisposedException
                SetError(ErrorCode.errorNotConnected, "The socket is not connected.")
                Return -1
            End Try
        End Function

        ''' <summary>Sends text, one byte per character, and returns the bytes sent, or -1 on error.</summary>
        Public Function Write(text As String) As Integer
            Dim socket As Socket = ConnectedSocket()
            If socket Is Nothing Then Return -1
            Try
                Dim count As Integer = socket.Send(Latin1.GetBytes(If(text, "")))
                Return count
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
                SetError(ErrorCode.errorTimeout, ex.Message)
                RaiseEvent OnTimeout(Me, EventArgs.Empty)
                Return -1
            Catch ex As SocketException
                Fail(CInt(ex.SocketErrorCode), ex.Message)
                Return -1
            Catch ex As ObjectDisposedException
                SetError(ErrorCode.errorNotConnected, "The socket is not connected.")
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' The background thread of non-blocking mode. It ends when the connection is closed or
        ''' replaced.
        ''' </summary>
        Private Sub WatchForData(client As TcpClient)
            Try
                Do While client Is m_Client
                    If client.Client.Poll(100000, SelectMode.SelectRead) Then
                        If client.Client.Available > 0 Then
                            Dispatch(AddressOf RaiseOnRead)
                        ElseIf client Is m_Client Then
                            ' Readable with nothing to read: the remote host closed the connection.
                            ClosedByPeer()
                            Dispatch(AddressOf RaiseOnDisconnect)
                            Return
                        End If
                    End If
                Loop
            Catch ex As ObjectDisposedException
                ' Disconnect closed the socket.
            Catch ex As SocketException
                Dispatch(Sub() Fail(CInt(ex.SocketErrorCode), ex.Message))
            End Try
        End Sub

        Private Sub Dispatch(handler As Action)
            Dim context As SynchronizationContext = m_Context
            If ThreadModel = ThreadingModel.Single_Thread AndAlso context IsNot Nothing Then
                context.Send(Sub(state) handler(), Nothing)
            Else
                handler()
            End If
        End Sub

        Private Sub RaiseOnRead()
            RaiseEvent OnRead(Me, EventArgs.Empty)
        End Sub

        Private Sub RaiseOnDisconnect()
            RaiseEvent OnDisconnect(Me, EventArgs.Empty)
        End Sub

        Private Sub ClosedByPeer()
            Disconnect()
            SetError(ErrorCode.errorConnectionClosed, "The remote host closed the connection.")
        End Sub

        ''' <summary>The connected socket, or Nothing with LastError set.</summary>
        Private Function ConnectedSocket() As Socket
            If Not m_Initialized Then
                SetError(ErrorCode.errorInvalidLicense, LicenceErrorText)
                Return Nothing
            End If
            Dim client As TcpClient = m_Client
            If client Is Nothing OrElse Not client.Connected Then
                SetError(ErrorCode.errorNotConnected, "The socket is not connected.")
                Return Nothing
            End If
            Return client.Client
        End Function

        Private Sub SetError(code As Integer, text As String)
            m_LastError = code
            m_LastErrorString = text
        End Sub

        Private Sub Fail(code As Integer, text As String)
            SetError(code, text)
            RaiseEvent OnError(Me, New ErrorEventArgs(CType(code, ErrorCode), text))
        End Sub

        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

        Private Shared Function WaitMilliseconds(milliseconds As Integer) As Integer
            Return If(milliseconds > 0, milliseconds, System.Threading.Timeout.Infinite)
        End Function

        Private Shared Function PollMicroseconds(milliseconds As Integer) As Integer
            If milliseconds <= 0 Then Return -1
            Return CInt(Math.Min(CLng(milliseconds) * 1000, Integer.MaxValue))
        End Function

    End Class

    ''' <summary>
    ''' Sends ICMP echo requests. Every failed echo sets LastError to 10039, the code the tray
    ''' program watches to notice that the adapter no longer answers.
    ''' </summary>
    Public Class IcmpClient

        Private Const DefaultTimeout As Integer = 5000

        Private m_Initialized As Boolean
        Private m_Blocked As Boolean
        Private m_LastError As Integer
        Private m_LastErrorString As String = ""

        ''' <summary>Milliseconds to wait for each echo reply; 0 or less uses 5000.</summary>
        Public Property Timeout As Integer = DefaultTimeout

        ''' <summary>True while Echo waits for a reply.</summary>
        Public ReadOnly Property IsBlocked As Boolean
            Get
                Return m_Blocked
            End Get
        End Property

        ''' <summary>The caller may clear it; setting 0 also clears LastErrorString.</summary>
        Public Property LastError As Integer
            Get
                Return m_LastError
            End Get
            Set(value As Integer)
                m_LastError = value
                If value = 0 Then m_LastErrorString = ""
            End Set
        End Property

        Public ReadOnly Property LastErrorString As String
            Get
                Return m_LastErrorString
            End Get
        End Property

        ''' <summary>
        ''' The runtime licence check. It refuses every key, because none can be made for this
        ''' stand-in.
        ''' </summary>
        Public Function Initialize(key As String) As Boolean
            m_Initialized = False
            SetError(SocketWrench.ErrorCode.errorInvalidLicense, SocketWrench.LicenceErrorText)
            Return False
        End Function

        Public Sub Uninitialize()
            m_Initialized = False
        End Sub

        ''' <summary>Clears the last error.</summary>
        Public Sub Reset()
            SetError(SocketWrench.ErrorCode.errorNone, "")
        End Sub

        ''' <summary>Sends one echo request to host and returns True if it was answered in time.</summary>
        Public Function Echo(host As String) As Boolean
            If Not m_Initialized Then
                SetError(SocketWrench.ErrorCode.errorInvalidLicense, SocketWrench.LicenceErrorText)
                Return False
            End If
            m_Blocked = True
            Try
                Using pinger As New Ping()
                    Dim reply As PingReply = pinger.Send(host, If(Timeout > 0, Timeout, DefaultTimeout))
                    If reply.Status = IPStatus.Success Then
                        SetError(SocketWrench.ErrorCode.errorNone, "")
                        Return True
                    End If
                    SetError(SocketWrench.ErrorCode.errorInvalidAddress, "No echo reply from " & host & ": " & reply.Status.ToString())
                    Return False
                End Using
            Catch ex As PingException
                ' For example a host name that does not resolve.
                SetError(SocketWrench.ErrorCode.errorInvalidAddress, If(ex.InnerException, ex).Message)
                Return False
            Catch ex As SocketException
                ' The same, where the runtime does not wrap it in a PingException.
                SetError(SocketWrench.ErrorCode.errorInvalidAddress, ex.Message)
                Return False
            Catch ex As ArgumentException
                ' An empty host.
                SetError(SocketWrench.ErrorCode.errorInvalidAddress, ex.Message)
                Return False
            Finally
                m_Blocked = False
            End Try
        End Function

        Private Sub SetError(code As Integer, text As String)
            m_LastError = code
            m_LastErrorString = text
        End Sub

    End Class

End Namespace
