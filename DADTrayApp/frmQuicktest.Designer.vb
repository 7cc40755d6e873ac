<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmQuicktest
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmQuicktest))
		Me.CancelFormButton = New System.Windows.Forms.Button()
		Me.StartTestButton = New System.Windows.Forms.Button()
		Me.TextBox4 = New System.Windows.Forms.TextBox()
		Me.ProgressIndicator1 = New ProgressControls.ProgressIndicator()
		Me.PictureBox1 = New System.Windows.Forms.PictureBox()
		Me.PictureBox2 = New System.Windows.Forms.PictureBox()
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'CancelFormButton
		'
		Me.CancelFormButton.Font = New System.Drawing.Font("Segoe UI Semibold", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CancelFormButton.Location = New System.Drawing.Point(91, 526)
		Me.CancelFormButton.Name = "CancelFormButton"
		Me.CancelFormButton.Size = New System.Drawing.Size(234, 32)
		Me.CancelFormButton.TabIndex = 0
		Me.CancelFormButton.Text = "Abort Test"
		Me.CancelFormButton.UseVisualStyleBackColor = True
		'
		'StartTestButton
		'
		Me.StartTestButton.Font = New System.Drawing.Font("Segoe UI Semibold", 27.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.StartTestButton.Location = New System.Drawing.Point(91, 440)
		Me.StartTestButton.Name = "StartTestButton"
		Me.StartTestButton.Size = New System.Drawing.Size(234, 78)
		Me.StartTestButton.TabIndex = 3
		Me.StartTestButton.Text = "Start Test"
		Me.StartTestButton.UseVisualStyleBackColor = True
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
		'ProgressIndicator1
		'
		Me.ProgressIndicator1.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.ProgressIndicator1.BackColor = System.Drawing.Color.White
		Me.ProgressIndicator1.BackgroundImage = My.Resources.Resources.CarDiagWash
		Me.ProgressIndicator1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
		Me.ProgressIndicator1.CircleColor = System.Drawing.Color.DarkBlue
		Me.ProgressIndicator1.CircleSize = 0.6!
		Me.ProgressIndicator1.Font = New System.Drawing.Font("Segoe UI", 21.75!, System.Drawing.FontStyle.Bold)
		Me.ProgressIndicator1.ForeColor = System.Drawing.Color.Black
		Me.ProgressIndicator1.Location = New System.Drawing.Point(7, 61)
		Me.ProgressIndicator1.Name = "ProgressIndicator1"
		Me.ProgressIndicator1.NumberOfCircles = 12
		Me.ProgressIndicator1.Percentage = 0!
		Me.ProgressIndicator1.ShowText = True
		Me.ProgressIndicator1.Size = New System.Drawing.Size(380, 380)
		Me.ProgressIndicator1.TabIndex = 4
		Me.ProgressIndicator1.TextDisplay = ProgressControls.TextDisplayModes.Text
		'
		'PictureBox1
		'
		Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
		Me.PictureBox1.Location = New System.Drawing.Point(7, 29)
		Me.PictureBox1.Name = "PictureBox1"
		Me.PictureBox1.Size = New System.Drawing.Size(123, 59)
		Me.PictureBox1.TabIndex = 6
		Me.PictureBox1.TabStop = False
		Me.PictureBox1.Visible = False
		'
		'PictureBox2
		'
		Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
		Me.PictureBox2.Location = New System.Drawing.Point(171, 29)
		Me.PictureBox2.Name = "PictureBox2"
		Me.PictureBox2.Size = New System.Drawing.Size(216, 59)
		Me.PictureBox2.TabIndex = 7
		Me.PictureBox2.TabStop = False
		'
		'frmQuicktest
		'
		Me.CancelButton = Me.CancelFormButton
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.ClientSize = New System.Drawing.Size(394, 562)
		Me.Controls.Add(Me.PictureBox2)
		Me.Controls.Add(Me.PictureBox1)
		Me.Controls.Add(Me.TextBox4)
		Me.Controls.Add(Me.StartTestButton)
		Me.Controls.Add(Me.CancelFormButton)
		Me.Controls.Add(Me.ProgressIndicator1)
		Me.Font = New System.Drawing.Font("Segoe UI Semibold", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MaximumSize = New System.Drawing.Size(800, 600)
		Me.MinimumSize = New System.Drawing.Size(400, 600)
		Me.Name = "frmQuicktest"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Perform a Quick Test"
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents CancelFormButton As Button
	Friend WithEvents StartTestButton As Button
	Friend WithEvents ProgressIndicator1 As ProgressControls.ProgressIndicator
	Friend WithEvents TextBox4 As TextBox
	Friend WithEvents PictureBox1 As PictureBox
	Friend WithEvents PictureBox2 As PictureBox
End Class
