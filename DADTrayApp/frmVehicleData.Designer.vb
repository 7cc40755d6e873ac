<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVehicleData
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
        Me.CancelFormButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.comboMake = New System.Windows.Forms.ComboBox()
        Me.comboModel = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtVIN = New System.Windows.Forms.TextBox()
        Me.comboModelYear = New System.Windows.Forms.ComboBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CancelFormButton
        '
        Me.CancelFormButton.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelFormButton.Location = New System.Drawing.Point(190, 485)
        Me.CancelFormButton.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.CancelFormButton.Name = "CancelFormButton"
        Me.CancelFormButton.Size = New System.Drawing.Size(170, 53)
        Me.CancelFormButton.TabIndex = 6
        Me.CancelFormButton.Text = "Cancel"
        Me.CancelFormButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 219)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(138, 30)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Vehicle Make"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(32, 127)
        Me.Label2.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(127, 30)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Model Year:"
        '
        'comboMake
        '
        Me.comboMake.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.comboMake.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.comboMake.CausesValidation = False
        Me.comboMake.FormattingEnabled = True
        Me.comboMake.Location = New System.Drawing.Point(37, 269)
        Me.comboMake.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.comboMake.Name = "comboMake"
        Me.comboMake.Size = New System.Drawing.Size(252, 38)
        Me.comboMake.Sorted = True
        Me.comboMake.TabIndex = 3
        '
        'comboModel
        '
        Me.comboModel.CausesValidation = False
        Me.comboModel.FormattingEnabled = True
        Me.comboModel.Location = New System.Drawing.Point(37, 397)
        Me.comboModel.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.comboModel.Name = "comboModel"
        Me.comboModel.Size = New System.Drawing.Size(252, 38)
        Me.comboModel.Sorted = True
        Me.comboModel.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(33, 345)
        Me.Label3.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(147, 30)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Vehicle Model"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(32, 9)
        Me.Label4.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 30)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "VIN:"
        '
        'txtVIN
        '
        Me.txtVIN.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtVIN.Location = New System.Drawing.Point(38, 55)
        Me.txtVIN.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.txtVIN.MaxLength = 17
        Me.txtVIN.Name = "txtVIN"
        Me.txtVIN.Size = New System.Drawing.Size(252, 35)
        Me.txtVIN.TabIndex = 1
        '
        'comboModelYear
        '
        Me.comboModelYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboModelYear.FormattingEnabled = True
        Me.comboModelYear.Items.AddRange(New Object() {"1996", "1997", "1998", "1999", "2000", "2001", "2002", "2003", "2004", "2005", "2006", "2007", "2008", "2009", "2010", "2011", "2012", "2013", "2014"})
        Me.comboModelYear.Location = New System.Drawing.Point(37, 164)
        Me.comboModelYear.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.comboModelYear.Name = "comboModelYear"
        Me.comboModelYear.Size = New System.Drawing.Size(98, 38)
        Me.comboModelYear.TabIndex = 2
        '
        'SaveButton
        '
        Me.SaveButton.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveButton.Location = New System.Drawing.Point(15, 485)
        Me.SaveButton.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(170, 53)
        Me.SaveButton.TabIndex = 5
        Me.SaveButton.Text = "OK"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'frmVehicleData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 30.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(378, 605)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.comboModelYear)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtVIN)
        Me.Controls.Add(Me.comboModel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.comboMake)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CancelFormButton)
        Me.Font = New System.Drawing.Font("Segoe UI Semibold", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(6, 7, 6, 7)
        Me.MaximumSize = New System.Drawing.Size(384, 873)
        Me.MinimumSize = New System.Drawing.Size(384, 412)
        Me.Name = "frmVehicleData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Vehicle Configuration"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CancelFormButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents comboMake As System.Windows.Forms.ComboBox
    Friend WithEvents comboModel As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtVIN As System.Windows.Forms.TextBox
    Friend WithEvents comboModelYear As System.Windows.Forms.ComboBox
    Friend WithEvents SaveButton As System.Windows.Forms.Button
End Class
