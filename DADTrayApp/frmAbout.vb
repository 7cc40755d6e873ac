''' <summary>
''' The program's name and version, from its assembly; OK (or Esc) closes it.
''' </summary>
Public Class frmAbout
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.Icon = My.Resources.TrayIcon
        lblProduct.Text = My.Application.Info.ProductName
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString()
    End Sub
End Class
