Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.CodeDom.Compiler
Namespace DADServiceReferences
    
    ''' <summary>
    ''' Data contract for one emission test result, sent through UploadQuickTest. The contract Name
    ''' and Namespace, together with each property name, set the XML element names on the wire, so
    ''' they must stay equal to the service's own type. If a property is renamed here, the service
    ''' no longer fills its matching member from it, and no error is raised.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="QuickTestRecord", [Namespace]:="http://schemas.datacontract.org/2004/07/QUAVARIXServiceLibrary"),  _
     System.SerializableAttribute()>  _
    Public Class QuickTestRecord
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements in received XML that this class has no member for, so they are written
        ''' out again if the same instance is serialized again. NonSerialized keeps it out of binary
        ''' serialization; it only takes part in data contract serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization of an older stream that lacks this field
        ''' succeed and leave it Nothing. On the data contract side, IsRequired is left False, so a
        ''' missing element also leaves Nothing rather than failing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CAL_IDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CVNField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CatalystMonitoringReadyField As String
        
        ''' <summary>
        ''' When never set, this stays Guid.Empty, and because EmitDefaultValue is left True, the
        ''' empty Guid is still sent rather than omitted.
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
        ''' An unset year goes out as 0, which the service cannot tell apart from an explicit 0.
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
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SecondayAirSystemMonitoringReadyField As String
        
        ''' <summary>
        ''' An unset TestTime goes out as Date.MinValue. The Kind decides the offset written with
        ''' the value, so a local and a UTC time with the same clock reading reach the service as
        ''' different instants.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TestTimeField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TrayAppVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VINField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids and designer-bound views; it carries
        ''' unknown elements, not test data.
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
        Public Property CAL_ID() As String
            Get
                Return Me.CAL_IDField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning an equal string
                ' held in a different instance still raises PropertyChanged; only the same
                ' instance, or Nothing over Nothing, counts as no change.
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
                ' Value types compare with Equals, so assigning the same Guid again raises no
                ' event and leaves the field as it was.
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
        
        ''' <summary>
        ''' The wire name comes from this property name because DataMember sets no Name. The
        ''' spelling has to stay exactly as the service has it, or the value stops arriving.
        ''' </summary>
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
                ' Date.Equals compares ticks only. Assigning a value that differs from the stored
                ' one only in Kind skips the assignment, so the stored Kind stays the old one and
                ' no event is raised.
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
                If (Object.ReferenceEquals(Me.VINField, value) <> true) Then
                    Me.VINField = value
                    Me.RaisePropertyChanged("VIN")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raised synchronously on the thread that set the property; with no handlers attached,
        ''' RaiseEvent does nothing. Data contract deserialization goes through the property
        ''' setters, so it raises this too, normally before anyone has subscribed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply type of UpdateFirmware. Firmware carries the image as one String in one message, so it
    ''' is bound by the binding's received message size and string content length quotas, and a
    ''' larger image fails the call.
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
        ''' Both members are Nothing when the reply leaves them out, since neither is required.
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
                If (Object.ReferenceEquals(Me.FirmwareVersionField, value) <> true) Then
                    Me.FirmwareVersionField = value
                    Me.RaisePropertyChanged("FirmwareVersion")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Typed proxy for IWEPDADLoggingService. All calls share one channel that opens on first use.
    ''' Once a call faults, that channel is unusable and later calls on the same instance throw, so
    ''' a new client has to be made. Close or Abort it when finished to release the connection.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class QUAVARIXLoggingServiceClient
        Inherits System.ServiceModel.ClientBase(Of Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService)
        Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService
        
        ''' <summary>
        ''' Reads the endpoint from the application configuration. This form needs exactly one
        ''' client endpoint for this contract; with none or several, construction throws.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The name must equal the name attribute of an endpoint element in the configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the endpoint from the given binding and address alone, with no configuration
        ''' lookup.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The whole array goes in one request, so its size is bound by the binding's message
        ''' quotas, and an empty array is still sent as a call.
        ''' </summary>
        Public Function UploadLogData(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As Boolean Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadLogData
            Return MyBase.Channel.UploadLogData(QUAVARIXLogElement)
        End Function
        
        Public Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Guid Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadLogDataGuid
            Return WithoutSynchronizationContext(Function() MyBase.Channel.UploadLogDataGuid(QUAVARIXLogElement))
        End Function
        
        ''' <summary>
        ''' The record goes as one data contract object; members left unset are still sent with
        ''' their default values.
        ''' </summary>
        Public Function UploadQuickTest(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As Boolean Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UploadQuickTest
            Return MyBase.Channel.UploadQuickTest(QuickTestRecord)
        End Function
        
        Public Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.LoopBack
            Return MyBase.Channel.LoopBack(strDADSerial, strResponse)
        End Function
        
        ''' <summary>
        ''' SID and PID are Byte, so only 0 to 255 fit; converting a larger Integer at the call site
        ''' throws OverflowException.
        ''' </summary>
        Public Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.LoopBack2
            Return MyBase.Channel.LoopBack2(strDADSerial, strVINMask, SID, PID, strResponse)
        End Function
        
        ''' <summary>
        ''' The returned FirmwareUpdate may have either member Nothing, so both need checking before
        ''' use.
        ''' </summary>
        Public Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As Global.QUAVARIX.DADServiceReferences.FirmwareUpdate Implements Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService.UpdateFirmware
            Return MyBase.Channel.UpdateFirmware(strDADSerial, strFirmwareVersion, strFirmwareInternal)
        End Function
    End Class
    
    ''' <summary>
    ''' ConfigurationName must equal the contract attribute of the client endpoint in the
    ''' application configuration, or the parameterless and name-based constructors find no
    ''' endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="DADServiceReferences.IWEPDADLoggingService")>  _
    Public Interface IWEPDADLoggingService
        
        ''' <summary>
        ''' Action and ReplyAction are what the service dispatches on. They must match the service's
        ''' strings exactly, or the call fails with an action-not-supported fault. A new operation
        ''' needs its own pair.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogData", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataResponse")>  _
        Function UploadLogData(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuid", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuidResponse")>  _
        Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Guid
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTest", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTestResponse")>  _
        Function UploadQuickTest(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBackResponse")>  _
        Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String
        
        ''' <summary>
        ''' Parameter names and order become the request body's element names, so renaming or
        ''' reordering them changes the message the service reads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack2", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBack2Response")>  _
        Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmware", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmwareResponse")>  _
        Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As Global.QUAVARIX.DADServiceReferences.FirmwareUpdate
    End Interface
End Namespace
