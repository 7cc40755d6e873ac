Imports System.Reflection
Imports System.Runtime.Serialization
Imports QUAVARIX

' The quick test as frmQuicktest runs it: its verdict rules (TestResults), its report
' (TestResultsToPDF, on the template in Data\) and its upload (UploadTestResults, to the service
' stand-in).
' Needs the stand-ins as ServiceTests and DeviceJobsTests say. The report is opened with xdg-open:
' here a script in a temporary folder put first on PATH, which only writes down what it was given.
' The form reads the template from Data\ beside the running program, which under the test runner is
' the runner's own folder: the template built beside the tray's assembly is put there for the test.
<Collection("DAD stand-in")>
Public Class QuickTestTests
    Implements IDisposable

    Private Shared ReadOnly Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), "QuickTestTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly strPath As String = Environment.GetEnvironmentVariable("PATH")
    Private ReadOnly form As New frmQuicktest
    Private ReadOnly strData As String = Path.Combine(Application.StartupPath, "Data")
    Private ReadOnly bDataMade As Boolean = Not Directory.Exists(strData)

    Public Sub New()
        Directory.CreateDirectory(strDir)
        File.WriteAllText(Path.Combine(strDir, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & strDir & "/opened""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(strDir, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", strDir & ":" & strPath)
        OtherMethods.myQUAVARIX = New WEPIDAD(Path.Combine(strDir, "quavarix.ini"), strDir)
        If bDataMade Then
            Directory.CreateDirectory(strData)
            File.Copy(Path.Combine(Path.GetDirectoryName(GetType(frmQuicktest).Assembly.Location), "Data", Resources.GetValue(ResourceName.VIR)), Path.Combine(strData, Resources.GetValue(ResourceName.VIR)))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        If bDataMade Then Directory.Delete(strData, True)
        Environment.SetEnvironmentVariable("PATH", strPath)
        Directory.Delete(strDir, True)
    End Sub

    Private Sub SetField(strName As String, value As Object)
        GetType(frmQuicktest).GetField(strName, Flags).SetValue(form, value)
    End Sub

    Private Function CallPrivate(strName As String) As Object
        Return GetType(frmQuicktest).GetMethod(strName, Flags).Invoke(form, Nothing)
    End Function

    ''' <summary>
    ''' The report the form opened last, field by field.
    ''' </summary>
    Private Function OpenedReport() As Dictionary(Of String, String)
        Dim strFile As String = File.ReadAllText(Path.Combine(strDir, "opened")).Trim()
        Dim report = PdfSharp.Pdf.IO.PdfReader.Open(strFile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        File.Delete(strFile)
        Return report.AcroForm.Fields.Names.ToDictionary(Function(n) n,
            Function(n) If(report.AcroForm.Fields(n).Value Is Nothing, Nothing, CType(report.AcroForm.Fields(n).Value, PdfSharp.Pdf.PdfString).Value))
    End Function

    <Fact>
    Public Sub VerdictFailsOnMILAndCountsNotReadyMonitorsByModelYear()
        Dim ecu As New clsJ1979 With {.CatalystMonitoringSupported = True, .EvaporativeSystemMonitoringSupported = True,
            .OxygenSensorMonitoringSupported = True, .OxygenSensorMonitoringReady = True}
        OtherMethods.myQUAVARIX.dictJ1979Responses.Add({&H7, &HE8}, ecu)

        ' Two monitors not ready: too many after 2001, allowed up to it.
        SetField("strModelYear", "2002")
        Assert.Equal("VehicleNotReady", CallPrivate("TestResults").ToString())
        SetField("strModelYear", "2001")
        Assert.Equal("VehiclePassed", CallPrivate("TestResults").ToString())
        ecu.OxygenSensorMonitoringReady = False
        Assert.Equal("VehicleNotReady", CallPrivate("TestResults").ToString())
        ecu.MILStatusOn = True
        Assert.Equal("VehicleFailed", CallPrivate("TestResults").ToString())
    End Sub

    <Fact>
    Public Sub ReportHoldsTheTestsValues()
        SetField("strVIN", "1FAKEVEH1C0000017")
        SetField("strMake", "FORD")
        SetField("strModel", "FOCUS")
        SetField("strModelYear", "2004")
        SetField("strKOEO", "P")
        SetField("strKOER", "F")
        SetField("strMILStatus", "P")
        SetField("strReadinessResult", "P")
        SetField("strOBDResult", "P")
        SetField("strOverallResult", "F")
        SetField("strCatalystMonitoringReady", "N")
        SetField("listDTC", New List(Of String) From {"P0300 - Misfire"})
        OtherMethods.strDADSerial = "WP100042"

        Assert.True(CallPrivate("TestResultsToPDF"))

        Dim fields = OpenedReport()
        Assert.Equal("1FAKEVEH1C0000017", fields("VIN"))
        Assert.Equal("2004", fields("Year"))
        Assert.Equal("FAIL", fields("KOER"))
        Assert.Equal("FAIL", fields("FaultCodes"))
        Assert.Equal("P0300 - Misfire" & vbCrLf, fields("DTCCodes"))
        Assert.Equal("NOT READY", fields("Cat"))
        Assert.Equal("PASS", fields("OBDResult"))
        Assert.Equal("FAIL", fields("OveallResult"))
        Assert.Equal("WP100042", fields("DADSerial"))
    End Sub

    ' Issue 6: the store holds the quick test's record.
    <Fact>
    Public Sub UploadSendsTheQuickTestRecord()
        Dim strVIN As String = "1UPLOAD" & DateTime.Now.ToString("HHmmssfff")
        SetField("strVIN", strVIN)
        SetField("strOverallResult", "F")
        OtherMethods.strDADSerial = "WP100042"

        Assert.True(CallPrivate("UploadTestResults"))

        Dim strStore As String = Path.Combine(DeviceJobsTests.Setting("DAD_SERVICE_DIR", "/tmp/dad-service"), "store")
        Dim records = Directory.GetFiles(strStore).Where(Function(f) File.ReadAllText(f).Contains(strVIN)).ToList()
        Using fs As FileStream = File.OpenRead(records.Single())
            Dim record = CType(New DataContractSerializer(GetType(QUAVARIX.DADServiceReferences.QuickTestRecord)).ReadObject(fs), QUAVARIX.DADServiceReferences.QuickTestRecord)
            Assert.Equal("F", record.OverallResult)
            Assert.Equal("WP100042", record.DADSerial)
        End Using
    End Sub
End Class
