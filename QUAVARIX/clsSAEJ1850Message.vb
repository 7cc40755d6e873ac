''' <summary>
''' Holds the fields of one SAE J1850 message as separate properties. Setters store values as given,
''' with no range or consistency checks. Only DataByte, ChecksumValid and SourceAddress are reachable
''' through IOBDMessage.
''' </summary>
Class clsSAEJ1850Message
    Implements IOBDMessage


    'This is currently supporting only SAE J1850 Specification messages
    Enum enumJ1850HeaderFormat
        SingleByteHeader
        ConsolidatedHeaderOneByteForm
        ConsolidatedHeaderThreeByteForm 'MSG ID = 106
    End Enum
    'Message Principals
    Enum enumAddressingMode
        FunctionalAddressing
        PhysicalAddressing
    End Enum
    Enum enumInFrameResponse
        Required
        NotAllowed
    End Enum
    'Target Address If Physical  & Functional Targets
    Enum enumFunctionalTargetAddressType
        Command
        Status
    End Enum

    ''' <summary>
    ''' Explicit values, so these are the numbers read back through
    ''' ConsolidatedHeaderThreeByteMessageIdentifier: 106 for command and 107 for status.
    ''' </summary>
    Enum enumSAE21784MessageId
        Command_Legislated_Diagnostics = 106
        Status_Legislated_Diagnostics = 107
    End Enum
    ' Message
    Enum enumMessageType 'SAE J1850 OBDII Message Type
        Required_Functional_Function  'Function 1-9, Physical None
        Required_InFrame_Functional_Broadcast 'Function 1-9, Physical COMMAND
        Required_InFrame_Functional_Function_Query   'Function COMMAND, Physical COMMAND
        Required_InFrame_Functional_Function_Read  'Function  Status, Physical Status
        Required_InFrame_Functional_NodetoNode  'Function Status, Physical Command
        Required_InFrame_Physical_Reserved_MFG1 'Physical
        Required_InFrame_Physical_Reserved_SAE  'Physical
        Required_InFrame_Physical_Reserved_MFG2  'Physical

        ''' <summary>
        ''' Members are numbered by declaration order, Required ones 0 to 7 and Not_Allowed ones 8
        ''' to 15, so inserting or reordering changes any stored or compared number.
        ''' </summary>
        Not_Allowed_Functional_Function_Command_Status 'Function 1-9, Physical COMMAND
        Not_Allowed_Functional_Function_Request_Query  'Function COMMAND, Physical COMMAND
        Not_Allowed_Functional_Function_Ext_Command_Status
        'Function Request, Physical COMMAND, 1-9, Physical Status
        Not_Allowed_Functional_Function_Ext_Request_Query 'Function COMMAND, Physical Status
        Not_Allowed_Physical_NodetoNode 'Function Status, Physical Command
        Not_Allowed_Physical_Reserved_MFG1 'Physical
        Not_Allowed_Physical_Acknowledgement  'Physical
        Not_Allowed_Physical_Reserved_MFG2 'Physical
    End Enum

#Region "Properties"
    ''' <summary>
    ''' Enum properties start at their zero member, so a new message reads SingleByteHeader,
    ''' Required, FunctionalAddressing, Command and Required_Functional_Function until set.
    ''' </summary>
    Public Property J1850HeaderFormat As enumJ1850HeaderFormat 'Public Member of Class
        Set(value As enumJ1850HeaderFormat)
            m_J1850HeaderFormat = value
        End Set
        Get
            Return m_J1850HeaderFormat
        End Get
    End Property
    'Property Priority()
    Private m_J1850HeaderFormat As enumJ1850HeaderFormat
    ''' <summary>
    ''' The backing field is UInt16, so only 0 to 65535 can be held even though the property is
    ''' UInt32.
    ''' </summary>
    Public Property Priority As UInt32
        Set(value As UInt32)
            m_Priority = value
        End Set
        Get
            Return m_Priority
        End Get
    End Property
    Private m_Priority As UInt16
    'Property InFrameResponse()

    Public Property InFrameResponse As enumInFrameResponse
        Set(value As enumInFrameResponse)
            m_InFrameResponse = value
        End Set
        Get
            Return m_InFrameResponse
        End Get
    End Property
    Private m_InFrameResponse As enumInFrameResponse

    'Property AddressMod()
    Public Property AddressingMode As enumAddressingMode
        Set(value As enumAddressingMode)
            m_AddressingMode = value
        End Set
        Get
            Return m_AddressingMode
        End Get
    End Property
    Private m_AddressingMode As enumAddressingMode

    'Property AddressType()
    Private m_AddressingType ' Type depends on destination/Source Address
    Private m_MessageType As enumMessageType
    Public Property MessageType As enumMessageType
        Set(value As enumMessageType)
            m_MessageType = value
        End Set
        Get
            Return m_MessageType
        End Get
    End Property
    'Property FunctionalTargetAddressType()
    Private m_FunctionalTargetAddressType As enumFunctionalTargetAddressType
    Public Property FunctionalTargetAddressType As enumFunctionalTargetAddressType
        Set(value As enumFunctionalTargetAddressType)
            m_FunctionalTargetAddressType = value
        End Set
        Get
            Return m_FunctionalTargetAddressType
        End Get
    End Property
    'Property SourceAddress() '1 byte address
    Private byteSourceAddress() As Byte
    ''' <summary>
    ''' Kept as an array, unlike TargetAddress. The array reference itself is stored and returned,
    ''' so a caller changing its contents changes them here too.
    ''' </summary>
    Public Property SourceAddress As Byte() Implements IOBDMessage.SourceAddress '1 byte address
        Get
            Return byteSourceAddress
        End Get
        Set(value As Byte())
            byteSourceAddress = value
        End Set
    End Property
    'Property ConsolidatedHeaderThreeByteMessageIdentifier()
    Private m_ConsolidatedHeaderThreeByteMessageIdentifier As enumSAE21784MessageId

    ''' <summary>
    ''' The byte is held in an enumSAE21784MessageId field, so 106 and 107 match the named
    ''' identifiers. Any other byte is kept as an unnamed value and reads back unchanged.
    ''' </summary>
    Public Property ConsolidatedHeaderThreeByteMessageIdentifier As Byte
        Set(value As Byte)
            m_ConsolidatedHeaderThreeByteMessageIdentifier = value
        End Set
        Get
            Return m_ConsolidatedHeaderThreeByteMessageIdentifier
        End Get
    End Property

    'Property SourceDescription()
    Private strSourceAddressDescription As String
    Public Property SourceAddressDescription As String
        Set(value As String)
            strSourceAddressDescription = value
        End Set
        Get
            Return strSourceAddressDescription
        End Get
    End Property
    'Property TargetAddress() '1 Byte
    Private byteTargetAddress As Byte
    Public Property TargetAddress As Byte '1 Byte
        Get
            Return byteTargetAddress
        End Get
        Set(value As Byte)
            byteTargetAddress = value
        End Set
    End Property
    'Property TargetDescription()
    Private strTargetAddressDescription As String
    Public Property TargetAddressDescription As String
        Set(value As String)
            strTargetAddressDescription = value
        End Set
        Get
            Return strTargetAddressDescription
        End Get
    End Property
    'Property ServiceIdentifier()
    Private byteServiceIdentifier As Byte

    Public Property ServiceIdentifier As Byte
        Set(value As Byte)
            byteServiceIdentifier = value
        End Set
        Get
            Return byteServiceIdentifier
        End Get
    End Property
    'Property ServiceIdentifierDescription()
    Private strServiceIdentifierDescription As String
    Public Property ServiceIdentifierDescription As String
        Set(value As String)
            strServiceIdentifierDescription = value
        End Set
        Get
            Return strServiceIdentifierDescription
        End Get
    End Property
    'Property DataByteLength()
    Private intDataByteLength As Integer
    ''' <summary>
    ''' Set on its own; nothing here keeps it equal to DataByte.Length.
    ''' </summary>
    Public Property DataByteLength As Integer
        Set(value As Integer)
            intDataByteLength = value
        End Set
        Get
            Return intDataByteLength
        End Get
    End Property

    'Property DataByte() As Byte
    Private byteDataByte() As Byte
    ''' <summary>
    ''' Same reference handling as SourceAddress; Nothing until set.
    ''' </summary>
    Public Property DataByte As Byte() Implements IOBDMessage.DataByte
        Set(value As Byte())
            byteDataByte = value
        End Set
        Get
            Return byteDataByte
        End Get
    End Property
    'Property DataByteDescription()
    Private strDataByteDescription() As String
    Public Property DataByteDescription As String()
        Set(value As String())
            strDataByteDescription = value
        End Set
        Get
            Return strDataByteDescription
        End Get
    End Property
    'Property Checksum()
    Private byteChecksum As Byte
    Public Property Checksum As Byte
        Set(value As Byte)
            byteChecksum = value
        End Set
        Get
            Return byteChecksum
        End Get
    End Property
    'Property ChecksumValid()
    Private bChecksumValid As Boolean
    ''' <summary>
    ''' Stored as given; it is not worked out from Checksum or DataByte here.
    ''' </summary>
    Public Property ChecksumValid As Boolean Implements IOBDMessage.ChecksumValid
        Set(value As Boolean)
            bChecksumValid = value
        End Set
        Get
            Return bChecksumValid
        End Get
    End Property
    'Property CompleteOBDIIMessage()
    Private strCompleteMessage As String
    ''' <summary>
    ''' Not rebuilt from the other fields, so it can disagree with them if only some are set.
    ''' </summary>
    Public Property CompleteMessage As String
        Set(value As String)
            strCompleteMessage = value
        End Set
        Get
            Return strCompleteMessage
        End Get
    End Property
#End Region
End Class
