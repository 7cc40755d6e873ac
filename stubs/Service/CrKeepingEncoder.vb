' Part of the logging service stand-in (see Program.vb): its replies are written as the service's
' .NET WCF text encoder writes them, with a carriage return in text sent as &#xD;, so that the
' firmware's CR LF line ends reach the callers (which split on CR LF). Mono's own text encoder
' writes text with NewLineHandling.Replace, turning each CR LF into the platform's LF. Reading is
' left to the text encoder this wraps.
Imports System.ServiceModel.Channels
Imports System.Text
Imports System.Xml

Public Class CrKeepingEncodingElement
    Inherits MessageEncodingBindingElement

    Private ReadOnly myText As TextMessageEncodingBindingElement

    Public Sub New(ByVal text As TextMessageEncodingBindingElement)
        myText = text
    End Sub

    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return myText.MessageVersion
        End Get
        Set(ByVal value As MessageVersion)
            myText.MessageVersion = value
        End Set
    End Property

    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        Return New Factory(myText.CreateMessageEncoderFactory())
    End Function

    Public Overrides Function Clone() As BindingElement
        Return New CrKeepingEncodingElement(CType(myText.Clone(), TextMessageEncodingBindingElement))
    End Function

    Private Class Factory
        Inherits MessageEncoderFactory

        Private ReadOnly myEncoder As MessageEncoder

        Public Sub New(ByVal text As MessageEncoderFactory)
            myEncoder = New Encoder(text.Encoder)
        End Sub

        Public Overrides ReadOnly Property Encoder As MessageEncoder
            Get
                Return myEncoder
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return myEncoder.MessageVersion
            End Get
        End Property
    End Class

    Private Class Encoder
        Inherits MessageEncoder

        Private ReadOnly myText As MessageEncoder

        Public Sub New(ByVal text As MessageEncoder)
            myText = text
        End Sub

        Public Overrides ReadOnly Property ContentType As String
            Get
                Return myText.ContentType
            End Get
        End Property

        Public Overrides ReadOnly Property MediaType As String
            Get
                Return myText.MediaType
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return myText.MessageVersion
            End Get
        End Property

        Public Overrides Function IsContentTypeSupported(ByVal contentType As String) As Boolean
            Return myText.IsContentTypeSupported(contentType)
        End Function

        Public Overrides Function ReadMessage(ByVal buffer As ArraySegment(Of Byte), ByVal bufferManager As BufferManager, ByVal contentType As String) As Message
            Return myText.ReadMessage(buffer, bufferManager, contentType)
        End Function

        Public Overrides Function ReadMessage(ByVal stream As Stream, ByVal maxSizeOfHeaders As Integer, ByVal contentType As String) As Message
            Return myText.ReadMessage(stream, maxSizeOfHeaders, contentType)
        End Function

        Public Overrides Sub WriteMessage(ByVal message As Message, ByVal stream As Stream)
            ' Replies are always written in UTF-8 without a byte order mark, whatever
            ' WriteEncoding the wrapped text element was given, whereas the framework's text
            ' encoder writes in its configured WriteEncoding.
            Dim settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .NewLineHandling = NewLineHandling.Entitize}
            Using writer As XmlWriter = XmlWriter.Create(stream, settings)
                message.WriteMessage(XmlDictionaryWriter.CreateDictionaryWriter(writer))
            End Using
        End Sub

        ''' <summary>
        ''' maxMessageSize is ignored here, so a reply of any size is written out, whereas the
        ''' framework's text encoder throws QuotaExceededException when the message is larger.
        ''' </summary>
        Public Overrides Function WriteMessage(ByVal message As Message, ByVal maxMessageSize As Integer, ByVal bufferManager As BufferManager, ByVal messageOffset As Integer) As ArraySegment(Of Byte)
            Using ms As New MemoryStream()
                WriteMessage(message, ms)
                Dim buffer As Byte() = bufferManager.TakeBuffer(messageOffset + CInt(ms.Length))
                ms.Position = 0
                ms.Read(buffer, messageOffset, CInt(ms.Length))
                Return New ArraySegment(Of Byte)(buffer, messageOffset, CInt(ms.Length))
            End Using
        End Function
    End Class

End Class
