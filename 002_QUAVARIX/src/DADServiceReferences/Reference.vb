Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace DADServiceReferences
    
    ''' <summary>
    ''' One record of a test session sent to or received from the service. The Name and Namespace in
    ''' the DataContract attribute are what the service matches on. Renaming the class is harmless,
    ''' but changing either value stops the service from recognising the record. Members carry no
    ''' Name or Order, so each property name is its wire name, and the data contract serializer
    ''' writes them in alphabetical order.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="QUAVARIXLogElement", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class QUAVARIXLogElement
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members that arrived from the service but that this contract does not declare, so
        ''' they are sent back unchanged when the record is returned. It is marked NonSerialized, so
        ''' binary serialization through the Serializable attribute leaves it out, and those extra
        ''' members are lost on that path.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field, leaving
        ''' it at its default instead of throwing. The same applies to every field marked this way
        ''' below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BAROISVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADFirmwareVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADResponseField As DADResponseOfstring
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADSerialField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DATARawField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DLLVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastErrorField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastErrorDescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MethodField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModePIDResponseField As ModePIDResponse
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OBDVINField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PortField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProtocolField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RawLogField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SerialLogField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SessionKeyField As System.Guid
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TestTimeField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VINMaskField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendorLogField As String
        
        ''' <summary>
        ''' Hidden from property grids so the opaque round-trip data does not show up in Windows
        ''' Forms editors. Its setter raises no change notification, unlike the data members.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BAROISVersion() As String
            Get
                Return Me.BAROISVersionField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning an equal string
                ' held in a different instance still raises PropertyChanged. Assigning the same
                ' instance, or Nothing over Nothing, raises nothing. Every String, array and
                ' object property below follows this rule.
                If (Object.ReferenceEquals(Me.BAROISVersionField, value) <> true) Then
                    Me.BAROISVersionField = value
                    Me.RaisePropertyChanged("BAROISVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DADFirmwareVersion() As String
            Get
                Return Me.DADFirmwareVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DADFirmwareVersionField, value) <> true) Then
                    Me.DADFirmwareVersionField = value
                    Me.RaisePropertyChanged("DADFirmwareVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DADResponse() As DADResponseOfstring
            Get
                Return Me.DADResponseField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DADResponseField, value) <> true) Then
                    Me.DADResponseField = value
                    Me.RaisePropertyChanged("DADResponse")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DADSerial() As String
            Get
                Return Me.DADSerialField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DADSerialField, value) <> true) Then
                    Me.DADSerialField = value
                    Me.RaisePropertyChanged("DADSerial")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DATARaw() As Byte()
            Get
                Return Me.DATARawField
            End Get
            Set
                ' Only replacing the array counts as a change. Writing into the existing array's
                ' bytes raises no event, and neither does reassigning the same array. Listeners
                ' that must see new data need a new array.
                If (Object.ReferenceEquals(Me.DATARawField, value) <> true) Then
                    Me.DATARawField = value
                    Me.RaisePropertyChanged("DATARaw")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DLLVersion() As String
            Get
                Return Me.DLLVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DLLVersionField, value) <> true) Then
                    Me.DLLVersionField = value
                    Me.RaisePropertyChanged("DLLVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastError() As Integer
            Get
                Return Me.LastErrorField
            End Get
            Set
                ' Value types are compared with Equals. The field starts at 0, so setting 0 on a
                ' fresh record raises no event.
                If (Me.LastErrorField.Equals(value) <> true) Then
                    Me.LastErrorField = value
                    Me.RaisePropertyChanged("LastError")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastErrorDescription() As String
            Get
                Return Me.LastErrorDescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LastErrorDescriptionField, value) <> true) Then
                    Me.LastErrorDescriptionField = value
                    Me.RaisePropertyChanged("LastErrorDescription")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Method() As String
            Get
                Return Me.MethodField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MethodField, value) <> true) Then
                    Me.MethodField = value
                    Me.RaisePropertyChanged("Method")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ModePIDResponse() As ModePIDResponse
            Get
                Return Me.ModePIDResponseField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ModePIDResponseField, value) <> true) Then
                    Me.ModePIDResponseField = value
                    Me.RaisePropertyChanged("ModePIDResponse")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OBDVIN() As String
            Get
                Return Me.OBDVINField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OBDVINField, value) <> true) Then
                    Me.OBDVINField = value
                    Me.RaisePropertyChanged("OBDVIN")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Port() As String
            Get
                Return Me.PortField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PortField, value) <> true) Then
                    Me.PortField = value
                    Me.RaisePropertyChanged("Port")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Protocol() As String
            Get
                Return Me.ProtocolField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProtocolField, value) <> true) Then
                    Me.ProtocolField = value
                    Me.RaisePropertyChanged("Protocol")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RawLog() As String
            Get
                Return Me.RawLogField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RawLogField, value) <> true) Then
                    Me.RawLogField = value
                    Me.RaisePropertyChanged("RawLog")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SerialLog() As String
            Get
                Return Me.SerialLogField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SerialLogField, value) <> true) Then
                    Me.SerialLogField = value
                    Me.RaisePropertyChanged("SerialLog")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SessionKey() As System.Guid
            Get
                Return Me.SessionKeyField
            End Get
            Set
                ' The field starts as Guid.Empty. Assigning Guid.Empty to a fresh record therefore
                ' raises no event, and listeners cannot tell "not set" from "set to empty".
                If (Me.SessionKeyField.Equals(value) <> true) Then
                    Me.SessionKeyField = value
                    Me.RaisePropertyChanged("SessionKey")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TestTime() As Date
            Get
                Return Me.TestTimeField
            End Get
            Set
                ' Date.Equals compares ticks only, not Kind. Changing a Local value to a Utc value
                ' with the same ticks raises no event, and the field keeps the old Kind.
                If (Me.TestTimeField.Equals(value) <> true) Then
                    Me.TestTimeField = value
                    Me.RaisePropertyChanged("TestTime")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VINMask() As String
            Get
                Return Me.VINMaskField
            End Get
            Set
                If (Object.ReferenceEquals(Me.VINMaskField, value) <> true) Then
                    Me.VINMaskField = value
                    Me.RaisePropertyChanged("VINMask")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VendorLog() As String
            Get
                Return Me.VendorLogField
            End Get
            Set
                If (Object.ReferenceEquals(Me.VendorLogField, value) <> true) Then
                    Me.VendorLogField = value
                    Me.RaisePropertyChanged("VendorLog")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raised only after the backing field already holds the new value, so handlers reading the
        ''' property see the update.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the hidden backing field Visual Basic creates for the event.
            ' Copying it to a local first means a handler removed on another thread between the
            ' check and the call cannot leave a null delegate to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run on the thread that set the property. Windows Forms controls bound
                ' to this record must be updated from the UI thread.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' A device response whose payload is a single string, alongside the result of the
    ''' communication attempt.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DADResponseOfstring", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class DADResponseOfstring
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Stored as SGS.Testcom.CommunicationResult. That type must stay known to the
        ''' serializer on both sides for this member to cross the wire.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommResultSetField As SGS.Testcom.CommunicationResult
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataSetField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CommResultSet() As SGS.Testcom.CommunicationResult
            Get
                Return Me.CommResultSetField
            End Get
            Set
                ' Compared with Equals rather than by reference, so an equal result assigned again
                ' raises no event.
                If (Me.CommResultSetField.Equals(value) <> true) Then
                    Me.CommResultSetField = value
                    Me.RaisePropertyChanged("CommResultSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataSet() As String
            Get
                Return Me.DataSetField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DataSetField, value) <> true) Then
                    Me.DataSetField = value
                    Me.RaisePropertyChanged("DataSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' A mode/PID response whose DataSet is an Object array. The KnownType list names every type
    ''' the serializer may meet inside that array, including the Object array itself for nested
    ''' arrays. An element of any type not listed fails to deserialize, so a new element type has to
    ''' be added here and on the service.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ModePIDResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(QUAVARIXLogElement())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(QUAVARIXLogElement)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(DADResponseOfstring)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(ECUData)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(QuickTestRecord)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(FirmwareUpdate)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(SGS.Testcom.CommunicationResult)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Object())),  _
     System.SerializableAttribute()>  _
    Public Class ModePIDResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommResultSetField As SGS.Testcom.CommunicationResult
        
        ''' <summary>
        ''' Elements are typed only as Object on the wire. Each one carries its own type marker and
        ''' must match a KnownType on this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataSetField() As Object
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CommResultSet() As SGS.Testcom.CommunicationResult
            Get
                Return Me.CommResultSetField
            End Get
            Set
                ' Same Equals rule as the CommResultSet property of DADResponseOfstring.
                If (Me.CommResultSetField.Equals(value) <> true) Then
                    Me.CommResultSetField = value
                    Me.RaisePropertyChanged("CommResultSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataSet() As Object()
            Get
                Return Me.DataSetField
            End Get
            Set
                ' Only replacing the array raises an event. Setting DataSet(i) in place changes
                ' the record silently.
                If (Object.ReferenceEquals(Me.DataSetField, value) <> true) Then
                    Me.DataSetField = value
                    Me.RaisePropertyChanged("DataSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Raw engine-controller data: the mode and PID requested, the addresses involved, and the
    ''' bytes returned. Its contract name and namespace must match the service, just as for the
    ''' other records.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ECUData", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class ECUData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' AddressSet and DataSet are independent arrays. Nothing here checks their lengths against
        ''' each other or against ModeSet and PIDSet.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AddressSetField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataSetField() As Byte
        
        ''' <summary>
        ''' ModeSet and PIDSet are single bytes, each in the range 0 to 255, and both default to 0.
        ''' A record whose mode is 0 therefore looks the same as one where the mode was never set.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModeSetField As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIDSetField As Byte
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AddressSet() As Byte()
            Get
                Return Me.AddressSetField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AddressSetField, value) <> true) Then
                    Me.AddressSetField = value
                    Me.RaisePropertyChanged("AddressSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataSet() As Byte()
            Get
                Return Me.DataSetField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DataSetField, value) <> true) Then
                    Me.DataSetField = value
                    Me.RaisePropertyChanged("DataSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ModeSet() As Byte
            Get
                Return Me.ModeSetField
            End Get
            Set
                ' Setting the current value again, including 0 on a fresh record, raises no event.
                If (Me.ModeSetField.Equals(value) <> true) Then
                    Me.ModeSetField = value
                    Me.RaisePropertyChanged("ModeSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIDSet() As Byte
            Get
                Return Me.PIDSetField
            End Get
            Set
                If (Me.PIDSetField.Equals(value) <> true) Then
                    Me.PIDSetField = value
                    Me.RaisePropertyChanged("PIDSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
