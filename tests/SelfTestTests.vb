Imports QUAVARIX
Imports SGS.Testcom

' The self test (WEPIDAD.SelfTest) on the DAD stand-in and its self-test module: the library finds
' the module through WMI, has it play a vehicle on each of the nine protocols in turn and connects
' the DAD to it. stubs/device-start.sh serves the module on DAD_SELFTEST_PORT; the vehicle file's
' "selftest-fail n" line makes the module fail protocol n (see DeviceJobsTests for the rest).
<Collection("DAD stand-in")>
Public Class SelfTestTests
    Implements IDisposable

    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "SelfTestTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dad As WEPIDAD

    Public Sub New()
        Directory.CreateDirectory(strDir)
        dad = New WEPIDAD(Path.Combine(strDir, "quavarix.ini"), strDir)
        dad.Port = DeviceJobsTests.strPort
        Assert.Equal(CommunicationResult.Success, dad.Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dad.Close()
        Directory.Delete(strDir, True)
    End Sub

    Private Function Successes() As Boolean()
        Return {dad.SelfTestSuccessProtocol1, dad.SelfTestSuccessProtocol2, dad.SelfTestSuccessProtocol3,
                dad.SelfTestSuccessProtocol4, dad.SelfTestSuccessProtocol5, dad.SelfTestSuccessProtocol6,
                dad.SelfTestSuccessProtocol7, dad.SelfTestSuccessProtocol8, dad.SelfTestSuccessProtocol9}
    End Function

    Private Function Names() As String()
        Return {dad.SelfTestNameProtocol1, dad.SelfTestNameProtocol2, dad.SelfTestNameProtocol3,
                dad.SelfTestNameProtocol4, dad.SelfTestNameProtocol5, dad.SelfTestNameProtocol6,
                dad.SelfTestNameProtocol7, dad.SelfTestNameProtocol8, dad.SelfTestNameProtocol9}
    End Function

    <Fact>
    Public Sub AWorkingPairPassesAllNineProtocols()
        Dim result As IDADResponse(Of SelfTestResult) = dad.SelfTest()
        Assert.Equal(CommunicationResult.Success, result.CommResult)
        Assert.Equal(SelfTestResult.Pass, result.Data)
        Assert.All(Successes(), Sub(b) Assert.True(b))
        Assert.Equal({"JPWM1850", "JVPW1850", "I9141:08 2:08", "KWPS1:E9 2:8F", "KWPF1:E9 2:8F",
                      "ICAN11bt500", "ICAN29bt500", "ICAN11bt250", "ICAN29bt250"}, Names())
    End Sub

    ' On KWP 5 baud init the DAD connects and reports the protocol, but the ECU's answers break
    ' off after their first byte: that protocol fails under its name, the others still pass.
    <Fact>
    Public Sub AFailingProtocolFailsTheTest()
        DeviceJobsTests.OnVehicle(File.ReadAllText(DeviceJobsTests.strVehicleFile) & vbLf & "selftest-fail 4" & vbLf,
            Sub()
                Dim result As IDADResponse(Of SelfTestResult) = dad.SelfTest()
                Assert.Equal(SelfTestResult.Fail, result.Data)
                Dim flags As Boolean() = Successes()
                Assert.False(flags(3))
                Assert.Equal("KWPS1:E9 2:8F", dad.SelfTestNameProtocol4)
                Assert.True(flags.Where(Function(b, i) i <> 3).All(Function(b) b))
            End Sub)
    End Sub

End Class
