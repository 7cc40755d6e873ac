' Answers OBD mode/PID requests by sending them through an interpreter reached over a serial or
' TCP/IP link, and keeps a log entry for each answer. Each public request method takes lockObject,
' connects on demand by trying the protocols in myOBDProtocolAttemptOrder, then repeats the
' request until it gets Success or NoSupportedModes, or until intMaxWaitTime milliseconds on
' myStopwatch have passed. Results pass through the shared fields myModePIDResponse, myCommResult
' and myECUS, which the methods read right after each request call. OpenComPort picks a serial
' port (configured or found by a WMI search) and otherwise falls back to TCP/IP.
#Region "Imports"
Imports System.Xml.Serialization
Imports System.Threading
Imports SGS.Testcom
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Description
#End Region

Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD

#Region "Declarations"
#End Region


#Region "IDAD Public Functions"
    ''' <summary>
    ''' Requests one PID in one mode, optionally limited to the ECUs in ecus. The result is the
    ''' shared myModePIDResponse object, whose CommResultSet holds the final myCommResult.
    ''' </summary>
    Public Function GetModePID(mode As Byte, pid As Byte, ecus As System.Collections.Generic.IList(Of Byte())) As SGS.Testcom.IModePIDResponse Implements SGS.Testcom.IDAD.GetModePID
        ' The lock is held for the whole exchange because the request helpers and the checks below
        ' all use the same instance fields. Two callers interleaving would overwrite each other's
        ' response and result.
        SyncLock lockObject

            'Create Log output of requested ECUS
            Dim EcuString As String = ""
            ' When ecus is Nothing, EcuString stays empty and the log lines show no ECU list.
            If Not ecus Is Nothing Then
                For Each bA As Byte() In ecus
                    ' Each address is written as unbroken hex followed by a space. For example,
                    ' the bytes {&H7E, &H08} become "7E08 ".
                    EcuString = EcuString & System.BitConverter.ToString(bA).Replace("-", "") & " "
                Next
            End If
            WriteToDebug("Get Mode PID (ecus): " & EcuString)

            ' When AllowNonBARModes is True, every mode value goes on to the vehicle request
            ' below.
            If AllowNonBARModes = False Then
                ' These three modes are refused while AllowNonBARModes is False. The vehicle
                ' is not contacted for them.
                If mode = &H2 Or mode = &H5 Or mode = &H8 Then
                    'MODES
                    'Modes 0x5, 0x2, and 0x8 have been DROPPED in the WEP Requirements. 
                    'As a result of this decision, the DAD will reject any 
                    'of these three modes. It now incumbent upon the ECM to support 
                    'this decision by not calculating 0x5, 0x2, and 0x8 requests.
                    WriteToDebug("DAD Unsupported Mode " & mode.ToString("X2") & " Requested ")
                    WriteToDebug("Get Mode PID (ecus): " & EcuString & " CommunicationResult = " & CommunicationResult.NoSupportedModes.ToString)
                    ' LastErrorDescription is the enum member name of GetLastError. Enum.GetName
                    ' gives Nothing if the code is not a defined member of enumErrorCodes.
                    QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                      .Method = "GetModePID (ecus): " & EcuString,
                                                                                      .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes},
                                                                                      .LastError = GetLastError,
                                                                                      .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    ' A fresh response object is returned here, and myModePIDResponse is not
                    ' touched on this path.
                    Return New ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes}
                End If
            End If

            ' The shared response is reset before connecting. myECUS stays Nothing while
            ' connecting, so the ECU filter applies only to the request loop below.
            myModePIDResponse = New ModePIDResponse
            myECUS = Nothing
            ' Connection is attempted only while bVehicleConnected is False. Protocols are tried
            ' in list order, and the first Success stops the search.
            If Not bVehicleConnected Then
                'Setup preffered protocols and connect to vehicle
                For Each strProtocol As String In myOBDProtocolAttemptOrder
                    myCommResult = VehicleConnect(BARProtocolNameToNumber(strProtocol), False)
                    If myCommResult = CommunicationResult.Success Then Exit For
                Next
                ' If myOBDProtocolAttemptOrder is empty, myCommResult keeps whatever value it had
                ' before this call.
                If myCommResult <> CommunicationResult.Success Then
                    WriteToDebug("Get Mode PID (ecus): " & EcuString & " CommunicationResult = " & myCommResult.ToString())
                    QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                      .Method = "GetModePID (ecus): " & EcuString,
                                                                                      .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myCommResult},
                                                                                      .LastError = GetLastError,
                                                                                      .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                    Return New ModePIDResponse With {.CommResultSet = myCommResult}
                End If
            End If
            ' The deadline is an absolute stopwatch reading. For example, elapsed 12000 plus
            ' intMaxWaitTime 5000 gives 17000. Because the loop tests at its end, at least one
            ' attempt is made even when intMaxWaitTime is 0.
            Dim lngTimeOutTime As Long = myStopwatch.ElapsedMilliseconds + intMaxWaitTime
            Do
                ' Each attempt starts from a new response and restores the caller's ECU filter, so
                ' data from a failed attempt does not carry into the next one.
                myModePIDResponse = New ModePIDResponse
                myECUS = ecus
                If Not DisableAutoQueryInfotypeSupportedandCount Then
                    If strProtocolName <> "ICAN11bt500" And strProtocolName <> "ICAN29bt500" And strProtocolName <> "ICAN11bt250" And strProtocolName <> "ICAN29bt250" Then
                        ' For mode 9 on the non-ICAN protocols, an even pid with a non-zero low
                        ' nibble first triggers two requests: (9, 0) and (9, pid - 1). For
                        ' example, pid &H0A sends (9,&H00) then (9,&H09), while &H10 and &H03 send
                        ' neither. Since pid is at least 2 here, pid - 1 cannot underflow.
                        If mode = &H9 And (pid And &H1) <> &H1 And (pid And &HF) <> 0 Then
                            RequestDADDiagnosticData(&H9, &H0)
                            ' The answers to the preliminary requests are thrown away by replacing
                            ' the response before the real request is made.
                            myModePIDResponse = New ModePIDResponse With {.CommResultSet = myCommResult}
                            RequestDADDiagnosticData(&H9, pid - 1)
                            myModePIDResponse = New ModePIDResponse With {.CommResultSet = myCommResult}
                        End If
                    End If
                End If
                ' Both flags are cleared before every attempt, so their state reflects only the
                ' request that follows.
                bTempCRCChecksumError = False
                bPreviousModePidSuccess = False
                RequestDADDiagnosticData(mode, pid)
                myModePIDResponse.CommResultSet = myCommResult
                ' A successful reply is still rejected if any positive ECU entry carries a
                ' different PID than requested. For example, asking for &H0C and receiving &H0D
                ' changes the result to VehicleTimeout, so the loop repeats until the deadline.
                If myCommResult = CommunicationResult.Success Then
                    If Not myModePIDResponse.DataSet Is Nothing Then
                        For Each dd As ECUData In myModePIDResponse.DataSet
                            If dd.Data.Length > 0 Then
                                ' Entries whose first byte is NegativeResponseCode are left out of
                                ' the PID comparison. They are handled by the retry check below.
                                If dd.Data(0) <> NegativeResponseCode Then
                                    If dd.PIDSet <> pid Then
                                        myCommResult = CommunicationResult.VehicleTimeout
                                        WriteToDebug("Get Mode PID : Error! Expecting PID " & pid.ToString("X2") & " Received PID " & dd.PIDSet.ToString("X2"))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                '**Retry if timeout has not been reached, and a negative response was received
                If myStopwatch.ElapsedMilliseconds < lngTimeOutTime Then
                    ' This check runs only while time remains. Any negative reply then replaces
                    ' myCommResult, so the Loop Until test fails and the request is sent again.
                    ' After the deadline, a negative reply is left as received.
                    If Not myModePIDResponse.DataSet Is Nothing Then
                        For Each dd As ECUData In myModePIDResponse.DataSet
                            If dd.Data.Length > 0 Then
                                If dd.Data(0) = NegativeResponseCode Then
                                    WriteToDebug("Get Mode PID : Negative response code received, retrying...")
                                    myCommResult = NegativeResponseCode
                                End If
                            End If
                        Next
                    End If
                End If
            Loop Until myCommResult = CommunicationResult.Success Or myCommResult = CommunicationResult.NoSupportedModes Or myStopwatch.ElapsedMilliseconds > lngTimeOutTime
            ' The response carries the result from the last attempt. This may be VehicleTimeout or
            ' another failure if the deadline ended the loop.
            myModePIDResponse.CommResultSet = myCommResult
            If Not myModePIDResponse.DataSet Is Nothing Then
                ' Negative replies get the requested mode and pid written in, so callers can tell
                ' which request each one answers.
                For Each dd As ECUData In myModePIDResponse.DataSet
                    If dd.Data.Length > 0 Then
                        If dd.Data(0) = NegativeResponseCode Then
                            dd.ModeSet = mode
                            dd.PIDSet = pid
                        End If
                    End If
                Next
            End If
            ' The logged DataSet is built by CopyModePidResponseToLogData from the requested mode
            ' and a one-element PID list.
            WriteToDebug("Get Mode PID (ecus): " & EcuString & " CommunicationResult = " & myModePIDResponse.CommResult.ToString())
            ' Every outcome, whether passed, failed or timed out, adds one entry to QUAVARIXLogList
            ' together with the last interpreter error.
            QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                              .Method = "GetModePID (ecus): " & EcuString,
                                                                              .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myModePIDResponse.CommResult,
                                                                                                                                                .DataSet = CopyModePidResponseToLogData(mode, New System.Collections.Generic.List(Of Byte) From {pid})},
                                                                              .LastError = GetLastError,
                                                                              .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

            ' The caller gets the shared instance itself, so the next request made through this
            ' object replaces myModePIDResponse with a new response.
            Return myModePIDResponse
        End SyncLock
    End Function

    ''' <summary>
    ''' Requests several PIDs at once with no ECU filter. Only mode 1 is sent to the vehicle; every
    ''' other mode is logged and answered with NoSupportedModes.
    ''' </summary>
    Public Function GetMultiplePIDs(mode As Byte, pids As System.Collections.Generic.IList(Of Byte)) As SGS.Testcom.IModePIDResponse Implements SGS.Testcom.IDAD.GetMultiplePIDs
        SyncLock lockObject
            WriteToDebug("Get Multiple PIDS:")
            If mode = &H1 Then
                myModePIDResponse = New ModePIDResponse
                myECUS = Nothing
                ' The connection step is the same as in GetModePID: try protocols in order, then
                ' log and return the failure if none succeeds.
                If Not bVehicleConnected Then
                    'Setup preffered protocols and connect to vehicle
                    For Each strProtocol As String In myOBDProtocolAttemptOrder
                        myCommResult = VehicleConnect(BARProtocolNameToNumber(strProtocol), False)
                        If myCommResult = CommunicationResult.Success Then Exit For
                    Next

                    If myCommResult <> CommunicationResult.Success Then
                        WriteToDebug("Get Multiple PIDS: CommunicationResult = " & myCommResult.ToString())
                        QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                          .Method = "GetMultiplePIDs",
                                                                                          .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myCommResult},
                                                                                          .LastError = GetLastError,
                                                                                          .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return New ModePIDResponse With {.CommResultSet = myCommResult}
                    End If
                End If
                Dim lngTimeOutTime As Long = myStopwatch.ElapsedMilliseconds + intMaxWaitTime
                ' Unlike GetModePID, this loop checks neither PID matches nor negative replies. It
                ' retries only while myCommResult is neither Success nor NoSupportedModes and the
                ' deadline has not passed.
                Do
                    myModePIDResponse = New ModePIDResponse
                    ' myECUS is Nothing on every attempt, so all responding ECUs are included.
                    myECUS = Nothing
                    bPreviousModePidSuccess = False
                    bTempCRCChecksumError = False
                    ' The PID list is copied into an array on each attempt and passed to
                    ' RequestDADDiagnosticDataMultiPID.
                    RequestDADDiagnosticDataMultiPID(mode, pids.Cast(Of Byte).ToArray)
                    myModePIDResponse.CommResultSet = myCommResult
                Loop Until myCommResult = CommunicationResult.Success Or myCommResult = CommunicationResult.NoSupportedModes Or myStopwatch.ElapsedMilliseconds > lngTimeOutTime
                WriteToDebug("Get Multiple PIDS: CommunicationResult = " & myModePIDResponse.CommResult.ToString())
                ' The log entry's DataSet is built from the whole requested PID list.
                QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                  .Method = "GetMultiplePIDs",
                                                                                  .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myModePIDResponse.CommResult,
                                                                                                                                                    .DataSet = CopyModePidResponseToLogData(mode, pids)},
                                                                                  .LastError = GetLastError,
                                                                                  .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                Return myModePIDResponse
            Else
                ' Modes other than 1 never reach the vehicle and do not trigger a connection
                ' attempt.
                WriteToDebug("DAD Unsupported Mode " & mode.ToString("X2") & " Requested ")
                WriteToDebug("Get Multiple PIDS: CommunicationResult = " & CommunicationResult.NoSupportedModes.ToString)
                QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                  .Method = "GetMultiplePIDs",
                                                                                  .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes},
                                                                                  .LastError = GetLastError,
                                                                                  .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                Return New ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes}
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Same as the two-argument GetMultiplePIDs, except that myECUS is set to ecus before each
    ''' attempt so the request is limited to those ECUs. The log entries also carry the ECU list.
    ''' </summary>
    Public Function GetMultiplePIDs(mode As Byte, pids As System.Collections.Generic.IList(Of Byte), ecus As System.Collections.Generic.IList(Of Byte())) As SGS.Testcom.IModePIDResponse Implements SGS.Testcom.IDAD.GetMultiplePIDs
        SyncLock lockObject

            'Create Log output of requested ECUS
            Dim EcuString As String = ""
            ' A Nothing ecus leaves EcuString empty. It is also stored in myECUS inside the loop,
            ' the same state as the unfiltered overload.
            If Not ecus Is Nothing Then
                For Each bA As Byte() In ecus
                    EcuString = EcuString & System.BitConverter.ToString(bA).Replace("-", "") & " "
                Next
            End If
            WriteToDebug("Get Multiple PIDS (ecus): " & EcuString)

            If mode = &H1 Then
                myModePIDResponse = New ModePIDResponse
                myECUS = Nothing
                If Not bVehicleConnected Then
                    'Setup preffered protocols and connect to vehicle
                    For Each strProtocol As String In myOBDProtocolAttemptOrder
                        myCommResult = VehicleConnect(BARProtocolNameToNumber(strProtocol), False)
                        If myCommResult = CommunicationResult.Success Then Exit For
                    Next

                    If myCommResult <> CommunicationResult.Success Then
                        WriteToDebug("Get Multiple PIDS (ecus): " & EcuString & " CommunicationResult = " & myCommResult.ToString())
                        QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                          .Method = "GetMultiplePIDS (ecus): " & EcuString,
                                                                                          .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myCommResult},
                                                                                          .LastError = GetLastError,
                                                                                          .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return New ModePIDResponse With {.CommResultSet = myCommResult}
                    End If
                End If
                Dim lngTimeOutTime As Long = myStopwatch.ElapsedMilliseconds + intMaxWaitTime
                Do
                    myModePIDResponse = New ModePIDResponse
                    ' myECUS is Nothing during connection and is set to the caller's list only
                    ' inside the request loop.
                    myECUS = ecus
                    bPreviousModePidSuccess = False
                    bTempCRCChecksumError = False
                    RequestDADDiagnosticDataMultiPID(mode, pids.Cast(Of Byte).ToArray)
                    myModePIDResponse.CommResultSet = myCommResult
                Loop Until myCommResult = CommunicationResult.Success Or myCommResult = CommunicationResult.NoSupportedModes Or myStopwatch.ElapsedMilliseconds > lngTimeOutTime
                WriteToDebug("Get Multiple PIDS (ecus): " & EcuString & " CommunicationResult = " & myModePIDResponse.CommResult.ToString())
                QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                  .Method = "GetMultiplePIDS (ecus): " & EcuString,
                                                                                  .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = myModePIDResponse.CommResult,
                                                                                                                                                    .DataSet = CopyModePidResponseToLogData(mode, pids)},
                                                                                  .LastError = GetLastError,
                                                                                  .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                Return myModePIDResponse
            Else
                WriteToDebug("DAD Unsupported Mode " & mode.ToString("X2") & " Requested ")
                WriteToDebug("Get Multiple PIDS (ecus): " & EcuString & " CommunicationResult = " & CommunicationResult.NoSupportedModes.ToString)
                QUAVARIXLogList.Add(New DADServiceReferences.QUAVARIXLogElement With {.TestTime = Now,
                                                                                  .Method = "GetMultiplePIDS (ecus): " & EcuString,
                                                                                  .ModePIDResponse = New DADServiceReferences.ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes},
                                                                                  .LastError = GetLastError,
                                                                                  .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                Return New ModePIDResponse With {.CommResultSet = CommunicationResult.NoSupportedModes}
            End If
        End SyncLock

    End Function
#End Region

#Region "IDAD Public Properties"
    ''' <summary>
    ''' The value is stored without taking lockObject. A request already in progress keeps the
    ''' deadline it computed, and the next request uses the new value.
    ''' </summary>
    Public WriteOnly Property MaxWaitTime As Integer Implements SGS.Testcom.IDAD.MaxWaitTime
        Set(value As Integer)
            WriteToDebug("MaxWaitTime: value: " & value)
            intMaxWaitTime = value
        End Set
    End Property

    ''' <summary>
    ''' Reading under lockObject means the name is never read while a request in progress holds the
    ''' lock.
    ''' </summary>
    Public ReadOnly Property OBDProtocol As String Implements SGS.Testcom.IDAD.OBDProtocol
        Get
            SyncLock lockObject
                WriteToDebug("Get OBDProtocol: " & strProtocolName)
                Return strProtocolName
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The setter writes both m_strPort and strPort. A blank or whitespace value makes OpenComPort
    ''' search for the device port instead of using one.
    ''' </summary>
    Public Property Port As String Implements SGS.Testcom.IDAD.Port
        Get
            WriteToDebug("Get Port: " & strPort)
            Return m_strPort
        End Get
        Set(value As String)
            WriteToDebug("Set Port: " & value)
            m_strPort = value
            strPort = m_strPort
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored serial log text as it is; nothing is refreshed first.
    ''' </summary>
    Public ReadOnly Property SerialDataLog As String Implements SGS.Testcom.IDAD.SerialDataLog
        Get
            WriteToDebug("Get SerialDataLog:")
            Return strSerialDataLog
        End Get
    End Property

    Public ReadOnly Property VendorLog As String Implements SGS.Testcom.IDAD.VendorLog
        Get
            WriteToDebug("Get VendorLog:")
            ' UploadLogData runs on every read, before strVendorLog is returned.
            UploadLogData()
            Return strVendorLog
        End Get
    End Property
#End Region

#Region "Non-Public Functions"
    ''' <summary>
    ''' Chooses the link to the interpreter. A non-blank configured port is used over serial at 9600
    ''' baud. A blank one triggers a WMI search, and if the search finds nothing, TCP/IP is opened.
    ''' Either open failure gives Generic_Port_Error.
    ''' </summary>
    Private Function OpenComPort() As CommunicationResult
        ' The interpreter's wait time is set to TIME_OUT here, independent of the MaxWaitTime
        ' property.
        myELMComm.MaxWaitTime = TIME_OUT
        ' strPort is replaced only when m_strPort is blank. Otherwise it keeps the value written
        ' through Port.
        If String.IsNullOrWhiteSpace(m_strPort) Then strPort = DetectDADPort()
        ' strPort is Nothing only when no port was configured and no matching device was found, so
        ' TCP/IP is used.
        If strPort Is Nothing Then
            If Not myELMComm.OpenComPort(clsELMComm.enumInterface.TCPIP) Then
                WriteToDebug("An error occurred opening the TCP/IP port and/or communicating with the OBD Interpreter!")
                Return CommunicationResult.Generic_Port_Error
            End If
        Else
            myELMComm.PortName = strPort
            myELMComm.BaudRate = "9600"
            If Not myELMComm.OpenComPort(clsELMComm.enumInterface.Serial) Then
                WriteToDebug("An error occurred opening the comport and/or communicating with the OBD Interpreter!")
                Return CommunicationResult.Generic_Port_Error
            End If
        End If
        Return CommunicationResult.Success
    End Function

    ''' <summary>
    ''' Returns the DeviceID (such as "COM3") of the first serial port whose Description matches the
    ''' WAQL filter. It returns Nothing when there is no match or the WMI query throws.
    ''' </summary>
    Private Function DetectDADPort() As String
        Try
            Dim searcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SerialPort where Description = 'WEP Data Acquisition Device'")
            For Each queryObj As System.Management.ManagementObject In searcher.Get()
                Debug.WriteLine(queryObj.Item("Caption"))
                Debug.WriteLine(queryObj.Item("Description"))
                Debug.WriteLine(queryObj.Item("DeviceID"))
                Debug.WriteLine(queryObj.Item("Name"))
                Debug.WriteLine(queryObj.Item("PNPDeviceID"))
                ' The Description is checked again inside the loop, which repeats the WHERE filter
                ' of the query.
                If queryObj.Item("Description") = "WEP Data Acquisition Device" Then
                    Return queryObj.Item("DeviceID")
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every serial port and compares each Description in the loop. It returns the DeviceID
    ''' of the first self-test module found, or Nothing when none matches or the query fails.
    ''' </summary>
    Private Function DetectSelfTesterPort() As String
        Try
            Dim searcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SerialPort")
            For Each queryObj As System.Management.ManagementObject In searcher.Get()
                Debug.WriteLine(queryObj.Item("Caption"))
                Debug.WriteLine(queryObj.Item("Description"))
                Debug.WriteLine(queryObj.Item("DeviceID"))
                Debug.WriteLine(queryObj.Item("Name"))
                Debug.WriteLine(queryObj.Item("PNPDeviceID"))
                If queryObj.Item("Description") = "WEP DAD Self-Test Module" Then
                    Return queryObj.Item("DeviceID")
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region


End Class
