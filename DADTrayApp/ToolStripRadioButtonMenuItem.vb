''' <summary>
''' A menu item that works as an option button: the items of this kind under one menu form a group
''' in which one item is checked at a time. Checking one clears the others; a click on the checked
''' item leaves it checked.
''' </summary>
Public Class ToolStripRadioButtonMenuItem
    Inherits ToolStripMenuItem

    Public Sub New()
        CheckOnClick = True
    End Sub

    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        ' Owner is the drop-down the item was added to; before that the item has no group.
        If Not Checked OrElse Owner Is Nothing Then Return
        For Each item As ToolStripItem In Owner.Items
            Dim other = TryCast(item, ToolStripRadioButtonMenuItem)
            If other IsNot Nothing AndAlso other IsNot Me Then other.Checked = False
        Next
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        ' CheckOnClick would uncheck the checked item and leave the group with none, so it is off
        ' for a click on that item; the click still closes the menu and raises Click.
        CheckOnClick = Not Checked
        MyBase.OnClick(e)
        CheckOnClick = True
    End Sub
End Class
