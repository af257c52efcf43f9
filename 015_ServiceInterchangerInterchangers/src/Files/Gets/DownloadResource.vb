Imports System.Net
Imports System.Web
Imports ASCommon
Imports ASCommon.Logging
Imports ServiceInterchanger.Interchangers.Common
Imports System.IO

Namespace Files.Gets
    Public Class DownloadResource
        Inherits Interchanger

        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

#Region "Public Interface"

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "DownloadResource"
            End Get
        End Property

        ''' <summary>
        ''' The Get returns the value assigned to the property's own name.
        ''' </summary>
        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                RequestMethodType = InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                RequestContentType = InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                ResponseContentType = InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 2.0
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            ' Returns True for this action, while the office-template actions return False. The
            ' other settings match DownloadOfficeTemplate.
            Return True
        End Function

        ''' <summary>
        ''' Returns a file from ResourcesFolder, chosen by the resourcefilename query value, as an
        ''' octet-stream attachment. Any exception is turned into a 500 status, and Finally always
        ''' closes the response.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            ' Created only when method tracing is enabled, and read in Finally only under the same
            ' flag.
            Dim voStopWatch As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                voStopWatch = Stopwatch.StartNew()
                Logging.TraceEnterMethods(Me, "")
            End If
            Dim loGuid As Guid = Guid.NewGuid
            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, loGuid, pdMaxRequestDuration)

                ' Decodes the encoding applied by SendRequest; a plus sign comes back as a space.
                Dim vsQueryParams = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' A missing resourcefilename yields Nothing, so Path.Combine throws and the
                ' request ends as a 500. An absolute name replaces ResourcesFolder, which is why
                ' IsInsideFolder checks the combined path.
                Dim vsFQFilename As String = IO.Path.Combine(Interchanger.ResourcesFolder, vsQueryParams("resourcefilename"))

                With poContext.Response
                    ' The OK status is already set, so a rejected or nonexistent file produces 200
                    ' with nothing written.
                    .StatusCode = HttpStatusCode.OK
                    If IsInsideFolder(Interchanger.ResourcesFolder, vsFQFilename) AndAlso IO.File.Exists(vsFQFilename) Then
                        Dim arrBytes As Byte() = IO.File.ReadAllBytes(vsFQFilename)
                        .AddHeader("Content-disposition", "attachment; filename=" + HttpUtility.UrlEncode(vsFQFilename, System.Text.Encoding.UTF8))
                        .ContentType = "application/octet-stream"
                        .ContentLength64 = arrBytes.Length
                        ' The body length is sent up front instead of using chunked encoding.
                        .SendChunked = False
                        .OutputStream.Write(arrBytes, 0, arrBytes.Length)
                        .OutputStream.Dispose()
                    End If
                End With
            Catch ex As Exception
                ' Tests for a three-letter prefix followed by an underscore. With the prefix "INF"
                ' the rest is logged at Info level, with any other prefix at Error level, and
                ' unprefixed messages are logged with the full exception. For example, "INF_Queue
                ' full" logs "Queue full" as Info.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim vsMsg As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", vsMsg)
                    Else
                        moLogger.Error("SendResponse: {0}", vsMsg)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If
                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    ' The encoded message keeps its prefix so that the client can classify it.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' A failure while tracing is logged here rather than escaping, so the close below
                ' still runs.
                Try
                    If ConfigSettings.ActivateMethodTrace Then
                        With voStopWatch
                            .Stop()
                            ' Elapsed time is shown as minutes:seconds:hundredths, e.g. 65.25
                            ' seconds gives [01:05:25].
                            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
                        End With
                        voStopWatch = Nothing
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                'we must always close the output stream
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Downloads a resource to psFQDownloadFile, sending only its file name in the query. The
        ''' query string from GetURI is extended with "&amp;", so it must already contain one.
        ''' </summary>
        Public Sub SendRequest(psFQDownloadFile As String)
            Logging.TraceEnterMethods(Me, "")
            Try
                Dim oClient As ExtendedWebClient = GetNewWebClient()
                Dim loURI As Uri = New Uri(GetURI.ToString & "&resourcefilename=" + HttpUtility.UrlEncode(Path.GetFileName(psFQDownloadFile), System.Text.Encoding.UTF8))
                oClient.DownloadFile(loURI, psFQDownloadFile)
            Catch objException As WebException When objException.Status = WebExceptionStatus.ProtocolError
                Dim objResponse As HttpWebResponse = objException.Response
                ' The status description arrives HTML-encoded; it is decoded, and <br> becomes
                ' CRLF.
                Dim vsMessage As String = WebUtility.HtmlDecode(objResponse.StatusDescription).Replace("<br>", vbCrLf)

                ' "ERR_Missing file" becomes "Missing file", "INF_Busy" stays "INF_Busy", and
                ' "Boom" with a 500 becomes "Boom (status=InternalServerError)". The WebException
                ' is kept as the inner exception.
                Throw New Exception(IIf(Mid(vsMessage, 4, 1) = "_", IIf(Left(vsMessage, 3).ToUpper <> "INF", Mid(vsMessage, 5), vsMessage), String.Format("{0} (status={1})", vsMessage, objResponse.StatusCode.ToString)).ToString, objException)
            Finally
                Logging.TraceLeaveMethods(Me, "")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Normalises both paths with GetFullPath and requires the file path to begin with the
        ''' folder plus a trailing separator. For example, with the folder D:\Res, the path
        ''' D:\Res\..\x.txt resolves to D:\x.txt and is rejected. An empty folder resolves to the
        ''' current directory, and the comparison is case-insensitive.
        ''' </summary>
        Private Shared Function IsInsideFolder(psFolder As String, psFQFilename As String) As Boolean
            Dim vsBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
            If Not vsBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                vsBase &= IO.Path.DirectorySeparatorChar.ToString()
            End If
            Dim vsFull As String = IO.Path.GetFullPath(psFQFilename)
            Return vsFull.StartsWith(vsBase, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
