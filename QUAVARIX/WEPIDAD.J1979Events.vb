' Turns replies from the adapter and emulator links, and from the J1979 decoder, into the shared
' result fields of the WEPIDAD device class. Each one-shot response handler removes itself from
' DeviceResponse and then sets myCommResult or myDADStringResponse for the code that sent the
' command. Decoded messages go from myDecoderFactory.MessageDecoded into one clsJ1979 object per
' source address, kept in dictJ1979Responses. That object's events log the data and, while
' myModePIDResponse is set, add ECUData entries to myECUDataArray. GetPIDS and GetPIDSTest drive
' this path through mode 1 GetModePID calls: first they walk the supported-PID range bitmaps, then
' they request each supported PID.
Imports SGS.Testcom
Imports System.ServiceModel

Partial Public Class WEPIDAD
    Implements IDAD
#Region "Variable Declarations"

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' A 'SYDERIO' board serial is cut to 8 characters and must start with "WP". Otherwise the
    ''' value is still stored but the read is reported as failed.
    ''' </summary>
    Private Sub ReadWEPSerialNumberResponse(ByVal strResponse As String)
        ' Starts at DADError, so the result stays a failure unless a branch below sets Success.
        myDADStringResponse.CommResultSet = CommunicationResult.DADError
        ' The handler removes itself before doing any work, so it runs for exactly one device
        ' response. It must be added again before every serial read.
        RemoveHandler myELMComm.DeviceResponse, AddressOf ReadWEPSerialNumberResponse
        Try
            'Fix to pull serial number properly
            WriteToDebug("Response: " & strResponse)
            If (myELMComm.WEPBoard) Then
                ' For a WEP board, a longer reply is cut to its first 8 characters, so
                ' "WP123456XY" becomes "WP123456". A reply shorter than 2 characters makes
                ' Substring throw, and the Catch then reports DADError without storing anything.
                If (strResponse.Length > 8) Then strResponse = strResponse.Substring(0, 8)
                If strResponse.Substring(0, 2) = "WP" Then
                    myDADStringResponse.DataSet = strResponse
                    logDADSerial = strResponse
                    myDADStringResponse.CommResultSet = CommunicationResult.Success
                Else
                    myDADStringResponse.DataSet = strResponse
                    logDADSerial = strResponse
                    myDADStringResponse.CommResultSet = CommunicationResult.DADError
                End If
            Else
                ' Any other board takes the reply as it is, with no format check, and reports
                ' Success.
                myDADStringResponse.DataSet = strResponse
                logDADSerial = strResponse
                myDADStringResponse.CommResultSet = CommunicationResult.Success
            End If
        Catch ex As Exception
            myDADStringResponse.CommResultSet = CommunicationResult.DADError
        End Try
    End Sub

    ''' <summary>
    ''' Runs once on the emulator link and checks that the reply names one of nine protocol
    ''' identifiers. The reply is upper-cased, so the match ignores case.
    ''' </summary>
    Private Sub SetEmulatorProtocolandSaveResponse(ByVal strResponse As String)
        WriteToDebug("SetEmulatorProtocolandSaveResponse: strResponse: [" & strResponse & "]")
        myCommResult = CommunicationResult.InvalidDataFromVehicle
        RemoveHandler myEMUComm.DeviceResponse, AddressOf SetEmulatorProtocolandSaveResponse
        ' Contains is a substring test, so extra text around a protocol name still matches. Every
        ' matching Case gives the same Success result.
        Select Case True
            Case UCase(strResponse).Contains("J1850_PWM"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("J1850_VPW"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("ISO_9141_2"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("ISO_14230_4_KWP_5"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("ISO_14230_4_KWP_FAST"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("CAN_11_500"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("CAN_29_500"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("CAN_11_250"): myCommResult = CommunicationResult.Success
            Case UCase(strResponse).Contains("CAN_29_250"): myCommResult = CommunicationResult.Success
            Case Else: myCommResult = CommunicationResult.InvalidDataFromVehicle
        End Select
    End Sub
    ''' <summary>
    ''' Runs once on the emulator link. Only a reply containing "What is that?" counts as success;
    ''' any other reply leaves InvalidDataFromVehicle.
    ''' </summary>
    Private Sub EMUATCommandResponse(ByVal strResponse As String)
        WriteToDebug("EMUATCommandResponse: myEMUComm.ATCommand: [" & myEMUComm.ATCommand & "] strResponse: [" & strResponse & "]")
        myCommResult = CommunicationResult.InvalidDataFromVehicle
        RemoveHandler myEMUComm.DeviceResponse, AddressOf EMUATCommandResponse
        If Trim(strResponse).Contains("What is that?") Then
            myCommResult = CommunicationResult.Success
        End If
    End Sub
    ''' <summary>
    ''' Removes itself from myELMComm, not myEMUComm, so it expects the reset reply on the adapter
    ''' link. Success needs the expected banner text somewhere in the trimmed reply.
    ''' </summary>
    Private Sub EMResetResponse(ByVal strResponse As String)
        WriteToDebug("EMResetResponse: strResponse: [" & strResponse & "]")
        myCommResult = CommunicationResult.InvalidDataFromVehicle
        RemoveHandler myELMComm.DeviceResponse, AddressOf EMResetResponse
        WriteToDebug("Response: " & strResponse)

        If (Trim(strResponse).Contains("SYDERIO ECU Simu")) Then
            myCommResult = CommunicationResult.Success
        End If
    End Sub

#Region "J1979 Events"
    ''' <summary>
    ''' Maps decoder protocol errors onto myCommResult. Any enum value not listed leaves
    ''' myCommResult unchanged.
    ''' </summary>
    Private Sub myJ1979Response_ProtocolError(ByVal ProtocolError As clsJ1979.enumProtocolErrors, ByVal strToWrite As String) Handles myJ1979Response.ProtocolError
        WriteToDebug("J1979 Error: " & strToWrite)
        Select Case ProtocolError
            Case clsJ1979.enumProtocolErrors.NotSupported : myCommResult = CommunicationResult.NoSupportedModes
            Case clsJ1979.enumProtocolErrors.InvalidData : myCommResult = CommunicationResult.InvalidDataFromVehicle
            Case clsJ1979.enumProtocolErrors.UndefinedError : myCommResult = CommunicationResult.InvalidDataFromVehicle
        End Select
    End Sub

    Private Sub myJ1979Response_VehicleConnected() Handles myJ1979Response.VehicleConnected
        ' Logs "Vehicle Connected." only while bVehicleConnected is False, so repeated events do
        ' not flood the debug log.
        If Not bVehicleConnected Then
            WriteToDebug("Vehicle Connected.")
            bVehicleConnected = True
        End If

    End Sub

    ''' <summary>
    ''' Logs every response, then adds it to myModePIDResponse when a request is pending. The empty
    ''' Catch discards any exception, such as one from a response too short for the indexes used.
    ''' That message then adds nothing and myCommResult keeps its value.
    ''' </summary>
    Private Sub myJ1979Response_GenericCurrentPowerTrainDiagnosticResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal DataBytes() As Byte, ByVal bBarInfoTypeFail As Boolean) Handles myJ1979Response.GenericCurrentPowerTrainDiagnosticResponse
        Try
            Dim nextData As String = ""
            Dim chrDataLetter As String = "A"
            Dim iDataCount As Integer = 0
            Dim bZEncountered As Boolean = False
            ' Uses the low nibble of the response service byte. Services 3, 4, 7 and A (for
            ' example 0x43) carry no PID, so data starts at index 1; all others have a PID at
            ' index 1 and data from index 2.
            If (DataBytes(0) And &HF) = &H3 Or (DataBytes(0) And &HF) = &H4 Or (DataBytes(0) And &HF) = &H7 Or (DataBytes(0) And &HF) = &HA Then
                For i As Integer = DataBytes.GetLowerBound(0) + 1 To DataBytes.GetUpperBound(0)
                    nextData &= " DATA " & chrDataLetter & ": " & DataBytes(i).ToString("X2") & " "
                    If Not bZEncountered Then
                        ' Data labels run A to Z. After Z the letter step passes "Z", which sets
                        ' bZEncountered, and labels become two-digit counters: the 27th byte is
                        ' "01", the 28th "02", and so on.
                        chrDataLetter = Chr(Asc(chrDataLetter) + 1)
                        If Asc(chrDataLetter) > Asc("Z") Then bZEncountered = True
                    End If
                    If bZEncountered Then
                        iDataCount += 1
                        chrDataLetter = iDataCount.ToString("D2")
                    End If
                Next
                WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " SIDPR: " & DataBytes(0).ToString("X2") & " " & Trim(nextData))

            Else
                ' Same labelling as above, but starting one byte later because index 1 is logged
                ' separately as the PID.
                For i As Integer = DataBytes.GetLowerBound(0) + 2 To DataBytes.GetUpperBound(0)
                    nextData &= " DATA " & chrDataLetter & ": " & DataBytes(i).ToString("X2") & " "
                    If Not bZEncountered Then
                        chrDataLetter = Chr(Asc(chrDataLetter) + 1)
                        If Asc(chrDataLetter) > Asc("Z") Then bZEncountered = True
                    End If
                    If bZEncountered Then
                        iDataCount += 1
                        chrDataLetter = iDataCount.ToString("D2")
                    End If
                Next
                WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " SIDPR: " & DataBytes(0).ToString("X2") & "  PID: " & DataBytes(1).ToString("X2") & " " & Trim(nextData))

            End If

            ' Data is only collected while a mode/PID request has set myModePIDResponse.
            ' Otherwise the message is only logged.
            If IsNothing(myModePIDResponse) Then Return

            Dim myECUData As New ECUData
            Dim bECUFound As Boolean = False

            ' When myECUS is set, responses from ECUs not in it are dropped; when it is Nothing,
            ' every ECU is kept. Each address is compared byte by byte with SequenceEqual.
            If Not IsNothing(myECUS) Then
                For Each tempECU As Byte() In myECUS
                    If tempECU.SequenceEqual(ECU) Then
                        bECUFound = True
                        Exit For
                    End If
                Next
                If Not bECUFound Then Return
            End If

            myECUData.AddressSet = ECU
            ' Only the low nibble is stored, so a 0x41 response is saved as mode 1.
            myECUData.ModeSet = DataBytes(0) And &HF
            Dim DataByteTemp() As Byte
            ' Services 3, 4, 7 and A get PID 0, and everything after the service byte becomes
            ' data. For example, 43 01 33 stores data 01 33.
            If (DataBytes(0) And &HF) = &H3 Or (DataBytes(0) And &HF) = &H4 Or (DataBytes(0) And &HF) = &H7 Or (DataBytes(0) And &HF) = &HA Then
                myECUData.PIDSet = 0
                ReDim DataByteTemp(DataBytes.GetUpperBound(0) - 1)
                Array.ConstrainedCopy(DataBytes, 1, DataByteTemp, 0, DataBytes.GetLength(0) - 1)
                myECUData.DataSet = DataByteTemp
            ElseIf (DataBytes(0) And &HF) = &H6 And (DataBytes(1) Mod 32) <> 0 Then
                myECUData.PIDSet = DataBytes(1)
                ReDim DataByteTemp(DataBytes.GetUpperBound(0) - 1)
                Array.ConstrainedCopy(DataBytes, 1, DataByteTemp, 0, DataBytes.GetLength(0) - 1)
                myECUData.DataSet = DataByteTemp
            ElseIf bBarInfoTypeFail Then
                myECUData.PIDSet = DataBytes(1)
                ReDim DataByteTemp(DataBytes.GetUpperBound(0) - 3)
                Array.ConstrainedCopy(DataBytes, 3, DataByteTemp, 0, DataBytes.GetLength(0) - 3)
                myECUData.DataSet = DataByteTemp
            ElseIf DataBytes(0) = NegativeResponseCode Then
                myECUData.ModeSet = NegativeResponseCode
                ReDim DataByteTemp(2)
                DataByteTemp(0) = NegativeResponseCode
                DataByteTemp(1) = DataBytes(1)
                DataByteTemp(2) = DataBytes(2)
                myECUData.DataSet = DataByteTemp
            Else
                ' Default case: the service and PID bytes are stripped. For example, 41 0C 1A F8
                ' gives PID 0x0C and data 1A F8.
                myECUData.PIDSet = DataBytes(1)
                ReDim DataByteTemp(DataBytes.GetUpperBound(0) - 2)
                Array.ConstrainedCopy(DataBytes, 2, DataByteTemp, 0, DataBytes.GetLength(0) - 2)
                myECUData.DataSet = DataByteTemp
            End If
            ' The working array gets one slot more than the response's current DataSet, and ReDim
            ' Preserve keeps earlier entries. With two stored entries (upper bound 1), the array
            ' grows to three, and the new entry would go in the last slot.
            If myModePIDResponse.DataSet Is Nothing Then
                ReDim myECUDataArray(0)
            Else
                ReDim Preserve myECUDataArray(myModePIDResponse.DataSet.GetUpperBound(0) + 1)
            End If

            Dim iAdd As Integer
            Dim bAdded As Boolean = False
            ' An entry with the same address, mode and PID gets the new bytes appended instead of
            ' taking a new slot. For example, 2 existing bytes plus 3 new bytes give 5.
            If myECUDataArray(0) IsNot Nothing Then
                For Each existingData In myECUDataArray
                    If existingData IsNot Nothing Then
                        If existingData.Address.SequenceEqual(myECUData.Address) And existingData.Mode = myECUData.Mode And existingData.PID = myECUData.PID Then
                            iAdd = existingData.DataSet.Length
                            Array.Resize(existingData.DataSet, iAdd + myECUData.DataSet.Length)

                            Array.Copy(myECUData.DataSet, 0, existingData.DataSet, iAdd, myECUData.DataSet.Length)

                            bAdded = True


                        End If
                    End If

                Next
            End If
            ' Only an unmerged response fills the spare last slot.
            If Not bAdded Then
                myECUDataArray(myECUDataArray.GetUpperBound(0)) = myECUData
            End If

            ' After a merge the spare slot is still empty, so it is trimmed off and the entry
            ' count stays the same.
            If myECUDataArray(myECUDataArray.GetUpperBound(0)) Is Nothing Then
                ReDim Preserve myECUDataArray(myECUDataArray.GetUpperBound(0) - 1)

            End If

            ' Success is set when at least one entry is not a negative response. If every entry is
            ' negative, myCommResult keeps whatever it already held. The loop reuses the myECUData
            ' variable.
            For Each myECUData In myECUDataArray
                If myECUData.ModeSet <> NegativeResponseCode Then
                    myCommResult = CommunicationResult.Success
                End If
            Next

            ' Publishing the array here keeps myModePIDResponse.DataSet and myECUDataArray aligned
            ' for the next response's resize.
            myModePIDResponse.DataSet = myECUDataArray

        Catch ex As Exception
        End Try
    End Sub
    Private Sub myJ1979Response_SupportedPIDsResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal cPID As clsJ1979.clsPID) Handles myJ1979Response.SupportedPIDSResponse
        ' Log only; supported-PID responses are not collected into myModePIDResponse.
        WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " PID: " & Hex(PID) & " " & cPID.Description)
    End Sub
    Private Sub myJ1979Response_PIDsResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal Description As String, ByVal Data As String) Handles myJ1979Response.PIDsResponse
        WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " " & Description & ": " & Data)
    End Sub
    ''' <summary>
    ''' One handler logs all three DTC response events in the same format.
    ''' </summary>
    Private Sub myJ1979Response_EmissionsRelatedDTCResponse(ByVal ECU() As Byte, ByVal DTC As String) Handles myJ1979Response.EmissionsRelatedDTCResponse, myJ1979Response.EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleResponse, myJ1979Response.EmissionsRelatedDTCwithPermanentStatusResponse
        WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " DTC: " & DTC)
    End Sub
    Private Sub myJ1979Response_SupportedInfoTypesResponse(ByVal ECU() As Byte, ByVal InfoType As Byte, ByVal cInfoType As clsJ1979.clsInfoType) Handles myJ1979Response.SupportedInfoTypesResponse
        WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " InfoType: " & Hex(InfoType) & " " & cInfoType.Description)
    End Sub
    Private Sub myJ1979Response_InfoTypesResponse(ByVal ECU() As Byte, ByVal InfoType As Byte, ByVal Description As String, ByVal Data As String) Handles myJ1979Response.InfoTypeResponse
        WriteToDebug("ECU: " & BitConverter.ToString(ECU).Replace("-", "") & " " & Description & ": " & Data)
        ' InfoType 2 data is kept as logOBDVIN. A later InfoType 2 response overwrites it.
        If InfoType = &H2 Then logOBDVIN = Data
    End Sub
#End Region
    Private Sub myDecoderFactory_MessageDecoded(ByVal NewMessage As IOBDMessage) Handles myDecoderFactory.MessageDecoded
        ' A checksum failure sets bTempCRCChecksumError. While it stays set, later successful
        ' decodes of selected ECUs report InvalidDataFromVehicle.
        If Not NewMessage.ChecksumValid Then
            WriteToDebug("Invalid Checksum/CRC Error!")
            bTempCRCChecksumError = True
            myCommResult = CommunicationResult.InvalidDataFromVehicle
        Else
            Try
                ' Keeps one clsJ1979 per source address, so each ECU keeps its own state such as
                ' dictSupportedPIDS. myJ1979Response handles events, so this assignment also
                ' routes the decoder's events to the handlers above.
                If dictJ1979Responses.ContainsKey(NewMessage.SourceAddress) Then
                    myJ1979Response = dictJ1979Responses.Item(NewMessage.SourceAddress)
                Else
                    myJ1979Response = New clsJ1979()
                    myJ1979Response.DADDataPath = Application.StartupPath & "\"
                    ' CAN decoding is chosen when the active decoder factory is the ISO 15765
                    ' decoder.
                    If TypeOf myDecoderFactory Is clsDecodeISO15765 Then
                        myJ1979Response.IsCAN = True
                    End If
                    myJ1979Response.ECU = NewMessage.SourceAddress
                    dictJ1979Responses.Add(NewMessage.SourceAddress, myJ1979Response)
                End If
                ' The decoder's buffer is resized to exactly the message length before the copy.
                ' An empty message gives an empty buffer and a count of 0.
                ReDim Preserve myJ1979Response.res_service_specific_data_byte(NewMessage.DataByte.Count - 1)
                Buffer.BlockCopy(NewMessage.DataByte, 0, myJ1979Response.res_service_specific_data_byte, 0, NewMessage.DataByte.Count)
                myJ1979Response.DataByteCount = CShort(NewMessage.DataByte.Count)
                If myJ1979Response.DecodeJ1979Data() Then
                    Dim bECUFound As Boolean = False
                    If Not IsNothing(myECUS) Then 'ecu info specified in broadcast, check for desired ecu here
                        For Each tempECU As Byte() In myECUS
                            If tempECU.SequenceEqual(NewMessage.SourceAddress) Then
                                bECUFound = True
                                Exit For
                            End If
                        Next
                        ' Messages from ECUs that were not requested count as Success and skip the
                        ' checks below.
                        If Not bECUFound Then
                            myCommResult = CommunicationResult.Success
                            Return
                        End If
                    End If
                    ' Once a decode succeeds while myCommResult is not NoSupportedModes,
                    ' bPreviousModePidSuccess stays True. This method never clears it.
                    If myCommResult <> CommunicationResult.NoSupportedModes Then bPreviousModePidSuccess = True

                    ' With that flag set, an earlier checksum error still forces failure;
                    ' otherwise the message reports Success.
                    If bPreviousModePidSuccess Then
                        If bTempCRCChecksumError Then
                            myCommResult = CommunicationResult.InvalidDataFromVehicle
                            Return
                        Else
                            myCommResult = CommunicationResult.Success
                        End If
                    End If
                Else
                    'If the device does not support the mode, defined by PreviousMode, return an error
                    'If the decoder fails, but bPreviousModePidSuccess is true, return successful, else return failure
                    If Not bPreviousModePidSuccess Then myCommResult = CommunicationResult.InvalidDataFromVehicle
                End If
            Catch ex As Exception
                ' Any exception while preparing or decoding is logged through HandleErrors and
                ' reported as invalid data, never rethrown.
                HandleErrors(clsELMComm.enumErrorCodes.UnknownError, "myDecoderFactory_MessageDecoded: " & ex.Message)
                myCommResult = CommunicationResult.InvalidDataFromVehicle
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Reads PID 00, then walks each ECU's range bitmaps, then requests every other supported PID.
    ''' Returns False only when the PID 00 request fails.
    ''' </summary>
    Public Function GetPIDS() As Boolean
        WriteToDebug("Checking Supported Powertrain Diagnostic Parameters...")
        If GetModePID(1, &H0).CommResult <> CommunicationResult.Success Then Return False
        ' The nested Ifs contain no loops, so any Exit For leaves this For Each. One failed range
        ' request stops the walk for all remaining ECUs.
        For Each kvpJ1979Entry As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses
            myJ1979Response = kvpJ1979Entry.Value
            ' Keys 32, 64 and so on through 224 are the range PIDs 0x20 to 0xE0. Each next range
            ' is requested only if the previous bitmap lists it. For example, an ECU with 0x20 but
            ' not 0x40 gets requests for 00 and 20 only.
            If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(32) Then
                If GetModePID(1, 32).CommResult <> CommunicationResult.Success Then Exit For
                If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(64) Then
                    If GetModePID(1, 64).CommResult <> CommunicationResult.Success Then Exit For
                    If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(96) Then
                        If GetModePID(1, 96).CommResult <> CommunicationResult.Success Then Exit For
                        If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(128) Then
                            If GetModePID(1, 128).CommResult <> CommunicationResult.Success Then Exit For
                            If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(160) Then
                                If GetModePID(1, 160).CommResult <> CommunicationResult.Success Then Exit For
                                If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(192) Then
                                    If GetModePID(1, 192).CommResult <> CommunicationResult.Success Then Exit For
                                    If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(224) Then
                                        If GetModePID(1, 224).CommResult <> CommunicationResult.Success Then Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        WriteToDebug("")
        WriteToDebug("Retrieving All Powertrain Diagnostic Data...")
        WriteToDebug("")
        ' IgnoreNoData stays True after this method returns; nothing here resets it.
        myELMComm.IgnoreNoData = True

        ' Only PIDs that were read successfully are added. A PID listed by two ECUs is requested
        ' once if it succeeds, but requested again for the next ECU if it failed.
        Dim allPIDS As New List(Of Byte)
        For Each kvpJ1979Entry As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses
            myJ1979Response = kvpJ1979Entry.Value
            For Each kvpPIDEntry As KeyValuePair(Of Byte, clsJ1979.clsPID) In myJ1979Response.dictSupportedPIDS
                ' The range PIDs were already read in the walk above, so they are skipped here.
                If Not kvpPIDEntry.Key = &H0 And _
                    Not kvpPIDEntry.Key = &H20 And _
                    Not kvpPIDEntry.Key = &H40 And _
                    Not kvpPIDEntry.Key = &H60 And _
                    Not kvpPIDEntry.Key = &H80 And _
                    Not kvpPIDEntry.Key = &HA0 And _
                    Not kvpPIDEntry.Key = &HC0 And _
                    Not kvpPIDEntry.Key = &HE0 Then
                    If Not allPIDS.Contains(kvpPIDEntry.Key) Then
                        If GetModePID(1, kvpPIDEntry.Key).CommResult = CommunicationResult.Success Then
                            allPIDS.Add(kvpPIDEntry.Key)
                        End If
                    End If
                End If
            Next
        Next
        ' Returns True whatever the individual PID requests returned.
        Return True
    End Function
    ''' <summary>
    ''' Follows the same steps as GetPIDS, but reads PID 01 after each new PID request. It returns
    ''' False as soon as that read fails or the MIL is reported on, and logs the last PID requested.
    ''' </summary>
    Public Function GetPIDSTest() As Boolean
        WriteToDebug("Checking Supported Powertrain Diagnostic Parameters...")
        If GetModePID(1, &H0).CommResult <> CommunicationResult.Success Then Return False
        For Each kvpJ1979Entry As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses
            myJ1979Response = kvpJ1979Entry.Value
            If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(32) Then
                If GetModePID(1, 32).CommResult <> CommunicationResult.Success Then Exit For
                If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(64) Then
                    If GetModePID(1, 64).CommResult <> CommunicationResult.Success Then Exit For
                    If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(96) Then
                        If GetModePID(1, 96).CommResult <> CommunicationResult.Success Then Exit For
                        If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(128) Then
                            If GetModePID(1, 128).CommResult <> CommunicationResult.Success Then Exit For
                            If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(160) Then
                                If GetModePID(1, 160).CommResult <> CommunicationResult.Success Then Exit For
                                If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(192) Then
                                    If GetModePID(1, 192).CommResult <> CommunicationResult.Success Then Exit For
                                    If kvpJ1979Entry.Value.dictSupportedPIDS.ContainsKey(224) Then
                                        If GetModePID(1, 224).CommResult <> CommunicationResult.Success Then Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        WriteToDebug("")
        WriteToDebug("Retrieving All Powertrain Diagnostic Data...")
        WriteToDebug("")
        myELMComm.IgnoreNoData = True

        Dim allPIDS As New List(Of Byte)
        For Each kvpJ1979Entry As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses
            myJ1979Response = kvpJ1979Entry.Value
            For Each kvpPIDEntry As KeyValuePair(Of Byte, clsJ1979.clsPID) In myJ1979Response.dictSupportedPIDS
                If Not kvpPIDEntry.Key = &H0 And _
                    Not kvpPIDEntry.Key = &H20 And _
                    Not kvpPIDEntry.Key = &H40 And _
                    Not kvpPIDEntry.Key = &H60 And _
                    Not kvpPIDEntry.Key = &H80 And _
                    Not kvpPIDEntry.Key = &HA0 And _
                    Not kvpPIDEntry.Key = &HC0 And _
                    Not kvpPIDEntry.Key = &HE0 Then
                    If Not allPIDS.Contains(kvpPIDEntry.Key) Then
                        If GetModePID(1, kvpPIDEntry.Key).CommResult = CommunicationResult.Success Then
                            allPIDS.Add(kvpPIDEntry.Key)
                        End If
                        ' PID 01 is read even when the PID just requested failed, so every new PID
                        ' costs two requests.
                        If GetModePID(1, &H1).CommResult <> CommunicationResult.Success Then Return False
                        ' MILStatusOn is read from whatever object myJ1979Response points to after
                        ' the PID 01 reply. MessageDecoded reassigns that field to the responding
                        ' source address's object.
                        If myJ1979Response.MILStatusOn Then
                            WriteToDebug("")
                            WriteToDebug("Mil turned on. Last PID = " & kvpPIDEntry.Key.ToString("X"))
                            WriteToDebug("")
                            Return False
                        End If
                    End If
                End If
            Next
        Next
        ' Reaching the end means no MIL-on status was seen after any of the requested PIDs.
        Return True
    End Function
#End Region
End Class
