Option Strict On
Option Explicit On
Imports System
Imports System.IO.Ports
Imports System.ComponentModel
''' <summary>
''' Turns space-separated two-digit hex text into ISO 14230 messages. Each message is format byte,
''' optional length byte, target, source, service ID plus data, then checksum. MessageDecoded is
''' raised once for every message that reaches its checksum byte.
''' </summary>
Friend Class clsDecodeISO14230
    Implements IOBDDecoderFactory
    Public Enum enumDetectionMethod
        CompleteMessagesOnly
        ValidHeaderOnly
        UseKeywords
    End Enum
    Public Enum enumAddressMode
        NoAddressInformation = 0
        ExceptionModeCARB = 1
        PhysicalAddressing = 2
        FunctionalAddressing = 3
    End Enum
    'Chapter Four of the External Test Equipment Specification - COMMUNICATION LAYERS
    'Chapter 4.2 Message
    '4.2.1 Header three bytes - 3rd Length Byte sometimes optional
            '4.2.1.1 Format
                'Format Byte - Includes Mode | Length
                'Byte 1 bits 0 - 5 Length of Message in Bytes (pDataLenght) if greate than 63 use 3rd Length Byte
                'Byte 1 bits 6 Control flag, Bit 7 value - address mode
                'Byte 1 bits 7 Value of 1 - address mode(all the time), see table 1 below
                    'bit 6      bit 7       address mode      Header Length
                    '0           0           no addr info         N/A
                    '0           1           exception mode      4 byte header
                    '1           0           physical addressing 3 bytes header
                    '1           1           functional addressing 3 bytes header
                'Byte 1 bits 5 - 0 in the format byte are to encode the lenght for a messgae 
                ' between 0 and 63 bytes. If the message contains more than 63 data bytes the 
                ' Length Byte (See 4.2.1.5) shall be used for the length definition and these
                ' format byte bits shall be set to Zero.


            '4.2.1.2 Target Address
                'Target Address - Check Appendix A for target/source 
                '8 bits message destination
                '8 bits represents intended reciepment of ISO14230-4 message
            '4.2.1.3 Source Address
                '8 bit message source
                'Check Appendix 
            '4.2.1.4 Service ID (pSID) - Implied Length Identifier
                'Service ID defined
                ' 14229-1 / SAE J1979 
                    'ID equal to 0x00 to 0x3F the message can be treated as byte count byte
                    ' example - Sevice ID range 0x00 to 0x0F represent ID request message len of 1byte
                    ' received 0xB7 , 1 + bytes will be decoded = message len will be 1 byte
                    ' Response ID of 0x40 to 0x7F len of message must be decoded after id byte

            '4.2.1.5 Length Byte
                'one byte after the source address and before the pSID/Service ID
                'The Byte contains the length of the entire message excluding alll header
                ' bytes except the pSID and only including the pChecksum
                'only used if the message length is greater than 63
        
        '4.2.2 Service Id (pSID)
            'Service ID added after the header frame to identify requested action
            'For ELM Servicees IDs are Defined 7.3 of ISO14230-1:1999
            'Position and lenth of the pSID are implied.
            'SAE J1979 1.2 Service Identifies the first byte of all KWP2000 messages.
            'Table B.1 ISO 14229-1 Service ID hex values
            'Negative Responses always have a service id of 7F

        '4.2.3 Data Fields
            '4.2.4 Check Sum (pChecksum)
    'Appendix B List of ISO 14229 defined services
        'SO 14229-1 Given ID values may also serve to identify the message length with or without length Byte.
        'If the ID is equal to or less than 3F the message is treated as a single Byte count message,
        ' otherwise the message is treated as two or more Byte message - unless specified otherwise in
        ' this International Standard
        'Appendix A Message header allocation for the non-OBD service
        'Specifies header format and byte allocation in the addressing headers to support communication
        ' networks wihin a road vehicle with focus on diagnostic uses.
        'Communication networks within a road vehicle mn be either ISO14230-4 protocol based or 
        ' Neutral protocol based
        'Messages form an ISo14230-4 based initiated by on external test equipnent may be sent to an 
        ' ECU supporting Neutral protocol
        'A gateway shall then converte an ISO14230-4 protocol messgaw into a Neutral Protocol based
        'message, if bridging between different protocol messages is required

        
            'A.2 Entermediate Byte Usage Example
    'Table B.3 Implied length formats
        '4.2.1.4 Service Id
        '8.5.4.2 ECUResetResponse
            ' Positive response message implied length IDs 0x41 to 0x4F
            '0x6F - error message otherend of Transfer
            '0x71 Request Transfer Exit Response
            '0x78 Error Resonse - Resposne correctly received - End of data loading
            '0x7D Request Route Stopped by Locat Identifier
            '0x7F Negative Response ID - 
        Public Event MessageDecoded As IOBDDecoderFactory.MessageDecodedEventHandler Implements IOBDDecoderFactory.MessageDecoded
        ''' <summary>
        ''' A field of enum type starts at 0, so the default method is CompleteMessagesOnly.
        ''' </summary>
        Private dmDetectionMethod As enumDetectionMethod
        Private strRawELMData As String
        Private bEOL As Boolean
        ''' <summary>
        ''' Holds the running byte sum for the current message. Only its low eight bits are used as
        ''' the checksum.
        ''' </summary>
        Private lngChecksumCount As Long
        Public Property DetectionMethod() As enumDetectionMethod
            Get
                Return dmDetectionMethod
            End Get
            Set(ByVal value As enumDetectionMethod)
                dmDetectionMethod = value
            End Set
        End Property
        Public Property InputString() As String
            Get
                Return strRawELMData
            End Get
            Set(ByVal value As String)
                strRawELMData = value
            End Set
        End Property
        Public ReadOnly Property EOL() As Boolean
            Get
                Return bEOL
            End Get
        End Property
        ''' <summary>
        ''' Returns True when the whole input has been walked and False if any exception occurs.
        ''' Only the CompleteMessagesOnly method produces messages here.
        ''' </summary>
        Public Function Decode(ByVal StringToDecode As String) As Boolean Implements IOBDDecoderFactory.Decode
            Dim im As clsISO14230Message
            Dim lngCounter As Integer
            Dim lngIndex As Integer
            Dim lngHeaderFormatByte As Integer
            Dim lngMessageCounter As Integer
            Dim byteBuffer As Byte
            Dim bHeaderComplete As Boolean
            Dim bFormatByteFlag As Boolean
            Dim bTargetAddressFlag As Boolean
            Dim bSourceAddressFlag As Boolean
            Dim bDataByteFlag As Boolean
            Dim bLengthByteFlag As Boolean
            Dim bChecksumFlag As Boolean
            Dim byteData() As Byte
            Dim byteLastChecksum As Byte
            Dim bServiceIDFlag As Boolean

            Try
                lngIndex = 0
                ' Overwrites the value set through InputString with the trimmed input.
                strRawELMData = Trim(StringToDecode)
                ' Tokens are split only on single spaces. Empty tokens from repeated spaces, text
                ' such as prompts, and any byte joined to a line break are longer or shorter than
                ' two characters and are skipped below.
                Dim strData() As String = Split(strRawELMData, " ")
                Select Case dmDetectionMethod
                    Case enumDetectionMethod.CompleteMessagesOnly
                        ' The running sum is a field, so it may still hold bytes from an earlier
                        ' call. It must start at zero before the first message.
                        ResetChecksum()
                        For lngCounter = strData.GetLowerBound(0) To strData.GetUpperBound(0)
                            If Len(strData(lngCounter)) = 2 Then 'Look only for data in the form of Hex Numbers (Avoids Spaces etc)
                                If IsNumeric("&H" & strData(lngCounter)) Then
                                    byteBuffer = CByte("&H" & strData(lngCounter))
                                    If byteBuffer = 129 Then
                                        Console.Write("129")
                                    End If
                                    If bChecksumFlag = False Then
                                        ' Keeps a running sum of the bytes up to and including the
                                        ' last data byte. Once bChecksumFlag is set, the checksum
                                        ' byte itself is left out of the sum and only compared
                                        ' against it. For example, 81 10 F1 81 sums to 0x203, so
                                        ' the expected checksum is 0x03.
                                        byteLastChecksum = CalculateChecksum(byteBuffer)
                                    End If

                                    If bFormatByteFlag = False Then
                                    'Look for a message header (decode the first byte of the message)
                                        im = New clsISO14230Message
                                        ' CType converts by numeric value, so this class's
                                        ' enumAddressMode and clsISO14230Message.enumAddressMode
                                        ' must keep the same numbering, 0 to 3.
                                        im.AddressMode = CType(TestForFormatByte(byteBuffer), clsISO14230Message.enumAddressMode)

                                        ' A byte whose top two bits are 00 cannot start a message.
                                        ' It is skipped and taken out of the running sum, and the
                                        ' search for a format byte goes on with the next token.
                                        If im.AddressMode = clsISO14230Message.enumAddressMode.NoAddressInformation Then
                                            'Throw away bad data until we discover a message format byte that is not 0
                                            ResetChecksum()
                                        Else
                                            im.Format = byteBuffer
                                                bFormatByteFlag = True
                                                ' Remembers where the message starts in strData so
                                                ' its text can be rebuilt once the checksum arrives.
                                                lngHeaderFormatByte = lngCounter
                                                ' When the low six bits are zero, the length comes
                                                ' in a separate length byte after the source address,
                                                ' and the service ID follows that byte.
                                                If TestForLengthInFormatByte(byteBuffer) = True Then
                                                    im.DataByteLength = GetLengthFromFormatByte(byteBuffer)
                                                    ' Sized to exactly DataByteLength elements. Element
                                                    ' 0 is the service ID.
                                                    ReDim byteData(0 To im.DataByteLength - 1)
                                                    bDataByteFlag = True
                                                End If
                                        End If
                                    Else
                                    'We have already found the format byte
                                    'After the source address, byteBuffer is where we should look for a length Byte
                                    ' only if bDataByteFlag has not been set to true indicating a message length < 64 bytes
                                        If bDataByteFlag = False And bSourceAddressFlag = True Then
                                            If bLengthByteFlag = False Then
                                            'Next byte will be the length byte - so test for the length byte
                                                If TestForLengthInLengthByte(byteBuffer) = True Then
                                                    im.DataByteLength = byteBuffer
                                                    ' The value of the length byte, 1 to 255, becomes
                                                    ' the data length, which can exceed the 63 allowed
                                                    ' in the format byte.
                                                    ReDim byteData(0 To im.DataByteLength - 1)
                                                    bLengthByteFlag = True
                                                Else
                                                    bFormatByteFlag = False
                                                    bTargetAddressFlag = False
                                                    bSourceAddressFlag = False
                                                    ResetChecksum()
                                                    ' The byte that failed the length test is visited
                                                    ' again: the counter steps back one, and Continue
                                                    ' For steps forward to the same token, so it is
                                                    ' rescanned as a possible format byte. The checksum
                                                    ' is reset first, so that byte is summed only once
                                                    ' on the rescan.
                                                    lngCounter = lngCounter - 1
                                                End If
                                                ' A length byte that was accepted is consumed here.
                                                ' It must not fall through, or it would also be
                                                ' taken as the service ID.
                                                Continue For
                                            End If
                                        End If

                                        'format byte >= 64 and <= 127 this position optional
                                        '-is part of the target address
                                        'Check for the target address
                                        If bTargetAddressFlag = False Then
                                                ' The first byte after the format byte is taken as
                                                ' the target address without any range check. Any
                                                ' value 0 to 255 gets a description.
                                                im.TargetAddress = byteBuffer
                                                im.TargetAddressDescription = DecodeAddress(byteBuffer)
                                                bTargetAddressFlag = True
                                                'Check for the source address
                                        Else
                                            If bSourceAddressFlag = False Then
                                                    ' A new one-element array is made for each message,
                                                    ' so messages already raised do not share a source
                                                    ' address array.
                                                    Dim byteTemp(0 To 0) As Byte
                                                    byteTemp(0) = byteBuffer
                                                    im.SourceAddress = byteTemp
                                                    im.SourceAddressDescription = DecodeAddress(byteBuffer)
                                                    bSourceAddressFlag = True
                                            Else
                                                If bChecksumFlag = False Then
                                                    'Check for the service identifier value
                                                    If bServiceIDFlag = False Then
                                                        ' The first data byte is the service ID. It is
                                                        ' stored in ServiceIdentifier and also kept as
                                                        ' byteData(0), so DataByte includes it.
                                                        bServiceIDFlag = True
                                                        im.ServiceIdentifier = byteBuffer
                                                        im.ServiceIdentifierDescription = DecodeServiceIdentifier(byteBuffer)
                                                    End If
                                                    byteData(lngIndex) = byteBuffer
                                                    ' DataByteLength counts the service ID as a data
                                                    ' byte. For example, format byte 0x82 gives two data
                                                    ' bytes: the service ID and one more. After the last
                                                    ' data byte is stored, the next accepted byte is
                                                    ' read as the checksum.
                                                    If lngIndex >= im.DataByteLength - 1 Then
                                                        im.DataByte = byteData
                                                        bChecksumFlag = True
                                                    End If
                                                    'constuct array check array lenght against m(Msg.datalength - 3) no. of datatytes
                                                    ' no. data bytes = total bytes - format byte - target byte - source byte = 3 bytes
                                                    ' 1 based array - first element 0 therefore m - 3 - 1 = (m - 4) + 1 as array start at 1 and not 0
                                                    ' because of potential length byte x3 length of array - can change by 2.
                                                    lngIndex = lngIndex + 1
                                                Else
                                                    If bHeaderComplete = False Then
                                                        im.Checksum = byteBuffer
                                                        If byteBuffer = byteLastChecksum Then
                                                            im.ChecksumValid = True
                                                            ' Rebuilds the message text from the original
                                                            ' tokens, from the format byte through the checksum.
                                                            ' It includes any length byte and skips tokens that
                                                            ' are not two-digit hex. im is new for each message,
                                                            ' so CompleteMessage starts empty, and concatenating
                                                            ' onto Nothing gives just the token.
                                                            For lngMessageCounter = lngHeaderFormatByte To lngCounter
                                                                If Len(strData(lngMessageCounter)) = 2 Then 'Look only for data in the form of Hex Numbers (Avoids Spaces etc)
                                                                    If IsNumeric("&H" & strData(lngMessageCounter)) Then
                                                                        im.CompleteMessage = im.CompleteMessage & strData(lngMessageCounter) & " "
                                                                    End If
                                                                End If
                                                            Next
                                                            im.CompleteMessage = Trim(im.CompleteMessage)
                                                            ' The event is raised synchronously, so handlers run
                                                            ' before the next byte is parsed. Both branches
                                                            ' raise it, so subscribers must check ChecksumValid
                                                            ' to tell good messages from bad ones.
                                                            RaiseEvent MessageDecoded(im)
                                                        Else
                                                            'Possible Bad Message - notify of Bad Checksum
                                                            im.ChecksumValid = False
                                                            For lngMessageCounter = lngHeaderFormatByte To lngCounter
                                                                If Len(strData(lngMessageCounter)) = 2 Then 'Look only for data in the form of Hex Numbers (Avoids Spaces etc)
                                                                    If IsNumeric("&H" & strData(lngMessageCounter)) Then
                                                                        im.CompleteMessage = im.CompleteMessage & strData(lngMessageCounter) & " "
                                                                    End If
                                                                End If
                                                            Next
                                                            im.CompleteMessage = Trim(im.CompleteMessage)
                                                            RaiseEvent MessageDecoded(im)
                                                        End If
                                                        'Reset Flags
                                                        bHeaderComplete = False
                                                        bFormatByteFlag = False
                                                        bTargetAddressFlag = False
                                                        bSourceAddressFlag = False
                                                        bDataByteFlag = False
                                                        bLengthByteFlag = False
                                                        bChecksumFlag = False
                                                        bServiceIDFlag = False
                                                        ' Clearing every flag, the index and the sum makes
                                                        ' the next accepted byte a candidate format byte for
                                                        ' a fresh message.
                                                        byteLastChecksum = 0
                                                        lngIndex = 0
                                                        ResetChecksum() 'Reset Checksum Flag
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    Case enumDetectionMethod.ValidHeaderOnly
                    Case enumDetectionMethod.UseKeywords
                End Select
                ' Parse state other than the checksum sum lives in local variables. A message
                ' still incomplete when the input ends is dropped without an event, and it is not
                ' resumed on the next call.
                Decode = True
                Exit Function


            Catch ex As Exception
                ' Any exception ends decoding and returns False. Events already raised for earlier
                ' messages in the same input still stand.
                Decode = False
                Exit Function
            End Try

        End Function
        Private Function TestForFormatByte(ByVal byteToTest As Byte) As enumAddressMode
            'Table 1  -- header and address mode lengths
            '    Format Byte - Includes Mode | Length
            'Byte 1 bits 0 - 5 Length of Message in Bytes (pDataLenght) if greate than 63 use 3rd Length Byte
            'Byte 1 bits 6 Control flag, Bit 7 value - address mode
            'Byte 1 bits 7 Value of 1 - address mode(all the time), see table 1 below

            '    bit 6      bit 7       address mode      Header Length
            '    0           0           no addr info         N/A
            '    0           1           exception mode      4 byte header
            '    1           0           physical addressing 3 bytes header
            '    1           1           functional addressing 3 bytes header

            Select Case byteToTest And &HC0 '1100 0000 Bitwise AND first two bits to find DataAddressing
                Case 0       '0000 0000 = No AdSder= No Addresss Information
                    Return enumAddressMode.NoAddressInformation
                Case &H40    '0100 0000 = Exception -- Mode XX0000 0001
                    Return enumAddressMode.ExceptionModeCARB
                Case &H80    '1000 0000 = Physical XX0000 0001
                    Return enumAddressMode.PhysicalAddressing
                Case &HC0    '1100 0000 = Functional XX0000 0001
                    Return enumAddressMode.FunctionalAddressing
            End Select
            Return enumAddressMode.NoAddressInformation
        End Function
        Private Function TestForLengthInFormatByte(ByVal byteToTest As Byte) As Boolean
            ' For example, 0x86 gives 6, so the length is in the format byte. 0x80 gives 0, so a
            ' length byte must follow.
            If (byteToTest And &H3F) > 0 Then '0011 1111 Bitwise AND  to find value < 64
                Return True
            Else
                Return False
            End If
        End Function
        Private Function GetLengthFromFormatByte(ByVal byteToTest As Byte) As Byte
        ' Values range from 0 to 63. For example, 0xC3 gives 3.
        Return CByte(byteToTest And &H3F) '0011 1111 Bitwise AND  to find value < 64
        End Function
        Private Function TestForLengthInLengthByte(ByVal byteToTest As Byte) As Boolean
            '--- 00000001 Minimum length
            If byteToTest > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Private Function TestForPhysicalAddress(ByVal byteToTest As Byte) As Boolean
            'Values taken from ISO 14230-4 hex hex with proper Capatalization (Avoid $78 Service ID)
            Select Case byteToTest
                Case &H10 '$10 Engine Controll Module
                    Return True
                Case &H18 '$18 Transmission Contro Module (Automatic)
                    Return True
                Case &H28 '$28 Braks Control Module - Anti-Lock Brake System
                    Return True
                Case &H58 '$58 Instument Control Cluster
                    Return True
                Case &HFC '$FC Diagnostic Tool (Vehicle Scan Tool)
                    Return True
                Case &HF1 '$F1 OBD II Scan Tool - ID Address for functional request message
                    Return True
            End Select
            Return False
        End Function
        Private Function TestForFunctionalAddress(ByVal byteToTest As Byte) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Adds one byte to the running total and returns the total mod 256. ResetChecksum must be
        ''' called between messages, or bytes from the previous message stay in the sum.
        ''' </summary>
        Private Function CalculateChecksum(ByVal byteToAdd As Byte) As Byte
            'Calculates the modulo or 2^8 Checksum of the

    '1   2   3       4    5
    '33 F1 11 FF 0F 6F 6E 72 65 71 75 65 73 74 44 ===Normal Start Diagnostic Session
    '86 33 F1 11 FF 0F
    '6F 6E 72 65 71 75 65 73 74 44
    'Assumes Checksum error if only need to collect 5 characters not 7 following.

            lngChecksumCount = lngChecksumCount + byteToAdd
            ' For example, 0x86 + 0x33 + 0xF1 = 0x1AA, which returns 0xAA.
            Return CByte((lngChecksumCount Mod 256))
        End Function
        Private Function ResetChecksum() As Object
            lngChecksumCount = 0 'Clear checksum value
        End Function
        Private Function ResetMessage() As Object

        End Function
        Private Function DecodeAddress(ByVal byteToDecode As Byte) As String
            'Address Modes for Service 22 - call vehicle modules, Test Equipment, Head Up Displays etc
            '1.4 List of ECU addresses
            '1.4.1 Addressing criteria
            'When using the 14230-4 protocol stack an ECU is identified using a target addressing Byte
            'Adressing messages are either ISO9141-2 compatible
            '    - Physical addressing Format Byte  1000 0000 & Byte of value less than $F0
            '    - Functional Addressing Format Byte 1100 0000 & Byte of value lint140 $F0
            ' OR
            'IS09141 non-compatible
            '    - Physical Length Format Byte XX00 0001 Length value 1 and value X000 0000
                'Physical addressing is not valid = has no meaning.
            'ISO 14230-2 1999 Service ID Definitions Chapter 5.2 Addressing - Table 1 Specific pyhsical address ranges - Specific Functional Address Definition
            'The functional address, the fisical adress shall be statically mapped
            'to the corresponding functiional address in ISO 11898-2 low speed (single market)

            'Phyisical Address 1001 0xxx - Functional Address 110 0001 
            '    Note: Initialization may not be necessary of not required, but it is required
            ' to select the target address 00 0x00 1000 0011 based ECUs
            'Physical Address 0000 XXXX to 1111 XXXX shall not be used as target address in
            ' a pyhsical adressed message
            'Physical Address 1110 XXXX to 1111 XXXX shall not bused as source address in a 
            ' pyhsical addresed message
            Select Case byteToDecode
                Case 0 To 15
                    '0000 1111 to 0000 0000
                    Return "Integration/Manufacturer Expansion"
                Case 16 To 23
                    '0001 0000 to 0001 1111
                    Return "Engine(Controllers)"
                Case 24 To 31
                    '0001 1000 to 0001 1111
                    Return "Transmission Controllers"
                Case 32 To 39
                    '0010 0000 to 0010 1111
                    Return "Integration/Manufacturer Expansion"
                Case 40 To 47
                    '0010 1000 to 0010 1111
                    Return "Brake Controllers"
                Case 48 To 55
                    '0011 0000 to 0000 1111
                    Return "Steering Controllers"
                Case 56 To 63
                    '0011 1000 to 0000 1111
                    Return "Suspension Controllers"
                Case 64 To 87
                    '0100 0000 to 0101 0111
                    Return "Integration/Manufacturer Expansion"
            Case 88 To 95
                    '0101 1000 to 0101 1111
                    Return "Restraints"
            Case 96 To 111
                    '0101 1000 to 0101 1111
                    Return "Driver Information/Displays"
                Case 112 To 127
                    '0111 0000 to 0111 1111
                    Return "Lightning"
            Case 128 To 143
                    '1000 0000 to 0111 1111
                    Return "Entertainment/Audio"
            Case 144 To 151
                    '1001 0000 to 1001 0111
                    Return "Personal Communication"
            Case 152 To 159
                    '1001 0000 to 1001 1111
                    Return "Climate Control (HVAC)"
            Case 160 To 191
                    '1010 0000 to 1011 1111
                    Return "Convenience (Doors,Seats,Windows,etc)"
            Case 192 To 199
                    '1100 0000 to 1100 0111
                    Return "Security"
            Case 200 To 207
                    '1100 0000 to 1100 0111
                    Return "Future(Expansion)"
            Case 208 To 239
                    '1101 0000 to 1110 1111
                    Return "Manufacturer Specific"
            Case 240 To 253
                    '1111 0000 to 1111 1101
                    Return "Off-Board Tester/Diagnostic Tools"
                Case 254
                    'Physical Address 1110 XXXX to 1111 XXXX shall not be used as source address in a physical addressed message
                    '    1111 1110 to 1111 1111 
                    Return "All Nodes"
                Case 255
                'Physical Address 1110 XXXX to 1111 XXXX shall not be used as source address in a physical addressed message
                '    1111 1110 to 1111 1111 
                Return "Null Nodes"
            End Select
        End Function
        '9051 - Text is hard coded and not using enumerations
        Private Function DecodeServiceIdentifier(ByVal byteToDecode As Byte) As String
            'Service Identifiers for Address Modes for Service 22 - call vehicle modules, Test Equipment, Head Up Displays etc
            '8.2.2 Service or mode identifier parameter
            '5.7.2 processing of service identifiers
            '5.7.2 shall be considered reserved
            ' the server shall not respond to messages with Service Identifiers SIDs 64 (0x40)
            Select Case byteToDecode
                ' The three Select blocks are tried in order, and the first match returns. None of
                ' their cases overlap, so the order does not change any result.
                Case &H7F
                    '0111 1111 Negative Response ID
                    Return "Negative Response"
                'SAE j1979 Request
                Case 0 To 15
                    '0000 0000 to 0000 1111 SAE J1979 Request Service 01 - 0A
                    'Message Lengths of 1
                    Return "SAE J1979 Request"
                Case 64 To 79
                    ' 0100 0000 to 0100 1111 SAE J1979 Response Service 40 to 4A
                    'Message Lengths of 1
                    Return "SAE J1979 Response"
                    'reserved data range
                Case &H90 To &H9F
                    '1001 0000 to 1001 1111 Request reserved for future exp as needed Service Id B
                    Return "Request reserved for future exp. as needed"
                Case &HD0 To &HDF
                    '1101 0000 to 1101 1111 Response reserved for future exp as needed Service Id 11.0 to  D
                    Return "Response reserved for future exp. as needed"
                'manufacturer specific data range
                Case &HA0 To &HBF
                    '1010 0000 to 1011 1111 Request defined by vehicle manufacturer
                    Return "Request defined by vehicle manufacturer"
                Case Is >= &HE0
                    '1110 0000 to 1111 1111 Response defined by vehicle manufacturer 14.0 Service Identifiers
                    Return "Response defined by vehicle manufacturer"
            End Select

            ' Reached only when the byte falls in none of the ranges above.
            Select Case byteToDecode
                Case &H81
                    '1000 0001 startCommunication Service 129 2 Bytes 00/40
                    Return "startCommunication"
                Case &HC1
                    '1100 0001 startCommunicationResponse Service 193 1 Bytes positive response data
                    Return "startCommunicationResponse"
                Case &H82
                    '1000 0010 StopCommunication Service 130 0 Bytes
                    Return "stopCommunication"
                Case &HC2
                    '1100 0010 stopCommunicationResponse Service 194 0 Bytes
                    Return "stopCommunicationResponse"
                Case &H83
                    '1000 0010 accessTimingParemeter Service 131 Subfunction
                    Return "accessTimingParemeter"
                Case &HC3
                    'accessTimingParemeterResponse Service 195 Subfunction
                    Return "accessTimingParemeterResponse"
            End Select
            '8.1 Services at the diagnostic layer
            'Table 4 - Diagnostic Services
            ' Description/Diagnostic Identifier/Service ID Hexadecimal Values
            Select Case byteToDecode
                Case &H10
                    Return "startDiagnosticSession"
                Case &H50
                    Return "startDiagnosticSessionResponse"
                Case &H11
                    Return "ecuReset"
                Case &H51
                    Return "ecuResetResponse"
                Case &H12
                    Return "readFreezeFrameData"
                Case &H52
                    Return "readFreezeFrameDataResponse"
                Case &H13
                    Return "readDiagnosticTroubleCodes"
                Case &H53
                    Return "readDiagnosticTroubleCodesResponse"
                Case &H14
                    Return "clearDiagnosticInformation"
                Case &H54
                    Return "clearDiagnosticInformationResponse"
                Case &H17
                    Return "readStatusOfDiagnosticTroubleCodes"
                Case &H57
                    'Delay
                    Return "readStatusOfDiagnosticTroubleCodesResponse"
                Case &H18
                    Return "readDiagnosticTroubleCodesByStatus"
                Case &H58
                    'Delay
                    Return "readDiagnosticTroubleCodesByStatusResponse"

                Case &H1A
                    Return "readEcuIdentification"
                Case &H5A
                    Return "readEcuIdentificationResponse"
                Case &H20
                    '(ISO14230 $20==${100000})
                    Return "stopDiagnosticSession"
                Case &H60
                    '(ISO14230 $20==${100000})
                    Return "stopDiagnosticSessionResponse"
                Case &H21
                    Return "readDataByLocalIdentifier"
                Case &H61
                    Return "readDataByLocalIdentifierResponse"
                Case &H22
                    Return "readDataByCommonIdentifier"                                 'Delay
                Case &H62
                    Return "readDataByCommonIdentifierReponse"                          'Delay
                Case &H23
                    Return "readMemoryByAddress"                                        'Delay
                Case &H63
                    Return "readMemoryByAddressResponse"                                'Delay
                Case &H26
                    Return "setDataRates"                                               'Delay
                Case &H66
                    Return "setDataRatesResponse"                                       'Delay
                Case &H27
                    Return "securityAccess"                                             'Delay
                Case &H67
                    Return "securityAccessReponse"                                      'Delay
                Case &H2C
                    Return "DynamicallyDefineLocalIdentifier"       'New
                Case &H6C
                    Return "DynamicallyDefineLocalIdentifierResponse"  'New
                Case &H2E
                    Return "writeDataByCommonIdentifier"                                'Delay
                Case &H6E
                    Return "writeDataByCommonIdentifierResponse"                        'Delay
                Case &H2F
                    Return "inputOutputControlByCommonIdentifier"                       'Delay
                Case &H6F
                    Return "inputOutputControlByCommonIdentifierResponse"               'Delay
                Case &H30
                    Return "inputOutputControlByLocalIdentifier"                        'Delay
                Case &H70
                    Return "inputOutputControlByLocalIdentifierResponse"                'Delay
                Case &H31
                    Return "startRoutineByLocalIdentifier"                              'Delay
                Case &H71
                    Return "startRoutineByLocalIdentifierReponse"                       'Delay
                Case &H32
                    Return "stopRoutineByLocalIdentifier"                               'Delay
                Case &H72
                    Return "stopRoutineByLocalIdentifierResponse"                       'Delay
                Case &H33
                    Return "requestRoutineResultsByLocalIdentifier"                     'Delay
                Case &H73
                    Return "requestRoutineResultsByLocalIdentifierResponse"             'Delay
                Case &H34
                    Return "requestDownload"                                            'Delay
                Case &H74
                    Return "requestDownloadResponse"                                    'Delay
                Case &H35
                    Return "requestUpload"                                              'Delay
                Case &H75
                    Return "requestUploadResponse"                                      'Delay
                Case &H36
                    Return "transferData"                                               'Delay
                Case &H76
                    Return "transferDataResponse"                                       'Delay
                Case &H37
                    Return "requestTransferExit"                                        'Delay
                Case &H77
                    Return "requestTransferExitResponse"                                'Delay
                Case &H38
                    Return "startRoutineByAddress"                                      'Delay
                Case &H78
                    Return "startRoutineByAddressResponse"                              'Delay
                Case &H39
                    Return "stopRoutineByAddress"                                       'Delay
                Case &H79
                    Return "stopRoutineByAddressResponse"                               'Delay
                Case &H3A
                    Return "requestRoutineResultsByAddress"                             'Delay
                Case &H7A
                    Return "requestRoutineResultsByAddressResponse"                     'Delay
                Case &H3B
                    Return "writeDataByLocalIdentifier"                                 'Delay
                Case &H7B
                    Return "writeDataByLocalIdentifierResponse"                         'Delay
                Case &H3D
                    Return "writeMemoryByAddress"                                       'Delay
                Case &H7D
                    Return "writeMemoryByAddressResponse"                               'Delay
                Case &H3E
                    Return "testerPresent"
                Case &H7E
                    Return "testerPresentResponse"
                Case &H80
                    'Not part of Diagnostic Services Specification
                    'sentByToolToPutECUInProgrammingMode
                    'ISO14230 $A5==${1010 0101}
                    Return "escCode (Not part of Diagnostic Services Specification; KWP 2000 only)"
                Case &HC0
                    'Not part of Diagnostic Services Specification
                    'sendByECUIn Programming Mode
                    'ISO14230 $A5==${1010 0101}
                    Return "escCodeResponse (Not part of Diagnostic Services Specification; KWP 2000 only)"

            End Select
        End Function
    End Class
