' Keeps the tray application's shared state and helpers for watching a data acquisition device
' that is reached either through a serial port or over the network. GetDADPortInfo fills strPort,
' strSelfTesterPort and strHostAddress from settings, and the background polling loop and
' FindDADIP read these fields. StartDADStatusUpdates loads the settings and then starts bw_DoWork,
' which initializes both ICMP clients and checks the device once per second. Each check sets
' GlobalTray to the online or offline icon and shows a balloon tip when the state changes. The
' Show* methods open their dialogs one at a time, and CreateServiceHost builds a TCP service host
' for a given service type and contract.
Option Explicit On

Imports QUAVARIX
Imports Syncfusion.Licensing
Imports Syncfusion.Windows.Forms
Imports System.ComponentModel
Imports SocketTools
Imports System.ServiceModel
Imports System.ServiceModel.Description
Module OtherMethods

    Public Const BorderInspection = False
    Public Const RUNTIME_LICENSE_KEY As String = "YOUR-SOCKETTOOLS-RUNTIME-LICENSE-KEY"

    ''' <summary>
    ''' Shared device object; CleanUp clears its logs and closes it when the application exits.
    ''' </summary>
    Public myQUAVARIX As New WEPIDAD()

    ''' <summary>
    ''' The polling loop compares GlobalTray.Icon with myOnlineIcon and myOfflineIcon by reference
    ''' using Is, so the tray must hold one of these two exact objects or no state change is ever
    ''' detected.
    ''' </summary>
    Public GlobalTray As New NotifyIcon
    Public myOnlineIcon As Icon
    Public myOfflineIcon As Icon

    ''' <summary>
    ''' Each field holds the dialog while it is open, so a second request for the same dialog is
    ''' ignored until the first one closes.
    ''' </summary>
    Private myAbout As frmAbout
    Private myQuickTest As frmQuicktest
    Private mySelfTest As frmSelfTest
    Private myConfiguration As frmConfiguration
    Private myClearCodes As frmClearCodes
    Private myFirmwareWizard As frmFirmwareWizard

    ''' <summary>
    ''' An empty or whitespace strPort makes the polling loop use network mode, and any other value
    ''' makes it use serial-port mode.
    ''' </summary>
    Public strPort As String
    Public strSelfTesterPort As String
    Public strHostAddress As String
    Public strDADSerial As String
    Public strDADFirmwareVersion As String
    Public strDLLVersion As String
    Public strLORVETROVersion As String
    ''' <summary>
    ''' icmpClient pings strHostAddress for status checks, icmpSearchClient is used for the subnet
    ''' scan, and socketSearchClient confirms that the device's TCP port answers on a host that
    ''' replied.
    ''' </summary>
    Private WithEvents icmpClient As New IcmpClient
    Private WithEvents icmpSearchClient As New IcmpClient
    Private WithEvents socketSearchClient As New SocketWrench
    Private WithEvents tmrInvalidAddress As New System.Timers.Timer
    ''' <summary>
    ''' Set by the timer after 10 seconds of the tracked echo error and cleared by any successful
    ''' echo, so the icon goes offline only after the error persists.
    ''' </summary>
    Private bInvalidAddressTimeout As Boolean = False
    Private bw As New BackgroundWorker


    ''' <summary>
    ''' CleanUp runs first so the device object is closed before the ICMP client is uninitialized
    ''' and the message loop ends.
    ''' </summary>
    Public Sub ExitApplication()
        CleanUp()
        icmpClient.Uninitialize()
        Application.Exit()
    End Sub
    ''' <summary>
    ''' A field that is set and not disposed means the dialog is already showing, since ShowDialog
    ''' blocks until it closes. The field is then reset so the next call creates a fresh form.
    ''' </summary>
    Public Sub ShowAbout()

        If Not myAbout Is Nothing Then
            If Not myAbout.IsDisposed Then
                Return
            End If
        End If

        myAbout = New frmAbout
        myAbout.ShowDialog()
        myAbout = Nothing
    End Sub
    Public Sub ShowQuickTest()
        If Not myQuickTest Is Nothing Then
            If Not myQuickTest.IsDisposed Then
                Return
            End If
        End If

        myQuickTest = New frmQuicktest
        myQuickTest.ShowDialog()
        myQuickTest = Nothing
    End Sub
    Public Sub ShowSelfTest()

        If Not mySelfTest Is Nothing Then
            If Not mySelfTest.IsDisposed Then
                Return
            End If
        End If

        mySelfTest = New frmSelfTest
        mySelfTest.ShowDialog()
        mySelfTest = Nothing
    End Sub
    Public Sub ShowFirmwareWizard()

        If Not myFirmwareWizard Is Nothing Then
            If Not myFirmwareWizard.IsDisposed Then
                Return
            End If
        End If

        myFirmwareWizard = New frmFirmwareWizard
        ' Settings are read before the wizard opens so it sees the current port and host values.
        GetDADPortInfo()
        myFirmwareWizard.ShowDialog()

        myFirmwareWizard = Nothing

    End Sub
    Public Sub ShowConfiguration()

        If Not myConfiguration Is Nothing Then
            If Not myConfiguration.IsDisposed Then
                Return
            End If
        End If

        myConfiguration = New frmConfiguration
        GetDADPortInfo()
        myConfiguration.ShowDialog()
        ' Settings are read again after the dialog closes so the polling loop picks up any port or
        ' address change.
        GetDADPortInfo()

        myConfiguration = Nothing

    End Sub
    Public Sub ShowClearCodes()
        If Not myClearCodes Is Nothing Then
            If Not myClearCodes.IsDisposed Then
                Return
            End If
        End If

        myClearCodes = New frmClearCodes
        myClearCodes.ShowDialog()
        myClearCodes = Nothing
    End Sub

    ''' <summary>
    ''' The port comes from the first Port element of the XML file. If loading fails or there is no
    ''' such element, First throws and the value falls back to modUtility. The other two values try
    ''' the ini file first and, when that gives a blank result, use a second lookup that supplies a
    ''' non-empty default.
    ''' </summary>
    Public Sub GetDADPortInfo()
        Try
            Dim xmlconfig As XDocument
            xmlconfig = XDocument.Load("C:\ProgramData\California LORVETRO\DADConfig.xml")
            strPort = xmlconfig.Descendants("Port").First.Value
        Catch ex As Exception
            strPort = modUtility.GetString("InterfaceModule", "Port", "", "Unknown")
        End Try

        strSelfTesterPort = modUtility.GetString("Emulator", "COMPort", "", "C:\Program Files (x86)\California LORVETRO\quavarix.ini")

        If String.IsNullOrWhiteSpace(strSelfTesterPort) Then
            strSelfTesterPort = modUtility.GetString("Emulator", "COMPort", "COM2", "Unknown")
        End If

        strHostAddress = modUtility.GetString("InterfaceModule", "Address", "", "C:\Program Files (x86)\California LORVETRO\quavarix.ini")

        If String.IsNullOrWhiteSpace(strHostAddress) Then
            strHostAddress = modUtility.GetString("InterfaceModule", "Address", "192.168.2.101", "Unknown")
        End If

    End Sub
    ''' <summary>
    ''' Queries WMI for serial ports and returns the DeviceID of the first one whose Description
    ''' matches exactly. It returns Nothing when none match or the query throws, which the polling
    ''' loop treats as no USB device.
    ''' </summary>
    Public Function DetectDADPort() As String

        Try
            Dim mSearcher As _
               New System.Management.ManagementObjectSearcher("root\CIMV2", _
               "SELECT * FROM Win32_SerialPort")

            For Each queryObj As System.Management.ManagementObject _
               In mSearcher.Get

                If queryObj.Item("Description") = "WEP Data Acquisition Device" Then
                    DetectDADPort = CStr(queryObj.Item("DeviceID"))
                    Exit Function
                End If

            Next

            DetectDADPort = Nothing

        Catch ex As Exception

            DetectDADPort = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Scans the last octet, 0 to 255, of each local IPv4 subnet. The local subnet that shares its
    ''' first three octets with strHostAddress goes first. For example, if the second of two local
    ''' addresses matches, occurrence stops at 1 and the two entries swap.
    ''' </summary>
    Public Function FindDADIP() As String
        Dim strTemp As String = Nothing
        Dim myLocalHostIps() As String = GetIPv4Address()
        Dim occurrence As Integer = 0

        ' The 250 ms echo timeout bounds the worst case to roughly 256 pings per local address.
        icmpSearchClient.Timeout = 250

        Dim port As Double
        port = modUtility.GetDouble("InterfaceModule", "PortNum", "2000", "Unknown")

        ' GetIPv4Address returns Nothing, not an empty array, when the machine has no IPv4
        ' address.
        If myLocalHostIps Is Nothing Then Return ""

        ''' If there is more than one ip4 address available on the machines.
        ''' Put the ip address that matches with the settings about the DAD as
        ''' first of the array of ip addresses.
        If myLocalHostIps.Count > 0 Then

            For Each ipadd In myLocalHostIps
                ' Left up to the last dot keeps the first three octets, which act as the subnet
                ' prefix for the comparison.
                Dim localSubnet = Left(ipadd, InStrRev(ipadd, ".") - 1)
                Dim dadSubnet = Left(strHostAddress, InStrRev(strHostAddress, ".") - 1)

                If localSubnet = dadSubnet Then
                    Exit For
                End If
                occurrence = occurrence + 1

            Next

            ' With no match, occurrence equals Length and the order is left unchanged. Otherwise
            ' the matching address moves to index 0, so its subnet is scanned first.
            If occurrence < myLocalHostIps.Length Then
                strTemp = myLocalHostIps(0)
                myLocalHostIps(0) = myLocalHostIps(occurrence)
                myLocalHostIps(occurrence) = strTemp
            End If
        End If


        For Each ipadd In myLocalHostIps

            Debug.WriteLine(ipadd)

            For l = 0 To 255

                ' Cutting at the last dot each pass replaces only the final octet, so the same
                ' prefix is reused across all 256 iterations.
                ipadd = Left(ipadd, InStrRev(ipadd, ".") - 1)
                ipadd = ipadd & "." & l.ToString
                Debug.Print(ipadd)
                ''''''''' checks to see if the ip returns a ping
                If icmpSearchClient.Echo(ipadd) = True Then
                    If socketSearchClient.Connect(ipadd, port, 1) = True Then
                        Debug.Print("strIp4address found: " & ipadd)
                        socketSearchClient.Disconnect()
                        Return ipadd
                    End If
                End If
            Next

        Next

        Return ""
    End Function
    ''' <summary>
    ''' Grows the array with ReDim Preserve once for each IPv4 entry returned for the host name, and
    ''' skips IPv6 addresses.
    ''' </summary>
    Private Function GetIPv4Address() As String()
        GetIPv4Address = Nothing
        Dim strHostName As String = System.Net.Dns.GetHostName()
        Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostName)
        Dim i As Integer
        Dim strAddresses As String() = Nothing
        For Each ipheal As System.Net.IPAddress In iphe.AddressList
            If ipheal.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                ReDim Preserve strAddresses(i)
                strAddresses(i) = ipheal.ToString()
                i = i + 1
            End If
        Next
        GetIPv4Address = strAddresses
    End Function
    ''' <summary>
    ''' Loads the settings first because the loop reads strPort and strHostAddress. RunWorkerAsync
    ''' is called only when the worker is idle, since it throws if the worker is already busy.
    ''' </summary>
    Public Sub StartDADStatusUpdates()
        GetDADPortInfo()
        AddHandler bw.DoWork, AddressOf bw_DoWork

        If bw.IsBusy <> True Then
            bw.RunWorkerAsync()
        End If

    End Sub
    Private Sub CleanUp()
        myQUAVARIX.ClearLogs()
        myQUAVARIX.Close()
    End Sub
    ''' <summary>
    ''' If either ICMP client fails to initialize, the user sees a message and the process ends.
    ''' Otherwise the loop runs once per second until cancellation is requested.
    ''' </summary>
    Private Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Do some time-consuming work on this thread.
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        If icmpClient.Initialize(RUNTIME_LICENSE_KEY) = False Then
            MsgBox("Unable to initialize SocketTools component", MsgBoxStyle.Exclamation)
            End
        End If

        If icmpSearchClient.Initialize(RUNTIME_LICENSE_KEY) = False Then
            MsgBox("Unable to initialize SocketTools component", MsgBoxStyle.Exclamation)
            End
        End If

        icmpClient.Reset()

        Do While (True)
            ''' Code is implemented this way for optimization purposes.
            ''' Checks the DAD status in USB mode prior to checking it
            ''' in WI-FI mode.
            If worker.CancellationPending Then
                e.Cancel = True
                Exit Do
            Else
                ' In network mode, a serial port found by WMI still counts as online before any
                ' ping is tried.
                If String.IsNullOrWhiteSpace(strPort) Then
                    If Not DetectDADPort() Is Nothing Then
                        ' The icon and the balloon tip change only on a state transition, so each
                        ' connect or disconnect is announced once.
                        If GlobalTray.Icon Is myOfflineIcon Then
                            GlobalTray.Icon = myOnlineIcon
                            GlobalTray.ShowBalloonTip(10000, "DAD USB", "The OBDII DAD is connected.", ToolTipIcon.None)
                        End If
                    Else
                        ' The echo is skipped while the client reports a blocking call in
                        ' progress.
                        If icmpClient.IsBlocked = False Then
                            If icmpClient.Echo(strHostAddress) = True Then
                                System.Diagnostics.Debug.WriteLine(Now & " - errorInvalidAddress - no error")
                                tmrInvalidAddress.Stop()
                                bInvalidAddressTimeout = False

                                If GlobalTray.Icon Is myOfflineIcon Then
                                    GlobalTray.Icon = myOnlineIcon
                                    GlobalTray.ShowBalloonTip(10000, "DAD WI-FI", "The OBDII DAD is connected.", ToolTipIcon.None)
                                End If
                            Else
                                ' Only this error code arms the 10-second timer, and it is reset
                                ' to 0 so the same failure is not counted twice. Other echo
                                ' failures change nothing unless the timeout flag is already set.
                                If icmpClient.LastError = 10039 Then
                                    icmpClient.LastError = 0
                                    ''' If timer has not been started.
                                    If tmrInvalidAddress.Enabled = False Then

                                        System.Diagnostics.Debug.WriteLine(Now & " - errorInvalidAddress - error timer start")

                                        tmrInvalidAddress.Interval = 10000
                                        AddHandler tmrInvalidAddress.Elapsed, AddressOf tmrInvalidAddress_Elapsed
                                        tmrInvalidAddress.Start()


                                    End If
                                End If
                                ' A failure shorter than the timer interval never reaches this
                                ' branch, because a successful echo stops the timer and clears the
                                ' flag first.
                                If bInvalidAddressTimeout Then
                                    System.Diagnostics.Debug.WriteLine(Now & " - errorInvalidAddress - error displayed")

                                    If GlobalTray.Icon Is myOnlineIcon Then
                                        GlobalTray.Icon = myOfflineIcon
                                        GlobalTray.ShowBalloonTip(10000, "DAD Offline!", "The OBDII DAD is disconnected or powered off.", System.Windows.Forms.ToolTipIcon.None)
                                    End If
                                End If

                            End If
                        End If
                    End If
                Else
                    ' In serial-port mode, the device is online exactly when the configured port
                    ' name appears in the current list of serial ports.
                    Dim ports As String() = System.IO.Ports.SerialPort.GetPortNames()
                    If ports.Contains(strPort) Then
                        If GlobalTray.Icon Is myOfflineIcon Then
                            GlobalTray.Icon = myOnlineIcon
                            GlobalTray.ShowBalloonTip(10000, "DAD USB", "The OBDII DAD is connected.", ToolTipIcon.None)
                        End If
                    Else
                        If GlobalTray.Icon Is myOnlineIcon Then
                            GlobalTray.Icon = myOfflineIcon
                            GlobalTray.ShowBalloonTip(10000, "DAD USB", "The OBDII DAD is disconnected or powered off.", ToolTipIcon.None)
                        End If
                    End If
                End If
            End If
            System.Threading.Thread.Sleep(1000)
        Loop

    End Sub
    ''' <summary>
    ''' Works as a one-shot. It stops the timer and removes its own handler, so the next time the
    ''' loop arms the timer it attaches the handler exactly once.
    ''' </summary>
    Private Sub tmrInvalidAddress_Elapsed(source As Object, e As System.Timers.ElapsedEventArgs)
        tmrInvalidAddress.Stop()
        RemoveHandler tmrInvalidAddress.Elapsed, AddressOf tmrInvalidAddress_Elapsed
        System.Diagnostics.Debug.WriteLine(Now & " - errorInvalidAddress - error timer elasped")
        bInvalidAddressTimeout = True
    End Sub
    ''' <summary>
    ''' The count includes this process, so a value above 1 means another copy with the same name is
    ''' already running.
    ''' </summary>
    Public Sub CheckForExistingInstance()
        Dim myInstance As Process() = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
        If (myInstance.Length) > 1 Then Application.Exit()
    End Sub

    ''' <summary>
    ''' ST is the service implementation and CT is the contract. The host reuses an existing
    ''' metadata behavior or creates a new one, then removes and re-adds it so only one is present.
    ''' It adds a TCP metadata endpoint at the relative address mex and an unsecured NetTcp endpoint
    ''' for CT at the base address, so baseAddress needs a net.tcp scheme. The caller must open the
    ''' host.
    ''' </summary>
    Public Function CreateServiceHost(Of ST, CT)(baseAddress As Uri) As ServiceHost
        Dim sh As New ServiceHost(GetType(ST), baseAddress)

        Dim smb As ServiceMetadataBehavior =
            If(sh.Description.Behaviors.Find(Of ServiceMetadataBehavior)(),
                  New ServiceMetadataBehavior())

        smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
        smb.HttpGetEnabled = False
        sh.Description.Behaviors.Remove(Of ServiceMetadataBehavior)()
        sh.Description.Behaviors.Add(smb)

        sh.AddServiceEndpoint(
            "IMetadataExchange",
            MetadataExchangeBindings.CreateMexTcpBinding(),
            "mex")

        sh.AddServiceEndpoint(
            GetType(CT),
            New NetTcpBinding(SecurityMode.None),
            String.Empty)

        Return sh

    End Function

End Module
