<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmClearCodes
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.StartTestButton = New System.Windows.Forms.Button()
        Me.ProgressIndicator1 = New ProgressControls.ProgressIndicator()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'StartTestButton
        '
        Me.StartTestButton.Font = New System.Drawing.Font("Segoe UI Semibold", 27.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartTestButton.Location = New System.Drawing.Point(91, 415)
        Me.StartTestButton.Name = "StartTestButton"
        Me.StartTestButton.Size = New System.Drawing.Size(234, 78)
        Me.StartTestButton.TabIndex = 3
        Me.StartTestButton.Text = "Clear DTC's"
        Me.StartTestButton.UseVisualStyleBackColor = True
        '
        'ProgressIndicator1
        '
        Me.ProgressIndicator1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ProgressIndicator1.BackColor = System.Drawing.Color.White
        Me.ProgressIndicator1.BackgroundImage = Global.DADTrayApp.My.Resources.Resources.CarDiagWash
        Me.ProgressIndicator1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ProgressIndicator1.CircleColor = System.Drawing.Color.DarkBlue
        Me.ProgressIndicator1.CircleSize = 0.6!
        Me.ProgressIndicator1.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Bold)
        Me.ProgressIndicator1.ForeColor = System.Drawing.Color.Black
        Me.ProgressIndicator1.Location = New System.Drawing.Point(7, 9)
        Me.ProgressIndicator1.Name = "ProgressIndicator1"
        Me.ProgressIndicator1.NumberOfCircles = 12
        Me.ProgressIndicator1.Percentage = 0!
        Me.ProgressIndicator1.ShowText = True
        Me.ProgressIndicator1.Size = New System.Drawing.Size(380, 380)
        Me.ProgressIndicator1.TabIndex = 4
        Me.ProgressIndicator1.TextDisplay = ProgressControls.TextDisplayModes.Percentage
        '
        'TextBox4
        '
        Me.TextBox4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox4.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox4.Location = New System.Drawing.Point(394, 0)
        Me.TextBox4.Multiline = True
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox4.Size = New System.Drawing.Size(400, 572)
        Me.TextBox4.TabIndex = 5
        Me.TextBox4.WordWrap = False
        '
        'frmClearCodes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(394, 572)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.StartTestButton)
        Me.Controls.Add(Me.ProgressIndicator1)
        Me.Font = New System.Drawing.Font("Segoe UI Semibold", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(800, 600)
        Me.MinimumSize = New System.Drawing.Size(400, 600)
        Me.Name = "frmClearCodes"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StartTestButton As Button
    Friend WithEvents ProgressIndicator1 As ProgressControls.ProgressIndicator
    Friend WithEvents TextBox4 As TextBox
End Class
