Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports QUAVARIX
Imports QUAVARIX.DADServiceReferences

' The library's calls to the logging service, made as WEPIDAD makes them, on the service stand-in
' (stubs/Service). stubs/service-start.sh must be running and the tests must run with
' http_proxy=http://127.0.0.1:$DAD_SERVICE_PORT and the HOME it ran with (Mono trusts its
' certificate there). The stand-in stores each upload in $DAD_SERVICE_DIR/store (default
' /tmp/dad-service/store) as <key>.xml. No device is needed: Open on a port that does not exist
' fails, and still logs its element.
<Collection("DAD stand-in")>
Public Class ServiceTests
    Implements IDisposable

    Private ReadOnly strStore As String = Path.Combine(DeviceJobsTests.Setting("DAD_SERVICE_DIR", "/tmp/dad-service"), "store")
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "ServiceTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dad As WEPIDAD

    Public Sub New()
        Directory.CreateDirectory(strDir)
        dad = New WEPIDAD(Path.Combine(strDir, "quavarix.ini"), strDir)
        dad.Port = Path.Combine(strDir, "no-such-port")
        dad.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDir, True)
    End Sub

    ''' <summary>
    ''' The log elements the stand-in stored under the session key the library got back.
    ''' </summary>
    Private Function Stored() As QUAVARIXLogElement()
        Using fs As FileStream = File.OpenRead(Path.Combine(strStore, dad.guidSessionKey.ToString() & ".xml"))
            Return CType(New DataContractSerializer(GetType(QUAVARIXLogElement())).ReadObject(fs), QUAVARIXLogElement())
        End Using
    End Function

    <Fact>
    Public Sub VendorLogUploadsTheSessionsLogElements()
        Dim strLog As String = dad.VendorLog

        Assert.NotEqual(Guid.Empty, dad.guidSessionKey)
        Dim elements As QUAVARIXLogElement() = Stored()
        Assert.Equal("Open", elements.Single().Method)
        Assert.Contains("Get VendorLog:", elements.Single().VendorLog)
        Assert.DoesNotContain("UploadLogData:", strLog)
    End Sub

    ' A vehicle reply in the log: the ECU data travel in ModePIDResponse's Object array.
    <Fact>
    Public Sub VendorLogUploadsVehicleReplies()
        Dim device As New WEPIDAD(Path.Combine(strDir, "device.ini"), strDir) With {.Port = DeviceJobsTests.strPort}
        Assert.Equal(SGS.Testcom.CommunicationResult.Success, device.Open())
        Try
            Assert.Equal(SGS.Testcom.CommunicationResult.Success, device.Initialize(New List(Of String) From {"ICAN11BT500"}, ""))
            Assert.Equal(SGS.Testcom.CommunicationResult.Success, device.GetModePID(1, &HD).CommResult)
            Dim strLog As String = device.VendorLog
            Using fs As FileStream = File.OpenRead(Path.Combine(strStore, device.guidSessionKey.ToString() & ".xml"))
                Dim elements = CType(New DataContractSerializer(GetType(QUAVARIXLogElement())).ReadObject(fs), QUAVARIXLogElement())
                Dim ecus = elements.Where(Function(e) e.ModePIDResponse IsNot Nothing AndAlso e.ModePIDResponse.DataSet IsNot Nothing).
                    SelectMany(Function(e) e.ModePIDResponse.DataSet).Cast(Of DADServiceReferences.ECUData)()
                Assert.Contains(ecus, Function(e) e.PIDSet = &HD AndAlso e.AddressSet.SequenceEqual({&H7, &HE8}))
            End Using
        Finally
            device.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FailedUploadGoesToVendorLogAndIsSentAgainLater()
        ' The setting points at a port where nothing listens, as when the stand-in is stopped.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim intClosedPort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Dim strLog As String
        Try
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & intClosedPort)
            strLog = dad.VendorLog
        Finally
            WebRequest.DefaultWebProxy = proxy
        End Try

        Assert.Contains("Get VendorLog:", strLog)
        Assert.Contains("UploadLogData: ", strLog)
        Assert.Equal(Guid.Empty, dad.guidSessionKey)

        ' The entries stay and go with the next upload.
        strLog = dad.VendorLog
        Assert.Equal("Open", Stored().Single().Method)
    End Sub

    ' VendorLog read on a thread that has a WinForms SynchronizationContext, as the forms read it
    ' on their UI thread: each upload returns as soon as the service answers, none waits out the
    ' binding's five-minute time-out.
    <Fact>
    Public Sub VendorLogOnAWinFormsThreadReturnsWhenTheServiceAnswers()
        Dim strLog As String = Nothing
        Dim ui As New Threading.Thread(Sub()
                                           Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                           For i As Integer = 1 To 20
                                               dad.Open()
                                               strLog = dad.VendorLog
                                           Next
                                       End Sub) With {.IsBackground = True}
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()

        Assert.True(ui.Join(TimeSpan.FromSeconds(60)), "an upload waited for its time-out")
        Assert.DoesNotContain("UploadLogData:", strLog)
    End Sub
End Class
