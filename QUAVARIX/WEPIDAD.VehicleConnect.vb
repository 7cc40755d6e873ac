Imports System.ComponentModel
Imports System.Threading
Imports SGS.Testcom

Imports System.Windows.Forms
Imports System.ServiceModel

Imports System.Math
Imports System.Management

Imports QUAVARIX.DADServiceReferences


Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD
#Region "Init Functions"


#End Region

#Region " IDAD Interface Implementation "


    '
    Private Function VehicleConnect(ByVal Protocol As Integer, Optional ByVal SkipSecondInit As Boolean = False) As SGS.Testcom.CommunicationResult Implements SGS.Testcom.IDAD.VehicleConnect
        ' The steps below run strictly in sequence, and each later step relies on myCommResult and
        ' myDADStringResponse having been filled in by the response handler of the step before it.
        Dim myStatus As Boolean
        Dim intResult As Short
        Try
            WriteToDebug("VehicleConnect: Protocol.ToString: [" & Protocol.ToString & "]")
            ' The wait limit is raised only for the duration of this connect; both the normal exit
            ' and the Finally block put intMaxWaitTime back, so an early Return cannot leave the
            ' long timeout in place.
            myELMComm.MaxWaitTime = TIME_OUT 'set max wait time to the vehicle connect wait time defined by the constant.

            ' Each command is wrapped in Try/Finally with AddHandler before it and RemoveHandler
            ' after it. Without that pairing, a handler could stay attached after an exception,
            ' and later DeviceResponse events would also reach this step's handler.
            Try ' difference between found or timeout, which resets after resetall
                WriteToDebug("VehicleConnect: Calling myELMComm.WEPBoard")
                ' When the board reports WEPBoard, the ResetAll command is skipped entirely.
                ' RemoveHandler in the Finally block is still harmless, because removing a handler
                ' that was never added has no effect.
                If myELMComm.WEPBoard = True Then
                    'do nothing
                Else
                    AddHandler myELMComm.DeviceResponse, AddressOf ResetAllResponse
                    WriteToDebug("VehicleConnect: Calling myELMComm.ResetAll")
                    myStatus = myELMComm.ResetAll
                    If myStatus = False Then WriteToDebug("Reset All Command Failed!")
                End If
            Finally
                RemoveHandler myELMComm.DeviceResponse, AddressOf ResetAllResponse
            End Try

            ' If the ResetAll handler recorded a result, that stored result ends the connect.
            ' Otherwise Reset is run, and any nonzero result from it also returns at once.
            If myDADStringResponse.CommResultSet Then
                Return myCommResult
            Else

                myCommResult = Reset().CommResult

                If myCommResult Then
                    Return myCommResult
                End If
            End If

            ' Every command step requires the interface to be Idle. A busy interface gives
            ' DADError rather than sending an overlapping command.
            If myELMComm.CurrentMode = clsELMComm.enumModes.Idle Then
                'command can start
            Else
                Return CommunicationResult.DADError
            End If

            '//////////////////////////////////////////////////////////////////////////
            '//////////// Step 1. VERSION_ID
            '//////////////////////////////////////////////////////////////////////////
            Try
                AddHandler myELMComm.DeviceResponse, AddressOf VersionIDResponse
                If myELMComm.WEPBoard = True Then
                    myStatus = myELMComm.WEPVersionID
                    If myStatus = False Then WriteToDebug("Version ID Command Failed!")
                Else
                    myStatus = myELMComm.VersionID
                    If myStatus = False Then WriteToDebug("Version ID Command Failed!")
                End If
            Finally
                RemoveHandler myELMComm.DeviceResponse, AddressOf VersionIDResponse
            End Try

            ' A nonzero CommResult left by the version handler stops the connect before any
            ' protocol is set.
            If myDADStringResponse.CommResult Then Return myDADStringResponse.CommResult

            'Check for and deal with problematic protocol AUTO on Tacomas
            If bTacomaProblem Then
                WriteToDebug("Possible Toyota Tacoma problem detected. Setting protocol to 0 (AUTO)")
                Protocol = 0
                bTacomaProblem = False
            End If

            If myELMComm.CurrentMode = clsELMComm.enumModes.Idle Then
                '//////////////////////////////////////////////////////////////////////////
                '//////////// Step 2. SET_PROTOCOL____h______SAVE
                '//////////////////////////////////////////////////////////////////////////
                Try
                    AddHandler myELMComm.DeviceResponse, AddressOf SetProtocolandSaveResponse
                    WriteToDebug("VehicleConnect: Calling myELMComm.SetProtocolandSave(" & Protocol.ToString & ")")
                    ' The protocol number is sent as its decimal text; for example, Protocol = 6
                    ' is sent as "6". A False status here is treated as fatal, unlike the version
                    ' and header steps, which only log their failures.
                    myStatus = myELMComm.SetProtocolandSave(Protocol.ToString)
                    If myStatus = False Then
                        WriteToDebug("Set Protocol to h and Save Failed!")
                        Return CommunicationResult.DADError
                    Else
                        WriteToDebug("VehicleConnect: Done calling myELMComm.SetProtocolandSave(" & Protocol.ToString & ")")
                    End If
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf SetProtocolandSaveResponse
                End Try
            Else
                Return CommunicationResult.DADError
            End If

            ' Any nonzero result stored by the set-protocol handler returns here.
            If myCommResult Then
                Return myCommResult
            End If

            '//////////////////////////////////////////////////////////////////////////
            '//////////// Step 2.5 SET HEADERS ON IF MC-5 SYDERIO CARD
            '//////////////////////////////////////////////////////////////////////////
            If myELMComm.CurrentMode = clsELMComm.enumModes.Idle Then
                Try
                    ' Headers are turned on only for non-WEP boards. DADDiagnosticDataResponse
                    ' later chooses its parsing path from bHeadersOn.
                    If myELMComm.WEPBoard = True Then
                        'do nothing
                    Else
                        AddHandler myELMComm.DeviceResponse, AddressOf SetHeadersResponse

                        myStatus = myELMComm.SetHeaders(True)
                        If myStatus = False Then WriteToDebug("Set Headers Command Failed!")
                    End If
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf SetHeadersResponse
                End Try

                If myDADStringResponse.CommResultSet Then
                    Return myCommResult
                End If
            Else
                Return CommunicationResult.DADError
            End If

            '//////////////////////////////////////////////////////////////////////////
            '//////////// Step 3. Detect Diagnostic Bus
            '//////////////////////////////////////////////////////////////////////////
            dictJ1979Responses.Clear()

            ' This request object is kept in myJ1979Request, and RequestDADDiagnosticData reuses
            ' it later to build its commands.
            myJ1979Request = New clsJ1979

            ' The first bus probe is service 1, PID 0, built as an AT command string. Its reply is
            ' only stored by TempDADDiagnosticDataResponse and is not decoded yet.
            myELMComm.ATCommand = myJ1979Request.RequestDADDiagnosticData(&H1, 0)
            Try
                AddHandler myELMComm.DeviceResponse, AddressOf TempDADDiagnosticDataResponse

                'example: MS_CAN (CAN-Pins 3+11): Functional Addressing:
                '             65 91 0A 00 00 18
                myStatus = myELMComm.SendATCommand
                If myStatus = False Then WriteToDebug("Send Command Failed!")
            Finally
                RemoveHandler myELMComm.DeviceResponse, AddressOf TempDADDiagnosticDataResponse
            End Try

            If myCommResult Then Return myCommResult

            '////

            Try
                AddHandler myELMComm.DeviceResponse, AddressOf DescribeCurrentProtocolbyNumberResponse
                ' The handler for this command is expected to fill strProtocolName, which the
                ' keyword check and the second request below both depend on.
                myStatus = myELMComm.DescribeCurrentProtocolbyNumber()
                If myStatus = False Then WriteToDebug("Describe Current Protocol Failed!")
            Finally
                RemoveHandler myELMComm.DeviceResponse, AddressOf DescribeCurrentProtocolbyNumberResponse
            End Try

            If myCommResult Then Return myCommResult

            ' Key words are read only for the three protocol names that BARProtocolNameToNumber
            ' maps to 3, 4 and 5.
            If strProtocolName = "I914" Or strProtocolName = "KWPS" Or strProtocolName = "KWPF" Then
                Try
                    AddHandler myELMComm.DeviceResponse, AddressOf ReadISOKeyWordsResponse
                    myStatus = myELMComm.ReadISOKeyWords
                    If myStatus = False Then WriteToDebug("Read ISO Keywords Failed!")
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf ReadISOKeyWordsResponse
                End Try
            End If

            Dim UseTimeStampCounter As Boolean
            ' The setting defaults to "1", so the time-stamp counter is used unless it is
            ' configured to something other than 1.
            UseTimeStampCounter = (GetDouble("InterfaceModule", "UseTimeStamp", "1", "Unknown") = 1)
            ' Firmware flagged as old skips the time-stamp commands altogether, whatever the
            ' setting says.
            If Not myELMComm.OldFirmware Then
                If UseTimeStampCounter = True Then
                    myELMComm.ResetTimeStampCounter()
                    myELMComm.EnableTimeStampCounter()
                End If
            End If

            'This second call to DAD Diag Data takes care of the D1's that pop up...
            If SkipSecondInit = True Then
                DADDiagnosticDataResponse(strTempResponse)
            Else
                ' The second service 1 / PID 0 request goes through the full decoding handler.
                ' GetLastError clears the error as it reads it, so the NO_DATA check below
                ' consumes that error.
                intResult = RequestDADDiagnosticData(&H1, 0)
                ' The comparison is case-sensitive against "ICAN29bt500", so only that exact
                ' spelling of the name sets the flag for the next attempt.
                If GetLastError = clsELMComm.enumErrorCodes.NO_DATA And strProtocolName = "ICAN29bt500" Then
                    WriteToDebug("Possible Tacoma problem (DAD thinks vehicle is 29 bit CAN). Allow auto on next try.")
                    bTacomaProblem = True
                End If
            End If

            myELMComm.MaxWaitTime = intMaxWaitTime
            ' The result returned is whatever the last response handler left in myCommResult.
            Return myCommResult

        Catch ex As Exception
            ' Any exception in the steps above is reported only as DADError; the exception text
            ' itself is not logged.
            WriteToDebug("VehicleConnect: Unhandled Exception!!")
            Return CommunicationResult.DADError
        Finally
            myELMComm.MaxWaitTime = intMaxWaitTime
        End Try
    End Function

#End Region

#Region " Properties "
    '
    'Properties for I_DAD specific to this class (of WEPIDAD)
    '

    'CheckLincolnJagGlitch
    'if this is a Jaguar or Lincoln
    '1LNHM86S	Jaguar	X-Type	2002-2007
    '1LNHM87A	Jaguar	X-Type	2007
    '1LNFM87A	Jaguar	X-Type	2007
    '1LNHM86S	Jaguar	S-Type	2002-2007
    '1LNHM87A	Jaguar	S-Type	2007
    '1LNFM87A	Jaguar	S-Type	2007
    '1LNHM86S	Lincoln	LS	2000-2006
    '1LNHM87A	Lincoln	LS	2007-2008
    '1LNFM87A	Lincoln	LS	2007-2008

    '1LNHM86S	Lincoln	LS	2000-2006
    '1LNHM87A	Lincoln	LS	2007-2008
    '1LNFM86S	Lincoln	LS	2000-2006
    '1LNFM87A	Lincoln	LS	2007-2008

    '1LNHM86S	Jaguar	S-Type	2002-2007
    '1LNHM87A	Jaguar	S-Type	2007-2008

    '1LNHM86S	Jaguar	X-Type	2002-2007
    '1LNHM87A	Jaguar	X-Type	2007-2008
    Private Function CheckLincolnJagGlitch() As Boolean

        ' The result starts as False, and only one of the Like patterns below can change it.
        CheckLincolnJagGlitch = False

        ' In each pattern, "?" matches exactly one character, so logVINMask must be exactly 17
        ' characters long. The first eight characters and the tenth must match literally, while
        ' the ninth and the last seven may be anything. A value of 16 characters matches no
        ' pattern and gives False.
        If logVINMask Like "SAJDA01C?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01D?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01D?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01C?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM86S?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNFM87A?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM86S?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNFM87A?Y???????" Then
            CheckLincolnJagGlitch = True

        ElseIf logVINMask Like "SAJDA01C?Y???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01D?Y???????" Then
            CheckLincolnJagGlitch = True

            '2007UP
        ElseIf logVINMask Like "SAJDA01C?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01D?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01N?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01P?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM86S?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM86S?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01C?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01D?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01N?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01P?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01D?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01N?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01P?1???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01C?1???????" Then
            CheckLincolnJagGlitch = True
            '2008UP
        ElseIf logVINMask Like "1LNHM86S?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01N?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01P?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA03N?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA03P?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01N?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJFA01P?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM86S?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "1LNHM87A?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01N?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA01P?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA03N?2???????" Then
            CheckLincolnJagGlitch = True
        ElseIf logVINMask Like "SAJDA03P?2???????" Then
            CheckLincolnJagGlitch = True
        End If
    End Function
    Private Function CheckforUpdateandFlashFirmware() As Boolean
        Dim strFirmwareToSend() As String
        ' Three device queries must all succeed in order: reset, serial number, and firmware
        ' version. They fill logDADSerial, logDADFirmwareVersion and
        ' logDADInternalFirmwareVersion, which are sent to the update service.
        myCommResult = Reset().CommResult
        If myCommResult <> CommunicationResult.Success Then
            CheckforUpdateandFlashFirmware = False
            Exit Function
        End If
        myCommResult = GetSerialNumber().CommResult
        If myCommResult <> CommunicationResult.Success Then
            Return False

        End If
        myCommResult = GetFirmwareVersion().CommResult
        If myCommResult <> CommunicationResult.Success Then
            Return False

        End If
        Try
            ' A WCF binding with transport security is built in code, so no configuration file is
            ' needed. Its timeouts are 5 minutes for open, close and send, and 10 minutes for
            ' receive.
            Dim myBinding As New WSHttpBinding(SecurityMode.Transport)
            myBinding.Name = "WSHttpBinding_IWEPDADLoggingService"
            myBinding.CloseTimeout = New TimeSpan(0, 5, 0)
            myBinding.OpenTimeout = New TimeSpan(0, 5, 0)
            myBinding.ReceiveTimeout = New TimeSpan(0, 10, 0)
            myBinding.SendTimeout = New TimeSpan(0, 5, 0)
            myBinding.BypassProxyOnLocal = False
            myBinding.TransactionFlow = False
            myBinding.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
            ' &H80000 is 524288 bytes. The quotas below use 524288 for string content and &H4000,
            ' which is 16384, for arrays and the name table.
            myBinding.MaxBufferPoolSize = &H80000
            myBinding.MaxReceivedMessageSize = 2000000
            myBinding.MessageEncoding = WSMessageEncoding.Text
            myBinding.TextEncoding = New System.Text.UTF8Encoding
            myBinding.UseDefaultWebProxy = True
            myBinding.AllowCookies = False
            Dim quotas As New System.Xml.XmlDictionaryReaderQuotas
            quotas.MaxDepth = 32
            quotas.MaxStringContentLength = &H80000
            quotas.MaxArrayLength = &H4000
            quotas.MaxBytesPerRead = 4096
            quotas.MaxNameTableCharCount = &H4000
            myBinding.ReaderQuotas = quotas
            Dim myEndpointAddress As New EndpointAddress(New Uri("https://service.example/DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc/wsHTTPSEndPoint"), EndpointIdentity.CreateDnsIdentity("localhost"), New System.ServiceModel.Channels.AddressHeader(-1) {})
            QUAVARIXLogService = New QUAVARIX.DADServiceReferences.QUAVARIXLoggingServiceClient(myBinding, myEndpointAddress)
            Dim myResult As New FirmwareUpdate
            ' The service is called with the serial number and both firmware versions. A Nothing
            ' reply means there is nothing to flash, and the function returns False.
            myResult = QUAVARIXLogService.UpdateFirmware(logDADSerial, logDADFirmwareVersion, logDADInternalFirmwareVersion)
            If myResult Is Nothing Then
                Return False
            End If

            ' The firmware text is split into lines on CRLF. Text ending in CRLF produces a final
            ' empty element; for example, "A" & vbCrLf & "B" & vbCrLf splits into three elements,
            ' the last of them empty.
            strFirmwareToSend = Split(myResult.Firmware, vbCrLf)

            Dim myStatus As Boolean
            ' An empty port string from DetectDADPort means no device was found, and the function
            ' returns False without flashing.
            If DetectDADPort() <> vbNullString Then

                If myELMComm.CurrentMode = clsELMComm.enumModes.Idle Then
                    'command can start
                Else
                    Return False
                End If
                Try
                    AddHandler myELMComm.DeviceResponse, AddressOf FlashFirmwareResponse
                    ' This command only starts flash mode. The data lines follow one by one, and
                    ' the same handler watches both the start command and the data lines.
                    myStatus = myELMComm.FlashFirmware()
                    If myStatus = False Then
                        Return False
                    End If
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf FlashFirmwareResponse
                End Try
                If myDADStringResponse.CommResultSet Then
                    Return False
                End If

                ' Length - 1 is logged so that the trailing empty element left by the final CRLF
                ' is not counted as a line.
                WriteToDebug("Send Firmware: Number of lines to write: " + (strFirmwareToSend.Length - 1).ToString)
                For i = 0 To strFirmwareToSend.Length - 1
                    ' Blank and whitespace-only lines are skipped and never sent to the device.
                    If Not String.IsNullOrWhiteSpace(strFirmwareToSend(i)) Then 'there was a CRLF at the end line
                        Try
                            AddHandler myELMComm.DeviceResponse, AddressOf FlashFirmwareResponse
                            Dim intTries As Integer = 0
                            Do
                                ' LastError is cleared before each attempt, so the retry test sees
                                ' only the error raised by this attempt.
                                LastError = Nothing
                                myELMComm.FlashFirmwareData(strFirmwareToSend(i))
                                intTries += 1
                            Loop While GetLastError = clsELMComm.enumErrorCodes.RETRY_FLASH And intTries < 5 'this command can be repeated on no response, up to five tries...
                            If GetLastError = clsELMComm.enumErrorCodes.RETRY_FLASH Then Return False
                        Finally
                            RemoveHandler myELMComm.DeviceResponse, AddressOf FlashFirmwareResponse
                        End Try

                        ' A result recorded by the handler for any line aborts the whole flash
                        ' with False.
                        If myDADStringResponse.CommResultSet Then
                            Return False
                        End If

                    End If
                Next
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Select Case True takes the first Case whose test is True, and every test is a
    ''' case-insensitive substring check via UCase. For example, "ican11bt500" becomes "ICAN11BT500"
    ''' and returns 6. A name that matches nothing returns 0, the same value as "AUTO".
    ''' </summary>
    Private Function BARProtocolNameToNumber(ByVal strProtocolName As String) As Integer
        Select Case True
            Case UCase(strProtocolName).Contains("JPWM1850") : Return 1 'SAE J1850 PWM (41.6 kbaud) ( >=v2.1 only ) 
            Case UCase(strProtocolName).Contains("JVPW1850") : Return 2 'SAE J1850 VPW (10.4 kbaud) 
            Case UCase(strProtocolName).Contains("I914") : Return 3 'ISO 9141-2 (5 baud init, 10.4 kbaud) 
            Case UCase(strProtocolName).Contains("KWPS") : Return 4 'ISO 14230-4 KWP (5 baud init, 10.4 kbaud) 
            Case UCase(strProtocolName).Contains("KWPF") : Return 5 'ISO 14230-4 KWP (fast init, 10.4 kbaud) 
            Case UCase(strProtocolName).Contains("ICAN11BT500") : Return 6 'ISO 15765-4 CAN (11 bit ID, 500 kbaud) 
            Case UCase(strProtocolName).Contains("ICAN29BT500") : Return 7 'ISO 15765-4 CAN (29 bit ID, 500 kbaud) 
            Case UCase(strProtocolName).Contains("ICAN11BT250") : Return 8 'ISO 15765-4 CAN (11 bit ID, 250 kbaud) ( >=v2.0 only ) 
            Case UCase(strProtocolName).Contains("ICAN29BT250") : Return 9 'ISO 15765-4 CAN (29 bit ID, 250 kbaud) ( >=v2.0 only ) 
            Case UCase(strProtocolName).Contains("AUTO") : Return 0 'Search all protocols ( >=v2.1 only ) 
            Case Else
                Return 0 '"Search all protocols ( >=v2.1 only )"
        End Select
    End Function
    ''' <summary>
    ''' The function returns True once the command has been sent, not when data arrives; decoding
    ''' happens in DADDiagnosticDataResponse, which runs from the DeviceResponse event.
    ''' </summary>
    Private Function RequestDADDiagnosticData(ByVal SID As Byte, ByVal PID As Byte) As Boolean

        ' Time stamps are reset so that the RX time stamps line up with the responses to this
        ' command, indexed from 0.
        myELMComm.ResetRXTimeStamp = True 'reset the responses when new command is sent

        ' Services 3, 4, 7 and 10 are built without a PID byte, and the loopback PID is recorded
        ' as 0 for them. Every other SID sends the PID that was passed in.
        If SID = 3 Or SID = 4 Or SID = 7 Or SID = 10 Then
            myELMComm.ATCommand = myJ1979Request.RequestDADDiagnosticDataNoPID(SID)
            LoopbackSID = SID
            LoopbackPID = 0
        Else
            myELMComm.ATCommand = myJ1979Request.RequestDADDiagnosticData(SID, PID)
            LoopbackSID = SID
            LoopbackPID = PID
        End If
        Try
            AddHandler myELMComm.DeviceResponse, AddressOf DADDiagnosticDataResponse

            ' VehicleTimeout is set before sending and remains the result unless the response
            ' handler replaces it, so receiving no reply counts as a timeout.
            myCommResult = CommunicationResult.VehicleTimeout 'response not found
            If myELMComm.SendATCommand = False Then

                WriteToDebug("Send Command Failed!")
                myCommResult = CommunicationResult.DADError
                Return False
            End If
        Finally
            RemoveHandler myELMComm.DeviceResponse, AddressOf DADDiagnosticDataResponse
        End Try

        Return True
        'the clean... part happens in the callback
    End Function

    ''' <summary>
    ''' This does the same as RequestDADDiagnosticData but sends several PIDs in one command. It
    ''' does not set the loopback SID and PID or reset the RX time stamps.
    ''' </summary>
    Private Function RequestDADDiagnosticDataMultiPID(ByVal SID As Byte, ByVal PID() As Byte) As Boolean

        myELMComm.ATCommand = myJ1979Request.RequestDADDiagnosticDataMultiPID(SID, PID)
        Try
            AddHandler myELMComm.DeviceResponse, AddressOf DADDiagnosticDataResponse

            myCommResult = CommunicationResult.VehicleTimeout 'response not found
            If myELMComm.SendATCommand = False Then

                WriteToDebug("Send Command Failed!")
                myCommResult = CommunicationResult.DADError
                Return False
            End If
        Finally
            RemoveHandler myELMComm.DeviceResponse, AddressOf DADDiagnosticDataResponse
        End Try

        Return True
        'the clean... part happens in the callback
    End Function
    Private Sub TempDADDiagnosticDataResponse(ByVal strResponse As String)
        ' The raw reply is stored without being decoded, so that VehicleConnect can decode it
        ' later when SkipSecondInit is True.
        strTempResponse = strResponse
    End Sub


    Private Sub DADDiagnosticDataResponse(ByVal strResponse As String)
        ' The handler detaches itself on its first call, so only the first DeviceResponse after a
        ' request is processed here, even before the caller's Finally block runs.
        RemoveHandler myELMComm.DeviceResponse, AddressOf DADDiagnosticDataResponse

        ' A null or whitespace reply leaves myCommResult as the caller preset it, for example
        ' VehicleTimeout.
        If String.IsNullOrWhiteSpace(strResponse) Then
            Exit Sub

        End If
        If bLoopbackEnabled Then
            Dim myResponse As String
            Try
                ' When loopback is enabled, the service reply replaces the device response if it
                ' is not blank; a blank reply keeps the device response.
                myResponse = QUAVARIXLoopbackService.LoopBack2(logDADSerial, logVINMask, LoopbackSID, LoopbackPID, strResponse)
                If Not String.IsNullOrWhiteSpace(myResponse) Then
                    strResponse = myResponse
                End If
            Catch ex As Exception
                ' Any failure of the loopback call turns loopback off for every later response,
                ' not only this one.
                bLoopbackEnabled = False 'first time only
            End Try
        End If

        WriteToSerialLog(myELMComm.TXTimeStamp.ToString("N4") & ",TX," & strProtocolName & "," & myELMComm.ATCommand)
        Try
            ' Responses are separated by two spaces. Each non-blank piece is logged with the RX
            ' time stamp at the same index, where the index counts only non-blank pieces.
            Dim strLogResponses As List(Of String) = Split(strResponse, "  ").ToList()
            Dim i As Integer = 0
            For Each strresp As String In strLogResponses
                If Trim(strresp) <> "" Then
                    WriteToSerialLog(myELMComm.RXTimeStamp(i).ToString("N4") & ",RX," & strProtocolName & "," & Trim(strresp))
                    i += 1
                End If
            Next

        Catch ex As Exception
            ' If any per-response log line fails, the whole response is logged once with a zero
            ' time stamp instead.
            WriteToSerialLog("00.00000,RX," & strProtocolName & "," & strResponse)
        End Try

        WriteToDebug(myELMComm.ATCommand & " Response: " & strResponse)
        Dim strResponses As List(Of String) = Split(strResponse, "  ").ToList()
        ' Repeated identical lines are collapsed for non-CAN protocols only; on the four CAN
        ' names, duplicate lines are kept. The check uses the exact mixed-case spellings.
        If strProtocolName <> "ICAN11bt500" And strProtocolName <> "ICAN29bt500" And strProtocolName <> "ICAN11bt250" And strProtocolName <> "ICAN29bt250" Then
            strResponses = strResponses.Distinct.ToList
        End If
        ' Split always returns at least one element, so reading index 0 is valid even for a reply
        ' without any two-space separator.
        If InStr(strResponses(0), "SEARCHING...") <> 0 Then strResponses.RemoveAt(0)
        If Not bHeadersOn Then ' only occurs if V7.1.14+ and headers ON
            'ITS NO HEADER TIME BABY!!!!
            Dim intECU As Byte() = {1}
            For Each strResp As String In strResponses
                Try
                    If dictJ1979Responses.ContainsKey(intECU) Then
                        myJ1979Response = dictJ1979Responses.Item(intECU)

                    Else
                        myJ1979Response = New clsJ1979
                        ' The IsCAN flag is copied from the kind of decoder currently in use.
                        If TypeOf myDecoderFactory Is clsDecodeISO15765 Then
                            myJ1979Response.IsCAN = True
                        End If
                        myJ1979Response.ECU = intECU
                        dictJ1979Responses.Add(intECU, myJ1979Response)
                    End If
                    CleanAndLoadDataStringintoJ1979(strResp, myJ1979Response)
                    myJ1979Response.DecodeJ1979Data()
                Catch ex As Exception
                    ' A line that fails to load or decode is reported as BAD_HEADER, and the loop
                    ' moves on to the next line.
                    HandleErrors(clsELMComm.enumErrorCodes.BAD_HEADER, "DADDiagnosticDataResponse: " & ex.Message)
                End Try
                intECU = {CByte(intECU(0) + 1)} 'the next ECU, as a new key
            Next
        Else

            For Each strResp As String In strResponses
                If Not myELMComm.WEPBoard Then
                    ' On non-WEP boards, 29-bit CAN lines have all spaces removed before decoding;
                    ' for example, " 18 DA " becomes "18DA".
                    If strProtocolName = "ICAN29bt500" Or strProtocolName = "ICAN29bt250" Then
                        strResp = Replace(Trim(strResp), " ", "")
                    End If
                End If
                myDecoderFactory.Decode(strResp)
            Next
        End If
    End Sub
    Private Sub CleanAndLoadDataStringintoJ1979(ByVal strResponse As String, ByVal myJ1979 As clsJ1979)
        ' Tokens are read as plain hexadecimal without a "0x" prefix. A token that does not parse,
        ' such as ">" or a three-digit "7E8" that overflows a byte, is skipped without advancing
        ' the index. For example, "41 0C > 1A" stores 41, 0C and 1A at positions 0, 1 and 2.
        Dim strBytes As List(Of String) = Split(strResponse, " ").ToList()
        Dim BytetoInt As Byte
        Dim bolSuccess As Boolean
        Dim i As Integer
        For Each strByte As String In strBytes
            bolSuccess = Byte.TryParse(strByte.ToString, Globalization.NumberStyles.AllowHexSpecifier, Nothing, BytetoInt)
            If bolSuccess Then
                myJ1979.res_service_specific_data_byte(i) = BytetoInt
                i += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' The wait keeps the message loop running through Application.DoEvents, so other UI and event
    ''' code can run during it. A zero or negative time returns immediately, and the ByRef value is
    ''' never changed.
    ''' </summary>
    Private Sub Delay(ByRef dblTimeInSeconds As Double)
        'Delay
        'Takes an input in seconds.
        'Will sleep based upon input
        'uses application.doevents
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until watch.Elapsed.TotalSeconds >= dblTimeInSeconds
            Application.DoEvents()
        Loop
    End Sub
#Region " Error Handling "
    ''' <summary>
    ''' Reading this property returns LastError and resets it to 0, so a second read right after the
    ''' first returns 0 unless a new error was set between the two reads.
    ''' </summary>
    Private ReadOnly Property GetLastError() As clsELMComm.enumErrorCodes
        Get
            GetLastError = LastError
            LastError = 0 'reset last error since being polled
        End Get
    End Property
#End Region
#End Region

End Class
