' Asks the server to create the locks described by an ICLockChain. SendRequest logs the chain,
' serializes it to XML, posts it as UTF-16 and sets Result from the reply. On the server,
' SendResponse decodes the same bytes, calls Lock with the SQL Server connection string and, only
' if that throws, replies 500 with the exception message. There is no 404 case here: every
' protocol error becomes an exception on the client.
Imports System.Net
Imports System.Threading
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports System.IO
Imports System.Web
Imports System.Text
Imports NLog

Namespace Net.Complex

    Public Class CreateLocks
        Inherits BaseInterchangerComplex


        ''' <summary>
        ''' True after a 200 reply and False after any other successful status. Protocol errors
        ''' throw instead and leave the earlier value.
        ''' </summary>
        Public Result As Boolean = False
        Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger

#Region " *** Override ***"

        Protected Overrides ReadOnly Property moLogger As Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                ' Singular, unlike the class name. This exact string is the action key.
                Return "CreateLock"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.01
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function


#End Region
        ''' <summary>
        ''' No status is set on success, so the client receives the listener response's default of
        ''' 200.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext,
                                      pdMaxRequestDuration As Double)
            Logging.TraceEnterMethods(Me)
            Dim oGuid As Guid = System.Guid.NewGuid
            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, oGuid, pdMaxRequestDuration)
                Dim oParams As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

                ' Read content
                Dim oContent() As Byte
                Using oContentStream As New MemoryStream()
                    poContext.Request.InputStream.CopyTo(oContentStream)
                    oContent = oContentStream.ToArray()
                End Using

                ' Deserialize the lock chain from the content as XML
                Dim oLockChain As ICLockChain = StringToObject(Encoding.Unicode.GetString(oContent), GetType(ICLockChain), InterchangerNET.DeSerializationType.XML)

                ' A failure to lock surfaces only as an exception, which the Catch turns into a
                ' 500.
                oLockChain.Lock(Interchanger.MSSQLConnectionString)

            Catch ex As Exception
                Dim sErrorMessage As String = ex.Message
                ' Every failure is logged at Error level together with the exception, without the
                ' prefix split used by the lock check. The status description keeps the full
                ' message for the client.
                moLogger.Error(ex, "SendResponse: {0}", ex.Message)

                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(sErrorMessage)
                End With
            Finally
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                    ' The leave trace is written inside Finally, so it appears even when the
                    ' request failed.
                    Logging.TraceLeaveMethods(Me)
                End With
            End Try
        End Sub

        Public Sub SendRequest(poLockChain As ICLockChain)
            Logging.TraceEnterMethods(Me)
            Try
                ' Writes the chain to the debug log under a 'LOCK:' label before it is sent.
                poLockChain.DebugLockChain("LOCK:")

                Dim oWebClient As ExtendedWebClient = GetNewWebClient()

                Dim oURI As New Uri(GetURI.ToString)

                ' Lock chain serialized to server
                Dim baData() As Byte = Encoding.Unicode.GetBytes(ObjectToString(poLockChain, InterchangerNET.DeSerializationType.XML))
                oWebClient.UploadData(oURI, "POST", baData)
                If oWebClient.ResponseStatusCode = HttpStatusCode.OK Then
                    Result = True
                Else
                    Result = False
                End If

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)

                Dim sMessage As String = WebUtility.HtmlDecode(oResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' Same prefix rule as the lock check: a prefixed non-INF message loses its prefix,
                ' an INF message is kept whole, and any other message gets the status appended. A
                ' refused lock therefore reaches the caller as an exception, not as Result =
                ' False.
                Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
                                        IIf(Left(sMessage, 3).ToUpper <> "INF",
                                            Mid(sMessage, 5),
                                            sMessage),
                                       sMessage & $" (status={oResponse.StatusCode.ToString})").ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try

        End Sub

    End Class
End Namespace
