' The tray program's own pieces: the Protocol menu's radio items, the report texts and the
' Configuration dialog as ShowConfiguration uses it. Forms need a display (xvfb-run). In the stand-in
' collection, since the library's constructor also sets modUtility's INI path.
<Collection("DAD stand-in")>
Public Class TrayTests

    <Fact>
    Public Sub RadioMenuItemsKeepOneChecked()
        Dim menu As New ToolStripMenuItem("Protocol")
        Dim items = Enumerable.Range(0, 3).Select(Function(i) New ToolStripRadioButtonMenuItem With {.Text = "P" & i}).ToArray()
        menu.DropDownItems.AddRange(items)
        items(0).Checked = True

        items(2).PerformClick()
        Assert.Equal({False, False, True}, items.Select(Function(i) i.Checked))
        ' A click on the checked item leaves it checked.
        items(2).PerformClick()
        Assert.Equal({False, False, True}, items.Select(Function(i) i.Checked))
    End Sub

    <Fact>
    Public Sub EveryReportTextHasAResource()
        For Each name As ResourceName In [Enum].GetValues(GetType(ResourceName))
            Assert.False(String.IsNullOrEmpty(Resources.GetValue(name)), name.ToString())
        Next
        Assert.EndsWith(".pdf", Resources.GetValue(ResourceName.VIR))
    End Sub

    ' What Configuration saves is what GetDADPortInfo reads back after the dialog closes.
    <Fact>
    Public Sub ConfigurationIsReadBackByGetDADPortInfo()
        Dim strIni As String = Path.Combine(Path.GetTempPath(), "tray-" & Guid.NewGuid().ToString("N") & ".ini")
        Dim strDefaultIni As String = modUtility.strDefaultIni
        modUtility.strDefaultIni = strIni
        Try
            Using form As New frmConfiguration
                form.Show()
                form.txtPort.Text = "/dev/ttyUSB7"
                form.txtAddress.Text = "127.0.0.2"
                form.SaveButton.PerformClick()
                Assert.Equal(DialogResult.OK, form.DialogResult)
            End Using
            OtherMethods.GetDADPortInfo()
            Assert.Equal("/dev/ttyUSB7", OtherMethods.strPort)
            Assert.Equal("127.0.0.2", OtherMethods.strHostAddress)
        Finally
            modUtility.strDefaultIni = strDefaultIni
            File.Delete(strIni)
        End Try
    End Sub
End Class
