' Adds OBD-II request routines to WEPIDAD. Each routine drives GetModePID with a mode and PID,
' then reads the decoded results from dictJ1979Responses, which holds one clsJ1979 per responding
' ECU, keyed by its address bytes. Mode $01 PID $01 gives MIL state, stored DTC count and monitor
' status, while modes $03, $07, $0A and $04 read stored, pending and permanent codes or clear
' them. Modes $02 and $09 are walked in two phases: first the range-support PIDs, to learn what
' each ECU supports, then each supported item. The loops share the myJ1979Response field, pointing
' it at each ECU's object in turn, and set myELMComm.IgnoreNoData before their bulk requests.
Imports System.Management
Imports SGS.Testcom
Imports SocketTools


Partial Public Class WEPIDAD
    Implements IDAD


#Region "Public functions"

#Region "Get DTCs"

    ''' <summary>
    ''' Requests mode $01 PID $01, then logs the decoded status of every ECU that lists PID $01.
    ''' CommResult is tested as a Boolean, so any result with a nonzero value returns False before
    ''' anything is logged. True is returned even when no ECU lists the PID.
    ''' </summary>
    Public Function GetDTCCountMILReadiness() As Boolean
        If Me.GetModePID(1, 1).CommResult Then Return False

        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses
            ' Because myJ1979Response is the field named in a Handles clause, assigning it also
            ' moves the event subscription to this ECU's object, so events raised while it is
            ' current reach this class.
            myJ1979Response = kvPair.Value
            If myJ1979Response.dictSupportedPIDS.ContainsKey(&H1) Then

                WriteToDebug("")
                ' The ECU key bytes are shown as compact hex, e.g. {&H07, &HE8} becomes "07-E8"
                ' and then "07E8".
                WriteToDebug("Getting MIL Status, Stored DTC Count, and Monitors for ECU " & BitConverter.ToString(myJ1979Response.ECU).Replace("-", ""))
                WriteToDebug("")

                WriteToDebug("# of DTC's stored: " & myJ1979Response.NumberofDTCsStored.ToString)
                WriteToDebug("MIL Commanded On: " & myJ1979Response.MILStatusOn)
                WriteToDebug("")
                WriteToDebug("Misfire Monitoring Supported: " & myJ1979Response.MisfireMonitoringSupported)
                WriteToDebug("Fuel System Monitoring Supported: " & myJ1979Response.FuelSystemMonitoringSupported)
                WriteToDebug("Comprehensive Component Monitoring Supported: " & myJ1979Response.ComprehensiveComponentMonitoringSupported)

                ' Compression-ignition ECUs report a different monitor set, so spark and diesel
                ' branches log different flags. Misfire, fuel system and comprehensive component
                ' readiness are logged in both.
                If Not myJ1979Response.CompressionIgnitionMonitoringSupported Then

                    WriteToDebug("Catalyst Monitoring Supported: " & myJ1979Response.CatalystMonitoringSupported)
                    WriteToDebug("Heated Catalyst Monitoring Supported: " & myJ1979Response.HeatedCatalystMonitoringSupported)
                    WriteToDebug("Evaporative System Monitoring Supported: " & myJ1979Response.EvaporativeSystemMonitoringSupported)
                    WriteToDebug("Secondary Air System Monitoring Supported: " & myJ1979Response.SecondaryAirSystemMonitoringSupported)
                    WriteToDebug("Oxygen Sensor Monitoring Supported: " & myJ1979Response.OxygenSensorMonitoringSupported)
                    WriteToDebug("Oxygen Sensor Heater Monitoring Supported: " & myJ1979Response.OxygenSensorHeaterMonitoringSupported)
                    WriteToDebug("EGR and/or VVT Monitoring Supported: " & myJ1979Response.EGRandorVVTSystemMonitoringSupported)
                    WriteToDebug("")
                    WriteToDebug("")
                    WriteToDebug("Misfire Monitoring Ready: " & myJ1979Response.MisfireMonitoringReady)
                    WriteToDebug("Fuel System Monitoring Ready: " & myJ1979Response.FuelSystemMonitoringReady)
                    WriteToDebug("Comprehensive Component Monitoring Ready: " & myJ1979Response.ComprehensiveComponentMonitoringReady)
                    WriteToDebug("Catalyst Monitoring Ready: " & myJ1979Response.CatalystMonitoringReady)
                    WriteToDebug("Heated Catalyst Monitoring Ready: " & myJ1979Response.HeatedCatalystMonitoringReady)
                    WriteToDebug("Evaporative System Monitoring Ready: " & myJ1979Response.EvaporativeSystemMonitoringReady)
                    WriteToDebug("Secondary Air System Monitoring Ready: " & myJ1979Response.SecondaryAirSystemMonitoringReady)
                    WriteToDebug("Oxygen Sensor Monitoring Ready: " & myJ1979Response.OxygenSensorMonitoringReady)
                    WriteToDebug("Oxygen Sensor Heater Monitoring Ready: " & myJ1979Response.OxygenSensorHeaterMonitoringReady)
                    WriteToDebug("EGR and/or VVT Monitoring Ready: " & myJ1979Response.EGRandorVVTSystemMonitoringReady)

                Else

                    WriteToDebug("NMHC Catalyst Monitoring Supported: " & myJ1979Response.DieselNMHCCatalystMonitoringSupported)
                    WriteToDebug("NOx Aftertreatment Monitoring Supported: " & myJ1979Response.DieselNOxAftertreatmentMonitoringSupported)
                    WriteToDebug("Boost Pressure System Monitoring Supported: " & myJ1979Response.DieselBoostPressureSystemMonitoringSupported)
                    WriteToDebug("Exhaust Gas Sensor Monitoring Supported: " & myJ1979Response.DieselExhaustGasSensorMonitoringSupported)
                    WriteToDebug("PM Filter Monitoring Supported: " & myJ1979Response.DieselPMFilterMonitoringSupported)
                    WriteToDebug("EGR and/or VVT Monitoring Supported: " & myJ1979Response.DieselEGRandorVVTSystemMonitoringSupported)
                    WriteToDebug("")
                    WriteToDebug("")
                    WriteToDebug("Misfire Monitoring Ready: " & myJ1979Response.MisfireMonitoringReady)
                    WriteToDebug("Fuel System Monitoring Ready: " & myJ1979Response.FuelSystemMonitoringReady)
                    WriteToDebug("Comprehensive Component Monitoring Ready: " & myJ1979Response.ComprehensiveComponentMonitoringReady)
                    WriteToDebug("NMHC Catalyst Monitoring Ready: " & myJ1979Response.DieselNMHCCatalystMonitoringReady)
                    WriteToDebug("NOx Aftertreatment Monitoring Ready: " & myJ1979Response.DieselNOxAftertreatmentMonitoringReady)
                    WriteToDebug("Boost Pressure System Monitoring Ready: " & myJ1979Response.DieselBoostPressureSystemMonitoringReady)
                    WriteToDebug("Exhaust Gas Sensor Monitoring Ready: " & myJ1979Response.DieselExhaustGasSensorMonitoringReady)
                    WriteToDebug("PM Filter Monitoring Ready: " & myJ1979Response.DieselPMFilterMonitoringReady)
                    WriteToDebug("EGR and/or VVT Monitoring Ready: " & myJ1979Response.DieselEGRandorVVTSystemMonitoringReady)

                End If

            End If

        Next
        Return True

    End Function

    ''' <summary>
    ''' Mode $03 read. VehicleTimeout counts as success here, whereas the pending, permanent and
    ''' clear methods accept NoSupportedModes instead; every other result, NoSupportedModes
    ''' included, gives False.
    ''' </summary>
    Public Function GetDTCs() As Boolean
        WriteToDebug("")
        WriteToDebug("Retrieving DTC's... ")
        WriteToDebug("")

        ' IgnoreNoData is set before the request and nothing here resets it, so it stays True for
        ' later requests on myELMComm.
        myELMComm.IgnoreNoData = True

        Select Case Me.GetModePID(3, 0).CommResult

            Case CommunicationResult.Success
                Return True
            Case CommunicationResult.VehicleTimeout
                Return True

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Mode $07 read. Success and NoSupportedModes return True, any other result False.
    ''' </summary>
    Public Function GetPendingCodes() As Boolean
        WriteToDebug("")
        WriteToDebug("Retrieving Pending DTC's... ")
        WriteToDebug("")

        ' As in GetDTCs, the flag is left True after the call.
        myELMComm.IgnoreNoData = True

        Select Case Me.GetModePID(7, 0).CommResult

            Case CommunicationResult.Success
                Return True

            Case CommunicationResult.NoSupportedModes
                Return True

            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Mode $0A read, with the same result mapping as GetPendingCodes.
    ''' </summary>
    Public Function GetPermanentCodes() As Boolean
        WriteToDebug("")
        WriteToDebug("Retrieving Permanent DTC's... ")
        WriteToDebug("")

        myELMComm.IgnoreNoData = True

        Select Case Me.GetModePID(&HA, 0).CommResult

            Case CommunicationResult.Success
                Return True

            Case CommunicationResult.NoSupportedModes
                Return True

            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Mode $04 request, with the same result mapping as GetPendingCodes, so an ECU set that
    ''' reports NoSupportedModes still yields True.
    ''' </summary>
    Public Function ClearDTCs() As Boolean
        WriteToDebug("")
        WriteToDebug("Clearing DTC's... ")
        WriteToDebug("")

        myELMComm.IgnoreNoData = True

        Select Case Me.GetModePID(4, 0).CommResult

            Case CommunicationResult.Success
                Return True

            Case CommunicationResult.NoSupportedModes
                Return True

            Case Else
                Return False

        End Select
    End Function

#End Region

#Region "Get Freeze Frame Data"

    ''' <summary>
    ''' Reads freeze frame $00 in two phases: range-support PIDs first, then each supported data
    ''' PID. After each data PID it re-reads mode $01 PID $01 and stops with False if the MIL has
    ''' come on. It returns True only when every eligible PID was requested without the MIL
    ''' lighting.
    ''' </summary>
    Public Function GetFreezeFrameData() As Boolean

        WriteToDebug("")
        WriteToDebug("Checking Supported Request Freeze Frame Data for Mandatory Frame $00...")
        WriteToDebug("")
        ' PID $00 reports which of PIDs $01-$20 each ECU supports; a nonzero CommResult aborts the
        ' whole method.
        If Me.GetModePID(2, 0).CommResult Then Return False

        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&H20) Then

                ' Each range PID is only requested when the previous range reported it, e.g. an
                ' ECU listing $20 and $40 but not $60 gets requests for $20 and $40 only. A
                ' nonzero result on any range request leaves the ECU loop, and the method moves on
                ' to the data phase with whatever support was already learned.
                If Me.GetModePID(2, &H20).CommResult Then Exit For

                If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&H40) Then

                    If Me.GetModePID(2, &H40).CommResult Then Exit For

                    If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&H60) Then

                        If Me.GetModePID(2, &H60).CommResult Then Exit For

                        If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&H80) Then

                            If Me.GetModePID(2, &H80).CommResult Then Exit For

                            If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&HA0) Then

                                If Me.GetModePID(2, &HA0).CommResult Then Exit For

                                If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&HC0) Then

                                    If Me.GetModePID(2, &HC0).CommResult Then Exit For

                                    If myJ1979Response.dictSupportedFFPIDS.ContainsKey(&HE0) Then

                                        If Me.GetModePID(2, &HE0).CommResult Then Exit For

                                    End If

                                End If

                            End If

                        End If
                    End If

                End If
            End If
        Next

        WriteToDebug("")
        WriteToDebug("Retrieving All Supported Mandatory Freeze Frame Data for Frame $00...")
        WriteToDebug("")

        myELMComm.IgnoreNoData = True

        ' Holds PIDs already read successfully, so an ECU listing a PID that another ECU already
        ' returned is not asked again.
        Dim lstSIDPIDs As New List(Of Byte)
        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            For Each kvPair2 As KeyValuePair(Of Byte, clsJ1979.clsPID) In myJ1979Response.dictSupportedFFPIDS

                ' Range-support PIDs were handled in the first phase and are excluded here. The
                ' list check skips PIDs already read.
                If kvPair2.Key <> 0 _
                  And kvPair2.Key <> &H20 _
                  And kvPair2.Key <> &H40 _
                  And kvPair2.Key <> &H60 _
                  And kvPair2.Key <> &H80 _
                  And kvPair2.Key <> &HA0 _
                  And kvPair2.Key <> &HC0 _
                  And kvPair2.Key <> &HE0 _
                  And Not lstSIDPIDs.Contains(kvPair2.Key) Then

                    ' Only successful requests are recorded, so a PID that failed for one ECU is
                    ' tried again when a later ECU lists it.
                    If Me.GetModePID(2, kvPair2.Key).CommResult = CommunicationResult.Success Then
                        lstSIDPIDs.Add(kvPair2.Key)
                    End If
                    ' The MIL is re-read after every freeze-frame request. A nonzero result ends
                    ' the method with False and leaves the remaining PIDs unrequested.
                    If Me.GetModePID(1, 1).CommResult Then Return False

                    ' The flag is read from the object currently held in myJ1979Response, which is
                    ' the ECU being walked.
                    If myJ1979Response.MILStatusOn Then
                        WriteToDebug("")
                        WriteToDebug("Mil turned on. Last PID = " & kvPair2.Key.ToString("X"))
                        WriteToDebug("")
                        Return False
                    End If

                End If

            Next

        Next

        ' Reached only when the MIL stayed off for every PID requested.
        Return True
    End Function

#End Region

#Region "Get Info Types"

    ''' <summary>
    ''' Walks mode $09 like GetFreezeFrameData walks mode $02, but without a MIL check. A nonzero
    ''' result on the first request is the only path to False.
    ''' </summary>
    Public Function GetInfoTypes() As Boolean

        WriteToDebug("")
        WriteToDebug("Checking Supported Request Vehicle Information Types...")
        WriteToDebug("")
        ' Info type $00 reports which of types $01-$20 each ECU supports.
        If Me.GetModePID(9, 0).CommResult Then Return False

        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            ' Same chained range probing as the freeze-frame walk: each range is requested only if
            ' the previous one reported it, and a nonzero result leaves the ECU loop.
            If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H20) Then

                If Me.GetModePID(9, &H20).CommResult Then Exit For

                If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H40) Then

                    If Me.GetModePID(9, &H40).CommResult Then Exit For

                    If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H60) Then

                        If Me.GetModePID(9, &H60).CommResult Then Exit For

                        If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H80) Then

                            If Me.GetModePID(9, &H80).CommResult Then Exit For

                            If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HA0) Then

                                If Me.GetModePID(9, &HA0).CommResult Then Exit For

                                If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HC0) Then

                                    If Me.GetModePID(9, &HC0).CommResult Then Exit For

                                    If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HE0) Then

                                        If Me.GetModePID(9, &HE0).CommResult Then Exit For

                                    End If

                                End If

                            End If

                        End If
                    End If

                End If
            End If
        Next

        WriteToDebug("")
        WriteToDebug("Retrieving All Supported Vehicle Information Types...")
        WriteToDebug("")

        myELMComm.IgnoreNoData = True

        ' Records info types already answered successfully, so other ECUs listing them are
        ' skipped. Failed types are retried for the next ECU that lists them.
        Dim lstInfoTypes As New List(Of Byte)
        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            For Each kvPair2 As KeyValuePair(Of Byte, clsJ1979.clsInfoType) In myJ1979Response.dictSupportedInfoTypes

                ' Range-support info types were requested in the first phase and are excluded.
                If kvPair2.Key <> 0 _
                  And kvPair2.Key <> &H20 _
                  And kvPair2.Key <> &H40 _
                  And kvPair2.Key <> &H60 _
                  And kvPair2.Key <> &H80 _
                  And kvPair2.Key <> &HA0 _
                  And kvPair2.Key <> &HC0 _
                  And kvPair2.Key <> &HE0 _
                  And Not lstInfoTypes.Contains(kvPair2.Key) Then

                    ' Set before each request so the InfoTypeMessageCountResponse handler returns
                    ' at once while info types are walked. The early Return False above never sets
                    ' it, and an exception from a request skips the reset at the end.
                    DisableAutoQueryInfotypeSupportedandCount = True

                    'Request each infotype, if responded then remember it
                    If Me.GetModePID(9, kvPair2.Key).CommResult = CommunicationResult.Success Then lstInfoTypes.Add(kvPair2.Key)

                End If

            Next

        Next


        DisableAutoQueryInfotypeSupportedandCount = False
        Return True
    End Function

    ''' <summary>
    ''' Runs the same two-phase mode $09 walk as GetInfoTypes, with the same flag handling and the
    ''' same return values.
    ''' </summary>
    Public Function GetInfoTypesTest() As Boolean

        WriteToDebug("")
        WriteToDebug("Checking Supported Request Vehicle Information Types...")
        WriteToDebug("")
        ' A nonzero result here returns False before the flag is ever set.
        If Me.GetModePID(9, 0).CommResult Then Return False

        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H20) Then

                If Me.GetModePID(9, &H20).CommResult Then Exit For

                If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H40) Then

                    If Me.GetModePID(9, &H40).CommResult Then Exit For

                    If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H60) Then

                        If Me.GetModePID(9, &H60).CommResult Then Exit For

                        If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&H80) Then

                            If Me.GetModePID(9, &H80).CommResult Then Exit For

                            If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HA0) Then

                                If Me.GetModePID(9, &HA0).CommResult Then Exit For

                                If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HC0) Then

                                    If Me.GetModePID(9, &HC0).CommResult Then Exit For

                                    If myJ1979Response.dictSupportedInfoTypes.ContainsKey(&HE0) Then

                                        If Me.GetModePID(9, &HE0).CommResult Then Exit For

                                    End If

                                End If

                            End If

                        End If
                    End If

                End If
            End If
        Next

        WriteToDebug("")
        WriteToDebug("Retrieving All Supported Vehicle Information Types...")
        WriteToDebug("")

        myELMComm.IgnoreNoData = True

        Dim lstInfoTypes As New List(Of Byte)
        For Each kvPair As KeyValuePair(Of Byte(), clsJ1979) In dictJ1979Responses

            myJ1979Response = kvPair.Value

            For Each kvPair2 As KeyValuePair(Of Byte, clsJ1979.clsInfoType) In myJ1979Response.dictSupportedInfoTypes

                If kvPair2.Key <> 0 _
                  And kvPair2.Key <> &H20 _
                  And kvPair2.Key <> &H40 _
                  And kvPair2.Key <> &H60 _
                  And kvPair2.Key <> &H80 _
                  And kvPair2.Key <> &HA0 _
                  And kvPair2.Key <> &HC0 _
                  And kvPair2.Key <> &HE0 _
                  And Not lstInfoTypes.Contains(kvPair2.Key) Then

                    ' Set before each request, so the count handler returns at once throughout the
                    ' walk.
                    DisableAutoQueryInfotypeSupportedandCount = True

                    'Request each infotype, if responded then remember it
                    If Me.GetModePID(9, kvPair2.Key).CommResult = CommunicationResult.Success Then
                        lstInfoTypes.Add(kvPair2.Key)
                    End If
                End If

            Next

        Next

        ' Only reached on normal completion; the early Return False and any exception leave the
        ' flag as it was.
        DisableAutoQueryInfotypeSupportedandCount = False
        Return True
    End Function


    ''' <summary>
    ''' Runs for events raised by whichever clsJ1979 the myJ1979Response field holds at the time,
    ''' since the Handles clause follows reassignment of that field.
    ''' </summary>
    Private Sub myJ1979Response_InfoTypeMessageCountResponse(ECU As Byte(), InfoType As Byte, Count As UShort, Description As String) Handles myJ1979Response.InfoTypeMessageCountResponse
        If DisableAutoQueryInfotypeSupportedandCount Then Exit Sub


    End Sub

#End Region

    ''' <summary>
    ''' Declared without an As clause, so the property's type is Object and callers receive the
    ''' boxed value of myELMComm.WEPBoard.
    ''' </summary>
    Public ReadOnly Property IsWEPBoard
        Get
            Return myELMComm.WEPBoard
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Delegate signatures for error, protocol close, self-test progress, connection status, device
    ''' mode and vehicle connection callbacks, carrying clsELMComm enum values where a status or
    ''' mode is passed.
    ''' </summary>
    Private Delegate Sub HandleErrorsDelegate(ErrorCode As clsELMComm.enumErrorCodes, strDescription As String)
    Private Delegate Sub ProtocolCloseResponseDelegate(strResponse As String)
    Public Delegate Sub SelfTestProgressEventHandler(dblPercent As Double, strProgress As String)
    Private Delegate Sub UpdateConnStatusDelegate(Status As clsELMComm.enumConnectionStatus)
    Private Delegate Sub UpdateDeviceModeDelegate(Mode As clsELMComm.enumModes)
    Private Delegate Sub VehicleConnectedDelegate()

End Class


''' <summary>
''' Compares byte arrays by content rather than by reference, so two separate arrays holding the
''' same bytes match as one key.
''' </summary>
Class BAEqualityComparer
    Implements IEqualityComparer(Of Byte())

    ''' <summary>
    ''' Both Nothing gives True, exactly one Nothing gives False; otherwise arrays match only with
    ''' equal length and equal bytes in the same order.
    ''' </summary>
    Public Function Equals(ByVal left As Byte(), ByVal right As Byte()) As Boolean Implements IEqualityComparer(Of Byte()).Equals
        If left Is Nothing Or right Is Nothing Then
            Return left Is right
        End If
        Return left.SequenceEqual(right)
    End Function

    ''' <summary>
    ''' Nothing is rejected with ArgumentNullException.
    ''' </summary>
    Public Function GetHashCode(ByVal key As Byte()) As Integer Implements IEqualityComparer(Of Byte()).GetHashCode
        If key Is Nothing Then
            Throw New System.ArgumentNullException()
        End If
        ' The hash is the plain sum of the bytes, so it ignores order: {&H07, &HE8} and {&HE8,
        ' &H07} both hash to 239, and Equals still tells them apart. The sum would exceed Integer
        ' only for arrays longer than about 8.4 million bytes.
        Dim sum As Integer = 0
        For Each cur As Byte In key
            sum += CInt(cur)
        Next
        Return sum
    End Function
End Class
