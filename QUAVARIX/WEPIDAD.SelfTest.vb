' Runs a self test that drives an emulator over a serial port through nine protocol numbers, and
' supplies the voltage read and mode/PID request entry points of IDAD. SelfTest reads the voltage
' through GetVoltage, opens the emulator port, then for each protocol wakes the emulator, sets and
' saves the protocol and calls VehicleConnect, storing the per-protocol name and outcome in the
' SelfTestNameProtocolN and SelfTestSuccessProtocolN properties. GetModePID connects on demand by
' walking myOBDProtocolAttemptOrder, then repeats RequestDADDiagnosticData until success or a
' deadline. Much of the state read after each send lives in shared fields such as myCommResult,
' myModePIDResponse and myDADDecimalResponse, so the order of resetting a field, attaching a
' DeviceResponse handler, sending and reading the field matters. Outcomes are also appended to
' QUAVARIXLogList.
Imports SGS.Testcom
Imports QUAVARIX.DADServiceReferences

Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD

#Region " Enumerations "
#End Region

#Region " DAD Interface Function Definitions "

    'Used to compute how long it takes to receive a response



    Public Function SelfTest() As IDADResponse(Of SelfTestResult) Implements IDAD.SelfTest


        ' Every locking entry point here takes lockObject, so a self test, a voltage read and a
        ' mode/PID request cannot interleave on the shared fields. SelfTest calls GetVoltage while
        ' it holds the lock, and SyncLock is reentrant on the same thread, so that nested lock
        ' does not block.
        SyncLock lockObject

            ' intNumProtocols only feeds dblOverallPercentage and the debug log. The two attempt
            ' limits bound the inner send loops to five tries each and the outer per-protocol
            ' retry to five rounds.
            Dim intNumProtocols As Integer = 9
            Dim intMaxWaitTimeEmulator As Integer = 30000
            Dim intMaxAttempts As Integer = 5
            Dim intMaxAttemptsComm As Integer = 5
            Dim dblIntervalPercentage As Double = 0
            Dim intMaxTotalTime As Integer = 0
            Dim dblOverallPercentage As Double = 0
            ' With the 30000 ms emulator wait this sums to 150000 + 150000 + intMaxWaitTime, so an
            ' intMaxWaitTime of 10000 would give 310000 ms.
            intMaxTotalTime += (5 * intMaxWaitTimeEmulator) '5 attempts to connect to emulator
            intMaxTotalTime += (5 * intMaxWaitTimeEmulator) '5 attempts to connect to emulator
            intMaxTotalTime += (1 * intMaxWaitTime) '1 attempt to connect to vehicle
            dblOverallPercentage = 0

            ' dblOverallPercentage is intMaxWaitTime times intNumProtocols, for example 10000 × 9
            ' = 90000, and it is the value printed on the intMaxTotalTime debug line.
            dblOverallPercentage = intMaxWaitTime
            dblOverallPercentage *= intNumProtocols

            WriteToDebug("SelfTest: intMaxWaitTimeEmulator: [" & intMaxWaitTimeEmulator & "]")
            WriteToDebug("SelfTest: intMaxWaitTime: [" & intMaxWaitTime & "]")
            WriteToDebug("SelfTest: intMaxAttempts: [" & intMaxAttempts & "]")
            WriteToDebug("SelfTest: intMaxAttemptsComm: [" & intMaxAttemptsComm & "]")
            WriteToDebug("SelfTest: intMaxTotalTime: [" & dblOverallPercentage & "]")
            WriteToDebug("SelfTest: intNumProtocols: [" & intNumProtocols & "]")

            'Used to Reset the Emulator
            Try

                ' The voltage is read on the myELMComm link before the emulator port is opened. If
                ' that read does not return Success, the test logs it and returns Fail with that
                ' communication result, and no per-protocol property is written.
                Dim myResponseVoltage As New DADResponse(Of Decimal)
                myResponseVoltage = (GetVoltage())

                If myResponseVoltage.CommResult = CommunicationResult.Success Then
                    SelfTestVoltage = myResponseVoltage.DataSet
                    If SelfTestVoltage <= 11 Then
                    End If
                Else

                    QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "SelfTest",
                                                        .DADResponse = New DADResponseOfstring With {.CommResultSet = myResponseVoltage.CommResult, .DataSet = SelfTestResult.Fail.ToString}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    Return (New DADResponse(Of SelfTestResult) With
                {.CommResultSet = myResponseVoltage.CommResult,
                 .DataSet = SelfTestResult.Fail})
                End If
                WriteToDebug("SelfTest: SelfTestVoltage: [" & SelfTestVoltage & "]")
                ' Each number is passed to both SetProtocolandSave and VehicleConnect. It also
                ' selects which SelfTestNameProtocolN and SelfTestSuccessProtocolN pair the Select
                ' Case below writes.
                Dim intProtocolList As Integer()
                intProtocolList = {1, 2, 3, 4, 5, 6, 7, 8, 9} 'do we trust the 1st test???
                ' A new emulator link is created on each self test and kept in the myEMUComm
                ' field. Its debug events go to EmulatorDeviceDebug and WriteToRawEmuLog, and the
                ' outer Finally later closes its port and detaches the raw-log handler.
                myEMUComm = New clsELMComm
                AddHandler myEMUComm.DeviceDebug, AddressOf EmulatorDeviceDebug
                AddHandler myEMUComm.DeviceDebugComm, AddressOf WriteToRawEmuLog
                ' These settings are applied before OpenComPort, so they are already in place when
                ' the first command is sent.
                myEMUComm.MaxWaitTime = intMaxWaitTimeEmulator
                myEMUComm.Asynchronous = False
                myEMUComm.SocketThreadingModel = SocketTools.SocketWrench.ThreadingModel.Any_Thread
                myEMUComm.WEPBoard = False
                ' Starting at Generic_Port_Error means myCommResult cannot read as Success until a
                ' send or connect overwrites it.
                myCommResult = CommunicationResult.Generic_Port_Error
                ' If no self-tester port is found, the test logs and returns Generic_Port_Error
                ' with Fail. If a port is found but cannot be opened at 9600 baud over the serial
                ' interface, it returns the same pair without adding a log entry.
                Dim strEMUPort As String = DetectSelfTesterPort()
                If strEMUPort Is Nothing Then
                    WriteToDebug("SelfTest: Error: strEMUPort Is Nothing")
                    QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "SelfTest",
                                                        .DADResponse = New DADResponseOfstring With {.CommResultSet = CommunicationResult.Generic_Port_Error, .DataSet = SelfTestResult.Fail.ToString}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    Return (New DADResponse(Of SelfTestResult) With
                {.CommResultSet = CommunicationResult.Generic_Port_Error,
                 .DataSet = SelfTestResult.Fail})
                Else
                    WriteToDebug("SelfTest: Calling myEMUComm.OpenComPort")
                    myEMUComm.PortName = strEMUPort
                    myEMUComm.BaudRate = "9600"
                    If myEMUComm.OpenComPort(clsELMComm.enumInterface.Serial) = False Then
                        WriteToDebug("SelfTest: Error: myEMUComm.OpenComPort failed")
                        Return (New DADResponse(Of SelfTestResult) With
                        {.CommResultSet = CommunicationResult.Generic_Port_Error,
                         .DataSet = SelfTestResult.Fail})
                    Else
                        WriteToDebug("SelfTest: Done calling myEMUComm.OpenComPort")
                    End If
                End If
                ' bFailure latches. It is taken from the first protocol's result and, once True,
                ' is never reset, so one failed protocol makes the overall result Fail while the
                ' remaining protocols are still tried and recorded.
                Dim bFailure As Boolean = False
                For Each intProtocol As Integer In intProtocolList
                    ' strProtocolName is a shared field. Clearing it for each protocol means that,
                    ' unless something sets it during the attempts, a protocol is recorded with an
                    ' empty name rather than the previous protocol's name.
                    strProtocolName = ""
                    myCommResult = CommunicationResult.VehicleTimeout
                    ' Each outer attempt repeats the whole wake, set-protocol and connect
                    ' sequence. A successful VehicleConnect sets intAttempt to 5 so that Next ends
                    ' the loop; otherwise all five rounds run and the last VehicleConnect result
                    ' is kept.
                    For intAttempt As Integer = 1 To intMaxAttempts
                        ' bSuccess stays True only while no send has succeeded, so after the loop
                        ' True means every try failed.
                        Dim bSuccess As Boolean = True
                        WriteToDebug("SelfTest: ***** Waking up emulator - intAttempt: " & intAttempt & " - intProtocol: " & intProtocol & " *****")
                        Try
                            ' Up to five tries to send the "?" command to wake the emulator, with
                            ' the response handler attached before each send.
                            For intAttemptComm As Integer = 1 To intMaxAttemptsComm
                                RaiseEvent SelfTestProgress(dblIntervalPercentage, "SendATCommand;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & intAttemptComm & ";intMaxAttemptsComm=" & intMaxAttemptsComm)
                                WriteToDebug("SelfTest: SendATCommand;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & intAttemptComm & ";intMaxAttemptsComm=" & intMaxAttemptsComm)
                                myEMUComm.ATCommand = "?"
                                myCommResult = CommunicationResult.VehicleTimeout
                                AddHandler myEMUComm.DeviceResponse, AddressOf EMUATCommandResponse
                                If myEMUComm.SendATCommand Then
                                    WriteToDebug("SelfTest: Done calling myEMUComm.SendATCommand")
                                    ' Setting the counter to intMaxAttempts, which is 5 like
                                    ' intMaxAttemptsComm, makes Next step it to 6, so the loop
                                    ' ends after the first successful send.
                                    intAttemptComm = intMaxAttempts
                                    bSuccess = False
                                Else
                                    WriteToDebug("SelfTest: Error: myEMUComm.SendATCommand failed")
                                    ' Detaching after a failed send stops the next try's
                                    ' AddHandler from attaching the same handler a second time,
                                    ' which would make it run twice per response.
                                    RemoveHandler myEMUComm.DeviceResponse, AddressOf EMUATCommandResponse
                                End If
                            Next
                        Finally
                            ' This runs on every exit from the loop, including an exception.
                            ' RemoveHandler for a handler that is not attached has no effect, so a
                            ' second removal after the Else branch changes nothing.
                            RemoveHandler myEMUComm.DeviceResponse, AddressOf EMUATCommandResponse
                        End Try
                        ' If all five sends failed, the whole self test ends with VehicleTimeout
                        ' and Fail and no later protocol is tried. The outer Finally still closes
                        ' the emulator port.
                        If bSuccess Then
                            WriteToDebug("SelfTest: Error: myEMUComm.SendATCommand failed - myCommResult: " & myCommResult.ToString())
                            Return (New DADResponse(Of SelfTestResult) With
                                {.CommResultSet = CommunicationResult.VehicleTimeout,
                                 .DataSet = SelfTestResult.Fail})
                        End If
                        ' The flag is reset so the same logic applies to the SetProtocolandSave
                        ' loop.
                        bSuccess = True
                        Try
                            For intAttemptComm As Integer = 1 To intMaxAttemptsComm
                                RaiseEvent SelfTestProgress(dblIntervalPercentage, "SetProtocolandSave;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & intAttemptComm & ";intMaxAttemptsComm=" & intMaxAttemptsComm)
                                WriteToDebug("SelfTest: SetProtocolandSave;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & intAttemptComm & ";intMaxAttemptsComm=" & intMaxAttemptsComm)
                                myCommResult = CommunicationResult.VehicleTimeout
                                AddHandler myEMUComm.DeviceResponse, AddressOf SetEmulatorProtocolandSaveResponse
                                ' The protocol number is sent as its decimal text, so 4 becomes
                                ' "4".
                                If myEMUComm.SetProtocolandSave(intProtocol.ToString) Then
                                    WriteToDebug("SelfTest: Done calling myEMUComm.SetProtocolandSave(" & intProtocol.ToString & ")")
                                    intAttemptComm = intMaxAttempts
                                    bSuccess = False
                                Else
                                    WriteToDebug("SelfTest: Error: myEMUComm.SetProtocolandSave(" & intProtocol.ToString & ") failed")
                                    RemoveHandler myEMUComm.DeviceResponse, AddressOf SetEmulatorProtocolandSaveResponse
                                End If
                            Next
                        Finally
                            RemoveHandler myEMUComm.DeviceResponse, AddressOf SetEmulatorProtocolandSaveResponse
                        End Try
                        ' When setting the protocol failed five times, ATI is sent to the emulator
                        ' before VehicleTimeout and Fail are returned, whether or not that send
                        ' succeeds.
                        If bSuccess Then
                            WriteToDebug("SelfTest: Resetting Emulator to unknown protocol")
                            myEMUComm.ATCommand = "ATI"
                            myCommResult = CommunicationResult.VehicleTimeout
                            AddHandler myEMUComm.DeviceResponse, AddressOf EMResetResponse
                            If myEMUComm.SendATCommand Then
                                WriteToDebug("SelfTest: Done calling myEMUComm.SendATCommand")
                            Else
                                WriteToDebug("SelfTest: Error: myEMUComm.SendATCommand failed")
                            End If

                            WriteToDebug("SelfTest: Error: myEMUComm.SetProtocolandSave failed - myCommResult: " & myCommResult.ToString())
                            Return (New DADResponse(Of SelfTestResult) With
                                {.CommResultSet = CommunicationResult.VehicleTimeout,
                                 .DataSet = SelfTestResult.Fail})
                        End If
                        Dim bBaud250KMute As Boolean = False
                        ' Protocols 4 and 5 are the only ones connected with bBaud250KMute set.
                        If intProtocol = 4 Or intProtocol = 5 Then bBaud250KMute = True
                        RaiseEvent SelfTestProgress(dblIntervalPercentage, "VehicleConnect;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & 0 & ";intMaxAttemptsComm=" & 0)
                        WriteToDebug("SelfTest: VehicleConnect;intProtocol=" & intProtocol & ";intAttempt=" & intAttempt & ";intMaxAttempts=" & intMaxAttempts & ";intAttemptComm=" & 0 & ";intMaxAttemptsComm=" & 0)
                        ' bForceProtocolClose is cleared only in the outer Finally, so it is set
                        ' during every VehicleConnect call in this run.
                        bForceProtocolClose = True
                        myCommResult = VehicleConnect(intProtocol, bBaud250KMute)
                        WriteToDebug("SelfTest: Done calling VehicleConnect(" & intProtocol & ", " & bBaud250KMute & ") - myCommResult: " & myCommResult.ToString())
                        ' A Success makes this the last attempt; any other result leads to another
                        ' full round while attempts remain.
                        If myCommResult = CommunicationResult.Success Then
                            intAttempt = intMaxAttempts
                        End If
                    Next
                    ' The debug line records bFailure before the update. The empty Else leaves a
                    ' failure that is already set unchanged.
                    If bFailure = False Then
                        WriteToDebug("SelfTest: bFailure: " & bFailure & " - myCommResult: " & CInt(myCommResult) & " - (myCommResult <> CommunicationResult.Success): " & (myCommResult <> CommunicationResult.Success))
                        bFailure = (myCommResult <> CommunicationResult.Success)
                    Else
                    End If
                    ' Each protocol that ends without Success gets its own log entry holding its
                    ' final communication result.
                    If Not myCommResult = CommunicationResult.Success Then
                        'If protocol selected failed add to log
                        QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "SelfTest",
                                       .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult, .DataSet = SelfTestResult.Fail.ToString}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    End If
                    ' Each protocol number maps to one pair of properties. A number outside 1 to 9
                    ' would match no case and record nothing.
                    Select Case intProtocol 'assuming order is unchanged and hoping SW team thinks we never changed it
                        Case 1
                            SelfTestNameProtocol1 = strProtocolName
                            SelfTestSuccessProtocol1 = (myCommResult = CommunicationResult.Success)
                        Case 2
                            SelfTestNameProtocol2 = strProtocolName
                            SelfTestSuccessProtocol2 = (myCommResult = CommunicationResult.Success)
                        Case 3
                            SelfTestNameProtocol3 = strProtocolName
                            SelfTestSuccessProtocol3 = (myCommResult = CommunicationResult.Success)
                        Case 4
                            SelfTestNameProtocol4 = strProtocolName
                            SelfTestSuccessProtocol4 = (myCommResult = CommunicationResult.Success)
                        Case 5
                            SelfTestNameProtocol5 = strProtocolName
                            SelfTestSuccessProtocol5 = (myCommResult = CommunicationResult.Success)
                        Case 6
                            SelfTestNameProtocol6 = strProtocolName
                            SelfTestSuccessProtocol6 = (myCommResult = CommunicationResult.Success)
                        Case 7
                            SelfTestNameProtocol7 = strProtocolName
                            SelfTestSuccessProtocol7 = (myCommResult = CommunicationResult.Success)
                        Case 8
                            SelfTestNameProtocol8 = strProtocolName
                            SelfTestSuccessProtocol8 = (myCommResult = CommunicationResult.Success)
                        Case 9
                            SelfTestNameProtocol9 = strProtocolName
                            SelfTestSuccessProtocol9 = (myCommResult = CommunicationResult.Success)
                    End Select
                Next
                '------------- Reset Emulator    ------------
                QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "SelfTest",
         .DADResponse = New DADResponseOfstring With {.CommResultSet = CommunicationResult.Success, .DataSet = SelfTestResult.Pass.ToString}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                ' After all nine protocols have been tried, ATI is sent to the emulator again;
                ' whether that send succeeds is only logged.
                WriteToDebug("SelfTest: Resetting Emulator to unknown protocol")
                myEMUComm.ATCommand = "ATI"
                myCommResult = CommunicationResult.VehicleTimeout
                AddHandler myEMUComm.DeviceResponse, AddressOf EMResetResponse
                If myEMUComm.SendATCommand Then
                    WriteToDebug("SelfTest: Done calling myEMUComm.SendATCommand")
                Else
                    WriteToDebug("SelfTest: Error: myEMUComm.SendATCommand failed")
                End If

                '------------- Reset Emulator    ------------

                If bFailure Then
                    ' Pass requires every protocol to have connected; any failure gives Fail with
                    ' the current myCommResult.
                    Return (New DADResponse(Of SelfTestResult) With
                        {.CommResultSet = myCommResult,
                         .DataSet = SelfTestResult.Fail})
                Else
                    Return (New DADResponse(Of SelfTestResult) With
                        {.CommResultSet = CommunicationResult.Success,
                         .DataSet = SelfTestResult.Pass
                     })
                End If
            Catch ex As Exception
                ' An exception anywhere in the test is written only to the debug log. After the
                ' Finally block runs, control falls through to the VehicleTimeout and Fail return
                ' at the end.
                WriteToDebug("SelfTest: Error: exError.Message: [" & ex.Message & "]")
            Finally
                ' This also runs on every Return above. Closing releases the serial port for the
                ' next self test, and a failed close is only logged.
                If Not myEMUComm Is Nothing Then
                    If myEMUComm.CloseComPort Then
                    Else
                        WriteToDebug("SelfTest: Error: myEMUComm.CloseComPort failed")
                    End If
                    ' Detaching stops the closed link from routing raw traffic to
                    ' WriteToRawEmuLog.
                    RemoveHandler myEMUComm.DeviceDebugComm, AddressOf WriteToRawEmuLog

                End If
                ' Cleared here so the flag set before each VehicleConnect does not stay set after
                ' the self test, whichever path ended it.
                bForceProtocolClose = False
            End Try
            ' This return is reached only when the Try block threw, because every path through
            ' that block returns.
            Return (New DADResponse(Of SelfTestResult) With
                {.CommResultSet = CommunicationResult.VehicleTimeout,
                 .DataSet = SelfTestResult.Fail})
        End SyncLock
    End Function


    'Returns vehicle power supply voltage
    Public Function GetVoltage() As IDADResponse(Of Decimal) Implements IDAD.GetVoltage
        SyncLock lockObject
            WriteToDebug("GetVoltage:")
            ' A read is attempted only when myELMComm reports idle. Otherwise the call returns
            ' VehicleTimeout at once, without a log entry, and DataSet keeps its default.
            If Not (myELMComm.CurrentMode = clsELMComm.enumModes.idle) Then
                Return (New DADResponse(Of Decimal) With
                    {.CommResultSet = CommunicationResult.VehicleTimeout})
            Else
                Try
                    ' The ReadVoltageResponse handler stays attached only while ReadVoltage runs.
                    ' Finally removes it on both the failure return and the success path.
                    AddHandler myELMComm.DeviceResponse, AddressOf ReadVoltageResponse
                    If Not myELMComm.ReadVoltage() Then
                        WriteToDebug("Read Voltage Command Failed!")
                        ' On failure the reported result is the shared myCommResult as it stands
                        ' after the call; this method does not set it.
                        WriteToDebug("GetVoltage: CommunicationResult = " & myCommResult.ToString())

                        QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetVoltage",
               .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return (New DADResponse(Of Decimal) With
                    {.CommResultSet = myCommResult})
                    End If
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf ReadVoltageResponse
                End Try

                ' On success the method returns the shared myDADDecimalResponse field, which it
                ' does not assign itself. Its CommResult and Data are logged as they stand after
                ' ReadVoltage returns.
                WriteToDebug("GetVoltage: CommunicationResult = " & myDADDecimalResponse.CommResult.ToString())


                QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetVoltage",
                        .DADResponse = New DADResponseOfstring With {.CommResultSet = myDADDecimalResponse.CommResult, .DataSet = CStr(myDADDecimalResponse.Data)}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                Return (myDADDecimalResponse)
            End If
        End SyncLock
    End Function



    'Clears any logs that are kept
    Public Sub ClearLogs() Implements IDAD.ClearLogs
        ' Only the three string logs are cleared; QUAVARIXLogList keeps its entries.
        strSerialDataLog = ""
        strVendorLog = ""
        strRawLog = ""
    End Sub

    'Returns PID 
    Public Function GetModePID(mode As Byte, pid As Byte) _
As IModePIDResponse Implements IDAD.GetModePID
        SyncLock lockObject
            WriteToDebug("Get Mode PID :")
            ' Unless AllowNonBARModes is set, modes 2, 5 and 8 are refused before any
            ' communication, and the call logs and returns NoSupportedModes with no data.
            If AllowNonBARModes = False Then
                If mode = 2 Or mode = 5 Or mode = 8 Then
                    WriteToDebug("DAD Unsupported Mode " & mode.ToString("X2") & " Requested ")
                    WriteToDebug("Get Mode PID : CommunicationResult = " & CommunicationResult.NoSupportedModes.ToString())

                    QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetModePID",
       .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    Return (New ModePIDResponse With
                        {.CommResultSet = CommunicationResult.NoSupportedModes})
                End If
            End If
            ' Both shared result fields are cleared before connecting, so if the connection fails
            ' no data from an earlier request can be returned.
            myModePIDResponse = New ModePIDResponse()
            myECUS = Nothing
            ' When not connected, protocols are tried in myOBDProtocolAttemptOrder, each name
            ' turned into a number by BARProtocolNameToNumber, stopping at the first Success. If
            ' none succeeds, the last result is logged and returned. An empty list leaves
            ' myCommResult at whatever value it already held.
            If Not bVehicleConnected Then
                For Each strOBDProtocol As String In myOBDProtocolAttemptOrder
                    myCommResult = VehicleConnect(BARProtocolNameToNumber(strOBDProtocol), False)
                    If myCommResult = CommunicationResult.Success Then Exit For
                Next
                If Not myCommResult = CommunicationResult.Success Then
                    WriteToDebug("Get Mode PID : CommunicationResult = " & myCommResult.ToString())

                    QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetModePID",
       .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myCommResult}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    Return (New ModePIDResponse With
                        {.CommResultSet = myCommResult})
                End If
            End If
            ' The deadline is absolute on myStopwatch: if 1000 ms have elapsed and intMaxWaitTime
            ' is 5000, retries continue until the watch passes 6000 ms.
            Dim lngFinishTime As Long = myStopwatch.ElapsedMilliseconds + intMaxWaitTime
            Do
                myModePIDResponse = New ModePIDResponse()
                myECUS = Nothing

                ' For mode 9 the supporting requests go out first, unless they are disabled or the
                ' current protocol name is one of the four listed.
                If Me.DisableAutoQueryInfotypeSupportedandCount = False Then
                    If strProtocolName <> "ICAN11bt500" And strProtocolName <> "ICAN29bt500" And
                    strProtocolName <> "ICAN11bt250" And strProtocolName <> "ICAN29bt250" Then 'SW Team decided not to implement auto request
                        ' Only even PIDs whose low four bits are non-zero qualify. 0x02 sends
                        ' 9/0x00, then 9/0x01, then 9/0x02, and 0x12 sends 9/0x00 and 9/0x11. 0x10
                        ' and 0x20 have zero low bits and 0x03 is odd, so they skip this step. A
                        ' qualifying PID is at least 2, so pid - 1 is never below 1.
                        If mode = 9 And Not ((pid And 1) = 1) Then
                            If (pid And 15) <> 0 Then '0,20,40,60, etc are not autoquery supported because they are information and not data
                                RequestDADDiagnosticData(9, 0)
                                ' Replacing myModePIDResponse after each supporting request keeps
                                ' only that request's communication result, and a fresh object is
                                ' in place before the main request.
                                myModePIDResponse = New ModePIDResponse() With {.CommResultSet = myCommResult}
                                RequestDADDiagnosticData(9, pid - 1)
                                myModePIDResponse = New ModePIDResponse() With {.CommResultSet = myCommResult}
                            End If
                        End If
                    End If
                End If
                ' Both flags are cleared before each attempt so values left by the previous
                ' attempt do not carry into this one.
                bTempCRCChecksumError = False
                bPreviousModePidSuccess = False
                ' The DataSet checked below is whatever myModePIDResponse holds after this call;
                ' this method does not fill it.
                RequestDADDiagnosticData(mode, pid)
                ' CommResultSet is copied here, before the PID-mismatch and negative-response
                ' checks below change myCommResult, and again after the loop, so the returned
                ' response carries the last attempt's outcome.
                myModePIDResponse.CommResultSet = myCommResult
                ' A reply counts only if every non-empty ECU entry that is not a negative response
                ' carries the requested PID. One mismatched entry turns the result into
                ' VehicleTimeout and, while time remains, causes another attempt.
                If myCommResult = CommunicationResult.Success Then
                    If Not myModePIDResponse.DataSet Is Nothing Then
                        For Each ecu As ECUData In myModePIDResponse.DataSet
                            If ecu.Data.Length > 0 Then
                                If ecu.Data(0) <> NegativeResponseCode Then
                                    If Not ecu.PIDSet = pid Then
                                        myCommResult = CommunicationResult.VehicleTimeout
                                        WriteToDebug("Get Mode PID : Error! Expecting PID " & pid.ToString("X2") & " Received PID " & ecu.PIDSet.ToString("X2"))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                ' Negative responses cause a retry only before the deadline. After it, the
                ' attempt's result is kept even if an ECU answered negatively.
                If myStopwatch.ElapsedMilliseconds < lngFinishTime Then
                    If Not myModePIDResponse.DataSet Is Nothing Then
                        For Each ecu As ECUData In myModePIDResponse.DataSet
                            If ecu.Data.Length > 0 Then
                                If ecu.Data(0) = NegativeResponseCode Then
                                    WriteToDebug("Get Mode PID : Negative response code received, retrying...")
                                    ' The negative response code byte is cast straight to
                                    ' CommunicationResult, so the loop sees a non-Success value
                                    ' and repeats. If the deadline passes before the loop test,
                                    ' that cast value is what the caller receives.
                                    myCommResult = CType(NegativeResponseCode, CommunicationResult)
                                End If
                            End If
                        Next
                    End If

                End If
            Loop Until myCommResult = CommunicationResult.Success Or myCommResult = CommunicationResult.NoSupportedModes Or
            myStopwatch.ElapsedMilliseconds > lngFinishTime
            myModePIDResponse.CommResultSet = myCommResult
            If Not myModePIDResponse.DataSet Is Nothing Then
                For Each ecu As ECUData In myModePIDResponse.DataSet
                    If ecu.Data.Length > 0 Then
                        ' Negative-response entries are stamped with the requested mode and PID so
                        ' the caller can tell which request they answer.
                        If ecu.Data(0) = NegativeResponseCode Then
                            ecu.ModeSet = mode
                            ecu.PIDSet = pid
                        End If
                    End If
                Next
            End If
            WriteToDebug("Get Mode PID : CommunicationResult = " & myModePIDResponse.CommResult.ToString())


            ' The log entry holds the final communication result and the data built by
            ' CopyModePidResponseToLogData for this mode and its single PID.
            QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetModePID",
                .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myModePIDResponse.CommResult, .DataSet = CopyModePidResponseToLogData(mode, New List(Of Byte) From {pid})}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
            Return (myModePIDResponse)

        End SyncLock

    End Function

#End Region


End Class
