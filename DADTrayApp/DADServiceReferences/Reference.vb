Option Strict On
Option Explicit On

Namespace DADServiceReferences
    
    ''' <summary>
    ''' Typed proxy for this program's IWEPDADLoggingService, which declares each operation twice,
    ''' plain and Task-returning. The records it sends and receives (QUAVARIXLogElement,
    ''' QuickTestRecord, FirmwareUpdate and what they hold) are the library's
    ''' QUAVARIX.DADServiceReferences data contracts. The channel speaks the library's contract of
    ''' the same name, actions and records: Mono's WCF cannot read replies on a contract that pairs
    ''' each operation with a Task-returning one, so the Task operations run the plain ones on the
    ''' thread pool. All calls share one channel that opens on first use; once a call faults, a new
    ''' client has to be made.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class QUAVARIXLoggingServiceClient
        Inherits System.ServiceModel.ClientBase(Of Global.QUAVARIX.DADServiceReferences.IWEPDADLoggingService)
        Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService
        
        ''' <summary>
        ''' Builds the endpoint from the given binding and address alone, with no configuration
        ''' lookup, as the program's callers do.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function UploadLogData(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As Boolean Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadLogData
            Return MyBase.Channel.UploadLogData(QUAVARIXLogElement)
        End Function
        
        Public Function UploadLogDataAsync(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Threading.Tasks.Task(Of Boolean) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadLogDataAsync
            Return System.Threading.Tasks.Task.Run(Function() Me.UploadLogData(QUAVARIXLogElement))
        End Function
        
        Public Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Guid Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadLogDataGuid
            Return MyBase.Channel.UploadLogDataGuid(QUAVARIXLogElement)
        End Function
        
        Public Function UploadLogDataGuidAsync(ByVal QUAVARIXLogElement() As Global.QUAVARIX.DADServiceReferences.QUAVARIXLogElement) As System.Threading.Tasks.Task(Of System.Guid) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadLogDataGuidAsync
            Return System.Threading.Tasks.Task.Run(Function() Me.UploadLogDataGuid(QUAVARIXLogElement))
        End Function
        
        Public Function UploadQuickTest(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As Boolean Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadQuickTest
            Return MyBase.Channel.UploadQuickTest(QuickTestRecord)
        End Function
        
        Public Function UploadQuickTestAsync(ByVal QuickTestRecord As Global.QUAVARIX.DADServiceReferences.QuickTestRecord) As System.Threading.Tasks.Task(Of Boolean) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UploadQuickTestAsync
            Return System.Threading.Tasks.Task.Run(Function() Me.UploadQuickTest(QuickTestRecord))
        End Function
        
        Public Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.LoopBack
            Return MyBase.Channel.LoopBack(strDADSerial, strResponse)
        End Function
        
        Public Function LoopBackAsync(ByVal strDADSerial As String, ByVal strResponse As String) As System.Threading.Tasks.Task(Of String) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.LoopBackAsync
            Return System.Threading.Tasks.Task.Run(Function() Me.LoopBack(strDADSerial, strResponse))
        End Function
        
        Public Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.LoopBack2
            Return MyBase.Channel.LoopBack2(strDADSerial, strVINMask, SID, PID, strResponse)
        End Function
        
        Public Function LoopBack2Async(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As System.Threading.Tasks.Task(Of String) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.LoopBack2Async
            Return System.Threading.Tasks.Task.Run(Function() Me.LoopBack2(strDADSerial, strVINMask, SID, PID, strResponse))
        End Function
        
        Public Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As Global.QUAVARIX.DADServiceReferences.FirmwareUpdate Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UpdateFirmware
            Return Global.QUAVARIX.modUtility.WithoutSynchronizationContext(Function() MyBase.Channel.UpdateFirmware(strDADSerial, strFirmwareVersion, strFirmwareInternal))
        End Function
        
        Public Function UpdateFirmwareAsync(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As System.Threading.Tasks.Task(Of Global.QUAVARIX.DADServiceReferences.FirmwareUpdate) Implements Global.DADTrayApp.DADServiceReferences.IWEPDADLoggingService.UpdateFirmwareAsync
            Return System.Threading.Tasks.Task.Run(Function() Me.UpdateFirmware(strDADSerial, strFirmwareVersion, strFirmwareInternal))
        End Function
    End Class
End Namespace
