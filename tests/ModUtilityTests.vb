' modUtility's INI functions on a temporary file, through libkernel32ini.so (mapped from "kernel32"
' by QUAVARIX.dll.config beside QUAVARIX.dll).
Public Class ModUtilityTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh GUID name per test class instance keeps each test on its own file, which need not
    ''' exist until a test writes it.
    ''' </summary>
    Private ReadOnly strIni As String = Path.Combine(Path.GetTempPath(), "quavarix-test-" & Guid.NewGuid().ToString("N") & ".ini")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does nothing when the file is missing, so a test that never created it still
        ' disposes cleanly.
        File.Delete(strIni)
    End Sub

    <Fact>
    Public Sub MissingKeyReturnsDefaultAndWritesIt()
        ' The file does not exist yet, so the default is returned and written under its section.
        Assert.Equal("COM3", modUtility.GetString("InterfaceModule", "Port", "COM3", strIni))
        Assert.Contains("Port=COM3", File.ReadAllLines(strIni))
    End Sub

    <Fact>
    Public Sub ExistingValueIsKept()
        File.WriteAllText(strIni, "[InterfaceModule]" & vbLf & "Port=/dev/ttyUSB7" & vbLf)
        Assert.Equal("/dev/ttyUSB7", modUtility.GetString("InterfaceModule", "Port", "COM3", strIni))
        Assert.DoesNotContain("Port=COM3", File.ReadAllLines(strIni))
    End Sub

    <Fact>
    Public Sub GetDoubleOfNonNumberIsZero()
        File.WriteAllText(strIni, "[Timing]" & vbLf & "Timeout=slow" & vbLf & "Delay=12.5" & vbLf)
        ' A value that is not a number gives 0, not the default "5".
        Assert.Equal(0.0, modUtility.GetDouble("Timing", "Timeout", "5", strIni))
        Assert.Equal(12.5, modUtility.GetDouble("Timing", "Delay", "5", strIni))
    End Sub
End Class
