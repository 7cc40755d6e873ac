' Stand-in for the vehicle behind the DAD (see Program.vb), read from a vehicle file (format in
' vehicle.txt): the adapter's own identity and the vehicle's voltage, the OBD protocol of its bus
' and its ECUs. Each ECU works out its SAE J1979 responses from what the file gives it.

Public Class Vehicle

    Public Firmware As String = ""
    Public Serial As String = ""
    Public Voltage As Decimal
    Public Protocol As Integer
    ' The protocol the self-test module fails (selftest-fail), 0 for none.
    Public SelfTestFail As Integer
    Public Ecus As New List(Of Ecu)
    Private strText As String

    ''' <summary>
    ''' Reads the file again only when its text changed since it gave current, so what the ECUs
    ''' were told (mode 04 clearing codes) lasts until the file is changed.
    ''' </summary>
    Public Shared Function Load(ByVal path As String, ByVal current As Vehicle) As Vehicle
        Dim text As String = File.ReadAllText(path)
        If current IsNot Nothing AndAlso current.strText = text Then Return current
        Dim result As New Vehicle With {.strText = text}
        Dim myEcu As Ecu = Nothing
        For Each strRawLine As String In text.Split({vbLf}, StringSplitOptions.None)
            Dim strLine As String = strRawLine
            If strLine.Contains("#") Then strLine = strLine.Substring(0, strLine.IndexOf("#"c))
            Dim words As String() = strLine.Split({" "c, vbTab, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            Dim args As String() = words.Skip(1).ToArray()
            Select Case words(0).ToLowerInvariant()
                Case "firmware" : result.Firmware = args(0)
                Case "serial" : result.Serial = args(0)
                Case "voltage" : result.Voltage = Decimal.Parse(args(0), Globalization.CultureInfo.InvariantCulture)
                Case "protocol" : result.Protocol = CInt(args(0))
                Case "selftest-fail" : result.SelfTestFail = CInt(args(0))
                Case "ecu"
                    myEcu = New Ecu With {.Address = args(0).ToUpperInvariant()}
                    result.Ecus.Add(myEcu)
                Case "mil" : myEcu.Mil = (args(0).ToLowerInvariant() = "on")
                Case "readiness" : myEcu.Readiness = HexBytes(args)
                Case "pid" : myEcu.Pids(Convert.ToByte(args(0), 16)) = HexBytes(args.Skip(1))
                Case "stored" : myEcu.Stored.AddRange(args)
                Case "pending" : myEcu.Pending.AddRange(args)
                Case "permanent" : myEcu.Permanent.AddRange(args)
                Case "freeze" : myEcu.FreezeDtc = args(0)
                Case "ffpid" : myEcu.FreezePids(Convert.ToByte(args(0), 16)) = HexBytes(args.Skip(1))
                Case "vin" : myEcu.Vin = args(0)
                Case "calid" : myEcu.CalIds.AddRange(args)
                Case "cvn" : myEcu.Cvns.Add(HexBytes(args))
                Case Else : Throw New InvalidDataException("vehicle file: unknown key " & words(0))
            End Select
        Next
        Return result
    End Function

    Private Shared Function HexBytes(ByVal words As IEnumerable(Of String)) As Byte()
        Return words.Select(Function(w) Convert.ToByte(w, 16)).ToArray()
    End Function

End Class

''' <summary>
''' One ECU: answers services 01, 02, 03, 04, 07, 09 and 0A from its data; any other service gets
''' the negative response "service not supported" (7F sid 11). A PID or info type it does not
''' support gets no answer, as ECUs do on a functional request. SAE J1979 lays the responses out
''' one way on CAN and another on the other buses, whose messages hold at most 7 data bytes.
''' </summary>
Public Class Ecu

    Public Address As String
    Public Mil As Boolean
    ' PID 01 bytes B, C and D: monitors supported (low bits) and not complete (high bits of B, D).
    Public Readiness As Byte() = {0, 0, 0}
    Public Pids As New SortedDictionary(Of Byte, Byte())
    Public Stored As New List(Of String)
    Public Pending As New List(Of String)
    Public Permanent As New List(Of String)
    Public FreezeDtc As String
    Public FreezePids As New SortedDictionary(Of Byte, Byte())
    Public Vin As String
    Public CalIds As New List(Of String)
    Public Cvns As New List(Of Byte())

    ''' <summary>
    ''' The messages the ECU answers a request with, Nothing when it stays silent.
    ''' </summary>
    Public Function Answer(ByVal request As Byte(), ByVal bCan As Boolean) As List(Of Byte())
        Select Case request(0)
            Case &H1 : Return One(CurrentData(request, bCan))
            Case &H2 : Return One(FreezeFrame(request))
            Case &H3 : Return DtcResponse(&H43, Stored, bCan)
            Case &H4
                Clear()
                Return One({&H44})
            Case &H7 : Return DtcResponse(&H47, Pending, bCan)
            Case &H9 : Return VehicleInformation(request, bCan)
            Case &HA : Return DtcResponse(&H4A, Permanent, bCan)
            Case Else : Return One({&H7F, request(0), &H11})
        End Select
    End Function

    Private Shared Function One(ByVal message As Byte()) As List(Of Byte())
        Return If(message Is Nothing, Nothing, New List(Of Byte()) From {message})
    End Function

    ''' <summary>
    ''' Service 01, up to six PIDs in one request on CAN, one on the other buses (a longer request
    ''' gets no answer there); the answer holds those supported, in order.
    ''' </summary>
    Private Function CurrentData(ByVal request As Byte(), ByVal bCan As Boolean) As Byte()
        If request.Length < 2 Then Return {&H7F, &H1, &H13}
        If Not bCan AndAlso request.Length > 2 Then Return Nothing
        Dim response As New List(Of Byte) From {&H41}
        For Each pid As Byte In request.Skip(1).Take(6)
            Dim data As Byte() = Pid01(pid)
            If data Is Nothing Then Continue For
            response.Add(pid)
            response.AddRange(data)
        Next
        Return If(response.Count = 1, Nothing, response.ToArray())
    End Function

    Private Function Pid01(ByVal pid As Byte) As Byte()
        Dim supported As New List(Of Byte)(Pids.Keys) From {1}
        If FreezeDtc IsNot Nothing Then supported.Add(2)
        If pid Mod 32 = 0 Then Return SupportBitmap(pid, supported)
        Select Case pid
            Case 1
                Return {CByte(If(Mil, &H80, 0) Or Math.Min(Stored.Count, 127)), Readiness(0), Readiness(1), Readiness(2)}
            Case 2
                Return If(FreezeDtc Is Nothing, Nothing, DtcBytes(FreezeDtc))
            Case Else
                Return If(Pids.ContainsKey(pid), Pids(pid), Nothing)
        End Select
    End Function

    ''' <summary>
    ''' Service 02, frame 00 only (a request without the frame byte means frame 00). PID 02 names
    ''' the DTC that stored the frame, 00 00 when none is stored.
    ''' </summary>
    Private Function FreezeFrame(ByVal request As Byte()) As Byte()
        If request.Length < 2 Then Return {&H7F, &H2, &H13}
        Dim pid As Byte = request(1)
        Dim frame As Byte = If(request.Length > 2, request(2), CByte(0))
        If frame <> 0 Then Return Nothing
        Dim data As Byte()
        If pid Mod 32 = 0 Then
            Dim supported As New List(Of Byte) From {2}
            If FreezeDtc IsNot Nothing Then supported.AddRange(FreezePids.Keys)
            data = SupportBitmap(pid, supported)
        ElseIf pid = 2 Then
            data = If(FreezeDtc Is Nothing, New Byte() {0, 0}, DtcBytes(FreezeDtc))
        ElseIf FreezeDtc IsNot Nothing AndAlso FreezePids.ContainsKey(pid) Then
            data = FreezePids(pid)
        Else
            Return Nothing
        End If
        Return New Byte() {&H42, pid, frame}.Concat(data).ToArray()
    End Function

    ''' <summary>
    ''' Service 09: 00 lists the info types held, 02 is the VIN, 04 the calibration IDs (16 bytes
    ''' each, padded with 00) and 06 the CVNs (4 bytes each). On CAN one message holds the info
    ''' type, the number of items and their bytes. On the other buses the bytes, padded in front
    ''' with 00 to a multiple of 4 (the VIN to 20), go 4 to a message numbered from 1; the odd info
    ''' type before each (01, 03, 05) gives that number of messages, and 00 carries the message
    ''' count 01 before its bitmap.
    ''' </summary>
    Private Function VehicleInformation(ByVal request As Byte(), ByVal bCan As Boolean) As List(Of Byte())
        If request.Length < 2 Then Return One({&H7F, &H9, &H13})
        Dim items As New SortedDictionary(Of Byte, List(Of Byte()))
        If Vin IsNot Nothing Then items(2) = New List(Of Byte()) From {Text.Encoding.ASCII.GetBytes(Vin)}
        If CalIds.Count > 0 Then items(4) = CalIds.Select(Function(c) Text.Encoding.ASCII.GetBytes(c.PadRight(16, Chr(0)))).ToList()
        If Cvns.Count > 0 Then items(6) = Cvns
        Dim supported As New List(Of Byte)(items.Keys)
        If Not bCan Then supported.AddRange(items.Keys.Select(Function(t) CByte(t - 1)))
        Dim infoType As Byte = request(1)
        Dim header As New List(Of Byte) From {&H49, infoType}
        If infoType Mod 32 = 0 Then
            Dim bitmap As Byte() = SupportBitmap(infoType, supported)
            If bitmap Is Nothing Then Return Nothing
            If Not bCan Then header.Add(1)
            Return One(header.Concat(bitmap).ToArray())
        ElseIf Not supported.Contains(infoType) Then
            Return Nothing
        End If
        Dim itemBytes As List(Of Byte()) = items(CByte(infoType + (infoType And 1)))
        If bCan Then
            header.Add(CByte(itemBytes.Count))
            Return One(header.Concat(itemBytes.SelectMany(Function(i) i)).ToArray())
        End If
        Dim data As New List(Of Byte)(itemBytes.SelectMany(Function(i) i))
        data.InsertRange(0, New Byte((4 - data.Count Mod 4) Mod 4 - 1) {})
        If (infoType And 1) = 1 Then Return One(header.Concat({CByte(data.Count \ 4)}).ToArray())
        Dim messages As New List(Of Byte())
        For number As Integer = 1 To data.Count \ 4
            messages.Add(header.Concat({CByte(number)}).Concat(data.Skip(4 * (number - 1)).Take(4)).ToArray())
        Next
        Return messages
    End Function

    ''' <summary>
    ''' The answer to a range PID (00, 20, 40 ...): one bit per PID of the next 32, from the top
    ''' bit down. The range PID at the end of the block is set when a later PID is supported, and
    ''' a range with nothing supported above PID 00 gets no answer.
    ''' </summary>
    Private Shared Function SupportBitmap(ByVal rangePid As Byte, ByVal supported As List(Of Byte)) As Byte()
        If rangePid > 0 AndAlso Not supported.Any(Function(p) p > rangePid) Then Return Nothing
        Dim bitmap(3) As Byte
        For offset As Integer = 1 To 32
            Dim pid As Integer = rangePid + offset
            Dim bSet As Boolean = supported.Contains(CByte(pid And &HFF)) AndAlso pid <= 255
            If offset = 32 Then bSet = supported.Any(Function(p) p > pid)
            If bSet Then bitmap((offset - 1) \ 8) = bitmap((offset - 1) \ 8) Or CByte(&H80 >> ((offset - 1) Mod 8))
        Next
        Return bitmap
    End Function

    ''' <summary>
    ''' Services 03, 07 and 0A. On CAN one message: the count of DTCs, then two bytes per DTC. On
    ''' the other buses three DTCs to a message, the last one filled up with 00 00, and one message
    ''' of 00s when there is none.
    ''' </summary>
    Private Shared Function DtcResponse(ByVal sid As Byte, ByVal dtcs As List(Of String), ByVal bCan As Boolean) As List(Of Byte())
        Dim data As New List(Of Byte)
        For Each strDtc As String In dtcs
            data.AddRange(DtcBytes(strDtc))
        Next
        If bCan Then Return One(New Byte() {sid, CByte(dtcs.Count)}.Concat(data).ToArray())
        While data.Count = 0 OrElse data.Count Mod 6 <> 0
            data.Add(0)
        End While
        Dim messages As New List(Of Byte())
        For offset As Integer = 0 To data.Count - 1 Step 6
            messages.Add(New Byte() {sid}.Concat(data.Skip(offset).Take(6)).ToArray())
        Next
        Return messages
    End Function

    ''' <summary>
    ''' SAE J2012 coding: the letter (P, C, B, U) in the top two bits, then the four digits.
    ''' Example: P0133 gives 01 33, C0123 gives 41 23.
    ''' </summary>
    Private Shared Function DtcBytes(ByVal dtc As String) As Byte()
        Dim letter As Integer = "PCBU".IndexOf(Char.ToUpperInvariant(dtc(0)))
        Dim value As Integer = Convert.ToInt32(dtc.Substring(1, 4), 16)
        Return {CByte((letter << 6) Or (value >> 8)), CByte(value And &HFF)}
    End Function

    ''' <summary>
    ''' Service 04: stored and pending DTCs and the freeze frame are erased, the MIL goes off and
    ''' the supported monitors read not complete again. Permanent DTCs stay.
    ''' </summary>
    Private Sub Clear()
        Stored.Clear()
        Pending.Clear()
        FreezeDtc = Nothing
        FreezePids.Clear()
        Mil = False
        Readiness = {CByte(Readiness(0) Or ((Readiness(0) And 3) << 4)), Readiness(1), Readiness(1)}
    End Sub

End Class
