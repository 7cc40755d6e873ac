' Stand-in for the vehicle's OBD bus as the DAD shows it (see Program.vb): how one ECU's response
' is cut into frames and printed with headers on. One class per protocol, by its ATSP number; only
' ISO 15765-4 CAN 11 bit 500 kbaud (6) is here so far. J1850 PWM/VPW (1, 2), ISO 9141-2 (3),
' KWP (4, 5) and the other CAN buses (7 to 9) would be further subclasses listed in ByNumber.

Public MustInherit Class ObdProtocol

    Public MustOverride ReadOnly Property Number As Integer

    ''' <summary>
    ''' The ISO key words the bus set up with (ATKW/BDKW); Nothing on buses that have none.
    ''' </summary>
    Public Overridable ReadOnly Property KeyWords As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The lines the adapter prints for one ECU's response, each starting with the header.
    ''' </summary>
    Public MustOverride Function Frames(ByVal ecuAddress As String, ByVal response As Byte()) As List(Of String)

    ''' <summary>
    ''' Nothing for a protocol the stand-in does not speak.
    ''' </summary>
    Public Shared Function ByNumber(ByVal number As Integer) As ObdProtocol
        Select Case number
            Case 6
                Return New Can11Bit500()
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Shared Function HexBytes(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

End Class

''' <summary>
''' ISO 15765-4: the header is the 11 bit response identifier (7E8 to 7EF); a response of up to 7
''' bytes goes in one single frame, a longer one in a first frame and consecutive frames (the
''' adapter sends the flow control itself). Every frame carries 8 data bytes, padded with 00.
''' </summary>
Public Class Can11Bit500
    Inherits ObdProtocol

    Public Overrides ReadOnly Property Number As Integer
        Get
            Return 6
        End Get
    End Property

    Public Overrides Function Frames(ByVal ecuAddress As String, ByVal response As Byte()) As List(Of String)
        Dim frameData As New List(Of List(Of Byte))
        If response.Length <= 7 Then
            frameData.Add(New List(Of Byte) From {CByte(response.Length)})
            frameData(0).AddRange(response)
        Else
            frameData.Add(New List(Of Byte) From {CByte(&H10 Or (response.Length >> 8)), CByte(response.Length And &HFF)})
            frameData(0).AddRange(response.Take(6))
            Dim sequence As Integer = 1
            For offset As Integer = 6 To response.Length - 1 Step 7
                frameData.Add(New List(Of Byte) From {CByte(&H20 Or (sequence And &HF))})
                frameData(frameData.Count - 1).AddRange(response.Skip(offset).Take(7))
                sequence += 1
            Next
        End If
        Dim lines As New List(Of String)
        For Each data As List(Of Byte) In frameData
            While data.Count < 8
                data.Add(0)
            End While
            lines.Add(ecuAddress & " " & HexBytes(data))
        Next
        Return lines
    End Function

End Class
