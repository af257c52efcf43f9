Imports System.IO
Imports System.Net
Imports ASCommon
Imports auditDAO.Records
Imports System.Text
Imports System.Web
Imports ServiceInterchanger.Interchangers.Common
Imports NLog

Namespace Net.Complex

    ''' <summary>
    ''' Client side of the assessment download. It saves the file to a local path and builds the
    ''' lock chain covering that assessment.
    ''' </summary>
    Public Class DownloadAssessmentWC
        Inherits BaseInterchangerComplex


        ''' <summary>
        ''' The logger is shared by all instances, and the moLogger override returns it, so the
        ''' error and info entries written in SendResponse go to this class's logger.
        ''' </summary>
        Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger

#Region " *** Override ***"

        Protected Overrides ReadOnly Property moLogger As Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DownloadAssessment"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                ' GET with no request body means every input reaches SendResponse through the URL
                ' query string, which SendRequest builds by appending id and lockowner.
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

        ''' <summary>
        ''' The chain holds two locks under the same owner, duration and user: one on the assessment
        ''' record and one on its file in the assessments folder.
        ''' </summary>
        Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poAssessmentGuid As Guid) As ICLockChain
            ' Both locks take oLockChain.OwnerID rather than poLockOwner directly, so they share
            ' whatever owner the chain holds.
            Dim oLockChain As New ICLockChain(poLockOwner)
            With oLockChain.Locks
                .Add(New ICAssessmentRecordLock(oLockChain.OwnerID,
                                    poAssessmentGuid,
                                     Interchanger.PerformanceFactor,
                                    pdDuration,
                                    psWinUser))
                ' The file name comes from GetAssessmentFilename, the same call SendResponse uses
                ' to find the file it sends, so the file lock and the delivered file refer to the
                ' same name.
                .Add(New ICFileLock(
                        oLockChain.OwnerID,
                        Interchanger.TargetFolders.AssessmentsFolder,
                        GetAssessmentFilename(poAssessmentGuid),
                        Interchanger.PerformanceFactor,
                        pdDuration,
                        psWinUser))
            End With

            Return oLockChain
        End Function

        Public Overrides Function RequestDuration() As Double
            ' Far longer than the lock actions, which return 0.01 to 0.02.
            Return 60
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region

        ''' <summary>
        ''' Sends the locked assessment file &lt;id&gt;.aec as it is stored.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            ' The timer exists only when method tracing is on, and the Finally block checks the
            ' same setting before stopping it. If tracing is off, loTimer stays Nothing and is
            ' never touched.
            Dim loTimer As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                loTimer = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me)
            End If
            ' The new request ID is handed to the base checks and removed from the request queue
            ' in the Finally block, whether the response succeeds or fails.
            Dim loRequestID As Guid = Guid.NewGuid

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

                Dim loQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                ' If "id" is missing or is not a valid GUID, Guid.Parse throws. The Catch block
                ' then turns that into a 500 response carrying the parse error text.
                Dim loAssessmentID As Guid = Guid.Parse(loQuery("id"))

                Dim loAssessmentRecord As AssessmentsRecord = SelectAssessmentRecord(loAssessmentID)
                If loAssessmentRecord Is Nothing Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", loAssessmentID))
                End If

                ' The chain is rebuilt from the caller's lockowner and winuser query values with a
                ' duration of 0. ThrowExceptionOnMissingLocks then receives the same two locks
                ' that GetLockChain describes for this assessment.
                ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loQuery("lockowner")), loQuery("winuser"), 0, loAssessmentID))

                Dim lsFQAssessmentFile As String = Path.Combine(Interchanger.AssessmentsFolder, GetAssessmentFilename(loAssessmentID))
                If Not File.Exists(lsFQAssessmentFile) Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", GetAssessmentFilename(loAssessmentID), loAssessmentRecord.Name))
                End If

                ' The whole file is read into memory before anything is written. The exact byte
                ' count can then be set as ContentLength64, with chunking off, so the client
                ' receives a response of fixed length.
                Dim lyFile As Byte() = File.ReadAllBytes(lsFQAssessmentFile)
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = lyFile.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(lyFile, 0, lyFile.Length)
                    .OutputStream.Dispose()
                End With

            Catch ex As Exception
                ' Messages follow a three-letter prefix plus underscore (Mid is 1-based, so
                ' position 4 is the underscore). For example, "INF_Busy" is logged as info "Busy",
                ' "ERR_x" is logged as error "x", and any other message is logged as an error
                ' together with the exception.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim lsMessage As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", lsMessage)
                    Else
                        moLogger.Error("SendResponse: {0}", lsMessage)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    ' The full message, prefix included, goes HTML-encoded into the status
                    ' description. SendRequest decodes it and applies the same prefix rules on the
                    ' client side.
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Queue removal and trace logging sit in their own Try, so a failure there is only
                ' logged and the response below is still closed.
                Try
                    DeleteFromRequestQueue(loRequestID)
                    If ConfigSettings.ActivateMethodTrace Then
                        loTimer.Stop()
                        Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loTimer.Elapsed.ToString("mm\:ss\:ff")))
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                With poContext.Response
                    .OutputStream.Dispose()
                    ' Keep-alive is turned off before Close, so the connection is not reused after
                    ' this single download.
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Downloads the assessment identified by poAssessmentGuid to psSavePath, sending
        ''' poLockOwner so the server can check that locks held by that owner cover the assessment.
        ''' </summary>
        Public Sub SendRequest(poLockOwner As Guid, poAssessmentGuid As Guid, psSavePath As String)

            Logging.TraceEnterMethods(Me)

            Try
                Dim oWebClient As ExtendedWebClient = GetNewWebClient()

                ' Parameters are appended with "&", so GetURI must already end in a query string.
                ' Both GUIDs are URL-encoded as UTF-8.
                Dim oURI As Uri = New Uri(GetURI.ToString &
                                  "&id=" & HttpUtility.UrlEncode(poAssessmentGuid.ToString,
                                                                 Encoding.UTF8) &
                                  "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString,
                                                                        Encoding.UTF8))

                ' DownloadFile writes the response body straight to psSavePath. A non-success
                ' status raises a WebException with ProtocolError, which the Catch below handles.
                oWebClient.DownloadFile(oURI, psSavePath)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                ' For example, a 500 whose description decodes to "Timeout" becomes "Timeout
                ' (status=InternalServerError)", because the HttpStatusCode enum's ToString gives
                ' its member name.
                Dim sMessage As String = WebUtility.HtmlDecode(oResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' An ERR_ prefix is stripped, an INF_ message is kept whole and unprefixed
                ' messages get the status code appended. Other WebExceptions pass through
                ' untranslated.
                Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
               IIf(Left(sMessage, 3).ToUpper <> "INF",
                   Mid(sMessage, 5),
                   sMessage),
               sMessage & $" (status={oResponse.StatusCode.ToString})").ToString, ex)
            Finally
                ' Here the leave trace runs unconditionally, matching the unconditional enter
                ' trace, whereas SendResponse traces only when ActivateMethodTrace is set.
                Logging.TraceLeaveMethods(Me)
            End Try

        End Sub

    End Class
End Namespace
