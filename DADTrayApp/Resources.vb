''' <summary>
''' The texts frmQuicktest writes into the vehicle inspection report: the report template's file
''' name and the words for each result.
''' </summary>
Public Enum ResourceName
    VIR
    PASS
    FAIL
    READY
    NOT_READY
    NOT_READY_RESULT
End Enum

''' <summary>
''' Looks the texts up among the program's string resources (My Project\Resources.resx), each
''' stored under its ResourceName, in the culture of My.Resources.
''' </summary>
Public Class Resources
    Public Shared Function GetValue(name As ResourceName) As String
        Return My.Resources.ResourceManager.GetString(name.ToString(), My.Resources.Culture)
    End Function
End Class
