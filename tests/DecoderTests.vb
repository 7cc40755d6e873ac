' The four protocol decoders, fed reply lines as the adapter prints them with headers on (one line a
' Decode call), collecting what they raise through MessageDecoded.
Public Class DecoderTests

    Private Shared Function Decoded(decoder As IOBDDecoderFactory, ParamArray lines() As String) As List(Of IOBDMessage)
        Dim messages As New List(Of IOBDMessage)
        AddHandler decoder.MessageDecoded, Sub(m As IOBDMessage) messages.Add(m)
        For Each strLine As String In lines
            Assert.True(decoder.Decode(strLine))
        Next
        Return messages
    End Function

    Private Shared Function Bytes(strHex As String) As Byte()
        Return strHex.Split(" "c).Select(Function(s) Convert.ToByte(s, 16)).ToArray()
    End Function

    ' CAN 11-bit: identifier 7E8 (ECU 1 response), single frame PCI 06, then the six data bytes.
    <Fact>
    Public Sub ISO15765SingleFrame()
        Dim m = Assert.Single(Decoded(New clsDecodeISO15765(), "7E8 06 41 00 BE 3E B8 11"))
        Assert.Equal(Bytes("07 E8"), m.SourceAddress)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
    End Sub

    ' First frame of 0x14 = 20 bytes, then consecutive frames 21 and 22: one message with all 20.
    ' A later reply from the same ECU is a new message; the joined one keeps its 20 bytes.
    <Fact>
    Public Sub ISO15765MultiFrameIsJoined()
        Dim messages = Decoded(New clsDecodeISO15765(),
            "7E9 10 14 49 02 01 31 44 34",
            "7E9 21 47 50 32 35 52 35 35",
            "7E9 22 42 31 32 33 34 35 36",
            "7E9 06 41 00 BE 3E B8 11")
        Assert.Equal(2, messages.Count)
        Assert.Equal(Bytes("07 E9"), messages(0).SourceAddress)
        Assert.Equal(Bytes("49 02 01 31 44 34 47 50 32 35 52 35 35 42 31 32 33 34 35 36"), messages(0).DataByte)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), messages(1).DataByte)
    End Sub

    ' A consecutive frame with no first frame before it fails and leaves the earlier message as it was.
    <Fact>
    Public Sub ISO15765ConsecutiveFrameWithoutFirstFrameFails()
        Dim decoder As New clsDecodeISO15765()
        Dim m = Assert.Single(Decoded(decoder, "7E8 06 41 00 BE 3E B8 11"))
        Assert.False(decoder.Decode("7E8 21 01 02 03 04 05 06 07"))
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
    End Sub

    <Fact>
    Public Sub ISO15765ConsecutiveFrameOutOfSequenceFails()
        Dim decoder As New clsDecodeISO15765()
        Dim messages = Decoded(decoder, "7E8 10 0A 43 04 01 01 01 33")
        Assert.False(decoder.Decode("7E8 22 02 00 03 00 00 00 00"))
        Assert.Empty(messages)
    End Sub

    ' ISO 14230-4 (KWP): format byte 86 (physical, 6 data bytes), target F1, source 11, data,
    ' checksum = sum of all bytes mod 256 = 8E.
    <Fact>
    Public Sub ISO14230Reply()
        Dim m = Assert.Single(Decoded(New clsDecodeISO14230(), "86 F1 11 41 00 BE 3E B8 11 8E"))
        Assert.Equal(Bytes("11"), m.SourceAddress)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
        Assert.True(m.ChecksumValid)
        ' A stray byte (3E, no address mode) before the format byte is not summed.
        Assert.True(Assert.Single(Decoded(New clsDecodeISO14230(), "3E 86 F1 11 41 00 BE 3E B8 11 8E")).ChecksumValid)
        ' Format byte 80: the length (06) comes in its own byte after target F1 and source 11.
        m = Assert.Single(Decoded(New clsDecodeISO14230(), "80 F1 11 06 41 00 BE 3E B8 11 8E"))
        Assert.Equal(Bytes("11"), m.SourceAddress)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
        Assert.True(m.ChecksumValid)
    End Sub

    <Fact>
    Public Sub ISO14230BadChecksumIsFlagged()
        Dim m = Assert.Single(Decoded(New clsDecodeISO14230(), "86 F1 11 41 00 BE 3E B8 11 8F"))
        Assert.False(m.ChecksumValid)
    End Sub

    ' ISO 9141-2: header 48, target 6B, source 10, data, checksum = sum mod 256 = C9.
    <Fact>
    Public Sub ISO9141Reply()
        Dim m = Assert.Single(Decoded(New clsDecodeISO9141(), "48 6B 10 41 00 BE 3E B8 11 C9"))
        Assert.Equal(Bytes("10"), m.SourceAddress)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
        Assert.True(m.ChecksumValid)
    End Sub

    ' Two replies on one line, and a reply after a stray byte (3E).
    <Fact>
    Public Sub ISO9141TwoMessagesAndLeadingByte()
        Dim messages = Decoded(New clsDecodeISO9141(),
            "48 6B 10 41 00 BE 3E B8 11 C9 48 6B 18 41 00 80 00 00 01 8D",
            "3E 48 6B 10 41 00 BE 3E B8 11 C9")
        Assert.Equal(3, messages.Count)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), messages(0).DataByte)
        Assert.Equal(Bytes("18"), messages(1).SourceAddress)
        Assert.Equal(Bytes("41 00 80 00 00 01"), messages(1).DataByte)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), messages(2).DataByte)
        Assert.True(messages.All(Function(m) m.ChecksumValid))
    End Sub

    <Fact>
    Public Sub ISO9141BadChecksumIsFlagged()
        Dim m = Assert.Single(Decoded(New clsDecodeISO9141(), "48 6B 10 41 00 BE 3E B8 11 C8"))
        Assert.False(m.ChecksumValid)
    End Sub

    ' SAE J1850 VPW: header 48, target 6B, source 10, data, then the CRC-8 (poly 1D, init FF,
    ' inverted) of the nine bytes before it = FA.
    <Fact>
    Public Sub SAEJ1850Reply()
        Dim m = Assert.Single(Decoded(New clsDecodeSAEJ1850(), "48 6B 10 41 00 BE 3E B8 11 FA"))
        Assert.Equal(Bytes("10"), m.SourceAddress)
        Assert.Equal(Bytes("41 00 BE 3E B8 11"), m.DataByte)
        Assert.True(m.ChecksumValid)
        ' Priority is header bits 7-5: 48 = 010 01000 gives 2.
        Assert.Equal(2UI, CType(m, clsSAEJ1850Message).Priority)
    End Sub

    ' A plain byte sum (C9) is not the J1850 CRC.
    <Fact>
    Public Sub SAEJ1850BadCrcIsFlagged()
        Dim m = Assert.Single(Decoded(New clsDecodeSAEJ1850(), "48 6B 10 41 00 BE 3E B8 11 C9"))
        Assert.False(m.ChecksumValid)
    End Sub
End Class
