Imports System.Net
Imports System.Web
Imports AuditHandler
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    ''' <summary>
    ''' Serves the GET action "DeleteAssessment". The response has no body, so success and failure
    ''' differ only by status 200 or 500 and its description.
    ''' </summary>
    Public Class DeleteAssessment
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DeleteAssessment"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property

        ''' <summary>
        ''' Same record lock as the checkout chain, but the lock on the same assessment file is an
        ''' ICFileLockIfExists instead of an ICFileLock.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid _
                                   , ByVal psWinUser As String _
                                   , ByVal pdDuration As Double _
                                   , ByVal poAssessmentGuid As Guid) As ICLockChain
            GetLockChain = New ICLockChain(poLockOwner)
            With GetLockChain.Locks
                .Add(New ICAssessmentRecordLock(GetLockChain.OwnerID, poAssessmentGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLockIfExists(GetLockChain.OwnerID, TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
        End Function

        ''' <summary>
        ''' With 2, 0.1 and no busy info, this request is rated far below the checkout's 60, 0.15
        ''' and True.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 2
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.1
        End Function


        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Deletes the assessment file and the assessment record with its user, user group and
        ''' external reference rows, as UninstallTemplateContainer does for templates: without a
        ''' record there is nothing to delete and the answer is still 200, and the locks are checked
        ''' also when the file is already gone.
        ''' </summary>
        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim loswAction As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then loswAction = Stopwatch.StartNew : Logging.TraceEnterMethods(Me, "")

            Dim loRequestGuid As Guid = Guid.NewGuid()

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestGuid, pdMaxRequestDuration)

                Dim loParameters As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' The assessment ID must parse as a GUID in the next lines. A missing or malformed
                ' value throws before any lock or record is touched and ends in the outer Catch as
                ' a 500 with the exception's own message.
                Dim lsAssessmentID As String = HttpUtility.UrlDecode(loParameters("assessmentid"))
                Dim lsFQAssessmentFile As String = IO.Path.Combine(Interchanger.AssessmentsFolder, GetAssessmentFilename(Guid.Parse(lsAssessmentID)))

                Dim loAssessmentRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentID))
                ' Without a record nothing is checked or deleted, so an assessment file lying in
                ' the folder without a record stays there.
                If Not loAssessmentRecord Is Nothing Then
                    Try
                        Dim lsWinUser As String = HttpUtility.UrlDecode(loParameters("winuser"))
                        Dim lsLockOwner As String = HttpUtility.UrlDecode(loParameters("lockowner"))
                        ' The lock check comes before any deletion, so a missing lock stops the
                        ' request with nothing removed.
                        ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(lsLockOwner), lsWinUser, 0.0, Guid.Parse(lsAssessmentID)))

                        ' The file goes first, so if it cannot be deleted, no database row is
                        ' touched. Once the file is gone, a later failure in the row deletions
                        ' leaves the file deleted and the remaining rows in place.
                        If IO.File.Exists(lsFQAssessmentFile) Then
                            IO.File.Delete(lsFQAssessmentFile)
                        End If

                        ' Dependent rows (users, user groups, external references) are deleted
                        ' before the assessment record itself.
                        DeleteAssessmentUsers(SelectAssessmentUserRecords(lsAssessmentID))
                        DeleteAssessmentUsergroups(SelectAssessmentUserGroupRecords(lsAssessmentID))
                        DeleteExternalReferences(SelectExternalReferences(loAssessmentRecord.ID))
                        DeleteAssessmentRecord(loAssessmentRecord)

                        moLogger.Info("SendResponse: ASSESSMENT '{0}' DELETED ({1})", loAssessmentRecord.Name, lsFQAssessmentFile)

                    Catch ex As Exception
                        ' Matches these exact types only, so subclasses such as
                        ' FileNotFoundException fall through to the generic branch. A matching
                        ' failure becomes an INF message saying the assessment is being worked on.
                        If ex.GetType Is GetType(IO.IOException) OrElse ex.GetType Is GetType(UnauthorizedAccessException) Then
                            moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
                            Throw New Exception(String.Format("INF_Die Prüfung '{0}' ist in Bearbeitung", loAssessmentRecord.Name))
                        ElseIf Left(ex.Message, 3).ToUpper = "INF" Then
                            Throw
                        Else
                            ' Any other failure is wrapped as information with its type name. For
                            ' example, a malformed lockowner gives "INF_FormatException" followed
                            ' by the parse message, which the outer Catch logs at info level and
                            ' returns as a 500 description.
                            Throw New Exception(String.Format("INF_{0} {1}", ex.GetType.Name, ex.Message))
                        End If
                    End Try
                End If

                ' Also reached when no record exists, so 200 does not mean something was deleted.
                poContext.Response.StatusCode = 200

            Catch ex As Exception
                ' Text after the fourth character is logged, at info level for "INF" and as an
                ' error for any other prefix; messages without the pattern are logged with the
                ' exception.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim lsErrMessage = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", lsErrMessage)
                    Else
                        moLogger.Error("SendResponse: {0}", lsErrMessage)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    ' The prefixed message reaches the client HTML-encoded in the status
                    ' description, and SendRequest keeps INF texts whole.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                Try
                    ' The queue entry for this request's GUID is removed on every path; failures
                    ' here are logged and do not keep the response from being closed.
                    DeleteFromRequestQueue(loRequestGuid)
                    If ConfigSettings.ActivateMethodTrace Then loswAction.Stop() : Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loswAction.Elapsed.ToString("mm\:ss\:ff"))) : loswAction = Nothing
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try

                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Client side: sends assessmentid and lockowner and discards the empty body. Returning
        ''' without an exception means the server answered 200, which includes the case of an
        ''' unknown assessment.
        ''' </summary>
        Public Sub SendRequest(ByVal poLockOwner As Guid, ByVal poAssessmentID As Guid)
            Logging.TraceEnterMethods(Me)
            Dim sAssessmentID As String = poAssessmentID.ToString
            Try
                Dim oWC As ExtendedWebClient = GetNewWebClient()
                Dim oURL As Uri = New Uri(GetURI().ToString _
                                        & "&assessmentid=" & HttpUtility.UrlEncode(sAssessmentID, System.Text.Encoding.UTF8) _
                                        & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8) _
                                    )
                oWC.DownloadString(oURL.ToString)
            Catch ex As WebException When TypeOf ex Is WebException AndAlso ex.Status = WebExceptionStatus.ProtocolError
                Dim oWebResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sUserText As String = WebUtility.HtmlDecode(oWebResponse.StatusDescription).Replace("<br>", vbCrLf)
                ' Same message rule as the checkout client: non-INF prefixes are dropped, "INF_Die
                ' Prüfung 'A' ist in Bearbeitung" stays whole, and unprefixed text gets "
                ' (status=InternalServerError)" appended.
                Throw New Exception(IIf(Mid(sUserText, 4, 1) = "_", IIf(Left(sUserText, 3).ToUpper <> "INF", Mid(sUserText, 5), sUserText), sUserText & String.Format(" (status={0})", oWebResponse.StatusCode.ToString)).ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Sub

    End Class
End Namespace
