' Stand-in for the DAD's command interpreter (see Program.vb): the AT, ST and BD commands that
' clsELMComm sends and the OBD requests (hex bytes) it passes on to the vehicle, and the firmware
' download (BDDL) that the tray's firmware wizard sends its Intel HEX records in.
Imports System.Globalization

Public Class Adapter

    ' The board banner VersionIDResponse looks for, followed by the firmware version.
    Private Const Banner As String = "SYDERIO OBDII DAD "

    Private ReadOnly strVehicleFile As String
    Private myVehicle As Vehicle
    ' 0 asks for a search of all protocols; 1 to 9 fix one (numbers as in ATSP).
    Private intProtocol As Integer = 0
    ' The protocol of the session with the vehicle; Nothing until an ECU has answered.
    Private mySession As ObdProtocol
    Private bEcho As Boolean = False
    Private bTimeStamps As Boolean = False
    Private myClock As Stopwatch = Stopwatch.StartNew()
    ' The self-test module wired to the vehicle side; while it plays a vehicle, that is the bus.
    Public ReadOnly Tester As New SelfTester
    ' The records of a download under way (BDDL); Nothing when none is.
    Private myDownload As List(Of String)

    Public Sub New(ByVal vehicleFile As String)
        strVehicleFile = vehicleFile
    End Sub

    ''' <summary>
    ''' Answers one command line. Spaces are ignored and letters may be in either case, as the
    ''' adapter takes them.
    ''' </summary>
    Public Function Execute(ByVal strLine As String) As String
        myVehicle = Vehicle.Load(strVehicleFile, myVehicle)
        Dim cmd As String = strLine.Replace(" ", "").ToUpperInvariant()
        If myDownload IsNot Nothing Then
            If cmd.StartsWith(":") Then Return DownloadRecord(cmd) & vbCrLf
            ' Any other line abandons the download; the firmware stays as it was.
            myDownload = Nothing
        End If
        Dim lines As New List(Of String)
        Select Case True
            Case cmd = "ATZ", cmd = "ATWS"
                mySession = Nothing
                lines.Add(Banner & myVehicle.Firmware)
            Case cmd = "ATI", cmd = "BDTV", cmd = "STI"
                lines.Add(Banner & myVehicle.Firmware)
            Case cmd = "BDSNR", cmd = "STSN"
                lines.Add(myVehicle.Serial)
            Case cmd = "ATRV", cmd = "BDRV"
                lines.Add(myVehicle.Voltage.ToString("0.0", CultureInfo.InvariantCulture) & "V")
            Case cmd = "ATE0", cmd = "ATE1"
                bEcho = (cmd = "ATE1")
                lines.Add("OK")
            Case cmd = "ATH1"
                lines.Add("OK")
            Case cmd Like "ATSP[0-9]", cmd Like "ATSPA[0-9]", cmd Like "BDSP[0-9]"
                intProtocol = CInt(cmd.Substring(cmd.Length - 1))
                mySession = Nothing
                lines.Add("OK")
            Case cmd = "ATDPN"
                lines.Add(If(intProtocol = 0, "A", "") & CurrentProtocolNumber())
            Case cmd = "BDDPN"
                lines.Add(CurrentProtocolNumber())
            Case cmd = "ATKW", cmd = "BDKW"
                Dim strKeyWords As String = If(mySession Is Nothing, Nothing, mySession.KeyWords)
                lines.Add(If(strKeyWords, "?"))
            Case cmd = "ATPC"
                mySession = Nothing
                lines.Add("OK")
            Case cmd = "BDPC"
                mySession = Nothing
                lines.Add("Close Protocol")
            Case cmd = "BDTSC"
                myClock.Restart()
                lines.Add("OK")
            Case cmd = "BDTSQ0", cmd = "BDTSQ1"
                bTimeStamps = (cmd = "BDTSQ1")
                lines.Add("OK")
            Case cmd = "BDDL"
                ' Download mode answers each line with one line, "*" when ready for the next.
                myDownload = New List(Of String)
                Return "*" & vbCrLf
            Case cmd.Length >= 2 AndAlso cmd.Length Mod 2 = 0 AndAlso IsHex(cmd)
                lines.AddRange(VehicleRequest(cmd))
            Case Else
                lines.Add("?")
        End Select
        Dim reply As String = If(bEcho, strLine & vbCrLf, "")
        For Each strLine2 As String In lines
            reply &= strLine2 & vbCrLf
        Next
        Return reply & ">"
    End Function

    Private Function CurrentProtocolNumber() As String
        If mySession IsNot Nothing Then Return mySession.Number.ToString()
        Return intProtocol.ToString()
    End Function

    Private Shared Function IsHex(ByVal s As String) As Boolean
        For Each c As Char In s
            If Not Uri.IsHexDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sends a request on the vehicle's bus and gives the frames the ECUs answer with. The first
    ''' request after a protocol is set opens the session: with protocol 0 the adapter searches
    ''' (and says so), and a bus the vehicle does not use, or no ECU answering, gives UNABLE TO
    ''' CONNECT. Within a session a request no ECU answers gives NO DATA.
    ''' </summary>
    Private Function VehicleRequest(ByVal cmd As String) As List(Of String)
        Dim request(cmd.Length \ 2 - 1) As Byte
        For i As Integer = 0 To request.Length - 1
            request(i) = Convert.ToByte(cmd.Substring(2 * i, 2), 16)
        Next
        Dim lines As New List(Of String)
        If bTimeStamps Then lines.Add(TimeStamp())
        Dim intBus As Integer = myVehicle.Protocol
        Dim ecus As List(Of Ecu) = myVehicle.Ecus
        ' On the protocol the self-test module fails (selftest-fail) its ECU's answers break off
        ' after their first byte, the response service ID.
        Dim bBroken As Boolean = False
        If Tester.Protocol <> 0 Then
            intBus = Tester.Protocol
            ecus = Tester.Ecus()
            bBroken = (Tester.Protocol = myVehicle.SelfTestFail)
        End If
        Dim protocol As ObdProtocol = mySession
        If protocol Is Nothing Then
            If intProtocol = 0 Then lines.Add("SEARCHING...")
            If intProtocol = 0 Or intProtocol = intBus Then protocol = ObdProtocol.ByNumber(intBus)
        End If
        Dim bAnswered As Boolean = False
        If protocol IsNot Nothing Then
            For Each myEcu As Ecu In ecus
                Dim messages As List(Of Byte()) = myEcu.Answer(request, protocol.IsCan)
                If messages Is Nothing Then Continue For
                bAnswered = True
                For Each message As Byte() In messages
                    For Each strFrame As String In protocol.Frames(myEcu.Address, If(bBroken, message.Take(1).ToArray(), message))
                        If bTimeStamps Then lines.Add(TimeStamp())
                        lines.Add(strFrame)
                    Next
                Next
            Next
        End If
        If bAnswered Then
            mySession = protocol
        Else
            lines.Add(If(mySession Is Nothing, "UNABLE TO CONNECT", "NO DATA"))
        End If
        Return lines
    End Function

    ''' <summary>
    ''' One Intel HEX record of a download: ":", the data length, the address (2 bytes), the type,
    ''' the data, and a checksum that makes all the bytes sum to 0 modulo 256. A record whose
    ''' checksum is wrong is asked for again ("<"), one that is no record is refused ("?"). The end
    ''' record (type 01) completes the download and gives the prompt back (">"): the firmware is
    ''' then the image downloaded, whose version is that of the firmware file holding the same
    ''' records (see FirmwareVersion), until the vehicle file changes.
    ''' </summary>
    Private Function DownloadRecord(ByVal cmd As String) As String
        Dim hex As String = cmd.Substring(1)
        If hex.Length < 10 OrElse hex.Length Mod 2 = 1 OrElse Not IsHex(hex) Then Return "?"
        Dim bytes As Byte() = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray()
        If bytes(0) <> bytes.Length - 5 Then Return "?"
        If bytes.Sum(Function(b) CInt(b)) Mod 256 <> 0 Then Return "<"
        myDownload.Add(cmd)
        If bytes(3) <> 1 Then Return "*"
        Dim strVersion As String = FirmwareVersion(myDownload)
        Console.WriteLine("download of " & myDownload.Count & " records complete, version " & If(strVersion, "not known"))
        If strVersion IsNot Nothing Then myVehicle.Firmware = strVersion
        myDownload = Nothing
        Return ">"
    End Function

    ''' <summary>
    ''' The version of a firmware image: its records are those of a firmware file in the folder
    ''' DAD_FIRMWARE_DIR (lines starting with "#" left out), whose name ends in "-" and the version,
    ''' as the service stand-in names the file it serves (DAD-1.06.17.hex). Nothing when none is.
    ''' </summary>
    Private Shared Function FirmwareVersion(ByVal records As List(Of String)) As String
        Dim strDir As String = Environment.GetEnvironmentVariable("DAD_FIRMWARE_DIR")
        If String.IsNullOrEmpty(strDir) OrElse Not Directory.Exists(strDir) Then Return Nothing
        For Each strFile As String In Directory.GetFiles(strDir, "*-*.hex")
            Dim fileRecords As IEnumerable(Of String) = File.ReadAllLines(strFile).Select(Function(l) l.Trim().ToUpperInvariant()).
                Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            If fileRecords.SequenceEqual(records) Then
                Dim strName As String = Path.GetFileNameWithoutExtension(strFile)
                Return strName.Substring(strName.LastIndexOf("-"c) + 1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The adapter's time stamp: counts of 0.2 microseconds since BDTSC, as 8 hex digits.
    ''' </summary>
    Private Function TimeStamp() As String
        Dim counts As Long = myClock.Elapsed.Ticks \ 2
        Return "TS:" & (counts And &HFFFFFFFFL).ToString("X8")
    End Function

End Class
