' Collects a vehicle's VIN, make, model and model year in a modal dialog and returns them through
' public fields once Save sets an OK result. Under the es-MX or es-ES UI culture, the make list is
' filled from a dBASE table in the application's Data folder. Each make selection then refills the
' model list from a second table, filtered by the make's numeric key. Under other cultures, both
' combo boxes keep their designer contents, so their text is whatever the user types or picks.
Imports System.Data.OleDb

Public Class frmVehicleData
    ''' <summary>
    ''' These are set only by SaveButton_Click, so after Cancel they keep whatever values they had
    ''' before.
    ''' </summary>
    Public VIN As String
    Public Make As String
    Public Model As String
    Public ModelYear As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.Icon = My.Resources.TrayIcon

    End Sub

    Private Sub frmVehicleData_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The designer's year list must hold at least one item, because index 0 on an empty list
        ' throws.
        comboModelYear.SelectedIndex = 0
        If System.Threading.Thread.CurrentThread.CurrentUICulture.ToString = "es-MX" Or _
            System.Threading.Thread.CurrentThread.CurrentUICulture.ToString = "es-ES" Then
            LoadMarcas()
        End If

    End Sub

    Private Sub CancelFormButton_Click(sender As Object, e As EventArgs) Handles CancelFormButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub



    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        VIN = txtVIN.Text
        Make = comboMake.Text
        Model = comboModel.Text
        ModelYear = comboModelYear.Text
        ' Assigning a result to a modal form closes it, and ShowDialog returns this value to the
        ' caller, which then reads the fields.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub


    Private Sub comboMake_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboMake.SelectedIndexChanged

        If System.Threading.Thread.CurrentThread.CurrentUICulture.ToString = "es-MX" Or _
            System.Threading.Thread.CurrentThread.CurrentUICulture.ToString = "es-ES" Then
            ' Key is the integer key of the bound KeyValuePair, which came from the basedatos
            ' column of the make table.
            LoadSubmarcas(comboMake.SelectedItem.Key)

        End If
    End Sub


    Private Sub LoadMarcas()
        Dim direccion As String = Application.StartupPath + "\Data\"
        Dim filedbf As String = "marca"

        Dim strconsult As String = "SELECT * FROM " + filedbf


        ' With the dBASE IV provider, Data Source names a folder and the table name in the query
        ' names a .dbf file inside it, so this reads Data\marca.dbf.
        Dim constring As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + direccion + " ;Extended Properties=dBASE IV;User ID=Admin;Password="


        Dim lintClave As Integer
        Dim lstrTexto As String
        Try
            Dim conDataBase As OleDbConnection = New OleDbConnection(constring)
            conDataBase.Open()
            Dim consult As OleDbCommand = New OleDbCommand(strconsult, conDataBase)
            Dim reader As OleDbDataReader = consult.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim dataSource As New Dictionary(Of Integer, String)
            Do While reader.Read
                lstrTexto = reader("pantalla").ToString()
                lintClave = reader("basedatos")
                ' A repeated basedatos code makes Add throw, which lands in the catch and leaves
                ' comboMake unbound.
                dataSource.Add(lintClave, lstrTexto)
            Loop
            conDataBase.Close()
            comboMake.DataSource = New BindingSource(dataSource, Nothing)
            comboMake.DisplayMember = "Value"
            comboMake.ValueMember = "Key"

        Catch ex As Exception
            MsgBox(ex.Message.ToString)

        End Try

    End Sub

    Private Sub LoadSubmarcas(ByVal intmarca As Integer)
        Dim direccion As String = Application.StartupPath + "\Data\"
        Dim filedbf As String = "submarca"

        ' Only models whose marca column equals the chosen make's key are listed.
        Dim strconsult As String = "SELECT * FROM " + filedbf + " where marca = " + intmarca.ToString


        Dim constring As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + direccion + " ;Extended Properties=dBASE IV;User ID=Admin;Password="


        Dim lintClave As Integer
        Dim lstrTexto As String
        Try
            Dim conDataBase As OleDbConnection = New OleDbConnection(constring)
            conDataBase.Open()
            Dim consult As OleDbCommand = New OleDbCommand(strconsult, conDataBase)
            Dim reader As OleDbDataReader = consult.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim dataSource As New Dictionary(Of Integer, String)
            Do While reader.Read
                lintClave = reader.Item("idsubmarca")
                lstrTexto = reader.Item("pantalla").ToString()
                dataSource.Add(lintClave, lstrTexto)
            Loop
            conDataBase.Close()

            comboModel.DataSource = New BindingSource(dataSource, Nothing)
            comboModel.DisplayMember = "Value"
            comboModel.ValueMember = "Key"


        Catch ex As Exception
            MsgBox(ex.Message.ToString)

        End Try
    End Sub

    Private Sub txtVIN_TextChanged(sender As Object, e As EventArgs) Handles txtVIN.TextChanged
        ' Setting Text raises TextChanged again, so leading I's are stripped one per pass until
        ' none remain, e.g. "IIAB" becomes "IAB", then "AB".
        If txtVIN.Text.StartsWith("I") Then
            txtVIN.Text = txtVIN.Text.Substring(1)
        End If

    End Sub
End Class
