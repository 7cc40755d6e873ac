' Stand-in for the vehicle's OBD bus as the DAD shows it (see Program.vb): how one ECU message is
' put on the bus and printed with headers on. One class per protocol family, as the adapter's
' protocol numbers (ATSP/BDSP) group them: SAE J1850 PWM and VPW (1, 2), ISO 9141-2 (3), ISO
' 14230-4 KWP with 5 baud and fast init (4, 5) and ISO 15765-4 CAN with 11 or 29 bit IDs at 500
' or 250 kbaud (6 to 9). The ECU address is the one the vehicle file gives, in the bus's form:
' the source address byte on the non-CAN buses (10, 18 ...), the response CAN ID on CAN (7E8 ...
' on 11 bit, 18DAF110 ... on 29 bit, printed as one word as the adapter prints it).

Public MustInherit Class ObdProtocol

    ''' <summary>
    ''' The adapter's protocol number (ATSP/BDSP, ATDPN/BDDPN).
    ''' </summary>
    Public ReadOnly Number As Integer

    Protected Sub New(ByVal number As Integer)
        Me.Number = number
    End Sub

    ''' <summary>
    ''' True on ISO 15765-4, where SAE J1979 lays out the responses differently (see Ecu.Answer).
    ''' </summary>
    Public Overridable ReadOnly Property IsCan As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The ISO key words the bus set up with, as ATKW/BDKW print them; Nothing on buses that
    ''' have none.
    ''' </summary>
    Public Overridable ReadOnly Property KeyWords As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The lines the adapter prints for one message of an ECU, each starting with the header.
    ''' </summary>
    Public MustOverride Function Frames(ByVal ecuAddress As String, ByVal message As Byte()) As List(Of String)

    ''' <summary>
    ''' Nothing for a number that names no protocol.
    ''' </summary>
    Public Shared Function ByNumber(ByVal number As Integer) As ObdProtocol
        Select Case number
            Case 1, 2
                Return New SaeJ1850(number)
            Case 3
                Return New Iso9141()
            Case 4, 5
                Return New Iso14230(number)
            Case 6 To 9
                Return New Iso15765(number)
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Shared Function HexBytes(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>
    ''' The checksum of ISO 9141-2 and ISO 14230-4: the sum of all bytes before it, modulo 256.
    ''' </summary>
    Protected Shared Function Sum(ByVal bytes As IEnumerable(Of Byte)) As Byte
        Return CByte(bytes.Sum(Function(b) CInt(b)) And &HFF)
    End Function

End Class

''' <summary>
''' SAE J1850: header byte, target 6B (the tester, functional response), source address, up to
''' 7 data bytes, then the CRC-8 of them all (polynomial 1D, start FF, inverted). The response
''' header is 41 on PWM (1) and 48 on VPW (2).
''' </summary>
Public Class SaeJ1850
    Inherits ObdProtocol

    Public Sub New(ByVal number As Integer)
        MyBase.New(number)
    End Sub

    Public Overrides Function Frames(ByVal ecuAddress As String, ByVal message As Byte()) As List(Of String)
        Dim frame As New List(Of Byte) From {If(Number = 1, CByte(&H41), CByte(&H48)), &H6B, Convert.ToByte(ecuAddress, 16)}
        frame.AddRange(message)
        frame.Add(Crc(frame))
        Return New List(Of String) From {HexBytes(frame)}
    End Function

    Private Shared Function Crc(ByVal bytes As IEnumerable(Of Byte)) As Byte
        Dim value As Integer = &HFF
        For Each b As Byte In bytes
            value = value Xor b
            For bit As Integer = 1 To 8
                value = If((value And &H80) <> 0, ((value << 1) Xor &H1D) And &HFF, (value << 1) And &HFF)
            Next
        Next
        Return CByte(value Xor &HFF)
    End Function

End Class

''' <summary>
''' ISO 9141-2: header 48, target 6B, source address, up to 7 data bytes, sum checksum. The bus
''' is set up by a 5 baud init whose key words are 08 08.
''' </summary>
Public Class Iso9141
    Inherits ObdProtocol

    Public Sub New()
        MyBase.New(3)
    End Sub

    Public Overrides ReadOnly Property KeyWords As String
        Get
            Return "1:08 2:08"
        End Get
    End Property

    Public Overrides Function Frames(ByVal ecuAddress As String, ByVal message As Byte()) As List(Of String)
        Dim frame As New List(Of Byte) From {&H48, &H6B, Convert.ToByte(ecuAddress, 16)}
        frame.AddRange(message)
        frame.Add(Sum(frame))
        Return New List(Of String) From {HexBytes(frame)}
    End Function

End Class

''' <summary>
''' ISO 14230-4 (KWP2000): format byte 80 plus the data length, target F1 (the tester), source
''' address, the data, sum checksum. 5 baud init (4) and fast init (5) differ only in how the bus
''' is woken; both set it up with key words E9 8F (key word 2025: length in the format byte,
''' target and source in the header, normal timing).
''' </summary>
Public Class Iso14230
    Inherits ObdProtocol

    Public Sub New(ByVal number As Integer)
        MyBase.New(number)
    End Sub

    Public Overrides ReadOnly Property KeyWords As String
        Get
            Return "1:E9 2:8F"
        End Get
    End Property

    Public Overrides Function Frames(ByVal ecuAddress As String, ByVal message As Byte()) As List(Of String)
        Dim frame As New List(Of Byte) From {CByte(&H80 Or message.Length), &HF1, Convert.ToByte(ecuAddress, 16)}
        frame.AddRange(message)
        frame.Add(Sum(frame))
        Return New List(Of String) From {HexBytes(frame)}
    End Function

End Class

''' <summary>
''' ISO 15765-4: the header is the response CAN ID; a message of up to 7 bytes goes in one single
''' frame, a longer one in a first frame and consecutive frames (the adapter sends the flow
''' control itself). Every frame carries 8 data bytes, padded with 00. The four CAN protocols
''' differ only in ID length and bit rate, which the vehicle file's ECU addresses follow.
''' </summary>
Public Class Iso15765
    Inherits ObdProtocol

    Public Sub New(ByVal number As Integer)
        MyBase.New(number)
    End Sub

    Public Overrides ReadOnly Property IsCan As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Frames(ByVal ecuAddress As String, ByVal message As Byte()) As List(Of String)
        Dim frameData As New List(Of List(Of Byte))
        If message.Length <= 7 Then
            frameData.Add(New List(Of Byte) From {CByte(message.Length)})
            frameData(0).AddRange(message)
        Else
            frameData.Add(New List(Of Byte) From {CByte(&H10 Or (message.Length >> 8)), CByte(message.Length And &HFF)})
            frameData(0).AddRange(message.Take(6))
            Dim sequence As Integer = 1
            For offset As Integer = 6 To message.Length - 1 Step 7
                frameData.Add(New List(Of Byte) From {CByte(&H20 Or (sequence And &HF))})
                frameData(frameData.Count - 1).AddRange(message.Skip(offset).Take(7))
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
