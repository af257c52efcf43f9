' Detects whether HTTP(S) traffic to a test URI goes through a proxy and, if so, which credentials
' that proxy accepts. On the first call ProxyExists may widen the enabled TLS protocols and has
' InitDefaultWebProxy install WebRequest.DefaultWebProxy from a manual address or from the Windows
' connection settings in the registry; later calls reuse that process-wide default. It then probes
' the test URI without credentials, then with the logged-on user's default network credentials,
' and finally through ProxyAuthenticate with ProxyUser/ProxyPW. GetWebErrorResponse turns each
' WebException into a quoted '{code} text' string, which the callers search for {407}, and records
' the schemes the proxy advertises. Results go into Shared fields, so all instances share one
' proxy state.
Imports Microsoft.Win32
Imports System.Net
Imports NLog

Public Class ProxyProvider
    ''' <summary>
    ''' Relative key path opened under both HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE;
    ''' InitDefaultWebProxy reads its DefaultConnectionSettings binary value.
    ''' </summary>
    Private Const csConnectionsKey As String = "Software\Microsoft\Windows\CurrentVersion\Internet Settings\Connections"

    ''' <summary>
    ''' Opened read-only when the instance is created; it is Nothing if the key does not exist,
    ''' which is why every read goes through the ?. operator.
    ''' </summary>
    Private moHKeyCU_Connections As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(csConnectionsKey)
    ''' <summary>
    ''' Opened only when the matching current-user flag is not set, so the machine-wide value is the
    ''' fallback for each flag.
    ''' </summary>
    Private moHKeyLM As RegistryKey = Nothing

    ''' <summary>
    ''' Shared by ProxyExists and ProxyAuthenticate for the current probe; the Finally blocks drop
    ''' the request reference and dispose the response.
    ''' </summary>
    Private moHttpWebRequest As HttpWebRequest = Nothing
    Private moHttpWebResponse As HttpWebResponse = Nothing

    Private Shared ReadOnly moLogger As Logger = LogManager.GetCurrentClassLogger()

    Public Shared Proxy As WebProxy = Nothing
    Public Shared ProxyUser As String = ""
    Public Shared ProxyPW As String = ""
    Public Shared ProxyNeedsAuthentification As Boolean = False
    Public Shared ProxyIsAuthenticated As Boolean = False
    Public Shared ProxyIsSystemProxy As Boolean = False
    Public Shared ManualProxyAddress As String = ""
    Public Shared ManualProxyBypassOnLocal As Boolean = True

    ''' <summary>
    ''' Reset at the start of each ProxyExists call except mbProxyIsInitialized, which makes the TLS
    ''' and default-proxy setup run once per process; ProxyAuthSchemata is filled by
    ''' GetWebErrorResponse from a 407 reply.
    ''' </summary>
    Private Shared ProxySupportsSSO As Boolean = False
    Private Shared ProxyAuthSchemata As String() = Nothing
    Private Shared ProxyAuthSchema As String = ""
    Private Shared mbProxyIsInitialized As Boolean = False

    ''' <summary>
    ''' Returns False when there is no default proxy, the URI is bypassed, or a request without
    ''' credentials succeeds; otherwise True. Credentials are tried in the order none, default
    ''' network credentials, ProxyUser/ProxyPW, and a failure other than 407 at any stage ends the
    ''' search while still returning True, with the formatted error in rsCheckResult.
    ''' </summary>
    Public Function ProxyExists(ByVal poTestUri As Uri, ByRef rsCheckResult As String,
                                Optional psCheckTarget As String = "",
                                Optional ByVal pbDetectTLS As Boolean = True) As Boolean
        Dim lbResult As Boolean = True

        ProxyAuthSchema = ""
        ProxyAuthSchemata = Nothing
        ProxySupportsSSO = False
        ProxyIsAuthenticated = False

        ' Turns a label such as Api into .Api so it reads as a suffix in the log keys, e.g.
        ' ProxyExists.Address.Api; an empty label adds nothing.
        If Not String.IsNullOrWhiteSpace(psCheckTarget) Then
            psCheckTarget = "." & psCheckTarget
        End If

        ' Kept so the earlier default proxy can be restored when a probe shows the proxy
        ' assumption does not hold.
        Dim loOriginalDefaultWebProxy As IWebProxy = WebRequest.DefaultWebProxy

        If Not mbProxyIsInitialized Then  ' TLS-Einstellungen nur einmal abändern
            If pbDetectTLS Then
                ' Assignment replaces the enabled protocol set for every later request in the
                ' process, not just these probes.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls13 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 'TLS-Einstellungen 
            End If

            ' Only the first test URI and label drive the default-proxy setup; later calls with
            ' other URIs reuse what was installed here.
            InitDefaultWebProxy(poTestUri.ToString, psCheckTarget)
        End If

        ' Set even when pbDetectTLS is False, so no later call changes TLS either.
        mbProxyIsInitialized = True

        ' InitDefaultWebProxy leaves the default Nothing when neither a manual address nor any
        ' registry flag applies, so there is nothing to probe.
        If WebRequest.DefaultWebProxy Is Nothing Then
            lbResult = False
            Return lbResult
        End If

        Try
            ' GetProxy returns the destination itself when no proxy is used, so all three tests
            ' must pass before a proxy is assumed.
            If Not WebRequest.DefaultWebProxy.IsBypassed(poTestUri) AndAlso
               Not WebRequest.DefaultWebProxy.GetProxy(poTestUri) Is Nothing AndAlso
               Not WebRequest.DefaultWebProxy.GetProxy(poTestUri).Equals(poTestUri) Then

                ' Copies the resolved address into a fixed WebProxy so both probes use exactly
                ' that proxy, even when the default came from an auto-configuration script.
                Proxy = New WebProxy(WebRequest.DefaultWebProxy.GetProxy(poTestUri))

                ' Determine if a proxy is IP-Adress or DNS-Name based
                If Proxy.Address IsNot Nothing Then
                    With Proxy.Address
                        ' A successful reverse lookup logs the resolved host name; a lookup
                        ' failure falls back to logging the address as written.
                        Try
                            ' DNS-based Proxy
                            moLogger.Debug($"ProxyExists.Address{psCheckTarget}: {Dns.GetHostEntry(.DnsSafeHost).HostName}[{.OriginalString}]")
                        Catch ex As Exception
                            ' IP-based Proxy
                            moLogger.Debug($"ProxyExists.Address{psCheckTarget}: {.OriginalString}")
                        End Try
                    End With
                End If

                moHttpWebRequest = CType(WebRequest.Create(poTestUri), HttpWebRequest)
                With moHttpWebRequest
                    .Proxy = Proxy
                    ' Proxy is the shared WebProxy, so clearing its credentials makes this first
                    ' probe go without credentials.
                    .Proxy.Credentials = Nothing

                    ' Each probe waits at most 15 seconds, does not keep its connection alive and
                    ' skips the 100-Continue handshake, so the credentialed probe does not reuse
                    ' the first one's connection.
                    .Timeout = 15000
                    .KeepAlive = False
                    .ServicePoint.Expect100Continue = False
                    .ContinueTimeout = 0
                    Try
                        ' Wenn ohne Credentials gesendet werden kann oder die Authentifizierung bereits cached ist, dann ...
                        moHttpWebResponse = CType(moHttpWebRequest.GetResponse(), HttpWebResponse)

                        moLogger.Debug("ProxyExists.ProxyNeedsAuthentification{0}: False or Authentification was cached", psCheckTarget)

                        ' Die Proxy-Annahme verwerfen
                        WebRequest.DefaultWebProxy = loOriginalDefaultWebProxy

                        ' A response without credentials means no authentication is needed, which
                        ' this method reports as False.
                        lbResult = False
                        Return lbResult
                    Catch wex As WebException
                        moLogger.Debug($"ProxyExists.Authentification{psCheckTarget}: Failed without Creditials - {wex.Message}")

                        ' The formatted text contains {407} only for an HTTP 407 reply, the one
                        ' case in which trying credentials makes sense.
                        rsCheckResult = GetWebErrorResponse(wex, poTestUri)

                        If InStr(rsCheckResult, "{407}") = 0 Then
                            ' Die Proxy-Annahme verwerfen
                            WebRequest.DefaultWebProxy = loOriginalDefaultWebProxy

                            ' Any other error, e.g. '{404} Not Found' or a connect failure,
                            ' returns True with the original default proxy restored.
                            Return lbResult
                        Else
                            ' Only ever set to True here; nothing in this class resets it.
                            ProxyNeedsAuthentification = True
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                End With

                moHttpWebRequest = CType(WebRequest.Create(poTestUri), HttpWebRequest)
                With moHttpWebRequest
                    .Proxy = Proxy
                    ' Second probe with the logged-on user's credentials, usable only by
                    ' integrated schemes such as NTLM, Negotiate or Kerberos.
                    .Proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials

                    .Timeout = 15000
                    .KeepAlive = False
                    .ServicePoint.Expect100Continue = False
                    .ContinueTimeout = 0

                    Try
                        moHttpWebResponse = CType(moHttpWebRequest.GetResponse(), HttpWebResponse)
                        moLogger.Debug("ProxyExists.Authentification{0}: Successful with DefaultNetworkCredentials", psCheckTarget)

                        ProxySupportsSSO = True
                        ProxyIsAuthenticated = True

                        ' Stored on the process-wide default proxy so later requests through it
                        ' authenticate the same way.
                        WebRequest.DefaultWebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials

                        Return lbResult
                    Catch wex As WebException
                        moLogger.Debug($"ProxyExists.Authentification{psCheckTarget}: Failed with DefaultNetworkCredentials - {wex.Message}")
                        rsCheckResult = GetWebErrorResponse(wex, poTestUri)

                        If InStr(rsCheckResult, "{407}") = 0 Then
                            Return lbResult
                        Else
                            ' Last resort with ProxyUser/ProxyPW; its message replaces
                            ' rsCheckResult, and the method returns True whether or not it
                            ' succeeds.
                            If ProxyAuthenticate(poTestUri, rsCheckResult) Then
                                moLogger.Debug("ProxyExists.Authentification{0}: Successful with username/password", psCheckTarget)
                            Else
                                moLogger.Debug("ProxyExists.Authentification{0}: Failed with username/password", psCheckTarget)
                            End If

                            moLogger.Debug("ProxyAuthenticate.Result: {0}", rsCheckResult)
                        End If
                    Catch ex As Exception
                        Throw
                    Finally
                        ' Flush the response
                        If moHttpWebRequest IsNot Nothing Then moHttpWebRequest = Nothing
                        If moHttpWebResponse IsNot Nothing Then moHttpWebResponse.Dispose() : moHttpWebResponse = Nothing
                    End Try
                End With
            Else
                ' Bypassed or direct destination, so there is no proxy to test.
                moLogger.Debug("ProxyExists.ProxyIsBypassed{0}: True", psCheckTarget)
                lbResult = False
            End If
        Catch ex As Exception
            ' Only an exact SocketException is formatted, as [{code} message]; every exception is
            ' rethrown.
            If ex.GetType.Equals(GetType(Sockets.SocketException)) Then
                With CType(ex, Sockets.SocketException)
                    rsCheckResult = $"[{("{" & .ErrorCode.ToString & "} " & .Message)}]"
                End With
            End If

            Throw
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Authenticates against the default proxy with ProxyUser/ProxyPW and returns True once any
    ''' response arrives, setting rsResultMsg to e.g. '{200} OK'; a WebException returns False with
    ''' the formatted error, other exceptions propagate.
    ''' </summary>
    Public Function ProxyAuthenticate(ByVal poUri As Uri, ByRef rsResultMsg As String) As Boolean
        Dim lbResult As Boolean = False
        Dim lsDefaultRealm As String = ""

        Try
            ' Use a destination outside the Proxy in order to force Proxy-Authentication
            poUri = New Uri("https://www.proxycheck.example")

            ' The new request takes WebRequest.DefaultWebProxy as its proxy, which is the object
            ' oProxy refers to below.
            moHttpWebRequest = CType(WebRequest.Create(poUri), HttpWebRequest)

            With moHttpWebRequest
                .Timeout = 15000
                .KeepAlive = False
                .ServicePoint.Expect100Continue = False
                .ContinueTimeout = 0

                Dim oNetworkCredentials As New System.Net.NetworkCredential(ProxyUser, ProxyPW)
                Dim oCredentialCache As New System.Net.CredentialCache()
                Dim oProxy As IWebProxy = moHttpWebRequest.Proxy

                ' With a known scheme the credentials go into a CredentialCache keyed by the proxy
                ' address; otherwise the plain credential is set on the default proxy.
                If ProxyAuthSchema <> "" Then
                    oCredentialCache.Remove(Proxy.Address, lsDefaultRealm)
                    oCredentialCache.Add(Proxy.Address,
                                         lsDefaultRealm,
                                        oNetworkCredentials)

                    oProxy.Credentials = oCredentialCache
                Else
                    WebRequest.DefaultWebProxy.Credentials = oNetworkCredentials
                End If

                moHttpWebResponse = CType(moHttpWebRequest.GetResponse(), HttpWebResponse)

                ' GetResponse throws a WebException on HTTP error statuses, so reaching here means
                ' the proxy accepted the credentials.
                If Not moHttpWebResponse Is Nothing Then
                    lbResult = True
                    ProxyIsAuthenticated = True

                    With moHttpWebResponse
                        rsResultMsg = "'{" & CStr(CInt(.StatusCode)) & "} " & .StatusDescription & "'"
                    End With
                End If
            End With
        Catch wex As WebException
            rsResultMsg = GetWebErrorResponse(wex, poUri)
        Catch ex As Exception
            Throw
        Finally
            moHttpWebRequest = Nothing
            If moHttpWebResponse IsNot Nothing Then moHttpWebResponse.Dispose() : moHttpWebResponse = Nothing
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Formats a WebException as a quoted '{code} text' string: the HTTP status and description
    ''' when a response exists, e.g. '{407} Proxy Authentication Required', otherwise the numeric
    ''' WebExceptionStatus, its name and the message in brackets. A 407 also records the schemes
    ''' named in the Proxy-Authenticate header.
    ''' </summary>
    Private Function GetWebErrorResponse(ByVal poWE As WebException, ByVal poUri As Uri) As String
        Dim lsResult As String

        With poWE
            lsResult = .Message

            Dim loHttpWebResponse As HttpWebResponse = TryCast(poWE.Response, HttpWebResponse)
            Dim liStausCode As Integer = -1

            If loHttpWebResponse IsNot Nothing Then
                liStausCode = CInt(loHttpWebResponse.StatusCode)

                If liStausCode = 407 Then
                    Dim lsAuthSchema As String = ""

                    ' Header names are compared in lower case, and the loop stops at the first
                    ' Proxy-Authenticate key.
                    For Each ASKey As String In .Response.Headers.AllKeys
                        If ASKey.ToLower = "proxy-authenticate" Then
                            ' Schemes are matched by substring and collected in a fixed order
                            ' regardless of header order, e.g. 'Negotiate, NTLM' gives
                            ' NTLM,NEGOTIATE.
                            If InStr(.Response.Headers.Item(ASKey).ToUpper, "BASIC") > 0 Then lsAuthSchema = "BASIC"
                            If InStr(.Response.Headers.Item(ASKey).ToUpper, "NTLM") > 0 Then lsAuthSchema = CStr(IIf(lsAuthSchema = "", "NTLM", lsAuthSchema & ",NTLM"))
                            If InStr(.Response.Headers.Item(ASKey).ToUpper, "DIGEST") > 0 Then lsAuthSchema = CStr(IIf(lsAuthSchema = "", "DIGEST", lsAuthSchema & ",DIGEST"))
                            If InStr(.Response.Headers.Item(ASKey).ToUpper, "KERBEROS") > 0 Then lsAuthSchema = CStr(IIf(lsAuthSchema = "", "KERBEROS", lsAuthSchema & ",KERBEROS"))
                            If InStr(.Response.Headers.Item(ASKey).ToUpper, "NEGOTIATE") > 0 Then lsAuthSchema = CStr(IIf(lsAuthSchema = "", "NEGOTIATE", lsAuthSchema & ",NEGOTIATE"))

                            moLogger.Debug("GetWebErrorResponse.Authentification.Schema(ta): '{0}'", lsAuthSchema)

                            ProxyAuthSchemata = Split(lsAuthSchema, ",")

                            Exit For
                        End If
                    Next
                End If

                ' The {code} marker is what callers look for with InStr.
                lsResult = $"'{"{" & liStausCode.ToString & "} " & loHttpWebResponse.StatusDescription}'"
            Else
                ' {12002} Socket error
                lsResult = $"'{"{" & CStr(CInt(.Status)) & "} " & .Status.ToString & " [" & lsResult & "]"}'"
            End If
        End With

        Return lsResult
    End Function

    ''' <summary>
    ''' Resets WebRequest.DefaultWebProxy, then installs a WebProxy built from ManualProxyAddress
    ''' or, when a registry flag shows Windows uses a proxy, the system proxy; if neither applies
    ''' the default stays Nothing. An invalid test URI throws before anything is read.
    ''' </summary>
    Private Sub InitDefaultWebProxy(ByVal psTargetUri As String, ByVal psTestDescription As String)
        WebRequest.DefaultWebProxy = Nothing

        If Uri.IsWellFormedUriString(psTargetUri, UriKind.RelativeOrAbsolute) Then
            ' A manual address takes precedence and the registry is not read.
            If String.IsNullOrWhiteSpace(ManualProxyAddress) Then
                ' Ist ein Proxy gesetzt und aktiviert oder Auto-Konfiguration (Wpad oder Directory) aktiviert
                If Not moHKeyCU_Connections?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                        CBool(moHKeyCU_Connections.GetValue("DefaultConnectionSettings", "0")(8) And &H8) Then

                    ' Flags come from byte 8 of DefaultConnectionSettings and are checked current
                    ' user first, then machine, for &H8, then &H4, then &H2; the first hit sets
                    ' ProxyIsSystemProxy and the remaining checks are skipped.
                    ProxyIsSystemProxy = True

                    moLogger.Debug("InitDefaultWebProxy.CU.AutoDetectConfig{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                Else
                    moHKeyLM = My.Computer.Registry.LocalMachine.OpenSubKey(csConnectionsKey)

                    If Not moHKeyLM?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                            CBool(moHKeyLM.GetValue("DefaultConnectionSettings", "0")(8) And &H8) Then

                        ProxyIsSystemProxy = True

                        moLogger.Debug("InitDefaultWebProxy.LM.AutoDetectConfig{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                    Else
                        If Not moHKeyCU_Connections?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                           CBool(moHKeyCU_Connections.GetValue("DefaultConnectionSettings", "0")(8) And &H4) Then

                            ProxyIsSystemProxy = True

                            moLogger.Debug("InitDefaultWebProxy.CU.AutoConfigScript{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                        Else
                            moHKeyLM = My.Computer.Registry.LocalMachine.OpenSubKey(csConnectionsKey)

                            If Not moHKeyLM?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                                                CBool(moHKeyLM.GetValue("DefaultConnectionSettings", "0")(8) And &H4) Then

                                ProxyIsSystemProxy = True

                                moLogger.Debug("InitDefaultWebProxy.LM.AutoConfigScript{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                            Else
                                ' Ist eine feste Proxy-Konfiguration vorhanden
                                If Not moHKeyCU_Connections?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                                                CBool(moHKeyCU_Connections.GetValue("DefaultConnectionSettings", "0")(8) And &H2) Then

                                    ProxyIsSystemProxy = True

                                    moLogger.Debug("InitDefaultWebProxy.CU.ProxyEnabled{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                                Else
                                    moHKeyLM = My.Computer.Registry.LocalMachine.OpenSubKey(csConnectionsKey)

                                    If Not moHKeyLM?.GetValue("DefaultConnectionSettings", Nothing) Is Nothing AndAlso
                                                CBool(moHKeyLM.GetValue("DefaultConnectionSettings", "0")(8) And &H2) Then

                                        ProxyIsSystemProxy = True

                                        moLogger.Debug("InitDefaultWebProxy.LM.ProxyEnabled{0}: {1}", psTestDescription, ProxyIsSystemProxy.ToString)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Dim lsProxyElements As String() = Split(ManualProxyAddress, ":")

                WebRequest.DefaultWebProxy = New WebProxy(
                    New UriBuilder With {
                        .Scheme = lsProxyElements(0),
                        .Host = Mid(lsProxyElements(1), 3),
                        .Port = If(lsProxyElements.Length > 2, CInt(lsProxyElements(2)), -1)
                    }.Uri,
                    ManualProxyBypassOnLocal
                )

                moLogger.Info("InitDefaultWebProxy{0}.ManualProxy: {1}", psTestDescription, ManualProxyAddress)
            End If

            moLogger.Info("InitDefaultWebProxy{0}.IsSystemProxy: {1}", psTestDescription, ProxyIsSystemProxy.ToString)

            ' The registry only decides whether a proxy is used; the proxy itself, including
            ' script or auto-detection results, comes from GetSystemWebProxy.
            If ProxyIsSystemProxy Then
                WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy
            End If
        Else
            moLogger.Debug("InitDefaultWebProxy: Die zu testende URI '{0}' ist ungültig.", psTargetUri)

            ' ProxyExists lets this propagate before mbProxyIsInitialized is set, so the next call
            ' runs the initialisation again.
            Throw New Exception($"Die zu testende URI '{psTargetUri}' ist ungültig")
        End If
    End Sub
End Class
