''' <summary>
''' A yes/no question about what the tester sees on the vehicle. The caller sets lblMessage and
''' reads ShowDialog's result: DialogResult.Yes or DialogResult.No, from the button clicked. It is
''' shown from the quick test's worker thread with no owner, so it stays on top.
''' </summary>
Public Class frmVisualBox
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.Icon = My.Resources.TrayIcon
    End Sub
End Class
