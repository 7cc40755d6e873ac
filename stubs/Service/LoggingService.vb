' Stand-in for the logging and firmware service (contract IWEPDADLoggingService, the library's own
' interface in QUAVARIX/DADServiceReferences). It keeps what it receives in a folder of
' XML files, one per call, named by a key: UploadLogDataGuid's file is named by the session key it
' returns. UpdateFirmware serves the firmware file given at start; its version is the part of the
' file name after the last "-" (DAD-1.06.0.hex gives 1.06.0).
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports QUAVARIX.DADServiceReferences

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class LoggingService
    Implements IWEPDADLoggingService

    Private ReadOnly strStore As String
    Private ReadOnly strFirmwareFile As String

    Public Sub New(ByVal storeFolder As String, ByVal firmwareFile As String)
        strStore = storeFolder
        strFirmwareFile = firmwareFile
        Directory.CreateDirectory(strStore)
    End Sub

    Private Sub Store(ByVal key As Guid, ByVal value As Object)
        Using fs As FileStream = File.Create(Path.Combine(strStore, key.ToString() & ".xml"))
            Call New DataContractSerializer(value.GetType()).WriteObject(fs, value)
        End Using
        Console.WriteLine("stored " & value.GetType().Name & " as " & key.ToString())
    End Sub

    Public Function UploadLogData(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As Boolean Implements IWEPDADLoggingService.UploadLogData
        Store(Guid.NewGuid(), QUAVARIXLogElement)
        Return True
    End Function

    Public Function UploadLogDataGuid(ByVal QUAVARIXLogElement() As QUAVARIXLogElement) As Guid Implements IWEPDADLoggingService.UploadLogDataGuid
        Dim key As Guid = Guid.NewGuid()
        Store(key, QUAVARIXLogElement)
        Return key
    End Function

    Public Function UploadQuickTest(ByVal QuickTestRecord As QuickTestRecord) As Boolean Implements IWEPDADLoggingService.UploadQuickTest
        Store(Guid.NewGuid(), QuickTestRecord)
        Return True
    End Function

    Public Function LoopBack(ByVal strDADSerial As String, ByVal strResponse As String) As String Implements IWEPDADLoggingService.LoopBack
        Return strResponse
    End Function

    Public Function LoopBack2(ByVal strDADSerial As String, ByVal strVINMask As String, ByVal SID As Byte, ByVal PID As Byte, ByVal strResponse As String) As String Implements IWEPDADLoggingService.LoopBack2
        Return strResponse
    End Function

    ''' <summary>
    ''' The callers split the text on CR LF, so the file's lines are joined with CR LF whatever its
    ''' own line ends are; its "#" comment lines are left out.
    ''' </summary>
    Public Function UpdateFirmware(ByVal strDADSerial As String, ByVal strFirmwareVersion As String, ByVal strFirmwareInternal As String) As FirmwareUpdate Implements IWEPDADLoggingService.UpdateFirmware
        Dim strName As String = Path.GetFileNameWithoutExtension(strFirmwareFile)
        Return New FirmwareUpdate With {
            .FirmwareVersion = strName.Substring(strName.LastIndexOf("-"c) + 1),
            .Firmware = String.Join(vbCrLf, File.ReadAllLines(strFirmwareFile).Where(Function(l) Not l.StartsWith("#")))}
    End Function

End Class
