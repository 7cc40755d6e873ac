' Defines two serializable record types that carry test results across a service boundary: one for
' a self-test with nine numbered protocol slots, and one for a quick vehicle test with readiness
' entries and fault codes. Neither type has logic beyond initialising its list, so the code that
' fills them decides every value. Both records carry a Guid session key.
Imports System.ServiceModel
Imports System.Runtime.Serialization

''' <summary>
''' With DataContract, only members marked DataMember are serialized; every property here is marked,
''' so any new member needs the attribute too or it will silently stay off the wire.
''' </summary>
<DataContract()>
Public Class SelfTestServiceRecord
    <DataMember()>
    Public Property CommResult As SGS.Testcom.CommunicationResult
    <DataMember()>
    Public Property Data As SGS.Testcom.SelfTestResult
    <DataMember()>
    Public Property strSerialNumber As String
    <DataMember()>
    Public Property strFirmwareVersion As String
    <DataMember()>
    Public Property SelfTestVoltage As Decimal
    <DataMember()>
    Public Property SelfTestSuccessProtocol1 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol2 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol3 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol4 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol5 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol6 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol7 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol8 As Boolean
    <DataMember()>
    Public Property SelfTestSuccessProtocol9 As Boolean
    <DataMember()>
    Public Property SelfTestNameProtocol1 As String
    <DataMember()>
    Public Property SelfTestNameProtocol2 As String
    <DataMember()>
    Public Property SelfTestNameProtocol3 As String
    <DataMember()>
    Public Property SelfTestNameProtocol4 As String
    <DataMember()>
    Public Property SelfTestNameProtocol5 As String
    <DataMember()>
    Public Property SelfTestNameProtocol6 As String
    <DataMember()>
    Public Property SelfTestNameProtocol7 As String
    <DataMember()>
    Public Property SelfTestNameProtocol8 As String
    <DataMember()>
    Public Property SelfTestNameProtocol9 As String
    <DataMember()>
    Public Property CommLog_SessionKey As Guid
End Class
Public Class QuickTestServiceRecord
#Region "--- Serialization ---"
    ''' <summary>
    ''' Unlike the self-test record, most results here are plain strings, so their meaning depends
    ''' entirely on the text the producer writes.
    ''' </summary>
    <DataMember()>
    Public Property ConnectQUAVARIX As Boolean
    <DataMember()>
    Public Property ConnectVehicle As Boolean
    <DataMember()>
    Public Property Protocol As String
    ''' <summary>
    ''' Voltage is a Double here but a Decimal in SelfTestServiceRecord, so copying between the two
    ''' needs a conversion.
    ''' </summary>
    <DataMember()>
    Public Property Voltage As Double
    <DataMember()>
    Public Property SerialNumber As String
    <DataMember()>
    Public Property FirmwareVersion As String
    <DataMember()>
    Public Property RPM As Long
    <DataMember()>
    Public Property MILStatus As String
    <DataMember()>
    Public Property FaultCodeResult As String
    <DataMember()>
    Public Property ReadinessResult As String
    <DataMember()>
    Public Property OBDResult As String
    <DataMember()>
    Public Property OverallResult As String
    <DataMember()>
    Public Property MisfireMonitoringReady As String
    <DataMember()>
    Public Property FuelSystemMonitoringReady As String
    <DataMember()>
    Public Property ComprehensiveComponentMonitoringReady As String
    <DataMember()>
    Public Property CatalystMonitoringReady As String
    <DataMember()>
    Public Property HeatedCatalystMonitoringReady As String
    <DataMember()>
    Public Property EvaporativeSystemMonitoringReady As String
    <DataMember()>
    Public Property SecondayAirSystemMonitoringReady As String
    <DataMember()>
    Public Property OxygenSensorMonitoringReady As String
    <DataMember()>
    Public Property OxygenSensorHeaterMonitoringReady As String
    <DataMember()>
    Public Property EGRandorVVTSystemMonitoringReady As String
    <DataMember()>
    Public Property DieselNMHCCatalystMonitoringReady As String
    <DataMember()>
    Public Property DieselNOxAftertreatmentMonitoringReady As String
    <DataMember()>
    Public Property DieselBoostPressureSystemMonitoringReady As String
    <DataMember()>
    Public Property DieselExhaustGasSensorMonitoringReady As String
    <DataMember()>
    Public Property DieselPMFilterMonitoringReady As String
    <DataMember()>
    Public Property DieselEGRandorVVTSystemMonitoringReady As String
    <DataMember()>
    Public Property DTC As String
    <DataMember()>
    Public Property OBDVIN As String
    <DataMember()>
    Public Property CAL_ID As String
    <DataMember()>
    Public Property CVN As String
    ''' <summary>
    ''' This member is a public field rather than a property, yet it is still marked as a data
    ''' member.
    ''' </summary>
    <DataMember()>
    Public listDTC As List(Of String)
    <DataMember()>
    Public Property CommLog_SessionKey As Guid
    ''' <summary>
    ''' An Integer that is never assigned reads as 0.
    ''' </summary>
    <DataMember()>
    Public Property InitializeResult As Integer

#End Region
    ''' <summary>
    ''' Creating the empty list up front lets code that builds a record call listDTC.Add without
    ''' first checking for Nothing.
    ''' </summary>
    Public Sub New()

        Me.listDTC = New List(Of String)
    End Sub
    
End Class
