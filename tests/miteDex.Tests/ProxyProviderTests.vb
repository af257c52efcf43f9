Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports miteDex
Imports Xunit

''' <summary>
''' ProxyProvider keeps its state in shared members. xUnit creates a new instance for each test, so
''' the constructor below resets that state before every test.
''' </summary>
Public Class ProxyProviderTests

    ' A host outside this machine; no request reaches it (no proxy: nothing is sent; manual proxy: the local
    ' listener answers for it).
    Private Shared ReadOnly TestUri As New Uri("http://proxytest.example/")

    Public Sub New()
        ' Each test starts as a new process would: detection not yet run, no manual proxy.
        GetType(ProxyProvider).GetField("mbProxyIsInitialized", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        ProxyProvider.ManualProxyAddress = ""
        ProxyProvider.Proxy = Nothing
    End Sub

    <Fact>
    Public Sub ProxyExists_NoProxySet_AnswersNoProxy()
        Dim sResult As String = ""

        Assert.False(New ProxyProvider().ProxyExists(TestUri, sResult))

        Assert.Null(WebRequest.DefaultWebProxy)
        Assert.False(ProxyProvider.ProxyIsSystemProxy)
        Assert.Null(ProxyProvider.Proxy)
    End Sub

    <Fact>
    Public Sub ProxyExists_ManualProxy_SendsThroughIt()
        ' Binding to port 0 lets the system pick a free port. The probe is stopped so that the
        ' HttpListener can take that port.
        Dim oPortProbe As New TcpListener(IPAddress.Loopback, 0)
        oPortProbe.Start()
        Dim iPort = CType(oPortProbe.LocalEndpoint, IPEndPoint).Port
        oPortProbe.Stop()

        Using oListener As New HttpListener
            oListener.Prefixes.Add($"http://*:{iPort}/")
            oListener.Start()
            Dim sSeenUrl As String = Nothing
            Dim oServe = Task.Run(Sub()
                                      Dim oContext = oListener.GetContext()
                                      sSeenUrl = oContext.Request.RawUrl
                                      ' The listener answers 502, yet ProxyExists still returns
                                      ' true, and the status appears in sResult as "{502}".
                                      oContext.Response.StatusCode = 502
                                      oContext.Response.Close()
                                  End Sub)
            ProxyProvider.ManualProxyAddress = $"http://127.0.0.1:{iPort}"
            Dim sResult As String = ""

            Assert.True(New ProxyProvider().ProxyExists(TestUri, sResult))

            ' The wait is bounded to ten seconds, so a request that never arrives fails the test
            ' instead of hanging it.
            Assert.True(oServe.Wait(10000))
            ' A request sent through a proxy carries the absolute target URL, so RawUrl equals the
            ' full TestUri.
            Assert.Equal(TestUri.ToString(), sSeenUrl)
            Assert.Contains("{502}", sResult)
            Assert.Equal(New Uri($"http://127.0.0.1:{iPort}/"), ProxyProvider.Proxy.Address)
        End Using
    End Sub

    <Fact>
    Public Sub ProxyExists_ManualProxyWithoutPort_TakesTheSchemesPort()
        ProxyProvider.ManualProxyAddress = "http://127.0.0.1"
        Dim sResult As String = ""

        Assert.True(New ProxyProvider().ProxyExists(TestUri, sResult))

        ' With no port given, the stored proxy address is the normalised URI, with a trailing
        ' slash and the scheme's default port.
        Assert.Equal(New Uri("http://127.0.0.1/"), ProxyProvider.Proxy.Address)
    End Sub

End Class
