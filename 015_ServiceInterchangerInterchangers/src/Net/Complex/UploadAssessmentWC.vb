' Moves an assessment working-copy file between client and server over HTTP. On the server,
' SendResponse runs the base checks and takes idassessment from the query string. It writes the
' raw request body into TempFolder as that id plus msAssessmentWCFileExtension, then increments
' the assessment record's SyncChangesTotal. Errors become a 500 whose StatusDescription carries
' the message, optionally led by a three-letter code and underscore such as INF_ or ERR_; that
' code also picks the log level. On the client, SendRequest posts a local file's bytes with
' idassessment in the query and turns an HTTP error response back into an exception, stripping the
' code unless it is INF.
Imports auditDAO
Imports auditDAO.Records
Imports ASCommon
Imports ASCommon.ConfigSettings
Imports ServiceInterchanger.Interchangers.Common
Imports ServiceInterchanger.Interchangers.Net.Simple.Gets
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Net.Complex
    Public Class UploadAssessmentWC
        Inherits BaseInterchangerComplex

        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "UploadAssessmentWC"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        ''' <summary>
        ''' With FILE in and NONE out, the request body is the raw file bytes and success is
        ''' signalled only by status 200 with an empty body.
        ''' </summary>
        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.FILE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property

        ''' <summary>
        ''' Hints read by the base class; this upload reports 2 and 0.15, well above the 0.5 and
        ''' 0.01 of most read-all gets.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 2
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function

        ''' <summary>
        ''' True here, while every read-all get returns False.
        ''' </summary>
        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Every path ends in the Finally, which dequeues uuid and closes the response; success
        ''' leaves 200, failure sets 500 with the message in StatusDescription.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)

            Dim loStopWatchTrace As Stopwatch = Nothing
            If ActivateMethodTrace Then
                loStopWatchTrace = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me)
            End If

            ' A new value for each request; the same uuid goes to the base checks and later to
            ' DeleteFromRequestQueue, so both refer to this one request.
            Dim uuid As Guid = Guid.NewGuid()
            Dim lsIdAssessment As String = ""

            Try
                ' --- check BasicCriteria for actions ---
                ThrowExceptionOnInvalidBaseChecks(poContext, uuid, pdMaxRequestDuration)

                ' --- get param ---
                lsIdAssessment = HttpUtility.UrlDecode(HttpUtility.ParseQueryString(poContext.Request.Url.Query,
                                                                                   Encoding.UTF8)("idassessment"))
                Dim lsFQWorkingcopyFile As String =
                        Path.Combine(TempFolder, lsIdAssessment & msAssessmentWCFileExtension)
                ' An idassessment containing ".." or a rooted path makes Path.Combine resolve
                ' outside TempFolder. This check rejects it before anything is written. The ERR_
                ' prefix sends the message to the Error log below.
                If Not IsInsideFolder(TempFolder, lsFQWorkingcopyFile) Then
                    Throw New Exception(String.Format("ERR_Ungültige Prüfungs-ID '{0}'", lsIdAssessment))
                End If
                ' --- get rawrequest and create file ---
                Try
                    ' ContentLength64 sets how many bytes are read, and the whole body is held in
                    ' memory before the file is opened.
                    Dim lyBuffer As Byte() = New BinaryReader(poContext.Request.InputStream()).ReadBytes(CInt(poContext _
                            .Request.ContentLength64))
                    ' FileMode.Create truncates an older file only now that the body is read, so a
                    ' failed upload keeps the old file.
                    ' FileShare.None makes a second concurrent upload of the same id fail with
                    ' IOException, which is then reported as "being uploaded by another user".
                    Using loStreamFile As New FileStream(lsFQWorkingcopyFile, FileMode.Create,
                                                         FileAccess.Write,
                                                         FileShare.None)
                        loStreamFile.Write(lyBuffer, 0, lyBuffer.Length)

                        moLogger.Debug("SendResponse.FILE WRITTEN: AssessmentWorkingcopyFile '{0}'", lsFQWorkingcopyFile)
                    End Using
                    ' Update SyncChanges
                    Dim loAssessmentRecord As AssessmentsRecord = SelectAssessmentRecord(lsIdAssessment)
                    ' When no record exists for the id, the file is kept, no counter changes and
                    ' the response is still 200.
                    If loAssessmentRecord IsNot Nothing Then
                        ' Runs after the file is written, so a failure here still gives a 500
                        ' although the new working copy is already on disk.
                        loAssessmentRecord.SyncChangesTotal += 1
                        UpdateAssessmentRecord(loAssessmentRecord)
                    End If


                Catch ex As Exception
                    ' Exact type comparisons rather than TypeOf, so only these three types get the
                    ' "uploaded by another user" message; other IOException subclasses fall
                    ' through to the generic message.
                    If ex.[GetType]() Is GetType(IOException) OrElse ex.[GetType]() Is GetType(UnauthorizedAccessException) OrElse ex.[GetType]() Is GetType(FileNotFoundException) Then
                        moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
                        Throw New Exception(String.Format(
                                                "INF_Die Prüfungsdatei '{0}' wird gerade von einem anderen Benutzer hochgeladen",
                                                lsIdAssessment & msAssessmentWCFileExtension))
                    End If
                    ' Any other failure becomes INF_ plus the exception type name and message,
                    ' e.g. "INF_ArgumentException …", so the outer Catch logs it at Info level.
                    Throw New Exception(String.Format("INF_{0} {1}", ex.[GetType]().Name, ex.Message))
                End Try

                ' "everythings fine"
                poContext.Response.StatusCode = 200

            Catch ex As Exception

                ' Mid is 1-based: for "ERR_Ungültige…" character 4 is "_", lsMsg starts at
                ' character 5, and the first three letters choose Info (INF in any case) or Error.
                ' A message without this shape is logged together with the full exception.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim lsMsg As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", lsMsg)
                    Else
                        moLogger.Error("SendResponse: {0}", lsMsg)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    ' The whole message, code included, goes out HTML-encoded; SendRequest decodes
                    ' it and strips the code on the client.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Has its own Try, so a failure while dequeuing or tracing is only logged and the
                ' response below is still closed.
                Try
                    ' --- mark as done ---
                    DeleteFromRequestQueue(uuid)

                    If ActivateMethodTrace Then
                        With loStopWatchTrace
                            .Stop()
                            ' Elapsed is formatted as minutes:seconds:hundredths; 1.25 s gives
                            ' "00:01:25".
                            Logging.TraceLeaveMethods(Me, $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
                        End With
                        loStopWatchTrace = Nothing
                    End If

                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' http://stackoverflow.com/questions/3980250/httplistener-seems-to-cache-responses-even-if-not-told-to
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Resolves both paths to full form and tests the prefix case-insensitively; an empty
        ''' folder means the current directory. The trailing separator stops a sibling folder with
        ''' the same leading name from passing: base "C:\Temp\" rejects "C:\TempX\a.tmp", which
        ''' "C:\Temp" alone would accept.
        ''' </summary>
        Private Shared Function IsInsideFolder(psFolder As String, psFile As String) As Boolean
            Dim lsBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
            If Not lsBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                lsBase &= Path.DirectorySeparatorChar
            End If
            Return Path.GetFullPath(psFile).StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Reads the entire file into memory and POSTs it. GetURI() must already carry a query
        ''' string, since the parameters are appended with "&amp;". The Guid goes out in its default
        ''' hyphenated form, which the server turns into the file name.
        ''' </summary>
        Public Sub SendRequest(psFQUploadFile As String, poIdAssessment As Guid)

            Logging.TraceEnterMethods(Me)
            Try

                ' --- getnew webclient ---
                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim lyData As Byte() = File.ReadAllBytes(psFQUploadFile)
                Dim loUri As New Uri(
                        GetURI().ToString & "&filename=" & HttpUtility.UrlEncode(Path.GetFileName(psFQUploadFile),
                                                                                 Encoding.UTF8) & "&idassessment=" &
                        HttpUtility.UrlEncode(poIdAssessment.ToString, Encoding.UTF8))

                loWebClient.UploadData(loUri, "POST", lyData)

            Catch loWexc As WebException When loWexc.Status = WebExceptionStatus.ProtocolError

                Dim loHttpWebResp As HttpWebResponse = loWexc.Response
                Dim lsStatusMessage As String = WebUtility.HtmlDecode(loHttpWebResp.StatusDescription).Replace("<br>", vbCrLf)
                ' "ERR_Ungültige Prüfungs-ID" becomes "Ungültige Prüfungs-ID", and "INF_…" is kept
                ' whole with its code. A message without a code gets the status appended, e.g. "
                ' (status=InternalServerError)" for the server's 500. The WebException is kept as
                ' the InnerException.
                Throw New Exception(IIf(Mid(lsStatusMessage, 4, 1) = "_",
                                        IIf(Left(lsStatusMessage, 3).ToUpper <> "INF", Mid(lsStatusMessage, 5),
                                       lsStatusMessage),
                                       lsStatusMessage & $" (status={loHttpWebResp.StatusCode.ToString})").ToString,
                    loWexc)

            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Sub


    End Class
End Namespace
