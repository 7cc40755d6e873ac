Imports System.ComponentModel
Imports System.Management
Imports DADTrayApp.DADServiceReferences
Imports System.ServiceModel
Imports System.Text

''' <summary>
''' Wizard form that downloads a firmware image from the logging service, checks every record, and
''' then sends the records one at a time over a serial port to the device.
''' </summary>
Public Class frmFirmwareWizard
    ''' <summary>
    ''' Number of checked records stored in strBufferLine; cmdFlash loops over exactly this many
    ''' entries.
    ''' </summary>
    Dim intLineCount As Integer = 0
    ''' <summary>
    ''' Text of each checked record, in file order, without its CRLF; cmdFlash appends CRLF when it
    ''' sends each one.
    ''' </summary>
    Dim strBufferLine() As String
    ''' <summary>
    ''' Character offset where each record would start if the stored records were joined with a
    ''' one-character separator, built in cmdOpenFile.
    ''' </summary>
    Dim lngBufferStart() As Long
    Dim strPortName As String = ""
    ''' <summary>
    ''' When True, the summary message box after a successful parse is not shown.
    ''' </summary>
    Dim bDebug As Boolean = False
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = My.Resources.TrayIcon
    End Sub

    ''' <summary>
    ''' The firmware is fetched and checked as soon as the form loads, so the buffers are filled
    ''' before the user can press Next.
    ''' </summary>
    Private Sub frmFirmwareWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        cmdOpenFile()
    End Sub
    Private WithEvents bw As BackgroundWorker

    ''' <summary>
    ''' Disabling Cancel and the whole form stops a second flash from starting. cmdFlash runs on its
    ''' own thread because each serial try can block for up to 15 seconds. Only cmdFlashComplete
    ''' enables the form again.
    ''' </summary>
    Private Sub WizardControl1_NextButton_Click(sender As Object, e As EventArgs) Handles WizardControl1.NextButton.Click
        WizardControl1.CancelButton.Enabled = False
        Me.Enabled = False
        Dim thrdFlash As New Threading.Thread(AddressOf Me.cmdFlash)
        thrdFlash.Start()
    End Sub


    Private Sub frmFirmwareWizard_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing


    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke from the flashing thread. It ends the wizard on
    ''' success and on every failure path.
    ''' </summary>
    Private Sub cmdFlashComplete(ByVal strTemp As String)
        MsgBox(strTemp)
        ProgressBar1.Value = 0
        Me.Enabled = True ' Mono does not close a disabled form; the Next click disabled it.
        Me.Close()

    End Sub
    Private Delegate Sub FlashComplete(ByVal strTemp As String)

    ''' <summary>
    ''' Gets the firmware text from the service, splits it into CRLF lines and checks each record's
    ''' length and checksum before storing it. Any rejected record or exception shows a message and
    ''' closes the form, leaving only the records accepted so far.
    ''' </summary>
    Private Sub cmdOpenFile()
        intLineCount = 0
        Dim intLineNumber As String = 0
        Dim strNewLine As String = ""
        Dim i As Integer = 0
        Dim intDataPayloadSize As Integer = 0
        Dim lngBuf As Long = 0
        Try
            Dim EndpointAddress As System.ServiceModel.EndpointAddress
            ' Transport security means HTTPS. MaxReceivedMessageSize of 2,000,000 bytes caps the
            ' reply, so it also caps the size of the firmware text that can be received.
            Dim binding As WSHttpBinding = New WSHttpBinding(SecurityMode.Transport)
            binding.Name = "WSHttpBinding_IWEPDADLoggingService"
            binding.CloseTimeout = New System.TimeSpan(0, 5, 0)
            binding.OpenTimeout = New System.TimeSpan(0, 5, 0)
            binding.ReceiveTimeout = New System.TimeSpan(0, 10, 0)
            binding.SendTimeout = New System.TimeSpan(0, 5, 0)
            binding.BypassProxyOnLocal = False
            binding.TransactionFlow = False
            binding.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard
            binding.MaxBufferPoolSize = 524288
            binding.MaxReceivedMessageSize = 2000000
            binding.MessageEncoding = System.ServiceModel.WSMessageEncoding.Text
            binding.TextEncoding = New UTF8Encoding()
            binding.UseDefaultWebProxy = True
            binding.AllowCookies = False
            binding.ReaderQuotas = New System.Xml.XmlDictionaryReaderQuotas() With {
               .MaxDepth = 32,
               .MaxStringContentLength = 524288,
               .MaxArrayLength = 16384,
               .MaxBytesPerRead = 4096,
               .MaxNameTableCharCount = 16384
            }
            ' The DNS identity sets the name WCF expects the server certificate to present.
            EndpointAddress = New System.ServiceModel.EndpointAddress(New Uri("https://dadapp.example/DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc/wsHTTPSEndPoint"), System.ServiceModel.EndpointIdentity.CreateDnsIdentity("localhost"), New System.ServiceModel.Channels.AddressHeader(-1) {})
            Dim theService As DADServiceReferences.IWEPDADLoggingService = New DADServiceReferences.QUAVARIXLoggingServiceClient(binding, EndpointAddress)
            Dim objFirmwareUpdate As QUAVARIX.DADServiceReferences.FirmwareUpdate

            ' The device identifier and both version arguments are fixed here. A Nothing reply is
            ' treated as no firmware being available.
            objFirmwareUpdate = theService.UpdateFirmware("WP000428", "1.05.8", "1.05.8")

            If IsNothing(objFirmwareUpdate) Then
                MsgBox("No firmware was found for this DAD.")
                Me.Close()
                Exit Sub
            End If

            Dim strLines() As String
            ' Records are split only on CRLF. Records separated by a bare LF stay joined and then
            ' fail the length check.
            strLines = Split(objFirmwareUpdate.Firmware, vbCrLf)
            For Each s As String In strLines


                ' Blank lines are skipped before intLineNumber is incremented, so the numbers in
                ' error messages count only non-blank lines.
                If String.IsNullOrWhiteSpace(s) Then
                    Continue For
                End If

                strNewLine = s

                intLineNumber = intLineNumber + 1

                'Make sure that we at least have the ascii characters for length
                If Len(strNewLine) < 3 Then
                    MsgBox("Error parsing file, line number " + intLineNumber + " is incorrect length.")
                    Me.Close()
                    Exit Sub
                End If

                Dim strRecordType As String = Mid(strNewLine, 1, 1)
                Dim bytDataPayloadSize As Long
                ' Characters 2–3 are the hex count of data bytes. For example, "10" gives 16.
                bytDataPayloadSize = CByte(Convert.ToInt32(Mid(strNewLine, 2, 2), 16))

                ' A record must be 1 marker character + 2 count + 4 address + 2 type + 2 per data
                ' byte + 2 checksum, which is 2*count+11 characters. A count of 16 needs 43.
                If Not Len(strNewLine) = (bytDataPayloadSize * 2) + (4 * 2) + (1 * 2) + 1 Then
                    MsgBox("Error parsing file, line number " + intLineNumber + " is incorrect length.")
                    Me.Close()
                    Exit Sub
                End If

                ' The 4-hex-digit address is halved. For example, "0100" (256) becomes 128.
                Dim bytStartAddress As Integer = Convert.ToInt32(Mid(strNewLine, 4, 4), 16) / 2

                Dim bytRecordType As String = Mid(strNewLine, 8, 2)

                Dim iData(bytDataPayloadSize / 2) As Integer

                '5 bytes, do it separately
                Dim bytChecksum As Integer = 0
                ' The checksum starts with the four header bytes: the count, the two address bytes
                ' and the record type.
                bytChecksum = bytChecksum + CByte(Convert.ToInt32(Mid(strNewLine, 2, 2), 16))
                bytChecksum = bytChecksum + CByte(Convert.ToInt32(Mid(strNewLine, 4, 2), 16))
                bytChecksum = bytChecksum + CByte(Convert.ToInt32(Mid(strNewLine, 6, 2), 16))
                bytChecksum = bytChecksum + CByte(Convert.ToInt32(Mid(strNewLine, 8, 2), 16))

                ' Data is read as little-endian 16-bit words, 4 characters each, starting at
                ' character 10. For example, "3412" gives L=0x34 and H=0x12, which make 0x1234.
                ' Both bytes are added to the sum.
                For j As Integer = 0 To (bytDataPayloadSize \ 2) - 1
                    Dim L As Byte = Convert.ToInt32(Mid(strNewLine, 10 + (j * 4), 2), 16)
                    Dim H As Byte = Convert.ToInt32(Mid(strNewLine, 10 + (j * 4) + 2, 2), 16)
                    Dim iVal As Integer = CInt(L) Or (CInt(H) * 256)
                    iData((j - (j Mod 2)) / 2) = iVal
                    bytChecksum = bytChecksum + L
                    bytChecksum = bytChecksum + H
                Next
                ' With an odd count the loop covers count\2 words, so one byte is left. For count
                ' 3 it sits at characters 14–15, which is 8+3*2.
                If bytDataPayloadSize Mod 2 = 1 Then bytChecksum = bytChecksum + Convert.ToInt32(Mid(strNewLine, 8 + (bytDataPayloadSize * 2), 2), 16)

                ' Two's complement of the low byte of the sum. For example, a sum of 0x1A3 gives
                ' (0x5C)+1=0x5D. The mask on the next line turns a result of 0x100, from a low
                ' byte of 0, back to 0.
                bytChecksum = (Not bytChecksum And &HFF) + 1
                bytChecksum = bytChecksum And &HFF

                ' The file's checksum is the last two characters of the record.
                Dim bytFileChecksum As Integer = Convert.ToInt32(Mid(strNewLine, Len(strNewLine) - 1, 2), 16)
                If Not bytChecksum = bytFileChecksum Then
                    MsgBox("Error parsing file, line number " + intLineNumber + " checksum is incorrect.  Calculated checksum is 0x" + bytChecksum.ToString("x") + ". File checksum is 0x" + bytFileChecksum.ToString("x"))
                    Me.Close()
                    Exit Sub
                End If

                ' Only records that passed every check reach this point, so intLineCount and the
                ' stored arrays stay the same length.
                intLineCount = intLineCount + 1
                intDataPayloadSize = intDataPayloadSize + bytDataPayloadSize
                ReDim Preserve lngBufferStart(intLineCount - 1)
                If intLineCount = 1 Then
                    lngBufferStart(intLineCount - 1) = 0
                Else
                    ' Each start is the previous start plus the previous record's length plus 1. A
                    ' first record of 43 characters puts the second at offset 44.
                    lngBuf = lngBuf + Len(strBufferLine(intLineCount - 2)) + 1
                    lngBufferStart(intLineCount - 1) = lngBuf
                End If

                ' Total characters of the stored records, not counting line separators.
                i = i + Len(strNewLine)

                ReDim Preserve strBufferLine(intLineCount - 1)
                strBufferLine(intLineCount - 1) = strNewLine
            Next
            Dim strTemp As String = ""
            strTemp = strTemp + "Server Version: [" + objFirmwareUpdate.FirmwareVersion.ToString + "]" & vbCrLf
            strTemp = strTemp + "Line count: [" & intLineCount & "]" & vbCrLf
            strTemp = strTemp + "# Ascii Characters: [" & i & "]" & vbCrLf
            strTemp = strTemp + "Payload Size: [" & intDataPayloadSize & "]" & vbCrLf
            If Not bDebug Then MsgBox(strTemp, MsgBoxStyle.OkOnly, "Firmware Download Result:")

        Catch ex As Exception
            MsgBox(ex.Message)
            Me.Close()
        End Try
    End Sub

    Private Delegate Sub UpdateBufferText(ByVal intIndex As Integer)

    Private Sub cmdUpdateBufferText(ByVal intIndex As Integer)

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It finds the device port through WMI and opens it at 9600 baud
    ''' 8N1. It sends BDDL to enter download mode, then each stored record with up to 5 tries, and
    ''' reports the result to the UI with BeginInvoke.
    ''' </summary>
    Private Sub cmdFlash()
        Dim column As New Dictionary(Of String, String)
        Try
            ' The port whose description matches is written to OtherMethods.strPort. If several
            ' match, the last one wins. If none match or the query throws, strPort keeps whatever
            ' value it already had and the open is still attempted.
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SerialPort")
            For Each queryObj As ManagementObject In search.Get()
                Debug.WriteLine(queryObj("Caption"))
                Debug.WriteLine(queryObj("Description"))
                Debug.WriteLine(queryObj("DeviceID"))
                Debug.WriteLine(queryObj("Name"))
                Debug.WriteLine(queryObj("PNPDeviceID"))
                If queryObj("Description") = "WEP Data Acquisition Device" Then
                    OtherMethods.strPort = queryObj("DeviceID")
                End If
            Next
        Catch err As Exception
        End Try

        Dim MSComm1 As New System.IO.Ports.SerialPort

        Try
            MSComm1.PortName = OtherMethods.strPort
            MSComm1.BaudRate = 9600
            MSComm1.Parity = IO.Ports.Parity.None
            MSComm1.DataBits = 8
            MSComm1.StopBits = IO.Ports.StopBits.One
            MSComm1.Open()
        Catch ex As Exception
            ' This thread cannot touch the form directly, so the failure text is queued to the UI
            ' thread.
            Me.BeginInvoke(New FlashComplete(AddressOf cmdFlashComplete), "Flash hardware has failed." & vbCrLf & "Error opening communications port." & vbCrLf & Err.Number & " - " & Err.Description)
            Exit Sub
        End Try
        ' DiscardNull stays at its default of False (Mono's SerialPort throws NotImplementedException on it).
        MSComm1.DiscardInBuffer()
        MSComm1.DiscardOutBuffer()
        ' These timeouts match the 15-second reply window used in cmdSendAndWaitForReply.
        MSComm1.WriteTimeout = 15000
        MSComm1.ReadTimeout = 15000

        Dim strOutgoing As String
        Dim intMaxTries As Integer
        strOutgoing = "BDDL" & vbCrLf
        ' The download-mode command gets a single try. Data records get 5.
        intMaxTries = 1
        If Not cmdSendAndWaitForReply(MSComm1, strOutgoing, intMaxTries) Then 'here we send the command and the number of tries
            MSComm1.Close()
            Me.BeginInvoke(New FlashComplete(AddressOf cmdFlashComplete), "Flash hardware has failed." & vbCrLf & "The DAD did not enter download mode.")
            Exit Sub
        End If
        Dim dblPercent As Double = 0

        For i As Integer = 0 To intLineCount - 1
            strOutgoing = strBufferLine(i) & vbCrLf
            intMaxTries = 5
            If Not cmdSendAndWaitForReply(MSComm1, strOutgoing, intMaxTries) Then 'here we send the command and the number of tries
                MSComm1.Close()
                Me.BeginInvoke(New FlashComplete(AddressOf cmdFlashComplete), "Flash hardware has failed." & vbCrLf & "Line " & i + 1 & " failed to update.")
                Exit Sub
            End If

            ' For example, with 50 records the bar shows 20 after the 10th record.
            dblPercent = ((i + 1) / intLineCount) * 100
            ' Invoke waits until the UI thread has set the bar before the next record is sent.
            Me.ProgressBar1.Invoke(New UpdateProgress(AddressOf cmdUpdateProgress), dblPercent)

        Next

        MSComm1.Close()
        Me.BeginInvoke(New FlashComplete(AddressOf cmdFlashComplete), "Flash hardware was successful!")

    End Sub
    Private Delegate Sub UpdateProgress(ByVal dblPercent As Double)
    Private Delegate Sub UpdateOutgoingText(ByVal strOutgoing As String)
    Private Delegate Sub UpdateIncomingText(ByVal strOutgoing As String)
    ''' <summary>
    ''' On each try this clears both buffers, writes the text and polls for up to 15 seconds,
    ''' joining any lines it reads. '&gt;' or '*' returns True through the preset return value.
    ''' '&lt;' ends the try early so the send is repeated. '?' or a write or read timeout returns
    ''' False at once. If all tries pass without success, it returns False.
    ''' </summary>
    Private Function cmdSendAndWaitForReply(ByRef MSComm1 As System.IO.Ports.SerialPort, ByRef strOutgoing As String, ByRef intMaxTries As Integer) As Boolean
        cmdSendAndWaitForReply = True
        Dim intDelay As Integer = 5
        Dim intTryNumber As Integer
        Dim strResponse As String
        Dim strNewResponse As String
        Dim tickStart As Long
        Dim tickMax As Long
        Dim dblPercent As Double

        For intTryNumber = 1 To intMaxTries

            strResponse = ""
            MSComm1.DiscardInBuffer()  'clear buffers
            MSComm1.DiscardOutBuffer()
            Try
                MSComm1.Write(strOutgoing) 'send the command
            Catch ex As TimeoutException
                Return False
            End Try

            tickStart = Environment.TickCount
            tickMax = 15000

            dblPercent = 0.0
            Do Until dblPercent >= 100.0
                ' Elapsed time as a percentage of the 15000 ms window. After 7500 ms it is 50, and
                ' reaching 100 ends the try.
                dblPercent = Convert.ToDouble(Environment.TickCount - tickStart) / Convert.ToDouble(tickMax) * 100.0
                If dblPercent > 100.0 Then dblPercent = 100.0

                If MSComm1.BytesToRead > 0 Then
                    Try
                        strNewResponse = MSComm1.ReadLine
                    Catch ex As TimeoutException
                        Return False
                    End Try
                    strResponse = strResponse + strNewResponse
                End If
                ' Success is checked before '<' and '?', so a reply holding '>' together with
                ' either one still counts as success.
                If InStr(strResponse, ">") > 0 Or InStr(strResponse, "*") > 0 Then Exit Function
                If InStr(strResponse, "<") > 0 Then
                    Exit Do
                ElseIf InStr(strResponse, "?") > 0 Then
                    Return False
                End If

            Loop
        Next
        cmdSendAndWaitForReply = False

    End Function

    Private Sub cmdUpdateOutgoingText(ByVal strOutgoing As String)

    End Sub
    Private Sub cmdUpdateIncomingText(ByVal strIncoming As String)

    End Sub
    ''' <summary>
    ''' The Double is converted to the bar's Integer Value. This relies on the bar's range covering
    ''' 0–100.
    ''' </summary>
    Private Sub cmdUpdateProgress(ByVal dblPercent As Double)
        Me.ProgressBar1.Value = dblPercent
    End Sub


    Private Sub bw_DoWork(sender As Object, e As DoWorkEventArgs)
        cmdFlash()
    End Sub

    Private Sub bw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

    End Sub

    ''' <summary>
    ''' Cancel is disabled once flashing starts, so this only closes the form before a flash begins.
    ''' </summary>
    Private Sub WizardControl1_CancelButton_Click(sender As Object, e As EventArgs) Handles WizardControl1.CancelButton.Click
        Me.Close()
    End Sub

    Private Sub WizardControl1_Load(sender As Object, e As EventArgs) Handles WizardControl1.Load

    End Sub

    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click

    End Sub
End Class
