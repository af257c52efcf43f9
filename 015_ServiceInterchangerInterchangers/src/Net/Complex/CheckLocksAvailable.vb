' Checks over HTTP whether every target in a lock chain is still locked by its owner. The client
' side, SendRequest, serializes an ICLockChain to XML, posts it as UTF-16 bytes and turns the
' reply into the Result field. The server side, SendResponse, decodes the same bytes, asks the
' chain through TargetsLockedByOwner against the SQL Server connection string, and answers 200 or
' 404, or 500 with the exception text. Both sides share one error-text rule: a three-letter prefix
' followed by an underscore, such as INF_, controls how a message is logged and shown.
Imports System.Net
Imports System.Threading
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports System.IO
Imports System.Web
Imports System.Text
Imports NLog

Namespace Net.Complex

    Public Class CheckLocksAvailable
        Inherits BaseInterchangerComplex


        ''' <summary>
        ''' Outcome of the last SendRequest: set True after a 200 reply and False after a 404. Any
        ''' other failure throws and leaves the earlier value, which starts as False.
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
                Return "CheckLocksAvailable"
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
            Return 0.02
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

#End Region

        ''' <summary>
        ''' Server side of the check. The response is finished in Finally on every path, so a failed
        ''' base check or a deserialization error still gets a reply.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext,
                                        pdMaxRequestDuration As Double)
            Dim oStopWatch As Stopwatch
            If ConfigSettings.ActivateMethodTrace Then
                oStopWatch = Stopwatch.StartNew()
                Logging.TraceEnterMethods(Me)
            End If
            ' A fresh Guid for each request, handed to the base checks to identify it.
            Dim oGuid As Guid = System.Guid.NewGuid
            Try
                ' Any failed base check throws into the Catch below and so becomes a 500 carrying
                ' its message.
                ThrowExceptionOnInvalidBaseChecks(poContext, oGuid, pdMaxRequestDuration)
                Dim oParams As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

                ' Read content
                Dim oContent() As Byte
                Using oContentStream As New MemoryStream()
                    ' The whole body is buffered and then decoded as UTF-16 (Encoding.Unicode),
                    ' matching the bytes SendRequest uploads. Changing the encoding on one side
                    ' requires the same change on the other.
                    poContext.Request.InputStream.CopyTo(oContentStream)
                    oContent = oContentStream.ToArray()
                End Using

                ' Deserialize the lock chain from the content as XML
                Dim oLockChain As ICLockChain = StringToObject(Encoding.Unicode.GetString(oContent), GetType(ICLockChain), InterchangerNET.DeSerializationType.XML)

                moLogger.Debug("SendResponse")
                ' 200 means all locks are present. 404 is the agreed signal that SendRequest maps
                ' to Result = False rather than to an error.
                If oLockChain.TargetsLockedByOwner(Interchanger.MSSQLConnectionString) Then
                    With poContext.Response
                        .StatusCode = HttpStatusCode.OK
                        .StatusDescription = EncodeHTML("Alle Locks sind vorhanden")
                    End With
                Else
                    With poContext.Response
                        .StatusCode = HttpStatusCode.NotFound
                        .StatusDescription = EncodeHTML("Es sind nicht alle Locks vorhanden")
                    End With
                End If

            Catch ex As Exception
                ' Mid is 1-based, so this tests the fourth character. For example, 'INF_Busy' logs
                ' 'Busy' at Info level and 'ERR_Bad' logs 'Bad' as an Error without a stack trace,
                ' while an unprefixed message logs the full exception.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sInnerMessage As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info($"SendResponse: {sInnerMessage}")
                    Else
                        moLogger.Error($"SendResponse: {sInnerMessage}")
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    ' The status description carries the full message, prefix included, so the
                    ' client can apply the same prefix rule.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' Always disposes the output stream and closes the response with keep-alive off,
                ' including after errors.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Client side: posts the chain to this action's URI and records the answer in Result.
        ''' </summary>
        Public Sub SendRequest(poLockChain As ICLockChain)
            Logging.TraceEnterMethods(Me)
            Try
                Dim oWebClient As ExtendedWebClient = GetNewWebClient()

                Dim oURI As New Uri(GetURI.ToString)

                ' Lock chain serialized to server
                Dim baData() As Byte = Encoding.Unicode.GetBytes(ObjectToString(poLockChain, InterchangerNET.DeSerializationType.XML))
                ' WebClient raises a WebException with ProtocolError status for non-success
                ' replies, so 404 and 500 reach the Catch block instead of the status check below.
                oWebClient.UploadData(oURI, "POST", baData)
                If oWebClient.ResponseStatusCode = HttpStatusCode.OK Then
                    Result = True
                End If

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                If oResponse.StatusCode = HttpStatusCode.NotFound Then
                    Result = False
                Else
                    ' Reverses the server's HTML encoding and turns '<br>' back into line breaks.
                    Dim sMessage As String = WebUtility.HtmlDecode(oResponse.StatusDescription).Replace("<br>", vbNewLine)
                    ' Worked cases: 'ERR_No lock' becomes 'No lock', 'INF_Busy' is kept whole, and
                    ' 'Timeout' becomes 'Timeout (status=InternalServerError)'. The WebException
                    ' is kept as the inner exception.
                    Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
                                        IIf(Left(sMessage, 3).ToUpper <> "INF",
                                            Mid(sMessage, 5),
                                            sMessage),
                                       sMessage & $" (status={oResponse.StatusCode.ToString})").ToString, ex)
                End If
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Sub

    End Class
End Namespace
