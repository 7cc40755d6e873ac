Imports System.IO

''' <summary>
''' Form that runs one OBD quick test on a BackgroundWorker. The user picks a protocol from the menu
''' and starts the run, and the worker talks to the device through the shared
''' OtherMethods.myQUAVARIX object. It then scores the ECU responses, uploads a record and fills a
''' PDF report. Per-run state lives in the private fields below: the worker method resets them at
''' its start and later methods read them. Because of that, the order TestData, CollectVehicleData,
''' TestResults, UploadTestResults, TestResultsToPDF must be kept.
''' </summary>
Public Class frmQuicktest
	''' <summary>
	''' Replaced by a new client on every call to UploadTestResults, built from a binding and
	''' endpoint assembled in code rather than from configuration.
	''' </summary>
	Private QUAVARIXLogService As DADServiceReferences.QUAVARIXLoggingServiceClient
	''' <summary>
	''' Created once in the constructor and refilled property by property by UploadTestResults on
	''' each upload, so the same object is reused across runs of this form.
	''' </summary>
	Private myQuickTestRecord As QUAVARIX.DADServiceReferences.QuickTestRecord

	''' <summary>
	''' Zero means success throughout. Every device call's result is compared with 0, and any other
	''' value is handed to RunWorkerCompleted as the worker result.
	''' </summary>
	Private myCommResult As SGS.Testcom.CommunicationResult = 0
	Private strVIN As String
	Private strMake As String
	Private strModel As String
	''' <summary>
	''' TestResults uses this to choose the not-ready limit, and the upload converts it with CInt.
	''' It only changes when the vehicle data form is closed with OK, so a cancelled form keeps the
	''' previous value.
	''' </summary>
	Private strModelYear As String = "2001" 'Default to OBD2

	''' <summary>
	''' These flags hold "P" or "F". Both worker methods set them to "P" at the start, and later
	''' code only ever changes them to "F".
	''' </summary>
	Private strKOEO As String
	Private strKOER As String
	Private strMILStatus As String
	Private strFaultCodeResult As String
	Private strReadinessResult As String
	Private strOBDResult As String
	Private strOverallResult As String

	''' <summary>
	''' Each entry has the form "code - description" as built by TestData. The PDF lists them, and
	''' the PDF's fault-code verdict depends only on whether listDTC is empty.
	''' </summary>
	Private listDTC As New List(Of String)
	Private listPendingDTC As New List(Of String)
	Private listPermanentDTC As New List(Of String)

	'MonitoringReadinessFields
	Private strMisfireMonitoringReady As String
	''' <summary>
	''' Each monitor field holds "Y", "N", or "" when no ECU reported that monitor as supported. An
	''' empty value makes TestResultsToPDF leave the matching PDF field untouched.
	''' </summary>
	Private strFuelSystemMonitoringReady As String
	Private strComprehensiveComponentMonitoringReady As String
	Private strCatalystMonitoringReady As String
	Private strHeatedCatalystMonitoringReady As String
	Private strEvaporativeSystemMonitoringReady As String
	Private strSecondaryAirSystemMonitoringReady As String
	Private strOxygenSensorMonitoringReady As String
	Private strOxygenSensorHeaterMonitoringReady As String
	Private strEGRandorVVTSystemMonitoringReady As String
	Private strDieselNMHCCatalystMonitoringReady As String
	Private strDieselNOxAftertreatmentMonitoringReady As String
	Private strDieselBoostPressureSystemMonitoringReady As String
	Private strDieselExhaustGasSensorMonitoringReady As String
	Private strDieselPMFilterMonitoringReady As String
	Private strDieselEGRandorVVTSystemMonitoringReady As String

	Private strDTC As String
	''' <summary>
	''' Holds only the codes, each followed by a space. For example, codes A and B give "A B ". This
	''' is what is sent as the record's DTC value.
	''' </summary>
	Private strDTCUpload As String
	''' <summary>
	''' These three fields concatenate "&lt;ECU hex&gt;:&lt;value&gt;" for every ECU that answered
	''' the matching info type, with no separator between ECUs. CollectVehicleData relies on the
	''' last colon to find the VIN.
	''' </summary>
	Private strOBDVIN As String
	Private strCAL_ID As String
	Private strCVN As String

	''' <summary>
	''' Nothing lets Initialize choose the protocol itself. A list holds the single protocol picked
	''' from the menu, and the stress test replaces it with a list containing "AUTO".
	''' </summary>
	Private listProtocols As List(Of String)
	''' <summary>
	''' Nothing until the first Start click, and a new instance on every click after that. This is
	''' why the key, closing and cancel handlers test for Nothing before using it.
	''' </summary>
	Private WithEvents bw As System.ComponentModel.BackgroundWorker

	Private menuStrip1 As New MenuStrip()
	Private mainToolStripMenuItem As New ToolStripMenuItem()
	Private toolStripMenuItem1 As New ToolStripMenuItem()
	Private toolStripRadioButtonMenuItem1 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem2 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem3 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem4 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem5 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem6 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem7 As New ToolStripRadioButtonMenuItem()
	Private toolStripRadioButtonMenuItem8 As New ToolStripRadioButtonMenuItem()

	''' <summary>
	''' Builds the Protocol menu in code after the designer controls exist, then adds it to the form
	''' as the main menu strip.
	''' </summary>
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		Me.Icon = My.Resources.TrayIcon
		myQuickTestRecord = New QUAVARIX.DADServiceReferences.QuickTestRecord
		listProtocols = Nothing

		mainToolStripMenuItem.Text = "Protocol"
		toolStripRadioButtonMenuItem1.Text = "AUTO"
		toolStripRadioButtonMenuItem2.Text = "JPWM1850"
		toolStripRadioButtonMenuItem3.Text = "JVPW1850"
		toolStripRadioButtonMenuItem4.Text = "I914"
		toolStripRadioButtonMenuItem5.Text = "KWPS"
		toolStripRadioButtonMenuItem6.Text = "KWPF"
		toolStripRadioButtonMenuItem7.Text = "ICAN11BT"
		toolStripRadioButtonMenuItem8.Text = "ICAN29BT"

		' AUTO starts checked to match listProtocols being Nothing, which is the automatic choice.
		toolStripRadioButtonMenuItem1.Checked = True

		' All eight items share one handler that reads the clicked item's Text. The Text values
		' set above are therefore the protocol names later passed to Initialize.
		AddHandler toolStripRadioButtonMenuItem1.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem2.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem3.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem4.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem5.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem6.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem7.Click, AddressOf ToolStripItem_Click
		AddHandler toolStripRadioButtonMenuItem8.Click, AddressOf ToolStripItem_Click

		mainToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {toolStripRadioButtonMenuItem1, toolStripRadioButtonMenuItem2, toolStripRadioButtonMenuItem3, toolStripRadioButtonMenuItem4, toolStripRadioButtonMenuItem5, toolStripRadioButtonMenuItem6, toolStripRadioButtonMenuItem7, toolStripRadioButtonMenuItem8})
		menuStrip1.Items.AddRange(New ToolStripItem() {mainToolStripMenuItem})
		Me.Controls.Add(menuStrip1)
		Me.MainMenuStrip = menuStrip1
		' With KeyPreview on, the form's KeyDown sees F12 even when a button or other child
		' control has focus.
		Me.KeyPreview = True
	End Sub

	''' <summary>
	''' Derives the key and IV from the password and a fixed salt. Successive GetBytes calls
	''' continue one byte stream, so the 32 key bytes (256 \ 8) come first and the 16 IV bytes
	''' (128-bit block \ 8) follow them. Close must run before ToArray because it flushes the final
	''' padded block. With the AesManaged defaults of CBC and PKCS7, a 20-byte input yields 32
	''' bytes, and a 16-byte input also yields 32 bytes.
	''' </summary>
	Private Function Encrypt(B() As Byte, PSW As String) As Byte()
		Dim PDB As New System.Security.Cryptography.PasswordDeriveBytes(PSW, System.Text.Encoding.UTF8.GetBytes("SALT_PLACEHOLDER"))
		Dim MS As New System.IO.MemoryStream()
		Dim AES As System.Security.Cryptography.Aes = New System.Security.Cryptography.AesManaged()
		AES.KeySize = 256
		AES.Key = PDB.GetBytes(AES.KeySize \ 8)
		AES.IV = PDB.GetBytes(AES.BlockSize \ 8)
		Dim CS As New System.Security.Cryptography.CryptoStream(MS, AES.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
		CS.Write(B, 0, B.Length()) : CS.Close()
		Return MS.ToArray
	End Function

	''' <summary>
	''' Ignored while a run is active, so the mode cannot change mid-test. Only F12 flips
	''' bStressTest, but any key press reapplies the look of the current mode to the button and the
	''' progress indicator.
	''' </summary>
	Private Sub frmQuicktest_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		If Not bw Is Nothing Then
			If bw.IsBusy Then
				Exit Sub
			End If
		End If

		Select Case e.KeyCode
			Case Keys.F12
				bStressTest = Not bStressTest
		End Select

		If bStressTest Then
			StartTestButton.Text = "Stress Test"
			ProgressIndicator1.BackgroundImage = My.Resources.Skull
			ProgressIndicator1.ForeColor = Color.Red
			ProgressIndicator1.CircleColor = Color.Crimson
		Else
			StartTestButton.Text = "Start Test"
			ProgressIndicator1.BackgroundImage = My.Resources.CarDiagWash
			ProgressIndicator1.ForeColor = Color.Black
			ProgressIndicator1.CircleColor = Color.Blue
		End If
	End Sub

	''' <summary>
	''' Only requests cancellation. The worker stops at its next CancellationPending check, and
	''' RunWorkerCompleted still closes the device.
	''' </summary>
	Private Sub frmQuicktest_FormClosing(ByVal sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		If Not bw Is Nothing Then
			bw.CancelAsync()
		End If
	End Sub

	''' <summary>
	''' While a run is active the first click requests cancellation instead of closing. Once the
	''' worker has finished, a click closes the form.
	''' </summary>
	Private Sub CancelFormButton_Click(sender As Object, e As EventArgs) Handles CancelFormButton.Click

		If Not bw Is Nothing Then
			If bw.IsBusy Then
				bw.CancelAsync()
			Else
				Me.Close()
			End If
		Else
			Me.Close()
		End If
	End Sub

	''' <summary>
	''' AUTO maps to Nothing, and any other item becomes a one-element list holding its Text. The
	''' choice takes effect at the next Start click.
	''' </summary>
	Private Sub ToolStripItem_Click(sender As Object, e As EventArgs)

		If CType(sender, ToolStripMenuItem).Text = "AUTO" Then
			listProtocols = Nothing
		Else
			listProtocols = New List(Of String)
			listProtocols.Add(CType(sender, ToolStripMenuItem).Text)
		End If

	End Sub

	Private Sub StartTestButton_Click(sender As Object, e As EventArgs) Handles StartTestButton.Click
		' The button stays disabled until RunWorkerCompleted re-enables it, which keeps two
		' workers from sharing the form fields at once.
		StartTestButton.Enabled = False

		ProgressIndicator1.CircleColor = Color.Blue
		ProgressIndicator1.Start()

		bw = New System.ComponentModel.BackgroundWorker
		' The handler is chosen from bStressTest at click time, so pressing F12 afterwards does
		' not affect a run already started.
		If bStressTest Then
			AddHandler bw.DoWork, AddressOf bw_DoStressTest
		Else
			AddHandler bw.DoWork, AddressOf bw_DoWork
		End If

		AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
		AddHandler bw.ProgressChanged, AddressOf bw_ProgressChanged

		' Both flags are required here: ReportProgress throws unless WorkerReportsProgress is set,
		' and CancelAsync throws unless WorkerSupportsCancellation is set.
		bw.WorkerReportsProgress = True
		bw.WorkerSupportsCancellation = True

		If Not bw.IsBusy Then
			bw.RunWorkerAsync()
		End If
	End Sub

	''' <summary>
	''' Normal test flow: open and reset the device, read firmware and serial, initialize the link,
	''' then query PIDs, MIL and readiness, stored, pending and permanent codes, freeze frames and
	''' possibly info types. After that it scores the results, uploads them and writes the PDF. Any
	''' nonzero communication result ends the run with that value as e.Result, and a cancel request
	''' is honoured between steps.
	''' </summary>
	Private Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
		Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

		' The fields persist between runs of the same form, so everything is reset here. Without
		' this, a second run would inherit "F" flags and append to the DTC lists and the
		' concatenated VIN, CAL_ID and CVN strings.
		strKOEO = "P"
		strKOER = "P"
		strMILStatus = "P"
		strFaultCodeResult = "P"
		strReadinessResult = "P"
		strOBDResult = "P"
		strOverallResult = "P"

		listDTC.Clear()
		listPendingDTC.Clear()
		listPermanentDTC.Clear()
		strMisfireMonitoringReady = ""
		strFuelSystemMonitoringReady = ""
		strComprehensiveComponentMonitoringReady = ""
		strCatalystMonitoringReady = ""
		strHeatedCatalystMonitoringReady = ""
		strEvaporativeSystemMonitoringReady = ""
		strSecondaryAirSystemMonitoringReady = ""
		strOxygenSensorMonitoringReady = ""
		strOxygenSensorHeaterMonitoringReady = ""
		strEGRandorVVTSystemMonitoringReady = ""
		strDieselNMHCCatalystMonitoringReady = ""
		strDieselNOxAftertreatmentMonitoringReady = ""
		strDieselBoostPressureSystemMonitoringReady = ""
		strDieselExhaustGasSensorMonitoringReady = ""
		strDieselPMFilterMonitoringReady = ""
		strDieselEGRandorVVTSystemMonitoringReady = ""
		strDTC = ""
		strDTCUpload = ""
		strOBDVIN = ""
		strCAL_ID = ""
		strCVN = ""

		' CreateDirectory does nothing if the folder already exists. The folder holds the ini file
		' and serves as the working directory passed to the device object.
		Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")

		' A new device object is created for every run and stored in the shared field.
		' RunWorkerCompleted clears its logs and closes it.
		OtherMethods.myQUAVARIX = New QUAVARIX.WEPIDAD(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX" & "\quavarix.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")
		OtherMethods.myQUAVARIX.Port = OtherMethods.strPort
		OtherMethods.myQUAVARIX.AllowNonBARModes = True

		worker.ReportProgress(0, "Test Running...")

		' The dialogs must run on the UI thread, so Invoke marshals them there and blocks the
		' worker until both are answered. The first dialog shows whatever label text the form
		' already has. Answering No to it sets KOEO to "F", and No to the second sets KOER to "F".
		Me.Invoke(Sub()
			Using frmVisualBox
				If frmVisualBox.ShowDialog() = Windows.Forms.DialogResult.No Then
					strKOEO = "F"
				End If

				frmVisualBox.lblMessage.Text = "Start the engine. Did the MIL turn off after the engine was started?"
				If frmVisualBox.ShowDialog() = Windows.Forms.DialogResult.No Then
					strKOER = "F"
				End If
			End Using
		End Sub)

		' Open must come before any other device call. On failure the method returns early,
		' leaving cleanup to RunWorkerCompleted.
		myCommResult = OtherMethods.myQUAVARIX.Open()

		If myCommResult <> 0 Then
			e.Result = myCommResult
			Exit Sub
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		' The firmware version and serial read next are stored in OtherMethods, where both the
		' upload record and the PDF pick them up.
		Dim responseBool As SGS.Testcom.IDADResponse(Of Boolean) = OtherMethods.myQUAVARIX.Reset()
		If responseBool.CommResult <> 0 Then
			e.Result = responseBool.CommResult
			Exit Sub
		End If

		Dim responseDADFirmwareVersion As SGS.Testcom.IDADResponse(Of String) = OtherMethods.myQUAVARIX.GetFirmwareVersion()
		If responseDADFirmwareVersion.CommResult <> 0 Then
			e.Result = responseDADFirmwareVersion.CommResult
			Exit Sub
		Else
			OtherMethods.strDADFirmwareVersion = responseDADFirmwareVersion.Data
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		Dim responseDADSerial As SGS.Testcom.IDADResponse(Of String) = OtherMethods.myQUAVARIX.GetSerialNumber()
		If responseDADSerial.CommResult <> 0 Then
			e.Result = responseDADSerial.CommResult
			Exit Sub
		Else
			OtherMethods.strDADSerial = responseDADSerial.Data
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		worker.ReportProgress(0, "Connecting...")
		' Passes Nothing for AUTO or the one selected protocol name.
		myCommResult = OtherMethods.myQUAVARIX.Initialize(listProtocols, "")

		If myCommResult <> 0 Then
			e.Result = myCommResult
			Exit Sub
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			' The wait is 2000 for the short requests and is raised to 6000 only around GetDTCs,
			' then restored before the pending and permanent code requests.
			OtherMethods.myQUAVARIX.MaxWaitTime = 2000

			worker.ReportProgress(0, "Getting PIDS")
			OtherMethods.myQUAVARIX.GetPIDS()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			worker.ReportProgress(0, "Getting DTC Count" & vbCrLf & ", MIL," & vbCrLf & "and Readiness")
			OtherMethods.myQUAVARIX.GetDTCCountMILReadiness()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			OtherMethods.myQUAVARIX.MaxWaitTime = 6000

			worker.ReportProgress(0, "Getting DTC's")
			OtherMethods.myQUAVARIX.GetDTCs()

			OtherMethods.myQUAVARIX.MaxWaitTime = 2000
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			worker.ReportProgress(0, "Getting Pending DTC's")
			OtherMethods.myQUAVARIX.GetPendingCodes()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			worker.ReportProgress(0, "Getting Permanent DTC's")
			OtherMethods.myQUAVARIX.GetPermanentCodes()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			worker.ReportProgress(0, "Getting Freeze Frames")
			OtherMethods.myQUAVARIX.GetFreezeFrameData()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			'If CompressionIgnition is not supported, try to get InfoTypes
			Dim bCompressionIgnitionSupported As Boolean = False
			' If any ECU reports compression-ignition monitoring, GetInfoTypes is skipped.
			' TestData then finds no info types 2, 4 or 6, and the VIN dialog opens with an empty
			' VIN.
			For Each kvp As KeyValuePair(Of Byte(), QUAVARIX.clsJ1979) In OtherMethods.myQUAVARIX.dictJ1979Responses
				Dim j1979Response As QUAVARIX.clsJ1979 = kvp.Value
				If j1979Response.CompressionIgnitionMonitoringSupported Then
					bCompressionIgnitionSupported = True
				End If
			Next

			If Not bCompressionIgnitionSupported Then
				worker.ReportProgress(0, "Getting InfoTypes")
				OtherMethods.myQUAVARIX.GetInfoTypes()
			End If

			Dim strVendorLog As String = OtherMethods.myQUAVARIX.VendorLog
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		' TestData must run first because it fills strOBDVIN, which CollectVehicleData shows.
		' CollectVehicleData must run before TestResults because it may change strModelYear, which
		' sets the not-ready limit.
		TestData()
		Me.Invoke(New CollectVehicleDataDelegate(AddressOf Me.CollectVehicleData))

		' A failed result marks MIL, OBD and overall as "F", while not-ready marks readiness, OBD
		' and overall. A vehicle that fails on the MIL therefore keeps readiness at "P".
		Select Case Me.TestResults()
			Case enumTestResult.VehiclePassed
				e.Result = enumTestResult.VehiclePassed
			Case enumTestResult.VehicleFailed
				e.Result = enumTestResult.VehicleFailed
				strMILStatus = "F"
				strOBDResult = "F"
				strOverallResult = "F"
			Case enumTestResult.VehicleNotReady
				e.Result = enumTestResult.VehicleNotReady
				strReadinessResult = "F"
				strOBDResult = "F"
				strOverallResult = "F"
		End Select

		' This only changes the stored overall flag, not e.Result. The screen can still read
		' "Vehicle Passed" while the uploaded record and the PDF show an overall fail.
		If strKOEO = "F" Or strKOER = "F" Then
			'KOEO or KOER = Fail, OverallResult fails
			strOverallResult = "F"
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			worker.ReportProgress(0, "Uploading Results")
			' The PDF is attempted even when the upload fails. Since the later assignment wins, a
			' failure in both steps shows "Error Generating PDF".
			If Not Me.UploadTestResults Then
				'Upload Failed
				e.Result = enumTestResult.UploadError
			End If

			If Not Me.TestResultsToPDF Then
				e.Result = enumTestResult.ErrorCreatingPDF
			End If
		End If
	End Sub

	''' <summary>
	''' Toggled by F12 in frmQuicktest_KeyDown and read when Start is clicked.
	''' </summary>
	Private bStressTest As Boolean = False
	Private strBorderVIN As String = ""

	''' <summary>
	''' Shorter run used in stress mode: the same device setup, always with automatic protocol
	''' selection, then GetPIDSTest. GetInfoTypesTest runs only while no ECU reports the MIL on, and
	''' GetDTCs only when one does. No pass or fail is scored, nothing is uploaded and no PDF is
	''' written.
	''' </summary>
	Private Sub bw_DoStressTest(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
		Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

		strKOEO = "P"
		strKOER = "P"
		strMILStatus = "P"
		strFaultCodeResult = "P"
		strReadinessResult = "P"
		strOBDResult = "P"
		strOverallResult = "P"

		listDTC.Clear()
		strFuelSystemMonitoringReady = ""
		strComprehensiveComponentMonitoringReady = ""
		strCatalystMonitoringReady = ""
		strHeatedCatalystMonitoringReady = ""
		strEvaporativeSystemMonitoringReady = ""
		strSecondaryAirSystemMonitoringReady = ""
		strOxygenSensorMonitoringReady = ""
		strOxygenSensorHeaterMonitoringReady = ""
		strEGRandorVVTSystemMonitoringReady = ""
		strDieselNMHCCatalystMonitoringReady = ""
		strDieselNOxAftertreatmentMonitoringReady = ""
		strDieselBoostPressureSystemMonitoringReady = ""
		strDieselExhaustGasSensorMonitoringReady = ""
		strDieselPMFilterMonitoringReady = ""
		strDieselEGRandorVVTSystemMonitoringReady = ""
		strDTC = ""
		strDTCUpload = ""
		strOBDVIN = ""
		strCAL_ID = ""
		strCVN = ""

		Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")

		OtherMethods.myQUAVARIX = New QUAVARIX.WEPIDAD(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX" & "\quavarix.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")
		OtherMethods.myQUAVARIX.Port = OtherMethods.strPort
		OtherMethods.myQUAVARIX.AllowNonBARModes = True

		worker.ReportProgress(0, " Stress Test Running...")

		myCommResult = OtherMethods.myQUAVARIX.Open()

		If myCommResult <> 0 Then
			e.Result = myCommResult
			Exit Sub
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		Dim responseBool As SGS.Testcom.IDADResponse(Of Boolean) = OtherMethods.myQUAVARIX.Reset()
		If responseBool.CommResult <> 0 Then
			e.Result = responseBool.CommResult
			Exit Sub
		End If

		Dim responseDADFirmwareVersion As SGS.Testcom.IDADResponse(Of String) = OtherMethods.myQUAVARIX.GetFirmwareVersion()
		If responseDADFirmwareVersion.CommResult <> 0 Then
			e.Result = responseDADFirmwareVersion.CommResult
			Exit Sub
		Else
			OtherMethods.strDADFirmwareVersion = responseDADFirmwareVersion.Data
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		Dim responseDADSerial As SGS.Testcom.IDADResponse(Of String) = OtherMethods.myQUAVARIX.GetSerialNumber()
		If responseDADSerial.CommResult <> 0 Then
			e.Result = responseDADSerial.CommResult
			Exit Sub
		Else
			OtherMethods.strDADSerial = responseDADSerial.Data
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		End If

		worker.ReportProgress(0, "Connecting...")
		' This overwrites the menu's choice, and the list stays in place for later normal runs
		' until a protocol menu item is clicked again.
		listProtocols = New List(Of String) From {"AUTO"}
		myCommResult = OtherMethods.myQUAVARIX.Initialize(listProtocols, "")

		If myCommResult <> 0 Then
			e.Result = myCommResult
			Exit Sub
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			OtherMethods.myQUAVARIX.MaxWaitTime = 2000

			worker.ReportProgress(0, "Getting PIDS")
			OtherMethods.myQUAVARIX.GetPIDSTest()
		End If

		If worker.CancellationPending Then
			e.Cancel = True
			Exit Sub
		Else
			Dim j1979Response As QUAVARIX.clsJ1979
			Dim kvp As KeyValuePair(Of Byte(), QUAVARIX.clsJ1979)
			Dim bMILOn = False
			' True if any ECU in the current responses reports the MIL on.
			For Each kvp In OtherMethods.myQUAVARIX.dictJ1979Responses
				j1979Response = kvp.Value
				If j1979Response.MILStatusOn Then
					bMILOn = True
				End If
			Next

			If worker.CancellationPending Then
				e.Cancel = True
				Exit Sub
			Else
				If Not bMILOn Then
					worker.ReportProgress(0, "Getting InfoTypes")
					OtherMethods.myQUAVARIX.GetInfoTypesTest()
				End If
			End If

			If worker.CancellationPending Then
				e.Cancel = True
				Exit Sub
			Else
				' The responses are scanned again after the info-type request. bMILOn is never
				' reset to False, so this scan can only turn it on.
				For Each kvp In OtherMethods.myQUAVARIX.dictJ1979Responses
					j1979Response = kvp.Value
					If j1979Response.MILStatusOn Then
						bMILOn = True
					End If
				Next

				' e.Result is never set on success. RunWorkerCompleted then matches neither result
				' type and leaves the last progress text, "MIL ON!" or "Finished", on screen.
				If bMILOn Then
					worker.ReportProgress(0, "Getting DTC's")
					OtherMethods.myQUAVARIX.GetDTCs()

					worker.ReportProgress(0, "MIL ON!")

				Else
					worker.ReportProgress(0, "Finished")
				End If
				Dim strVendorLog As String = OtherMethods.myQUAVARIX.VendorLog
			End If
		End If
	End Sub

	''' <summary>
	''' BackgroundWorker raises this on the thread that started it, here the UI thread, so the
	''' control can be updated directly. The percentage is always 0, and only the UserState string
	''' is shown.
	''' </summary>
	Private Sub bw_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
		ProgressIndicator1.Text = CType(e.UserState, String)
	End Sub

	''' <summary>
	''' The checks run in order: an exception first, then cancellation, then the result's type. Both
	''' result enums use 0, so the branch has to go by type, not value. For example, a boxed
	''' CommunicationResult 0 never reaches the enumTestResult cases.
	''' </summary>
	Private Sub bw_RunWorkerCompleted(ByVal sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

		ProgressIndicator1.Stop()

		If e.Error IsNot Nothing Then
			ProgressIndicator1.Text = e.Error.Message
		ElseIf e.Cancelled Then
			' The user cancelled the operation
			Dim strVendorLog As String = OtherMethods.myQUAVARIX.VendorLog
			ProgressIndicator1.Text = "Test Aborted"
		ElseIf TypeOf (e.Result) Is enumTestResult Then
			Select Case e.Result
				Case enumTestResult.VehiclePassed
					ProgressIndicator1.Text = "Vehicle Passed"
					ProgressIndicator1.CircleColor = Color.Green
				Case enumTestResult.VehicleFailed
					ProgressIndicator1.Text = "Vehicle Failed"
					ProgressIndicator1.CircleColor = Color.Red
				Case enumTestResult.VehicleNotReady
					' The not-ready text comes from the resource lookup, the same source the PDF
					' uses for its overall field.
					ProgressIndicator1.Text = Resources.GetValue(ResourceName.NOT_READY_RESULT)
					ProgressIndicator1.CircleColor = Color.Yellow
				Case enumTestResult.DADError
					ProgressIndicator1.Text = "An DAD Error occurred"
				Case enumTestResult.UploadError
					ProgressIndicator1.Text = "Error Uploading Test Results"
				Case enumTestResult.ErrorCreatingPDF
					ProgressIndicator1.Text = "Error Generating PDF"
			End Select
		ElseIf TypeOf (e.Result) Is SGS.Testcom.CommunicationResult Then
			Dim strVendorLog As String = OtherMethods.myQUAVARIX.VendorLog
			Select Case e.Result
				Case SGS.Testcom.CommunicationResult.DADError
					ProgressIndicator1.Text = "An DAD Error occurred"
				Case SGS.Testcom.CommunicationResult.DADNotConnected
					ProgressIndicator1.Text = "The DAD is not connected"
				Case SGS.Testcom.CommunicationResult.DADTimeOut
					ProgressIndicator1.Text = "The DAD Timed Out"
				Case SGS.Testcom.CommunicationResult.Generic_Port_Error
					ProgressIndicator1.Text = "Error opening port"
				Case SGS.Testcom.CommunicationResult.InvalidDataFromVehicle
					ProgressIndicator1.Text = "The Vehicle Returned Invalid Data"
				Case SGS.Testcom.CommunicationResult.NoSupportedModes
					ProgressIndicator1.Text = "The Vehicle Returned No Supported"
				Case SGS.Testcom.CommunicationResult.PortInUse
					ProgressIndicator1.Text = "The Communications Port is in use"
				Case SGS.Testcom.CommunicationResult.VehicleError
					ProgressIndicator1.Text = "A Vehicle Error Occurred."
				Case SGS.Testcom.CommunicationResult.VehicleNotConnected
					ProgressIndicator1.Text = "The Vehicle is not connected."
				Case SGS.Testcom.CommunicationResult.VehicleTimeout
					ProgressIndicator1.Text = "The Vehicle Timed Out."
			End Select
		End If

		' Runs on every completion, including errors and cancellation, so the port opened by the
		' worker is released before the next run.
		If Not OtherMethods.myQUAVARIX Is Nothing Then
			OtherMethods.myQUAVARIX.ClearLogs()
			OtherMethods.myQUAVARIX.Close()
		End If

		StartTestButton.Enabled = True
	End Sub

	''' <summary>
	''' Merges every ECU's response into the form fields. Any stored DTC on any ECU sets the
	''' fault-code flag to "F". Info type 2 feeds strOBDVIN, 4 feeds strCAL_ID and 6 feeds strCVN,
	''' each prefixed with the ECU bytes as hex. For example, ECU bytes {&amp;H07, &amp;HE8} give
	''' the prefix "07E8:".
	''' </summary>
	Private Sub TestData()
		Dim response As QUAVARIX.clsJ1979
		Dim keyValuePair As KeyValuePair(Of Byte(), QUAVARIX.clsJ1979)

		For Each keyValuePair In OtherMethods.myQUAVARIX.dictJ1979Responses
			response = keyValuePair.Value

			For Each kvp As KeyValuePair(Of String, String) In response.dictDTC
				listDTC.Add(kvp.Key & " - " & kvp.Value)
				strDTCUpload &= kvp.Key & " "
				strFaultCodeResult = "F"
			Next

			For Each kvp As KeyValuePair(Of String, String) In response.dictPendingDTC
				listPendingDTC.Add(kvp.Key & " - " & kvp.Value)
			Next

			For Each kvp As KeyValuePair(Of String, String) In response.dictPermanentDTC
				listPermanentDTC.Add(kvp.Key & " - " & kvp.Value)
			Next

			If response.dictSupportedInfoTypes.ContainsKey(2) Then
				strOBDVIN &= BitConverter.ToString(response.ECU).Replace("-", "") & ":" & response.dictSupportedInfoTypes.Item(2).Value
			End If

			If response.dictSupportedInfoTypes.ContainsKey(4) Then
				strCAL_ID &= BitConverter.ToString(response.ECU).Replace("-", "") & ":" & response.dictSupportedInfoTypes.Item(4).Value
			End If

			If response.dictSupportedInfoTypes.ContainsKey(6) Then
				strCVN &= BitConverter.ToString(response.ECU).Replace("-", "") & ":" & response.dictSupportedInfoTypes.Item(6).Value
			End If
		Next
	End Sub

	''' <summary>
	''' Starts at passed and scores the ECUs in turn. An ECU with the MIL on sets failed, which
	''' later ECUs cannot undo. intNotReadyCount is declared outside the loop, so not-ready monitors
	''' add up across ECUs: two ECUs with one not-ready catalyst each give a count of 2.
	''' </summary>
	Private Function TestResults() As enumTestResult
		Dim response As QUAVARIX.clsJ1979
		Dim keyValuePair As KeyValuePair(Of Byte(), QUAVARIX.clsJ1979)
		Dim intNotReadyCount = 0
		Dim testResult = enumTestResult.VehiclePassed

		For Each keyValuePair In OtherMethods.myQUAVARIX.dictJ1979Responses
			response = keyValuePair.Value

			If response.MILStatusOn Then testResult = enumTestResult.VehicleFailed

			'MonitoringReadinessFields
			If response.MisfireMonitoringSupported Then
				' Misfire, fuel system and comprehensive component are recorded as "Y" or "N" but
				' never add to intNotReadyCount.
				strMisfireMonitoringReady = "N"
				If response.MisfireMonitoringReady = True Then
					strMisfireMonitoringReady = "Y"
				End If
			End If

			If response.FuelSystemMonitoringSupported Then
				strFuelSystemMonitoringReady = "N"
				If response.FuelSystemMonitoringReady = True Then
					strFuelSystemMonitoringReady = "Y"
				End If
			End If

			If response.ComprehensiveComponentMonitoringSupported Then
				strComprehensiveComponentMonitoringReady = "N"
				If response.ComprehensiveComponentMonitoringReady = True Then
					strComprehensiveComponentMonitoringReady = "Y"
				End If
			End If

			If response.CatalystMonitoringSupported = True Then
				' Each counted monitor starts at "Y" when supported and drops to "N", adding one
				' to the count, when not ready. When several ECUs report the same monitor, the
				' last ECU's value is kept.
				strCatalystMonitoringReady = "Y"
				If response.CatalystMonitoringReady = False Then
					strCatalystMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselNMHCCatalystMonitoringSupported = True Then
				strDieselNMHCCatalystMonitoringReady = "Y"
				If response.DieselNMHCCatalystMonitoringReady = False Then
					strDieselNMHCCatalystMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.HeatedCatalystMonitoringSupported = True Then
				strHeatedCatalystMonitoringReady = "Y"
				If response.HeatedCatalystMonitoringReady = False Then
					strHeatedCatalystMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselNOxAftertreatmentMonitoringSupported = True Then
				strDieselNOxAftertreatmentMonitoringReady = "Y"
				If response.DieselNOxAftertreatmentMonitoringReady = False Then
					strDieselNOxAftertreatmentMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.EvaporativeSystemMonitoringSupported = True Then
				strEvaporativeSystemMonitoringReady = "Y"
				If response.EvaporativeSystemMonitoringReady = False Then
					strEvaporativeSystemMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.SecondaryAirSystemMonitoringSupported = True Then
				strSecondaryAirSystemMonitoringReady = "Y"
				If response.SecondaryAirSystemMonitoringReady = False Then
					strSecondaryAirSystemMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselBoostPressureSystemMonitoringSupported = True Then
				strDieselBoostPressureSystemMonitoringReady = "Y"
				If response.DieselBoostPressureSystemMonitoringReady = False Then
					strDieselBoostPressureSystemMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.OxygenSensorMonitoringSupported = True Then
				strOxygenSensorMonitoringReady = "Y"
				If response.OxygenSensorMonitoringReady = False Then
					strOxygenSensorMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselExhaustGasSensorMonitoringSupported = True Then
				strDieselExhaustGasSensorMonitoringReady = "Y"
				If response.DieselExhaustGasSensorMonitoringReady = False Then
					strDieselExhaustGasSensorMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.OxygenSensorHeaterMonitoringSupported = True Then
				strOxygenSensorHeaterMonitoringReady = "Y"
				If response.OxygenSensorHeaterMonitoringReady = False Then
					strOxygenSensorHeaterMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselPMFilterMonitoringSupported = True Then
				strDieselPMFilterMonitoringReady = "Y"
				If response.DieselPMFilterMonitoringReady = False Then
					strDieselPMFilterMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.EGRandorVVTSystemMonitoringSupported = True Then
				strEGRandorVVTSystemMonitoringReady = "Y"
				If response.EGRandorVVTSystemMonitoringReady = False Then
					strEGRandorVVTSystemMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			If response.DieselEGRandorVVTSystemMonitoringSupported = True Then
				strDieselEGRandorVVTSystemMonitoringReady = "Y"
				If response.DieselEGRandorVVTSystemMonitoringReady = False Then
					strDieselEGRandorVVTSystemMonitoringReady = "N"
					intNotReadyCount += 1
				End If
			End If

			' A model year above 2001 allows one not-ready monitor, and 2001 or earlier allows
			' two. With the default "2001", a count of 3 gives not-ready. With "2005", a count of
			' 2 already does. A failed result is never downgraded to not-ready.
			If CInt(strModelYear) > 2001 Then
				If intNotReadyCount > 1 Then
					If testResult <> enumTestResult.VehicleFailed Then
						testResult = enumTestResult.VehicleNotReady
					End If
				End If
			Else
				If intNotReadyCount > 2 Then
					If testResult <> enumTestResult.VehicleFailed Then
						testResult = enumTestResult.VehicleNotReady
					End If
				End If
			End If
		Next


		Return testResult
	End Function

	'=========================================================================
	'VehiclData Collection should be handled differently by product.
	'This is just a sample implementation to show how the VehicleData flows.
	' ====================================================================================================
	Delegate Sub CollectVehicleDataDelegate()
	''' <summary>
	''' Called on the UI thread through Invoke from the worker. It first asks the user to confirm
	''' the VIN read from the vehicle, then shows the vehicle data form. Both forms are disposed at
	''' the end of the Using blocks.
	''' </summary>
	Public Sub CollectVehicleData()


		Using frmVehicleData
			Using frmVisualBox
				Dim bVINCorrect As Boolean
				Try
					' Takes the text after the last colon, which is the VIN of the last ECU that
					' reported one. For example, "07E8:AAA07E9:BBB" gives "BBB". With no colon,
					' LastIndexOf returns -1, so the whole string is kept, which is "" after the
					' reset.
					strVIN = strOBDVIN.Substring(strOBDVIN.LastIndexOf(":") + 1)
				Catch ex As Exception
					strVIN = ""
				End Try

				With frmVisualBox
					Dim response As DialogResult
					bVINCorrect = False
					.lblMessage.Text = "VIN: " & strVIN & vbCrLf & "Is this VIN Correct?"
					response = .ShowDialog()

					' Only Yes pre-fills the VIN box. Any other answer leaves the box as the form
					' already has it.
					If response = Windows.Forms.DialogResult.Yes Then
						frmVehicleData.txtVIN.Text = strVIN
					End If
				End With
			End Using

			' Only OK copies the four values back. Otherwise strVIN keeps the OBD VIN, and make,
			' model and year keep the values they already had.
			If frmVehicleData.ShowDialog() = Windows.Forms.DialogResult.OK Then
				strVIN = frmVehicleData.VIN
				strMake = frmVehicleData.Make
				strModel = frmVehicleData.Model
				strModelYear = frmVehicleData.ModelYear
			End If
		End Using
	End Sub

	''' <summary>
	''' These options stop the JIT from inlining or optimizing this method.
	''' </summary>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
	Private Function UploadTestResults() As Boolean
		Try
			' The binding is configured in code, with five-minute open, close and send timeouts, a
			' ten-minute receive timeout and replies capped at 2,000,000 bytes.
			Dim binding As New ServiceModel.WSHttpBinding With {
				.Name = "WSHttpBinding_IWEPDADLoggingService",
				.CloseTimeout = New TimeSpan(0, 5, 0),
				.OpenTimeout = New TimeSpan(0, 5, 0),
				.ReceiveTimeout = New TimeSpan(0, 10, 0),
				.SendTimeout = New TimeSpan(0, 5, 0),
				.BypassProxyOnLocal = False,
				.TransactionFlow = False,
				.HostNameComparisonMode = ServiceModel.HostNameComparisonMode.StrongWildcard,
				.MaxBufferPoolSize = 524288,
				.MaxReceivedMessageSize = 2000000,
				.MessageEncoding = ServiceModel.WSMessageEncoding.Text,
				.TextEncoding = New System.Text.UTF8Encoding(),
				.UseDefaultWebProxy = True,
				.AllowCookies = False
			}
			Dim bindingReaderQuotas As New Xml.XmlDictionaryReaderQuotas() With {
				.MaxDepth = 32,
				.MaxStringContentLength = 524288,
				.MaxArrayLength = 16384,
				.MaxBytesPerRead = 4096,
				.MaxNameTableCharCount = 16384
			}
			binding.ReaderQuotas = bindingReaderQuotas
			binding.Security.Mode = ServiceModel.SecurityMode.None

			Dim endpointHttp As New ServiceModel.EndpointAddress(New Uri("http://logging-service.example/DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc?wsdl"), ServiceModel.EndpointIdentity.CreateDnsIdentity("localhost"))

			QUAVARIXLogService = New DADServiceReferences.QUAVARIXLoggingServiceClient(binding, endpointHttp)

			' The session key ties this record to the device's communication log for the run.
			myQuickTestRecord.CommLog_SessionKey = OtherMethods.myQUAVARIX.guidSessionKey
			myQuickTestRecord.TestTime = Now
			myQuickTestRecord.DADSerial = OtherMethods.strDADSerial
			myQuickTestRecord.DADFirmwareVersion = OtherMethods.strDADFirmwareVersion
			myQuickTestRecord.DLLVersion = ""
			myQuickTestRecord.TrayAppVersion = Application.ProductVersion.ToString
			myQuickTestRecord.VIN = strVIN
			' CInt throws for a year that is not numeric. The Catch below then returns False, and
			' the run reports an upload error.
			myQuickTestRecord.ModelYear = CInt(strModelYear)
			myQuickTestRecord.Make = strMake
			myQuickTestRecord.Model = strModel
			myQuickTestRecord.KOEO = strKOEO
			myQuickTestRecord.KOER = strKOER
			myQuickTestRecord.MILStatus = strMILStatus
			myQuickTestRecord.FaultCodeResult = strFaultCodeResult
			myQuickTestRecord.ReadinessResult = strReadinessResult
			myQuickTestRecord.OBDResult = strOBDResult
			myQuickTestRecord.OverallResult = strOverallResult

			'MonitoringReadinessFields
			myQuickTestRecord.MisfireMonitoringReady = strMisfireMonitoringReady
			' Only these ten monitor fields go into the record. The diesel monitor fields affect
			' the not-ready count but are neither uploaded nor printed.
			myQuickTestRecord.FuelSystemMonitoringReady = strFuelSystemMonitoringReady
			myQuickTestRecord.ComprehensiveComponentMonitoringReady = strComprehensiveComponentMonitoringReady
			myQuickTestRecord.CatalystMonitoringReady = strCatalystMonitoringReady
			myQuickTestRecord.HeatedCatalystMonitoringReady = strHeatedCatalystMonitoringReady
			myQuickTestRecord.EvaporativeSystemMonitoringReady = strEvaporativeSystemMonitoringReady
			myQuickTestRecord.SecondayAirSystemMonitoringReady = strSecondaryAirSystemMonitoringReady
			myQuickTestRecord.OxygenSensorMonitoringReady = strOxygenSensorMonitoringReady
			myQuickTestRecord.OxygenSensorHeaterMonitoringReady = strOxygenSensorHeaterMonitoringReady
			myQuickTestRecord.EGRandorVVTSystemMonitoringReady = strEGRandorVVTSystemMonitoringReady

			myQuickTestRecord.DTC = strDTCUpload
			myQuickTestRecord.OBDVIN = strOBDVIN
			myQuickTestRecord.CAL_ID = strCAL_ID
			myQuickTestRecord.CVN = strCVN

			' The method's result is whatever the service returns, so a service that rejects the
			' record produces the same upload error as a network failure.
			Return QUAVARIXLogService.UploadQuickTest(myQuickTestRecord)

		Catch ex As Exception
			' Any exception, whether from building the client, converting the year or the call
			' itself, makes the method return False.
			Dim exMessage As String = ""
			Do Until ex Is Nothing
				exMessage &= vbCrLf & ex.Message
				ex = ex.InnerException
			Loop
			Return False
		End Try
	End Function

	''' <summary>
	''' Opens the report template from the Data folder in modify mode, writes the results into its
	''' form fields, locks form filling and editing, and saves a new timestamped file in the user's
	''' Personal folder. It then opens that file with the system viewer. It returns False if the
	''' template cannot be opened or if anything fails while filling, saving or opening the file.
	''' </summary>
	Private Function TestResultsToPDF() As Boolean
		Dim report = New PdfSharp.Pdf.PdfDocument
		' The fallback font resolver is a global PdfSharp setting, and it is set before any field
		' text is written.
		PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
		Try
			' The template's file name comes from the resources, so a missing or renamed file
			' shows the message box and returns False without touching any field.
			report = PdfSharp.Pdf.IO.PdfReader.Open(Application.StartupPath & "\Data\" & Resources.GetValue(ResourceName.VIR), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
		Catch ex As Exception
			MsgBox("Error opening VIR.pdf")
			Return False
		End Try

		'Populate the Fields
		Try
			' Makes sure that all field have an appearance created by PDFsharp for existing viewers.
			If Not report.AcroForm.Elements.ContainsKey("/NeedAppearances") Then
				' Setting NeedAppearances asks viewers to draw the field values themselves, so the
				' text set below is visible without generated appearance streams.
				report.AcroForm.Elements.Add("/NeedAppearances", New PdfSharp.Pdf.PdfBoolean(True))
			End If

			Dim tfPDFField As PdfSharp.Pdf.AcroForms.PdfTextField
			Dim pdfString As PdfSharp.Pdf.PdfString

			' Fields such as VIN, Make, Model and Year are used without a null check. If the
			' template lacks one of them, the exception is caught below and the method returns
			' False.
			tfPDFField = report.AcroForm.Fields("VIN")
			pdfString = New PdfSharp.Pdf.PdfString(strVIN)
			tfPDFField.Value = pdfString

			tfPDFField = report.AcroForm.Fields("Make")
			pdfString = New PdfSharp.Pdf.PdfString(strMake)
			tfPDFField.Value = pdfString

			tfPDFField = report.AcroForm.Fields("Model")
			pdfString = New PdfSharp.Pdf.PdfString(strModel)
			tfPDFField.Value = pdfString

			tfPDFField = report.AcroForm.Fields("Year")
			pdfString = New PdfSharp.Pdf.PdfString(strModelYear)
			tfPDFField.Value = pdfString

			Dim rbPDFField As PdfSharp.Pdf.AcroForms.PdfTextField
			rbPDFField = report.AcroForm.Fields("KOEO")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strKOEO = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			rbPDFField.Value = pdfString

			rbPDFField = report.AcroForm.Fields("KOER")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strKOER = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			rbPDFField.Value = pdfString

			rbPDFField = report.AcroForm.Fields("MIL")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strMILStatus = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			rbPDFField.Value = pdfString

			rbPDFField = report.AcroForm.Fields("FaultCodes")
			' This verdict depends on listDTC being empty, which matches strFaultCodeResult
			' because TestData sets "F" exactly when it adds a DTC.
			pdfString = New PdfSharp.Pdf.PdfString(IIf(listDTC.Count = 0, Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			rbPDFField.Value = pdfString


			rbPDFField = report.AcroForm.Fields("Readiness")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strReadinessResult = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			rbPDFField.Value = pdfString

			' The stored, pending and permanent codes are combined into one multi-line text, one
			' code per line. Pending entries get " (Pending)" and permanent entries "
			' (Permanent)". Blank entries are skipped.
			Dim strDTC = ""
			For Each strDTCItem As String In listDTC
				If Not String.IsNullOrWhiteSpace(strDTCItem) Then
					strDTC &= strDTCItem & vbCrLf
				End If
			Next

			For Each strDTCItem As String In listPendingDTC
				If Not String.IsNullOrWhiteSpace(strDTCItem) Then
					strDTC &= strDTCItem & " (Pending)" & vbCrLf
				End If
			Next

			For Each strDTCItem As String In listPermanentDTC
				If Not String.IsNullOrWhiteSpace(strDTCItem) Then
					strDTC &= strDTCItem & " (Permanent)" & vbCrLf
				End If
			Next

			rbPDFField = report.AcroForm.Fields("DTCCodes")
			pdfString = New PdfSharp.Pdf.PdfString(strDTC)
			rbPDFField.Value = pdfString

			' An empty monitor value means no ECU supported that monitor, so the field keeps the
			' template's content. A missing field is tolerated here.
			If Not String.IsNullOrWhiteSpace(strMisfireMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("Misfire")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strMisfireMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strFuelSystemMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("Fuel")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strFuelSystemMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strComprehensiveComponentMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("CompComp")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strComprehensiveComponentMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strCatalystMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("Cat")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strCatalystMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strHeatedCatalystMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("HeatedCat")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strHeatedCatalystMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strEvaporativeSystemMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("Evap")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strEvaporativeSystemMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strSecondaryAirSystemMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("SecAir")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strSecondaryAirSystemMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strOxygenSensorMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("O2")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strOxygenSensorMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strOxygenSensorHeaterMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("O2Heater")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strOxygenSensorHeaterMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If

			If Not String.IsNullOrWhiteSpace(strEGRandorVVTSystemMonitoringReady) Then
				rbPDFField = report.AcroForm.Fields("EGR")
				pdfString = New PdfSharp.Pdf.PdfString(IIf(strEGRandorVVTSystemMonitoringReady = "Y", Resources.GetValue(ResourceName.READY), Resources.GetValue(ResourceName.NOT_READY)))
				If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString
			End If


			rbPDFField = report.AcroForm.Fields("OBDResult")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strOBDResult = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			If rbPDFField IsNot Nothing Then rbPDFField.Value = pdfString

			' The pass or fail text is replaced by the not-ready text whenever readiness failed. A
			' not-ready vehicle therefore never shows plain FAIL for the overall result.
			rbPDFField = report.AcroForm.Fields("OveallResult")
			pdfString = New PdfSharp.Pdf.PdfString(IIf(strOverallResult = "P", Resources.GetValue(ResourceName.PASS), Resources.GetValue(ResourceName.FAIL)))
			If strReadinessResult = "F" Then
				pdfString = New PdfSharp.Pdf.PdfString(Resources.GetValue(ResourceName.NOT_READY_RESULT))
			End If
			rbPDFField.Value = pdfString

			tfPDFField = report.AcroForm.Fields("DADSerial")
			pdfString = New PdfSharp.Pdf.PdfString(OtherMethods.strDADSerial)	'DADSerial
			tfPDFField.Value = pdfString


			tfPDFField = report.AcroForm.Fields("Version")
			pdfString = New PdfSharp.Pdf.PdfString(Application.ProductVersion.ToString())
			tfPDFField.Value = pdfString

			' Setting an owner password and clearing these permissions applies the restrictions
			' when the document is saved.
			Dim securitySettings = report.SecuritySettings
			securitySettings.PermitFormsFill = False
			securitySettings.PermitModifyDocument = False
			securitySettings.OwnerPassword = "OWNER_PASSWORD_PLACEHOLDER"


			' The timestamp runs from year to milliseconds, 17 digits in all, so two reports saved
			' in the same second still get different names.
			Dim filename As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & Path.DirectorySeparatorChar & "Report-" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & ".pdf"

			report.Save(filename)

			' On Unix the file is opened through xdg-open with the path in quotes. Elsewhere
			' Process.Start opens it with the program associated with PDF files.
			If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", """" & filename & """") Else Process.Start(filename)

		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' The values are what the worker returns as e.Result. RunWorkerCompleted tells them apart from
	''' CommunicationResult by type, because both enums use 0.
	''' </summary>
	Private Enum enumTestResult
		VehiclePassed = 0
		VehicleFailed = 1
		VehicleNotReady = 3
		DADError = 4
		UploadError = 5
		ErrorCreatingPDF = 6
	End Enum

End Class
