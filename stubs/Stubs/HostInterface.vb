' Stand-in for the host program's interface assembly (namespace SGS.Testcom), which is not to be had here.
' It holds only the members that the library implements and the tray program calls.
Namespace SGS.Testcom

    Public Enum CommunicationResult
        Success = 0
        DADError = 1
        DADNotConnected = 2
        DADTimeOut = 3
        Generic_Port_Error = 4
        InvalidDataFromVehicle = 5
        NoSupportedModes = 6
        PortInUse = 7
        VehicleError = 8
        VehicleNotConnected = 9
        VehicleTimeout = 10
    End Enum

    Public Enum SelfTestResult
        Pass = 0
        Fail = 1
    End Enum

    Public Interface IDADResponse(Of T)
        ReadOnly Property CommResult As CommunicationResult
        ReadOnly Property Data As T
    End Interface

    Public Interface IECUData
        ReadOnly Property Address As Byte()
        ReadOnly Property Data As Byte()
        ReadOnly Property Mode As Byte
        ReadOnly Property PID As Byte
    End Interface

    Public Interface IModePIDResponse
        ReadOnly Property Data As IECUData()
        ReadOnly Property CommResult As CommunicationResult
    End Interface

    Public Interface IDAD
        Function Open() As CommunicationResult
        Sub Close()
        Function Reset() As IDADResponse(Of Boolean)
        Function Initialize(obdProtocolAttemptOrder As IList(Of String), vinMask As String) As CommunicationResult
        Function GetFirmwareVersion() As IDADResponse(Of String)
        Function GetSerialNumber() As IDADResponse(Of String)
        Function SelfTest() As IDADResponse(Of SelfTestResult)
        Function GetVoltage() As IDADResponse(Of Decimal)
        Sub ClearLogs()
        Function GetModePID(mode As Byte, pid As Byte) As IModePIDResponse
        Function GetModePID(mode As Byte, pid As Byte, ecus As IList(Of Byte())) As IModePIDResponse
        Function GetMultiplePIDs(mode As Byte, pids As IList(Of Byte)) As IModePIDResponse
        Function GetMultiplePIDs(mode As Byte, pids As IList(Of Byte), ecus As IList(Of Byte())) As IModePIDResponse
        WriteOnly Property MaxWaitTime As Integer
        ReadOnly Property OBDProtocol As String
        Property Port As String
        ReadOnly Property SerialDataLog As String
        ReadOnly Property VendorLog As String
        Function VehicleConnect(Protocol As Integer, Optional SkipSecondInit As Boolean = False) As CommunicationResult
    End Interface

End Namespace
