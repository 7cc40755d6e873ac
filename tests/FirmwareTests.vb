Imports System.IO.Ports
Imports System.Reflection
Imports QUAVARIX

' The firmware wizard (frmFirmwareWizard) on the stand-ins: its download (cmdOpenFile) asks the
' service stand-in (stubs/Service, through http_proxy) for the firmware file it serves, and its
' flash sends that file's records to the DAD stand-in (stubs/Device) as cmdFlash does, through
' cmdSendAndWaitForReply. bDebug keeps the download's result message from opening.
<Collection("DAD stand-in")>
Public Class FirmwareTests
    Implements IDisposable

    ' The firmware file the service stand-in serves; its version follows the last "-" in its name.
    Private Shared ReadOnly strServedFile As String = Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Service"), "DAD-*.hex").OrderBy(Function(f) f).First()
    Private ReadOnly wizard As New frmFirmwareWizard

    Public Sub New()
        SetField("bDebug", True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        wizard.Dispose()
    End Sub

    Private Sub SetField(strName As String, value As Object)
        GetType(frmFirmwareWizard).GetField(strName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(wizard, value)
    End Sub

    Private Function GetField(strName As String) As Object
        Return GetType(frmFirmwareWizard).GetField(strName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(wizard)
    End Function

    Private Function Invoke(strName As String, ParamArray args As Object()) As Object
        Return GetType(frmFirmwareWizard).GetMethod(strName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(wizard, args)
    End Function

    Private Shared Function ServedRecords() As String()
        Return File.ReadAllLines(strServedFile).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#")).ToArray()
    End Function

    Private Function SendAndWaitForReply(port As SerialPort, strLine As String, intMaxTries As Integer) As Boolean
        Return CBool(Invoke("cmdSendAndWaitForReply", port, strLine & vbCrLf, intMaxTries))
    End Function

    Private Function FirmwareVersion() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "FirmwareTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Dim dad As New WEPIDAD(Path.Combine(strDir, "quavarix.ini"), strDir) With {.Port = DeviceJobsTests.strPort}
        Try
            Assert.Equal(SGS.Testcom.CommunicationResult.Success, dad.Open())
            Return dad.GetFirmwareVersion().Data
        Finally
            dad.Close()
            Directory.Delete(strDir, True)
        End Try
    End Function

    Private Shared Function OpenPort() As SerialPort
        Dim port As New SerialPort(DeviceJobsTests.strPort, 9600, Parity.None, 8, StopBits.One) With {.ReadTimeout = 15000, .WriteTimeout = 15000}
        port.Open()
        Return port
    End Function

    ' The download keeps every record of the served file, in order, for the flash.
    <Fact>
    Public Sub DownloadParsesTheServedFirmware()
        Invoke("cmdOpenFile")

        Assert.Equal(ServedRecords().Length, CInt(GetField("intLineCount")))
        Assert.Equal(ServedRecords(), CType(GetField("strBufferLine"), String()))
    End Sub

    ' BDDL and each downloaded record are acknowledged, and the DAD then reports the served
    ' version. The vehicle file is rewritten around the flash, which gives the DAD its own
    ' firmware back afterwards.
    <Fact>
    Public Sub FlashedRecordsAreAcceptedAndTheDADReportsTheServedVersion()
        Dim strServed As String = Path.GetFileNameWithoutExtension(strServedFile).Split("-"c).Last()
        Invoke("cmdOpenFile")
        DeviceJobsTests.OnVehicle(File.ReadAllText(DeviceJobsTests.strVehicleFile) & "# flashed" & vbLf,
            Sub()
                Assert.NotEqual(strServed, FirmwareVersion())
                Using port As SerialPort = OpenPort()
                    Assert.True(SendAndWaitForReply(port, "BDDL", 1))
                    For Each strRecord As String In CType(GetField("strBufferLine"), String())
                        Assert.True(SendAndWaitForReply(port, strRecord, 5), strRecord)
                    Next
                End Using
                Assert.Equal(strServed, FirmwareVersion())
            End Sub)
    End Sub

    ' A record whose checksum is wrong is asked for again each try and then fails.
    <Fact>
    Public Sub ARecordWithABadChecksumFails()
        Dim strRecord As String = ServedRecords()(0)
        Dim strBad As String = strRecord.Substring(0, strRecord.Length - 2) & ((Convert.ToInt32(strRecord.Substring(strRecord.Length - 2), 16) + 1) And &HFF).ToString("X2")
        Using port As SerialPort = OpenPort()
            Assert.True(SendAndWaitForReply(port, "BDDL", 1))
            Assert.False(SendAndWaitForReply(port, strBad, 5))
        End Using
    End Sub

    ' A reply whose line never ends makes the read time out: the record fails, nothing is thrown.
    ' The DAD here is the other end of a pty pair of the test's own.
    <Fact>
    Public Sub AReplyWithoutALineEndFails()
        Dim strLink As String = Path.Combine(Path.GetTempPath(), "FirmwareTests-" & Guid.NewGuid().ToString("N"))
        Dim socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & strLink & "A pty,raw,echo=0,link=" & strLink & "B")
        Try
            Do Until File.Exists(strLink & "A") AndAlso File.Exists(strLink & "B")
                Threading.Thread.Sleep(20)
            Loop
            Using dad As New SerialPort(strLink & "B"), port As New SerialPort(strLink & "A") With {.ReadTimeout = 500}
                dad.Open()
                port.Open()
                Dim answer As Task = Task.Run(Sub() dad.Write(dad.ReadTo(vbLf).Substring(0, 2)))
                Assert.False(SendAndWaitForReply(port, "BDDL", 1))
                answer.Wait()
            End Using
        Finally
            socat.Kill()
        End Try
    End Sub
End Class
