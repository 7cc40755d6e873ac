' Holds the fields of one decoded ISO 14230 message so that decoding code can fill them in and
' other code can read them back. Each raw value sits beside a description string, and the keyword
' bytes KW1 and KW2 have descriptions of their own. The class parses, checks and recomputes
' nothing. Every property stores and returns its value as given, so the length, data and
' description fields agree only if whoever fills them keeps them in step. SourceAddress, DataByte
' and ChecksumValid are the three properties mapped onto IOBDMessage.
Option Explicit On
''' <summary>
''' This class contains the data bytes for a fully decoded ISO 14230 message.
''' </summary>
Friend Class clsISO14230Message : Implements IOBDMessage

    ''' <summary>
    ''' Format returns this byte unchanged; nothing in the class splits it into parts or checks it
    ''' against the other fields.
    ''' </summary>
    Private byteFormat As Byte

    ' Lets incorporate the ability to determine the address information.
    Private amAddressMode As enumAddressMode
    ''' <summary>
    ''' A new instance reports HM0 here and NoAddressInformation for the address mode, the first
    ''' member of each enum, until a decoder assigns them.
    ''' </summary>
    Private hmHeaderMode As enumHeaderMode
    ''' <summary>
    ''' Unlike the single-byte target address, this is an array; SourceAddress returns this same
    ''' array, so changes a caller makes to it change this message too.
    ''' </summary>
    Private byteSourceAddress() As Byte
    Private strSourceAddressDescription As String
    Private byteTargetAddress As Byte
    Private strTargetAddressDescription As String
    Private byteServiceIdentifier As Byte
    Private strServiceIdentifierDescription As String
    ''' <summary>
    ''' Set independently of DataByte and DataByteDescription; assigning one leaves the others as
    ''' they were, so the three can disagree in length.
    ''' </summary>
    Private intDataByteLength As Integer
    Private byteDataByte() As Byte
    Private strDataByteDescription() As String
    ''' <summary>
    ''' Checksum and ChecksumValid are independent: setting Checksum does not recompute the flag,
    ''' which is False on a new instance until assigned.
    ''' </summary>
    Private byteChecksum As Byte
    Private bChecksumValid As Boolean
    ''' <summary>
    ''' Only their names pair each keyword byte with its description, so changing KW1 or KW2 means
    ''' updating the matching description too.
    ''' </summary>
    Private byteKW1 As Byte
    Private byteKW2 As Byte
    Private strKW1Description As String
    Private strKW2Description As String

    ''' <summary>
    ''' Holds the whole-message text as supplied; it is not rebuilt when individual fields change.
    ''' </summary>
    Private strCompleteMessage As String

    Public Property AddressMode() As enumAddressMode
        Get
            Return amAddressMode
        End Get
        Set(ByVal value As enumAddressMode)
            amAddressMode = value
        End Set
    End Property

    Public Property HeaderMode() As enumHeaderMode
        Get
            Return hmHeaderMode
        End Get
        Set(ByVal value As enumHeaderMode)
            hmHeaderMode = value
        End Set
    End Property

    Public Enum enumAddressMode
        NoAddressInformation
        ExceptionModeCARB
        PhysicalAddressing
        FunctionalAddressing
    End Enum

    Public Enum enumAddressType
        PhysicalAddress
        FunctionalAddress
    End Enum

    ''' <summary>
    ''' Members take the values 0 to 3 in order, so HM2 converts to 2 and HM0 is the default.
    ''' </summary>
    Public Enum enumHeaderMode
        HM0
        HM1
        HM2
        HM3
    End Enum

#Region "Implements IOBDMessage"

    Public Property Format() As Byte
        Get
            Return byteFormat
        End Get
        Set(ByVal value As Byte)
            byteFormat = value
        End Set
    End Property

    Public Property SourceAddress() As Byte() Implements IOBDMessage.SourceAddress
        Get
            Return byteSourceAddress
        End Get
        Set(ByVal value() As Byte)
            byteSourceAddress = value
        End Set
    End Property

    Public Property SourceAddressDescription() As String
        Get
            Return strSourceAddressDescription
        End Get
        Set(ByVal value As String)
            strSourceAddressDescription = value
        End Set
    End Property

    Public Property TargetAddress() As Byte
        Get
            Return byteTargetAddress
        End Get
        Set(ByVal value As Byte)
            byteTargetAddress = value
        End Set
    End Property

    Public Property TargetAddressDescription() As String
        Get
            Return strTargetAddressDescription
        End Get
        Set(ByVal value As String)
            strTargetAddressDescription = value
        End Set
    End Property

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
            Return bChecksumValid
        End Get
        Set(ByVal value As Boolean)
            bChecksumValid = value
        End Set
    End Property

    Public Property KW1() As Byte
        Get

            Return byteKW1
        End Get
        Set(ByVal value As Byte)
            byteKW1 = value
        End Set
    End Property
    Public Property KW1Description() As String
        Get
            Return strKW1Description
        End Get
        Set(ByVal value As String)
            strKW1Description = value
        End Set
    End Property

    Public Property KW2() As Byte
        Get
            Return byteKW2
        End Get
        Set(ByVal value As Byte)
            byteKW2 = value
        End Set
    End Property
    Public Property KW2Description() As String
        Get
            Return strKW2Description
        End Get
        Set(ByVal value As String)
            strKW2Description = value
        End Set
    End Property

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
