' clsJ1979 fed as WEPIDAD.J1979Events's myDecoderFactory_MessageDecoded feeds it: the decoded data bytes
' (service byte first) in res_service_specific_data_byte sized to the reply, ECU and IsCAN set.
Public Class J1979Tests

    ' DADDataPath loads the lookup tables (DADData.csv, J2012PCodes.csv) as WEPIDAD.J1979Events does before decoding.
    Private Shared Function NewJ1979(bIsCAN As Boolean, strReply As String) As clsJ1979
        Dim j As New clsJ1979 With {.IsCAN = bIsCAN, .ECU = {&H7, &HE8}, .DADDataPath = ""}
        j.res_service_specific_data_byte = strReply.Split(" "c).Select(Function(s) Convert.ToByte(s, 16)).ToArray()
        j.DataByteCount = CShort(j.res_service_specific_data_byte.Length)
        Return j
    End Function

    Private Shared Function DTCs(j As clsJ1979) As List(Of String)
        Dim codes As New List(Of String)
        AddHandler j.EmissionsRelatedDTCResponse, Sub(ecu As Byte(), strDTC As String) codes.Add(strDTC)
        Assert.True(j.DecodeJ1979Data())
        Return codes
    End Function

    ' PID 01: A = 83 (MIL on, 3 DTCs); B = 27 (misfire, fuel, components supported; fuel not
    ' complete; bit 3 clear = spark ignition); C = 65 (catalyst, evap, O2 sensor, O2 heater
    ' supported); D = 21 (catalyst and O2 sensor not complete).
    <Fact>
    Public Sub Mode01Pid01SparkIgnition()
        Dim j = NewJ1979(False, "41 01 83 27 65 21")
        Assert.True(j.DecodeJ1979Data())
        Assert.True(j.MILStatusOn)
        Assert.Equal(3, j.NumberofDTCsStored)
        Assert.False(j.CompressionIgnitionMonitoringSupported)
        Assert.True(j.MisfireMonitoringSupported And j.MisfireMonitoringReady)
        Assert.True(j.FuelSystemMonitoringSupported)
        Assert.False(j.FuelSystemMonitoringReady)
        Assert.True(j.CatalystMonitoringSupported)
        Assert.False(j.CatalystMonitoringReady)
        Assert.True(j.EvaporativeSystemMonitoringSupported And j.EvaporativeSystemMonitoringReady)
        Assert.True(j.OxygenSensorMonitoringSupported)
        Assert.False(j.OxygenSensorMonitoringReady)
        Assert.False(j.HeatedCatalystMonitoringSupported)
        Assert.False(j.EGRandorVVTSystemMonitoringSupported)
    End Sub

    ' B bit 3 set: bytes C and D are read with the compression ignition layout. A = 00: MIL off,
    ' no DTCs; C = 41 (NMHC catalyst, PM filter supported); D = 40 (PM filter not complete).
    <Fact>
    Public Sub Mode01Pid01CompressionIgnitionOnCAN()
        Dim j = NewJ1979(True, "41 01 00 0F 41 40")
        Assert.True(j.DecodeJ1979Data())
        Assert.False(j.MILStatusOn)
        Assert.Equal(0, j.NumberofDTCsStored)
        Assert.True(j.CompressionIgnitionMonitoringSupported)
        Assert.True(j.DieselNMHCCatalystMonitoringSupported And j.DieselNMHCCatalystMonitoringReady)
        Assert.True(j.DieselPMFilterMonitoringSupported)
        Assert.False(j.DieselPMFilterMonitoringReady)
        Assert.False(j.CatalystMonitoringSupported)
    End Sub

    ' Non-CAN mode 03: three code pairs after 43; the top two bits give the letter, 00 00 is padding.
    <Fact>
    Public Sub Mode03NonCANGivesDTCTexts()
        Dim j = NewJ1979(False, "43 03 01 41 23 00 00")
        Assert.Equal({"P0301", "C0123"}, DTCs(j))
        Assert.Equal("Cylinder 1 Misfire Detected", Trim(j.dictDTC("P0301")))
        Assert.Equal("Unknown", j.dictDTC("C0123"))
    End Sub

    ' CAN mode 03: 43, the count byte, then the pairs to the end.
    <Fact>
    Public Sub Mode03CANGivesDTCTexts()
        Dim j = NewJ1979(True, "43 02 81 23 C1 00")
        Assert.Equal({"B0123", "U0100"}, DTCs(j))
    End Sub

    ' 7F 01 12: mode 01 refused with "subFunctionNotSupported", reported as NotSupported.
    <Fact>
    Public Sub NegativeResponseRaisesNotSupported()
        Dim j = NewJ1979(False, "7F 01 12")
        Dim errors As New List(Of clsJ1979.enumProtocolErrors)
        AddHandler j.ProtocolError, Sub(e As clsJ1979.enumProtocolErrors, s As String) errors.Add(e)
        Assert.True(j.DecodeJ1979Data())
        Assert.Equal(clsJ1979.enumProtocolErrors.NotSupported, Assert.Single(errors))
    End Sub

    ' Mode 09 info type 06 (CVN): each byte gives two hex digits. Non-CAN: the message count frame
    ' (info type 05) first, then one frame of four bytes; CAN: the count byte, then the bytes.
    <Fact>
    Public Sub CVNKeepsLeadingZeros()
        Dim cvns As New List(Of String)
        Dim j = NewJ1979(False, "49 05 01")
        AddHandler j.InfoTypeResponse, Sub(ecu As Byte(), it As Byte, d As String, v As String) If it = 6 Then cvns.Add(v)
        Assert.True(j.DecodeJ1979Data())
        j.res_service_specific_data_byte = {&H49, &H6, &H1, &HF, &H1E, &H2D, &H3C}
        j.DataByteCount = 7
        Assert.True(j.DecodeJ1979Data())
        Dim c = NewJ1979(True, "49 06 01 01 02 03 04")
        c.dictSupportedInfoTypes(6) = New clsJ1979.clsInfoType
        AddHandler c.InfoTypeResponse, Sub(ecu As Byte(), it As Byte, d As String, v As String) cvns.Add(v)
        Assert.True(c.DecodeJ1979Data())
        Assert.Equal({"0F1E2D3C ", "01020304"}, cvns)
    End Sub
End Class
