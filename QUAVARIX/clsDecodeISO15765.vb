' Decodes space-separated hex text of ISO 15765 CAN frames into clsISO15765Message objects, and
' raises MessageDecoded when a single frame, or the last byte of a multi-frame message, has been
' read. Decode reads the tokens in order: first a CAN identifier, which is turned into source and
' target addresses according to CANAddressingFormat, then the protocol control byte or bytes, then
' data bytes. Its parse flags are locals, so each call starts at an identifier. myMessage,
' byteDataBytes and the dictionary of unfinished messages, keyed by source address, carry a
' multi-frame message from the call with its first frame to the calls with its consecutive frames.
' Set CANAddressingFormat before the first call. DecodeServiceIdentifier labels the first data
' byte of single and first frames.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' One instance has to see every frame of a multi-frame message, because the partial message lives
''' only in this instance's fields.
''' </summary>
Friend Class clsDecodeISO15765
    Implements IOBDDecoderFactory

    ''' <summary>
    ''' Trimmed copy of the last string given to Decode. Decode overwrites it from its own argument
    ''' on each call, so a value set through InputString is never what gets decoded.
    ''' </summary>
    Private strRawELMData As String
    Private bEOL As Boolean
    ''' <summary>
    ''' Chooses how Decode turns a CAN identifier into addresses and is passed to every new
    ''' clsISO15765Message. Only NormalAddressing and NormalFixedAddressing are handled; with any
    ''' other value no identifier is ever marked as decoded.
    ''' </summary>
    Private AddressingFormat As clsISO15765Message.enumAddressingFormat
    ''' <summary>
    ''' Survives between calls. After a call it holds the last frame, which the next call files
    ''' into the dictionary if it was a first or consecutive frame of an unfinished message.
    ''' </summary>
    Private myMessage As clsISO15765Message
    ''' <summary>
    ''' Unfinished multi-frame messages, one per source address. Each frame builds a new
    ''' SourceAddress array, so a stored message is found again only if BAEqualityComparer matches
    ''' arrays by their bytes. All request identifiers under normal addressing produce the key 07
    ''' F1, so their partial messages share one slot.
    ''' </summary>
    Private dictISO15765Messages As New Dictionary(Of Byte(), clsISO15765Message)(New BAEqualityComparer)
    ''' <summary>
    ''' For a multi-frame message this is the same array as myMessage.DataByte, so bytes written
    ''' by later consecutive frames appear in the stored message. Cleared for every new frame, so
    ''' a consecutive frame with no first frame stored finds no buffer and the call returns False.
    ''' </summary>
    Private byteDataBytes() As Byte
    ''' <summary>
    ''' Raised from Decode with the message object once its buffer is full: for a single frame at
    ''' its last data byte, and for a multi-frame message when the byte count reaches
    ''' FirstFrameDataLength. Flow control frames never raise it.
    ''' </summary>
    Public Event MessageDecoded As IOBDDecoderFactory.MessageDecodedEventHandler Implements IOBDDecoderFactory.MessageDecoded

    Public Property InputString() As String
        Get
            Return strRawELMData
        End Get

        Set(ByVal Value As String)
            strRawELMData = Value
        End Set
    End Property

    ''' <summary>
    ''' Affects only messages created after it is set, since each new message is constructed with
    ''' the value at that moment.
    ''' </summary>
    Public WriteOnly Property CANAddressingFormat() As clsISO15765Message.enumAddressingFormat
        Set(value As clsISO15765Message.enumAddressingFormat)
            AddressingFormat = value
        End Set
    End Property

    Public ReadOnly Property EOL() As Boolean
        Get
            Return bEOL
        End Get

    End Property

    ''' <summary>
    ''' Returns True when every token was read without an exception, whether or not a message
    ''' completed, and False at the first exception, leaving later tokens unread. A first frame is
    ''' filed in the dictionary only when the next identifier is read, so with one frame per call
    ''' that happens at the start of the next call.
    ''' </summary>
    Public Function Decode(ByVal StringToDecode As String) As Boolean Implements IOBDDecoderFactory.Decode
        Try
            Dim i As Integer
            ' Write index into byteDataBytes for single and first frames within this call.
            ' Consecutive frames index by ushortSMByteCount instead, because their position
            ' continues from earlier calls.
            Dim p As Integer = 0
            Dim byteDetermineProtocolControlInformationIndex As Integer
            Dim CurrentByte As Byte

            ' These flags track which part of the current frame the next token belongs to. Being
            ' locals, they start False on every call, and the reset block at the end of the loop
            ' clears them between frames within a call.
            Dim bCANIdentifierDecoded As Boolean
            Dim bPCIType As Boolean
            Dim bPCI As Boolean
            Dim bStartOfFrame As Boolean
            Dim bDataLength As Boolean
            Dim bSingleFrameLength As Boolean
            Dim bFlowStatus As Boolean
            Dim bFlowControlBlockSize As Boolean
            Dim bFlowControlSeparationTime As Boolean
            Dim bDataBytes As Boolean
            Dim bServiceIdentifier As Boolean


            'Remove any leading and trailing spaces
            strRawELMData = Trim(StringToDecode)
            ' Splitting on a single space means each hex byte must be its own token.
            Dim strSplitMessages() As String = Split(strRawELMData, " ", -1, CompareMethod.Binary)
            For i = strSplitMessages.GetLowerBound(0) To strSplitMessages.GetUpperBound(0)
                ' False at the start of each call and after each reset, so this token is taken as
                ' a CAN identifier. While no identifier is recognised the flag stays False, and
                ' each following token is tried as an identifier in turn.
                If bCANIdentifierDecoded = False Then
                    'We are expecting to decode the CANIdentifier on this loop
                    If Not myMessage Is Nothing Then
                        ' Looks at the frame decoded before this identifier. A first frame, or a
                        ' consecutive frame whose byte count is still below FirstFrameDataLength,
                        ' is stored under its source address so a later frame can continue it.
                        ' With length 20, for example, a message holding 13 bytes is stored and
                        ' one holding 20 is not. The Item setter adds a new key or replaces the
                        ' old entry.
                        If myMessage.PCIType = clsISO15765Message.enumProtocolControlInformation.FirstFrame _
                            Or (myMessage.PCIType = clsISO15765Message.enumProtocolControlInformation.ConsecutiveFrame And myMessage.ushortSMByteCount < myMessage.FirstFrameDataLength) Then
                            'We are getting rid of the temp ECU messages in process
                            dictISO15765Messages.Item(myMessage.SourceAddress) = myMessage
                        End If
                    End If
                    'We do the following to reset/reinit the class public varibles
                    myMessage = New clsISO15765Message(AddressingFormat) 'I.ReInstantiate the ISO15765Message Class so the Public Variables are initialized
                    ' The new frame starts with no buffer. A single or first frame allocates one,
                    ' and a consecutive frame gets one only from a stored message below.
                    byteDataBytes = Nothing
                    ' The &H prefix makes the token read as hex, so 7E8 gives 2024. A token that
                    ' is not hex makes the conversion throw, and Decode returns False.
                    myMessage.CANIdentifier = CUInt(String.Concat("&H", strSplitMessages(i))) 'I.Create a new instance of the ISO15765Message for each message decoded
                    'II.Now depending on the Addressing Format lets find out the Source/Target Addressing and other relevant properties

                    Select Case AddressingFormat
                        Case clsISO15765Message.enumAddressingFormat.NormalAddressing
                            ' Only identifiers that are members of enum11bitCANIdentifiers reach
                            ' the Select. A member with no case below, like any other identifier,
                            ' leaves bCANIdentifierDecoded False.
                            If [Enum].IsDefined(GetType(clsISO15765Message.enum11bitCANIdentifiers), CInt(myMessage.CANIdentifier)) Then
                                'Include legitimate responses from SAE J1979
                                Select Case myMessage.CANIdentifier
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.CAN_identifier_for_functionally_addressed_request_messages_sent_by_external_test_equipment) 'ISO 15765-4 SAE J1979-DA PID frame sent in functional form by the scanner
                                        ' Every request case, functional or physical, gives the
                                        ' same source bytes 07 F1. Requests are told apart only by
                                        ' NetworkTargetAddress and its type.
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &H33
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.FunctionalAddress
                                        bCANIdentifierDecoded = True
                                    ' A physical request to ECU n gets target E0 plus n minus 1,
                                    ' from E0 for ECU 1 up to E7 for ECU 8.
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_1)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE0 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    ' A response from ECU n gets source bytes 07 and E7 plus n (07
                                    ' E8 for ECU 1 up to 07 EF for ECU 8) and target F1. Those two
                                    ' bytes are the dictionary key for that ECU's partial
                                    ' messages.
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_1_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HE8}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_2)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE1 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_2_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HE9}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_3)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE2 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_3_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HEA}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_4)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE3 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_4_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HEB}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_5)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE4 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_5_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HEC}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_6)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE5 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_6_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HED}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_7)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE6 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_7_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HEE}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_8)
                                        myMessage.SourceAddress = {&H7, &HF1}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HE7 'Should match the Physical Request address (&H7E0) where x = (0 thru 7)
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                    Case CUInt(clsISO15765Message.enum11bitCANIdentifiers.Physical_response_CAN_identifier_from_ECU_8_to_external_test_equipment)
                                        myMessage.SourceAddress = {&H7, &HEF}
                                        myMessage.NetworkSourceAddressDescription = ""
                                        myMessage.NetworkTargetAddress = &HF1
                                        myMessage.NetworkTargetAddressDescription = ""
                                        myMessage.NetworkTargetAddressType = clsISO15765Message.enumNetworkTargetAddressType.PhysicalAddress
                                        bCANIdentifierDecoded = True
                                End Select
                            End If

                        Case clsISO15765Message.enumAddressingFormat.NormalFixedAddressing
                            ' Masking with 1E000000 and shifting by 24 keeps bits 25 to 28. The
                            ' test needs bits 27 and 28 set with bits 25 and 26 clear. For
                            ' example, 18DAF110 gives 18 and passes, while a value with bit 25
                            ' also set gives 1A and is not decoded.
                            If ((myMessage.CANIdentifier And &H1E000000UI) >> 24) = &H18 Then
                                ' For 18DAF110, SourceAddress is the single byte 10 and
                                ' NetworkTargetAddress is F1. A one-byte key never matches the
                                ' two-byte keys built under normal addressing.
                                myMessage.SourceAddress = {CByte((myMessage.CANIdentifier And &HFFUI))}
                                myMessage.NetworkTargetAddress = CByte((myMessage.CANIdentifier And &HFF00UI) >> 8)
                                ' Bits 16 to 23 (DA in the example) are cast to the enum, so a
                                ' value with no matching member still converts without an error.
                                myMessage.NetworkTargetAddressType = CType(CInt((myMessage.CANIdentifier And &HFF0000UI) >> 16), clsISO15765Message.enumNetworkTargetAddressType)
                                bCANIdentifierDecoded = True
                            End If
                    End Select

                    ' If a partial message from this source is stored, the stored object
                    ' replaces the one just built, so its CANIdentifier and address fields are
                    ' the ones kept. byteDataBytes is then pointed back at its buffer. The
                    ' entry is removed here, and the next line files the object again only
                    ' while its message is unfinished, so a raised message is never reused.
                    If Not myMessage.SourceAddress Is Nothing Then
                        If dictISO15765Messages.ContainsKey(myMessage.SourceAddress) Then
                            myMessage = dictISO15765Messages.Item(myMessage.SourceAddress)
                            dictISO15765Messages.Remove(myMessage.SourceAddress)
                            If Not myMessage.DataByte Is Nothing Then
                                byteDataBytes = myMessage.DataByte
                            End If
                        End If
                    End If

                Else 'We are decoding the rest of the message
                    ' With AllowHexSpecifier, hex digits are parsed without a prefix. A token
                    ' above FF, such as 7E8, or a token that is not hex fails and leads to the
                    ' reset at the end of the loop.
                    If Byte.TryParse(strSplitMessages(i), Globalization.NumberStyles.AllowHexSpecifier, Nothing, CurrentByte) Then
                        'Successfully parsed the hex string into a Byte

                        If bPCIType = False Then
                            ' bPCI is set only by first and flow control frames, whose header
                            ' spans more than one byte. Until it is set, this byte's high nibble
                            ' picks the frame type.
                            If bPCI = False Then
                                ' The high nibble becomes PCIType, and the low nibble holds a
                                ' length, a sequence number or a flow status. For example, 21
                                ' gives the type member with value 2 and sequence 1.
                                myMessage.PCIType = CType(((CurrentByte And &HF0) >> 4), clsISO15765Message.enumProtocolControlInformation)
                                Select Case myMessage.PCIType
                                    Case clsISO15765Message.enumProtocolControlInformation.SingleFrame
                                        ' The low nibble is the payload length, so 03 gives a
                                        ' 3-byte buffer.
                                        myMessage.SingleFrameDataLength = CByte(CurrentByte And &HF)
                                        myMessage.DataByteLength = myMessage.SingleFrameDataLength
                                        byteDataBytes = New Byte(myMessage.DataByteLength - 1) {}
                                        byteDetermineProtocolControlInformationIndex = i + 1
                                        ' Resetting SequenceNumber and ushortSMByteCount matters
                                        ' when a single frame reuses a stored object from the same
                                        ' source.
                                        myMessage.SequenceNumber = 0
                                        myMessage.ushortSMByteCount = 0
                                        bPCIType = True
                                        Continue For
                                    Case clsISO15765Message.enumProtocolControlInformation.FirstFrame
                                        ' The low nibble gives the top 4 bits of the 12-bit
                                        ' length, and the next byte supplies the low 8 in the
                                        ' FirstFrame case further down. For example, 11 02 gives
                                        ' (1 shifted left 8) Or 2 = 258 bytes.
                                        myMessage.FirstFrameDataLength = CUShort((CurrentByte And &HF) << 8)
                                        ' Zeroing SequenceNumber makes the first consecutive frame
                                        ' expect sequence 1.
                                        myMessage.SequenceNumber = 0
                                        myMessage.ushortSMByteCount = 0
                                        bPCI = True
                                        Continue For
                                    Case clsISO15765Message.enumProtocolControlInformation.ConsecutiveFrame
                                        ' SequenceNumber comes from the stored message reloaded at
                                        ' the identifier step, so the expected number carries on
                                        ' across calls. After 15 it wraps to 0, so the frame after
                                        ' 2F must be 20.
                                        myMessage.ushortNextSegment = myMessage.SequenceNumber + 1US
                                        If myMessage.ushortNextSegment > &HFUS Then myMessage.ushortNextSegment = 0US
                                        myMessage.ushortCurrentSegment = CUShort(CurrentByte And &HF)
                                        ' A gap or a repeat throws and ends the call with False.
                                        ' The stored entry was already removed, but PCIType is now
                                        ' consecutive and the count is unchanged, so the message
                                        ' is filed again at the next identifier.
                                        If myMessage.ushortNextSegment = myMessage.ushortCurrentSegment Then
                                            myMessage.SequenceNumber = CByte(myMessage.ushortCurrentSegment)
                                        Else
                                            Throw New Exception("Consecutive Frame not in sequence!")
                                        End If
                                        byteDetermineProtocolControlInformationIndex = i + 1
                                        bPCIType = True
                                        Continue For
                                    Case clsISO15765Message.enumProtocolControlInformation.FlowControl
                                        ' Flow control carries the status in this low nibble, then
                                        ' the block size, then the separation time. For example,
                                        ' 30 00 05 gives status value 0, BlockSize 0 and
                                        ' SeparationTime 5.
                                        myMessage.FlowStatus = CType(CurrentByte And &HF, clsISO15765Message.enumFlowStatus)
                                        bPCI = True
                                        Continue For
                                End Select
                            End If

                            ' Reached by the second byte of a first or flow control frame, since
                            ' those set bPCI without setting bPCIType.
                            If Not bDataLength Then
                                Select Case myMessage.PCIType
                                    Case clsISO15765Message.enumProtocolControlInformation.FirstFrame
                                        ' Adds the low 8 bits to the 4 high bits taken from the
                                        ' previous byte. The buffer is then sized to the whole
                                        ' message, not to this frame, so consecutive frames write
                                        ' into the same array.
                                        myMessage.FirstFrameDataLength = myMessage.FirstFrameDataLength Or CurrentByte
                                        myMessage.DataByteLength = myMessage.FirstFrameDataLength
                                        byteDataBytes = New Byte(myMessage.DataByteLength - 1) {}

                                        bDataLength = True
                                        byteDetermineProtocolControlInformationIndex = i + 1
                                        bPCIType = True
                                        Continue For


                                    Case clsISO15765Message.enumProtocolControlInformation.FlowControl
                                        If bDataLength = False Then
                                            myMessage.BlockSize = CurrentByte
                                            bDataLength = True
                                            Continue For
                                        End If
                                End Select
                            End If

                            ' The third byte of a flow control frame reaches this point, because
                            ' bPCI and bDataLength are both set. It becomes SeparationTime and
                            ' ends the header.
                            If Not bFlowControlSeparationTime Then
                                myMessage.SeparationTime = CurrentByte
                                bFlowControlSeparationTime = True
                                byteDetermineProtocolControlInformationIndex = i + 1
                                bPCIType = True
                                Continue For
                            End If
                        End If

                        ' Data bytes arrive here once bPCIType is set. Flow control frames match
                        ' no case, so any bytes after their header are passed over by Continue
                        ' For.
                        If bServiceIdentifier = False Then
                            Select Case myMessage.PCIType
                                Case clsISO15765Message.enumProtocolControlInformation.SingleFrame
                                    'I.Decode the Service Identifier
                                    If bDataBytes = False Then
                                        ' bDataBytes stays True for the rest of the frame, so only
                                        ' the first data byte becomes the service identifier.
                                        bDataBytes = True
                                        myMessage.ServiceIdentifier = CurrentByte
                                        myMessage.ServiceIdentifierDescription = DecodeServiceIdentifier(CurrentByte)
                                    End If

                                    'II.Populate the byteDataBytes array
                                    byteDataBytes(p) = CurrentByte
                                    ' Completion is checked by position. With 03 41 0D 32, p runs
                                    ' 0, 1 and 2, and the event is raised when p reaches 2, the
                                    ' last index.
                                    If p >= (myMessage.DataByteLength - 1) Then
                                        ' DataByte is assigned before the event so that handlers
                                        ' see the full payload.
                                        myMessage.DataByte = byteDataBytes
                                        bServiceIdentifier = True
                                        ' bServiceIdentifier is now True. The next byte that
                                        ' parses, such as padding, therefore falls through to the
                                        ' reset, and the token after it is read as an identifier.
                                        RaiseEvent MessageDecoded(myMessage)
                                    End If
                                    p = p + 1

                                Case clsISO15765Message.enumProtocolControlInformation.FirstFrame
                                    'I.Decode the Service Identifier
                                    If bDataBytes = False Then
                                        bDataBytes = True
                                        myMessage.ServiceIdentifier = CurrentByte
                                        myMessage.ServiceIdentifierDescription = DecodeServiceIdentifier(CurrentByte)
                                    End If

                                    'II.Populate the byteDataBytes array
                                    byteDataBytes(p) = CurrentByte
                                    ' This is the same array on every byte, so DataByte already
                                    ' holds the buffer when the frame is filed, and later
                                    ' consecutive frames keep writing into it. A first frame has
                                    ' no completion check, so it is only held for later frames and
                                    ' never raised here.
                                    myMessage.DataByte = byteDataBytes
                                    p = p + 1
                                    ' Counts the bytes stored so far across all frames and is the
                                    ' write index for the next consecutive frame. After a first
                                    ' frame with 6 data bytes it is 6.
                                    myMessage.ushortSMByteCount += 1US

                                ' Writes at ushortSMByteCount rather than p because this frame
                                ' continues where earlier frames stopped. With length 20 and 6
                                ' bytes from the first frame, frame 21 fills indices 6 to 12 and
                                ' frame 22 fills 13 to 19.
                                Case clsISO15765Message.enumProtocolControlInformation.ConsecutiveFrame
                                    'II.Populate the byteDataBytes array
                                    byteDataBytes(myMessage.ushortSMByteCount) = CurrentByte

                                    myMessage.DataByte = byteDataBytes
                                    p = p + 1
                                    myMessage.ushortSMByteCount += 1US

                                    ' The message is complete once the count reaches
                                    ' FirstFrameDataLength; in the example, the seventh byte of
                                    ' frame 22 brings it to 20. Later bytes in the same frame are
                                    ' not written, because bServiceIdentifier is then True.
                                    If myMessage.ushortSMByteCount >= myMessage.FirstFrameDataLength Then
                                        bServiceIdentifier = True
                                        Dim strCompleteMessage As String = Trim(myMessage.CompleteMessage)
                                        ' The raised object is not filed again at the next
                                        ' identifier, because its count is no longer below
                                        ' FirstFrameDataLength.
                                        RaiseEvent MessageDecoded(myMessage)
                                    End If

                            End Select
                            ' Skips the reset while the frame's data is still being read. Once
                            ' bServiceIdentifier is True this If is passed over and the reset runs
                            ' instead.
                            Continue For
                        End If

                    End If

                    'Failure parsing the hex string into a Byte, or the message is complete
                    bCANIdentifierDecoded = False
                    ' The reset runs on a token that fails to parse, or on the first parsed byte
                    ' after a single frame or a multi-frame message has completed. That token is
                    ' used up without being decoded, and the next token is read as a CAN
                    ' identifier.
                    bPCIType = False
                    bPCI = False
                    bStartOfFrame = False
                    bDataLength = False
                    bSingleFrameLength = False
                    bFlowStatus = False
                    bFlowControlBlockSize = False
                    bFlowControlSeparationTime = False
                    bDataBytes = False
                    bServiceIdentifier = False
                    ' p restarts at 0 for the next frame's buffer.
                    p = 0
                End If
            Next i
            ' Also True when no message completed, for example a lone first frame that is only
            ' held for later calls.
            Return True
        Catch ex As Exception
            ' Any exception ends the call: an identifier that is not hex, a consecutive frame out
            ' of sequence, or a consecutive frame with no buffer. The fields keep the state they
            ' had at the exception, so the message in myMessage is still considered for filing at
            ' the next identifier.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a service identifier byte to a label. No range overlaps any single value, so the order
    ''' of the cases does not change the result. A byte with no case, such as 15 or 84, reaches the
    ''' end without a Return and gives Nothing.
    ''' </summary>
    Private Function DecodeServiceIdentifier(ByVal byteToDecode As Byte) As String
        Select Case byteToDecode
            Case &H7FUI
                Return "Negative Response"
            ' Each response label sits 40 above its request, for the ranges (00 to 0F against 40
            ' to 4F) and for every named pair below, for example 10 and 50, or 80 and C0.
            Case &H0UI To &HFUI
                Return "SAE J1979 Request"
            Case &H40UI To &H4FUI
                Return "SAE J1979 Response"
            Case &H90UI To &H9FUI
                Return "Request reserved for future exp. as needed"
            Case &HD0UI To &HDFUI
                Return "Response reserved for future exp. as needed"
            Case &HA0UI To &HBFUI
                Return "Request defined by vehicle manufacturer"
            ' The ranges A0 to BF and E0 to FF also follow the offset of 40, so request A0 pairs
            ' with response E0.
            Case &HE0UI To &HFFUI
                Return "Response defined by vehicle manufacturer"
            ' The named values below are checked only after the ranges, and none of them falls
            ' inside a range.
            Case &H81UI
                Return "startCommunication"
            Case &HC1UI
                Return "startCommunicationResponse"
            Case &H82UI
                Return "stopCommunication"
            Case &HC2UI
                Return "stopCommunicationResponse"
            Case &H83UI
                Return "accessTimingParemeter"
            Case &HC3UI
                Return "accessTimingParemeterResponse"
            Case &H10UI 'startDiagnosticSession
                Return "startDiagnosticSession"
            Case &H50UI
                Return "startDiagnosticSessionResponse"
            Case &H11UI
                Return "ecuReset"
            Case &H51UI
                Return "ecuResetResponse"
            Case &H12UI
                Return "readFreezeFrameData"
            Case &H52UI
                Return "readFreezeFrameDataResponse"
            Case &H13UI
                Return "readDiagnosticTroubleCodes"
            Case &H53UI
                Return "readDiagnosticTroubleCodesResponse"
            Case &H14UI
                Return "clearDiagnosticInformation"
            Case &H54UI
                Return "clearDiagnosticInformationResponse"
            Case &H17UI
                Return "readStatusOfDiagnosticTroubleCodes"
            Case &H57UI
                Return "readStatusOfDiagnosticTroubleCodesResponse"
            Case &H18UI
                Return "readDiagnosticTroubleCodesByStatus"
            Case &H58UI
                Return "readDiagnosticTroubleCodesByStatusResponse"
            Case &H1AUI
                Return "readEcuIdentification"
            Case &H5AUI
                Return "readEcuIdentificationResponse"
            Case &H20UI
                Return "stopDiagnosticSession"
            Case &H60UI
                Return "stopDiagnosticSessionResponse"
            Case &H21UI
                Return "readDataByLocalIdentifier"
            Case &H61UI
                Return "readDataByLocalIdentifierResponse"
            Case &H22UI
                Return "readDataByCommonIdentifier"
            Case &H62UI
                Return "readDataByCommonIdentifierReponse"
            Case &H23UI
                Return "readMemoryByAddress"
            Case &H63UI
                Return "readMemoryByAddressResponse"
            Case &H26UI
                Return "setDataRates"
            Case &H66UI
                Return "setDataRatesResponse"
            Case &H27UI
                Return "securityAccess"
            Case &H67UI
                Return "securityAccessReponse"
            Case &H2CUI
                Return "DynamicallyDefineLocalIdentifier"
            Case &H6CUI
                Return "DynamicallyDefineLocalIdentifierResponse"
            Case &H2EUI
                Return "writeDataByCommonIdentifier"
            Case &H6EUI
                Return "writeDataByCommonIdentifierResponse"
            Case &H2FUI
                Return "inputOutputControlByCommonIdentifier"
            Case &H6FUI
                Return "inputOutputControlByCommonIdentifierResponse"
            Case &H30UI
                Return "inputOutputControlByLocalIdentifier"
            Case &H70UI
                Return "inputOutputControlByLocalIdentifierResponse"
            Case &H31UI
                Return "startRoutineByLocalIdentifier"
            Case &H71UI
                Return "startRoutineByLocalIdentifierReponse"
            Case &H32UI
                Return "stopRoutineByLocalIdentifier"
            Case &H72UI
                Return "stopRoutineByLocalIdentifierResponse"
            Case &H33UI
                Return "requestRoutineResultsByLocalIdentifier"
            Case &H73UI
                Return "requestRoutineResultsByLocalIdentifierResponse"
            Case &H34UI
                Return "requestDownload"
            Case &H74UI
                Return "requestDownloadResponse"
            Case &H35UI
                Return "requestUpload"
            Case &H75UI
                Return "requestUploadResponse"
            Case &H36UI
                Return "transferData"
            Case &H76UI
                Return "transferDataResponse"
            Case &H37UI
                Return "requestTransferExit"
            Case &H77UI
                Return "requestTransferExitResponse"
            Case &H38UI
                Return "startRoutineByAddress"
            Case &H78UI
                Return "startRoutineByAddressResponse"
            Case &H39UI
                Return "stopRoutineByAddress"
            Case &H79UI
                Return "stopRoutineByAddressResponse"
            Case &H3AUI
                Return "requestRoutineResultsByAddress"
            Case &H7AUI
                Return "requestRoutineResultsByAddressResponse"
            Case &H3BUI
                Return "writeDataByLocalIdentifier"
            Case &H7BUI
                Return "writeDataByLocalIdentifierResponse"
            Case &H3DUI
                Return "writeMemoryByAddress"
            Case &H7DUI
                Return "writeMemoryByAddressResponse"
            Case &H3EUI
                Return "testerPresent"
            Case &H7EUI
                Return "testerPresentResponse"
            ' Like every named request value, 80 has its response at 40 above it, here C0.
            Case &H80UI
                Return "escCode (Not part of Diagnostic Services Specification; KWP 2000 only)"
            Case &HC0UI
                Return "escCodeResponse (Not part of Diagnostic Services Specification; KWP 2000 only)"
        End Select

    End Function

End Class
