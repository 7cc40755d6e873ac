' Stand-in for the service's web servers as the product reaches them through http_proxy (see
' Program.vb). Mono sends plain http requests to the proxy with the absolute address in the request
' line, and opens https with CONNECT host:443. A CONNECT is answered with TLS under the stand-in's
' certificate. Each request found on the connection (inside the TLS or not) is forwarded to the
' ServiceHost with its request line and Host rewritten to the ServiceHost's own address; the
' replies are copied back unchanged.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class Proxy

    Private ReadOnly myCertificate As X509Certificate2
    Private ReadOnly intHostPort As Integer

    Public Sub New(ByVal certificate As X509Certificate2, ByVal hostPort As Integer)
        myCertificate = certificate
        intHostPort = hostPort
    End Sub

    Public Sub Start(ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim worker As New Thread(Sub() Serve(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            End Sub)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim inner As TcpClient = Nothing
        Try
            Dim stream As Stream = client.GetStream()
            Dim head As String = ReadHead(stream)
            If head IsNot Nothing AndAlso head.StartsWith("CONNECT ") Then
                Dim ok As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                stream.Write(ok, 0, ok.Length)
                Dim tls As New SslStream(stream)
                tls.AuthenticateAsServer(myCertificate, False, SslProtocols.Tls12, False)
                stream = tls
                head = ReadHead(stream)
            End If
            If head Is Nothing Then Exit Sub

            inner = New TcpClient("127.0.0.1", intHostPort)
            Dim innerStream As NetworkStream = inner.GetStream()
            Dim clientStream As Stream = stream
            Dim replies As New Thread(
                Sub()
                    Try
                        innerStream.CopyTo(clientStream)
                    Catch ex As Exception
                    End Try
                    client.Close()
                End Sub)
            replies.IsBackground = True
            replies.Start()

            Do While head IsNot Nothing
                Dim lines As String() = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim intLength As Integer = 0
                Dim parts As String() = lines(0).Split(" "c)
                If parts(1).Contains("://") Then parts(1) = New Uri(parts(1)).PathAndQuery
                lines(0) = String.Join(" ", parts)
                For i As Integer = 1 To lines.Length - 1
                    Dim strName As String = lines(i).Split(":"c)(0).Trim().ToLowerInvariant()
                    If strName = "host" Then lines(i) = "Host: 127.0.0.1:" & intHostPort
                    If strName = "content-length" Then intLength = Integer.Parse(lines(i).Split(":"c)(1).Trim())
                Next
                Console.WriteLine("forwarding " & head.Substring(0, head.IndexOf(vbCrLf)))
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(String.Join(vbCrLf, lines))
                innerStream.Write(bytes, 0, bytes.Length)
                Copy(stream, innerStream, intLength)
                head = ReadHead(stream)
            Loop
        Catch ex As Exception
            ' Once forwarding has begun, an exception is one side closing the connection.
            If inner Is Nothing Then Console.WriteLine("proxy: " & ex.Message)
        Finally
            If inner IsNot Nothing Then inner.Close()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one request head up to and including its empty line; Nothing when the connection
    ''' ends first.
    ''' </summary>
    Private Function ReadHead(ByVal stream As Stream) As String
        Dim sb As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            sb.Append(ChrW(b))
            If sb.Length >= 4 AndAlso sb.ToString(sb.Length - 4, 4) = vbCrLf & vbCrLf Then Return sb.ToString()
        Loop
    End Function

    Private Sub Copy(ByVal source As Stream, ByVal target As Stream, ByVal count As Integer)
        Dim buffer(8191) As Byte
        Do While count > 0
            Dim n As Integer = source.Read(buffer, 0, Math.Min(count, buffer.Length))
            If n <= 0 Then Exit Do
            target.Write(buffer, 0, n)
            count -= n
        Loop
    End Sub

End Class
