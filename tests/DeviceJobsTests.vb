Imports QUAVARIX
Imports SGS.Testcom

' The library's device jobs, called through WEPIDAD as a host calls them, on the DAD stand-in
' (stubs/Device). stubs/device-start.sh must be running: it serves DAD_PORT (default
' /dev/ttyUSB-DAD) from DAD_VEHICLE_FILE (default /tmp/dad-standin/vehicle.txt, a copy of
' stubs/Device/vehicle.txt: ECUs 7E8 and 7E9 on CAN 11 bit 500 kbaud). Tests that need another
' vehicle write it to that file, which the stand-in reads again, and put the copy back.
<Collection("DAD stand-in")>
Public Class DeviceJobsTests
    Implements IDisposable

    Private Shared ReadOnly Engine As Byte() = {&H7, &HE8}
    Private Shared ReadOnly Transmission As Byte() = {&H7, &HE9}

    Friend Shared ReadOnly strPort As String = Setting("DAD_PORT", "/dev/ttyUSB-DAD")
    Friend Shared ReadOnly strVehicleFile As String = Setting("DAD_VEHICLE_FILE", "/tmp/dad-standin/vehicle.txt")
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "DeviceJobsTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dad As WEPIDAD
    Private bOpened As Boolean

    Public Sub New()
        Directory.CreateDirectory(strDir)
        dad = New WEPIDAD(Path.Combine(strDir, "quavarix.ini"), strDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If bOpened Then dad.Close()
        Directory.Delete(strDir, True)
    End Sub

    Friend Shared Function Setting(strName As String, strDefault As String) As String
        Dim strValue As String = Environment.GetEnvironmentVariable(strName)
        Return If(String.IsNullOrEmpty(strValue), strDefault, strValue)
    End Function

    ''' <summary>
    ''' A value of the adapter as the vehicle file gives it, e.g. "serial".
    ''' </summary>
    Friend Shared Function VehicleValue(strKey As String) As String
        Return File.ReadAllLines(strVehicleFile).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).
            First(Function(w) w.Length > 1 AndAlso w(0) = strKey)(1)
    End Function

    ''' <summary>
    ''' Runs a test on another vehicle, then puts the stand-in's vehicle back.
    ''' </summary>
    Friend Shared Sub OnVehicle(strText As String, test As Action)
        Dim strOriginal As String = File.ReadAllText(strVehicleFile)
        File.WriteAllText(strVehicleFile, strText)
        Try
            test()
        Finally
            File.WriteAllText(strVehicleFile, strOriginal)
        End Try
    End Sub

    Private Sub Open()
        dad.Port = strPort
        Assert.Equal(CommunicationResult.Success, dad.Open())
        bOpened = True
    End Sub

    Private Sub Connect()
        Open()
        Assert.Equal(CommunicationResult.Success, dad.Initialize(New List(Of String) From {"ICAN11BT500"}, ""))
    End Sub

    Private Function Ecu(address As Byte()) As clsJ1979
        Return dad.dictJ1979Responses(address)
    End Function

    <Fact>
    Public Sub OpenResetClose()
        Open()
        Dim reset As IDADResponse(Of Boolean) = dad.Reset()
        Assert.Equal(CommunicationResult.Success, reset.CommResult)
        Assert.True(reset.Data)
        dad.Close()
        bOpened = False
        ' A closed port takes no command.
        Assert.NotEqual(CommunicationResult.Success, dad.GetVoltage().CommResult)
    End Sub

    <Fact>
    Public Sub OpenWithoutPortFindsTheDADThroughWMI()
        Assert.Equal(CommunicationResult.Success, dad.Open())
        bOpened = True
        Assert.Equal(VehicleValue("serial"), dad.GetSerialNumber().Data)
    End Sub

    <Fact>
    Public Sub OpenOnAPortThatDoesNotExistGivesThePortError()
        dad.Port = "/dev/ttyUSB-none"
        Assert.Equal(CommunicationResult.Generic_Port_Error, dad.Open())
    End Sub

    <Fact>
    Public Sub FirmwareVersionSerialNumberAndVoltage()
        Open()
        Dim firmware As IDADResponse(Of String) = dad.GetFirmwareVersion()
        Assert.Equal(CommunicationResult.Success, firmware.CommResult)
        Assert.Equal(VehicleValue("firmware"), firmware.Data)
        Dim serial As IDADResponse(Of String) = dad.GetSerialNumber()
        Assert.Equal(CommunicationResult.Success, serial.CommResult)
        Assert.StartsWith("WP", serial.Data)
        Assert.Equal(VehicleValue("serial"), serial.Data)
        Dim voltage As IDADResponse(Of Decimal) = dad.GetVoltage()
        Assert.Equal(CommunicationResult.Success, voltage.CommResult)
        Assert.Equal(Decimal.Parse(VehicleValue("voltage"), Globalization.CultureInfo.InvariantCulture), voltage.Data)
    End Sub

    ' With no order given the default list is tried; the CAN 11 bit 500 kbaud vehicle answers on
    ' ICAN11BT500, after the J1850 entries failed.
    <Fact>
    Public Sub InitializeWithTheDefaultOrder()
        Open()
        Assert.Equal(CommunicationResult.Success, dad.Initialize(Nothing, ""))
        Assert.Equal("ICAN11bt500", dad.OBDProtocol)
        Assert.True(dad.dictJ1979Responses.ContainsKey(Engine))
        Assert.True(dad.dictJ1979Responses.ContainsKey(Transmission))
    End Sub

    ' "ICAN11BT" stands for the 500 and the 250 kbaud bus, in the caller's list; the J1850 entry
    ' before them does not connect to this vehicle.
    <Fact>
    Public Sub InitializeWithAGivenOrder()
        Open()
        Dim order As New List(Of String) From {"JVPW1850", "ICAN11BT"}
        Assert.Equal(CommunicationResult.Success, dad.Initialize(order, ""))
        Assert.Equal({"JVPW1850", "ICAN11BT500", "ICAN11BT250"}, order)
        Assert.Equal("ICAN11bt500", dad.OBDProtocol)
    End Sub

    <Fact>
    Public Sub InitializeWithNoECUAnsweringFails()
        Dim strVehicle As String = File.ReadAllText(strVehicleFile)
        OnVehicle(strVehicle.Substring(0, strVehicle.IndexOf(vbLf & "ecu ")),
            Sub()
                Open()
                Assert.Equal(CommunicationResult.VehicleNotConnected, dad.Initialize(New List(Of String) From {"ICAN11BT500"}, ""))
            End Sub)
    End Sub

    <Fact>
    Public Sub GetModePIDFromAllECUsAndFromTheListedOnes()
        Connect()
        Dim all As IModePIDResponse = dad.GetModePID(1, &HD)
        Assert.Equal(CommunicationResult.Success, all.CommResult)
        Assert.Equal(2, all.Data.Length)
        Dim listed As IModePIDResponse = dad.GetModePID(1, &HC, New List(Of Byte()) From {Engine})
        Assert.Equal(CommunicationResult.Success, listed.CommResult)
        Dim rpm As IECUData = Assert.Single(listed.Data)
        Assert.Equal(Engine, rpm.Address)
        Assert.Equal(1, rpm.Mode)
        Assert.Equal(&HC, rpm.PID)
        Assert.Equal(New Byte() {&H1A, &HF8}, rpm.Data)
    End Sub

    ' A PID no ECU supports gets NO DATA, retried until MaxWaitTime has passed.
    <Fact>
    Public Sub GetModePIDOfAnUnsupportedPIDTimesOut()
        Connect()
        dad.MaxWaitTime = 300
        Assert.Equal(CommunicationResult.VehicleTimeout, dad.GetModePID(1, &HA).CommResult)
    End Sub

    ' A service the ECUs refuse (7F 06 11) is no success; the refusals name the request.
    <Fact>
    Public Sub GetModePIDOfARefusedServiceIsNoSuccess()
        Connect()
        dad.MaxWaitTime = 300
        Dim refused As IModePIDResponse = dad.GetModePID(6, 0)
        Assert.NotEqual(CommunicationResult.Success, refused.CommResult)
        Assert.All(refused.Data, Sub(d) Assert.Equal(New Byte() {&H7F, &H6, &H11}, d.Data))
    End Sub

    <Fact>
    Public Sub GetMultiplePIDs()
        Connect()
        Dim response As IModePIDResponse = dad.GetMultiplePIDs(1, New List(Of Byte) From {&HC, &HD})
        Assert.Equal(CommunicationResult.Success, response.CommResult)
        Assert.Contains(response.Data, Function(d) d.Address.SequenceEqual(Engine) AndAlso d.PID = &HC)
        Assert.Contains(response.Data, Function(d) d.Address.SequenceEqual(Transmission) AndAlso d.PID = &HD)
    End Sub

    ' The engine's PIDs 21 to 42 are found by following the support ranges 20 and 40. The
    ' transmission answers range 20 too, after the engine: the engine's own range 20 still decides
    ' that its range 40 is read.
    <Fact>
    Public Sub GetPIDS()
        OnVehicle(File.ReadAllText(strVehicleFile).Replace("pid 0D     00" & vbLf & "pending", "pid 0D     00" & vbLf & "pid 21     00 05" & vbLf & "pending"),
            Sub()
                Connect()
                Assert.True(dad.GetPIDS())
                Assert.True(Ecu(Engine).dictSupportedPIDS.ContainsKey(&H42))
                Assert.True(Ecu(Transmission).dictSupportedPIDS.ContainsKey(&H21))
                Assert.False(Ecu(Transmission).dictSupportedPIDS.ContainsKey(&HC))
            End Sub)
    End Sub

    <Fact>
    Public Sub GetDTCCountMILReadiness()
        Connect()
        Assert.True(dad.GetDTCCountMILReadiness())
        Assert.True(Ecu(Engine).MILStatusOn)
        Assert.Equal(2, Ecu(Engine).NumberofDTCsStored)
        Assert.True(Ecu(Engine).CatalystMonitoringSupported)
        Assert.False(Ecu(Transmission).MILStatusOn)
    End Sub

    <Fact>
    Public Sub GetDTCs()
        Connect()
        Assert.True(dad.GetDTCs())
        Assert.Equal({"P0133", "P0300"}, Ecu(Engine).dictDTC.Keys.OrderBy(Function(k) k))
        Assert.Empty(Ecu(Transmission).dictDTC)
    End Sub

    <Fact>
    Public Sub GetPendingCodes()
        Connect()
        Assert.True(dad.GetPendingCodes())
        Assert.Equal({"P0171"}, Ecu(Engine).dictPendingDTC.Keys)
        Assert.Equal({"P0705"}, Ecu(Transmission).dictPendingDTC.Keys)
    End Sub

    <Fact>
    Public Sub GetPermanentCodes()
        Connect()
        Assert.True(dad.GetPermanentCodes())
        Assert.Equal({"P0133"}, Ecu(Engine).dictPermanentDTC.Keys)
    End Sub

    ' Service 02 is one of the modes a host must allow first.
    <Fact>
    Public Sub GetFreezeFrameData()
        Connect()
        Assert.False(dad.GetFreezeFrameData())
        dad.AllowNonBARModes = True
        Assert.True(dad.GetFreezeFrameData())
        Assert.Equal(New Byte() {2, 4, 5, &HC, &HD}, Ecu(Engine).dictSupportedFFPIDS.Keys.ToArray())
        Dim dtc As IECUData = dad.GetModePID(2, 2).Data.Single(Function(d) d.Address.SequenceEqual(Engine))
        Assert.Equal(New Byte() {0, &H1, &H33}, dtc.Data)
    End Sub

    ' What the tray's TestResults read: VIN (info type 02), CALID (04) and CVN (06) per ECU.
    <Fact>
    Public Sub GetInfoTypes()
        Connect()
        Assert.True(dad.GetInfoTypes())
        Assert.Equal(VehicleValue("vin"), Ecu(Engine).dictSupportedInfoTypes(2).Value)
        Assert.Equal("ENG0042CAL01", Ecu(Engine).dictSupportedInfoTypes(4).Value.TrimEnd())
        Assert.Equal("1A2B3C4D", Ecu(Engine).dictSupportedInfoTypes(6).Value)
        Assert.False(Ecu(Transmission).dictSupportedInfoTypes.ContainsKey(2))
        Assert.Equal("5E6F7081", Ecu(Transmission).dictSupportedInfoTypes(6).Value)
    End Sub

    ' Stored codes and the MIL are gone in the next session; this runs on its own copy of the
    ' vehicle so the others keep their codes.
    <Fact>
    Public Sub ClearDTCs()
        OnVehicle(File.ReadAllText(strVehicleFile) & vbLf & "# cleared by DeviceJobsTests.ClearDTCs" & vbLf,
            Sub()
                Connect()
                Assert.True(dad.ClearDTCs())
                Assert.Equal(CommunicationResult.Success, dad.Initialize(New List(Of String) From {"ICAN11BT500"}, ""))
                Assert.True(dad.GetDTCs())
                Assert.Empty(Ecu(Engine).dictDTC)
                Assert.True(dad.GetDTCCountMILReadiness())
                Assert.False(Ecu(Engine).MILStatusOn)
            End Sub)
    End Sub

    <Fact>
    Public Sub VendorLogSerialDataLogAndClearLogs()
        Connect()
        dad.GetModePID(1, &HC)
        Assert.Contains(",TX,ICAN11bt500,010C", dad.SerialDataLog)
        Assert.Contains(",RX,ICAN11bt500,7E8 04 41 0C 1A F8", dad.SerialDataLog)
        Assert.Contains("Get Mode PID :", dad.VendorLog)
        dad.ClearLogs()
        Assert.Equal("", dad.SerialDataLog)
        Assert.DoesNotContain("Get Mode PID :", dad.VendorLog)
    End Sub

End Class
