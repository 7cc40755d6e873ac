' Holds one ISO 15765 CAN frame as decoded at two layers: the CAN identifier and network-layer
' protocol control fields, and the application-layer service identifier with its data bytes. The
' addressing format is fixed when the object is built and kept privately, while the decoder sets
' everything else through properties. PCIType and FlowStatus are stored as single bytes and
' converted to and from their enums on each access. Public segment counters let a caller track
' multi-frame reassembly across calls. The enums list the frame kinds, flow states and diagnostic
' CAN identifiers used with these fields.
Option Explicit On
Friend Class clsISO15765Message : Implements IOBDMessage

    ''' <summary>
    ''' UInteger holds every 11-bit identifier in enum11bitCANIdentifiers, up to &amp;H7EF, with
    ''' room for wider identifiers as well.
    ''' </summary>
    Private uintCANIdentifier As UInteger

    Private shortNetworkProtocolControlInformation As Short

    ' Network layer
    Private m_AddressingFormat As enumAddressingFormat
    ''' <summary>
    ''' SourceAddress returns this array by reference as the member IOBDMessage exposes, so a caller
    ''' that edits the returned array edits this message.
    ''' </summary>
    Private byteNetworkSourceAddress() As Byte
    Private strNetworkSourceAddressDescription As String
    Private byteNetworkTargetAddress As Byte
    Private strNetworkTargetAddressDescription As String
    ''' <summary>
    ''' A new instance holds 0 here, which matches neither PhysicalAddress nor FunctionalAddress, so
    ''' read it only after a decoder assigns it.
    ''' </summary>
    Private m_NetworkTargetAddressType As enumNetworkTargetAddressType
    Private strNetworkTargetAddressTypeDescription As String
    Private byteNetworkAddressExtension As Byte
    Private NetworkAddressExtensionDescription As String
    ''' <summary>
    ''' Backing byte for PCIType, holding the enum's numeric value rather than the enum itself.
    ''' </summary>
    Private bytePCIType As Byte

    ''' <summary>
    ''' The single-frame length is a Byte, while FirstFrameDataLength is a UInt16 that can carry
    ''' lengths above 255; both are stored without range checks.
    ''' </summary>
    Private byteSingleFrameDataLength As Byte
    Private ushortFirstFrameDataLength As UInt16
    ''' <summary>
    ''' SequenceNumber, BlockSize and SeparationTime are plain bytes stored as given; FlowStatus
    ''' goes through its enum in the same way as PCIType.
    ''' </summary>
    Private byteSequenceNumber As Byte
    Private byteFlowStatus As Byte
    Private byteBlockSize As Byte
    Private byteSeparationTime As Byte

    ' Application Layer
    Private byteServiceIdentifier As Byte
    Private strServiceIdentifierDescription As String

    Private intDataByteLength As Integer
    Private byteDataByte() As Byte
    Private strDataByteDescription() As String

    Private byteChecksum As Byte
    Private bChecksumValid As Boolean

    Private strCompleteMessage As String

    ''' <summary>
    ''' No member of this class reads, sets or resets these public segment counters, so a caller
    ''' reusing an instance for another multi-frame message has to clear them itself.
    ''' </summary>
    Public ushortCurrentSegment As UInt16 ' This is a flag so we know the current segment.
    Public ushortNextSegment As UInt16 ' This is used to tell the ReceiveSMMData method which is the next segment to extract.
    ''' <summary>
    ''' As a UInt16, the tracked total is limited to 65535 bytes.
    ''' </summary>
    Public ushortSMByteCount As UInt16 ' This is used for the total SM message length. If greater than 255 then the message length will be 0x00 SM_MSG_LENGTH_H SM_MSG_LENGTH_L

    ' ISO15765 includes the CAN identifier which then determins the source and target network addresses
    Public Enum enum11bitCANIdentifiers
        ''' <summary>
        ''' This one functional identifier serves all ECUs and sits just below the physical request
        ''' range that starts at &amp;H7E0.
        ''' </summary>
        CAN_identifier_for_functionally_addressed_request_messages_sent_by_external_test_equipment = &H7DF ' 2015

        ''' <summary>
        ''' Each response identifier is its request identifier plus 8: ECU 1 requests on &amp;H7E0
        ''' and answers on &amp;H7E8, and ECU 8 requests on &amp;H7E7 and answers on &amp;H7EF. The
        ''' enum is Integer-based, so assigning a member to CANIdentifier converts it to UInteger.
        ''' </summary>
        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_1 = &H7E0
        Physical_response_CAN_identifier_from_ECU_1_to_external_test_equipment = &H7E8

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_2 = &H7E1
        Physical_response_CAN_identifier_from_ECU_2_to_external_test_equipment = &H7E9

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_3 = &H7E2
        Physical_response_CAN_identifier_from_ECU_3_to_external_test_equipment = &H7EA

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_4 = &H7E3
        Physical_response_CAN_identifier_from_ECU_4_to_external_test_equipment = &H7EB

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_5 = &H7E4
        Physical_response_CAN_identifier_from_ECU_5_to_external_test_equipment = &H7EC

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_6 = &H7E5
        Physical_response_CAN_identifier_from_ECU_6_to_external_test_equipment = &H7ED

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_7 = &H7E6
        Physical_response_CAN_identifier_from_ECU_7_to_external_test_equipment = &H7EE

        Physical_request_CAN_identifier_from_external_test_equipment_to_ECU_8 = &H7E7
        Physical_response_CAN_identifier_from_ECU_8_to_external_test_equipment = &H7EF
    End Enum

    ''' <summary>
    ''' Members run from 0 to 3 in the same order as enumProtocolControlInformation, so a value
    ''' converts between the two by number; for example, CF_N_PDU and ConsecutiveFrame are both 2.
    ''' </summary>
    Public Enum enumNetworkLayerProtocolDataUnits
        SF_N_PDU    ' Single Frame
        FF_N_PDU    ' First Frame
        CF_N_PDU    ' Consecutive Frame
        FC_N_PDU    ' Flow Control
    End Enum

    Public Enum enumAddressingFormat
        NormalAddressing        ' In normal addressing the <address> of the message will consist of the source address (SA) and target address(TA)
        NormalFixedAddressing   ' In normal fixed addressing the <address> of the message will consist of the target address (TA) and source address (SA).
    End Enum

    Public Enum enumProtocolControlInformation
        SingleFrame
        FirstFrame
        ConsecutiveFrame
        FlowControl
    End Enum

    ''' <summary>
    ''' ContinueToSend is 0, so FlowStatus reports it on a new instance before any value is set.
    ''' </summary>
    Public Enum enumFlowStatus
        ContinueToSend
        Wait
        Overflow
    End Enum

    ''' <summary>
    ''' With explicit values, converting a member to a byte gives that value directly; for example,
    ''' CByte(FunctionalAddress) gives &amp;HDB.
    ''' </summary>
    Public Enum enumNetworkTargetAddressType
        PhysicalAddress = &HDA
        FunctionalAddress = &HDB
    End Enum

    Public Enum enumMessageType
        Diagnostics
        RemoteDiagnostics
    End Enum

    ''' <summary>
    ''' This is the only constructor, so every instance needs an addressing format when it is
    ''' created; the value goes into a private field that no other member reads or changes.
    ''' </summary>
    Sub New(ByVal AddressingFormat As enumAddressingFormat)
        m_AddressingFormat = AddressingFormat
    End Sub


    Public Property CANIdentifier() As UInteger
        Get
            Return uintCANIdentifier
        End Get
        Set(ByVal value As UInteger)
            uintCANIdentifier = value
        End Set
    End Property

#Region "ISO15765 related"

    Public Property SourceAddress() As Byte() Implements IOBDMessage.SourceAddress
        Get
            Return byteNetworkSourceAddress
        End Get
        Set(ByVal value() As Byte)
            byteNetworkSourceAddress = value
        End Set
    End Property

    Public Property NetworkSourceAddressDescription() As String
        Get
            Return strNetworkSourceAddressDescription
        End Get
        Set(ByVal value As String)
            strNetworkSourceAddressDescription = value
        End Set
    End Property

    Public Property NetworkTargetAddress() As Byte
        Get
            Return byteNetworkTargetAddress
        End Get
        Set(ByVal value As Byte)
            byteNetworkTargetAddress = value
        End Set
    End Property

    Public Property NetworkTargetAddressDescription() As String
        Get
            Return strNetworkTargetAddressDescription
        End Get
        Set(ByVal value As String)
            strNetworkTargetAddressDescription = value
        End Set
    End Property

    Public Property NetworkTargetAddressType() As enumNetworkTargetAddressType
        Get
            Return m_NetworkTargetAddressType
        End Get
        Set(ByVal value As enumNetworkTargetAddressType)
            m_NetworkTargetAddressType = value
        End Set
    End Property

    ''' <summary>
    ''' Get casts the stored byte to the enum without checking it, and Set converts with CByte,
    ''' which fits every named member. For example, setting FlowControl stores 3, and reading it
    ''' back returns FlowControl. A new instance reads as SingleFrame.
    ''' </summary>
    Public Property PCIType() As enumProtocolControlInformation
        Get
            Return CType(bytePCIType, enumProtocolControlInformation)
        End Get
        Set(ByVal value As enumProtocolControlInformation)
            bytePCIType = CByte(value)
        End Set
    End Property

    Public Property SingleFrameDataLength() As Byte
        Get
            Return byteSingleFrameDataLength
        End Get
        Set(ByVal value As Byte)
            byteSingleFrameDataLength = value
        End Set
    End Property

    Public Property FirstFrameDataLength() As UInt16
        Get
            Return ushortFirstFrameDataLength
        End Get
        Set(ByVal value As UInt16)
            ushortFirstFrameDataLength = value
        End Set
    End Property

    Public Property SequenceNumber() As Byte
        Get
            Return byteSequenceNumber
        End Get
        Set(ByVal value As Byte)
            byteSequenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same byte-backed pattern as PCIType: Wait is stored as 1 and Overflow as 2.
    ''' </summary>
    Public Property FlowStatus() As enumFlowStatus
        Get
            Return CType(byteFlowStatus, enumFlowStatus)
        End Get
        Set(ByVal value As enumFlowStatus)
            byteFlowStatus = CByte(value)
        End Set
    End Property

    Public Property BlockSize() As Byte
        Get
            Return byteBlockSize
        End Get
        Set(ByVal value As Byte)
            byteBlockSize = value
        End Set
    End Property

    Public Property SeparationTime() As Byte
        Get
            Return byteSeparationTime
        End Get
        Set(ByVal value As Byte)
            byteSeparationTime = value
        End Set
    End Property

#End Region

#Region "Implements IOBDMessage"

    Public Property ServiceIdentifier() As Byte
        Get
            Return byteServiceIdentifier
        End Get
        Set(ByVal value As Byte)
            byteServiceIdentifier = value
        End Set
    End Property

    Public Property ServiceIdentifierDescription() As String
        Get
            Return strServiceIdentifierDescription
        End Get
        Set(ByVal value As String)
            strServiceIdentifierDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from DataByte; assigning either leaves the other unchanged, so matching the
    ''' array's length is up to the caller.
    ''' </summary>
    Public Property DataByteLength() As Integer
        Get
            Return intDataByteLength
        End Get
        Set(ByVal value As Integer)
            intDataByteLength = value
        End Set
    End Property

    Public Property DataByte() As Byte() Implements IOBDMessage.DataByte
        Get
            Return byteDataByte
        End Get
        Set(ByVal value() As Byte)
            byteDataByte = value
        End Set
    End Property

    Public Property DataByteDescription() As String()
        Get
            Return strDataByteDescription
        End Get
        Set(ByVal value() As String)
            strDataByteDescription = value
        End Set
    End Property

    Public Property Checksum() As Byte
        Get
            Return byteChecksum
        End Get
        Set(ByVal value As Byte)
            byteChecksum = value
        End Set
    End Property

    Public Property ChecksumValid() As Boolean Implements IOBDMessage.ChecksumValid
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            bChecksumValid = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the whole-message text as supplied; it is not rebuilt from the fields above.
    ''' </summary>
    Public Property CompleteMessage() As String
        Get
            Return strCompleteMessage
        End Get
        Set(ByVal value As String)
            strCompleteMessage = value
        End Set
    End Property
#End Region

End Class
