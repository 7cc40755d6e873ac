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

    ''' <summary>
    ''' Presses Start as the user does and answers the questions the test asks: Yes to each visual
    ''' check and to the VIN, strModelYear in the vehicle data. Returns when the test has ended.
    ''' </summary>
    Private Sub RunTest(strModelYear As String)
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If TypeOf f Is frmVisualBox Then f.DialogResult = DialogResult.Yes
                    If TypeOf f Is frmVehicleData AndAlso f.Visible Then
                        CType(f, frmVehicleData).comboModelYear.Text = strModelYear
                        CType(f, frmVehicleData).SaveButton.PerformClick()
                    End If
                Next
            End Sub
        answer.Start()
        GetType(frmQuicktest).GetMethod("StartTestButton_Click", Flags).Invoke(form, {Nothing, EventArgs.Empty})
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until form.StartTestButton.Enabled OrElse watch.Elapsed.TotalSeconds > 180
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        answer.Dispose()
    End Sub

    ' The whole test on a vehicle with two monitors not complete: too many for the model year
    ' entered (2005), which the verdict must use. A second run in the same window, with the service
    ' out of reach, says that the results were not uploaded.
    <Fact>
    Public Sub StartTestUsesTheEnteredModelYearAndTellsOfAFailedUpload()
        Dim strVehicle As String = File.ReadAllText(DeviceJobsTests.strVehicleFile)
        DeviceJobsTests.OnVehicle(strVehicle.Substring(0, strVehicle.IndexOf(vbLf & "ecu ")) & vbLf & "ecu 7E8" & vbLf & "mil off" & vbLf & "readiness 07 65 05" & vbLf,
            Sub()
                OtherMethods.strPort = DeviceJobsTests.strPort
                form.Show()
                RunTest("2005")
                Assert.Equal(Resources.GetValue(ResourceName.NOT_READY_RESULT), form.ProgressIndicator1.Text)
                Dim fields = OpenedReport()
                Assert.Equal("2005", fields("Year"))
                Assert.Equal("FAIL", fields("Readiness"))

                Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9")
                Try
                    RunTest("2001")
                Finally
                    Net.WebRequest.DefaultWebProxy = proxy
                End Try
                Assert.Equal("Error Uploading Test Results", form.ProgressIndicator1.Text)
                Assert.Equal("2001", OpenedReport()("Year"))
            End Sub)
    End Sub

    ' An exception in the worker ends the test with its message on screen.
    <Fact>
    Public Sub AWorkerExceptionIsShown()
        form.ProgressIndicator1.Text = "Getting PIDS"
        GetType(frmQuicktest).GetMethod("bw_RunWorkerCompleted", Flags).Invoke(form, {Nothing, New ComponentModel.RunWorkerCompletedEventArgs(Nothing, New TimeoutException("The port timed out."), False)})
        Assert.Equal("The port timed out.", form.ProgressIndicator1.Text)
    End Sub
End Class
