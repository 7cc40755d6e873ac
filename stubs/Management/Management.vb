' Stand-in for WMI (the framework's System.Management), which Mono does not implement: its
' searcher throws NotImplementedException. This unsigned assembly of the same name sits beside the
' program, so Mono loads it instead. It answers only the query the files make,
' "SELECT * FROM Win32_SerialPort [WHERE Description = '...']", from the serial ports that the
' stand-ins in stubs/ register: one file per port in the folder named by DAD_WMI_DIR (default
' /tmp/dad-standin/wmi), holding the port's path (DeviceID) on its first line and its Description
' on the second.
Namespace System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly strQuery As String

        Public Sub New(ByVal scope As String, ByVal queryString As String)
            strQuery = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strQuery, _
                "^\s*SELECT\s+\*\s+FROM\s+Win32_SerialPort(\s+WHERE\s+Description\s*=\s*'([^']*)')?\s*$", _
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ManagementException("Invalid query: " & strQuery)
            Dim result As New List(Of ManagementObject)
            Dim strDir As String = Environment.GetEnvironmentVariable("DAD_WMI_DIR")
            If String.IsNullOrEmpty(strDir) Then strDir = "/tmp/dad-standin/wmi"
            If Directory.Exists(strDir) Then
                For Each strFile As String In Directory.GetFiles(strDir)
                    Dim lines As String() = File.ReadAllLines(strFile)
                    If lines.Length < 2 Then Continue For
                    If m.Groups(1).Success AndAlso lines(1) <> m.Groups(2).Value Then Continue For
                    Dim port As New ManagementObject
                    port.Properties("DeviceID") = lines(0)
                    port.Properties("Description") = lines(1)
                    ' Windows names a port "<Description> (<DeviceID>)" in both Caption and Name.
                    port.Properties("Caption") = lines(1) & " (" & lines(0) & ")"
                    port.Properties("Name") = port.Properties("Caption")
                    result.Add(port)
                Next
            End If
            Return New ManagementObjectCollection(result)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly items As List(Of ManagementObject)

        Friend Sub New(ByVal list As List(Of ManagementObject))
            items = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class ManagementBaseObject
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' A property of the class that this port did not fill in (e.g. PNPDeviceID) reads as
        ''' Nothing, as WMI gives for an empty property.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                Properties.TryGetValue(propertyName, value)
                Return value
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject
    End Class

    Public Class ManagementException
        Inherits SystemException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
