' Declares the WCF service contract that a client uses to send batches of log elements and
' quick-test records to a remote logging service, to echo strings back through it, and to request
' a firmware update for a device serial. Each operation appears twice: once as a blocking function
' and once as a Task-returning twin that carries the same Action and ReplyAction, so both reach
' one service operation and the caller chooses whether to wait. The contract holds no state of its
' own; a channel or client proxy built on it makes the calls.
Option Strict On
Option Explicit On

Imports QUAVARIX.DADServiceReferences

Namespace DADServiceReferences
    
    ''' <summary>
    ''' ConfigurationName must match the contract named on a client endpoint in the application
    ''' configuration, or WCF cannot resolve an endpoint for this interface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="DADServiceReferences.IWEPDADLoggingService")>  _
    Public Interface IWEPDADLoggingService
        
        ''' <summary>
        ''' The whole array is serialized into one request message, so a batch of log elements costs
        ''' a single round trip.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogData", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataResponse")>  _
        Function UploadLogData(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As Boolean
        
        ''' <summary>
        ''' This method must keep exactly the same Action and ReplyAction as UploadLogData, because
        ''' WCF pairs the two as one operation and will not load the contract if they differ.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogData", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataResponse")>  _
        Function UploadLogDataAsync(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' It sends the same array shape as UploadLogData but under its own Action, and its reply
        ''' carries a Guid instead of a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuid", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuidResponse")>  _
        Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As System.Guid
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuid", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadLogDataGuidResponse")>  _
        Function UploadLogDataGuidAsync(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As System.Threading.Tasks.Task(Of System.Guid)
        
        ''' <summary>
        ''' A single QuickTestRecord is sent per call, unlike the log uploads, which take an array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTest", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTestResponse")>  _
        Function UploadQuickTest(ByVal QuickTestRecord As QuickTestRecord) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTest", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UploadQuickTestResponse")>  _
        Function UploadQuickTestAsync(ByVal QuickTestRecord As QuickTestRecord) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Both strings travel as parameters in the request, and the reply's string is returned
        ''' unchanged to the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBackResponse")>  _
        Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBackResponse")>  _
        Function LoopBackAsync(ByVal strDADSerial As String, ByVal strResponse As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' LoopBack2 is a separate operation from LoopBack, with its own Action; the two Byte
        ''' parameters are serialized as numbers alongside the three strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack2", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBack2Response")>  _
        Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/LoopBack2", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/LoopBack2Response")>  _
        Function LoopBack2Async(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The reply is deserialized into a FirmwareUpdate instance built from the serial and the
        ''' two version strings that were sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmware", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmwareResponse")>  _
        Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As FirmwareUpdate
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmware", ReplyAction:="http://tempuri.org/IWEPDADLoggingService/UpdateFirmwareResponse")>  _
        Function UpdateFirmwareAsync(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As System.Threading.Tasks.Task(Of FirmwareUpdate)
    End Interface
End Namespace
