' Lists the files in the configured Office template folder, optionally filtered by extension, and
' returns their names as one semicolon-separated UTF-8 string. SendRequest adds the extension as
' the templateextension query parameter and downloads the body. On the server, SendResponse runs
' the base checks, enumerates the folder, writes the joined names with a fixed content length, and
' on failure replies 500 with the message. The Guid created in SendResponse is passed to the base
' checks and removed again from the request queue in Finally.
Imports System.IO
Imports System.Net
Imports ASCommon
Imports auditDAO.Records
Imports System.Text
Imports System.Web
Imports ServiceInterchanger.Interchangers.Common
Imports NLog


Namespace Net.Complex

    Public Class GetOfficeTemplateFilenames
        Inherits BaseInterchangerComplex


        Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger

#Region " *** Override ***"

        Protected Overrides ReadOnly Property moLogger As Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "GetOfficeTemplateFilenames"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region


        Public Overrides Sub SendResponse(poContext As HttpListenerContext,
                                      pdMaxRequestDuration As Double)

            ' Starts as Nothing because Finally touches it only when method tracing is on.
            Dim oStopWatch As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                oStopWatch = Stopwatch.StartNew()
                Logging.TraceEnterMethods(Me)
            End If
            Dim oGuid As Guid = System.Guid.NewGuid

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, oGuid, pdMaxRequestDuration)
                Dim oParams As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

                ' A missing folder raises an ERR_-prefixed message. It is logged without a stack
                ' trace, and the client sees it with the prefix stripped.
                If Not Directory.Exists(Interchanger.OfficeTemplatesFolder) Then
                    Throw New Exception($"ERR_Das Benutzervorlagenverzeichnis '{Interchanger.OfficeTemplatesFolder}' existiert nicht.")
                End If

                ' A blank or absent parameter lists every file. Otherwise the value becomes a
                ' pattern, for example 'dotx' gives '*.dotx'. With a three-character extension,
                ' the GetFiles pattern also matches longer extensions that start with it, so 'dot'
                ' also returns .dotx files.
                Dim sTemplateExtension As String = HttpUtility.UrlDecode(oParams("templateextension"))
                Dim saFiles() As String
                If String.IsNullOrWhiteSpace(sTemplateExtension) Then
                    saFiles = Directory.GetFiles(Interchanger.OfficeTemplatesFolder)
                Else
                    saFiles = Directory.GetFiles(Interchanger.OfficeTemplatesFolder, $"*.{sTemplateExtension}")
                End If
                Dim sResultFilenames As String = ""
                Dim bFirst As Boolean = True
                ' Joins the bare file names with ';' and adds no trailing separator. For example,
                ' a.dotx and b.dotx give 'a.dotx;b.dotx', while an empty folder gives an empty
                ' string and so a zero-length body.
                For Each sFile As String In saFiles
                    If Not bFirst Then
                        sResultFilenames &= ";"
                    End If
                    sResultFilenames &= Path.GetFileName(sFile)
                    bFirst = False
                Next

                ' UTF-8 here must match the decoding in SendRequest.
                Dim baContent() As Byte = Encoding.UTF8.GetBytes(sResultFilenames)

                ' return the file names
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    ' A fixed length with chunking off lets the client read exactly these bytes.
                    .ContentLength64 = baContent.Length
                    .SendChunked = False
                    .StatusCode = HttpStatusCode.OK
                    .OutputStream.Write(baContent, 0, baContent.Length)
                    .OutputStream.Dispose()
                End With

            Catch ex As Exception
                ' Same prefix rule as the other actions: INF_ messages are logged as Info and
                ' other prefixed ones as Error, both with the prefix removed.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sInnerMessage As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", sInnerMessage)
                    Else
                        moLogger.Error("SendResponse: {0}", sInnerMessage)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                Try
                    ' Removes this request's Guid from the request queue on every path. Errors
                    ' here are only logged, so the response below is still closed.
                    DeleteFromRequestQueue(oGuid)
                    ' Elapsed time is logged as minutes:seconds:hundredths.
                    If ConfigSettings.ActivateMethodTrace Then
                        With oStopWatch
                            .Stop()
                            Logging.TraceLeaveMethods(Me,
                                          $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
                        End With
                        oStopWatch = Nothing
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' Finishes the response on every path with keep-alive off.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Returns the semicolon-joined names, or an empty string for an empty body. Callers split
        ''' on ';' to get the individual names.
        ''' </summary>
        Public Function SendRequest(psTemplateExtension As String) As String

            Logging.TraceEnterMethods(Me)
            Dim sResult As String = ""

            Try
                Dim oWebClient As ExtendedWebClient = GetNewWebClient()


                ' The extension is URL-encoded as UTF-8 and sent as templateextension, the
                ' parameter SendResponse reads.
                Dim oURI As Uri = New Uri(GetURI.ToString &
                                  "&templateextension=" & HttpUtility.UrlEncode(psTemplateExtension,
                                                                        Encoding.UTF8))

                Dim baJsonString() As Byte = oWebClient.DownloadData(oURI)
                If baJsonString.Length > 0 Then
                    sResult = Encoding.UTF8.GetString(baJsonString)
                End If

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMessage As String = WebUtility.HtmlDecode(oResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' A prefixed non-INF message loses its prefix, an INF message stays whole, and any
                ' other message gets the status code appended. The WebException is kept as the
                ' inner exception.
                Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
               IIf(Left(sMessage, 3).ToUpper <> "INF",
                   Mid(sMessage, 5),
                   sMessage),
               sMessage & $" (status={oResponse.StatusCode.ToString})").ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try

            Return sResult

        End Function

    End Class
End Namespace
