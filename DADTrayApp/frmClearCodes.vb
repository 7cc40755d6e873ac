' Connects to a QUAVARIX diagnostic device on a background thread, clears the vehicle's stored
' trouble codes, and shows the outcome on a progress indicator. The start button builds a fresh
' BackgroundWorker and wires its three handlers. The worker runs open, reset, firmware query,
' serial query, initialize and clear in that order, and stops at the first step that fails.
' Between steps it checks for a cancellation request. The completed handler turns either a step's
' CommunicationResult or an enumTestResult into status text, and then clears the device logs and
' closes the device.
Imports System.ComponentModel
Imports SGS.Testcom
Imports QUAVARIX
Public Class frmClearCodes
#Region "Variables"
    ''' <summary>
    ''' Holds the last result of Open or Initialize. It is written on the worker thread.
    ''' </summary>
    Dim myCommResult As CommunicationResult = CommunicationResult.Success
    ''' <summary>
    ''' Values after VehicleNotReady = 3 continue from it, so DADError is 4, UploadError 5 and
    ''' ErrorCreatingPDF 6. In this class only VehiclePassed and VehicleFailed are ever produced.
    ''' </summary>
    Private Enum enumTestResult
        VehiclePassed
        VehicleFailed
        VehicleNotReady = 3
        DADError
        UploadError
        ErrorCreatingPDF
    End Enum
    Public Delegate Sub CollectVehicleDataDelegate()
    ''' <summary>
    ''' A new worker replaces this on every start click, and its handlers are attached with
    ''' AddHandler.
    ''' </summary>
    Private WithEvents bw As System.ComponentModel.BackgroundWorker
#End Region

#Region "Form Events"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = My.Resources.TrayIcon
    End Sub
    ''' <summary>
    ''' Closing only requests cancellation. The worker notices the request at its next check, so a
    ''' device call already running still finishes.
    ''' </summary>
    Private Sub frmClearCodes_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If (bw IsNot Nothing) Then
            bw.CancelAsync()
        End If
    End Sub

#End Region

#Region "Control Events"
    ''' <summary>
    ''' While a run is in progress, this click only requests cancellation and leaves the form open.
    ''' Otherwise it closes the form.
    ''' </summary>
    Private Sub CancelFormButton_Click(sender As Object, e As EventArgs)
        If (bw IsNot Nothing) Then
            If (bw.IsBusy) Then
                bw.CancelAsync()
            Else
                Me.Close()
            End If
        Else
            Me.Close()
        End If

    End Sub
    Private Sub StartTestButton_Click(sender As Object, e As EventArgs) Handles StartTestButton.Click
        ' Disabling the button blocks a second run until bw_RunWorkerCompleted enables it again.
        StartTestButton.Enabled = False
        ProgressIndicator1.CircleColor = System.Drawing.Color.Blue
        ProgressIndicator1.Start()
        bw = New System.ComponentModel.BackgroundWorker()
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        AddHandler bw.ProgressChanged, AddressOf bw_ProgressChanged
        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True
        ' The worker was created just above, so it is never busy here.
        If (Not bw.IsBusy) Then
            bw.RunWorkerAsync()
        End If
    End Sub
#End Region

#Region "BackgroundWorker Events"
    Private Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
        ' The folder must exist before the device object is given an ini path inside it.
        ' CreateDirectory does nothing if the folder is already there.
        System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")
        myQUAVARIX = New WEPIDAD(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX\quavarix.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")
        myQUAVARIX.Port = strPort
        myQUAVARIX.AllowNonBARModes = True
        ' The percentage is always 0. Only the UserState text matters, and bw_ProgressChanged
        ' shows it on the UI thread.
        bw.ReportProgress(0, "Connecting...")
        myCommResult = myQUAVARIX.Open()
        ' Each step follows the same pattern: a non-success CommunicationResult becomes e.Result
        ' and the remaining steps are skipped. The completed handler tells the two result kinds
        ' apart by their type.
        If myCommResult <> CommunicationResult.Success Then
            e.Result = myCommResult
        Else
            If bw.CancellationPending Then
                e.Cancel = True
            Else
                Dim ResetResult = myQUAVARIX.Reset()
                If ResetResult.CommResult <> CommunicationResult.Success Then
                    e.Result = ResetResult.CommResult
                Else
                    Dim FirmwareResult As IDADResponse(Of String) = myQUAVARIX.GetFirmwareVersion
                    If FirmwareResult.CommResult <> CommunicationResult.Success Then
                        e.Result = FirmwareResult.CommResult
                    Else
                        ' The firmware version and serial number are kept in shared variables for
                        ' use outside this worker.
                        strDADFirmwareVersion = FirmwareResult.Data
                        If bw.CancellationPending Then
                            e.Cancel = True
                        Else
                            Dim SerialNumberResult As IDADResponse(Of String) = myQUAVARIX.GetSerialNumber
                            If SerialNumberResult.CommResult <> CommunicationResult.Success Then
                                e.Result = SerialNumberResult.CommResult
                            Else
                                strDADSerial = SerialNumberResult.Data
                                If bw.CancellationPending Then
                                    e.Cancel = True
                                Else
                                    bw.ReportProgress(0, "Connecting...")
                                    myCommResult = myQUAVARIX.Initialize(Nothing, "")
                                    If myCommResult <> CommunicationResult.Success Then
                                        e.Result = myCommResult
                                    Else
                                        If bw.CancellationPending Then
                                            e.Cancel = True
                                        Else
                                            bw.ReportProgress(0, "Clearing DTCS")
                                            ' The Boolean from ClearDTCs is mapped to
                                            ' VehiclePassed or VehicleFailed.
                                            If myQUAVARIX.ClearDTCs Then
                                                e.Result = enumTestResult.VehiclePassed
                                            Else
                                                e.Result = enumTestResult.VehicleFailed
                                            End If

                                            ' A cancellation requested during the clear still
                                            ' marks the run as cancelled. The completed handler
                                            ' then shows "Test Aborted" even if the codes were
                                            ' already cleared.
                                            If bw.CancellationPending Then
                                                e.Cancel = True
                                            Else

                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub bw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        ' UserState is an Object, and it is converted implicitly to the label text.
        ProgressIndicator1.Text = e.UserState
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. The order of checks matters: an exception comes first, then
    ''' cancellation, and only then is e.Result read.
    ''' </summary>
    Private Sub bw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ProgressIndicator1.Stop()
        ' An exception thrown in DoWork arrives here instead of a result. This branch shows its
        ' message and still closes the device below.
        If e.Error IsNot Nothing Then
            ProgressIndicator1.Text = e.Error.Message
        ElseIf e.Cancelled Then
            Dim myVendorLog As String = myQUAVARIX.VendorLog
            ProgressIndicator1.Text = "Test Aborted"
        Else
            ' For example, a failed ClearDTCs gives VehicleFailed (1), which shows "Error" in red.
            ' DADError, UploadError and ErrorCreatingPDF change only the text, so the circle stays
            ' blue from the start click.
            If TypeOf e.Result Is enumTestResult Then
                Select Case e.Result
                    Case enumTestResult.VehiclePassed
                        ProgressIndicator1.Text = "Success"
                        ProgressIndicator1.CircleColor = System.Drawing.Color.Green
                    Case enumTestResult.VehicleFailed
                        ProgressIndicator1.Text = "Error"
                        ProgressIndicator1.CircleColor = System.Drawing.Color.Red
                    Case enumTestResult.DADError
                        ProgressIndicator1.Text = "An DAD Error occurred"
                    Case enumTestResult.UploadError
                        ProgressIndicator1.Text = "Error Uploading Test Results"
                    Case enumTestResult.ErrorCreatingPDF
                        ProgressIndicator1.Text = "Error Generating PDF"
                End Select
            ElseIf TypeOf e.Result Is CommunicationResult Then
                Dim myVendorLog As String = myQUAVARIX.VendorLog
                ' Only non-success values reach this point, because DoWork stores a
                ' CommunicationResult only when a step fails.
                Select Case e.Result
                    Case CommunicationResult.DADError
                        ProgressIndicator1.Text = "An DAD Error occurred"
                    Case CommunicationResult.DADNotConnected
                        ProgressIndicator1.Text = "The DAD is not connected"
                    Case CommunicationResult.DADTimeOut
                        ProgressIndicator1.Text = "The DAD Timed Out"
                    Case CommunicationResult.Generic_Port_Error
                        ProgressIndicator1.Text = "Error opening port"
                    Case CommunicationResult.InvalidDataFromVehicle
                        ProgressIndicator1.Text = "The Vehicle Returned Invalid Data"
                    Case CommunicationResult.NoSupportedModes
                        ProgressIndicator1.Text = "The Vehicle Returned No Supported"
                    Case CommunicationResult.PortInUse
                        ProgressIndicator1.Text = "The Communications Port is in use"
                    Case CommunicationResult.VehicleError
                        ProgressIndicator1.Text = "A Vehicle Error Occurred."
                    Case CommunicationResult.VehicleNotConnected
                        ProgressIndicator1.Text = "The Vehicle is not connected."
                    Case CommunicationResult.VehicleTimeout
                        ProgressIndicator1.Text = "The Vehicle Timed Out."
                End Select
            End If
        End If
        ' The device object can be Nothing if DoWork threw before creating it. In every other
        ' outcome, including cancellation and errors, the logs are cleared and the device is
        ' closed here.
        If (myQUAVARIX IsNot Nothing) Then
            myQUAVARIX.ClearLogs()
            myQUAVARIX.Close()
        End If
        ' Lets the user start another run. That run creates a new worker and a new device object.
        StartTestButton.Enabled = True
    End Sub

#End Region
End Class
