<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFirmwareWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.WizardControl1 = New Syncfusion.Windows.Forms.Tools.WizardControl()
        Me.GradientPanel1 = New Syncfusion.Windows.Forms.Tools.GradientPanel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.WizardContainer1 = New Syncfusion.Windows.Forms.Tools.WizardContainer()
        Me.WizardControlPage1 = New Syncfusion.Windows.Forms.Tools.WizardControlPage(Me.components)
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.WizardControl1.GridBagLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControl1.SuspendLayout()
        CType(Me.GradientPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GradientPanel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardContainer1.SuspendLayout()
        CType(Me.WizardControlPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControlPage1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WizardControl1
        '
        '
        '
        '
        Me.WizardControl1.BackButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WizardControl1.BackButton.Location = New System.Drawing.Point(333, 468)
        Me.WizardControl1.BackButton.Name = "backButton"
        Me.WizardControl1.BackButton.Text = "<< Back"
        Me.WizardControl1.BackButton.Visible = False
        Me.WizardControl1.Banner = Nothing
        Me.WizardControl1.BannerPanel = Me.GradientPanel1
        '
        '
        '
        Me.WizardControl1.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WizardControl1.CancelButton.Location = New System.Drawing.Point(573, 468)
        Me.WizardControl1.CancelButton.Name = "cancelButton"
        Me.WizardControl1.CancelButton.Text = "Cancel"
        Me.WizardControl1.Controls.Add(Me.WizardContainer1)
        Me.WizardControl1.Controls.Add(Me.GradientPanel1)
        Me.WizardControl1.Description = Nothing
        '
        '
        '
        Me.WizardControl1.FinishButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WizardControl1.FinishButton.Location = New System.Drawing.Point(568, 468)
        Me.WizardControl1.FinishButton.Name = "finishButton"
        Me.WizardControl1.FinishButton.Text = "Finish"
        Me.WizardControl1.FinishButton.Visible = False
        Me.WizardControl1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        '
        '
        '
        Me.WizardControl1.GridBagLayout.ContainerControl = Me.WizardControl1
        '
        '
        '
        Me.WizardControl1.HelpButton.Location = New System.Drawing.Point(568, 468)
        Me.WizardControl1.HelpButton.Name = "helpButton"
        Me.WizardControl1.HelpButton.Text = "Help"
        Me.WizardControl1.HelpButton.Visible = False
        Me.WizardControl1.Location = New System.Drawing.Point(1, 0)
        Me.WizardControl1.Name = "WizardControl1"
        '
        '
        '
        Me.WizardControl1.NextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WizardControl1.NextButton.Location = New System.Drawing.Point(488, 468)
        Me.WizardControl1.NextButton.Name = "nextButton"
        Me.WizardControl1.NextButton.Text = "Next >>"
        Me.WizardControl1.SelectedWizardPage = Me.WizardControlPage1
        Me.WizardControl1.Size = New System.Drawing.Size(648, 496)
        Me.WizardControl1.TabIndex = 0
        Me.WizardControl1.Title = Nothing
        Me.WizardControl1.WizardPageContainer = Me.WizardContainer1
        Me.WizardControl1.WizardPages = New Syncfusion.Windows.Forms.Tools.WizardControlPage() {Me.WizardControlPage1}
        '
        'GradientPanel1
        '
        Me.GradientPanel1.Controls.Add(Me.PictureBox1)
        Me.GradientPanel1.Controls.Add(Me.Label1)
        Me.GradientPanel1.Controls.Add(Me.Label2)
        Me.GradientPanel1.Location = New System.Drawing.Point(0, 0)
        Me.GradientPanel1.Name = "GradientPanel1"
        Me.GradientPanel1.Size = New System.Drawing.Size(648, 70)
        Me.GradientPanel1.TabIndex = 12
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.DADTrayApp.My.Resources.Resources.Webp_net_resizeimage1
        Me.PictureBox1.Location = New System.Drawing.Point(413, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(225, 56)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI Semibold", 15.75!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(302, 30)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "DAD Firmware Update Wizard"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(552, 43)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Attach all cables as shown and click Next to Continue " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "or Cancel to" &
    " Exit"
        '
        'WizardContainer1
        '
        Me.WizardContainer1.Controls.Add(Me.WizardControlPage1)
        Me.WizardContainer1.Location = New System.Drawing.Point(0, 70)
        Me.WizardContainer1.Name = "WizardContainer1"
        Me.WizardContainer1.Size = New System.Drawing.Size(648, 385)
        Me.WizardContainer1.TabIndex = 1
        '
        'WizardControlPage1
        '
        Me.WizardControlPage1.BackVisible = False
        Me.WizardControlPage1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.WizardControlPage1.Controls.Add(Me.Label3)
        Me.WizardControlPage1.Controls.Add(Me.PictureBox2)
        Me.WizardControlPage1.Controls.Add(Me.ProgressBar1)
        Me.WizardControlPage1.Description = "This is the description of the Wizard Page"
        Me.WizardControlPage1.FullPage = False
        Me.WizardControlPage1.HelpVisible = False
        Me.WizardControlPage1.LayoutName = "Card1"
        Me.WizardControlPage1.Location = New System.Drawing.Point(0, 0)
        Me.WizardControlPage1.Name = "WizardControlPage1"
        Me.WizardControlPage1.NextPage = Nothing
        Me.WizardControlPage1.PreviousPage = Nothing
        Me.WizardControlPage1.Size = New System.Drawing.Size(648, 385)
        Me.WizardControlPage1.TabIndex = 0
        Me.WizardControlPage1.Title = "Page Title"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = Global.DADTrayApp.My.Resources.Resources.OIS_Firmware_Update1
        Me.PictureBox2.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(640, 326)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 13
        Me.PictureBox2.TabStop = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(7, 359)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(633, 23)
        Me.ProgressBar1.TabIndex = 12
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(70, 329)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(512, 21)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "DO NOT REMOVE ANY CABLES OR TURN OFF PC UNTIL COMPLETE!" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmFirmwareWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 30.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(647, 500)
        Me.Controls.Add(Me.WizardControl1)
        Me.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(5, 9, 5, 9)
        Me.MinimumSize = New System.Drawing.Size(16, 350)
        Me.Name = "frmFirmwareWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Firmware Update Wizard"
        CType(Me.WizardControl1.GridBagLayout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        CType(Me.GradientPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GradientPanel1.ResumeLayout(False)
        Me.GradientPanel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardContainer1.ResumeLayout(False)
        CType(Me.WizardControlPage1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControlPage1.ResumeLayout(False)
        Me.WizardControlPage1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WizardControl1 As Syncfusion.Windows.Forms.Tools.WizardControl
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GradientPanel1 As Syncfusion.Windows.Forms.Tools.GradientPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents WizardContainer1 As Syncfusion.Windows.Forms.Tools.WizardContainer
    Friend WithEvents WizardControlPage1 As Syncfusion.Windows.Forms.Tools.WizardControlPage
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
