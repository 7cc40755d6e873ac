' Turns replies and events from the adapter link myELMComm into the shared result fields
' (myCommResult and the myDAD*Response objects) that the class's IDAD members read, and keeps four
' logs both as appended files and as in-memory strings. Each response handler detaches itself from
' myELMComm.DeviceResponse on the first reply it receives, and most preset a failure result that
' becomes Success only when the reply matches what they expect. The status, mode and error
' handlers map adapter codes onto CommunicationResult values and clear bVehicleConnected when the
' link is lost. Handlers also fill session fields such as firmware version and protocol name,
' which UploadLogData later stamps onto every queued log element before sending the batch to the
' logging service.
Option Explicit On

Imports SGS.Testcom
Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD

    'Holds all the data that has been written to the debug log


    'Used to track current status of vehicle

    'Last error that occurred communicating with the device

    'Holds the response value from asynchronous function calls

#Region "Logging Service"

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Each call opens, appends to and closes the file, so nothing stays open between calls; any
    ''' file error is ignored, but the in-memory copy is still extended.
    ''' </summary>
    Private Sub WriteToDebug(ByVal strUpdatedText As String)
        Try
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(strVendorLogPath)
                ' Each line carries a timestamp ending in hundredths of a second after a colon,
                ' plus the managed thread id, so interleaved writes from event threads can be told
                ' apart.
                sw.WriteLine(DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & " ThreadId:" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & " " & strUpdatedText)
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
        ' DateTime.Now is read again here, so the in-memory timestamp can differ slightly from the
        ' one written to the file; this string is what UploadLogData attaches as VendorLog.
        strVendorLog = strVendorLog & DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & " ThreadId:" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & " " & strUpdatedText & vbCrLf
    End Sub

    ''' <summary>
    ''' Serial data is logged verbatim with no timestamp or thread id, one line per call, and the
    ''' in-memory copy becomes SerialLog on upload.
    ''' </summary>
    Private Sub WriteToSerialLog(ByVal strUpdatedText As String)
        Try
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(strSerialDataLogPath)
                sw.WriteLine((strUpdatedText))
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
        strSerialDataLog = strSerialDataLog & (strUpdatedText) & vbCrLf
    End Sub

    ''' <summary>
    ''' Same pattern as WriteToDebug but without a thread id; the in-memory copy becomes RawLog on
    ''' upload.
    ''' </summary>
    Private Sub WriteToRawLog(ByVal strUpdatedText As String)
        Try
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(strRawDataLogPath)
                sw.WriteLine((DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & " " & strUpdatedText))
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
        strRawLog = strRawLog & (DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & " " & strUpdatedText) & vbCrLf
    End Sub

    ''' <summary>
    ''' This log has its own file and string; UploadLogData attaches the vendor, raw and serial
    ''' strings but not strRawEmuLog.
    ''' </summary>
    Private Sub WriteToRawEmuLog(ByVal strUpdatedText As String)
        Try
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(strRawEmuDataLogPath)
                sw.WriteLine((DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & " " & strUpdatedText))
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
        ' The in-memory line joins the timestamp and text with no space between them, unlike the
        ' file line above.
        strRawEmuLog = strRawEmuLog & (DateTime.Now.ToString("MM/dd/yy HH:mm:ss:ff") & strUpdatedText) & vbCrLf
    End Sub

    ''' <summary>
    ''' Builds the ECUData array for a mode/PID request: one placeholder per requested PID when the
    ''' response carries no data, otherwise one entry per non-null response element, returned as
    ''' Object().
    ''' </summary>
    Private Function CopyModePidResponseToLogData(ByVal request_mode As Byte, ByVal request_pids As System.Collections.Generic.IList(Of Byte)) As Object()
        Try
            ' Upper bound Count - 1 makes an empty PID list give a zero-length array; for PIDs
            ' {12, 13} it gives two slots holding mode and PID but no data.
            Dim result As DADServiceReferences.ECUData() = New DADServiceReferences.ECUData(request_pids.Count - 1) {}
            Dim i As Integer = 0
            For Each intPid As Byte In request_pids
                result(i) = New DADServiceReferences.ECUData()
                result(i).ModeSet = request_mode
                result(i).PIDSet = intPid
                i = i + 1
            Next

            ' When the response has data, the placeholder array is discarded entirely, so the
            ' result reflects what the ECUs returned rather than what was asked.
            If myModePIDResponse.Data IsNot Nothing Then
                ' Sized to the full response count; null elements are skipped without advancing i,
                ' so with three elements of which one is null, the last slot stays Nothing.
                result = New DADServiceReferences.ECUData((myModePIDResponse.Data.Count() - 1)) {}
                i = 0
                For Each ecuData As SGS.Testcom.IECUData In myModePIDResponse.Data
                    If ecuData IsNot Nothing Then
                        result(i) = New DADServiceReferences.ECUData()
                        ' AddressSet is only written when the element has an address, leaving the
                        ' new ECUData's default otherwise.
                        If ecuData.Address IsNot Nothing Then
                            result(i).AddressSet = ecuData.Address
                        End If
                        result(i).ModeSet = ecuData.Mode
                        result(i).PIDSet = ecuData.PID
                        result(i).DataSet = ecuData.Data
                        i = i + 1
                    End If
                Next
            End If
            ' Any exception falls through the Catch, and the function returns Nothing. A plain
            ' Object array, as ModePIDResponse.DataSet declares it (Mono serializes no ECUData array there).
            Return result.Cast(Of Object).ToArray()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds the loopback client with 5-second timeouts; no call is made here, and on any
    ''' exception QUAVARIXLoopbackService keeps its previous value.
    ''' </summary>
    Private Sub SetupLoopback()
        Try
            ' Transport security means the endpoint must be reached over HTTPS, matching the https
            ' URI below.
            Dim Binding As New System.ServiceModel.WSHttpBinding(System.ServiceModel.SecurityMode.Transport)
            Binding.Name = "WSHttpBinding_IWEPDADLoggingService"
            Binding.CloseTimeout = New System.TimeSpan(0, 0, 5)
            Binding.OpenTimeout = New System.TimeSpan(0, 0, 5)
            Binding.ReceiveTimeout = New System.TimeSpan(0, 0, 5)
            Binding.SendTimeout = New System.TimeSpan(0, 0, 5)
            Binding.BypassProxyOnLocal = False
            Binding.TransactionFlow = False
            Binding.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard
            Binding.MaxBufferPoolSize = CType(524288, Long)
            ' Replies up to 2,000,000 bytes are accepted; the reader quotas below further cap
            ' strings at 524,288 characters and arrays at 16,384 elements.
            Binding.MaxReceivedMessageSize = CType(2000000, Long)
            Binding.MessageEncoding = System.ServiceModel.WSMessageEncoding.Text
            Binding.TextEncoding = New System.Text.UTF8Encoding()
            Binding.UseDefaultWebProxy = True
            Binding.AllowCookies = False
            Dim ReaderQuota As New System.Xml.XmlDictionaryReaderQuotas()
            ReaderQuota.MaxDepth = 32
            ReaderQuota.MaxStringContentLength = 524288
            ReaderQuota.MaxArrayLength = 16384
            ReaderQuota.MaxBytesPerRead = 4096
            ReaderQuota.MaxNameTableCharCount = 16384
            Binding.ReaderQuotas = ReaderQuota
            ' The DNS identity is checked against the service certificate, and the empty header
            ' array adds no address headers.
            Dim EndPoint As New System.ServiceModel.EndpointAddress(New System.Uri("https://dad-logging.example/DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc/wsHTTPSEndPoint"), System.ServiceModel.EndpointIdentity.CreateDnsIdentity("localhost"), New System.ServiceModel.Channels.AddressHeader(-1) {})
            QUAVARIXLoopbackService = New DADServiceReferences.QUAVARIXLoggingServiceClient(Binding, EndPoint)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends all queued log elements in one call and clears the queue only if that call returns;
    ''' any failure keeps the queue for a later attempt and records the message in the debug log.
    ''' </summary>
    Private Sub UploadLogData()
        Try
            Dim Binding As New System.ServiceModel.WSHttpBinding(System.ServiceModel.SecurityMode.Transport)
            Binding.Name = "WSHttpBinding_IWEPDADLoggingService"
            ' Timeouts here are minutes rather than the loopback's seconds, since the batch can
            ' carry the full accumulated logs; receiving may take up to 10 minutes.
            Binding.CloseTimeout = New System.TimeSpan(0, 5, 0)
            Binding.OpenTimeout = New System.TimeSpan(0, 5, 0)
            Binding.ReceiveTimeout = New System.TimeSpan(0, 10, 0)
            Binding.SendTimeout = New System.TimeSpan(0, 5, 0)
            Binding.BypassProxyOnLocal = False
            Binding.TransactionFlow = False
            Binding.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard
            Binding.MaxBufferPoolSize = CType(524288, Long)
            Binding.MaxReceivedMessageSize = CType(2000000, Long)
            Binding.MessageEncoding = System.ServiceModel.WSMessageEncoding.Text
            Binding.TextEncoding = New System.Text.UTF8Encoding()
            Binding.UseDefaultWebProxy = True
            Binding.AllowCookies = False
            Dim ReaderQuota As New System.Xml.XmlDictionaryReaderQuotas()
            ReaderQuota.MaxDepth = 32
            ReaderQuota.MaxStringContentLength = 524288
            ReaderQuota.MaxArrayLength = 16384
            ReaderQuota.MaxBytesPerRead = 4096
            ReaderQuota.MaxNameTableCharCount = 16384
            Binding.ReaderQuotas = ReaderQuota
            Dim EndPoint As New System.ServiceModel.EndpointAddress(New System.Uri("https://dad-logging.example/DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc/wsHTTPSEndPoint"), _
                                                                    System.ServiceModel.EndpointIdentity.CreateDnsIdentity("localhost"), _
                                                                    New System.ServiceModel.Channels.AddressHeader(-1) {})
            QUAVARIXLogService = New DADServiceReferences.QUAVARIXLoggingServiceClient(Binding, EndPoint)

            ' Session metadata is copied onto every queued element, so each element carries the
            ' values current at upload time, not when it was queued.
            For Each LogEntry As DADServiceReferences.QUAVARIXLogElement In QUAVARIXLogList
                LogEntry.SessionKey = logSessionKey
                LogEntry.DADSerial = logDADSerial
                ' Combines the version strings set by VersionIDResponse and
                ' InternalVersionIDResponse, for example "1.06.16/UNKNOWN" when the internal query
                ' replied blank.
                LogEntry.DADFirmwareVersion = logDADFirmwareVersion & "/" & logDADInternalFirmwareVersion
                LogEntry.DLLVersion = logDLLVersion
                LogEntry.BAROISVersion = logBAROISVersion
                LogEntry.Port = strPort
                LogEntry.Protocol = strProtocolName
                LogEntry.VINMask = logVINMask
                LogEntry.OBDVIN = logOBDVIN
                LogEntry.DATARaw = logDATARaw
            Next


            ' With an empty queue nothing is sent and guidSessionKey is left unchanged.
            If QUAVARIXLogList.Count > 0 Then

                ' Only the last element carries the full log text, so each log is sent once per
                ' batch rather than once per element.
                QUAVARIXLogList.Last.VendorLog = strVendorLog
                QUAVARIXLogList.Last.RawLog = strRawLog
                QUAVARIXLogList.Last.SerialLog = strSerialDataLog
                ' The returned GUID replaces guidSessionKey; the in-memory log strings are not
                ' reset here, so a later upload sends them again in full.
                Me.guidSessionKey = Me.QUAVARIXLogService.UploadLogDataGuid(Me.QUAVARIXLogList.ToArray())
                Me.QUAVARIXLogList.Clear()
            End If
        Catch ex As Exception
            ' Being inside the Catch, this write also appends to strVendorLog, which the next
            ' upload will then carry.
            Me.WriteToDebug("UploadLogData: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Maps connection events onto myCommResult; an unknown status is treated the same as a
    ''' disconnect.
    ''' </summary>
    Private Sub UpdateConnStatus(ByVal Status As clsELMComm.enumConnectionStatus)
        Select Case Status
            ' A connected status sets Success but does not set bVehicleConnected, which this event
            ' never raises.
            Case clsELMComm.enumConnectionStatus.connected

                myCommResult = SGS.Testcom.CommunicationResult.Success

            Case clsELMComm.enumConnectionStatus.disconnected

                myCommResult = SGS.Testcom.CommunicationResult.DADNotConnected
                bVehicleConnected = False

            Case clsELMComm.enumConnectionStatus.unknown

                myCommResult = SGS.Testcom.CommunicationResult.DADNotConnected
                bVehicleConnected = False
        End Select

    End Sub

    ''' <summary>
    ''' Only a timeout changes state; idle, receiving and waiting modes are accepted without effect.
    ''' </summary>
    Private Sub UpdateDeviceMode(ByVal Mode As clsELMComm.enumModes)
        Select Case Mode
            Case clsELMComm.enumModes.idle
            Case clsELMComm.enumModes.receivingdata
            Case clsELMComm.enumModes.timeout
                myCommResult = SGS.Testcom.CommunicationResult.DADTimeOut

            Case clsELMComm.enumModes.waitingforresponse
        End Select
    End Sub

    ''' <summary>
    ''' Records the error code, logs the description, then maps the code onto myCommResult and
    ''' clears bVehicleConnected for codes that mean the link or session is gone.
    ''' </summary>
    Private Sub HandleErrors(ByVal ErrorCode As clsELMComm.enumErrorCodes, ByVal strDescription As String)
        LastError = ErrorCode
        Me.WriteToDebug("HandleErrors: " & strDescription)
        Select Case ErrorCode
            ' Buffer, bus-busy, send and receive problems are classed as adapter errors, while
            ' bus, CAN and data faults are classed as vehicle errors.
            Case clsELMComm.enumErrorCodes.BUFFER_FULL
                myCommResult = SGS.Testcom.CommunicationResult.DADError
            Case clsELMComm.enumErrorCodes.BUS_BUSY
                myCommResult = SGS.Testcom.CommunicationResult.DADError
            Case clsELMComm.enumErrorCodes.BUS_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.CAN_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.CAN_RX_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.COMMAND_NOT_UNDERSTOOD
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.DATA_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.DATA_ERROR_FATAL
                bVehicleConnected = False
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.ERRxx
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.FB_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            Case clsELMComm.enumErrorCodes.LV_RESET
                bVehicleConnected = False
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
            ' No data from the vehicle is reported as a vehicle timeout rather than an error.
            Case clsELMComm.enumErrorCodes.NO_DATA
                myCommResult = SGS.Testcom.CommunicationResult.VehicleTimeout
            Case clsELMComm.enumErrorCodes.PORT_ERROR
                bVehicleConnected = False
                myCommResult = SGS.Testcom.CommunicationResult.Generic_Port_Error
            Case clsELMComm.enumErrorCodes.RECEIVE_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.DADError
            Case clsELMComm.enumErrorCodes.SEND_ERROR
                myCommResult = SGS.Testcom.CommunicationResult.DADError
            ' STOPPED clears the connection flag but leaves myCommResult at whatever it held
            ' before.
            Case clsELMComm.enumErrorCodes.STOPPED
                bVehicleConnected = False
            Case clsELMComm.enumErrorCodes.UNABLE_TO_CONNECT
                myCommResult = SGS.Testcom.CommunicationResult.VehicleNotConnected
                bVehicleConnected = False
            Case clsELMComm.enumErrorCodes.CLOSE_PROTOCOL
                myCommResult = SGS.Testcom.CommunicationResult.VehicleNotConnected
                bVehicleConnected = False
                ' Protocol Agnostic Errors
            Case clsELMComm.enumErrorCodes.START_FROM_HI To clsELMComm.enumErrorCodes.ISO_KWP_P2_TIMEOUT
                ' Select Case takes the first match, so the explicit cases above win; this range
                ' covers every enum value numerically between its two bounds, so reordering the
                ' enum changes which codes land here.
                myCommResult = SGS.Testcom.CommunicationResult.VehicleError
        End Select

    End Sub

    ''' <summary>
    ''' Raised on an interpreter timeout; sets DADTimeOut the same way UpdateDeviceMode does for its
    ''' timeout mode.
    ''' </summary>
    Private Sub ReportTimeout()
        myCommResult = SGS.Testcom.CommunicationResult.DADTimeOut
        WriteToDebug("A timeout error occurred communicating with the OBD Interpreter.")
    End Sub

    ''' <summary>
    ''' Treats any reply as success: the text is only logged, never checked.
    ''' </summary>
    Private Sub ResetAllResponse(ByVal strResponse As String)
        myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        ' Removing itself makes the handler one-shot, so the next DeviceResponse goes to whichever
        ' handler is attached for the next command.
        RemoveHandler myELMComm.DeviceResponse, AddressOf ResetAllResponse
        WriteToDebug("Response: " & strResponse)
        myDADBooleanResponse.DataSet = True
        myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
    End Sub

    ''' <summary>
    ''' Stores the adapter's firmware version in myDADStringResponse and logDADFirmwareVersion and,
    ''' on the WEP board, turns on header mode and sets myELMComm.OldFirmware; a blank reply leaves
    ''' the preset DADError and changes nothing else.
    ''' </summary>
    Private Sub VersionIDResponse(ByVal strResponse As String)
        Dim asmver As Version

        myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf VersionIDResponse
        Try
            If Not String.IsNullOrWhiteSpace(strResponse) Then
                ' On the WEP board the reply is matched against three known forms in order; a
                ' reply matching none keeps DADError but is still stored below as the raw version
                ' text.
                If myELMComm.WEPBoard Then

                    WriteToDebug("Response: " & strResponse)
                    If strResponse.Contains("SYDERIO OBDII DAD") Then
                        WriteToDebug("SYDERIO Board detected. Expecting header and checksum.")
                        ' bHeadersOn is what makes DescribeCurrentProtocolbyNumberResponse create
                        ' a decoder, so the version query must run before the protocol is
                        ' described.
                        bHeadersOn = True
                        Dim keytxt As String = strResponse
                        Dim key1 As String = ".*?"
                        Dim key2 As String = "(\d+)"
                        Dim key3 As String = "(\.)"
                        Dim key4 As String = "(\d+)"
                        Dim key5 As String = "(\.)"
                        Dim key6 As String = "(\d+)"
                        ' The lazy prefix skips to the first digits-dot-digits-dot-digits run, so
                        ' with a reply of "SYDERIO OBDII DAD 1.06.16", groups 1 to 5 rebuild
                        ' "1.06.16" and the prefix is dropped.
                        Dim re As New System.Text.RegularExpressions.Regex(key1 & key2 & key3 & key4 & key5 & key6, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                        ' A failed match sets DADError, and strResponse keeps the full original
                        ' reply, which is then stored as the version.
                        Dim match As System.Text.RegularExpressions.Match = re.Match(keytxt)
                        If match.Success Then
                            Dim Group1 As System.Text.RegularExpressions.Group = match.Groups(1)
                            Dim Group2 As System.Text.RegularExpressions.Group = match.Groups(2)
                            Dim Group3 As System.Text.RegularExpressions.Group = match.Groups(3)
                            Dim Group4 As System.Text.RegularExpressions.Group = match.Groups(4)
                            Dim Group5 As System.Text.RegularExpressions.Group = match.Groups(5)
                            strResponse = (Group1.ToString() & Group2.ToString() & Group3.ToString() & Group4.ToString() & Group5.ToString())
                            WriteToDebug("Cleaned-Up Version: " & strResponse)
                            myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
                        Else
                            myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
                        End If
                    ElseIf strResponse.Contains("V106-16") Then
                        bHeadersOn = True
                        strResponse = "1.06.16"
                        WriteToDebug("Cleaned-Up Version: " & strResponse)
                        myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
                    ElseIf strResponse.Contains("OK") Then
                        bHeadersOn = True
                        strResponse = "1.05.8"
                        WriteToDebug("Cleaned-Up Version: " & strResponse)
                        myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
                    End If
                    myDADStringResponse.DataSet = strResponse
                    logDADFirmwareVersion = strResponse
                    'Used for Access to DADFirm Upgrade
                    If strResponse = "1.05.8" Or bForceProtocolClose Then
                        myELMComm.OldFirmware = True
                    Else
                        myELMComm.OldFirmware = False
                    End If
                Else
                    ' Adapters other than the WEP board report success with the reply stored as-is
                    ' and bHeadersOn left unchanged.
                    myDADStringResponse.DataSet = strResponse
                    logDADFirmwareVersion = strResponse
                    myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
                End If

                ' The DLL's own assembly version is logged alongside the adapter version on every
                ' non-blank reply.
                asmver = System.Reflection.Assembly.GetAssembly(Me.GetType).GetName.Version
                WriteToDebug("QUAVARIX.DLL Version:  " & asmver.ToString)

            End If
        Catch ex As Exception
            myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        End Try
    End Sub

    ''' <summary>
    ''' Always reports Success unless an exception occurs; a blank reply records "UNKNOWN" so the
    ''' firmware field built in UploadLogData still has a second part.
    ''' </summary>
    Private Sub InternalVersionIDResponse(ByVal strResponse As String)
        myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf InternalVersionIDResponse
        Try
            If Not String.IsNullOrWhiteSpace(strResponse) Then
                logDADInternalFirmwareVersion = strResponse
                myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
                WriteToDebug("Interal SYDERIO Version: " & strResponse)
            Else
                logDADInternalFirmwareVersion = "UNKNOWN"
                myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
            End If
        Catch ex As Exception
            myDADStringResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        End Try
    End Sub

    ''' <summary>
    ''' Any reply counts as success; the reply text is neither checked nor logged.
    ''' </summary>
    Private Sub FlashFirmwareResponse(ByVal strResponse As String)
        myCommResult = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf FlashFirmwareResponse
        myCommResult = SGS.Testcom.CommunicationResult.Success
    End Sub

    ''' <summary>
    ''' Strips every "V" and parses the rest, so a reply of "12.4V" yields 12.4; a non-numeric
    ''' remainder leaves DADError and the previous DataSet in place.
    ''' </summary>
    Private Sub ReadVoltageResponse(ByVal strResponse As String)
        myDADDecimalResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf ReadVoltageResponse
        WriteToDebug("Response: " & strResponse)
        ' Replace is case-sensitive, so a lowercase "v" is kept and makes IsNumeric fail.
        strResponse = strResponse.Replace("V", "")
        If IsNumeric(strResponse) Then
            myDADDecimalResponse.DataSet = CDec(strResponse)
            myDADDecimalResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
        End If
    End Sub

    ''' <summary>
    ''' Succeeds when OK appears anywhere in the reply, so surrounding text is tolerated here,
    ''' unlike SetHeadersResponse.
    ''' </summary>
    Private Sub SetProtocolandSaveResponse(ByVal strResponse As String)
        myCommResult = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf SetProtocolandSaveResponse
        WriteToDebug("Response: " & strResponse)
        If strResponse.Contains("OK") Then
            myCommResult = SGS.Testcom.CommunicationResult.Success
        End If
    End Sub


    Private Sub SetHeadersResponse(ByVal strResponse As String)
        myCommResult = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf SetHeadersResponse
        WriteToDebug("Response: " & strResponse)
        ' Exact comparison: the reply must be precisely OK, with no whitespace or other text.
        If strResponse = "OK" Then
            myCommResult = SGS.Testcom.CommunicationResult.Success
        End If
    End Sub

    ''' <summary>
    ''' Always reports Success; the trimmed keywords are appended straight onto strProtocolName with
    ''' no separator, so this must run after DescribeCurrentProtocolbyNumberResponse, whose
    ''' assignment would otherwise overwrite them.
    ''' </summary>
    Private Sub ReadISOKeyWordsResponse(ByVal strResponse As String)
        myCommResult = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf ReadISOKeyWordsResponse
        WriteToDebug("Response: " & strResponse)
        strISOKeyWords = Trim(strResponse)
        strProtocolName &= strISOKeyWords
        myCommResult = SGS.Testcom.CommunicationResult.Success

    End Sub

    ''' <summary>
    ''' Turns the adapter's protocol number into strProtocolName and, when headers are on, a
    ''' matching decoder in myDecoderFactory; it sets myCommResult only for an unknown number.
    ''' </summary>
    Private Sub DescribeCurrentProtocolbyNumberResponse(ByVal strResponse As String)
        RemoveHandler myELMComm.DeviceResponse, AddressOf DescribeCurrentProtocolbyNumberResponse
        If myELMComm.WEPBoard Then
            ' Val reads the leading number and the Double is converted back to text, so "6" or "6
            ' extra" both give "6"; a blank reply gives "0", which falls to Case Else.
            strResponse = Val(strResponse)
        Else
            ' For other adapters a reply containing "A" loses its first character before parsing,
            ' so "A6" becomes "6"; this assumes the "A" is the leading character.
            If InStr(strResponse, "A") <> 0 Then
                strResponse = Val(strResponse.Substring(1))
            Else
                strResponse = Val(strResponse)
            End If
        End If

        'Typically ISO Timing Errors may get a character back.
        Select Case Trim(strResponse)
            Case "1"
                WriteToDebug("Response: 1 - SAE J1850 PWM (41.6 Kbaud)")
                strProtocolName = "JPWM1850"
                ' Without header mode no decoder is created and myDecoderFactory keeps whatever it
                ' held before.
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeSAEJ1850()
                End If

            Case "2"
                WriteToDebug("Response: 2 - SAE J1850 VPW (10.4 Kbaud)")

                strProtocolName = "JVPW1850"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeSAEJ1850()
                End If

            Case "3"
                WriteToDebug("Response: ISO 9141-2 (5 baud init, 10.4 Kbaud)")
                strProtocolName = "I914"
                If bHeadersOn Then
                    If bHeadersOn Then
                        myDecoderFactory = New clsDecodeISO9141()
                        CType(myDecoderFactory, clsDecodeISO9141).DetectionMethod = clsDecodeISO9141.enumDetectionMethod.CompleteMessagesOnly
                    End If
                End If
            Case "4"
                WriteToDebug("Response: 4 - ISO 14230-4 KWP (5 baud init, 10.4 Kbaud)")
                strProtocolName = "KWPS"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO14230()
                    CType(myDecoderFactory, clsDecodeISO14230).DetectionMethod = clsDecodeISO14230.enumDetectionMethod.CompleteMessagesOnly
                End If
            Case "5"
                WriteToDebug("Response: 5 - ISO 14230-4 KWP (fast init, 10.4 Kbaud)")
                strProtocolName = "KWPF"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO14230()
                    CType(myDecoderFactory, clsDecodeISO14230).DetectionMethod = clsDecodeISO14230.enumDetectionMethod.CompleteMessagesOnly
                End If
            Case "6"
                WriteToDebug("Response: 6 - ISO 15765-4 CAN (11 bit ID, 500 Kbaud)")
                strProtocolName = "ICAN11bt500"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO15765()
                End If
            Case "7"
                WriteToDebug("Response: 7 - ISO 15765-4 CAN (29 bit ID, 500 Kbaud)")
                strProtocolName = "ICAN29bt500"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO15765()
                    ' The 29-bit CAN protocols set fixed normal addressing, while the 11-bit ones
                    ' keep the decoder's default format.
                    CType(myDecoderFactory, clsDecodeISO15765).CANAddressingFormat = clsISO15765Message.enumAddressingFormat.NormalFixedAddressing
                End If
            Case "8"
                WriteToDebug("Response: 8 - ISO 15765-4 CAN (11 bit ID, 250 Kbaud)")
                strProtocolName = "ICAN11bt250"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO15765()
                End If
            Case "9"
                WriteToDebug("Response: 9 - ISO 15765-4 CAN (29 bit ID, 250 Kbaud)")
                strProtocolName = "ICAN29bt250"
                If bHeadersOn Then
                    myDecoderFactory = New clsDecodeISO15765()
                    CType(myDecoderFactory, clsDecodeISO15765).CANAddressingFormat = clsISO15765Message.enumAddressingFormat.NormalFixedAddressing
                End If
            ' Unrecognised numbers leave strProtocolName and the decoder unchanged and report
            ' DADError.
            Case Else
                WriteToDebug("Response: " & strResponse & " - Unknown Protocol!")
                myCommResult = SGS.Testcom.CommunicationResult.DADError
        End Select
    End Sub

    ''' <summary>
    ''' Succeeds only on the exact reply "Close Protocol", but marks the vehicle disconnected
    ''' whatever the reply.
    ''' </summary>
    Private Sub ProtocolCloseResponse(ByVal strResponse As String)
        myDADBooleanResponse.DataSet = False
        myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf ProtocolCloseResponse
        WriteToDebug("Response: " & strResponse)

        ' Case-sensitive and exact, so trailing whitespace or other text counts as failure.
        If strResponse = "Close Protocol" Then
            myDADBooleanResponse.DataSet = True
            myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
        End If

        bVehicleConnected = False
    End Sub


    ''' <summary>
    ''' Judges the reset reply by adapter type, then waits for ECUs to time out only if a vehicle
    ''' session was active, and always ends with bVehicleConnected cleared.
    ''' </summary>
    Private Sub ResetResponse(ByVal strResponse As String)
        myDADBooleanResponse.DataSet = False
        myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.DADError
        RemoveHandler myELMComm.DeviceResponse, AddressOf ResetResponse
        WriteToDebug("Response: " & strResponse)
        If myELMComm.WEPBoard Then
            ' The SYDERIO board acknowledges a reset with "Close Protocol", and other adapters
            ' with "OK". Both comparisons are exact and case-sensitive.
            If strResponse = "Close Protocol" Then
                myDADBooleanResponse.DataSet = True
                myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
            End If
        Else
            If strResponse = "OK" Then
                myDADBooleanResponse.DataSet = True
                myDADBooleanResponse.CommResultSet = SGS.Testcom.CommunicationResult.Success
            End If
        End If


        'Delay for ECU's on BUS to timeout
        WriteToDebug("Waiting for all ECU's to time out....")
        ' Delay(6) runs on the thread raising the event, so the handler returns only after the
        ' wait; it is skipped when no vehicle was connected.
        If bVehicleConnected Then
            Delay(6)
        End If
        bVehicleConnected = False
    End Sub

#End Region
End Class
