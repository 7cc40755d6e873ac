Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Math
Imports SocketTools


''' <summary>
''' One instance owns one link, serial or TCP/IP, picked by OpenComPort. Receive buffers and the
''' mode are touched by the calling thread, the timer's thread-pool thread and the SerialPort event
''' thread; only the mode change in TimeOutEvent and in the blocking serial loop sits inside a
''' SyncLock.
''' </summary>
Class clsELMComm

    'TIMEOUT is 20 seconds = 20,000 milliseconds
    'OBDII states 20 second timeout but
    'allow 10 seconds for protocol close
    Const TIME_OUT = 20000

    ''' <summary>
    ''' Created fresh by StartTimer for each timed send and torn down by QuitTimer. Nothing means no
    ''' wait is being timed, which ResetTimer checks before restarting.
    ''' </summary>
    Dim TimeOutTimer As System.Timers.Timer
    ''' <summary>
    ''' Measures time since the send for the timeout log message in SerialReceiveDataBlocking. The
    ''' same object is also the lock shared by TimeOutEvent and the blocking serial loop, so a
    ''' timeout and a receivingdata assignment cannot interleave there.
    ''' </summary>
    Dim myStopwatch As New Stopwatch()

    ''' <summary>
    ''' The mode drives every gate in the class: OpenComPort moves port_not_open to idle, a command
    ''' moves idle to waitingforresponse, receive code sets receivingdata, and either a lone '&gt;'
    ''' line returns it to idle or the timer sets timeout. Commands refuse to send unless it is
    ''' idle.
    ''' </summary>
    Dim modeCurrentMode As enumModes = enumModes.port_not_open
    ''' <summary>
    ''' Stays Nothing until the first serial OpenComPort. Each serial open replaces it with a new
    ''' SerialPort instance.
    ''' </summary>
    Dim mySerial As SerialPort = Nothing
    ''' <summary>
    ''' Set only to connected or disconnected here. The receive loops check it before marking the
    ''' mode receivingdata.
    ''' </summary>
    Dim myConnectionStatus As enumConnectionStatus = enumConnectionStatus.disconnected
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind OnRead, OnDisconnect and OnError to whichever
    ''' SocketWrench instance is assigned here. OpenComPort assigns a new one on each TCP/IP open.
    ''' </summary>
    Dim WithEvents mySocketwrench As SocketWrench

    ''' <summary>
    ''' Passed to SocketWrench.Initialize on every TCP/IP open. If Initialize returns False, the
    ''' library's LastErrorString becomes the exception text, and the open fails through the catch
    ''' block.
    ''' </summary>
    Public Const RUNTIME_LICENSE_KEY As String = "YOUR_SOCKETTOOLS_RUNTIME_LICENSE_KEY"

    ''' <summary>
    ''' Copied to the socket's ThreadModel at TCP/IP open time, so changing SocketThreadingModel
    ''' afterwards has no effect until the next open.
    ''' </summary>
    Dim m_SocketThreadModel As SocketWrench.ThreadingModel = SocketWrench.ThreadingModel.Single_Thread


    'WEP board vs Pre-WEP board
    Dim bWEPBoard As Boolean = True

    ''' <summary>
    ''' Zero until OpenComPort runs, which matches neither enumInterface member, so SendData and
    ''' CloseComPort take no branch before the first open.
    ''' </summary>
    Dim m_TypeofInterface As enumInterface

    'TCPIP Macros
    Dim strAddress As String
    ''' <summary>
    ''' Both values are filled from modUtility settings during TCP/IP open. strPortNum holds the
    ''' text form of the number that GetDouble returns.
    ''' </summary>
    Dim strPortNum As String

    'Serial Macros
    Dim strBaudRate As String = 38400
    ''' <summary>
    ''' strBaudRate is declared as a String but given the Integer literal 38400, so it holds
    ''' "38400". Both values are read only when OpenComPort builds a new SerialPort; BaudRate also
    ''' pushes a new value to an open port.
    ''' </summary>
    Dim strPort As String = "COM2"


    ''' <summary>
    ''' Read only by SendATCommand, which sends it as given.
    ''' </summary>
    Dim strATCommand As String
    ''' <summary>
    ''' Holds the last text given to SendData, without its CR or CR LF. Every receive path compares
    ''' the start of the reply with it to strip the device's echo.
    ''' </summary>
    Dim strSendBuffer As String

    ''' <summary>
    ''' Raw accumulation of received text across reads, shared by all four receive paths. It is
    ''' cleared only when a complete reply is taken out.
    ''' </summary>
    Dim strReceiveBuffer As String
    ''' <summary>
    ''' Collects non-error data lines from ProcessResponse, each prefixed with two spaces, until a
    ''' lone '&gt;' line publishes it through DeviceResponse and empties it.
    ''' </summary>
    Dim strResponseBuffer As String


    ''' <summary>
    ''' Set by ProcessResponse for fatal error texts. It is cleared only by reading the FatalError
    ''' property.
    ''' </summary>
    Dim bFatalError As Boolean
    ''' <summary>
    ''' When True, a "NO DATA" line still raises DeviceError but does not set the fatal flag.
    ''' </summary>
    Dim bIgnoreNoData As Boolean
    ''' <summary>
    ''' Chooses between event-driven receive (DataReceived or OnRead) and the blocking receive loops
    ''' inside SendData. It also sets the socket's Blocking flag at TCP/IP open.
    ''' </summary>
    Dim bAsynchronous As Boolean
    ''' <summary>
    ''' Read only by ProtocolClose on a WEP board: True sends BDPC, False skips the command and
    ''' reports success.
    ''' </summary>
    Dim bOldFirmware As Boolean = True
    ''' <summary>
    ''' Interval in milliseconds for each StartTimer. A TCP/IP open multiplies it by 1.5 and passes
    ''' the result to the socket Timeout as well.
    ''' </summary>
    Dim intMaxWaitTime As Integer = TIME_OUT

    ''' <summary>
    ''' dblTXTimeStamp takes the first "TS:" value after a reset, and listRXTimeStamp collects every
    ''' later one. bRXTimeStamp records whether that first value has been taken yet.
    ''' </summary>
    Dim dblTXTimeStamp As Double = 0
    Dim listRXTimeStamp As New List(Of Double)
    Dim bRXTimeStamp As Boolean = False
    Dim myMessage As New Dictionary(Of String, String)


    ''' <summary>
    ''' The name assigned to the function starts as the numeric text of the mode, and a named case
    ''' then overwrites it, so an unnamed value still yields text. Example: 0 returns "0", while 3
    ''' returns "waitingforresponse".
    ''' </summary>
    Private Function DecodeCurrentMode(ByVal mode As enumModes) As String
        DecodeCurrentMode = CInt(mode)
        Select Case mode
            Case enumModes.port_not_open
                DecodeCurrentMode = "port_not_open"
            Case enumModes.idle
                DecodeCurrentMode = "idle"
            Case enumModes.waitingforresponse
                DecodeCurrentMode = "waitingforresponse"
            Case enumModes.timeout
                DecodeCurrentMode = "timeout"
            Case enumModes.receivingdata
                DecodeCurrentMode = "receivingdata"
        End Select

    End Function

    ''' <summary>
    ''' Nothing is set up here; ports, sockets and timers are all created by OpenComPort and
    ''' SendData.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reading the flag returns it and clears it, so a second read returns False unless
    ''' ProcessResponse has seen another fatal line meanwhile. A debugger watch on this property
    ''' also clears it.
    ''' </summary>
    Public ReadOnly Property FatalError() As Boolean
        Get
            FatalError = bFatalError
            bFatalError = False
        End Get
    End Property

    Public Property IgnoreNoData() As Boolean
        Get
            IgnoreNoData = bIgnoreNoData
        End Get
        Set(ByVal value As Boolean)
            bIgnoreNoData = value
        End Set
    End Property

    Public Property WEPBoard() As Boolean
        Get
            WEPBoard = bWEPBoard
        End Get
        Set(ByVal value As Boolean)
            bWEPBoard = value
        End Set
    End Property

    ''' <summary>
    ''' Scaled value of the first "TS:" line after ResetRXTimeStamp, or 0 when that line did not
    ''' parse.
    ''' </summary>
    Public ReadOnly Property TXTimeStamp() As Double
        Get
            TXTimeStamp = dblTXTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Returns the field's List object itself, so the caller sees later additions, and the clear
    ''' done by ResetRXTimeStamp, on the same list.
    ''' </summary>
    Public ReadOnly Property RXTimeStamp() As List(Of Double)
        Get
            RXTimeStamp = listRXTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Clears the RX list and sets the flag to the inverse of the value. Setting True routes the
    ''' next "TS:" line to TXTimeStamp and later ones to the list. Setting False sends every
    ''' following "TS:" line to the list.
    ''' </summary>
    Public WriteOnly Property ResetRXTimeStamp() As Boolean
        Set(ByVal value As Boolean)
            bRXTimeStamp = Not value
            listRXTimeStamp.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Nothing before the first serial open. Each serial open makes a new SerialPort, so a
    ''' reference taken earlier no longer refers to the port in use.
    ''' </summary>
    Public ReadOnly Property ELMPort() As SerialPort
        Get
            ELMPort = mySerial
        End Get
    End Property

    ''' <summary>
    ''' On an existing port the new rate is applied at once through CInt, so a non-numeric value
    ''' throws from the setter. Without a port it is kept for the next OpenComPort.
    ''' </summary>
    Public Property BaudRate() As String
        Get
            BaudRate = strBaudRate
        End Get
        Set(ByVal value As String)
            strBaudRate = value
            If mySerial IsNot Nothing Then
                mySerial.BaudRate = CInt(strBaudRate)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored; the port name takes effect at the next serial OpenComPort.
    ''' </summary>
    Public Property PortName() As String
        Get
            PortName = strPort
        End Get
        Set(ByVal value As String)
            strPort = value
        End Set
    End Property

    Public ReadOnly Property ConnectionStatus() As enumConnectionStatus
        Get
            ConnectionStatus = myConnectionStatus
        End Get
    End Property

    ''' <summary>
    ''' The events can be raised on the timer's thread-pool thread, the SerialPort event thread or
    ''' the calling thread, depending on the path, so their handlers may run on any of these.
    ''' </summary>
    Public Event DeviceDebug(ByVal strToWrite As String)
    Public Event DeviceDebugComm(ByVal strToWrite As String)
    ''' <summary>
    ''' Raised both for transport failures and for device error texts, fatal or not. FatalError
    ''' tells the two apart after a command.
    ''' </summary>
    Public Event DeviceError(ByVal ErrorCode As enumErrorCodes, ByVal strError As String)
    Public Event DeviceConnStatus(ByVal Status As enumConnectionStatus)
    Public Event DeviceMode(ByVal Status As enumModes)
    ''' <summary>
    ''' Carries the timer interval in milliseconds as text, for example "20000".
    ''' </summary>
    Public Event DeviceTimeOut(ByVal strInterval As String)
    Public Event DeviceResponse(ByVal strResponse As String)

    ''' <summary>
    ''' The setter raises DeviceMode on every assignment, even when the value does not change. The
    ''' blocking loops assign it on each pass, so listeners can see many repeated events.
    ''' </summary>
    Public Property CurrentMode() As enumModes
        Get
            CurrentMode = modeCurrentMode
        End Get
        Set(ByVal value As enumModes)
            modeCurrentMode = value
            RaiseEvent DeviceMode(modeCurrentMode)
        End Set
    End Property

    Public Property ATCommand() As String
        Get
            ATCommand = strATCommand
        End Get
        Set(ByVal value As String)
            strATCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Read at OpenComPort (handler attachment, socket Blocking) and at each SendData (whether to
    ''' block for the reply), so changing it between open and send mixes the two behaviours.
    ''' </summary>
    Public Property Asynchronous() As Boolean
        Get
            Asynchronous = bAsynchronous
        End Get
        Set(ByVal value As Boolean)
            bAsynchronous = value
        End Set
    End Property

    ''' <summary>
    ''' Copied to the socket's ThreadModel only inside the TCP/IP branch of OpenComPort.
    ''' </summary>
    Public Property SocketThreadingModel() As SocketWrench.ThreadingModel
        Get
            Return m_SocketThreadModel
        End Get
        Set(value As SocketWrench.ThreadingModel)
            m_SocketThreadModel = value
        End Set
    End Property


    ''' <summary>
    ''' Setting it changes the interval of the next StartTimer. The socket Timeout keeps the value
    ''' copied at the last TCP/IP open.
    ''' </summary>
    Public Property MaxWaitTime() As Integer
        Get
            MaxWaitTime = intMaxWaitTime
        End Get
        Set(ByVal value As Integer)
            intMaxWaitTime = value
        End Set
    End Property

    Public Property OldFirmware() As Boolean
        Get
            OldFirmware = bOldFirmware
        End Get
        Set(ByVal value As Boolean)
            bOldFirmware = value
        End Set
    End Property

    ''' <summary>
    ''' Opens the chosen transport and, on success, sets mode idle, marks the link connected and
    ''' raises DeviceConnStatus. Failures raise DeviceError, set port_not_open and return False; the
    ''' connection status is left unchanged.
    ''' </summary>
    Public Function OpenComPort(Optional ByVal TypeofInterface As enumInterface = enumInterface.Serial) As Boolean

        ' Stored before the branch, so later calls to SendData and CloseComPort use the last
        ' requested type even when this open fails.
        m_TypeofInterface = TypeofInterface
        Select Case m_TypeofInterface
            Case enumInterface.Serial
                Try
                    If mySerial IsNot Nothing AndAlso mySerial.IsOpen Then
                        mySerial.Close()
                    End If
                    ' An already-open port is closed first and a new SerialPort replaces it, so
                    ' repeated opens do not hold the device twice.
                    mySerial = New SerialPort
                    If bAsynchronous Then
                        ' The handler is attached only when Asynchronous is True at this moment;
                        ' changing Asynchronous later neither adds nor removes it here.
                        AddHandler mySerial.DataReceived, AddressOf mySerial_DataReceived
                    End If
                    If mySerial.IsOpen Then
                        mySerial.Close()
                    End If
                    ' CInt turns the stored text into the rate, for example "115200" into 115200.
                    ' A non-numeric value throws and is reported through the catch below.
                    mySerial.BaudRate = CInt(strBaudRate)
                    mySerial.Parity = Parity.None
                    mySerial.StopBits = StopBits.One
                    mySerial.PortName = strPort

                    RaiseEvent DeviceDebug("OpenComPort: bAsynchronous: [" & bAsynchronous & "]")
                    RaiseEvent DeviceDebug("OpenComPort: mySerial.BaudRate: [" & mySerial.BaudRate & "]")
                    RaiseEvent DeviceDebug("OpenComPort: mySerial.Parity: [" & mySerial.Parity & "]")
                    RaiseEvent DeviceDebug("OpenComPort: mySerial.StopBits: [" & mySerial.StopBits & "]")
                    RaiseEvent DeviceDebug("OpenComPort: mySerial.PortName: [" & mySerial.PortName & "]")

                    ' Open throws when the port is missing or busy; that skips the success steps
                    ' and lands in the catch.
                    mySerial.Open()
                    RaiseEvent DeviceDebug(strPort & " is open.")
                    Me.CurrentMode = enumModes.idle
                    myConnectionStatus = enumConnectionStatus.connected
                    RaiseEvent DeviceConnStatus(myConnectionStatus)
                    OpenComPort = True

                Catch
                    ' Err.Description holds the message of the exception just caught, so the
                    ' report names the port and the system's reason.
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error opening " & strPort & ". " & Err.Description)
                    Me.CurrentMode = enumModes.port_not_open
                    OpenComPort = False
                End Try

            Case enumInterface.TCPIP
                RaiseEvent DeviceDebug("TCP/IP Startup...")
                Try

                    ' A new SocketWrench replaces any earlier one on each TCP/IP open; the
                    ' WithEvents field moves the event bindings to it.
                    mySocketwrench = New SocketWrench
                    If Not mySocketwrench.Initialize(RUNTIME_LICENSE_KEY) Then
                        Throw New Exception(mySocketwrench.LastErrorString)
                    End If

                    mySocketwrench.Reset()
                    ' Non-blocking sockets pair with the OnRead event in asynchronous mode.
                    ' Blocking sockets are read by SocketWrenchReceiveDataBlocking.
                    mySocketwrench.Blocking = Not bAsynchronous
                    mySocketwrench.ThreadModel = m_SocketThreadModel
                    ' The board type comes from the settings on every TCP/IP open: a value of 1
                    ' gives True and anything else gives False, overriding any earlier WEPBoard
                    ' assignment. The serial branch does not read this setting.
                    WEPBoard = (modUtility.GetDouble("InterfaceModule", "WEPBoard", "1", "Unknown") = 1)

                    ' The trace switch, file and flag come from settings. CInt on a non-numeric
                    ' flag string throws, and the open then fails through the catch.
                    mySocketwrench.Trace = (modUtility.GetDouble("InterfaceModule", "SocketWrenchTrace", "0", "Unknown") = 1)
                    mySocketwrench.TraceFile = modUtility.GetString("InterfaceModule", "SocketWrenchTraceFile", "c:\QUAVARIX_socket.txt", "Unknown")
                    mySocketwrench.TraceFlags = CInt(modUtility.GetString("InterfaceModule", "SocketWrenchTraceFlag", "0", "Unknown"))
                    RaiseEvent DeviceDebug("mySocketwrench.Trace: " & mySocketwrench.Trace)
                    RaiseEvent DeviceDebug("mySocketwrench.TraceFile: " & mySocketwrench.TraceFile)
                    RaiseEvent DeviceDebug("mySocketwrench.TraceFlags: " & mySocketwrench.TraceFlags)


                    ' The address and port come from settings on every open; any earlier values in
                    ' these fields are overwritten.
                    strAddress = modUtility.GetString("InterfaceModule", "Address", "192.168.2.101", "Unknown")
                    strPortNum = modUtility.GetDouble("InterfaceModule", "PortNum", "2000", "Unknown")
                    RaiseEvent DeviceDebug("strAddress: " & strAddress)
                    RaiseEvent DeviceDebug("strPortNum: " & strPortNum)

                    ' Multiplies the stored wait time, so it compounds across opens: 20000 becomes
                    ' 30000 after one TCP/IP open and 45000 after a second. StartTimer reads the
                    ' same field, so the command timer grows too.
                    intMaxWaitTime = intMaxWaitTime * 1.5
                    mySocketwrench.Timeout = intMaxWaitTime
                    RaiseEvent DeviceDebug("mySocketWrench.Timeout: " & intMaxWaitTime.ToString)

                    Dim bRetVal As Boolean = True
                    ' Connect returns False instead of throwing on failure; the check below turns
                    ' that into an exception carrying the library's error text.
                    bRetVal = mySocketwrench.Connect(strAddress, strPortNum)
                    RaiseEvent DeviceDebug("SocketResult: " & bRetVal)
                    If Not bRetVal Then
                        Throw New Exception(mySocketwrench.LastErrorString)
                    End If

                    RaiseEvent DeviceDebug("Delay to allow socket to be ready...")
                    ' Delay pumps window messages for one second, so other UI handlers can run
                    ' before the link is reported idle.
                    Delay(1)

                    Me.CurrentMode = enumModes.idle
                    myConnectionStatus = enumConnectionStatus.connected
                    RaiseEvent DeviceConnStatus(myConnectionStatus)
                    OpenComPort = True

                Catch ex As Exception
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error opening " & strAddress & ":" & strPortNum & ". " & Err.Description)
                    Me.CurrentMode = enumModes.port_not_open
                    OpenComPort = False
                End Try

            ' Any other interface value reports success with nothing opened and the mode left as
            ' it was.
            Case Else
                OpenComPort = True
        End Select

    End Function

    ''' <summary>
    ''' Closes the current transport and reports disconnected. If no transport type was ever opened,
    ''' neither case matches and the function returns False, the default for an unassigned Boolean
    ''' result.
    ''' </summary>
    Public Function CloseComPort() As Boolean

        ' Stopping the timer first keeps a pending timeout from firing and setting timeout after
        ' the link is closed.
        QuitTimer()

        Select Case m_TypeofInterface
            Case enumInterface.Serial

                Try
                    ' A port that is not open is opened first so the close steps below run on a
                    ' live port; listeners then see connected followed by disconnected. If
                    ' mySerial is Nothing, the NullReferenceException is caught and reported as a
                    ' close error.
                    If Not mySerial.IsOpen Then
                        'Try to open first
                        If Not OpenComPort(enumInterface.Serial) Then
                            Return False
                        End If
                    End If

                    ' Removal depends on the current Asynchronous value, not on whether a handler
                    ' was attached at open.
                    If bAsynchronous Then
                        RemoveHandler mySerial.DataReceived, AddressOf mySerial_DataReceived
                    End If
                    RaiseEvent DeviceDebug("Delay to allow recieve thread to finish...")
                    ' One second lets a DataReceived call already in progress finish before the
                    ' buffers are discarded and the port closed.
                    Call Delay(1)
                    mySerial.DiscardInBuffer()
                    mySerial.DiscardOutBuffer()
                    mySerial.Close()
                    RaiseEvent DeviceDebug(strPort & " is closed.")
                    Me.CurrentMode = enumModes.port_not_open
                    myConnectionStatus = enumConnectionStatus.disconnected
                    RaiseEvent DeviceConnStatus(myConnectionStatus)
                    CloseComPort = True
                Catch
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error closing " & strPort)
                    CloseComPort = False
                End Try

            Case enumInterface.TCPIP

                Try
                    ' The status change is made here even if the library also raises OnDisconnect,
                    ' which makes the same change.
                    mySocketwrench.Disconnect()
                    RaiseEvent DeviceDebug(strAddress & ":" & strPortNum & " - socket closed.")
                    Me.CurrentMode = enumModes.port_not_open
                    myConnectionStatus = enumConnectionStatus.disconnected
                    RaiseEvent DeviceConnStatus(myConnectionStatus)
                    CloseComPort = True
                Catch ex As Exception
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error: " & mySocketwrench.LastError & " - " & mySocketwrench.LastErrorString)
                    CloseComPort = False
                End Try

        End Select

    End Function

    ''' <summary>
    ''' Each call builds a new one-shot timer with the current wait time; AutoReset False means
    ''' Elapsed fires once. The stopwatch restarts so the timeout message can report elapsed time.
    ''' </summary>
    Private Sub StartTimer()
        myStopwatch.Reset()
        myStopwatch.Start()
        TimeOutTimer = New System.Timers.Timer(intMaxWaitTime)
        AddHandler TimeOutTimer.Elapsed, AddressOf TimeOutEvent
        TimeOutTimer.AutoReset = False
        TimeOutTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' When no timer was ever created, only the stopwatch is reset. A stopped timer is disposed and
    ''' forgotten; StartTimer creates a new one.
    ''' </summary>
    Private Sub QuitTimer()
        myStopwatch.Reset()
        If TimeOutTimer IsNot Nothing Then
            RemoveHandler TimeOutTimer.Elapsed, AddressOf TimeOutEvent
            TimeOutTimer.Stop()
            TimeOutTimer.Dispose()
            TimeOutTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Restarts the full interval from now, so the limit is on silence between chunks, not on the
    ''' whole reply. Example: with 20000 ms, chunks arriving every 5 s never time out. With no timer
    ''' running (none started, or already stopped) none is restarted. Reset leaves the stopwatch
    ''' stopped at zero.
    ''' </summary>
    Private Sub ResetTimer()
        myStopwatch.Reset()
        If TimeOutTimer Is Nothing Then Exit Sub
        TimeOutTimer.Stop()
        TimeOutTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the wait expires. The lock matches the one in
    ''' SerialReceiveDataBlocking, so that loop's check-then-set cannot overwrite this timeout. The
    ''' event is raised after the lock is released.
    ''' </summary>
    Private Sub TimeOutEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        SyncLock myStopwatch
            Me.CurrentMode = enumModes.timeout
        End SyncLock
        RaiseEvent DeviceTimeOut(intMaxWaitTime.ToString)
    End Sub

    Private Sub mySerial_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        'Flush the serial port
        If (Me.CurrentMode = enumModes.timeout) Then
            ' Bytes arriving after a timeout are thrown away so they cannot join the next reply.
            ' The mode stays timeout, so later chunks are also flushed until something else
            ' changes it.
            mySerial.DiscardInBuffer()
            Return
        End If

        ''Get the data
        Me.CurrentMode = enumModes.receivingdata

        ' The mode is set before this check, so an event that finds nothing to read still moves
        ' the mode to receivingdata.
        If (mySerial.BytesToRead < 1) Then
            Return
        End If

        Try
            Dim nToRead As Integer = mySerial.BytesToRead
            ' A VB array declared with upper bound n has n+1 elements, so Length-1 below equals
            ' the bytes read. Example: 5 bytes pending gives a 6-byte array, and 5 bytes are
            ' decoded as ASCII.
            Dim byteResponse(nToRead) As Byte
            mySerial.Read(byteResponse, 0, nToRead)
            strReceiveBuffer += Encoding.ASCII.GetString(byteResponse, 0, byteResponse.Length - 1)

            Dim buffer As String

            ' Until the accumulated text ends with '>', the reply is incomplete; each chunk
            ' restarts the timer and returns to wait for the next DataReceived.
            If Not (Right(strReceiveBuffer, 1) = ">") Then
                'Reset timer
                ResetTimer()
                Return
            End If

            'Kill the Timer
            QuitTimer()
            ' The buffer is taken and cleared before processing, so the next reply starts empty.
            ' Example: after sending "ATRV", "ATRV\r12.3V\r\r>" loses its echo and leaves
            ' "\r12.3V\r\r>".
            buffer = strReceiveBuffer
            strReceiveBuffer = ""

            'Remove echo
            If Left(buffer, Len(strSendBuffer)) = strSendBuffer Then
                buffer = Mid(buffer, Len(strSendBuffer) + 1)
            End If

            'Process Response
            If InStr(buffer, ControlChars.Lf) > 0 Then

                'Response has multiple lines
                If InStr(buffer, ControlChars.CrLf) > 0 Then

                    'Response has complete message
                    ' Replace CrLf in text with semicolons for processing.
                    buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.CrLf, ";")
                    'Split the messagebuffer up into its individual lines.
                    Dim hold As String
                    ' Local variable for processing.
                    Dim words As String() = Split(buffer, ";")
                    ' Split messagebuffer at semicolons.

                    For Each hold In words
                        hold = Microsoft.VisualBasic.Replace(hold, ControlChars.CrLf, "")
                        If Not String.IsNullOrWhiteSpace(hold) Then
                            ' The timer may fire while lines are still being processed; the
                            ' remaining lines are then dropped and unread input flushed, so no '>'
                            ' is processed and the mode stays timeout.
                            If (Me.CurrentMode = enumModes.timeout) Then
                                mySerial.DiscardInBuffer()
                                Return
                            End If
                            ProcessResponse(hold)
                            RaiseEvent DeviceDebugComm(hold)
                        End If
                    Next hold

                Else
                    ' Text with LF but no CR LF pair goes to ProcessResponse as one string, prompt
                    ' included, rather than line by line.
                    buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.CrLf, "")
                    ProcessResponse(buffer)
                    RaiseEvent DeviceDebugComm(buffer)
                End If

            Else
                ' With bare CR line ends, CR becomes ';' and the text is split. Example:
                ' "\r12.3V\r\r>" becomes ";12.3V;;>", giving pieces "", "12.3V", "", ">"; blanks
                ' are skipped, "12.3V" is collected and ">" publishes it.
                buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.Cr, ";")
                Dim hold As String
                ' Local variable for processing.
                Dim words As String() = Split(buffer, ";")
                ' Split messagebuffer at semicolons.

                For Each hold In words
                    If Not String.IsNullOrWhiteSpace(hold) Then
                        If (Me.CurrentMode = enumModes.timeout) Then
                            mySerial.DiscardInBuffer()
                            Return
                        End If
                        ProcessResponse(hold)
                        RaiseEvent DeviceDebugComm(hold)
                    End If
                Next hold

            End If

        Catch ex As Exception
            RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Error: mySerial_DataReceived: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Polls the serial port in a tight loop until a CR LF '&gt;' terminator is found or the timer
    ''' sets timeout, then processes the reply lines as the async handler does. This path never
    ''' calls ResetTimer, so the limit covers the whole reply: with 20000 ms, a reply still
    ''' streaming after 20 s fails.
    ''' </summary>
    Private Function SerialReceiveDataBlocking() As Boolean

        Dim strMessage As String

        Dim nToRead As Integer
        Dim nResult As Integer
        ' An upper bound of -1 gives an empty array. nResult keeps its value between passes and is
        ' zeroed after each chunk is appended, so a chunk is appended only once.
        Dim byteResponse(-1) As Byte

        Dim bIsDebug As Boolean = False
        RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")

        Try
            ' ReceivedBytesThreshold stays at its default of 1 (Mono's SerialPort throws NotImplementedException on it).

            Do

                'Check for a Timeout
                If (Me.CurrentMode = enumModes.timeout) Then
                    RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Error: timeout - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
                    RaiseEvent DeviceDebugComm("SerialReceiveDataBlocking: Error: enumModes.timeout myStopwatch.ElapsedMilliseconds: [" & myStopwatch.ElapsedMilliseconds / 1000 & "]")
                    Return False
                End If

                'Get the data
                If (myConnectionStatus <> enumConnectionStatus.disconnected) Then
                    ' Assigning the mode raises DeviceMode on every pass of this loop, not only
                    ' when the mode changes. A timeout set by the timer is kept, so the check
                    ' above ends the loop on the next pass.
                    SyncLock myStopwatch
                        If Me.CurrentMode <> enumModes.timeout Then Me.CurrentMode = enumModes.receivingdata
                    End SyncLock
                End If

                'According to the docs if using ReceivedBytesThreshold watch for data itself, uses less cpu
                If (mySerial.BytesToRead > 0) Then
                    ' ReDim makes nToRead+1 elements, so the decode below, which takes Length-1
                    ' bytes, covers exactly the requested count.
                    nToRead = mySerial.BytesToRead
                    ReDim byteResponse(nToRead)
                    nResult = mySerial.Read(byteResponse, 0, nToRead)

                    If bIsDebug Then
                        Dim z As Integer
                        ' Debug-only dump, active when bIsDebug is set: each byte is shown as two
                        ' hex digits (10 becomes "0A") and as a character, with CR and LF shown as
                        ' \r and \n and other non-printables as '.'.
                        Dim strByteResponse As String = "SerialReceiveDataBlocking: nToRead: [" & nToRead & "] byteResponse: [0x"
                        Dim strByteResponseChar As String = "["
                        For z = 0 To nToRead - 1
                            If Len(Hex(byteResponse(z))) = 1 Then
                                strByteResponse += "0"
                            End If
                            strByteResponse += Hex(byteResponse(z))
                            Select Case byteResponse(z)
                                Case 32 To 126
                                    strByteResponseChar += Chr(byteResponse(z))
                                Case 13
                                    strByteResponseChar += "\r"
                                Case 10
                                    strByteResponseChar += "\n"
                                Case Else
                                    strByteResponseChar += "."
                            End Select
                        Next
                        strByteResponse += "]"
                        strByteResponseChar += "]"
                        RaiseEvent DeviceDebug(strByteResponse & " " & strByteResponseChar)
                    End If
                End If


                If (nResult > 0) Then
                    strReceiveBuffer += Encoding.ASCII.GetString(byteResponse, 0, byteResponse.Length - 1)
                    nResult = 0

                    If bIsDebug Then
                        Dim z As Integer
                        Dim strReceiveBufferDebug As String = "SerialReceiveDataBlocking: nToRead: [" & nToRead & "] Len(strReceiveBuffer): [" & Len(strReceiveBuffer) & "] strReceiveBuffer: ["
                        For z = 0 To Len(strReceiveBuffer) - 1
                            Select Case Asc(strReceiveBuffer.Substring(z, 1))
                                Case 32 To 126
                                    strReceiveBufferDebug += strReceiveBuffer.Substring(z, 1)
                                Case 13
                                    strReceiveBufferDebug += "\r"
                                Case 10
                                    strReceiveBufferDebug += "\n"
                                Case Else
                                    strReceiveBufferDebug += "."
                            End Select
                        Next
                        strReceiveBufferDebug += "]"
                        RaiseEvent DeviceDebug(strReceiveBufferDebug)
                    End If

                    ' Completion is tested only when no more bytes are pending, so a reply still
                    ' arriving keeps accumulating. Only a CR LF followed by '>' ends the loop; a
                    ' reply with bare CR before the prompt keeps polling until the timer sets
                    ' timeout.
                    If Not String.IsNullOrWhiteSpace(strReceiveBuffer) And mySerial.BytesToRead = 0 Then
                        Dim index As Integer = strReceiveBuffer.LastIndexOf(ControlChars.CrLf & ">")
                        If index > 0 Then
                            ' Keeps everything through the prompt and drops anything after it.
                            ' Example: "ATRV\r\n12.3V\r\n\r\n>" has its last "\r\n>" at index 13,
                            ' so 16 characters are kept, ending with '>'.
                            strReceiveBuffer = strReceiveBuffer.Substring(0, index + 3)
                            If bIsDebug Then
                                Dim z As Integer
                                Dim strReceiveBufferDebug As String = "SerialReceiveDataBlocking: Found: Len(strReceiveBuffer): [" & Len(strReceiveBuffer) & "] strReceiveBuffer: ["
                                For z = 0 To Len(strReceiveBuffer) - 1
                                    Select Case Asc(strReceiveBuffer.Substring(z, 1))
                                        Case 32 To 126
                                            strReceiveBufferDebug += strReceiveBuffer.Substring(z, 1)
                                        Case 13
                                            strReceiveBufferDebug += "\r"
                                        Case 10
                                            strReceiveBufferDebug += "\n"
                                        Case Else
                                            strReceiveBufferDebug += "."
                                    End Select
                                Next
                                strReceiveBufferDebug += "]"
                                RaiseEvent DeviceDebug(strReceiveBufferDebug)
                            End If
                            'Kill the Timer
                            QuitTimer()
                            strMessage = strReceiveBuffer
                            strReceiveBuffer = ""
                            Exit Do
                        End If
                    End If

                End If

            Loop

            'Remove echo
            If Left(strMessage, Len(strSendBuffer)) = strSendBuffer Then
                ' Example continued: removing "ATRV" leaves "\r\n12.3V\r\n\r\n>". The CR LF branch
                ' turns that into ";12.3V;;>", so "12.3V" is collected and ">" raises
                ' DeviceResponse("12.3V").
                strMessage = Mid(strMessage, Len(strSendBuffer) + 1)
            End If

            'Process Response
            If InStr(strMessage, ControlChars.Lf) > 0 Then

                'Response has multiple lines
                If InStr(strMessage, ControlChars.CrLf) > 0 Then

                    'Response has complete message
                    ' Replace CrLf in text with semicolons for processing.
                    strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.CrLf, ";")
                    'Split the messagebuffer up into its individual lines.
                    Dim hold As String
                    ' Local variable for processing.
                    Dim words As String() = Split(strMessage, ";")
                    ' Split messagebuffer at semicolons.

                    For Each hold In words
                        hold = Microsoft.VisualBasic.Replace(hold, ControlChars.CrLf, "")
                        If Not String.IsNullOrWhiteSpace(hold) Then
                            ' A timer firing during line processing returns False; SendData then
                            ' stops the timer and sets idle.
                            If (Me.CurrentMode = enumModes.timeout) Then
                                RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Error: timeout - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
                                Return False
                            End If
                            ProcessResponse(hold)
                            RaiseEvent DeviceDebugComm(hold)
                        End If
                    Next hold

                Else
                    strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.CrLf, "")
                    If (Me.CurrentMode = enumModes.timeout) Then
                        RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Error: timeout - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
                        Return False
                    End If
                    ProcessResponse(strMessage)
                    RaiseEvent DeviceDebugComm(strMessage)
                End If

            Else
                strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.Cr, ";")
                Dim hold As String
                ' Local variable for processing.
                Dim words As String() = Split(strMessage, ";")
                ' Split messagebuffer at semicolons.

                For Each hold In words
                    If Not String.IsNullOrWhiteSpace(hold) Then
                        If (Me.CurrentMode = enumModes.timeout) Then
                            RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Error: timeout - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
                            Return False
                        End If
                        ProcessResponse(hold)
                        RaiseEvent DeviceDebugComm(hold)
                    End If
                Next hold

            End If

            RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Success: timeout - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
            Return True

        Catch ex As Exception
            ' Any exception in the loop or in processing leaves the mode idle and reports
            ' RECEIVE_ERROR; the text already accumulated stays in strReceiveBuffer.
            RaiseEvent DeviceDebug("SerialReceiveDataBlocking: Error: ex.Message: [" & ex.Message & "]")
            Me.CurrentMode = enumModes.idle
            RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Error: SerialReceiveDataBlocking: " & ex.Message)
            Return False
        End Try

    End Function

    'TCPIP Code
    Private Sub mySocketwrench_OnConnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySocketwrench.OnConnect

    End Sub

    ''' <summary>
    ''' Marks the link closed and notifies listeners, so command methods refuse to send until a new
    ''' OpenComPort.
    ''' </summary>
    Private Sub mySocketwrench_OnDisconnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySocketwrench.OnDisconnect
        Me.CurrentMode = enumModes.port_not_open
        myConnectionStatus = enumConnectionStatus.disconnected
        RaiseEvent DeviceConnStatus(myConnectionStatus)
    End Sub

    ''' <summary>
    ''' Only the would-block code is ignored; any other error also sets port_not_open and
    ''' disconnected. Unlike OnDisconnect, DeviceConnStatus is not raised here.
    ''' </summary>
    Private Sub mySocketwrench_OnError(ByVal sender As Object, ByVal e As SocketWrench.ErrorEventArgs) Handles mySocketwrench.OnError
        Select Case e.[Error]
            Case CType(10035, SocketWrench.ErrorCode) 'operation would block
                Exit Sub
            Case Else

        End Select
        RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Socketwrench_OnError: " & e.Description)
        Me.CurrentMode = enumModes.port_not_open
        myConnectionStatus = enumConnectionStatus.disconnected
    End Sub

    Private Sub mySocketwrench_OnTimeout(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySocketwrench.OnTimeout

    End Sub

    ''' <summary>
    ''' Event-driven socket counterpart of mySerial_DataReceived: it reads everything available,
    ''' restarts the timer until the text ends with '&gt;', then strips the echo and feeds the lines
    ''' to ProcessResponse.
    ''' </summary>
    Private Sub mySocketWrench_OnRead(sender As Object, e As System.EventArgs) Handles mySocketwrench.OnRead

        'Check for a Timeout
        If (Me.CurrentMode = enumModes.timeout) Then
            ' On timeout the socket itself is disconnected, unlike the serial handler, which only
            ' flushes its input.
            mySocketwrench.Disconnect()
            Return
        End If
        If (myConnectionStatus <> enumConnectionStatus.disconnected) Then
            Me.CurrentMode = enumModes.receivingdata
        End If

        ' Make sure there's data available
        If mySocketwrench.Peek() < 1 Then Return
        Try
            ' Read the available data into the buffer
            Dim cbRead As Integer
            Dim strResponse As String
            Do
                ' Reads in chunks of up to 256 characters until Read returns zero or less, so one
                ' event drains all the data currently available.
                cbRead = mySocketwrench.Read(strResponse, 256)
                If cbRead > 0 Then
                    strReceiveBuffer += strResponse
                End If
            Loop Until cbRead < 1

            Dim buffer As String
            ' Same completion rule as the serial async path: the accumulated text must end with
            ' '>', and each partial chunk restarts the timer.
            If Not (Right(strReceiveBuffer, 1) = ">") Then
                'Reset timer
                ResetTimer()
                Return
            End If

            'Kill the Timer
            QuitTimer()
            buffer = strReceiveBuffer
            strReceiveBuffer = ""

            'Remove echo
            If Left(buffer, Len(strSendBuffer)) = strSendBuffer Then
                buffer = Mid(buffer, Len(strSendBuffer) + 1)
            End If

            'Process Response
            If InStr(buffer, ControlChars.Lf) > 0 Then

                'Response has multiple lines
                If InStr(buffer, ControlChars.CrLf) > 0 Then

                    'Response has complete message
                    ' Replace CrLf in text with semicolons for processing.
                    buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.CrLf, ";")
                    'Split the messagebuffer up into its individual lines.
                    Dim hold As String
                    ' Local variable for processing.
                    Dim words As String() = Split(buffer, ";")
                    ' Split messagebuffer at semicolons.

                    For Each hold In words
                        hold = Microsoft.VisualBasic.Replace(hold, ControlChars.CrLf, "")
                        If Not String.IsNullOrWhiteSpace(hold) Then
                            If (Me.CurrentMode = enumModes.timeout) Then
                                mySocketwrench.Disconnect()
                                Return
                            End If
                            ProcessResponse(hold)
                            RaiseEvent DeviceDebugComm(hold)
                        End If
                    Next hold

                Else

                    buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.CrLf, "")
                    If (Me.CurrentMode = enumModes.timeout) Then
                        mySocketwrench.Disconnect()
                        Return
                    End If
                    ProcessResponse(buffer)
                    RaiseEvent DeviceDebugComm(buffer)

                End If


            Else
                buffer = Microsoft.VisualBasic.Replace(buffer, ControlChars.Cr, ";")
                Dim hold As String
                ' Local variable for processing.
                Dim words As String() = Split(buffer, ";")
                ' Split messagebuffer at semicolons.

                For Each hold In words
                    If Not String.IsNullOrWhiteSpace(hold) Then
                        If (Me.CurrentMode = enumModes.timeout) Then
                            mySocketwrench.Disconnect()
                            Return
                        End If
                        ProcessResponse(hold)
                        RaiseEvent DeviceDebugComm(hold)
                    End If
                Next hold

            End If


        Catch ex As Exception
            Me.CurrentMode = enumModes.idle
            RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Error: SocketWrench_DataReceived: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Blocking socket read loop. Each Read waits up to the socket Timeout set at open. Chunks
    ''' without a trailing '&gt;' restart the command timer, so here the limit is on silence between
    ''' chunks. The finished reply is split and processed like the other paths.
    ''' </summary>
    Private Function SocketWrenchReceiveDataBlocking() As Boolean

        Try

            Dim strMessage As String
            Dim strResponse As String = ""

            Do

                'Check for a Timeout
                If (Me.CurrentMode = enumModes.timeout) Then
                    Return False
                End If

                'Get the data
                If (myConnectionStatus <> enumConnectionStatus.disconnected) Then
                    Me.CurrentMode = enumModes.receivingdata
                End If

                ' Read the data from the socket
                Dim cbRead As Integer = mySocketwrench.Read(strResponse, 256)


                ' -1 signals a library error; the exception carries LastErrorString to the catch
                ' below.
                If (cbRead = -1) Then
                    Throw New Exception(mySocketwrench.LastErrorString)
                End If

                If (cbRead > 0) Then
                    strReceiveBuffer += strResponse
                    ' Whitespace-only accumulations neither restart nor stop the timer; the loop
                    ' just reads again.
                    If Not String.IsNullOrWhiteSpace(strReceiveBuffer) Then
                        If Not (Right(strReceiveBuffer, 1) = ">") Then
                            'Reset timer
                            ResetTimer()
                        Else
                            'Kill the Timer
                            QuitTimer()
                            strMessage = strReceiveBuffer
                            strReceiveBuffer = ""
                            Exit Do
                        End If
                    End If
                End If

            Loop

            'Remove echo
            If Left(strMessage, Len(strSendBuffer)) = strSendBuffer Then
                strMessage = Mid(strMessage, Len(strSendBuffer) + 1)
            End If

            'Process Response
            If InStr(strMessage, ControlChars.Lf) > 0 Then

                'Response has multiple lines
                If InStr(strMessage, ControlChars.CrLf) > 0 Then

                    'Response has complete message
                    ' Replace CrLf in text with semicolons for processing.
                    strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.CrLf, ";")
                    'Split the messagebuffer up into its individual lines.
                    Dim hold As String
                    ' Local variable for processing.
                    Dim words As String() = Split(strMessage, ";")
                    ' Split messagebuffer at semicolons.

                    For Each hold In words
                        hold = Microsoft.VisualBasic.Replace(hold, ControlChars.CrLf, "")
                        If Not String.IsNullOrWhiteSpace(hold) Then
                            If (Me.CurrentMode = enumModes.timeout) Then
                                Return False
                            End If
                            ProcessResponse(hold)
                            RaiseEvent DeviceDebugComm(hold)
                        End If
                    Next hold

                Else
                    strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.CrLf, "")
                    If (Me.CurrentMode = enumModes.timeout) Then
                        Return False
                    End If
                    ProcessResponse(strMessage)
                    RaiseEvent DeviceDebugComm(strMessage)
                End If

            Else
                strMessage = Microsoft.VisualBasic.Replace(strMessage, ControlChars.Cr, ";")
                Dim hold As String
                ' Local variable for processing.
                Dim words As String() = Split(strMessage, ";")
                ' Split messagebuffer at semicolons.

                For Each hold In words
                    If Not String.IsNullOrWhiteSpace(hold) Then
                        If (Me.CurrentMode = enumModes.timeout) Then
                            Return False
                        End If
                        ProcessResponse(hold)
                        RaiseEvent DeviceDebugComm(hold)
                    End If
                Next hold

            End If

            Return True

        Catch ex As Exception
            ' A socket failure that happens after the timer set timeout returns False without
            ' DeviceError, so one timeout is reported only through DeviceTimeOut.
            If (Me.CurrentMode = enumModes.timeout) Then
                Return False
            End If
            RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Error: SocketWrenchReceiveDataBlocking: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one command line and, unless Asynchronous, waits for and processes the full reply.
    ''' True means written and, when blocking, fully processed. In asynchronous mode it returns True
    ''' right after writing, and the reply arrives later through DeviceResponse.
    ''' </summary>
    Private Function SendData(ByVal strData As String, Optional ByVal AddLineFeed As Boolean = False) As Boolean

        RaiseEvent DeviceDebug("SendData:")
        ' Saved before anything else so every receive path can strip this text when the device
        ' echoes it back.
        strSendBuffer = strData

        Select Case m_TypeofInterface
            Case enumInterface.Serial

                'Check to make sure port is open
                If mySerial.IsOpen = False Then
                    Me.CurrentMode = enumModes.port_not_open
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error: Port not open.")
                    SendData = False
                    Exit Function
                End If

                'Send command
                Try
                    ' Leftover bytes from an earlier reply or timeout are dropped so they are not
                    ' read as the start of this reply; strReceiveBuffer itself is not cleared
                    ' here.
                    mySerial.DiscardInBuffer()
                    mySerial.DiscardOutBuffer()

                    ' Only a send made while the mode is waitingforresponse starts the timer. Each
                    ' command wrapper sets that mode just before calling, so a send in any other
                    ' mode is written without a timeout.
                    Select Case Me.CurrentMode
                        Case enumModes.waitingforresponse
                            RaiseEvent DeviceDebugComm(strData)
                            If AddLineFeed Then
                                mySerial.Write(strData & ControlChars.CrLf)
                            Else
                                mySerial.Write(strData & ControlChars.Cr)
                            End If
                            StartTimer()
                        Case Else
                            RaiseEvent DeviceDebugComm(strData)
                            If AddLineFeed Then
                                mySerial.Write(strData & ControlChars.CrLf)
                            Else
                                mySerial.Write(strData & ControlChars.Cr)
                            End If
                    End Select

                Catch
                    Me.CurrentMode = enumModes.idle
                    RaiseEvent DeviceError(enumErrorCodes.SEND_ERROR, "Error sending data.")
                    SendData = False
                    Return SendData
                End Try

                'Gather Response
                If Not bAsynchronous Then
                    Dim bRetVal As Boolean

                    ' The blocking path runs only here; in asynchronous mode control returns at
                    ' once and the DataReceived handler finishes the exchange.
                    RaiseEvent DeviceDebug("SendData: Calling SerialReceiveDataBlocking - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")
                    bRetVal = SerialReceiveDataBlocking()
                    RaiseEvent DeviceDebug("SendData: Done Calling SerialReceiveDataBlocking - bRetVal: [" & bRetVal & "] - Me.CurrentMode: [" & DecodeCurrentMode(Me.CurrentMode) & "]")


                    ' A failed or timed-out receive stops any timer and forces idle, so the next
                    ' command is not refused by the idle check.
                    If Not bRetVal Then
                        QuitTimer()
                        Me.CurrentMode = enumModes.idle
                        SendData = False
                        Exit Function
                    End If

                End If

            ' Same flow as the serial case, but a write result of -1 is turned into an exception.
            ' The timer is started before that check, so the catch stops it.
            Case enumInterface.TCPIP

                'Check to make sure port is open
                If mySocketwrench.IsConnected = False Then
                    Me.CurrentMode = enumModes.port_not_open
                    RaiseEvent DeviceError(enumErrorCodes.PORT_ERROR, "Error: Socket not open.")
                    SendData = False
                    Exit Function
                End If

                'Send command
                Dim iResult As Integer
                Try
                    Select Case Me.CurrentMode
                        Case enumModes.waitingforresponse
                            RaiseEvent DeviceDebugComm(strData)
                            If AddLineFeed Then
                                iResult = mySocketwrench.Write(strData & ControlChars.CrLf)
                            Else
                                iResult = mySocketwrench.Write(strData & ControlChars.Cr)
                            End If
                            StartTimer()
                            If iResult = -1 Then
                                Throw New Exception(mySocketwrench.LastErrorString)
                            End If
                        Case Else
                            RaiseEvent DeviceDebugComm(strData)
                            If AddLineFeed Then
                                iResult = mySocketwrench.Write(strData & ControlChars.CrLf)
                            Else
                                iResult = mySocketwrench.Write(strData & ControlChars.Cr)
                            End If
                            If iResult = -1 Then
                                Throw New Exception(mySocketwrench.LastErrorString)
                            End If
                    End Select

                Catch ex As Exception
                    QuitTimer()
                    Me.CurrentMode = enumModes.idle
                    RaiseEvent DeviceError(enumErrorCodes.SEND_ERROR, "Error sending data.")
                    SendData = False
                    Exit Function
                End Try

                ' Blocking socket receive; a False result restores idle the same way as the serial
                ' path.
                If Not bAsynchronous Then

                    If Not SocketWrenchReceiveDataBlocking() Then
                        QuitTimer()
                        Me.CurrentMode = enumModes.idle
                        SendData = False
                        Exit Function
                    End If

                End If

        End Select

        ' Also reached when the interface type matches neither case, so a send before any
        ' OpenComPort returns True with nothing written.
        SendData = True

    End Function

    ''' <summary>
    ''' Classifies one reply line. Error texts raise DeviceError and may set the fatal flag, "TS:"
    ''' lines feed the timestamp fields, and other lines are collected until a lone '&gt;' publishes
    ''' them. Error lines, except "CLOSE PROTOCOL" and "&lt;", are not added to the published
    ''' response.
    ''' </summary>
    Public Sub ProcessResponse(ByVal strResponse As String)

        Try

            ' Select Case True evaluates the cases in order and runs only the first that is True,
            ' so order sets priority; more specific texts must stay above the broader ones they
            ' contain.
            Select Case True
                Case UCase(strResponse).Contains("BUFFER FULL")
                    RaiseEvent DeviceError(enumErrorCodes.BUFFER_FULL, "Buffer Full.")
                    bFatalError = True
                Case UCase(strResponse).Contains("BUS BUSY")
                    RaiseEvent DeviceError(enumErrorCodes.BUS_BUSY, "Bus Busy.")
                    bFatalError = True
                ' "<DATA ERROR" is caught here as a non-fatal DATA_ERROR before the broader "DATA
                ' ERROR" case below. Example: "<DATA ERROR" is not fatal, but "41 0C DATA ERROR"
                ' gives DATA_ERROR_FATAL and sets the flag.
                Case UCase(strResponse).Contains("<DATA ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.DATA_ERROR, "Data Error.")
                ' This check is case-sensitive and comes before "DATA ERROR". The exact text gives
                ' the non-fatal ECU_RESP_ERROR, while "FAST ECU RESPONSE DATA ERROR" in capitals
                ' skips it and lands on the fatal DATA ERROR case.
                Case strResponse.Contains("Fast ECU Response Data Error")
                    RaiseEvent DeviceError(enumErrorCodes.ECU_RESP_ERROR, "Fast ECU Response Data Error") 'This is not fatal  
                Case UCase(strResponse).Contains("DATA ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.DATA_ERROR_FATAL, "Data Error.")
                    bFatalError = True
                Case UCase(strResponse).Contains("FB ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.FB_ERROR, "Feedback Error.")
                    bFatalError = True
                    'Add Low Voltage errors
                Case UCase(strResponse).Contains("LV RESET")
                    RaiseEvent DeviceError(enumErrorCodes.LV_RESET, "Low Voltage Error.")
                    bFatalError = True
                Case strResponse.Contains("PID no Data, ISO KWP P2 Timeout")
                    RaiseEvent DeviceError(enumErrorCodes.ISO_KWP_P2_TIMEOUT, "PID no Data, ISO KWP P2 Timeout") 'This is not fatal  
                ' The upper-cased "PID no Data, ISO KWP P2 Timeout" also contains "NO DATA"; only
                ' its earlier, case-sensitive case keeps it non-fatal.
                Case UCase(strResponse).Contains("NO DATA")
                    RaiseEvent DeviceError(enumErrorCodes.NO_DATA, "No Data.")
                    If Not (bIgnoreNoData) Then
                        bFatalError = True
                    End If
                ' Only the '<' form is non-fatal here. A line reading "RX ERROR" without '<' falls
                ' through to the "ERR" catch-all below and sets the fatal flag.
                Case UCase(strResponse).Contains("<RX ERROR")
                    'CYCLING CHANGES - after EDC table change bFatalError = True (not processing further)
                    RaiseEvent DeviceError(enumErrorCodes.RECEIVE_ERROR, "Receive Error.")
                Case UCase(strResponse).Contains("STOPPED")
                    RaiseEvent DeviceError(enumErrorCodes.STOPPED, "Stopped.")
                    bFatalError = True
                Case UCase(strResponse).Contains("UNABLE TO CONNECT")
                    RaiseEvent DeviceError(enumErrorCodes.UNABLE_TO_CONNECT, "Unable to Connect.")
                    bFatalError = True
                Case UCase(strResponse).Contains("SEARCH PROTOCOL FAIL")
                    RaiseEvent DeviceError(enumErrorCodes.UNABLE_TO_CONNECT, "Unable to Connect.")
                    bFatalError = True
                Case strResponse.Contains("Start_From_Hi")
                    RaiseEvent DeviceError(enumErrorCodes.START_FROM_HI, "Start From Hi") 'This is not fatal and occurs frequently when Diagbox is trying to connect 
                    ' Non-fatal cases leave the flag alone, so a fatal line earlier in the same
                    ' reply stays fatal. Example: "BUS BUSY" followed by "W1_ERROR" leaves
                    ' FatalError True.
                    'Add for displaying the received pulse frames error in text box  
                Case strResponse.Contains("PWM VPW EOF Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_VPW_EOF_ERROR, "PWM VPW EOF Error") 'This is not fatal  
                Case strResponse.Contains("PWM_SOF_Hi_Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_SOF_HI_ERROR, "PWM SOF Hi Error") 'This is not fatal  
                Case strResponse.Contains("VPW_SOF_Hi_Error")
                    RaiseEvent DeviceError(enumErrorCodes.VPW_SOF_HI_ERROR, "VPW SOF Hi Error") 'This is not fatal  
                Case strResponse.Contains("PWM_SOF_Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_SOF_ERROR, "PWM SOF Error") 'This is not fatal  
                Case strResponse.Contains("PWM Data Pulse Width Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_DATA_ERROR, "PWM Data Pulse Width Error") 'This is not fatal  
                Case strResponse.Contains("EOD_Hi_Level")
                    RaiseEvent DeviceError(enumErrorCodes.EOD_HI_LEVEL, "EOD Hi Level") 'This is not fatal  
                Case strResponse.Contains("VPW_Low_Data_error")
                    RaiseEvent DeviceError(enumErrorCodes.VPW_LOW_DATA_ERROR, "VPW Low Data error") 'This is not fatal  
                Case strResponse.Contains("VPW_Hi_Data_error")
                    RaiseEvent DeviceError(enumErrorCodes.VPW_HI_DATA_ERROR, "VPW Hi Data error") 'This is not fatal  
                Case strResponse.Contains("PWM Hi Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_HI_ERROR, "PWM Hi Error") 'This is not fatal  
                Case strResponse.Contains("PWM One Low Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_ONE_LOW_ERROR, "PWM One Low Error") 'This is not fatal  
                Case strResponse.Contains("PWM Zero Low Error")
                    RaiseEvent DeviceError(enumErrorCodes.PWM_ZERO_LOW_ERROR, "PWM Zero Low Error") 'This is not fatal  
                ' The W1 to W4 and P2 checks ignore case, but most of the pulse and framing checks
                ' above compare exact case. Example: "pwm hi error" in lower case misses "PWM Hi
                ' Error" and ends at the fatal "ERR" case.
                Case UCase(strResponse).Contains("W1_ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.W1_ERROR, "W1 Error") 'This is not fatal  
                Case UCase(strResponse).Contains("W2_ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.W2_ERROR, "W2 Error") 'This is not fatal  
                Case UCase(strResponse).Contains("W3_ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.W3_ERROR, "W3 Error") 'This is not fatal  
                Case UCase(strResponse).Contains("W4_ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.W4_ERROR, "W4 Error") 'This is not fatal  
                Case UCase(strResponse).Contains("P2_ERROR")
                    RaiseEvent DeviceError(enumErrorCodes.P2_ERROR, "P2 Error") 'This is not fatal  
                Case strResponse.Contains("Sync_Data_Error")
                    RaiseEvent DeviceError(enumErrorCodes.SYNC_DATA_ERROR, "Sync Data Error") 'This is not fatal  
                Case strResponse.Contains("KeyWord1_Error")
                    RaiseEvent DeviceError(enumErrorCodes.KEYWORD1_ERROR, "KeyWord1 Error") 'This is not fatal  
                Case strResponse.Contains("KeyWord2_Error")
                    RaiseEvent DeviceError(enumErrorCodes.KEYWORD2_ERROR, "KeyWord2 Error") 'This is not fatal  
                Case strResponse.Contains("Address_Error")
                    RaiseEvent DeviceError(enumErrorCodes.ADDRESS_ERROR, "Address Error") 'This is not fatal  
                Case strResponse.Contains("Start_Bit_Error")
                    RaiseEvent DeviceError(enumErrorCodes.START_BIT_ERROR, "Start Bit Error") 'This is not fatal  
                Case strResponse.Contains("Stop_Bit_Error")
                    RaiseEvent DeviceError(enumErrorCodes.STOP_BIT_ERROR, "Stop Bit Error") 'This is not fatal  
                Case strResponse.Contains("Fast ECU Response Time Out")
                    RaiseEvent DeviceError(enumErrorCodes.ECU_RESP_TIME_OUT, "Fast ECU Response Time Out") 'This is not fatal  
                ' Besides raising CLOSE_PROTOCOL, the line is kept in the response buffer, so it
                ' also appears in the next DeviceResponse. The fatal flag is not set.
                Case UCase(strResponse).Contains("CLOSE PROTOCOL")
                    RaiseEvent DeviceError(enumErrorCodes.CLOSE_PROTOCOL, "Close Protocol")
                    strResponseBuffer += "  " & strResponse
                ' Catch-all for any remaining line containing "ERR" in any case, such as "ERROR3"
                ' or "CAN ERROR". It reports UNABLE_TO_CONNECT with a generic message and is
                ' fatal.
                Case UCase(strResponse).Contains(UCase("ERR")) 'changed from old PC Firmware "CAN ERROR" to "ERROR<n>"
                    RaiseEvent DeviceError(enumErrorCodes.UNABLE_TO_CONNECT, "Unknown Internal Error")
                    bFatalError = True

                ' Spaces are removed and the text after the last "TS:" is parsed as hexadecimal
                ' and scaled by 0.0000002. Example: "TS: 00 95" becomes "TS:0095", then 0x95 is
                ' 149, and 149 × 0.0000002 gives 0.0000298. Timestamp lines never reach the
                ' response buffer.
                Case UCase(strResponse).Contains(UCase("TS:"))
                    '0090 0095 
                    strResponse = strResponse.Replace(" ", "")
                    ' The first stamp after ResetRXTimeStamp(True) becomes the TX stamp and flips
                    ' the flag; every later one is appended to the RX list.
                    If bRXTimeStamp = False Then
                        bRXTimeStamp = True
                        Try
                            ' Text that is not hex, or too long for Int32 (more than eight hex
                            ' digits), throws and stores 0, and the flag still flips.
                            dblTXTimeStamp = (Convert.ToInt32(strResponse.Substring(strResponse.LastIndexOf(UCase("TS:")) + 3), 16)) * (0.0000002)
                        Catch ex As Exception
                            dblTXTimeStamp = 0
                        End Try
                    Else
                        Try
                            listRXTimeStamp.Add((Convert.ToInt32(strResponse.Substring(strResponse.LastIndexOf(UCase("TS:")) + 3), 16)) * (0.0000002))
                        Catch ex As Exception
                            listRXTimeStamp.Add(0)
                        End Try
                    End If

                ' Progress lines of this kind are dropped: no error, and nothing is collected.
                Case strResponse.Contains("Please wait")
                    ''Please wait: testing all protocols"
                Case Else
                    ' These compare the whole line, so ">" must arrive as its own line; a line
                    ' that merely ends in '>' is collected as data.
                    Select Case strResponse
                        Case ">"
                            Me.CurrentMode = enumModes.idle
                            ' Trim removes only the outer spaces. Example: lines "41 0C 1A F8" and
                            ' "41 0D 00" accumulate as "  41 0C 1A F8  41 0D 00" and are published
                            ' as "41 0C 1A F8  41 0D 00".
                            RaiseEvent DeviceResponse(Trim(strResponseBuffer))
                            strResponseBuffer = ""
                        ' A lone "?" is fatal and is not collected, so the following '>' publishes
                        ' whatever data came before it.
                        Case "?"
                            'ERROR - Command not understood.
                            RaiseEvent DeviceError(enumErrorCodes.COMMAND_NOT_UNDERSTOOD, "Command not understood.")
                            bFatalError = True
                        ' The '<' line both raises RETRY_FLASH and is collected, so firmware
                        ' flashing code sees it in the error event and in the response.
                        Case "<"
                            RaiseEvent DeviceError(enumErrorCodes.RETRY_FLASH, "RF")
                            strResponseBuffer += "  " & strResponse
                        Case Else
                            strResponseBuffer += "  " & strResponse
                    End Select
            End Select

        Catch ex As Exception
            ' Exceptions, including ones thrown by DeviceError or DeviceResponse handlers, are
            ' only logged; the rest of that line's handling is skipped and the caller's loop
            ' continues.
            RaiseEvent DeviceDebug("ProcessResponse: Error: ex.Message: [" & ex.Message & "]")
        End Try

    End Sub

    ''CURRENTLY AT the end of REsponse ">" (intended ELM Device)
    Public Function SendATCommand() As Boolean
        RaiseEvent DeviceDebug("SendATCommand: strATCommand: [" & strATCommand & "]")
        ' Sends the raw text of ATCommand with no WEPBoard check, so it goes out on either board.
        ' The debug line shows it in capitals, but SendData receives it unchanged.
        If Me.CurrentMode = enumModes.idle Then

            RaiseEvent DeviceDebug("Cmd: " & UCase(strATCommand))
            Me.CurrentMode = enumModes.waitingforresponse
            SendATCommand = SendData(strATCommand, False)
        Else
            RaiseEvent DeviceDebug("SendATCommand: Error: Me.CurrentMode: [" & CurrentMode & "]")
            SendATCommand = False
        End If
    End Function

    Public Function VersionID() As Boolean
        ' The board check comes before the mode check, so on a WEP board this returns False even
        ' when idle, and raises INVALID_COMMAND.
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            VersionID = False
        Else
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Version ID")
                Me.CurrentMode = enumModes.waitingforresponse
                VersionID = SendData("ATI", False)
            Else
                VersionID = False
            End If
        End If
    End Function

    ''' <summary>
    ''' No board check, and WEPInternalVersionID below sends the same command text; the two differ
    ''' only in their debug label.
    ''' </summary>
    Public Function WEPVersionID() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: WEP Version ID")
            Me.CurrentMode = enumModes.waitingforresponse
            WEPVersionID = SendData("BDTV", False)
        Else
            WEPVersionID = False
        End If
    End Function
    Public Function WEPInternalVersionID() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: WEPInternalVersionID")
            Me.CurrentMode = enumModes.waitingforresponse
            WEPInternalVersionID = SendData("BDTV", False)
        Else
            WEPInternalVersionID = False
        End If
    End Function

    'firmaware Updation for WEP board 
    Public Function FlashFirmware() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Flash Firmware")
            Me.CurrentMode = enumModes.waitingforresponse
            ' Like the other wrappers, this needs idle and leaves the mode waitingforresponse
            ' until the reply's '>' line, or a failure, restores idle.
            FlashFirmware = SendData("BDDL", False)
        Else
            FlashFirmware = False
        End If
    End Function

    'sending each line of firmware file after new line characters are removed from the Firmware file
    Public Function FlashFirmwareData(ByVal strFirmwareLine As String) As Boolean

        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: SendData")
            Me.CurrentMode = enumModes.waitingforresponse
            ' The only wrapper that sends with CR LF. Because of the idle check, each firmware
            ' line must finish its reply before the next call is accepted.
            FlashFirmwareData = SendData(strFirmwareLine, True)
        Else
            FlashFirmwareData = False
        End If
    End Function

    Public Function WEPHardwareID() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: WEP Hardware ID")
            Me.CurrentMode = enumModes.waitingforresponse
            WEPHardwareID = SendData("BDID", False)
        Else
            WEPHardwareID = False
        End If
    End Function

    Public Function StoreDeviceDescription(ByVal strDeviceDescription As String) As Boolean

        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Store Device Description")
            Me.CurrentMode = enumModes.waitingforresponse
            ' No board check; the description is appended directly after the prefix with no
            ' separator.
            StoreDeviceDescription = SendData("STS@1" & strDeviceDescription, False)
        Else
            StoreDeviceDescription = False
        End If

    End Function

    Public Function ReadDeviceDescription() As Boolean
        'Allows to print more details
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            ReadDeviceDescription = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Device Description")
                Me.CurrentMode = enumModes.waitingforresponse
                ReadDeviceDescription = SendData("AT@1", False)
            Else
                ReadDeviceDescription = False
            End If

        End If
    End Function

    Public Function StoreDeviceIdentifier(ByVal strDeviceIdentifier As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            StoreDeviceIdentifier = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Store Device Identifier")
                Me.CurrentMode = enumModes.waitingforresponse
                StoreDeviceIdentifier = SendData("AT@3" & strDeviceIdentifier, False)
            Else
                StoreDeviceIdentifier = False
            End If
        End If
    End Function

    Public Function ReadDeviceIdentifier() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            ReadDeviceIdentifier = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: ReadDevice Identifier")
                Me.CurrentMode = enumModes.waitingforresponse
                ReadDeviceIdentifier = SendData("AT@2", False)
            Else
                ReadDeviceIdentifier = False
            End If
        End If
    End Function

    Public Function CalibrateVoltage(ByVal strVoltage As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            CalibrateVoltage = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Calibrate Voltage")
                Me.CurrentMode = enumModes.waitingforresponse
                CalibrateVoltage = SendData("ATCV " & strVoltage, False)
            Else
                CalibrateVoltage = False
            End If
        End If
    End Function

    Public Function ReadVoltage() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read Voltage")
            Me.CurrentMode = enumModes.waitingforresponse
            ' Works on both boards by choosing the command prefix instead of refusing on a WEP
            ' board.
            If bWEPBoard Then
                ReadVoltage = SendData("BDRV", False)
            Else
                ReadVoltage = SendData("ATRV", False)
            End If
        Else
            ReadVoltage = False
        End If
    End Function

    ''' <summary>
    ''' This and the following ST and BD read commands have no board check and send the same text
    ''' whichever board is set.
    ''' </summary>
    Public Function ReadDeviceHardwareID() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read Device Hardware ID")
            Me.CurrentMode = enumModes.waitingforresponse
            ReadDeviceHardwareID = SendData("STDI", False)
        Else
            ReadDeviceHardwareID = False
        End If
    End Function

    Public Function ReadFirmwareID() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read Firmware ID")
            Me.CurrentMode = enumModes.waitingforresponse
            ReadFirmwareID = SendData("STI", False)
        Else
            ReadFirmwareID = False
        End If
    End Function

    Public Function ReadDeviceManufacturer() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read Device Manufacturer")
            Me.CurrentMode = enumModes.waitingforresponse
            ReadDeviceManufacturer = SendData("STMFR", False)
        Else
            ReadDeviceManufacturer = False
        End If
    End Function

    Public Function ReadDeviceSerialNumber() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read Device Serial Number")
            Me.CurrentMode = enumModes.waitingforresponse
            ReadDeviceSerialNumber = SendData("STSN", False)
        Else
            ReadDeviceSerialNumber = False
        End If
    End Function

    Public Function ReadWEPSerialNumber() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read WEP Serial Number")
            Me.CurrentMode = enumModes.waitingforresponse
            ReadWEPSerialNumber = SendData("BDSNR", False)
        Else
            ReadWEPSerialNumber = False
        End If
    End Function

    Private Function CalcBaudRateDivisor(ByVal strBaudRate As String) As String

        ' Matching is exact text, so "38400 " with a trailing space or "38,400" falls to Case
        ' Else.
        Select Case strBaudRate
            Case "19200"
                CalcBaudRateDivisor = "D0"
            Case "38400"
                CalcBaudRateDivisor = "68"
            Case "57600"
                CalcBaudRateDivisor = "45"
            Case "115200"
                CalcBaudRateDivisor = "23"
            Case "230400"
                CalcBaudRateDivisor = "11"
            Case "500000"
                CalcBaudRateDivisor = "08"
            ' An unlisted rate leaves the result Nothing. Example: "9600" makes SetBaudRate send
            ' "ATBRD " with nothing after it.
            Case Else
        End Select

    End Function

    Public Function SetBaudRate(ByVal strTryBaudRate As String) As Boolean
        'Incorrect command, used to set SETBAUDRATETRY
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetBaudRate = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Baud Rate to " & strTryBaudRate)
                Me.CurrentMode = enumModes.waitingforresponse
                ' Only the device is told; the BaudRate property and the open SerialPort keep
                ' their old rate until changed separately.
                SetBaudRate = SendData("ATBRD " & CalcBaudRateDivisor(strTryBaudRate), False)
            Else
                SetBaudRate = False
            End If
        End If
    End Function

    Public Function SetBaudRateTimeout(ByVal strBaudRateTimeout As String) As Boolean
        'Incorrect command, used to set init tiemout, also SETBAUDRATETIMEOUT
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetBaudRateTimeout = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Baud Rate Timeout")
                Me.CurrentMode = enumModes.waitingforresponse
                SetBaudRateTimeout = SendData("ATBRT " & strBaudRateTimeout, False)
            Else
                SetBaudRateTimeout = False
            End If
        End If
    End Function

    ''' <summary>
    ''' With echo on, the device repeats the command first, and each receive path strips it only
    ''' when the reply starts with exactly the text in strSendBuffer.
    ''' </summary>
    Public Function SetEcho(ByVal bOn As Boolean) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetEcho = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Echo = " & bOn.ToString)
                Me.CurrentMode = enumModes.waitingforresponse
                If bOn = True Then
                    SetEcho = SendData("ATE1", False)
                Else
                    SetEcho = SendData("ATE0", False)
                End If
            Else
                SetEcho = False
            End If
        End If
    End Function
    Public Function SetHeaders(ByVal bOn As Boolean) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetHeaders = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Headers = " & bOn.ToString)
                Me.CurrentMode = enumModes.waitingforresponse
                If bOn = True Then
                    SetHeaders = SendData("ATH1", False)
                Else
                    SetHeaders = SendData("ATH0", False)
                End If
            Else
                SetHeaders = False
            End If
        End If
    End Function
    Public Function SetDefaults() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetDefaults = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Defaults")
                Me.CurrentMode = enumModes.waitingforresponse
                SetDefaults = SendData("ATD", False)
            Else
                SetDefaults = False
            End If
        End If
    End Function

    Public Function WarmStart() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            WarmStart = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Warm Start")
                Me.CurrentMode = enumModes.waitingforresponse
                WarmStart = SendData("ATWS", False)
            Else
                WarmStart = False
            End If
        End If
    End Function
    Public Function ForgetEvents() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            ForgetEvents = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Forget Events")
                Me.CurrentMode = enumModes.waitingforresponse
                ForgetEvents = SendData("ATFE", False)
            Else
                ForgetEvents = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Waitingforresponse makes SendData start the timer, and the blocking read then collects the
    ''' reset reply.
    ''' </summary>
    Public Function ResetAll() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            ResetAll = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Reset All")
                Me.CurrentMode = enumModes.waitingforresponse 'previous code was idle
                ResetAll = SendData("ATZ", False)
            Else
                ResetAll = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Line ends matter to SerialReceiveDataBlocking: it finishes only on CR LF before '&gt;', so
    ''' replies with bare CR line ends run until the timer sets timeout.
    ''' </summary>
    Public Function SetLinefeeds(ByVal bOn As Boolean) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetLinefeeds = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Linefeeds = " & bOn.ToString)
                Me.CurrentMode = enumModes.waitingforresponse
                If bOn = True Then
                    SetLinefeeds = SendData("ATL1", False)
                Else
                    SetLinefeeds = SendData("ATL0", False)
                End If
            Else
                SetLinefeeds = False
            End If
        End If
    End Function

    Public Function SetMemory(ByVal bOn As Boolean) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetMemory = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Memory = " & bOn.ToString)
                Me.CurrentMode = enumModes.waitingforresponse
                If bOn = True Then
                    SetMemory = SendData("ATM1", False)
                Else
                    SetMemory = SendData("ATM0", False)
                End If
            Else
                SetMemory = False
            End If
        End If
    End Function

    Public Function ProgrammableParameters() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            ProgrammableParameters = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Read Programmable Parameters")
                Me.CurrentMode = enumModes.waitingforresponse
                ProgrammableParameters = SendData("ATPPS", False)
            Else
                ProgrammableParameters = False
            End If
        End If
    End Function

    Public Function EnableParameter(ByVal strParameter As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            EnableParameter = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Enable Parameter = " & strParameter)
                Me.CurrentMode = enumModes.waitingforresponse
                EnableParameter = SendData("ATPP " & strParameter & " ON", False)
            Else
                EnableParameter = False
            End If
        End If
    End Function

    Public Function DisableParameter(ByVal strParameter As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            DisableParameter = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Disable Parameter = " & strParameter)
                Me.CurrentMode = enumModes.waitingforresponse
                DisableParameter = SendData("ATPP " & strParameter & " OFF", False)
            Else
                DisableParameter = False
            End If
        End If
    End Function

    ''' <summary>
    ''' On a WEP board the BD form is sent instead of refusing; the protocol text follows one space.
    ''' </summary>
    Public Function SetProtocolandSave(ByVal strProtocol As String) As Boolean

        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Set Protocol and Save: Protocol = " & strProtocol)
            Me.CurrentMode = enumModes.waitingforresponse
            If bWEPBoard Then
                SetProtocolandSave = SendData("BDSP " & strProtocol, False)
            Else
                SetProtocolandSave = SendData("ATSP " & strProtocol, False)
            End If
        Else
            SetProtocolandSave = False
        End If

    End Function

    Public Function SetProtocoltoAutoandSave(ByVal strProtocol As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            SetProtocoltoAutoandSave = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Set Protocol to Auto and Save: Protocol = " & strProtocol)
                Me.CurrentMode = enumModes.waitingforresponse
                SetProtocoltoAutoandSave = SendData("ATSP A " & strProtocol, False)
            Else
                SetProtocoltoAutoandSave = False
            End If
        End If
    End Function

    Public Function TryProtocol(ByVal strProtocol As String) As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            TryProtocol = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Try Protocol = " & strProtocol)
                Me.CurrentMode = enumModes.waitingforresponse
                TryProtocol = SendData("ATTP  " & strProtocol, False)
            Else
                TryProtocol = False
            End If
        End If
    End Function

    Public Function TryProtocolwithAutoSearch(ByVal strProtocol As String) As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Try Protocol with Auto Search = " & strProtocol)
            Me.CurrentMode = enumModes.waitingforresponse
            TryProtocolwithAutoSearch = SendData("ATTP A " & strProtocol, False)
        Else
            TryProtocolwithAutoSearch = False
        End If
    End Function

    ''' <summary>
    ''' On a WEP board it sends BDPC when OldFirmware is set; otherwise it sends nothing, restores
    ''' idle and reports True. Other boards send ATPC.
    ''' </summary>
    Public Function ProtocolClose() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Protocol Close")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)
            If bWEPBoard Then
                If bOldFirmware Then 'temporary code this allow PC interface to support old WEP Firmware for protocol close command
                    ProtocolClose = SendData("BDPC", False)
                Else
                    RaiseEvent DeviceDebug("Cmd: Protocol Close is deprecated...")
                    Me.CurrentMode = enumModes.idle
                    ProtocolClose = True
                End If
            Else
                ProtocolClose = SendData("ATPC", False)
            End If
        Else
            ' When not idle, nothing is sent and the result is the board flag, True on a WEP board
            ' and False otherwise.
            ProtocolClose = bWEPBoard
        End If
    End Function

    Public Function DescribeCurrentProtocol() As Boolean
        If bWEPBoard Then
            RaiseEvent DeviceError(enumErrorCodes.INVALID_COMMAND, "AT commands not allowed!")
            DescribeCurrentProtocol = False
        Else
            'Protect typing to ELM device
            If Me.CurrentMode = enumModes.idle Then
                RaiseEvent DeviceDebug("Cmd: Describe Current Protocol")
                Me.CurrentMode = enumModes.waitingforresponse
                DescribeCurrentProtocol = SendData("ATDP", False)
            Else
                DescribeCurrentProtocol = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Like ReadVoltage, chooses the BD or AT form by board instead of refusing.
    ''' </summary>
    Public Function DescribeCurrentProtocolbyNumber() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Describe Current Protocol by Number")
            Me.CurrentMode = enumModes.waitingforresponse
            If bWEPBoard Then
                DescribeCurrentProtocolbyNumber = SendData("BDDPN", False)
            Else
                DescribeCurrentProtocolbyNumber = SendData("ATDPN", False)
            End If
        Else
            DescribeCurrentProtocolbyNumber = False
        End If
    End Function

    Public Function TurnOffBattery() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Turn Off Li Battery")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)
            TurnOffBattery = SendData("BDBAT", False)
        Else
            TurnOffBattery = False
        End If
    End Function

    Public Function ReadISOKeyWords() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Read ISO and KWP2000 key words")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)
            ' Reads the WEPBoard property, which returns the same field the other methods test
            ' directly.
            If WEPBoard Then
                ReadISOKeyWords = SendData("BDKW", False)
            Else
                ReadISOKeyWords = SendData("ATKW", False)
            End If
        Else
            ReadISOKeyWords = False
        End If
    End Function

    ''' <summary>
    ''' The three time stamp counter commands have no board check.
    ''' </summary>
    Public Function EnableTimeStampCounter() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Enable Time Stamp Counter")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)

            EnableTimeStampCounter = SendData("BDTSQ1", False)
        Else
            EnableTimeStampCounter = False
        End If
    End Function

    Public Function DisableTimeStampCounter() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Disable Time Stamp Counter")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)

            DisableTimeStampCounter = SendData("BDTSQ0", False)
        Else
            DisableTimeStampCounter = False
        End If
    End Function

    ''' <summary>
    ''' Only the device counter is reset; the local TX stamp and RX list are cleared through
    ''' ResetRXTimeStamp.
    ''' </summary>
    Public Function ResetTimeStampCounter() As Boolean
        'Protect typing to ELM device
        If Me.CurrentMode = enumModes.idle Then
            RaiseEvent DeviceDebug("Cmd: Reset Time Stamp Counter")
            Me.CurrentMode = enumModes.waitingforresponse    'Added to call Process Response when the Diag device sends the closing reply in the same serial buffer (EdcData.kwp)

            ResetTimeStampCounter = SendData("BDTSC", False)
        Else
            ResetTimeStampCounter = False
        End If
    End Function

    ''' <summary>
    ''' Busy-waits on DateAndTime.Timer, seconds since midnight, while calling DoEvents so window
    ''' messages keep flowing. Example: Delay(1) returns after about one second. ByRef still accepts
    ''' a literal, because VB passes a temporary copy.
    ''' </summary>
    Public Sub Delay(ByRef dblTimeInSeconds As Double)
        Dim tmr As Double

        tmr = DateAndTime.Timer + dblTimeInSeconds
        Do While DateAndTime.Timer < tmr
            ' DoEvents lets other event handlers run during the wait, including ones that call
            ' back into this class.
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Sub

    ''' <summary>
    ''' Encodes as UTF-8, while every receive path decodes incoming bytes as ASCII.
    ''' </summary>
    Public Function StrToByteArray(ByVal str As String) As Byte()
        Dim utf8Encoding As New System.Text.UTF8Encoding()
        Return utf8Encoding.GetBytes(str)
    End Function

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a named mode; DecodeCurrentMode shows it as "0".
    ''' </summary>
    Enum enumModes
        port_not_open = 1
        idle
        waitingforresponse
        timeout
        receivingdata
    End Enum

    ''' <summary>
    ''' Values are explicit through INVALID_COMMAND = 18; the rest count on from there, so
    ''' START_FROM_HI is 19 and BAD_HEADER is 48. Inserting a member in the middle renumbers every
    ''' member after it.
    ''' </summary>
    Public Enum enumErrorCodes
        COMMAND_NOT_UNDERSTOOD = 1
        BUFFER_FULL = 2
        BUS_BUSY = 3
        BUS_ERROR = 4
        CAN_ERROR = 5
        DATA_ERROR_FATAL = 6
        DATA_ERROR = 7
        ERRxx = 8
        FB_ERROR = 9
        LV_RESET = 10
        NO_DATA = 11
        CAN_RX_ERROR = 12
        STOPPED = 13
        UNABLE_TO_CONNECT = 14
        PORT_ERROR = 15
        SEND_ERROR = 16
        RECEIVE_ERROR = 17
        INVALID_COMMAND = 18
        START_FROM_HI
        PWM_VPW_EOF_ERROR
        PWM_SOF_HI_ERROR
        VPW_SOF_HI_ERROR
        PWM_SOF_ERROR
        PWM_DATA_ERROR
        EOD_HI_LEVEL
        VPW_LOW_DATA_ERROR
        VPW_HI_DATA_ERROR
        PWM_HI_ERROR
        PWM_ONE_LOW_ERROR
        PWM_ZERO_LOW_ERROR
        W1_ERROR
        W2_ERROR
        W3_ERROR
        W4_ERROR
        P2_ERROR
        SYNC_DATA_ERROR
        KEYWORD1_ERROR
        KEYWORD2_ERROR
        ADDRESS_ERROR
        START_BIT_ERROR
        STOP_BIT_ERROR
        ECU_RESP_TIME_OUT
        ECU_RESP_ERROR
        ISO_KWP_P2_TIMEOUT
        CLOSE_PROTOCOL
        RETRY_FLASH
        UnknownError
        BAD_HEADER
    End Enum

    Public Enum enumVehicleConnectionStatus
        unknown = -1
        disconnected = 0
        connected = 1
    End Enum

    Public Enum enumConnectionStatus
        unknown = -1
        disconnected = 0
        connected = 1
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the zero default of m_TypeofInterface before any OpenComPort
    ''' matches neither member.
    ''' </summary>
    Public Enum enumInterface
        Serial = 1
        TCPIP = 2
    End Enum

End Class
