' Runs the DAD self-test on a BackgroundWorker and shows its progress and outcome on
' ProgressIndicator1. StartTestButton_Click builds the worker. bw_DoWork opens the port, then
' calls Reset, GetFirmwareVersion, GetSerialNumber and SelfTest in that order. It stops at the
' first call whose CommResult is not Success and puts that CommunicationResult in e.Result, or
' puts the SelfTestResult there when every call succeeds. bw_RunWorkerCompleted tells the two
' result types apart, copies the per-protocol flags and names from myQUAVARIX into this form's
' public fields, then clears logs, closes the device and re-enables the button.
Imports System.ComponentModel
Imports QUAVARIX


Public Class frmSelfTest
    ''' <summary>
    ''' These public result fields are set only when a run ends with a SelfTestResult, so after a
    ''' failed or cancelled run they keep the previous run's values, or their defaults.
    ''' </summary>
    Public SelfTestVoltage As Decimal
    ''' <summary>
    ''' Pass flag for each protocol slot; a False slot adds a line naming the matching
    ''' SelfTestNameProtocol to the result text.
    ''' </summary>
    Public SelfTestSuccessProtocol1 As Boolean
    Public SelfTestSuccessProtocol2 As Boolean
    Public SelfTestSuccessProtocol3 As Boolean
    Public SelfTestSuccessProtocol4 As Boolean
    Public SelfTestSuccessProtocol5 As Boolean
    Public SelfTestSuccessProtocol6 As Boolean
    Public SelfTestSuccessProtocol7 As Boolean
    Public SelfTestSuccessProtocol8 As Boolean
    Public SelfTestSuccessProtocol9 As Boolean

    ''' <summary>
    ''' Display names, paired one-to-one by number with the SelfTestSuccessProtocol flags.
    ''' </summary>
    Public SelfTestNameProtocol1 As String
    Public SelfTestNameProtocol2 As String
    Public SelfTestNameProtocol3 As String
    Public SelfTestNameProtocol4 As String
    Public SelfTestNameProtocol5 As String
    Public SelfTestNameProtocol6 As String
    Public SelfTestNameProtocol7 As String
    Public SelfTestNameProtocol8 As String
    Public SelfTestNameProtocol9 As String
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = My.Resources.TrayIcon
    End Sub
    Private Sub frmSelfTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Instruction shown before any run; each run overwrites it with its progress labels.
        ProgressIndicator1.Text = "Plug the DAD into" & vbCrLf & " the Self-Tester"

    End Sub
    ''' <summary>
    ''' Each Start click replaces this with a new worker, so FormClosing only reaches the most
    ''' recent one.
    ''' </summary>
    Private WithEvents bw As BackgroundWorker
    Private Sub frmSelfTest_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' bw stays Nothing until the first Start click. CancelAsync only sets CancellationPending,
        ' which DoWork checks between device calls, so a call already in progress runs to its end.
        If Not bw Is Nothing Then
            bw.CancelAsync()
        End If
    End Sub

    Private Sub StartTestButton_Click(sender As Object, e As EventArgs) Handles StartTestButton.Click
        ' The button stays disabled until RunWorkerCompleted re-enables it, so only one worker at
        ' a time uses the shared myQUAVARIX.
        StartTestButton.Enabled = False
        ProgressIndicator1.CircleColor = Color.Blue
        ProgressIndicator1.Start()

        ' Handlers are attached with AddHandler rather than Handles because each click creates a
        ' fresh worker object.
        bw = New BackgroundWorker
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        AddHandler bw.ProgressChanged, AddressOf bw_ProgressChanged
        ' ReportProgress in DoWork throws InvalidOperationException unless WorkerReportsProgress
        ' is True, and CancelAsync in FormClosing likewise needs WorkerSupportsCancellation.
        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True
        ' The worker was created just above, so IsBusy is False here and RunWorkerAsync always
        ' runs.
        If bw.IsBusy <> True Then
            bw.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs off the UI thread, so it touches no controls and sends labels through ReportProgress
    ''' instead. e.Result ends up holding either a CommunicationResult from the first failed step or
    ''' the SelfTestResult, and bw_RunWorkerCompleted branches on which type arrives.
    ''' </summary>
    Private Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        'Ensure QUAVARIX directory exists

        System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")

        ' The ini file and data folder sit under CommonApplicationData\QUAVARIX, which is created
        ' just above. A new instance is made for each run.
        myQUAVARIX = New WEPIDAD(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX\quavarix.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\QUAVARIX")
        ' Port is set before Open so the connection uses the port held in strPort.
        myQUAVARIX.Port = strPort

        'Turns off tracks and BAR
        myQUAVARIX.AllowNonBARModes = True

        ' The percentage stays 0 throughout; only the UserState string is shown, by
        ' bw_ProgressChanged.
        bw.ReportProgress(0, "Opening Port...")

        'Opens comms port
        Dim openRes = myQUAVARIX.Open()

        ' Example: if Open returns PortInUse, the run ends here and RunWorkerCompleted turns the
        ' circle red and shows "The Communications Port is in use".
        If openRes <> SGS.Testcom.CommunicationResult.Success Then

            e.Result = openRes

            Exit Sub
        End If


        ' Cancellation is checked before Reset, after the firmware read and after the serial read;
        ' a cancelled run leaves e.Result unset and RunWorkerCompleted shows "Self-Test Aborted".
        If bw.CancellationPending = True Then

            e.Cancel = True

            Exit Sub
        Else


            ' Perform a time consuming operation and report progress.

            bw.ReportProgress(0, "Reset DAD")

            'Reset DAD
            Dim ResetResult = myQUAVARIX.Reset()

            If ResetResult.CommResult <> SGS.Testcom.CommunicationResult.Success Then

                e.Result = ResetResult.CommResult
                Exit Sub
            Else

                bw.ReportProgress(0, "Get Firmware Version")

                'Get DAD's firmware version
                Dim FirmwareResult = myQUAVARIX.GetFirmwareVersion()

                If FirmwareResult.CommResult <> SGS.Testcom.CommunicationResult.Success Then

                    e.Result = FirmwareResult.CommResult

                    Exit Sub
                Else
                    ' Stored only after a successful read; a failed read leaves the earlier value
                    ' in place.
                    strDADFirmwareVersion = FirmwareResult.Data

                    If bw.CancellationPending = True Then

                        e.Cancel = True

                        Exit Sub
                    Else
                        bw.ReportProgress(0, "Get Serial Number")

                        'Get DAD's Serial Number. strDADSerial
                        Dim SerialNumberResult = myQUAVARIX.GetSerialNumber()

                        If SerialNumberResult.CommResult <> SGS.Testcom.CommunicationResult.Success Then

                            e.Result = SerialNumberResult.CommResult

                            Exit Sub
                        Else
                            ' Like the firmware version, the serial is stored only when the read
                            ' succeeds.
                            strDADSerial = SerialNumberResult.Data
                            If bw.CancellationPending = True Then

                                e.Cancel = True

                                Exit Sub
                            Else
                                bw.ReportProgress(0, "Running Self-Test...")


                                'Run self test
                                Dim SelfTestResults = myQUAVARIX.SelfTest()

                                If SelfTestResults.CommResult <> SGS.Testcom.CommunicationResult.Success Then

                                    e.Result = SelfTestResults.CommResult

                                    Exit Sub
                                Else

                                    ' Reaching here means every device call succeeded; the
                                    ' SelfTestResult itself can still be Fail.
                                    e.Result = SelfTestResults.Data
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        End If
    End Sub
    Private Sub bw_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Runs on the UI thread, so writing to the control here is allowed.
        ProgressIndicator1.Text = e.UserState

    End Sub
    ''' <summary>
    ''' Runs on the UI thread once DoWork ends on any path: exception, cancellation, a failed step
    ''' or a finished self-test.
    ''' </summary>
    Private Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ProgressIndicator1.Stop()
        ' An exception thrown inside DoWork arrives as e.Error, and reading e.Result in that case
        ' would throw, so Error is checked first.
        If (e.Error IsNot Nothing) Then
            ProgressIndicator1.Text = e.Error.Message

        ElseIf e.Cancelled Then
            Dim strVendorLog As String
            strVendorLog = myQUAVARIX.VendorLog

            ProgressIndicator1.Text = "Self-Test Aborted"


        Else
            ' A CommunicationResult means a step failed before the self-test finished; a
            ' SelfTestResult means every call succeeded.
            If TypeOf e.Result Is SGS.Testcom.CommunicationResult Then
                ProgressIndicator1.CircleColor = Color.Red


                Dim strVendorLog As String
                strVendorLog = myQUAVARIX.VendorLog

                ' A code with no Case here leaves the last progress label showing under the red
                ' circle.
                Select Case e.Result

                    Case SGS.Testcom.CommunicationResult.DADError
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.DADNotConnected
                        ProgressIndicator1.Text = "The DAD is not connected"
                    Case SGS.Testcom.CommunicationResult.DADTimeOut
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.Generic_Port_Error
                        ProgressIndicator1.Text = "Error opening port"
                    Case SGS.Testcom.CommunicationResult.InvalidDataFromVehicle
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.NoSupportedModes
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.PortInUse
                        ProgressIndicator1.Text = "The Communications Port is in use"
                    Case SGS.Testcom.CommunicationResult.VehicleError
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.VehicleNotConnected
                        ProgressIndicator1.Text = "The Self-Test Failed"
                    Case SGS.Testcom.CommunicationResult.VehicleTimeout
                        ProgressIndicator1.Text = "The Self-Test Failed"
                End Select
            ElseIf TypeOf e.Result Is SGS.Testcom.SelfTestResult Then
                ' The voltage, protocol flags and names are read from myQUAVARIX rather than from
                ' e.Result.
                SelfTestVoltage = myQUAVARIX.SelfTestVoltage
                SelfTestSuccessProtocol1 = myQUAVARIX.SelfTestSuccessProtocol1
                SelfTestSuccessProtocol2 = myQUAVARIX.SelfTestSuccessProtocol2
                SelfTestSuccessProtocol3 = myQUAVARIX.SelfTestSuccessProtocol3
                SelfTestSuccessProtocol4 = myQUAVARIX.SelfTestSuccessProtocol4
                SelfTestSuccessProtocol5 = myQUAVARIX.SelfTestSuccessProtocol5
                SelfTestSuccessProtocol6 = myQUAVARIX.SelfTestSuccessProtocol6
                SelfTestSuccessProtocol7 = myQUAVARIX.SelfTestSuccessProtocol7
                SelfTestSuccessProtocol8 = myQUAVARIX.SelfTestSuccessProtocol8
                SelfTestSuccessProtocol9 = myQUAVARIX.SelfTestSuccessProtocol9

                SelfTestNameProtocol1 = myQUAVARIX.SelfTestNameProtocol1
                SelfTestNameProtocol2 = myQUAVARIX.SelfTestNameProtocol2
                SelfTestNameProtocol3 = myQUAVARIX.SelfTestNameProtocol3
                SelfTestNameProtocol4 = myQUAVARIX.SelfTestNameProtocol4
                SelfTestNameProtocol5 = myQUAVARIX.SelfTestNameProtocol5
                SelfTestNameProtocol6 = myQUAVARIX.SelfTestNameProtocol6
                SelfTestNameProtocol7 = myQUAVARIX.SelfTestNameProtocol7
                SelfTestNameProtocol8 = myQUAVARIX.SelfTestNameProtocol8
                SelfTestNameProtocol9 = myQUAVARIX.SelfTestNameProtocol9

                Dim strVendorLog As String
                strVendorLog = myQUAVARIX.VendorLog

                ' Pass sets a green circle and Fail a red one; the per-protocol lines below are
                ' appended in either case.
                Select Case e.Result
                    Case SGS.Testcom.SelfTestResult.Fail
                        ProgressIndicator1.CircleColor = Color.Red


                        ProgressIndicator1.Text = "The Self-Test Failed"

                    Case SGS.Testcom.SelfTestResult.Pass
                        ProgressIndicator1.CircleColor = Color.Green
                        ProgressIndicator1.Text = "The Self-Test Passed"


                End Select
                ' Example: on Fail with protocols 2 and 5 false, the text becomes "The Self-Test
                ' Failed", then a line with SelfTestNameProtocol2 plus " Failed", then one with
                ' SelfTestNameProtocol5 plus " Failed".
                If Not SelfTestSuccessProtocol1 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol1 & " Failed"
                End If
                If Not SelfTestSuccessProtocol2 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol2 & " Failed"
                End If
                If Not SelfTestSuccessProtocol3 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol3 & " Failed"
                End If
                If Not SelfTestSuccessProtocol4 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol4 & " Failed"
                End If
                If Not SelfTestSuccessProtocol5 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol5 & " Failed"
                End If
                If Not SelfTestSuccessProtocol6 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol6 & " Failed"
                End If
                If Not SelfTestSuccessProtocol7 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol7 & " Failed"
                End If
                If Not SelfTestSuccessProtocol8 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol8 & " Failed"
                End If
                If Not SelfTestSuccessProtocol9 Then
                    ProgressIndicator1.Text &= vbCrLf & SelfTestNameProtocol9 & " Failed"
                End If

            End If

        End If
        'Close DAD at very end 
        If myQUAVARIX IsNot Nothing Then
            ' Runs for every outcome, so the device is closed before the button lets a new run
            ' build a fresh instance.
            myQUAVARIX.ClearLogs()
            myQUAVARIX.Close()
        End If
        ' Re-enabling the button comes last, after Close, so a new run cannot start while the old
        ' instance is still open.
        StartTestButton.Enabled = True


    End Sub

End Class
