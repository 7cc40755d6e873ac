Imports Microsoft.VisualBasic.FileIO
Imports System.IO


Public Class clsJ1979

    ''' <summary>
    ''' Entry for one supported PID or test ID. The bitmap decoders create a new instance for each
    ''' set bit, which replaces any earlier entry under that key. They fill Description from the
    ''' matching DADData row when there is one; otherwise Description stays Nothing.
    ''' </summary>
    Public Class clsPID
        Public Description As String
        Public Value As String
    End Class
    ''' <summary>
    ''' Entry for one supported info type. Value receives decoded text: the count byte for a
    ''' message-count type, or the assembled VIN, calibration ID or CVN text. MessageCount is the
    ''' number of frames the non-CAN data decoders wait for. InfoTypeMessageCount sets it on the
    ''' entry one above the count type, so a reply for 01 fills in the entry for 02.
    ''' </summary>
    Public Class clsInfoType
        Public Description As String
        Public MessageCount As UInt16
        Public Value As String
    End Class


    ''' <summary>
    ''' Request service IDs. Each positive reply in enumSIDPR is the request plus 40 hex, so a 09
    ''' request is answered with 49, and DecodeJ1979Data recognises the reply by that value.
    ''' </summary>
    Public Enum enumSIDRQ As Integer
        Request_Current_Powertrain_Diagnostic_Data = &H1
        Request_Powertrain_Freeze_Frame_Data = &H2
        Request_Emission_Related_Diagnostic_Trouble_Codes = &H3
        Clear_Reset_Emission_Related_Diagnostic_Information = &H4
        Request_Oxygen_Sensor_Monitoring_Test_Results = &H5
        Request_On_Board_Monitoring_Test_Results_for_Specific_Monitored_Systems = &H6
        Request_Emission_Related_Diagnostic_Trouble_Codes_Detected_During_Current_or_Last_Completed_Driving_Cycle = &H7
        Request_Control_of_On_Board_System_Test_or_Component = &H8
        Request_Vehicle_Information = &H9
    End Enum
    Protected Enum enumNRMnemonic As Integer
        SIDNR
        SIDRQ
        RC
    End Enum

    ''' <summary>
    ''' Positive-response service IDs, matched against the first response byte. 4A is decoded like
    ''' the other trouble code replies, but no member of enumSIDRQ maps to it.
    ''' </summary>
    Protected Enum enumSIDPR As Integer
        Request_Current_Powertrain_Diagnostic_Data_Response = &H41
        Request_Powertrain_Freeze_Frame_Data_Response = &H42
        Request_Emission_Related_Diagnostic_Trouble_Codes_Response = &H43
        Clear_Reset_Emission_Related_Diagnostic_Information_Response = &H44
        Request_Oxygen_Sensor_Monitoring_Test_Results_Response = &H45
        Request_On_Board_Monitoring_Test_Results_for_Specific_Monitored_Systems_Response = &H46
        Request_Emission_Related_Diagnostic_Trouble_Codes_Detected_During_Current_or_Last_Completed_Driving_Cycle_Response = &H47
        Request_Control_of_On_Board_System_Test_or_Component_Response = &H48
        Request_Vehicle_Information_Response = &H49
        Request_Emission_Related_Diagnostic_Trouble_Codes_with_Permanent_Status = &H4A
    End Enum
    ''' <summary>
    ''' Zero-based indexes into the request and response buffers: DataByte1 is index 0, so DataByteN
    ''' means index N−1. In a positive response, index 0 holds the response SID, index 1 the PID or
    ''' info type, and index 2 the first byte after it.
    ''' </summary>
    Protected Enum enumDataByte As Integer
        DataByte1
        DataByte2
        DataByte3
        DataByte4
        DataByte5
        DataByte6
        DataByte7
    End Enum
    ''' <summary>
    ''' Byte positions within a service 01 slice. SIDRQ and SIDPR share index 0 and PID is 1, so
    ''' DATA_A to DATA_D are indexes 2 to 5. These are the four bitmap bytes SupportedPIDS reads for
    ''' service 01.
    ''' </summary>
    Protected Friend Enum enumMnemonic As Integer
        SIDRQ
        SIDPR = 0
        PID
        DATA_A
        DATA_B
        DATA_C
        DATA_D
        DATA_E
    End Enum

    ''' <summary>
    ''' Byte positions in a service 02 reply, where a frame-number byte sits at index 2 after the
    ''' PID. DATA_A to DATA_D therefore run from 3 to 6, and SupportedPIDS also uses them for
    ''' services 05 and 06.
    ''' </summary>
    Protected Friend Enum enumFreezeFrameMnemonic As Integer
        SIDRQ
        SIDPR = 0
        PID
        FRNO
        DATA_A
        DATA_B
        DATA_C
        DATA_D
    End Enum
    ''' <summary>
    ''' Request buffer of seven bytes, indexes 0 to 6. Each builder overwrites only the leading
    ''' bytes it needs and leaves later bytes from earlier requests in place. The hex string it
    ''' returns covers only the bytes it set.
    ''' </summary>
    Public req_service_specific_data_byte(6) As Byte
    ''' <summary>
    ''' Response buffer that DecodeJ1979Data reads, indexes 0 to 4094 by default. Several steps take
    ''' the reply length from this array's length: the service 01 split, the non-CAN byte-count
    ''' check, and the decoders that read to the upper bound. Any bytes after the reply are
    ''' therefore read as part of it.
    ''' </summary>
    Public res_service_specific_data_byte(4094) As Byte
    ''' <summary>
    ''' Per-PID slice that DecodeJ1979Data builds for service 01: the response SID at index 0, then
    ''' the PID and its data bytes. This lets the service 01 decoders use fixed indexes wherever the
    ''' PID sat in a multi-PID reply. For service 02 it is set to the same array as
    ''' res_service_specific_data_byte rather than a copy.
    ''' </summary>
    Private single_pid_res_service_specific_data_byte() As Byte
    Public DataByteCount As Short
    ''' <summary>
    ''' Supported service 01 PIDs keyed by PID number; the next field holds the service 02 ones.
    ''' Entries are added or replaced as bitmaps are decoded, and nothing in this class removes
    ''' them, so PIDs reported by several ECUs or several ranges all end up in one map.
    ''' </summary>
    Public dictSupportedPIDS As New Dictionary(Of Byte, clsPID)
    Public dictSupportedFFPIDS As New Dictionary(Of Byte, clsPID)
    ''' <summary>
    ''' Stored trouble codes from service 03, keyed by code text such as P0133. The value is the
    ''' J2012 name and location when one is found, otherwise Unknown. A repeated code overwrites its
    ''' own entry, so each code appears once however many ECUs report it. dictPendingDTC and
    ''' dictPermanentDTC follow the same rule for services 07 and 0A.
    ''' </summary>
    Public dictDTC As New Dictionary(Of String, String)
    ''' <summary>
    ''' Test IDs from service 05 and 06 bitmaps, filled by SupportedPIDS using lookups under SID 5
    ''' and SID 6.
    ''' </summary>
    Public dictSupportedOxygenSensorTestIDs As New Dictionary(Of Byte, clsPID)
    Public dictSupportedOnBoardMonitoringTestIDs As New Dictionary(Of Byte, clsPID)
    Public dictPendingDTC As New Dictionary(Of String, String)
    ''' <summary>
    ''' Supported info types keyed by info type. The bitmap decoders create entries, and
    ''' InfoTypeMessageCount adds entries or sets MessageCount on them. The VIN, calibration ID, CVN
    ''' and generic decoders only read existing entries and return False when theirs is absent. A
    ''' bitmap decode replaces entries with fresh ones, so decoding a supported-info-types reply
    ''' after a message count discards that count.
    ''' </summary>
    Public dictSupportedInfoTypes As New Dictionary(Of Byte, clsInfoType)
    Public dictPermanentDTC As New Dictionary(Of String, String)
    ''' <summary>
    ''' Chooses between the CAN and non-CAN decoders and turns off the service 01 byte-count check.
    ''' On non-CAN, each service 01 buffer is treated as a single PID.
    ''' </summary>
    Public IsCAN As Boolean = False
    ''' <summary>
    ''' Two bytes identifying the responding ECU, passed unchanged with every event that has an ECU
    ''' argument. The methods in this class only read it, so whatever it holds when DecodeJ1979Data
    ''' runs is what listeners receive.
    ''' </summary>
    Public ECU(1) As Byte

    ''' <summary>
    ''' Sum of the DTC counts from every service 01 PID 01 slice decoded. Each call adds to it, and
    ''' nothing in this class resets it.
    ''' </summary>
    Public NumberofDTCsStored As Integer
    ''' <summary>
    ''' Set from the MIL bit of the most recent PID 01 slice only; it is not combined across ECUs
    ''' like the flags below.
    ''' </summary>
    Public MILStatusOn As Boolean
    ''' <summary>
    ''' Monitor flags from PID 01. Each decode ORs its bits in, so a Supported or Ready flag that
    ''' becomes true stays true for later ECUs and calls until something outside these methods
    ''' clears it.
    ''' </summary>
    Public MisfireMonitoringSupported As Boolean
    Public MisfireMonitoringReady As Boolean
    Public FuelSystemMonitoringSupported As Boolean
    Public FuelSystemMonitoringReady As Boolean
    Public ComprehensiveComponentMonitoringSupported As Boolean
    Public ComprehensiveComponentMonitoringReady As Boolean
    Public CompressionIgnitionMonitoringSupported As Boolean
    Public CompressionIgnitionMonitoringReady As Boolean
    Public CatalystMonitoringSupported As Boolean
    Public CatalystMonitoringReady As Boolean
    Public HeatedCatalystMonitoringSupported As Boolean
    Public HeatedCatalystMonitoringReady As Boolean
    Public EvaporativeSystemMonitoringSupported As Boolean
    Public EvaporativeSystemMonitoringReady As Boolean
    Public SecondaryAirSystemMonitoringSupported As Boolean
    Public SecondaryAirSystemMonitoringReady As Boolean
    Public OxygenSensorMonitoringSupported As Boolean
    Public OxygenSensorMonitoringReady As Boolean
    Public OxygenSensorHeaterMonitoringSupported As Boolean
    Public OxygenSensorHeaterMonitoringReady As Boolean
    Public EGRandorVVTSystemMonitoringSupported As Boolean
    Public EGRandorVVTSystemMonitoringReady As Boolean
    Public DieselNMHCCatalystMonitoringSupported As Boolean
    Public DieselNMHCCatalystMonitoringReady As Boolean
    Public DieselNOxAftertreatmentMonitoringSupported As Boolean
    Public DieselNOxAftertreatmentMonitoringReady As Boolean
    Public DieselBoostPressureSystemMonitoringSupported As Boolean
    Public DieselBoostPressureSystemMonitoringReady As Boolean
    Public DieselExhaustGasSensorMonitoringSupported As Boolean
    Public DieselExhaustGasSensorMonitoringReady As Boolean
    Public DieselPMFilterMonitoringSupported As Boolean
    Public DieselPMFilterMonitoringReady As Boolean
    Public DieselEGRandorVVTSystemMonitoringSupported As Boolean
    Public DieselEGRandorVVTSystemMonitoringReady As Boolean
    ''' <summary>
    ''' Holds the value assigned to DADDataPath. The table loading in that setter reads embedded
    ''' resources and does not use this value.
    ''' </summary>
    Private strDADDataPath As String
    ''' <summary>
    ''' Tables built by the DADDataPath setter from embedded CSV files, with every column typed as
    ''' String. tableDADData is queried by SID, PID, DataByteCount and Description; tableJ2012Data
    ''' by DTC_Number, DTC_Naming and Location. Both are Nothing until the property is set, so every
    ''' lookup throws before then, and the enclosing Try turns that into a False return.
    ''' </summary>
    Private tableDADData As DataTable
    Private tableJ2012Data As DataTable


    ''' <summary>
    ''' Defaults to True. When True, raw bytes are also raised through
    ''' GenericCurrentPowerTrainDiagnosticResponse after decoding, and failed service 01, 03, 07 and
    ''' 0A decodes raise no ProtocolError. When False, the generic event is raised for service 01
    ''' and 09 replies with no decoder here and for failed service 01 decodes; those failures also
    ''' raise ProtocolError and make DecodeJ1979Data return False. Failed service 03, 07 and 0A
    ''' decodes then raise ProtocolError only. Negative responses and services 02, 04, 05, 06 and 08
    ''' raise the generic event either way.
    ''' </summary>
    Private bReturnGenericResponses As Boolean = True
    Public WriteOnly Property ReturnGenericResponses() As Boolean
        Set(value As Boolean)
            bReturnGenericResponses = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this loads both lookup tables, while the value itself is only stored. Each set
    ''' builds new tables that replace the earlier ones.
    ''' </summary>
    Public Property DADDataPath() As String
        Get
            Return strDADDataPath
        End Get
        Set(value As String)
            strDADDataPath = value

            ' The DADData table always comes from the resource named here, in the assembly that
            ' defines this object's runtime type, whatever path was assigned.
            Dim stream As Stream = Me.GetType().Assembly.GetManifestResourceStream("QUAVARIX.DADData.csv")

            Using parser As New TextFieldParser(stream)
                parser.TextFieldType = FieldType.Delimited
                parser.SetDelimiters(",")

                tableDADData = New DataTable("DADData")
                ' The first CSV record supplies the column names, so filters such as PID = '0C'
                ' depend on the header spelling. Each later record becomes one row. A record with
                ' more fields than there are columns makes Rows.Add throw, and nothing in the
                ' setter catches it.
                Dim fields As String() = parser.ReadFields()

                For Each field In fields
                    ' All columns are strings, so filters compare text. A PID matches only when
                    ' stored as two upper-case hex digits, because the lookups format it with X2.
                    ' SID matches only as a bare digit such as 1.
                    tableDADData.Columns.Add(field, Type.GetType("System.String"))
                Next

                While Not parser.EndOfData
                    fields = parser.ReadFields()
                    tableDADData.Rows.Add(fields)
                End While
                parser.Close()
            End Using
            ' Same load for the J2012 trouble code table, which is later searched by DTC_Number
            ' text such as P0133.
            stream = Me.GetType().Assembly.GetManifestResourceStream("QUAVARIX.J2012PCodes.csv")

            Using parser As New TextFieldParser(stream)
                parser.TextFieldType = FieldType.Delimited
                parser.SetDelimiters(",")

                tableJ2012Data = New DataTable("J2012Data")
                Dim fields As String() = parser.ReadFields()

                For Each field As String In fields
                    tableJ2012Data.Columns.Add(field, Type.GetType("System.String"))
                Next

                While Not parser.EndOfData
                    fields = parser.ReadFields()
                    tableJ2012Data.Rows.Add(fields)
                End While
                parser.Close()
            End Using

        End Set
    End Property


    ''' <summary>
    ''' Raised at the end of DecodeJ1979Data after a recognised positive response is handled.
    ''' Negative responses and the early returns do not raise it.
    ''' </summary>
    Public Event VehicleConnected()
    Public Event ProtocolError(ByVal ProtocolError As enumProtocolErrors, ByVal strToWrite As String)
    Public Event NegativeResponseReceived(ByVal ECU() As Byte, ByVal SIDRQ As enumSIDRQ, ByVal RC As Byte, ByVal Description As String)
    Public Event EmissionsRelatedDTCResponse(ByVal ECU() As Byte, ByVal DTC As String)
    Public Event EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleResponse(ByVal ECU() As Byte, ByVal DTC As String)
    Public Event EmissionsRelatedDTCwithPermanentStatusResponse(ByVal ECU() As Byte, ByVal DTC As String)
    ''' <summary>
    ''' Carries raw bytes: the per-PID slice for service 01, the whole response buffer elsewhere, or
    ''' the assembled frames from InfoTypeGenericBAR. The last argument is True only when
    ''' InfoTypeGenericBAR rejected a frame.
    ''' </summary>
    Public Event GenericCurrentPowerTrainDiagnosticResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal DataBytes() As Byte, ByVal bBarInfoTypeFail As Boolean)
    ''' <summary>
    ''' Raised once per set bit of a supported-PID bitmap, for services 01, 02, 05 and 06 alike,
    ''' with the entry just stored.
    ''' </summary>
    Public Event SupportedPIDSResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal cPID As clsPID)
    Public Event PIDsResponse(ByVal ECU() As Byte, ByVal PID As Byte, ByVal Description As String, ByVal Data As String)
    Public Event SupportedInfoTypesResponse(ByVal ECU() As Byte, ByVal InfoType As Byte, ByVal cInfoType As clsInfoType)
    Public Event InfoTypeMessageCountResponse(ByVal ECU() As Byte, ByVal InfoType As Byte, ByVal Count As UInt16, ByVal Description As String)
    ''' <summary>
    ''' Raised with the decoded text when a VIN, calibration ID or CVN is complete, and by
    ''' InfoTypeMessageCount with the count as text.
    ''' </summary>
    Public Event InfoTypeResponse(ByVal ECU() As Byte, ByVal InfoType As Byte, ByVal Description As String, ByVal Data As String)

    ''' <summary>
    ''' Decodes whatever reply res_service_specific_data_byte holds, dispatching on its first byte.
    ''' Returns True for a handled reply. Returns False for an unknown service, for some decoder
    ''' failures (the rules are set per branch below), or when an exception reaches the outer Catch,
    ''' which also raises ProtocolError with the exception message.
    ''' </summary>
    Public Function DecodeJ1979Data() As Boolean
        Try
            ' A reply starting with 7F is a negative response. Its index 2 holds the response
            ' code, which is compared with the enumRC values.
            If Me.res_service_specific_data_byte(enumDataByte.DataByte1) = &H7F Then 'Negative Response
                ' The case numbers are the decimal values of enumRC: 16 general reject, 17 service
                ' not supported, 18 sub-function not supported, 33 busy, 34 conditions not
                ' correct, 120 response pending. Only 17 and 18 raise ProtocolError. Every
                ' negative response, listed or not, is then raised as a generic response and
                ' returns True without VehicleConnected.
                Select Case CType(Me.res_service_specific_data_byte(enumDataByte.DataByte3), enumRC)
                    Case 16
                    Case 17
                        RaiseEvent ProtocolError(enumProtocolErrors.NotSupported, "Service Not Supported.")
                    Case 18
                        RaiseEvent ProtocolError(enumProtocolErrors.NotSupported, "Function Not Supported.")
                    Case 33
                    Case 34
                    Case 120
                End Select
                RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                Return True
            End If

            Select Case CType(Me.res_service_specific_data_byte(enumDataByte.DataByte1), enumSIDPR)
                Case enumSIDPR.Request_Current_Powertrain_Diagnostic_Data_Response
                    Dim byte_count_index As Integer
                    Dim byte_count_length As Integer
                    ' byte_count_index is where the current PID sits in the reply, and i ends each
                    ' pass on that PID's last data byte, so the next PID is at i + 1. The loop
                    ' stops once i reaches the last index.
                    byte_count_index = 1
                    Dim i As Integer = 0
                    ' Example on CAN, assuming DADData gives 0C a DataByteCount of 2 and 0D a
                    ' count of 1. For the reply 41 0C 1A F8 0D 32, the first pass gives i = 1 + 2
                    ' = 3 and the slice 41 0C 1A F8. The second pass starts at byte_count_index 4,
                    ' gives i = 4 + 1 = 5 and the slice 41 0D 32. i now equals the upper bound 5,
                    ' so the loop ends.
                    Do
                        Dim pid_lookup_string As String = "SID = '1' and PID = '" & Me.res_service_specific_data_byte(i + 1).ToString("X2") & "'"
                        Dim pid_lookup_row As DataRow() = tableDADData.Select(pid_lookup_string)
                        If pid_lookup_row Is Nothing Then
                            Return False
                        Else
                            ' An exception while reading the row is swallowed, and i and
                            ' byte_count_length keep the values from the previous pass, which are
                            ' 0 on the first pass.
                            Try
                                ' Count converts to Boolean here, so any matching row is true. If
                                ' the PID has no row or a non-numeric DataByteCount, the rest of
                                ' the buffer from this entry's PID on is treated as a single PID.
                                If pid_lookup_row.Count() Then
                                    If Not Integer.TryParse(pid_lookup_row(0)("DataByteCount"), byte_count_length) Then
                                        i = Me.res_service_specific_data_byte.GetUpperBound(0)
                                        byte_count_length = Me.res_service_specific_data_byte.GetLength(0) - 1 - byte_count_index
                                    Else
                                        i = (byte_count_index + byte_count_length)
                                    End If
                                Else
                                    i = Me.res_service_specific_data_byte.GetUpperBound(0)
                                    byte_count_length = Me.res_service_specific_data_byte.GetLength(0) - 1 - byte_count_index
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        ' On non-CAN links, byte_count_length must equal the buffer length minus
                        ' the SID and PID bytes. Example: 41 0C 1A F8 passes with a count of 2,
                        ' since 4 − 2 = 2, while the same count in a 4095-byte buffer fails. CAN
                        ' replies skip this test and are split into PIDs instead.
                        If (Me.res_service_specific_data_byte.GetLength(0) - 2 > byte_count_length And Me.IsCAN = False) Or (Me.res_service_specific_data_byte.GetLength(0) - 2 < byte_count_length And Me.IsCAN = False) Then
                            i = Me.res_service_specific_data_byte.GetUpperBound(0)
                            byte_count_length = Me.res_service_specific_data_byte.GetLength(0) - 2
                            ' The raw slice copies everything from byte_count_index to the end. On
                            ' non-CAN this is the first and only pass, so it holds the whole
                            ' reply. The slice is raised whatever the flag, then the method
                            ' returns without decoding the PID and without VehicleConnected,
                            ' returning False only when generic responses are off.
                            ReDim single_pid_res_service_specific_data_byte(byte_count_length + 1)
                            single_pid_res_service_specific_data_byte(0) = Me.res_service_specific_data_byte(0)
                            System.Buffer.BlockCopy(Me.res_service_specific_data_byte, byte_count_index, single_pid_res_service_specific_data_byte, 1, byte_count_length + 1)
                            RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "The PID has the incorrect byte count!")
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            ' Normal path: the slice gets length + 2 elements, namely the response
                            ' SID and then length + 1 bytes from byte_count_index, which are the
                            ' PID and its data.
                            ReDim single_pid_res_service_specific_data_byte(byte_count_length + 1)
                            single_pid_res_service_specific_data_byte(0) = Me.res_service_specific_data_byte(0)
                            System.Buffer.BlockCopy(Me.res_service_specific_data_byte, byte_count_index, single_pid_res_service_specific_data_byte, 1, byte_count_length + 1)
                        End If

                        ' Dispatch on the slice's PID. The supported-PID ranges, PID 01 and PID 02
                        ' have decoders that read the slice. A failing decoder raises the slice as
                        ' a generic response; with generic responses off, it also raises
                        ' ProtocolError and returns False, abandoning any remaining PIDs.
                        Select Case Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte2)
                            Case enumPID.SupportedPIDs_01_to_20, enumPID.SupportedPIDs_21_to_40, enumPID.SupportedPIDs_41_to_60, enumPID.SupportedPIDs_61_to_80, enumPID.SupportedPIDs_81_to_A0, enumPID.SupportedPIDs_A1_to_C0, enumPID.SupportedPIDs_C1_to_E0, enumPID.SupportedPIDs_E1_to_FF
                                If Not Me.SupportedPIDS Then
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                                    If Me.bReturnGenericResponses = False Then
                                        RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Supported PIDS!")
                                        Return False
                                    End If
                                End If
                            Case enumPID.NumberofEmissionsRelatedDTCsAndMILStatus
                                If Not Me.NumberofDTCsandMILStatus() Then
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                                    If Me.bReturnGenericResponses = False Then
                                        RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Supported Number of DTC's and MIL Status!")
                                        Return False
                                    End If
                                End If
                            Case enumPID.DTCThatCausedRequiredFreezeFrameDataStorage
                                If Not Me.DTCThatCausedFreezeFrame() Then
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                                    If Me.bReturnGenericResponses = False Then
                                        RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding the DTC that caused required freeze fram data storage.")
                                        Return False
                                    End If
                                End If
                            ' PIDs without a decoder here raise the slice only when generic
                            ' responses are off. When they are on, the statement after this Select
                            ' raises every slice, so a failed decode with generic responses on
                            ' raises the same slice twice.
                            Case Else
                                If Me.bReturnGenericResponses = False Then
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                                End If
                        End Select

                        ' With generic responses on, every slice is raised here after its decoder
                        ' ran, so listeners receive each PID's raw bytes even when it was decoded.
                        If Me.bReturnGenericResponses Then
                            RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, single_pid_res_service_specific_data_byte(enumDataByte.DataByte2), single_pid_res_service_specific_data_byte, False)
                        End If
                        byte_count_index = (i + 1)
                    Loop While i < Me.res_service_specific_data_byte.GetUpperBound(0)
                Case enumSIDPR.Request_Powertrain_Freeze_Frame_Data_Response
                    ' Service 02 decodes from the whole buffer, so the slice field is pointed at
                    ' the same array for SupportedPIDS, which reads the bitmap after the
                    ' frame-number byte.
                    single_pid_res_service_specific_data_byte = Me.res_service_specific_data_byte
                    ' The supported-PID ranges in enumPID are multiples of 20 hex, so only those
                    ' replies are expanded. The result is ignored, and the buffer is raised as a
                    ' generic response whatever ReturnGenericResponses says.
                    If Me.res_service_specific_data_byte(enumDataByte.DataByte2) Mod &H20 = 0 Then Me.SupportedPIDS()
                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                Case enumSIDPR.Request_Emission_Related_Diagnostic_Trouble_Codes_Response

                    ' EmissionsRelatedDTC reads three code pairs at fixed positions, while
                    ' EmissionsRelatedDTCCAN reads pairs from index 2 to the end. A failed decode
                    ' never makes this branch return False; it raises ProtocolError only when
                    ' generic responses are off.
                    If Me.IsCAN Then
                        If Not Me.EmissionsRelatedDTCCAN() Then
                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding DTC's!")
                            End If
                        End If
                    Else
                        If Not Me.EmissionsRelatedDTC() Then
                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding DTC's!")
                            End If
                        End If
                    End If
                    If Me.bReturnGenericResponses Then
                        RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                    End If
                ' A clear reply is raised with 0 in place of a PID.
                Case enumSIDPR.Clear_Reset_Emission_Related_Diagnostic_Information_Response
                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, 0, Me.res_service_specific_data_byte, False)
                Case enumSIDPR.Request_Oxygen_Sensor_Monitoring_Test_Results_Response
                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                Case enumSIDPR.Request_On_Board_Monitoring_Test_Results_for_Specific_Monitored_Systems_Response
                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                Case enumSIDPR.Request_Emission_Related_Diagnostic_Trouble_Codes_Detected_During_Current_or_Last_Completed_Driving_Cycle_Response
                    ' Same split as service 03, but the pending-code decoders store into
                    ' dictPendingDTC.
                    If Me.IsCAN Then
                        If Not Me.EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleCAN() Then
                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding DTC's!")
                            End If
                        End If
                    Else
                        If Not Me.EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycle() Then
                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding DTC's!")
                            End If
                        End If
                    End If
                    If Me.bReturnGenericResponses Then
                        RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                    End If
                Case enumSIDPR.Request_Control_of_On_Board_System_Test_or_Component_Response
                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                Case enumSIDPR.Request_Vehicle_Information_Response
                    ' Service 09: index 1 is the info type. On non-CAN the decoders here assemble
                    ' multi-frame values across calls, and the block after this Select may pass
                    ' the same frame to InfoTypeGenericBAR as well.
                    Select Case Me.res_service_specific_data_byte(enumDataByte.DataByte2)
                        Case enumInfoTypes.SupportedInfoTypes_01_to_20, enumInfoTypes.SupportedInfoTypes_21_to_40, enumInfoTypes.SupportedInfoTypes_41_to_60, enumInfoTypes.SupportedInfoTypes_61_to_80, enumInfoTypes.SupportedInfoTypes_81_to_A0, enumInfoTypes.SupportedInfoTypes_A1_to_C0, enumInfoTypes.SupportedInfoTypes_C1_to_E0, enumInfoTypes.SupportedInfoTypes_E1_to_FF
                            ' A failed bitmap decode always raises ProtocolError and the raw
                            ' buffer, and returns False, regardless of ReturnGenericResponses.
                            If Me.IsCAN Then
                                If Not Me.SupportedInfoTypesCAN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Supported InfoTypes!")
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                                    Return False
                                End If
                            Else
                                If Not Me.SupportedInfoTypes() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Supported InfoTypes!")
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                                    Return False
                                End If
                            End If

                        ' Message-count replies are decoded only on non-CAN, where they set the
                        ' frame count that the VIN, calibration ID and CVN decoders wait for. On
                        ' CAN nothing is stored, and the CAN decoders do not use the count. Every
                        ' failure here is reported with the same VIN message text.
                        Case enumInfoTypes.MessageCountVIN, enumInfoTypes.MessageCountCALID, enumInfoTypes.MessageCountCVN, enumInfoTypes.MessageCountECUNAME, enumInfoTypes.MessageCountIPT, enumInfoTypes.MessageCountESN, enumInfoTypes.MessageCountEROTAN
                            If Me.IsCAN = False Then
                                If Not Me.InfoTypeMessageCount() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding VIN Message Count!")
                                End If
                            End If
                        ' VIN, calibration ID and CVN failures raise ProtocolError whatever
                        ' ReturnGenericResponses says, but do not change the return value.
                        Case enumInfoTypes.VIN
                            If Me.IsCAN Then
                                If Not Me.InfoTypeVINCAN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding VIN!")
                                End If
                            Else
                                If Not Me.InfoTypeVIN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding VIN!")
                                End If
                            End If

                        Case enumInfoTypes.CalibrationID
                            If Me.IsCAN Then
                                If Not Me.InfoTypeCalibrationIDCAN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Calibration ID!")
                                End If
                            Else
                                If Not Me.InfoTypeCalibrationID() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Calibration ID!")
                                End If
                            End If

                        Case enumInfoTypes.CalibrationVerificationNumbers
                            If Me.IsCAN Then
                                If Not Me.InfoTypeCVNCAN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Calibration ID!")
                                End If
                            Else
                                If Not Me.InfoTypeCVN() Then
                                    RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Calibration ID!")
                                End If
                            End If


                        ' Other info types raise the buffer here only when generic responses are
                        ' off; when they are on, the block below handles them.
                        Case Else

                            If Me.bReturnGenericResponses = False Then
                                RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                            End If
                    End Select

                    ' With generic responses on and a non-CAN link, an even info type whose low
                    ' hex digit is not zero, such as 02, 04 or 0A, goes to InfoTypeGenericBAR,
                    ' which raises its own assembled array once complete. VIN, calibration ID and
                    ' CVN frames are therefore processed by both their own decoder and
                    ' InfoTypeGenericBAR. Odd types, and types such as 00, 10 or 20, are raised
                    ' raw. A BAR failure raises the raw frame with bBarInfoTypeFail True. CAN
                    ' replies are always raised raw here.
                    If Me.bReturnGenericResponses Then
                        If Me.IsCAN = False Then
                            If ((Me.res_service_specific_data_byte(enumDataByte.DataByte2) And &H1) <> &H1) Then
                                If ((Me.res_service_specific_data_byte(enumDataByte.DataByte2) And &HF) <> 0) Then
                                    If Not Me.InfoTypeGenericBAR Then
                                        RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding Generic BAR/SGS InfoType!")
                                        RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, True)
                                    End If
                                Else
                                    RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                                End If
                            Else
                                RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                            End If
                        Else
                            RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                        End If
                    End If
                ' Permanent codes use the decoder that reads pairs from index 2 to the end, on
                ' both link types.
                Case enumSIDPR.Request_Emission_Related_Diagnostic_Trouble_Codes_with_Permanent_Status
                    If Not Me.EmissionsRelatedDTCwithPermanentStatus() Then
                        If Me.bReturnGenericResponses = False Then
                            RaiseEvent ProtocolError(enumProtocolErrors.InvalidData, "Error Decoding DTC's!")
                        End If
                    End If
                    If Me.bReturnGenericResponses Then
                        RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), Me.res_service_specific_data_byte, False)
                    End If
                ' An unknown response SID raises ProtocolError and returns False without
                ' VehicleConnected.
                Case Else
                    RaiseEvent ProtocolError(enumProtocolErrors.NotSupported, "Unsupported Service Mode")
                    Return False
            End Select

            ' Reached by any positive response that did not return early, even when a decoder
            ' failed without forcing a False return.
            RaiseEvent VehicleConnected()
            Return True
        Catch ex As Exception
            RaiseEvent ProtocolError(enumProtocolErrors.UndefinedError, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes SID and PID into the first two request bytes and returns them as four hex digits; SID
    ''' 01 with PID 0C gives 010C. Like the other builders, it only prepares the request.
    ''' </summary>
    Public Function RequestDADDiagnosticData(ByVal SID As Byte, ByVal PID As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = SID
        Me.req_service_specific_data_byte(enumDataByte.DataByte2) = PID
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2") + Me.req_service_specific_data_byte(enumDataByte.DataByte2).ToString("X2")

    End Function

    ''' <summary>
    ''' Writes SID at index 0 and each PID from index 1 on, returning them as hex text; SID 01 with
    ''' PIDs 0C and 0D gives 010C0D. The request buffer ends at index 6, so at most six PIDs fit; a
    ''' seventh throws IndexOutOfRangeException.
    ''' </summary>
    Public Function RequestDADDiagnosticDataMultiPID(ByVal SID As Byte, ByVal PID() As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = SID
        Dim i As Integer = 1
        Dim PIDToRequest As String = ""
        For Each byte_val As Byte In PID
            Me.req_service_specific_data_byte(i) = byte_val
            PIDToRequest &= byte_val.ToString("X2")
            i += 1
        Next


        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2") + PIDToRequest
    End Function

    ''' <summary>
    ''' Builds a one-byte request from the SID alone; SID 04 gives 04.
    ''' </summary>
    Public Function RequestDADDiagnosticDataNoPID(ByVal SID As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = SID
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2")

    End Function

    ''' <summary>
    ''' Service 01 request for one PID; PID 00 gives 0100, the first supported-PID range in enumPID.
    ''' </summary>
    Public Function RequestCurrentPowerTrainDiagnosticData(ByVal PID As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = CType(enumSIDRQ.Request_Current_Powertrain_Diagnostic_Data, Byte)
        Me.req_service_specific_data_byte(enumDataByte.DataByte2) = PID
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2") + Me.req_service_specific_data_byte(enumDataByte.DataByte2).ToString("X2")

    End Function


    ''' <summary>
    ''' Service 02 request for a PID in freeze frame 0. The third byte is always 0, so PID 02 gives
    ''' 020200.
    ''' </summary>
    Public Function RequestMandatoryFreezeFrameData(ByVal PID As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = CType(enumSIDRQ.Request_Powertrain_Freeze_Frame_Data, Byte)
        Me.req_service_specific_data_byte(enumDataByte.DataByte2) = PID
        Me.req_service_specific_data_byte(enumDataByte.DataByte3) = 0
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2") + Me.req_service_specific_data_byte(enumDataByte.DataByte2).ToString("X2") + Me.req_service_specific_data_byte(enumDataByte.DataByte3).ToString("X2")

    End Function


    ''' <summary>
    ''' Service 03 request, always the text 03.
    ''' </summary>
    Public Function RequestEmissionRelatedDiagnosticTroubleCodes() As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = CType(enumSIDRQ.Request_Emission_Related_Diagnostic_Trouble_Codes, Byte)
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2")

    End Function
    ''' <summary>
    ''' Service 09 request; info type 02 gives 0902. On non-CAN, decoding its reply needs
    ''' MessageCount set by an earlier 01 reply.
    ''' </summary>
    Public Function RequestVehicleInformation(ByVal InfoType As Byte) As String
        Me.req_service_specific_data_byte(enumDataByte.DataByte1) = CType(enumSIDRQ.Request_Vehicle_Information, Byte)
        Me.req_service_specific_data_byte(enumDataByte.DataByte2) = InfoType
        Return Me.req_service_specific_data_byte(enumDataByte.DataByte1).ToString("X2") + Me.req_service_specific_data_byte(enumDataByte.DataByte2).ToString("X2")

    End Function
    ''' <summary>
    ''' Negative response codes starting at 10 hex. The implicit members count on from there, so
    ''' serviceNotSupported is 11 and subFunctionNotSupported_InvalidFormat is 12.
    ''' busy_RepeatRequest is 21, followed by conditionsNotCorrectOrRequestSequenceError at 22.
    ''' </summary>
    Protected Enum enumRC As Integer
        generalReject = &H10
        serviceNotSupported
        subFunctionNotSupported_InvalidFormat
        busy_RepeatRequest = &H21
        conditionsNotCorrectOrRequestSequenceError
        requestCorrectlyReceived_ResponsePending = &H78
    End Enum
    ''' <summary>
    ''' PIDs with dedicated handling in DecodeJ1979Data: the supported-PID ranges every 20 hex, plus
    ''' 01 and 02, which follow 00 implicitly.
    ''' </summary>
    Public Enum enumPID As Integer
        SupportedPIDs_01_to_20 = &H0
        NumberofEmissionsRelatedDTCsAndMILStatus
        DTCThatCausedRequiredFreezeFrameDataStorage
        SupportedPIDs_21_to_40 = &H20
        SupportedPIDs_41_to_60 = &H40
        SupportedPIDs_61_to_80 = &H60
        SupportedPIDs_81_to_A0 = &H80
        SupportedPIDs_A1_to_C0 = &HA0
        SupportedPIDs_C1_to_E0 = &HC0
        SupportedPIDs_E1_to_FF = &HE0
    End Enum
    ''' <summary>
    ''' Info types from 00, with the implicit members running 01 to 0F. The message-count types are
    ''' 01, 03, 05, 07, 09, 0C and 0E, each one below its data type; for example, 01 sits below VIN
    ''' at 02.
    ''' </summary>
    Public Enum enumInfoTypes As Integer
        SupportedInfoTypes_01_to_20 = &H0
        MessageCountVIN
        VIN
        MessageCountCALID
        CalibrationID
        MessageCountCVN
        CalibrationVerificationNumbers
        MessageCountIPT
        In_use_Performance_Tracking_16_or_20_counters
        MessageCountECUNAME
        ECUNAME
        In_use_Performance_Tracking_16_or_18_counters
        MessageCountESN
        EngineSerialNumber
        MessageCountEROTAN
        Exhaust_Regulation_Or_Type_Approval
        SupportedInfoTypes_21_to_40 = &H20
        SupportedInfoTypes_41_to_60 = &H40
        SupportedInfoTypes_61_to_80 = &H60
        SupportedInfoTypes_81_to_A0 = &H80
        SupportedInfoTypes_A1_to_C0 = &HA0
        SupportedInfoTypes_C1_to_E0 = &HC0
        SupportedInfoTypes_E1_to_FF = &HE0
    End Enum

    ''' <summary>
    ''' Non-CAN vehicle information layout: info type at 1 and message count at 2, so the four data
    ''' bytes are at indexes 3 to 6.
    ''' </summary>
    Protected Enum enumVehicleInformationMnemonic As Integer
        SIDRQ
        SIDPR = 0
        INFTYP
        MC
        DATA_A
        DATA_B
        DATA_C
        DATA_D
    End Enum

    ''' <summary>
    ''' CAN layout: the byte at index 2 is NODI, and DATA_A is set back to 2, so the four bitmap
    ''' bytes are at indexes 2 to 5, one earlier than in the non-CAN layout.
    ''' </summary>
    Private Enum enumVehicleInformationMnemonicCAN As Integer
        SIDRQ
        SIDPR = 0
        INFTYP
        NODI
        DATA_A = 2
        DATA_B
        DATA_C
        DATA_D
    End Enum

    Public Enum enumProtocolErrors As Integer
        NotSupported
        InvalidData
        UndefinedError
    End Enum

    ''' <summary>
    ''' This expands a supported-PIDs bitmap from the current slice. PID_Base is the range PID plus
    ''' 1, and bits are read most significant first across four data bytes, one PID per bit.
    ''' Example: slice 41 00 BE … gives base 01; BE = 10111110 marks 01, 03, 04, 05, 06 and 07. Each
    ''' supported PID replaces its dictionary entry, and Description stays Nothing when DADData has
    ''' no row. In modes 01 and 02 the count wraps from FF to 00, so the range E0 ends without
    ''' an overflow.
    ''' </summary>
    Protected Function SupportedPIDS() As Boolean
        Dim PID_Base As Byte
        Dim pid As Byte
        Dim valid_pid As Boolean
        Dim str_write As String = ""
        Try
            ' Dispatch on the response SID. Any other service falls through and returns True
            ' having stored nothing.
            Select Case CType(Me.res_service_specific_data_byte(enumDataByte.DataByte1), enumSIDPR)
                Case enumSIDPR.Request_Current_Powertrain_Diagnostic_Data_Response
                    ' Service 01 reads the bitmap from slice indexes 2 to 5, DATA_A to DATA_D of
                    ' enumMnemonic, so each range in a multi-PID reply is expanded from its own
                    ' slice.
                    PID_Base = Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte2) + 1
                    For i As enumMnemonic = enumMnemonic.DATA_A To enumMnemonic.DATA_D
                        For j As Integer = 7 To 0 Step -1
                            ' pid holds the bit mask here, 80 hex down to 01, not a PID number.
                            pid = CType((1 << j), Byte)
                            valid_pid = Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(i) And pid)
                            If valid_pid Then
                                dictSupportedPIDS(PID_Base) = New clsPID
                                Dim pid_lookup_row As DataRow()
                                Dim pid_lookup_string As String = "SID = '1' and PID = '" & (PID_Base).ToString("X2") & "'"
                                pid_lookup_row = tableDADData.Select(pid_lookup_string)
                                If pid_lookup_row IsNot Nothing Then
                                    If pid_lookup_row.Length <> 0 Then
                                        dictSupportedPIDS(PID_Base).Description = pid_lookup_row(0)("Description")
                                    End If
                                End If
                                RaiseEvent SupportedPIDSResponse(Me.ECU, PID_Base, dictSupportedPIDS(PID_Base))
                            End If
                            PID_Base = (PID_Base + 1) And &HFF
                        Next
                    Next
                ' Service 02 reads indexes 3 to 6, after the frame number, and looks rows up under
                ' SID 2. DecodeJ1979Data sets the slice to the whole buffer for this service, so
                ' these are positions in the full reply.
                Case enumSIDPR.Request_Powertrain_Freeze_Frame_Data_Response
                    PID_Base = Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte2) + 1
                    For i As enumFreezeFrameMnemonic = enumFreezeFrameMnemonic.DATA_A To enumFreezeFrameMnemonic.DATA_D
                        For j As Integer = 7 To 0 Step -1
                            pid = CType((1 << j), Byte)
                            valid_pid = Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(i) And pid)
                            If valid_pid Then
                                dictSupportedFFPIDS(PID_Base) = New clsPID
                                Dim pid_lookup_row As DataRow()
                                Dim pid_lookup_string As String = "SID = '2' and PID = '" & (PID_Base).ToString("X2") & "'"
                                pid_lookup_row = tableDADData.Select(pid_lookup_string)
                                If pid_lookup_row IsNot Nothing Then
                                    If pid_lookup_row.Length <> 0 Then
                                        dictSupportedFFPIDS(PID_Base).Description = pid_lookup_row(0)("Description")
                                    End If
                                End If
                                RaiseEvent SupportedPIDSResponse(Me.ECU, PID_Base, dictSupportedFFPIDS(PID_Base))
                            End If
                            PID_Base = (PID_Base + 1) And &HFF
                        Next
                    Next
                ' Services 05 and 06 reuse the freeze-frame positions 3 to 6, look rows up under
                ' SID 5 and SID 6, and store into their own test-ID dictionaries.
                Case enumSIDPR.Request_Oxygen_Sensor_Monitoring_Test_Results_Response
                    PID_Base = Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte2) + 1
                    For i As enumFreezeFrameMnemonic = enumFreezeFrameMnemonic.DATA_A To enumFreezeFrameMnemonic.DATA_D
                        For j As Integer = 7 To 0 Step -1
                            pid = CType((1 << j), Byte)
                            valid_pid = Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(i) And pid)
                            If valid_pid Then
                                dictSupportedOxygenSensorTestIDs(PID_Base) = New clsPID
                                Dim pid_lookup_row As DataRow()
                                Dim pid_lookup_string As String = "SID = '5' and PID = '" & (PID_Base).ToString("X2") & "'"
                                pid_lookup_row = tableDADData.Select(pid_lookup_string)
                                If pid_lookup_row IsNot Nothing Then
                                    If pid_lookup_row.Length <> 0 Then
                                        dictSupportedOxygenSensorTestIDs(PID_Base).Description = pid_lookup_row(0)("Description")
                                    End If
                                End If
                                RaiseEvent SupportedPIDSResponse(Me.ECU, PID_Base, dictSupportedOxygenSensorTestIDs(PID_Base))
                            End If
                            PID_Base += 1
                        Next
                    Next
                Case enumSIDPR.Request_On_Board_Monitoring_Test_Results_for_Specific_Monitored_Systems_Response
                    PID_Base = Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte2) + 1
                    For i As enumFreezeFrameMnemonic = enumFreezeFrameMnemonic.DATA_A To enumFreezeFrameMnemonic.DATA_D
                        For j As Integer = 7 To 0 Step -1
                            pid = CType((1 << j), Byte)
                            valid_pid = Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(i) And pid)
                            If valid_pid Then
                                dictSupportedOnBoardMonitoringTestIDs(PID_Base) = New clsPID
                                Dim pid_lookup_row As DataRow()
                                Dim pid_lookup_string As String = "SID = '6' and PID = '" & (PID_Base).ToString("X2") & "'"
                                pid_lookup_row = tableDADData.Select(pid_lookup_string)
                                If pid_lookup_row IsNot Nothing Then
                                    If pid_lookup_row.Length <> 0 Then
                                        dictSupportedOnBoardMonitoringTestIDs(PID_Base).Description = pid_lookup_row(0)("Description")
                                    End If
                                End If
                                RaiseEvent SupportedPIDSResponse(Me.ECU, PID_Base, dictSupportedOnBoardMonitoringTestIDs(PID_Base))
                            End If
                            PID_Base += 1
                        Next
                    Next

            End Select
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Non-CAN supported-info-types expansion. The bitmap is read from indexes 3 to 6, skipping the
    ''' message-count byte at 2; the base is the range info type plus 1, and bits are read most
    ''' significant first. Example: 49 00 01 54 gives base 01, and 54 = 01010100 marks 02, 04 and
    ''' 06. Each set bit replaces its entry with a fresh clsInfoType, dropping any MessageCount or
    ''' Value stored earlier.
    ''' </summary>
    Protected Function SupportedInfoTypes() As Boolean
        Dim PID_Base As Byte
        Dim pid As Byte
        Dim valid_pid As Boolean
        Dim str_write As String = ""
        Try

            PID_Base = (Me.res_service_specific_data_byte(enumDataByte.DataByte2) + 1)
            For i As enumVehicleInformationMnemonic = enumVehicleInformationMnemonic.DATA_A To enumVehicleInformationMnemonic.DATA_D
                For j As Integer = 7 To 0 Step -1
                    pid = CType((1 << j), Byte)
                    valid_pid = Convert.ToBoolean(Me.res_service_specific_data_byte(i) And pid)
                    If valid_pid Then
                        dictSupportedInfoTypes(PID_Base) = New clsInfoType
                        Dim infotype_lookup_row As DataRow()
                        Dim infotype_lookup_string As String = "SID = '9' and PID = '" & (PID_Base).ToString("X2") & "'"
                        infotype_lookup_row = tableDADData.Select(infotype_lookup_string)
                        If infotype_lookup_row IsNot Nothing Then
                            If infotype_lookup_row.Length <> 0 Then
                                Me.dictSupportedInfoTypes(PID_Base).Description = infotype_lookup_row(0)("Description")
                            End If
                        End If
                        RaiseEvent SupportedInfoTypesResponse(Me.ECU, PID_Base, dictSupportedInfoTypes(PID_Base))
                    End If
                    PID_Base += 1
                Next

            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same expansion as SupportedInfoTypes, but the CAN layout puts the bitmap at indexes 2 to 5,
    ''' right after the info type. Example: 49 00 55 40 00 00 gives base 01. Here 55 = 01010101
    ''' marks 02, 04, 06 and 08, and 40 in the next byte marks 0A.
    ''' </summary>
    Protected Function SupportedInfoTypesCAN() As Boolean
        Dim PID_Base As Byte
        Dim pid As Byte
        Dim valid_pid As Boolean
        Dim str_write As String = ""
        Try

            PID_Base = (Me.res_service_specific_data_byte(enumDataByte.DataByte2) + 1)
            For i As enumVehicleInformationMnemonicCAN = enumVehicleInformationMnemonicCAN.DATA_A To enumVehicleInformationMnemonicCAN.DATA_D
                For j As Integer = 7 To 0 Step -1
                    pid = CType((1 << j), Byte)
                    valid_pid = Convert.ToBoolean(Me.res_service_specific_data_byte(i) And pid)
                    If valid_pid Then
                        dictSupportedInfoTypes(PID_Base) = New clsInfoType
                        Dim infotype_lookup_row As DataRow()
                        Dim infotype_lookup_string As String = "SID = '9' and PID = '" & (PID_Base).ToString("X2") & "'"
                        infotype_lookup_row = tableDADData.Select(infotype_lookup_string)
                        If infotype_lookup_row IsNot Nothing Then
                            If infotype_lookup_row.Length <> 0 Then
                                Me.dictSupportedInfoTypes(PID_Base).Description = infotype_lookup_row(0)("Description")
                            End If
                        End If
                        RaiseEvent SupportedInfoTypesResponse(Me.ECU, PID_Base, dictSupportedInfoTypes(PID_Base))
                    End If
                    PID_Base += 1
                Next

            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles a non-CAN message-count reply, where index 1 is the count info type and index 2 the
    ''' count. The count is stored as text in that type's Value and raised through InfoTypeResponse.
    ''' It is then written as MessageCount on the entry one above, which the VIN, calibration ID and
    ''' CVN decoders use as their frame total. Example: 49 01 05 sets Value "5" on 01 and
    ''' MessageCount 5 on 02. Missing entries are created without a Description.
    ''' </summary>
    Private Function InfoTypeMessageCount() As Boolean
        Dim infotype As Byte

        Dim dictLookUpInfotype As New clsInfoType
        Try
            infotype = Me.res_service_specific_data_byte(enumDataByte.DataByte2)

            'update message count in supportedinfotypes dictionary if available
            If dictSupportedInfoTypes.TryGetValue(infotype, dictLookUpInfotype) = True Then
                dictLookUpInfotype.Value = Me.res_service_specific_data_byte(enumDataByte.DataByte3)
            Else
                dictLookUpInfotype = New clsInfoType With {.Value = Me.res_service_specific_data_byte(enumDataByte.DataByte3)}
                dictSupportedInfoTypes.Item(infotype) = dictLookUpInfotype

            End If
            RaiseEvent InfoTypeResponse(Me.ECU, infotype, dictLookUpInfotype.Description, dictLookUpInfotype.Value)

            'set the infotype message count, should appear directly after the message count info type
            If dictSupportedInfoTypes.TryGetValue(infotype + 1, dictLookUpInfotype) = True Then
                dictLookUpInfotype.MessageCount = Me.res_service_specific_data_byte(enumDataByte.DataByte3)
            Else
                dictSupportedInfoTypes.Item(infotype + 1) = New clsInfoType With _
                        {.MessageCount = Me.res_service_specific_data_byte(enumDataByte.DataByte3)}

            End If
            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reassembles a multi-frame non-CAN info type into one array and raises it as a generic
    ''' response once all frames have arrived. The Static counter and list persist per instance
    ''' across calls and are shared by every info type. Frames of one type must therefore arrive in
    ''' order, with no frames of another type in between. Example with MessageCount 2: 49 08 01 a b
    ''' c d, then 49 08 02 e f g h, raise 49 08 a b c d e f g h.
    ''' </summary>
    Private Function InfoTypeGenericBAR() As Boolean
        Static MessageCount As Integer
        Static singleInfoType As New List(Of Byte)
        Dim dictLookUpInfotype As clsInfoType
        Dim PID As Byte
        Try

            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If

            'get number of short data items in the response
            If dictLookUpInfotype.MessageCount <= 0 Then
                Return False
            End If

            ' Each frame's counter at index 2 must be one more than the number of frames taken so
            ' far. A mismatch resets the count and drops that frame, even when it is a new frame
            ' 1, so a restarted sequence is picked up only at the following frame 1.
            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) <> (MessageCount + 1) Then
                'message count does not match the track, so start over again
                MessageCount = 0
                Return False
            End If

            'first message in response
            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) = 1 Then
                ' Frame 1 restarts the list with the SID and info type, so the assembled array
                ' begins like the raw reply.
                singleInfoType.Clear()
                singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte1))
                singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte2))
            End If
            'the first response (and possibly second response) contains the single info type, all short datasets will be the same length
            singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte4))
            singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte5))
            singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte6))
            singleInfoType.Add(Me.res_service_specific_data_byte(enumDataByte.DataByte7))
            MessageCount = MessageCount + 1
            ' The count is compared with the entry's MessageCount only after this frame is added.
            ' Reaching it raises the array and resets the counter; the list is cleared by the next
            ' frame 1.
            If MessageCount = dictLookUpInfotype.MessageCount Then
                MessageCount = 0

                Dim single_info_type As Byte()

                single_info_type = singleInfoType.ToArray

                RaiseEvent GenericCurrentPowerTrainDiagnosticResponse(Me.ECU, Me.res_service_specific_data_byte(enumDataByte.DataByte2), single_info_type, False)
            End If

            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds the VIN from non-CAN frames across calls, using the same Static counter scheme as
    ''' InfoTypeGenericBAR with its own counter and text, and Chr to turn each byte into a
    ''' character. Example with MessageCount 5: a first frame 49 02 01 00 00 00 31 adds only 1, and
    ''' frames 2 to 5 add four characters each, 17 in all. Value is set and InfoTypeResponse raised
    ''' only after frame 5.
    ''' </summary>
    Private Function InfoTypeVIN() As Boolean
        Static MessageCount As Integer
        Static VIN As String
        Dim dictLookUpInfotype As clsInfoType
        Dim ascii As New System.Text.ASCIIEncoding()

        Dim PID As Byte
        Try
            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If

            'get number of short data items in the response

            If dictLookUpInfotype.MessageCount <= 0 Then
                Return False
            End If
            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) <> (MessageCount + 1) Then
                'message count does not match the track, so start over again
                MessageCount = 0
                Return False
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) = 1 Then
                'first response
                VIN = ""
                ' In frame 1, the bytes at indexes 3 to 5 are added only when the byte at index 3
                ' is non-zero; the byte at index 6 is always added.
                If (Me.res_service_specific_data_byte(enumDataByte.DataByte4)) Then
                    VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte4))
                End If
                If (Me.res_service_specific_data_byte(enumDataByte.DataByte4)) Then
                    VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte5))
                End If
                If (Me.res_service_specific_data_byte(enumDataByte.DataByte4)) Then
                    VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte6))
                End If
                VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte7))
            Else
                VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte4))
                VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte5))
                VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte6))
                VIN = VIN & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte7))
            End If
            MessageCount = MessageCount + 1
            If MessageCount = dictLookUpInfotype.MessageCount Then
                MessageCount = 0
                dictLookUpInfotype.Value = VIN
                RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            End If

            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' CAN VIN decode from a single buffer, with no state kept between calls and no MessageCount
    ''' check. The byte at index 2 sets how many passes run, and each pass appends the bytes at
    ''' indexes 3 to 19. With a count of 1, Value gets exactly those 17 characters; with 0 it is
    ''' empty. A buffer shorter than 20 bytes throws inside the Try, and the method returns False.
    ''' </summary>
    Private Function InfoTypeVINCAN() As Boolean
        Dim VIN As String = ""
        Dim ascii As New System.Text.ASCIIEncoding()
        Dim dictLookUpInfotype As clsInfoType
        Dim singleByteIndex As Integer
        Dim PID As Byte
        Try
            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If
            Dim i As Integer
            While i < Me.res_service_specific_data_byte(enumDataByte.DataByte3)
                singleByteIndex = enumDataByte.DataByte4
                Do
                    VIN = VIN & Chr(Me.res_service_specific_data_byte(singleByteIndex))
                    singleByteIndex += 1
                Loop While singleByteIndex <= 19
                i += 1
            End While
            dictLookUpInfotype.Value = VIN
            RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            Return True
        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Non-CAN calibration ID, assembled across calls with the same Static counter scheme as
    ''' InfoTypeVIN, four characters per frame, with zero bytes turned into spaces. Example with
    ''' MessageCount 4: the result is 16 characters, and zero padding after a shorter ID shows as
    ''' trailing spaces.
    ''' </summary>
    Private Function InfoTypeCalibrationID() As Boolean
        Static MessageCount As Integer
        Static CalID As String
        Dim dictLookUpInfotype As clsInfoType

        Dim PID As Byte
        Try
            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If

            'get number of short data items in the response

            If dictLookUpInfotype.MessageCount <= 0 Then
                Return False
            End If
            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) <> (MessageCount + 1) Then
                'message count does not match the track, so start over again
                MessageCount = 0
                Return False
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) = 1 Then
                'first response
                CalID = ""
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte4) = 0 Then
                CalID = CalID & Space(1)
            Else
                CalID = CalID & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte4))
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte5) = 0 Then
                CalID = CalID & Space(1)
            Else
                CalID = CalID & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte5))
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte6) = 0 Then
                CalID = CalID & Space(1)
            Else
                CalID = CalID & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte6))
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte7) = 0 Then
                CalID = CalID & Space(1)
            Else
                CalID = CalID & Chr(Me.res_service_specific_data_byte(enumDataByte.DataByte7))
            End If


            MessageCount = MessageCount + 1
            If MessageCount = dictLookUpInfotype.MessageCount Then
                MessageCount = 0
                dictLookUpInfotype.Value = CalID
                RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            End If


            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' CAN calibration IDs from one buffer, with no MessageCount check. Every byte from index 3 to
    ''' the end becomes a character, with zeros becoming spaces, so several IDs in one reply run
    ''' together in a single Value. CalID starts as Nothing, which concatenation treats as empty, so
    ''' a buffer with no bytes past index 2 leaves Value as Nothing.
    ''' </summary>
    Private Function InfoTypeCalibrationIDCAN() As Boolean
        Dim CalID As String
        Dim index As Integer
        Dim dictLookUpInfotype As clsInfoType
        Dim PID As Byte
        Try
            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If


            For index = enumDataByte.DataByte4 To Me.res_service_specific_data_byte.GetUpperBound(0)
                If Me.res_service_specific_data_byte(index) = 0 Then
                    CalID = CalID & Space(1)
                Else
                    CalID = CalID & Chr(Me.res_service_specific_data_byte(index))
                End If
            Next

            dictLookUpInfotype.Value = CalID
            RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Non-CAN CVN text, assembled across calls like InfoTypeCalibrationID with its own Static
    ''' counter, except that bytes become hex digits rather than characters. Example with
    ''' MessageCount 2: frames carrying 12 0A 00 FF and 01 02 03 04 give "120A00FF 01020304 ",
    ''' trailing space included.
    ''' </summary>
    Private Function InfoTypeCVN() As Boolean
        Static MessageCount As Integer
        Static CVN As String
        Dim dictLookUpInfotype As clsInfoType
        Dim PID As Byte

        Try

            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If

            'get number of short data items in the response

            If dictLookUpInfotype.MessageCount <= 0 Then
                Return False
            End If
            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) <> (MessageCount + 1) Then
                'message count does not match the track, so start over again
                MessageCount = 0
                Return False
            End If

            If Me.res_service_specific_data_byte(enumDataByte.DataByte3) = 1 Then
                'first response
                CVN = ""
            End If

            ' Each byte gives two hex digits. Example: 12 0A 00 FF becomes "120A00FF". A space ends
            ' each frame's group.
            CVN = CVN & Me.res_service_specific_data_byte(enumDataByte.DataByte4).ToString("X2")
            CVN = CVN & Me.res_service_specific_data_byte(enumDataByte.DataByte5).ToString("X2")
            CVN = CVN & Me.res_service_specific_data_byte(enumDataByte.DataByte6).ToString("X2")
            CVN = CVN & Me.res_service_specific_data_byte(enumDataByte.DataByte7).ToString("X2")
            CVN = CVN & " "

            MessageCount = MessageCount + 1
            If MessageCount = dictLookUpInfotype.MessageCount Then
                MessageCount = 0
                dictLookUpInfotype.Value = CVN
                RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' CAN CVNs from one buffer, with no MessageCount check, skipping index 2; for example, 49 06
    ''' 01 12 0A 00 FF gives 120A00FF. As in InfoTypeCalibrationIDCAN, a buffer with nothing past
    ''' index 2 leaves Value as Nothing.
    ''' </summary>
    Private Function InfoTypeCVNCAN() As Boolean
        Dim CVN As String
        Dim index As Integer
        Dim dictLookUpInfotype As clsInfoType
        Dim PID As Byte
        Try
            PID = Me.res_service_specific_data_byte(enumDataByte.DataByte2)
            If dictSupportedInfoTypes.TryGetValue(PID, dictLookUpInfotype) = False Then
                Return False
            End If

            ' As in the non-CAN form, each byte gives two hex digits. No separators are added.
            For index = enumDataByte.DataByte4 To Me.res_service_specific_data_byte.GetUpperBound(0)
                CVN = CVN & Me.res_service_specific_data_byte(index).ToString("X2")
            Next

            dictLookUpInfotype.Value = CVN
            RaiseEvent InfoTypeResponse(Me.ECU, PID, dictLookUpInfotype.Description, dictLookUpInfotype.Value)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Decodes a PID 01 slice: index 2 holds the MIL bit and DTC count, index 3 the common
    ''' monitors, and indexes 4 and 5 the engine-specific ones. Supported flags take the set bits
    ''' and Ready flags take the cleared completion bits, both ORed into the existing values so that
    ''' several ECUs combine. Ready is derived even for unsupported monitors, so a clear bit there
    ''' also sets Ready.
    ''' </summary>
    Protected Function NumberofDTCsandMILStatus() As Object
        Try
            ' Bits 0 to 6 of index 2 are the count and bit 7 is the MIL. Example: 83 adds 3 to
            ' NumberofDTCsStored and sets MILStatusOn.
            Me.NumberofDTCsStored += Convert.ToUInt64(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte3) And &H7F)
            Me.MILStatusOn = Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte3) And &H80)
            ' Index 3 bits 0 to 3 mark misfire, fuel system, comprehensive component and
            ' compression ignition support, and bits 4 to 6 are the completion bits for the first
            ' three. Example: 17 sets the first three Supported flags, leaves misfire Ready as it
            ' was because bit 4 is set, and sets fuel and component Ready.
            Me.MisfireMonitoringSupported = Me.MisfireMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 1)
            Me.FuelSystemMonitoringSupported = Me.FuelSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 2)
            Me.ComprehensiveComponentMonitoringSupported = Me.ComprehensiveComponentMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 4)
            Me.CompressionIgnitionMonitoringSupported = Me.CompressionIgnitionMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 8)
            Me.MisfireMonitoringReady = Me.MisfireMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 16))
            Me.FuelSystemMonitoringReady = Me.FuelSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 32))
            Me.ComprehensiveComponentMonitoringReady = Me.ComprehensiveComponentMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And 64))

            ' The layout of indexes 4 and 5 depends on CompressionIgnitionMonitoringSupported
            ' after the OR above, so once any ECU has reported bit 3, later slices are also read
            ' with the compression-ignition layout. In this layout, support bits 0 to 3 and 5 to 7
            ' are in index 4, and the matching inverted Ready bits are in index 5; bit 4 is not
            ' read.
            If Me.CompressionIgnitionMonitoringSupported = False Then
                Me.CatalystMonitoringSupported = Me.CatalystMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 1)
                Me.HeatedCatalystMonitoringSupported = Me.HeatedCatalystMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 2)
                Me.EvaporativeSystemMonitoringSupported = Me.EvaporativeSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 4)
                Me.SecondaryAirSystemMonitoringSupported = Me.SecondaryAirSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 8)
                Me.OxygenSensorMonitoringSupported = Me.OxygenSensorMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 32)
                Me.OxygenSensorHeaterMonitoringSupported = Me.OxygenSensorHeaterMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 64)
                Me.EGRandorVVTSystemMonitoringSupported = Me.EGRandorVVTSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 128)

                Me.CatalystMonitoringReady = Me.CatalystMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 1))
                Me.HeatedCatalystMonitoringReady = Me.HeatedCatalystMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 2))
                Me.EvaporativeSystemMonitoringReady = Me.EvaporativeSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 4))
                Me.SecondaryAirSystemMonitoringReady = Me.SecondaryAirSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 8))
                Me.OxygenSensorMonitoringReady = Me.OxygenSensorMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 32))
                Me.OxygenSensorHeaterMonitoringReady = Me.OxygenSensorHeaterMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 64))
                Me.EGRandorVVTSystemMonitoringReady = Me.EGRandorVVTSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 128))
            Else
                ' Compression-ignition layout: only bits 0, 1, 3, 5, 6 and 7 of indexes 4 and 5
                ' are read; bits 2 and 4 are not.
                Me.DieselNMHCCatalystMonitoringSupported = Me.DieselNMHCCatalystMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 1)
                Me.DieselNOxAftertreatmentMonitoringSupported = Me.DieselNOxAftertreatmentMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 2)
                Me.DieselBoostPressureSystemMonitoringSupported = Me.DieselBoostPressureSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 8)
                Me.DieselExhaustGasSensorMonitoringSupported = Me.DieselExhaustGasSensorMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 32)
                Me.DieselPMFilterMonitoringSupported = Me.DieselPMFilterMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 64)
                Me.DieselEGRandorVVTSystemMonitoringSupported = Me.DieselEGRandorVVTSystemMonitoringSupported Or Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte5) And 128)
                Me.DieselNMHCCatalystMonitoringReady = Me.DieselNMHCCatalystMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 1))
                Me.DieselNOxAftertreatmentMonitoringReady = Me.DieselNOxAftertreatmentMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 2))
                Me.DieselBoostPressureSystemMonitoringReady = Me.DieselBoostPressureSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 8))
                Me.DieselExhaustGasSensorMonitoringReady = Me.DieselExhaustGasSensorMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 32))
                Me.DieselPMFilterMonitoringReady = Me.DieselPMFilterMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 64))
                Me.DieselEGRandorVVTSystemMonitoringReady = Me.DieselEGRandorVVTSystemMonitoringReady Or (Not Convert.ToBoolean(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte6) And 128))
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Non-CAN stored-code decode: three two-byte codes at indexes 1–2, 3–4 and 5–6, so the buffer
    ''' needs at least seven bytes. Each code other than P0000 is stored with its J2012 name, or
    ''' Unknown, and raised once per pair.
    ''' </summary>
    Protected Function EmissionsRelatedDTC() As Boolean
        Dim dictString As String
        Dim dictLookUpRow As DataRow()
        Try
            For i As Integer = enumDataByte.DataByte2 To enumDataByte.DataByte6 Step 2
                dictString = ""
                ' The top two bits pick the letter: masked with C0 and shifted right by 4, they
                ' give 0, 4, 8 or C for P, C, B or U. The next two bits give the first digit, 0 to
                ' 3, and the three nibbles after that give the rest, each through Hex as one
                ' upper-case digit. Example: 01 33 gives P0133, and 43 00 gives C0300.
                Select Case (Me.res_service_specific_data_byte(i) And &HC0) >> 4
                    Case 0
                        dictString = "P"
                    Case 4
                        dictString = "C"
                    Case 8
                        dictString = "B"
                    Case 12
                        dictString = "U"
                End Select
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i) And &H30) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i) And &HF)
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i + 1) And &HF0) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i + 1) And &HF)
                ' A zero pair gives P0000, which is neither stored nor raised.
                If dictString <> "P0000" Then
                    dictDTC.Item(dictString) = "Unknown"
                    ' Unknown is written first so that the code is kept even without a table
                    ' match. A match replaces it with DTC_Naming and Location joined by a space.
                    dictLookUpRow = tableJ2012Data.Select("DTC_Number = '" + dictString + "'")
                    If dictLookUpRow IsNot Nothing Then
                        If dictLookUpRow.Count <> 0 Then
                            dictDTC.Item(dictString) = dictLookUpRow(0)("DTC_Naming") & " " & dictLookUpRow(0)("Location")
                        End If
                    End If
                    RaiseEvent EmissionsRelatedDTCResponse(Me.ECU, dictString)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' CAN form: pairs start at index 2 and run to the end of the buffer, so index 1 is not part of
    ''' any code. Example: 43 02 01 33 04 20 gives P0133 and P0420. Each pass reads i + 1, so an
    ''' odd-length buffer throws on its last byte, and the method returns False after raising the
    ''' codes before it.
    ''' </summary>
    Protected Function EmissionsRelatedDTCCAN() As Boolean
        Dim dictString As String
        Dim dictLookUpRow As DataRow()
        Try
            For i As Integer = enumDataByte.DataByte3 To Me.res_service_specific_data_byte.GetUpperBound(0) Step 2
                dictString = ""
                Select Case (Me.res_service_specific_data_byte(i) And &HC0) >> 4
                    Case 0
                        dictString = "P"
                    Case 4
                        dictString = "C"
                    Case 8
                        dictString = "B"
                    Case 12
                        dictString = "U"
                End Select
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i) And &H30) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i) And &HF)
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i + 1) And &HF0) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i + 1) And &HF)
                If dictString <> "P0000" Then
                    dictDTC.Item(dictString) = "Unknown"
                    dictLookUpRow = tableJ2012Data.Select("DTC_Number = '" + dictString + "'")
                    If dictLookUpRow IsNot Nothing Then
                        If dictLookUpRow.Count <> 0 Then
                            dictDTC.Item(dictString) = dictLookUpRow(0)("DTC_Naming") & " " & dictLookUpRow(0)("Location")
                        End If
                    End If
                    RaiseEvent EmissionsRelatedDTCResponse(Me.ECU, dictString)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same non-CAN layout and decode as EmissionsRelatedDTC, but codes go to dictPendingDTC and
    ''' are raised through the pending-code event.
    ''' </summary>
    Protected Function EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycle() As Boolean
        Dim dictString As String
        Dim dictLookUpRow As DataRow()
        Try
            For i As Integer = enumDataByte.DataByte2 To enumDataByte.DataByte6 Step 2
                dictString = ""
                Select Case (Me.res_service_specific_data_byte(i) And &HC0) >> 4
                    Case 0
                        dictString = "P"
                    Case 4
                        dictString = "C"
                    Case 8
                        dictString = "B"
                    Case 12
                        dictString = "U"
                End Select
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i) And &H30) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i) And &HF)
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i + 1) And &HF0) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i + 1) And &HF)
                If dictString <> "P0000" Then
                    dictPendingDTC.Item(dictString) = "Unknown"
                    dictLookUpRow = tableJ2012Data.Select("DTC_Number = '" + dictString + "'")
                    If dictLookUpRow IsNot Nothing Then
                        If dictLookUpRow.Count <> 0 Then
                            dictPendingDTC.Item(dictString) = dictLookUpRow(0)("DTC_Naming") & " " & dictLookUpRow(0)("Location")
                        End If
                    End If
                    RaiseEvent EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleResponse(Me.ECU, dictString)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' CAN form of the pending-code decode, reading pairs from index 2 to the end like
    ''' EmissionsRelatedDTCCAN.
    ''' </summary>
    Protected Function EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleCAN() As Boolean
        Dim dictString As String
        Dim dictLookUpRow As DataRow()
        Try
            For i As Integer = enumDataByte.DataByte3 To Me.res_service_specific_data_byte.GetUpperBound(0) Step 2
                dictString = ""
                Select Case (Me.res_service_specific_data_byte(i) And &HC0) >> 4
                    Case 0
                        dictString = "P"
                    Case 4
                        dictString = "C"
                    Case 8
                        dictString = "B"
                    Case 12
                        dictString = "U"
                End Select
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i) And &H30) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i) And &HF)
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i + 1) And &HF0) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i + 1) And &HF)
                If dictString <> "P0000" Then
                    dictPendingDTC.Item(dictString) = "Unknown"
                    dictLookUpRow = tableJ2012Data.Select("DTC_Number = '" + dictString + "'")
                    If dictLookUpRow IsNot Nothing Then
                        If dictLookUpRow.Count <> 0 Then
                            dictPendingDTC.Item(dictString) = dictLookUpRow(0)("DTC_Naming") & " " & dictLookUpRow(0)("Location")
                        End If
                    End If
                    RaiseEvent EmissionsRelatedDTCDetectedDuringCurrentorLastCompletedDrivingCycleResponse(Me.ECU, dictString)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permanent-code decode into dictPermanentDTC, reading pairs from index 2 to the end like the
    ''' CAN decoders, whatever IsCAN says.
    ''' </summary>
    Protected Function EmissionsRelatedDTCwithPermanentStatus() As Boolean
        Dim dictString As String
        Dim dictLookUpRow As DataRow()
        Try
            For i As Integer = enumDataByte.DataByte3 To Me.res_service_specific_data_byte.GetUpperBound(0) Step 2
                dictString = ""
                Select Case (Me.res_service_specific_data_byte(i) And &HC0) >> 4
                    Case 0
                        dictString = "P"
                    Case 4
                        dictString = "C"
                    Case 8
                        dictString = "B"
                    Case 12
                        dictString = "U"
                End Select
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i) And &H30) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i) And &HF)
                dictString = dictString & Hex((Me.res_service_specific_data_byte(i + 1) And &HF0) >> 4)
                dictString = dictString & Hex(Me.res_service_specific_data_byte(i + 1) And &HF)
                If dictString <> "P0000" Then
                    dictPermanentDTC.Item(dictString) = "Unknown"
                    dictLookUpRow = tableJ2012Data.Select("DTC_Number = '" + dictString + "'")
                    If dictLookUpRow IsNot Nothing Then
                        If dictLookUpRow.Count <> 0 Then
                            dictPermanentDTC.Item(dictString) = dictLookUpRow(0)("DTC_Naming") & " " & dictLookUpRow(0)("Location")
                        End If
                    End If
                    RaiseEvent EmissionsRelatedDTCwithPermanentStatusResponse(Me.ECU, dictString)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This reads the current PID's slice at indexes 2 and 3, so PID 02 may be at any place in a
    ''' multi-PID response. The code is raised through EmissionsRelatedDTCResponse and is not
    ''' stored in any dictionary.
    ''' </summary>
    Protected Function DTCThatCausedFreezeFrame() As Boolean
        Dim dictString As String
        Try
            dictString = ""
            ' Same letter and digit rules as the stored-code decoders, applied to slice indexes 2
            ' and 3; for example, the slice 41 02 01 33 gives P0133.
            Select Case (Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte3) And &HC0) >> 4
                Case 0
                    dictString = "P"
                Case 4
                    dictString = "C"
                Case 8
                    dictString = "B"
                Case 12
                    dictString = "U"
            End Select
            dictString = dictString & Hex((Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte3) And &H30) >> 4)
            dictString = dictString & Hex(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte3) And &HF)
            dictString = dictString & Hex((Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And &HF0) >> 4)
            dictString = dictString & Hex(Me.single_pid_res_service_specific_data_byte(enumDataByte.DataByte4) And &HF)
            ' P0000 raises nothing but still returns True, so DecodeJ1979Data treats it as
            ' decoded.
            If dictString <> "P0000" Then
                RaiseEvent EmissionsRelatedDTCResponse(Me.ECU, dictString)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
