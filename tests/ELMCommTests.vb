' clsELMComm's reading of the adapter's reply lines (ProcessResponse): which error each line
' reports and whether the reply is fatal.
Public Class ELMCommTests

    Private Shared Function Errors(elm As clsELMComm, ParamArray lines() As String) As clsELMComm.enumErrorCodes()
        Dim codes As New List(Of clsELMComm.enumErrorCodes)
        AddHandler elm.DeviceError, Sub(code As clsELMComm.enumErrorCodes, strText As String) codes.Add(code)
        For Each strLine As String In lines
            elm.ProcessResponse(strLine)
        Next
        Return codes.ToArray()
    End Function

    ' Each message gets its own error, ahead of the broader DATA ERROR and NO DATA, and a
    ' non-fatal line after a fatal one leaves the reply fatal.
    <Fact>
    Public Sub ErrorLinesAreReadByTheirOwnMessage()
        Dim elm As New clsELMComm
        Assert.Equal({clsELMComm.enumErrorCodes.DATA_ERROR, clsELMComm.enumErrorCodes.ECU_RESP_ERROR, clsELMComm.enumErrorCodes.ISO_KWP_P2_TIMEOUT},
            Errors(elm, "<DATA ERROR", "Fast ECU Response Data Error", "PID no Data, ISO KWP P2 Timeout"))
        Assert.False(elm.FatalError)

        Assert.Equal({clsELMComm.enumErrorCodes.BUS_BUSY, clsELMComm.enumErrorCodes.W1_ERROR}, Errors(elm, "BUS BUSY", "W1_ERROR"))
        Assert.True(elm.FatalError)
    End Sub
End Class
