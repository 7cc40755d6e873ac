' Stand-in for the DAD, the OBD adapter on a serial port that every job of the library goes
' through. It serves one end of a serial pseudo-terminal pair (socat, see device-start.sh), reads
' the commands clsELMComm sends, one per CR, and answers each as the adapter does: its reply lines,
' each ended by CR LF, then the ">" prompt. What it answers is worked out by Adapter (commands),
' Vehicle (the vehicle file) and ObdProtocol (the frames on the vehicle's bus).
' Usage: mono Device.exe <pty the stand-in serves> <port the host opens> <vehicle file>
'        [<self-tester pty> <self-tester port the host opens>]
' With the last two it also serves the self-test module (SelfTester) on a second pty pair.
' At start it registers the host's ports for the WMI stand-in (stubs/Management): a file per
' port in DAD_WMI_DIR (default /tmp/dad-standin/wmi) holding the port and its Description.
Imports System.IO.Ports
Imports System.Text

Module Program

    Public Const Description As String = "WEP Data Acquisition Device"
    Private ReadOnly lockCommands As New Object

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 And args.Length <> 5 Then
            Console.Error.WriteLine("usage: Device.exe <pty> <host port> <vehicle file> [<self-tester pty> <self-tester host port>]")
            Return 2
        End If
        Dim adapter As New Adapter(args(2))
        If args.Length = 5 Then
            Dim tester As New Threading.Thread(Sub() Serve(args(3), args(4), SelfTester.Description, AddressOf adapter.Tester.Execute))
            tester.IsBackground = True
            tester.Start()
        End If
        Serve(args(0), args(1), Description, AddressOf adapter.Execute)
        Return 0
    End Function

    ''' <summary>
    ''' Registers the host's port and answers the commands on the pty, one at a time for both
    ''' ports, since the self-tester's protocol decides what the DAD's vehicle answers.
    ''' </summary>
    Private Sub Serve(ByVal strPty As String, ByVal strHostPort As String, ByVal strDescription As String, ByVal execute As Func(Of String, String))
        Dim strWmiDir As String = Environment.GetEnvironmentVariable("DAD_WMI_DIR")
        If String.IsNullOrEmpty(strWmiDir) Then strWmiDir = "/tmp/dad-standin/wmi"
        Directory.CreateDirectory(strWmiDir)
        File.WriteAllLines(Path.Combine(strWmiDir, Path.GetFileName(strHostPort) & ".port"), {strHostPort, strDescription})

        Using port As New SerialPort(strPty, 9600, Parity.None, 8, StopBits.One)
            port.Open()
            Console.WriteLine(strDescription & " stand-in on " & strPty & " (host port " & strHostPort & ")")
            Dim command As New StringBuilder
            Dim buffer(255) As Byte
            Do
                Dim n As Integer = port.Read(buffer, 0, buffer.Length)
                For i As Integer = 0 To n - 1
                    Dim c As Char = Chr(buffer(i))
                    If c = vbCr Then
                        Dim reply As String
                        SyncLock lockCommands
                            reply = execute(command.ToString())
                        End SyncLock
                        command.Clear()
                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                        port.Write(bytes, 0, bytes.Length)
                    ElseIf c <> vbLf Then
                        command.Append(c)
                    End If
                Next
            Loop
        End Using
    End Sub

End Module
