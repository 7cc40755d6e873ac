
''' <summary>
''' A decoder parses strings and raises MessageDecoded with messages exposing data bytes, source
''' address and checksum validity.
''' </summary>
Public Interface IOBDDecoderFactory
    
    Event MessageDecoded(ByVal NewMessage As QUAVARIX.IOBDMessage)
    
    Function Decode(ByVal StringToDecode As String) As Boolean
End Interface


Public Interface IOBDMessage
    
    Property DataByte() As Byte()
    
    Property ChecksumValid() As Boolean

    Property SourceAddress() As Byte()
End Interface
