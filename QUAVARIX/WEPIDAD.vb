' Wraps a diagnostic adapter connection, held in myELMComm, behind the SGS.Testcom.IDAD interface
' and manages its session lifecycle. The constructors choose the ini file and the log folder,
' create the connection in synchronous mode and attach handlers for its debug, error, raw-data,
' status and timeout events. Open starts a fresh logging session and opens the port only if it is
' not open. Close shuts the protocol and then the port. Reset tries a protocol close and, if that
' fails, reconnects through Close and OpenComPort. All three hold lockObject for their whole body,
' record outcomes as QUAVARIXLogElement entries, and pass results through shared fields such as
' myDADBooleanResponse and myCommResult.
Imports SocketTools.SocketWrench
Imports System.IO
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports SGS.Testcom
Imports System.Reflection
Imports System.Windows.Forms
Imports QUAVARIX.DADServiceReferences
Imports System.ServiceModel

Partial Public Class WEPIDAD
    Implements SGS.Testcom.IDAD


#Region "Constants"
    ''' <summary>
    ''' Used only as the starting value of intMaxWaitTime.
    ''' </summary>
    Private Const TIME_OUT As Integer = 45000
    Public Const NegativeResponseCode As Integer = &H7F

#End Region

#Region "Member Variables"

    Public Event SelfTestProgress As SelfTestProgressEventHandler


    ''' <summary>
    ''' Open, Close and Reset all act on this connection; the constructors create it and attach most
    ''' of its handlers with AddHandler rather than Handles clauses.
    ''' </summary>
    Private WithEvents myELMComm As clsELMComm
    Private WithEvents myEMUComm As clsELMComm
    Private myJ1979Request As clsJ1979
    Private WithEvents myJ1979Response As clsJ1979
    Private WithEvents myDecoderFactory As IOBDDecoderFactory
    'used by LoopBack Commands
    Public dictJ1979Responses As New Dictionary(Of Byte(), clsJ1979)(New BAEqualityComparer())
    Public guidSessionKey As Guid
    Public AllowNonBARModes As Boolean = False
    'Self Test Variables
    Public SelfTestVoltage As Decimal
    ''' <summary>
    ''' The nine success flags pair by number with the nine name fields below, giving one flag and
    ''' one name for each protocol slot.
    ''' </summary>
    Public SelfTestSuccessProtocol1 As Boolean
    Public SelfTestSuccessProtocol2 As Boolean
    Public SelfTestSuccessProtocol3 As Boolean
    Public SelfTestSuccessProtocol4 As Boolean
    Public SelfTestSuccessProtocol5 As Boolean
    Public SelfTestSuccessProtocol6 As Boolean
    Public SelfTestSuccessProtocol7 As Boolean
    Public SelfTestSuccessProtocol8 As Boolean
    Public SelfTestSuccessProtocol9 As Boolean
    Public SelfTestNameProtocol1 As String
    Public SelfTestNameProtocol2 As String
    Public SelfTestNameProtocol3 As String
    Public SelfTestNameProtocol4 As String
    Public SelfTestNameProtocol5 As String
    Public SelfTestNameProtocol6 As String
    Public SelfTestNameProtocol7 As String
    Public SelfTestNameProtocol8 As String
    Public SelfTestNameProtocol9 As String

    ''' <summary>
    ''' The constructors point this at a DADVStart file, and each Open replaces it with a
    ''' DADVSession path in the same folder.
    ''' </summary>
    Private strVendorLogPath As String
    Private strSerialDataLogPath As String
    Private myStopwatch As New Stopwatch

#Region "Used for Logfile checking"

    Private strRawDataLogPath As String
    Private strRawEmuDataLogPath As String
#End Region
    Private strPort As String = ""
    Private m_strPort As String = ""
    Private strProtocolName As String = ""
    Private strISOKeyWords As String = ""
    Private bHeadersOn As Boolean = True
    Private strVendorLog As String = ""
    Private strSerialDataLog As String = ""
    Private strRawLog As String = ""
    Private strRawEmuLog As String = ""
    Private bVehicleConnected As Boolean = False
    ''' <summary>
    ''' Starts at TIME_OUT; nothing in this class assigns it again.
    ''' </summary>
    Private intMaxWaitTime As Integer = TIME_OUT
    Private LastError As clsELMComm.enumErrorCodes
    Private myDADStringResponse As New DADResponse(Of String)
    ''' <summary>
    ''' Reset reads this field straight after ProtocolClose and returns it on its fall-through path,
    ''' so a value stored by one Reset can be what the next Reset sees.
    ''' </summary>
    Private myDADBooleanResponse As New DADResponse(Of Boolean)
    Private myDADDecimalResponse As New DADResponse(Of Decimal)
    ''' <summary>
    ''' Reset compares this with Success after reopening the port, and returns it as the result when
    ''' OpenComPort does not succeed.
    ''' </summary>
    Private myCommResult As SGS.Testcom.CommunicationResult = Nothing
    Private bPreviousModePidSuccess As Boolean = False
    Private myOBDProtocolAttemptOrder As New List(Of String)
    Private myModePIDResponse As ModePIDResponse
    Private myECUDataArray As ECUData()
    Private myECUS As IList(Of Byte())

    ''' <summary>
    ''' Open, Close and Reset each hold this lock for their whole body. Reset calls Close while
    ''' holding it, which works because SyncLock lets the same thread enter again.
    ''' </summary>
    Private lockObject As New Object

#End Region

#Region "LoopBack Fields"
    ''' <summary>
    ''' Set to True again on every Open, after SetupLoopback has run.
    ''' </summary>
    Private bLoopbackEnabled As Boolean = True
    Private LoopbackSID As Byte
    Private LoopbackPID As Byte
    Private WithEvents QUAVARIXLoopbackService As QUAVARIXLoggingServiceClient
#End Region

#Region "Logging Fields"
    ''' <summary>
    ''' The constructors and every Open regenerate this key, along with the version strings and VIN
    ''' fields below, so log entries from different sessions carry different keys.
    ''' </summary>
    Private logSessionKey As Guid
    Private logDADSerial As String
    Private logDADFirmwareVersion As String
    Private logDADInternalFirmwareVersion As String
    Private logDLLVersion As String
    Private logBAROISVersion As String
    Private logVINMask As String
    Private logOBDVIN As String
    Private logDATARaw As Byte()
    Private QUAVARIXLogList As List(Of QUAVARIXLogElement)
    Private QUAVARIXLogService As IWEPDADLoggingService
#End Region

#Region "Temporary Fields"

#Region "Temporary Response Fields"
    Private strTempResponse As String
    Private bTempCRCChecksumError As Boolean = False
#End Region
#Region "Disable AutoQueryInfotypeSupportedandCount for the Functional Addressing"
    Private DisableAutoQueryInfotypeSupportedandCount As Boolean = False
#End Region

#End Region

    Private appData As String
    Private bTacomaProblem As Boolean = False
    Private bForceProtocolClose As Boolean = False
    Private strSerialLogData As String


#Region "Constructors"


    Public Sub New()
        ' This constructor always uses quavarix.ini from the startup folder and logs under
        ' LocalApplicationData.
        modUtility.strDefaultIni = Application.StartupPath & "\quavarix.ini"

        appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\QUAVARIX"

        ' The folder must exist before the log paths below are used; CreateDirectory does nothing
        ' when the folder is already present.
        Directory.CreateDirectory(appData)

        ' The timestamp has one-second resolution, so two instances created within the same second
        ' get the same start log name.
        strVendorLogPath = appData & "\DADVStart." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"
        'this is the same as debugview file
        myELMComm = New clsELMComm
        ' Reset reads myDADBooleanResponse and myCommResult immediately after ProtocolClose
        ' returns, with no wait in between.
        myELMComm.Asynchronous = False                                    'Asynchronous mode is tested by UnitTest
        myELMComm.SocketThreadingModel = ThreadingModel.Any_Thread        'Asynchronous mode is tested by UnitTest

        Me.QUAVARIXLogList = New List(Of QUAVARIXLogElement)
        Me.logSessionKey = Guid.NewGuid()
        Me.logDLLVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        ' Records the name and version of the assembly that called this constructor, which is
        ' normally the host application.
        Me.logBAROISVersion = Assembly.GetCallingAssembly().GetName().Name + " " + Assembly.GetCallingAssembly().GetName().Version.ToString()
        Me.logVINMask = ""
        Me.logOBDVIN = ""

        ' These five handlers stay attached for the object's life, while DeviceResponse handlers
        ' are attached only around each protocol close.
        AddHandler myELMComm.DeviceDebug, New clsELMComm.DeviceDebugEventHandler(AddressOf WriteToDebug)
        AddHandler myELMComm.DeviceError, New clsELMComm.DeviceErrorEventHandler(AddressOf HandleErrors)
        AddHandler myELMComm.DeviceDebugComm, New clsELMComm.DeviceDebugCommEventHandler(AddressOf WriteToRawLog)
        AddHandler myELMComm.DeviceConnStatus, New clsELMComm.DeviceConnStatusEventHandler(AddressOf UpdateConnStatus)
        AddHandler myELMComm.DeviceTimeOut, New clsELMComm.DeviceTimeOutEventHandler(AddressOf ReportTimeout)

    End Sub

    ''' <summary>
    ''' Behaves like the parameterless constructor, except that the caller supplies the ini file and
    ''' the log folder.
    ''' </summary>
    Public Sub New(ByVal strIniFilename As String, _
        ByVal strLogPath As String)
        modUtility.strDefaultIni = strIniFilename

        ' A Nothing file name also matches this test, because VB's = treats Nothing as an empty
        ' string.
        If strIniFilename = "" Then
            modUtility.strDefaultIni = Application.StartupPath & "\quavarix.ini"
        End If

        appData = strLogPath
        ' An empty or Nothing log path falls back to LocalApplicationData\QUAVARIX, the same
        ' folder the parameterless constructor uses.
        If strLogPath = "" Then
            appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\QUAVARIX"
        End If

        Directory.CreateDirectory(appData)

        strVendorLogPath = appData & "\DADVStart." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"
        'this is the same as debugview file
        myELMComm = New clsELMComm
        myELMComm.Asynchronous = False                                    'Asynchronous mode is tested by UnitTest
        myELMComm.SocketThreadingModel = ThreadingModel.Any_Thread        'Asynchronous mode is tested by UnitTest

        Me.QUAVARIXLogList = New List(Of QUAVARIXLogElement)
        Me.logSessionKey = Guid.NewGuid()
        Me.logDLLVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Me.logBAROISVersion = Assembly.GetCallingAssembly().GetName().Name + " " + Assembly.GetCallingAssembly().GetName().Version.ToString()
        Me.logVINMask = ""
        Me.logOBDVIN = ""

        AddHandler myELMComm.DeviceDebug, New clsELMComm.DeviceDebugEventHandler(AddressOf WriteToDebug)
        AddHandler myELMComm.DeviceError, New clsELMComm.DeviceErrorEventHandler(AddressOf HandleErrors)
        AddHandler myELMComm.DeviceDebugComm, New clsELMComm.DeviceDebugCommEventHandler(AddressOf WriteToRawLog)
        AddHandler myELMComm.DeviceConnStatus, New clsELMComm.DeviceConnStatusEventHandler(AddressOf UpdateConnStatus)
        AddHandler myELMComm.DeviceTimeOut, New clsELMComm.DeviceTimeOutEventHandler(AddressOf ReportTimeout)
    End Sub
#End Region

    ''' <summary>
    ''' re-set strings for VendorLog, SerialDataLog, RawLog, and Loopback variables
    ''' </summary>
    Public Function Open() As SGS.Testcom.CommunicationResult Implements SGS.Testcom.IDAD.Open
        ' Every Open starts a new logging session: fresh log paths, a new session key and an
        ' empty log list, so entries gathered before this call are no longer held by
        ' QUAVARIXLogList.
        SyncLock lockObject
            strVendorLog = ""
            strSerialDataLog = ""
            strRawLog = ""
            strVendorLogPath = appData & "\DADVSession." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"
            strSerialDataLogPath = appData & "\DADSSession." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"
            strRawDataLogPath = appData & "\DADRSession." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"
            strRawEmuDataLogPath = appData & "\DADRESession." & System.DateTime.Now.ToString("MMddyyHHmmss") & ".txt"

            Me.QUAVARIXLogList = New List(Of QUAVARIXLogElement)
            Me.logSessionKey = Guid.NewGuid()
            Me.logDLLVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            ' GetCallingAssembly here gives the caller of Open, which may be a different assembly
            ' from the one that called the constructor.
            Me.logBAROISVersion = Assembly.GetCallingAssembly().GetName().Name + " " + Assembly.GetCallingAssembly().GetName().Version.ToString()
            Me.logVINMask = ""
            Me.logOBDVIN = ""

            ' Loopback is set up before any port is opened, so this step also runs when the port
            ' is already open.
            Me.SetupLoopback()
            bLoopbackEnabled = True

            ' Calling Start on a stopwatch that is already running neither resets nor stops it, so
            ' elapsed time keeps adding up from the first Open.
            Me.myStopwatch.Start()
            WriteToDebug("Open:")

            ' Only port_not_open leads to OpenComPort. Any other mode counts as already open and
            ' is reported as Success without contacting the device.
            If Me.myELMComm.CurrentMode = clsELMComm.enumModes.port_not_open Then
                Dim myComStatus As SGS.Testcom.CommunicationResult = Me.OpenComPort()
                WriteToDebug("Open: CommunicationResult = " & myComStatus.ToString())

                ' Inside the initializer, .LastError means the element's own LastError, which was
                ' just set from GetLastError. LastErrorDescription is therefore that code's enum
                ' name, and Enum.GetName returns Nothing for an undefined value.
                Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Open", .DADResponse = New DADResponseOfstring() With {.CommResultSet = myComStatus}, .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

                Return myComStatus
            Else
                WriteToDebug("Open: CommunicationResult = " & SGS.Testcom.CommunicationResult.Success.ToString())

                Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Open", .DADResponse = New DADResponseOfstring() With {.CommResultSet = SGS.Testcom.CommunicationResult.Success}, .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

                Return SGS.Testcom.CommunicationResult.Success
            End If
        End SyncLock
    End Function

    Public Sub Close() Implements SGS.Testcom.IDAD.Close
        SyncLock lockObject
            WriteToDebug("Close:")
            Try
                ' The handler is attached only while ProtocolClose runs, so responses during it
                ' reach ProtocolCloseResponse. The Finally block detaches it even if ProtocolClose
                ' throws. RemoveHandler with a new delegate still works because delegates match on
                ' target and method.
                AddHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ProtocolCloseResponse)
                If Me.myELMComm.ProtocolClose() = False Then
                    WriteToDebug("Close Protocol Failed!")
                    Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Close", .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
                End If
            Finally
                RemoveHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ProtocolCloseResponse)
            End Try

            ' The port is closed whether or not the protocol close succeeded. Each failure adds
            ' its own log entry, so a Close that fails at both steps adds two entries and a Close
            ' that succeeds adds none.
            If Me.myELMComm.CloseComPort() = False Then
                WriteToDebug("Close Port Failed!")
                Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Close", .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})
            End If
        End SyncLock
    End Sub

    'Typically the DAD would be closed and disconnected from the vehicle, then the DAD connect to a different vehicle, to Reset 
    'should be attempted if the end of line tests pass
    Public Function Reset() As SGS.Testcom.IDADResponse(Of Boolean) Implements SGS.Testcom.IDAD.Reset
        SyncLock lockObject
            WriteToDebug("Reset:")
            Try
                ' The first attempt closes the protocol on the current connection with
                ' ResetResponse listening.
                AddHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ResetResponse)
                If Me.myELMComm.ProtocolClose() = False Then
                    WriteToDebug("Close Protocol Failed!")
                    ' The field is assigned here only when ProtocolClose fails. Otherwise the
                    ' check below reads whatever was last stored in myDADBooleanResponse.
                    myDADBooleanResponse = New DADResponse(Of Boolean) With {.CommResultSet = SGS.Testcom.CommunicationResult.DADError, .DataSet = False}
                End If
            Finally
                RemoveHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ResetResponse)
            End Try

            ' When Data is False, Reset falls back to a full reconnect. Example: ProtocolClose
            ' returns False, so the field becomes DADError/False; then Close runs, OpenComPort
            ' returns Success, the second ProtocolClose returns True, and with myCommResult at
            ' Success the result is Success/True.
            If myDADBooleanResponse.Data = False Then
                WriteToDebug("Protocol Close Failed. Calling Close...")
                ' Close runs while this thread already holds lockObject. Any failures inside it
                ' add Close entries to the log before Reset's own entry.
                Me.Close()

                WriteToDebug("Calling OpenComPort()...")
                If Me.OpenComPort() = SGS.Testcom.CommunicationResult.Success Then
                    Try
                        AddHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ResetResponse)
                        If Me.myELMComm.ProtocolClose() = False Then
                            WriteToDebug("Close Protocol Failed!")
                            WriteToDebug("Reset: CommunicationResult = " & SGS.Testcom.CommunicationResult.DADError.ToString())

                            Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Reset", .DADResponse = New DADResponseOfstring() With {.CommResultSet = SGS.Testcom.CommunicationResult.DADError, .DataSet = CStr(False)}, .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

                            ' Returns a new object; myDADBooleanResponse keeps the value it held
                            ' before.
                            Return New DADResponse(Of Boolean) With {.CommResultSet = SGS.Testcom.CommunicationResult.DADError, .DataSet = False}
                        End If
                    Finally
                        RemoveHandler myELMComm.DeviceResponse, New clsELMComm.DeviceResponseEventHandler(AddressOf ResetResponse)
                    End Try

                    ' If myCommResult is not Pass, execution falls through to the final log
                    ' and returns the stored myDADBooleanResponse.
                    If (Me.myCommResult = SGS.Testcom.CommunicationResult.Success) Then
                        WriteToDebug("Reset: CommunicationResult = " & SGS.Testcom.CommunicationResult.Success.ToString())
                        ' This success return adds no Reset entry to QUAVARIXLogList.
                        Return New DADResponse(Of Boolean) With {.CommResultSet = SGS.Testcom.CommunicationResult.Success, .DataSet = True}
                    End If
                Else
                    WriteToDebug("Reset: CommunicationResult = " & Me.myCommResult.ToString())

                    ' The returned Data is always False here, and CommResult is whatever
                    ' myCommResult holds at this point.
                    Return New DADResponse(Of Boolean) With {.CommResultSet = Me.myCommResult, .DataSet = False}
                End If
            End If
            ' Reached when the first check found Data True, or after a reconnect in which
            ' myCommResult was not Success. The logged and returned values both come from the
            ' stored myDADBooleanResponse.
            WriteToDebug("Reset: CommunicationResult = " & myDADBooleanResponse.CommResult.ToString())

            Me.QUAVARIXLogList.Add(New QUAVARIXLogElement() With {.TestTime = Now, .Method = "Reset", .DADResponse = New DADResponseOfstring() With {.CommResultSet = myDADBooleanResponse.CommResult, .DataSet = CStr(myDADBooleanResponse.Data)}, .LastError = GetLastError, .LastErrorDescription = System.Enum.GetName(GetType(clsELMComm.enumErrorCodes), .LastError)})

            Return myDADBooleanResponse
        End SyncLock
    End Function

End Class
