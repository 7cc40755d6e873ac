Imports QUAVARIX

''' <summary>
''' Edits where the DAD is found: its serial port and its Wi-Fi address, kept in the INI through
''' modUtility, where GetDADPortInfo reads them again when the dialog closes. Detect asks WMI for the
''' DAD's port (DetectDADPort); Find scans the local networks for it (FindDADIP).
''' </summary>
Public Class frmConfiguration
    ''' <summary>
    ''' The installed INI, which GetDADPortInfo reads the address from before the default INI.
    ''' </summary>
    Private Const strInstalledIni As String = "C:\Program Files (x86)\California LORVETRO\quavarix.ini"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.Icon = My.Resources.TrayIcon
        ' ShowConfiguration has just read these with GetDADPortInfo.
        txtPort.Text = OtherMethods.strPort
        txtAddress.Text = OtherMethods.strHostAddress
    End Sub

    Private Sub DetectPortButton_Click(sender As Object, e As EventArgs) Handles DetectPortButton.Click
        Dim strFound As String = DetectDADPort()
        If strFound Is Nothing Then
            MsgBox("No DAD was found on the serial ports.", MsgBoxStyle.Exclamation)
        Else
            txtPort.Text = strFound
        End If
    End Sub

    Private Sub FindAddressButton_Click(sender As Object, e As EventArgs) Handles FindAddressButton.Click
        Cursor = Cursors.WaitCursor
        Dim strFound As String = FindDADIP()
        Cursor = Cursors.Default
        If String.IsNullOrEmpty(strFound) Then
            MsgBox("No DAD was found on the network.", MsgBoxStyle.Exclamation)
        Else
            txtAddress.Text = strFound
        End If
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        modUtility.WriteToken("InterfaceModule", "Port", txtPort.Text)
        ' Written to both files GetDADPortInfo reads, so the installed INI cannot hide the new value.
        modUtility.WriteToken("InterfaceModule", "Address", txtAddress.Text)
        modUtility.WriteToken("InterfaceModule", "Address", txtAddress.Text, strInstalledIni)
        DialogResult = DialogResult.OK
    End Sub
End Class
