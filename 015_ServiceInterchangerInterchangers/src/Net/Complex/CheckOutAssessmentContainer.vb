Imports System.Net
Imports ServiceInterchanger.Interchangers.Common
Imports AuditHandler
Imports auditDAO.Records
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports AEZip
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports ASCommon

Namespace Net.Complex
    ''' <summary>
    ''' Serves the GET action "CheckOutAssessmentContainer" and answers with the bytes of a prepared
    ''' assessment container file; SendRequest is the client side, which fetches that file into a
    ''' local path.
    ''' </summary>
    Public Class CheckOutAssessmentContainer
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "CheckOutAssessmentContainer"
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

        ''' <summary>
        ''' Builds the two locks a checkout needs for one assessment: a record lock and a file lock
        ''' on the assessment file in the assessments folder. Both are owned by poLockOwner and
        ''' built from PerformanceFactor, pdDuration and psWinUser. SendResponse builds this chain
        ''' only to check it, so the caller must already hold both locks under the same owner GUID.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid _
                                   , ByVal psWinUser As String _
                                   , ByVal pdDuration As Double _
                                   , ByVal poAssessmentGuid As Guid) As ICLockChain
            GetLockChain = New ICLockChain(poLockOwner)
            With GetLockChain.Locks
                .Add(New ICAssessmentRecordLock(GetLockChain.OwnerID, poAssessmentGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(GetLockChain.OwnerID, TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
        End Function

        ''' <summary>
        ''' Checkout's figures of 60 and 0.15 are far above DeleteAssessment's 2 and 0.1 and Logon's
        ''' 0.02 and 0.01.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 60
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function


        ''' <summary>
        ''' True only here; DeleteAssessment and Logon return False.
        ''' </summary>
        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Sends a copy of the locked assessment container made ready for work outside the
        ''' service: it carries the current assessment record, the user tables, the assessment's
        ''' user rows and the time entries of the requesting Windows login. The stored file is left
        ''' as it is.
        ''' </summary>
        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            ' loTimer stays Nothing when method tracing is off, and the Finally block uses it only
            ' under the same setting.
            Dim loTimer As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                loTimer = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me)
            End If
            Dim loRequestID As Guid = Guid.NewGuid
            ' Starts empty, so File.Exists in the Finally block is false and nothing is deleted
            ' when the request fails before the temporary copy exists.
            Dim lsFQCheckOutFile As String = ""

            Try
                ' The same request ID is removed from the request queue in the Finally block,
                ' whatever the outcome.
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

                Dim loQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                ' A missing or malformed id makes Guid.Parse throw, which ends in the 500 branch
                ' below with the exception's own message.
                Dim loAssessmentID As Guid = Guid.Parse(loQuery("id"))
                Dim lsWinUser As String = loQuery("winuser")

                Dim loAssessmentRecord As AssessmentsRecord = SelectAssessmentRecord(loAssessmentID)
                If loAssessmentRecord Is Nothing Then
                    ' A three-letter prefix plus underscore, such as "ERR_", is cut off when the
                    ' Catch block logs the message, and the client's SendRequest drops any prefix
                    ' other than "INF".
                    Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", loAssessmentID))
                End If

                ' Fails unless the lock owner from the query already holds both locks of
                ' GetLockChain. This check comes after the record lookup, so an unknown assessment
                ' is reported before a missing lock.
                ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loQuery("lockowner")), lsWinUser, 0, loAssessmentID))

                Dim lsFQAssessmentFile As String = Path.Combine(Interchanger.AssessmentsFolder, GetAssessmentFilename(loAssessmentID))
                If Not File.Exists(lsFQAssessmentFile) Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", GetAssessmentFilename(loAssessmentID), loAssessmentRecord.Name))
                End If

                ' Each request works on its own copy, named by a fresh GUID in the temp folder, so
                ' concurrent checkouts of the same assessment do not write to one file.
                lsFQCheckOutFile = Path.Combine(Interchanger.TempFolder, Guid.NewGuid.ToString & ".aec")
                File.Copy(lsFQAssessmentFile, lsFQCheckOutFile, True)
                moLogger.Debug("SendResponse.COPIED: Assessment '{0}' to CheckOutFile '{1}'", lsFQAssessmentFile, lsFQCheckOutFile)

                ' The container is loaded from the temporary copy and saved back to it, so the
                ' added records end up only in the file that is sent.
                Dim loContainer As New Container
                loContainer.LoadContainer(False, lsFQCheckOutFile, True, Nothing)
                loContainer.AssessmentRecord = loAssessmentRecord
                CopyUserTablesIntoContainer(loContainer)
                loContainer.AssessmentUserRelationRecords = SelectAssessmentUserRecords(loAssessmentID.ToString)
                loContainer.TimeEntryRecords = SelectContainerTimeEntries4CheckOut(loAssessmentID, lsWinUser)
                loContainer.SaveContainer(False, Nothing, True, True, False)
                loContainer = Nothing

                ' The whole saved file is read into memory and sent in one write with an exact
                ' Content-Length instead of chunked transfer.
                Dim lyFile As Byte() = File.ReadAllBytes(lsFQCheckOutFile)
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = lyFile.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(lyFile, 0, lyFile.Length)
                    .OutputStream.Dispose()
                End With

                moLogger.Info("SendResponse: ASSESSMENT '{0}' CHECKED OUT BY '{1}'", loAssessmentRecord.Name, lsWinUser)

            Catch ex As Exception
                ' Messages of the form "XXX_text" are split at the fourth character. "INF_..." is
                ' logged as information and any other prefix as an error, both without the first
                ' four characters; other messages are logged with the exception. Example:
                ' "ERR_Prüfungsdatei 'f' (A) nicht gefunden" logs "Prüfungsdatei 'f' (A) nicht
                ' gefunden" as an error.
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
                    .StatusCode = 500
                    ' The full message, prefix included, reaches the client as the HTML-encoded
                    ' status description of the 500 response, where SendRequest decodes it.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                Try
                    ' Removes the temporary copy on success and failure alike; errors here are
                    ' only logged, so the response is still closed below.
                    If File.Exists(lsFQCheckOutFile) Then File.Delete(lsFQCheckOutFile)
                    DeleteFromRequestQueue(loRequestID)
                    If ConfigSettings.ActivateMethodTrace Then
                        loTimer.Stop()
                        Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loTimer.Elapsed.ToString("mm\:ss\:ff")))
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' The response is closed with keep-alive off on every path, also after the success
                ' branch has already written and disposed the output stream.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Client side: asks the service for the checkout file of poAssessmentGuid under
        ''' poLockOwner and lets the web client write the response body to psSavePath.
        ''' </summary>
        Public Sub SendRequest(ByVal poLockOwner As Guid _
                             , ByVal poAssessmentGuid As Guid _
                             , ByVal psSavePath As String)
            Logging.TraceEnterMethods(Me)
            Try
                Dim oWC As ExtendedWebClient = GetNewWebClient()
                Dim oURL As Uri = New Uri(GetURI().ToString _
                                        & "&id=" & HttpUtility.UrlEncode(poAssessmentGuid.ToString, System.Text.Encoding.UTF8) _
                                        & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8) _
                                    )
                oWC.DownloadFile(oURL, psSavePath)
            Catch ex As WebException When TypeOf ex Is WebException AndAlso ex.Status = WebExceptionStatus.ProtocolError
                Dim oWebResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                ' Undoes the server's EncodeHTML and turns "<br>" into line breaks before the
                ' prefix is examined.
                Dim sUserText As String = WebUtility.HtmlDecode(oWebResponse.StatusDescription).Replace("<br>", vbCrLf)
                ' A non-INF prefix is dropped, an "INF_" text is kept whole so the caller can
                ' still see it as information, and text without a prefix gets the status appended.
                ' Example: "ERR_Prüfungsdatensatz 'g' nicht gefunden" becomes "Prüfungsdatensatz
                ' 'g' nicht gefunden", and "Boom" becomes "Boom (status=InternalServerError)".
                Throw New Exception(IIf(Mid(sUserText, 4, 1) = "_", IIf(Left(sUserText, 3).ToUpper <> "INF", Mid(sUserText, 5), sUserText), sUserText & String.Format(" (status={0})", oWebResponse.StatusCode.ToString)).ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Sub

    End Class
End Namespace
