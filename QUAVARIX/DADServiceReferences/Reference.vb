' Defines the client side of a logging service: data contract classes that carry device log
' entries, quick test records, response payloads and firmware updates, plus a proxy that sends
' them. Callers fill QUAVARIXLogElement or QuickTestRecord objects and hand them to
' QUAVARIXLoggingServiceClient. Its methods forward each call through the ClientBase channel typed
' by IWEPDADLoggingService and return the reply. Each data class keeps private backing fields,
' exposes them as DataMember properties, and raises PropertyChanged only when a setter sees a
' different value. Unknown incoming elements are kept in ExtensionData, so a received object can
' be sent back without losing them.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.CodeDom.Compiler

Namespace DADServiceReferences
    
    ''' <summary>
    ''' QUAVARIXLogElement is one log entry; arrays of it go to UploadLogData and UploadLogDataGuid.
    ''' It nests a DADResponseOfstring and a ModePIDResponse, so those two types travel inside it.
    ''' The DataContract Name and Namespace decide the XML element names, not the class name, so
    ''' they must match the service for the entry to deserialize there. GeneratedCodeAttribute marks
    ''' the type as tool-produced, and DebuggerStepThrough makes the debugger step over its members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="QUAVARIXLogElement", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class QUAVARIXLogElement
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML members that the DataContractSerializer met but could not map to a property.
        ''' NonSerialized keeps this field out of binary and SOAP formatter output, where it has no
        ''' meaning.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets the binary formatter read older streams that lack this field instead
        ''' of throwing. It has no effect on the data contract wire format, which the DataMember
        ''' properties below drive.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BAROISVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADFirmwareVersionField As String
        
        ''' <summary>
        ''' Nested object that stays Nothing until assigned. A Nothing value is written as a nil
        ''' element rather than left out, because EmitDefaultValue keeps its default on every
        ''' DataMember here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADResponseField As DADResponseOfstring
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADSerialField As String
        
        ''' <summary>
        ''' The DataContractSerializer writes a Byte array as a single base64 string rather than as
        ''' one element per byte.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DATARawField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DLLVersionField As String
        
        ''' <summary>
        ''' An Integer defaults to 0, so a receiver cannot tell an unset LastError from an explicit
        ''' 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastErrorField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastErrorDescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MethodField As String
        
        ''' <summary>
        ''' Nested object whose DataSet is an untyped Object array; the KnownType list on
        ''' ModePIDResponse governs what can be placed there.
        ''' </summary>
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
        
        ''' <summary>
        ''' Value type: unlike the string fields it is never Nothing, and it is written on every
        ''' serialization even when never assigned.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SessionKeyField As System.Guid
        
        ''' <summary>
        ''' Until assigned this holds Date.MinValue, and that value is still written on the wire.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TestTimeField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VINMaskField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendorLogField As String
        
        ''' <summary>
        ''' Browsable(False) hides ExtensionData from property grids and designers. Its setter
        ''' raises no PropertyChanged, so binding code never sees it change.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' Returns the stored object itself; the serializer assigns a fresh one through the
                ' setter each time an instance is deserialized.
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No DataMember sets Order, so the serializer writes members in ordinal name order. That
        ''' matches the declaration order of the properties here. Renaming a property changes both
        ''' its element name and its position.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BAROISVersion() As String
            Get
                Return Me.BAROISVersionField
            End Get
            Set
                ' ReferenceEquals on strings compares instances, not text. Assigning the same
                ' instance twice raises the event once. An equal string built separately, for
                ' example by concatenation at run time, counts as a change and raises again.
                If (Object.ReferenceEquals(Me.BAROISVersionField, value) <> true) Then
                    Me.BAROISVersionField = value
                    ' Notification follows the field write, so a handler that reads BAROISVersion
                    ' already sees the new value.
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
                ' Same instance rule as BAROISVersion; assigning Nothing over Nothing raises
                ' nothing, because ReferenceEquals(Nothing, Nothing) is True.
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
                ' Replacing the nested DADResponseOfstring raises here. Changes to the nested
                ' object's own properties raise only on that object, not on this entry, so a
                ' listener on this entry must also subscribe to the nested one to see them.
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
                ' The string check compares instances, so text read back from a deserialized copy
                ' always counts as a change when assigned onto another instance.
                If (Object.ReferenceEquals(Me.DADSerialField, value) <> true) Then
                    Me.DADSerialField = value
                    Me.RaisePropertyChanged("DADSerial")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DATARaw() As Byte()
            Get
                ' Returns the stored array itself, not a copy, so a caller can change bytes in
                ' place without any notification.
                Return Me.DATARawField
            End Get
            Set
                ' The check is on the array reference: changing bytes inside the current array
                ' raises nothing. Assign a new array to get a notification.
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
                ' Same instance rule as the other string setters.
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
                ' Value types use Equals, so LastError raises only when the number differs:
                ' setting 5 then 5 raises once, while setting 5 then 7 raises twice.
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
                ' LastErrorDescription is independent of LastError; setting one never updates or
                ' clears the other.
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
                ' Same instance rule as the other string setters; the value is stored as given,
                ' with no trimming or validation.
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
                ' Same reference rule as DADResponse: mutating the ModePIDResponse held here
                ' raises nothing on this entry.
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
                ' OBDVIN and VINMask are separate fields; neither setter reads or changes the
                ' other.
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
                ' Port is free text; no format is checked before storing.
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
                ' Same instance rule as the other string setters.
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
                ' RawLog, SerialLog and VendorLog are plain strings, so any log body is sent in
                ' full inside this entry's XML.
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
                ' Same instance rule as the other string setters.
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
                ' Guid.Equals compares all 16 bytes, so a Guid parsed from the same text as the
                ' stored one counts as unchanged and raises nothing.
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
                ' Date.Equals compares tick counts only, so two values with equal ticks but
                ' different Kind count as equal and raise no event.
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
                ' Same instance rule as the other string setters.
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
                ' Last DataMember in ordinal order, so VendorLog is the final element written for
                ' an entry.
                If (Object.ReferenceEquals(Me.VendorLogField, value) <> true) Then
                    Me.VendorLogField = value
                    Me.RaisePropertyChanged("VendorLog")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously on whichever thread calls a setter. A handler that throws
        ''' propagates out of that setter after the field has already been updated.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared by every setter in the class. It takes the property name as text, so the string
        ''' passed must equal the property name exactly for bound controls to refresh.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the delegate field Visual Basic creates behind the
            ' PropertyChanged event. Copying it to a local means the Nothing check and the call
            ' use the same delegate, even if a handler is removed on another thread in between.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers the delegate is Nothing, and the method returns without
            ' allocating event arguments.
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' DADResponseOfstring pairs a communication result with a string payload, and it is carried
    ''' inside QUAVARIXLogElement.DADResponse.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DADResponseOfstring", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class DADResponseOfstring
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Same role as in QUAVARIXLogElement: unknown members from newer contract versions are
        ''' kept here for round-tripping.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Stored as SGS.Testcom.CommunicationResult. That type must stay known to the
        ''' serializer on both sides for this member to cross the wire.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommResultSetField As SGS.Testcom.CommunicationResult
        
        ''' <summary>
        ''' String payload that stays Nothing until assigned.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataSetField As String
        
        ''' <summary>
        ''' Hidden from designers; its setter raises no change event.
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
        Public Property CommResultSet() As SGS.Testcom.CommunicationResult
            Get
                Return Me.CommResultSetField
            End Get
            Set
                ' Unlike the string setter below, this compares with the CommunicationResult
                ' type's own Equals, so whether a new value counts as a change depends on how that
                ' type defines equality.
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
                ' Reference comparison, as in the other string setters.
                If (Object.ReferenceEquals(Me.DataSetField, value) <> true) Then
                    Me.DataSetField = value
                    Me.RaisePropertyChanged("DataSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same copy-then-invoke pattern as QUAVARIXLogElement.RaisePropertyChanged.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' ModePIDResponse carries a CommunicationResult and an untyped Object array payload. Because
    ''' DataSet elements can be any object, each KnownType names a type the serializer will accept
    ''' there. An element of any other non-primitive type makes serialization fail. The list covers
    ''' this file's other contracts, arrays of QUAVARIXLogElement and Object, and
    ''' CommunicationResult.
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
        
        ''' <summary>
        ''' Keeps unknown members for round-tripping, as in the other contracts.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommResultSetField As SGS.Testcom.CommunicationResult
        
        ''' <summary>
        ''' Each element of an Object array is written with its runtime type name so the receiver
        ''' can rebuild it. That works only for primitives and the known types listed on the class.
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
                ' Equality here follows the CommunicationResult type's Equals, as in
                ' DADResponseOfstring.
                If (Me.CommResultSetField.Equals(value) <> true) Then
                    Me.CommResultSetField = value
                    Me.RaisePropertyChanged("CommResultSet")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataSet() As Object()
            Get
                ' Returns the stored array itself, so elements can be replaced in place without
                ' notification.
                Return Me.DataSetField
            End Get
            Set
                ' Reference check on the array: replacing an element inside the current array
                ' raises nothing.
                If (Object.ReferenceEquals(Me.DataSetField, value) <> true) Then
                    Me.DataSetField = value
                    Me.RaisePropertyChanged("DataSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same copy-then-invoke pattern as the other contract classes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' ECUData groups address bytes, data bytes, and single mode and PID bytes. It is listed as a
    ''' known type for ModePIDResponse.DataSet, so instances can travel in that untyped array as
    ''' well as on their own.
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
        ''' Byte arrays go over the wire as base64 text. AddressSet and DataSet are not tied in
        ''' length by this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AddressSetField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataSetField() As Byte
        
        ''' <summary>
        ''' A single Byte, so ModeSet and PIDSet hold 0 through 255 and default to 0 when never set.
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
                ' Reference check: filling the existing AddressSet array raises nothing.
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
                ' Same array reference rule as AddressSet.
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
                ' Byte.Equals compares numeric value: setting 1 then 1 raises once.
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
                ' Same numeric rule as ModeSet.
                If (Me.PIDSetField.Equals(value) <> true) Then
                    Me.PIDSetField = value
                    Me.RaisePropertyChanged("PIDSet")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same copy-then-invoke pattern as the other contract classes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' QuickTestRecord is the single record sent by UploadQuickTest. It mixes identification
    ''' strings, versions, readiness values and results. All members are strings except
    ''' CommLog_SessionKey, ModelYear and TestTime. Its members are independent: no setter reads or
    ''' changes another.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="QuickTestRecord", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class QuickTestRecord
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CAL_IDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CVNField As String
        
        ''' <summary>
        ''' Readiness values are free text. This class applies no format or allowed-value check, so
        ''' the receiver sees exactly what the caller assigned.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CatalystMonitoringReadyField As String
        
        ''' <summary>
        ''' Same type as QUAVARIXLogElement.SessionKey. Nothing in this file links the two values,
        ''' so any pairing is left to the caller.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CommLog_SessionKeyField As System.Guid
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ComprehensiveComponentMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADFirmwareVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DADSerialField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DLLVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DTCField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EGRandorVVTSystemMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EvaporativeSystemMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FaultCodeResultField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FuelSystemMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HeatedCatalystMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KOEOField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KOERField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MILStatusField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MakeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MisfireMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModelField As String
        
        ''' <summary>
        ''' An Integer defaults to 0 when never set, and that 0 is sent like any other year.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModelYearField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OBDResultField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OBDVINField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OverallResultField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OxygenSensorHeaterMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OxygenSensorMonitoringReadyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReadinessResultField As String
        
        ''' <summary>
        ''' The property name is also the element name on the wire. Renaming it on one side only
        ''' would stop the value from being read.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SecondayAirSystemMonitoringReadyField As String
        
        ''' <summary>
        ''' Holds Date.MinValue until set, and that value is still serialized.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TestTimeField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TrayAppVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VINField As String
        
        ''' <summary>
        ''' Hidden from designers; its setter raises no change event.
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
        
        ''' <summary>
        ''' Element order here is ordinal by name, too. CAL_ID and CVN come before
        ''' CatalystMonitoringReady because the uppercase A and V sort before the lowercase a.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CAL_ID() As String
            Get
                Return Me.CAL_IDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CAL_IDField, value) <> true) Then
                    Me.CAL_IDField = value
                    Me.RaisePropertyChanged("CAL_ID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CVN() As String
            Get
                Return Me.CVNField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CVNField, value) <> true) Then
                    Me.CVNField = value
                    Me.RaisePropertyChanged("CVN")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CatalystMonitoringReady() As String
            Get
                Return Me.CatalystMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CatalystMonitoringReadyField, value) <> true) Then
                    Me.CatalystMonitoringReadyField = value
                    Me.RaisePropertyChanged("CatalystMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CommLog_SessionKey() As System.Guid
            Get
                Return Me.CommLog_SessionKeyField
            End Get
            Set
                ' Guid.Equals compares the full value, so reassigning an equal key raises nothing.
                If (Me.CommLog_SessionKeyField.Equals(value) <> true) Then
                    Me.CommLog_SessionKeyField = value
                    Me.RaisePropertyChanged("CommLog_SessionKey")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ComprehensiveComponentMonitoringReady() As String
            Get
                Return Me.ComprehensiveComponentMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ComprehensiveComponentMonitoringReadyField, value) <> true) Then
                    Me.ComprehensiveComponentMonitoringReadyField = value
                    Me.RaisePropertyChanged("ComprehensiveComponentMonitoringReady")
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
        Public Property DTC() As String
            Get
                Return Me.DTCField
            End Get
            Set
                ' DTC holds one string. Any list of codes has to be encoded into that string by
                ' the caller, because the class offers no collection.
                If (Object.ReferenceEquals(Me.DTCField, value) <> true) Then
                    Me.DTCField = value
                    Me.RaisePropertyChanged("DTC")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EGRandorVVTSystemMonitoringReady() As String
            Get
                Return Me.EGRandorVVTSystemMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EGRandorVVTSystemMonitoringReadyField, value) <> true) Then
                    Me.EGRandorVVTSystemMonitoringReadyField = value
                    Me.RaisePropertyChanged("EGRandorVVTSystemMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EvaporativeSystemMonitoringReady() As String
            Get
                Return Me.EvaporativeSystemMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EvaporativeSystemMonitoringReadyField, value) <> true) Then
                    Me.EvaporativeSystemMonitoringReadyField = value
                    Me.RaisePropertyChanged("EvaporativeSystemMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FaultCodeResult() As String
            Get
                Return Me.FaultCodeResultField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FaultCodeResultField, value) <> true) Then
                    Me.FaultCodeResultField = value
                    Me.RaisePropertyChanged("FaultCodeResult")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FuelSystemMonitoringReady() As String
            Get
                Return Me.FuelSystemMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FuelSystemMonitoringReadyField, value) <> true) Then
                    Me.FuelSystemMonitoringReadyField = value
                    Me.RaisePropertyChanged("FuelSystemMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property HeatedCatalystMonitoringReady() As String
            Get
                Return Me.HeatedCatalystMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HeatedCatalystMonitoringReadyField, value) <> true) Then
                    Me.HeatedCatalystMonitoringReadyField = value
                    Me.RaisePropertyChanged("HeatedCatalystMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KOEO() As String
            Get
                Return Me.KOEOField
            End Get
            Set
                ' KOEO and KOER are stored independently as given.
                If (Object.ReferenceEquals(Me.KOEOField, value) <> true) Then
                    Me.KOEOField = value
                    Me.RaisePropertyChanged("KOEO")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KOER() As String
            Get
                Return Me.KOERField
            End Get
            Set
                If (Object.ReferenceEquals(Me.KOERField, value) <> true) Then
                    Me.KOERField = value
                    Me.RaisePropertyChanged("KOER")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MILStatus() As String
            Get
                Return Me.MILStatusField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MILStatusField, value) <> true) Then
                    Me.MILStatusField = value
                    Me.RaisePropertyChanged("MILStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Make() As String
            Get
                Return Me.MakeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MakeField, value) <> true) Then
                    Me.MakeField = value
                    Me.RaisePropertyChanged("Make")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MisfireMonitoringReady() As String
            Get
                Return Me.MisfireMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MisfireMonitoringReadyField, value) <> true) Then
                    Me.MisfireMonitoringReadyField = value
                    Me.RaisePropertyChanged("MisfireMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Model() As String
            Get
                Return Me.ModelField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ModelField, value) <> true) Then
                    Me.ModelField = value
                    Me.RaisePropertyChanged("Model")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ModelYear() As Integer
            Get
                Return Me.ModelYearField
            End Get
            Set
                ' ModelYear raises only on a numeric change: setting 2010 then 2010 raises once.
                If (Me.ModelYearField.Equals(value) <> true) Then
                    Me.ModelYearField = value
                    Me.RaisePropertyChanged("ModelYear")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OBDResult() As String
            Get
                Return Me.OBDResultField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OBDResultField, value) <> true) Then
                    Me.OBDResultField = value
                    Me.RaisePropertyChanged("OBDResult")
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
        Public Property OverallResult() As String
            Get
                Return Me.OverallResultField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OverallResultField, value) <> true) Then
                    Me.OverallResultField = value
                    Me.RaisePropertyChanged("OverallResult")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OxygenSensorHeaterMonitoringReady() As String
            Get
                Return Me.OxygenSensorHeaterMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OxygenSensorHeaterMonitoringReadyField, value) <> true) Then
                    Me.OxygenSensorHeaterMonitoringReadyField = value
                    Me.RaisePropertyChanged("OxygenSensorHeaterMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OxygenSensorMonitoringReady() As String
            Get
                Return Me.OxygenSensorMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OxygenSensorMonitoringReadyField, value) <> true) Then
                    Me.OxygenSensorMonitoringReadyField = value
                    Me.RaisePropertyChanged("OxygenSensorMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReadinessResult() As String
            Get
                Return Me.ReadinessResultField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ReadinessResultField, value) <> true) Then
                    Me.ReadinessResultField = value
                    Me.RaisePropertyChanged("ReadinessResult")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SecondayAirSystemMonitoringReady() As String
            Get
                Return Me.SecondayAirSystemMonitoringReadyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SecondayAirSystemMonitoringReadyField, value) <> true) Then
                    Me.SecondayAirSystemMonitoringReadyField = value
                    Me.RaisePropertyChanged("SecondayAirSystemMonitoringReady")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TestTime() As Date
            Get
                Return Me.TestTimeField
            End Get
            Set
                ' Date.Equals compares ticks only, so a value differing only in Kind raises
                ' nothing.
                If (Me.TestTimeField.Equals(value) <> true) Then
                    Me.TestTimeField = value
                    Me.RaisePropertyChanged("TestTime")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TrayAppVersion() As String
            Get
                Return Me.TrayAppVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TrayAppVersionField, value) <> true) Then
                    Me.TrayAppVersionField = value
                    Me.RaisePropertyChanged("TrayAppVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VIN() As String
            Get
                Return Me.VINField
            End Get
            Set
                ' VIN and OBDVIN are separate members; setting one leaves the other untouched.
                If (Object.ReferenceEquals(Me.VINField, value) <> true) Then
                    Me.VINField = value
                    Me.RaisePropertyChanged("VIN")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously inside the setter that changed the value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Uses RaiseEvent, which in Visual Basic does nothing when no handler is attached, so no
        ''' explicit Nothing check is needed; most of the other classes copy the delegate into a
        ''' local instead.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' FirmwareUpdate is what UpdateFirmware returns. It holds a firmware string and its version
    ''' string, each Nothing unless the service sent it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FirmwareUpdate", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class FirmwareUpdate
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Firmware is declared as String, so whatever image the service returns arrives as text,
        ''' and any conversion to bytes is left to the caller.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirmwareField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirmwareVersionField As String
        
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
        Public Property Firmware() As String
            Get
                Return Me.FirmwareField
            End Get
            Set
                ' Same instance rule as the other string setters.
                If (Object.ReferenceEquals(Me.FirmwareField, value) <> true) Then
                    Me.FirmwareField = value
                    Me.RaisePropertyChanged("Firmware")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FirmwareVersion() As String
            Get
                Return Me.FirmwareVersionField
            End Get
            Set
                ' Same instance rule as Firmware; the two fields are set independently.
                If (Object.ReferenceEquals(Me.FirmwareVersionField, value) <> true) Then
                    Me.FirmwareVersionField = value
                    Me.RaisePropertyChanged("FirmwareVersion")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same RaiseEvent form as QuickTestRecord, with no handler check needed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' QUAVARIXLoggingServiceClient is the proxy callers use: each method forwards to the channel
    ''' that ClientBase builds for IWEPDADLoggingService and returns the service's reply. Calls are
    ''' synchronous request-reply, and they block until the reply arrives or the binding's timeout
    ''' elapses. Transport problems and service faults surface as exceptions from these methods.
    ''' Close or Abort the client after use to release the channel.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class QUAVARIXLoggingServiceClient
        Inherits System.ServiceModel.ClientBase(Of Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService)
        Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService
        
        ''' <summary>
        ''' Uses the endpoint in configuration whose contract matches the ConfigurationName on
        ''' IWEPDADLoggingService; construction fails unless exactly one such endpoint exists.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the configured endpoint by its name, for when several endpoints share this
        ''' contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviors from the named endpoint but sends to the given address
        ''' instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but it accepts an EndpointAddress, which can also carry
        ''' identity and headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file: binding and address come entirely from the caller.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Sends the whole array in one request. The Boolean is whatever the service returns, so
        ''' its meaning is set on the service side. MyBase.Channel opens the channel on first use if
        ''' the client was not opened explicitly.
        ''' </summary>
        Public Function UploadLogData(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As Boolean Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadLogData
            Return MyBase.Channel.UploadLogData(QUAVARIXLogElement)
        End Function
        
        Public Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Guid Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadLogDataGuid
            ' Unlike the other operations, the channel call is passed as a lambda to
            ' WithoutSynchronizationContext, and the Guid that call returns is the result. The
            ' lambda captures the QUAVARIXLogElement array parameter.
            Return WithoutSynchronizationContext(Function() MyBase.Channel.UploadLogDataGuid(QUAVARIXLogElement))
        End Function
        
        ''' <summary>
        ''' Sends one QuickTestRecord per call; several records need several calls.
        ''' </summary>
        Public Function UploadQuickTest(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As Boolean Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadQuickTest
            Return MyBase.Channel.UploadQuickTest(QuickTestRecord)
        End Function
        
        ''' <summary>
        ''' Both strings go to the service, and its string reply is returned as received.
        ''' </summary>
        Public Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.LoopBack
            Return MyBase.Channel.LoopBack(strDADSerial, strResponse)
        End Function
        
        ''' <summary>
        ''' SID and PID are single bytes, limited to 0 through 255. The argument order here must
        ''' match the interface and the service contract.
        ''' </summary>
        Public Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.LoopBack2
            Return MyBase.Channel.LoopBack2(strDADSerial, strVINMask, SID, PID, strResponse)
        End Function
        
        ''' <summary>
        ''' Returns the FirmwareUpdate deserialized from the reply; its fields are Nothing wherever
        ''' the service left them out.
        ''' </summary>
        Public Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As Global.QUAVARIX.DADServiceReferences.FirmwareUpdate Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UpdateFirmware
            Return MyBase.Channel.UpdateFirmware(strDADSerial, strFirmwareVersion, strFirmwareInternal)
        End Function
    End Class
    
    ''' <summary>
    ''' IWEPDADLoggingService is the contract shared by the proxy's channel and the service.
    ''' ConfigurationName is the key used to find endpoints in configuration. Each operation's
    ''' Action and ReplyAction strings must equal the service's, or the call is rejected.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="DADServiceReferences.IWEPDADLoggingService")>  _
    Public Interface IWEPDADLoggingService
        
        ''' <summary>
        ''' No IsOneWay is set, so every operation waits for a reply message even when it returns
        ''' only a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogData", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataResponse")>  _
        Function UploadLogData(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As Boolean
        
        ''' <summary>
        ''' Same input as UploadLogData but returns a Guid. The distinct Action strings let both
        ''' operations share one endpoint.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuid", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuidResponse")>  _
        Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Guid
        
        ''' <summary>
        ''' Takes a single record rather than an array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTest", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTestResponse")>  _
        Function UploadQuickTest(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As Boolean
        
        ''' <summary>
        ''' Parameter names become element names in the request, so they must match the service's
        ''' parameter names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBackResponse")>  _
        Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String
        
        ''' <summary>
        ''' Renaming strVINMask, SID or PID on one side only would break matching with the service,
        ''' because parameter names are element names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack2", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBack2Response")>  _
        Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String
        
        ''' <summary>
        ''' The reply body is deserialized into the FirmwareUpdate data contract above.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmware", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmwareResponse")>  _
        Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As Global.QUAVARIX.DADServiceReferences.FirmwareUpdate
    End Interface
End Namespace
