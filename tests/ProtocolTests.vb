Imports System.Text.RegularExpressions
Imports QUAVARIX
Imports SGS.Testcom

' Every OBD protocol the library reads, on the DAD stand-in (see DeviceJobsTests): the vehicle is
' moved to one bus at a time (the vehicle file's "protocol" line, and its two ECUs' addresses in
' that bus's form), and the library has to find it through an attempt order and read it from the
' frames of that protocol.
<Collection("DAD stand-in")>
Public Class ProtocolTests
    Implements IDisposable

    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "ProtocolTests-" & Guid.NewGuid().ToString("N"))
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

    ''' <summary>
    ''' The engine's and the transmission's response addresses on a bus, as the vehicle file
    ''' writes them and as the library keys its ECUs.
    ''' </summary>
    Private Shared Function Addresses(protocol As Integer) As String()
        Select Case protocol
            Case 1 To 5 : Return {"10", "18"}
            Case 7, 9 : Return {"18DAF110", "18DAF118"}
            Case Else : Return {"7E8", "7E9"}
        End Select
    End Function

    Private Shared Function EcuKey(strAddress As String) As Byte()
        If strAddress.Length = 3 Then strAddress = "0" & strAddress
        If strAddress.Length = 8 Then strAddress = strAddress.Substring(6)
        Return Enumerable.Range(0, strAddress.Length \ 2).Select(Function(i) Convert.ToByte(strAddress.Substring(2 * i, 2), 16)).ToArray()
    End Function

    ''' <summary>
    ''' The stand-in's vehicle moved to the bus of that protocol number.
    ''' </summary>
    Private Shared Function OnBus(protocol As Integer, Optional strText As String = Nothing) As String
        Dim strAddresses As String() = Addresses(protocol)
        Return Regex.Replace(If(strText, File.ReadAllText(DeviceJobsTests.strVehicleFile)), "(?m)^protocol\s+\d+", "protocol " & protocol).
            Replace("ecu 7E8", "ecu " & strAddresses(0)).Replace("ecu 7E9", "ecu " & strAddresses(1))
    End Function

    Private Sub Open()
        dad.Port = DeviceJobsTests.strPort
        Assert.Equal(CommunicationResult.Success, dad.Open())
        bOpened = True
    End Sub

    ' The full default order (it starts with AUTO, the adapter's own search) and the order of the
    ' protocol's own name, as the quick test's Protocol menu gives it, both find the vehicle, and
    ' the library names the protocol the adapter reports, with the ISO key words after it.
    <Theory>
    <InlineData(1, "JPWM1850", "JPWM1850")>
    <InlineData(2, "JVPW1850", "JVPW1850")>
    <InlineData(3, "I914", "I9141:08 2:08")>
    <InlineData(4, "KWPS", "KWPS1:E9 2:8F")>
    <InlineData(5, "KWPF", "KWPF1:E9 2:8F")>
    <InlineData(6, "ICAN11BT", "ICAN11bt500")>
    <InlineData(7, "ICAN29BT", "ICAN29bt500")>
    <InlineData(8, "ICAN11BT", "ICAN11bt250")>
    <InlineData(9, "ICAN29BT", "ICAN29bt250")>
    Public Sub InitializeFindsTheVehicleOnItsBus(protocol As Integer, strName As String, strReported As String)
        DeviceJobsTests.OnVehicle(OnBus(protocol),
            Sub()
                Open()
                Assert.Equal(CommunicationResult.Success, dad.Initialize(Nothing, ""))
                Assert.Equal(strReported, dad.OBDProtocol)
                Assert.Equal(CommunicationResult.Success, dad.Initialize(New List(Of String) From {strName}, ""))
                Assert.Equal(strReported, dad.OBDProtocol)
                Assert.True(dad.dictJ1979Responses.ContainsKey(EcuKey(Addresses(protocol)(0))))
                Assert.True(dad.dictJ1979Responses.ContainsKey(EcuKey(Addresses(protocol)(1))))
            End Sub)
    End Sub

    ' One bus of each family. The engine holds five stored codes: on the non-CAN buses they come
    ' in two messages of three codes (the last filled up with 00 00), and the VIN in five
    ' messages of four bytes after the message count of info type 01.
    <Theory>
    <InlineData(1, "JPWM1850")>
    <InlineData(2, "JVPW1850")>
    <InlineData(3, "I914")>
    <InlineData(4, "KWPS")>
    <InlineData(7, "ICAN29BT")>
    Public Sub CodesAndVINOnEachFamily(protocol As Integer, strName As String)
        Dim codes As String() = {"B1234", "C0123", "P0133", "P0300", "P0420"}
        Dim strVehicle As String = New Regex("(?m)^stored\s.*$").Replace(File.ReadAllText(DeviceJobsTests.strVehicleFile), "stored " & String.Join(" ", codes), 1)
        DeviceJobsTests.OnVehicle(OnBus(protocol, strVehicle),
            Sub()
                Open()
                Assert.Equal(CommunicationResult.Success, dad.Initialize(New List(Of String) From {strName}, ""))
                Dim engine As clsJ1979 = dad.dictJ1979Responses(EcuKey(Addresses(protocol)(0)))
                Dim transmission As clsJ1979 = dad.dictJ1979Responses(EcuKey(Addresses(protocol)(1)))
                Assert.True(dad.GetDTCs())
                Assert.Equal(codes, engine.dictDTC.Keys.OrderBy(Function(k) k))
                Assert.Empty(transmission.dictDTC)
                Assert.True(dad.GetInfoTypes())
                Assert.Equal(DeviceJobsTests.VehicleValue("vin"), engine.dictSupportedInfoTypes(2).Value)
                Assert.False(transmission.dictSupportedInfoTypes.ContainsKey(2))
            End Sub)
    End Sub

    ' A vehicle on KWP with 5 baud init is not found by an order of all the other protocols, its
    ' fast init sibling included: the adapter cannot connect on any of them.
    <Fact>
    Public Sub AnOrderWithoutTheVehiclesProtocolDoesNotFindIt()
        DeviceJobsTests.OnVehicle(OnBus(4),
            Sub()
                Open()
                Dim order As New List(Of String) From {"JPWM1850", "JVPW1850", "I914", "KWPF", "ICAN11BT", "ICAN29BT"}
                Assert.Equal(CommunicationResult.VehicleNotConnected, dad.Initialize(order, ""))
                Assert.Empty(dad.dictJ1979Responses)
            End Sub)
    End Sub

End Class
