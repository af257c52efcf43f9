Imports System.IO
Imports System.Net
Imports AuditData
Imports AuditHandler
Imports AuditHandler.Common
Imports AuditHandler.Results
Imports NLog
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAO.Records
Imports ASCommon

Namespace Net.Complex

    ''' <summary>
    ''' Client and server halves of lock removal. SendRequest posts the lock chain as UTF-16 XML
    ''' together with an ignoremissinglocks flag. SendResponse rebuilds the chain and unlocks it
    ''' against the SQL database.
    ''' </summary>
    Public Class RemoveLocks
        Inherits BaseInterchangerComplex
        ''' <summary>
        ''' One logger is shared by every instance of this class and returned through the moLogger
        ''' override.
        ''' </summary>
        Shared _moLogger As NLog.Logger = LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                ' Assigning to the property name sets the getter's return value.
                moLogger = _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "RemoveLock"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.NONE
            End Get
        End Property

        ''' <summary>
        ''' Same small fixed cost figures as RefreshLocks, handed to the base class.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 0.02
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            If ConfigSettings.ActivateMethodTrace Then
                Dim loTimer As Stopwatch = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me, "")
            End If
            ' A new ID is created for each request and passed to the base checks.
            Dim loRequestID As Guid = Guid.NewGuid

            Try
                ' Base validation throws on failure, so the body is never read for a rejected
                ' request.
                Me.ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

                Dim loQuery = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' The text is converted with Visual Basic's string-to-Boolean conversion. The
                ' "True"/"False" produced by Boolean.ToString in SendRequest converts back to the
                ' same value.
                Dim lbIgnoreMissingLocks As Boolean = System.Web.HttpUtility.UrlDecode(loQuery("ignoremissinglocks"))
                Dim lyBody() As Byte = New BinaryReader(poContext.Request.InputStream).ReadBytes(poContext.Request.ContentLength64)
                ' Decoding with Text.Encoding.Unicode mirrors the GetBytes call in SendRequest.
                Dim loLockChain As ICLockChain = StringToObject(Text.Encoding.Unicode.GetString(lyBody), GetType(ICLockChain), DeSerializationType.XML)

                ' The flag is passed straight through to Unlock, which decides how to treat locks
                ' that no longer exist.
                loLockChain.Unlock(Interchanger.MSSQLConnectionString, lbIgnoreMissingLocks)

            Catch ex As Exception
                ' Prefix convention: "INF_" messages are logged at Info and other "XXX_" messages
                ' as errors, both with the prefix stripped. Unprefixed messages are logged with
                ' the full exception.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim lsMessage As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info(String.Format("SendResponse: {0}", lsMessage))
                    Else
                        moLogger.Error(String.Format("SendResponse: {0}", lsMessage))
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                ' The client learns of the failure through status 500 and the HTML-encoded message
                ' in the status description.
                With poContext.Response
                    .StatusCode = System.Net.HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Always closes the response and disables keep-alive, whether the unlock succeeded
                ' or not.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With

            End Try
        End Sub

        ''' <summary>
        ''' Missing locks are ignored unless the caller passes False.
        ''' </summary>
        Public Sub SendRequest(ByVal poLockChain As ICLockChain, Optional ByVal pbIgnoreMissingLocks As Boolean = True)
            Logging.TraceEnterMethods(Me, "")
            Try
                poLockChain.DebugLockChain("UNLOCK:")

                Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
                ' The flag is appended with "&", which relies on GetURI already ending in a query
                ' string.
                Dim loURI As New Uri(GetURI.ToString & "&ignoremissinglocks=" & System.Web.HttpUtility.UrlEncode(pbIgnoreMissingLocks.ToString, System.Text.Encoding.UTF8))

                Dim loFile As Byte() = Text.Encoding.Unicode.GetBytes(ObjectToString(poLockChain, DeSerializationType.XML))

                loWebClient.UploadData(loURI, "POST", loFile)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = ex.Response
                Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(loWebResponse.StatusDescription).Replace("<br>", vbNewLine)

                ' Non-INF prefixed messages lose their prefix, INF messages keep it, and
                ' unprefixed ones get the status appended, as in " (status=InternalServerError)".
                Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_", IIf(Left(lsMessage, 3).ToUpper <> "INF", Mid(lsMessage, 5), lsMessage), lsMessage & String.Format(" (status={0})", loWebResponse.StatusCode.ToString)).ToString, ex)

            Finally
                Logging.TraceLeaveMethods(Me, "")
            End Try

        End Sub

    End Class

End Namespace
