' Stand-in for the DAD's self-test module, the second serial device the library's SelfTest finds
' through WMI ("WEP DAD Self-Test Module") and tells, over its own port, which protocol to play a
' vehicle on: an ECU simulator wired to the DAD's vehicle side. It answers the commands the
' library sends it, each reply ended as the DAD's (see Program.vb): ATSP n starts playing on
' protocol n and names it, ATI stops playing and gives the simulator's banner, and anything else
' is not understood. While it plays, the DAD stand-in's vehicle is this simulated ECU on that
' protocol (see Adapter.VehicleRequest).

Public Class SelfTester

    Public Const Description As String = "WEP DAD Self-Test Module"

    ' The protocol names the library looks for in the answer to ATSP, by ATSP number.
    Private Shared ReadOnly Names As String() = {"", "J1850_PWM", "J1850_VPW", "ISO_9141_2",
        "ISO_14230_4_KWP_5BAUD", "ISO_14230_4_KWP_FAST", "CAN_11_500", "CAN_29_500", "CAN_11_250", "CAN_29_250"}

    ' 0 while the simulator is not playing a vehicle; 1 to 9 the protocol it plays on.
    Public Protocol As Integer = 0

    Public Function Execute(ByVal strLine As String) As String
        Dim cmd As String = strLine.Replace(" ", "").ToUpperInvariant()
        Dim strAnswer As String
        If cmd = "ATI" Then
            Protocol = 0
            strAnswer = "SYDERIO ECU Simulator"
        ElseIf cmd Like "ATSP[1-9]" Then
            Protocol = CInt(cmd.Substring(4))
            strAnswer = Names(Protocol)
        Else
            strAnswer = "What is that?"
        End If
        Return strAnswer & vbCrLf & ">"
    End Function

    ''' <summary>
    ''' The ECUs on the bus the simulator plays: one engine ECU, addressed in the form of its
    ''' protocol (source address 10, CAN ID 7E8 or 18DAF110), holding no data but its PID
    ''' support. On the protocol the vehicle file tells it to fail (selftest-fail) the ECU's
    ''' answers break off after their first byte (see Adapter.VehicleRequest).
    ''' </summary>
    Public Function Ecus() As List(Of Ecu)
        Dim strAddress As String = If(Protocol < 6, "10", If(Protocol Mod 2 = 1, "18DAF110", "7E8"))
        Return New List(Of Ecu) From {New Ecu With {.Address = strAddress}}
    End Function

End Class
