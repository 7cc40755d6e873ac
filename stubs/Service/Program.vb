' Stand-in for the logging and firmware service the library and the tray call (hosts such as
' dad-logging.example, dadapp.example, service.example over https and logging-service.example over
' http). The product reaches it through the http_proxy setting: Proxy (Proxy.vb) listens on
' 127.0.0.1:DAD_SERVICE_PORT (default 8088), answers CONNECT with TLS and forwards every request to
' a ServiceHost on another 127.0.0.1 port hosting LoggingService with WSHttpBinding(None).
' Usage: mono Service.exe <store folder> <firmware file> <server certificate .pfx>
' (service-start.sh makes the certificate and has Mono trust its CA).
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Dispatcher
Imports System.Security.Cryptography.X509Certificates

Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: Service.exe <store folder> <firmware file> <certificate .pfx>")
            Return 2
        End If
        Dim strPort As String = Environment.GetEnvironmentVariable("DAD_SERVICE_PORT")
        If String.IsNullOrEmpty(strPort) Then strPort = "8088"

        ' The ServiceHost gets a free loopback port of its own; only the proxy port is public.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim intHostPort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        ' The clients use WSHttpBinding with Transport (https) or None (http) security: neither
        ' has message security or a reliable session, so the host's binding is None, which also
        ' has neither; sizes as the clients'. Mono's WSHttpBinding does not pass its
        ' HostNameComparisonMode on, and only Exact keeps the listener on 127.0.0.1, so it is set
        ' on the binding's own transport element.
        Dim binding As New CustomBinding(New WSHttpBinding(SecurityMode.None))
        Dim transport As HttpTransportBindingElement = binding.Elements.Find(Of HttpTransportBindingElement)()
        transport.HostNameComparisonMode = HostNameComparisonMode.Exact
        transport.MaxReceivedMessageSize = 2000000
        Dim text As TextMessageEncodingBindingElement = binding.Elements.Find(Of TextMessageEncodingBindingElement)()
        text.ReaderQuotas.MaxStringContentLength = 524288
        binding.Elements(binding.Elements.IndexOf(text)) = New CrKeepingEncodingElement(text)
        Dim host As New ServiceHost(New LoggingService(args(0), args(1)), New Uri("http://127.0.0.1:" & intHostPort & "/"))
        ' One endpoint at the .svc path the product's addresses share; its listener also takes the
        ' https addresses' /wsHTTPSEndPoint below it.
        host.AddServiceEndpoint(GetType(QUAVARIX.DADServiceReferences.IWEPDADLoggingService), binding, "DADApp/QUAVARIXServiceLibrary.QUAVARIXLoggingService.svc")
        ' Mono's help page would listen on every address; the stand-in has no use for it.
        host.Description.Behaviors.Find(Of Description.ServiceDebugBehavior)().HttpHelpPageEnabled = False
        host.Open()
        ' Messages are addressed to the product's hosts, not to 127.0.0.1; Mono ignores
        ' AddressFilterMode.Any, so every endpoint takes any To address.
        For Each dispatcher As ChannelDispatcher In host.ChannelDispatchers
            For Each endpoint As EndpointDispatcher In dispatcher.Endpoints
                endpoint.AddressFilter = New MatchAllMessageFilter()
            Next
        Next

        Dim proxy As New Proxy(New X509Certificate2(args(2), ""), intHostPort)
        proxy.Start(Integer.Parse(strPort))
        Console.WriteLine("service stand-in on 127.0.0.1:" & strPort & " (ServiceHost on port " & intHostPort & ")")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
