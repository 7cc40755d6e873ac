' Stand-in for the DAD, the OBD adapter on a serial port that every job of the library goes
' through. It serves one end of a serial pseudo-terminal pair (socat, see device-start.sh), reads
' the commands clsELMComm sends, one per CR, and answers each as the adapter does: its reply lines,
' each ended by CR LF, then the ">" prompt. What it answers is worked out by Adapter (commands),
' Vehicle (the vehicle file) and ObdProtocol (the frames on the vehicle's bus).
' Usage: mono Device.exe <pty the stand-in serves> <port the host opens> <vehicle file>
' At start it registers the host's port for the WMI stand-in (stubs/Management): a file in
' DAD_WMI_DIR (default /tmp/dad-standin/wmi) holding the port and its Description.
Imports System.IO.Ports
Imports System.Text

Module Program

    Public Const Description As String = "WEP Data Acquisition Device"

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: Device.exe <pty> <host port> <vehicle file>")
            Return 2
        End If
        Dim strWmiDir As String = Environment.GetEnvironmentVariable("DAD_WMI_DIR")
        If String.IsNullOrEmpty(strWmiDir) Then strWmiDir = "/tmp/dad-standin/wmi"
        Directory.CreateDirectory(strWmiDir)
        File.WriteAllLines(Path.Combine(strWmiDir, Path.GetFileName(args(1)) & ".port"), {args(1), Description})

        Dim adapter As New Adapter(args(2))
        Using port As New SerialPort(args(0), 9600, Parity.None, 8, StopBits.One)
            port.Open()
            Console.WriteLine("DAD stand-in on " & args(0) & " (host port " & args(1) & "), vehicle " & args(2))
            Dim command As New StringBuilder
            Dim buffer(255) As Byte
            Do
                Dim n As Integer = port.Read(buffer, 0, buffer.Length)
                For i As Integer = 0 To n - 1
                    Dim c As Char = Chr(buffer(i))
                    If c = vbCr Then
                        Dim reply As String = adapter.Execute(command.ToString())
                        command.Clear()
                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                        port.Write(bytes, 0, bytes.Length)
                    ElseIf c <> vbLf Then
                        command.Append(c)
                    End If
                Next
            Loop
        End Using
    End Function

End Module
