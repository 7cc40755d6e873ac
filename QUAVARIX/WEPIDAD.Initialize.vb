' Opens a vehicle session and reads device identity for the WEPIDAD adapter, with every public
' method serialized on lockObject because they share the fields myCommResult and
' myDADStringResponse. Initialize builds an ordered list of OBD protocol names and passes each one
' to VehicleConnect until one connects. GetFirmwareVersion and GetSerialNumber work only in idle
' mode. Each attaches a DeviceResponse handler, sends one command through myELMComm, detaches the
' handler in a Finally block and then reads its result from myDADStringResponse. Every path except
' the "Not idle." refusal adds an entry to QUAVARIXLogList with the result and the last error
' code.
Imports SocketTools
Imports QUAVARIX.clsELMComm
Imports System.Threading

Imports QUAVARIX.DADServiceReferences

Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD

#Region " Class-wide Declarations "

    'Command Variables

#End Region

#Region "Internal Functions"

    ''' <summary>
    ''' Initializes the DAD
    ''' </summary>
    ''' <returns>DAD Communication Result</returns>
    ''' <remarks></remarks>
    Public Function Initialize(ByVal obdProtocolAttemptOrder As IList(Of String), ByVal vinMask As String) As SGS.Testcom.CommunicationResult Implements SGS.Testcom.IDAD.Initialize
        ' Holding the shared lock for the whole method keeps a firmware or serial query from
        ' running mid-connect and overwriting myCommResult.
        SyncLock lockObject
            WriteToDebug("Initialize:")

            WriteToDebug("Initialize: VINmask = " & vinMask)
            ' The mask is kept in logVINMask and is not used anywhere else in this method.
            logVINMask = vinMask

            ' Clearing these at the start keeps a protocol name or VIN from an earlier session
            ' from carrying into this one.
            strProtocolName = ""
            logOBDVIN = ""

            ' A caller-supplied list is edited in place, so it must allow Insert. Only the first
            ' "ICAN11BT" and the first "ICAN29BT" are expanded into a 500 entry followed by a 250
            ' entry. For example, {"AUTO","ICAN11BT","KWPS"} becomes
            ' {"AUTO","ICAN11BT500","ICAN11BT250","KWPS"}.
            If obdProtocolAttemptOrder IsNot Nothing Then
                Dim index As Integer = 0
                index = obdProtocolAttemptOrder.IndexOf("ICAN11BT")
                If index >= 0 Then
                    obdProtocolAttemptOrder(index) = "ICAN11BT500"
                    obdProtocolAttemptOrder.Insert(index + 1, "ICAN11BT250")
                End If
                index = obdProtocolAttemptOrder.IndexOf("ICAN29BT")
                If index >= 0 Then
                    obdProtocolAttemptOrder(index) = "ICAN29BT500"
                    obdProtocolAttemptOrder.Insert(index + 1, "ICAN29BT250")
                End If
                ' ToList copies the edited entries into a new list, so later changes to the
                ' caller's list do not change the attempt order.
                myOBDProtocolAttemptOrder = obdProtocolAttemptOrder.ToList
            Else
                ' The default order is rebuilt on every call, so nothing is left over from a
                ' previous Initialize. Each protocol name is added three times in a row, which
                ' gives it three connection attempts before the next protocol is tried.
                myOBDProtocolAttemptOrder.Clear()

                ' Both defaults use the same sequence, with 500 entries before 250 entries.
                ' Current firmware also puts three "AUTO" attempts first, while the old-firmware
                ' list starts directly at "JVPW1850".
                If Not myELMComm.OldFirmware Then

                    'OBD Protocol Identifier
                    myOBDProtocolAttemptOrder.Add("AUTO")
                    myOBDProtocolAttemptOrder.Add("AUTO")
                    myOBDProtocolAttemptOrder.Add("AUTO")
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("I914")
                    myOBDProtocolAttemptOrder.Add("I914")
                    myOBDProtocolAttemptOrder.Add("I914")
                Else

                    'OBD Protocol Identifier
                    'Proto Check for old firmware
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JVPW1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("JPWM1850")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT500")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN11BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("ICAN29BT250")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPS")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("KWPF")
                    myOBDProtocolAttemptOrder.Add("I914")
                    myOBDProtocolAttemptOrder.Add("I914")
                    myOBDProtocolAttemptOrder.Add("I914")

                End If
            End If

            ' Each name is turned into a protocol number by BARProtocolNameToNumber before
            ' connecting. If the list is empty, the loop never runs and myCommResult keeps
            ' whatever value it held before this call.
            For Each strTempProtocolName As String In myOBDProtocolAttemptOrder
                WriteToDebug("Initialize: Protocol = " & strTempProtocolName)
                myCommResult = VehicleConnect(BARProtocolNameToNumber(strTempProtocolName), False)
                If myCommResult = SGS.Testcom.CommunicationResult.Success Then Exit For
                ' InvalidDataFromVehicle is accepted as Success only when both flags are True at
                ' this point. In every other case the loop moves on to the next entry.
                If myCommResult = SGS.Testcom.CommunicationResult.InvalidDataFromVehicle And bTempCRCChecksumError And bPreviousModePidSuccess Then
                    myCommResult = SGS.Testcom.CommunicationResult.Success
                    Exit For
                End If
            Next

            ' If no entry succeeded, myCommResult holds the result of the last attempt only.
            WriteToDebug("Initialize: CommunicationResult = " & myCommResult.ToString)

            ' Enum.GetName returns Nothing when LastError does not match a named member of
            ' enumErrorCodes, so LastErrorDescription can be empty in the log.
            QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "Initialize", .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
            Return myCommResult
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the firmware version
    ''' 
    ''' Associated DAD Interface Function: Unique Function
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetFirmwareVersion() As SGS.Testcom.IDADResponse(Of String) Implements SGS.Testcom.IDAD.GetFirmwareVersion
        SyncLock lockObject
            Dim bmyReturnCode As Boolean
            WriteToDebug("GetFirmwareVersion:")

            ' A busy device is refused at once with DADError. This early return writes no log
            ' entry.
            If myELMComm.CurrentMode <> enumModes.idle Then
                Return New DADResponse(Of String) With {.CommResultSet = SGS.Testcom.CommunicationResult.DADError, .DataSet = "Not idle."}
            End If

            ' Handlers are added inside the Try so that the Finally removes them even on an early
            ' Return or an exception. Otherwise they would pile up on DeviceResponse and fire more
            ' than once on later calls.
            Try
                'tell the device to do a WEP VID
                AddHandler myELMComm.DeviceResponse, AddressOf VersionIDResponse

                ' A WEP board takes two commands. While the second command runs, both
                ' VersionIDResponse and InternalVersionIDResponse are attached.
                If myELMComm.WEPBoard Then
                    'need to get internal WEP VID
                    bmyReturnCode = myELMComm.WEPVersionID
                    If Not bmyReturnCode Then
                        WriteToDebug("Version ID Command Failed!")
                        ' The failed send raised DeviceError or a timeout, whose handlers
                        ' (HandleErrors, UpdateDeviceMode, ReportTimeout) set myCommResult.
                        WriteToDebug("GetFirmwareVersion: CommunicationResult = " & myCommResult.ToString())

                        QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetFirmwareVersion", .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult, .DataSet = "Version ID Command Failed!"}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return New DADResponse(Of String) With {.CommResultSet = myCommResult, .DataSet = "Version ID Command Failed!"}
                    End If
                    ' This saves the outcome of the first command before the internal query can
                    ' overwrite the shared response.
                    myCommResult = myDADStringResponse.CommResult

                    AddHandler myELMComm.DeviceResponse, AddressOf InternalVersionIDResponse

                    ' The Boolean returned by the internal query is not checked here.
                    myELMComm.WEPInternalVersionID()
                    ' The saved outcome is written back, so the reported CommResult is the one
                    ' from the first command, whatever the internal query reported.
                    myDADStringResponse.CommResultSet = myCommResult
                Else


                    ' Boards other than WEP need only the single VersionID command.
                    bmyReturnCode = myELMComm.VersionID
                    If Not bmyReturnCode Then
                        'fail command
                        WriteToDebug("Version ID Command Failed!")
                        WriteToDebug("GetFirmwareVersion: CommunicationResult = " & myCommResult.ToString())

                        QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetFirmwareVersion", .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult, .DataSet = "Version ID Command Failed!"}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return New DADResponse(Of String) With {.CommResultSet = myCommResult, .DataSet = "Version ID Command Failed!"}
                    End If
                End If
            Finally
                ' Removing a handler that was never added, as happens on the non-WEP path, is
                ' harmless in Visual Basic.
                RemoveHandler myELMComm.DeviceResponse, AddressOf VersionIDResponse
                RemoveHandler myELMComm.DeviceResponse, AddressOf InternalVersionIDResponse
            End Try

            ' Success and failure both come back through myDADStringResponse. The CommResult and
            ' Data logged here are the same values the caller receives.
            WriteToDebug("GetFirmwareVersion: CommunicationResult = " & myDADStringResponse.CommResult.ToString())

            QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetFirmwareVersion", .DADResponse = New DADResponseOfstring With {.CommResultSet = myDADStringResponse.CommResult, .DataSet = myDADStringResponse.Data}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
            Return myDADStringResponse
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the serial number
    ''' 
    ''' Associated DAD Interface Function: Unique Function
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetSerialNumber() As SGS.Testcom.IDADResponse(Of String) Implements SGS.Testcom.IDAD.GetSerialNumber
        SyncLock lockObject
            WriteToDebug("GetSerialNumber:")

            ' As in GetFirmwareVersion, a device that is not idle gets DADError and nothing is
            ' logged.
            If myELMComm.CurrentMode <> enumModes.idle Then
                Return New DADResponse(Of String) With {.CommResultSet = SGS.Testcom.CommunicationResult.DADError, .DataSet = "Not idle."}
            End If

            ' The read is tried up to three times, but only while the command sends and its
            ' response reports something other than Success. A failed send returns immediately
            ' with no further tries.
            For index As Integer = 1 To 3
                Try
                    'tell the device to do readdeviceserialnumber
                    AddHandler myELMComm.DeviceResponse, AddressOf ReadWEPSerialNumberResponse
                    Dim retVal As Boolean = False
                    ' Both board types use ReadWEPSerialNumberResponse, so the failure text below
                    ' names WEP even when ReadDeviceSerialNumber was used.
                    If myELMComm.WEPBoard Then
                        retVal = myELMComm.ReadWEPSerialNumber
                    Else
                        retVal = myELMComm.ReadDeviceSerialNumber
                    End If
                    If Not retVal Then
                        'fail command
                        WriteToDebug("Read WEP Serial Number Command Failed!")
                        WriteToDebug("GetSerialNumber: CommunicationResult = " & myCommResult.ToString())

                        QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetSerialNumber", .DADResponse = New DADResponseOfstring With {.CommResultSet = myCommResult, .DataSet = "Read WEP Serial Number Command Failed!"}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                        Return New DADResponse(Of String) With {.CommResultSet = myCommResult, .DataSet = "Read WEP Serial Number Command Failed!"}
                    End If
                Finally
                    RemoveHandler myELMComm.DeviceResponse, AddressOf ReadWEPSerialNumberResponse
                End Try

                WriteToDebug("GetSerialNumber: CommunicationResult = " & myDADStringResponse.CommResult.ToString())

                ' Every attempt that sends writes its own log entry, so three unsuccessful reads
                ' leave three entries.
                QUAVARIXLogList.Add(New QUAVARIXLogElement With {.TestTime = Now, .Method = "GetSerialNumber", .DADResponse = New DADResponseOfstring With {.CommResultSet = myDADStringResponse.CommResult, .DataSet = myDADStringResponse.Data}, .LastError = GetLastError, .LastErrorDescription = [Enum].GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

                If myDADStringResponse.CommResult = SGS.Testcom.CommunicationResult.Success Then
                    Exit For
                End If
            Next
            ' After three unsuccessful attempts, this returns the response from the third attempt.
            Return myDADStringResponse
        End SyncLock
    End Function

#End Region

#Region "Device Debugging Functions"

    ''' <summary>
    ''' Adds a fixed prefix to the text and passes it to WriteToDebug, so emulator messages can be
    ''' told apart in the same debug output.
    ''' </summary>
    Private Sub EmulatorDeviceDebug(ByVal strToWrite As String)
        WriteToDebug("EmulatorDeviceDebug: " & strToWrite)
    End Sub

#End Region

End Class
