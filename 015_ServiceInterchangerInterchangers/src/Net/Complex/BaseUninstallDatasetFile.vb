Imports System.IO
Imports System.Net
Imports System.Web
Imports ASCommon
Imports ASCommon.Logging
Imports auditDAO.Queries
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    Public MustInherit Class BaseUninstallDatasetFile
        Inherits BaseInterchangerComplex

        ''' <summary>
        ''' Shared by all instances of this class and handed to the base class through the moLogger
        ''' override, so every log line from the subclasses appears under this class's logger name.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger() As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        ''' <summary>
        ''' Appended to the dataset ID to form the file name, both for the file lock in GetLockChain
        ''' and for the path deleted in SendResponse, so the two must agree.
        ''' </summary>
        Public MustOverride ReadOnly Property FileExtension As String

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property

        ''' <summary>
        ''' Builds a chain owned by poLockOwner with a lock on the dataset record and a lock on the
        ''' dataset file that applies only if the file exists; both locks share the owner,
        ''' PerformanceFactor, duration and Windows user.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poDatasetID As Guid) As ICLockChain
            Dim iLockChain As New ICLockChain(poLockOwner)
            With iLockChain.Locks
                .Add(New ICDatasetRecordLock(iLockChain.OwnerID, poDatasetID, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLockIfExists(iLockChain.OwnerID, TargetFolders.DatasetsFolder, GetDatasetFilename(poDatasetID, FileExtension), PerformanceFactor, pdDuration, psWinUser))
            End With
            Return iLockChain
        End Function

        ''' <summary>
        ''' Fixed values reported to the base class for this request type, independent of the
        ''' dataset involved.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 1
        End Function
        Public Overrides Function RequestLoad() As Double
            Return 0.05
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Handles the uninstall request by verifying the caller's locks, deleting the dataset file
        ''' and then its record. An unknown dataset ID still yields status 200. Failures become
        ''' status 500 with the message as the description, where an "XXX_" prefix marks the
        ''' severity.
        ''' </summary>
        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim stimeKeeper As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                stimeKeeper = Stopwatch.StartNew
                TraceEnterMethods(Me, "")
            End If

            Dim gID As Guid = Guid.NewGuid()
            Dim sDSID As String = ""
            Try
                ' gID identifies this request; the Finally block removes it from the request queue
                ' whatever happens here.
                ThrowExceptionOnInvalidBaseChecks(poContext, gID, pdMaxRequestDuration)

                Dim Params As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                sDSID = HttpUtility.UrlDecode(Params("actionsetid"))
                Dim sFilePath As String = Path.Combine(DatasetsFolder, sDSID & FileExtension)

                ' When no record matches, nothing is locked or deleted and the code falls through
                ' to status 200.
                Dim oRecord As DatasetsRecord = SelectDatasetRecord(sDSID)
                If oRecord IsNot Nothing Then
                    Try
                        'Lock überprüfen
                        Dim sWinUser As String = HttpUtility.UrlDecode(Params("winuser"))
                        Dim sUser As UsersRecord = SelectUserRecord(sWinUser)
                        Dim sUserName As String = sUser.Name
                        Dim sLockOwner As String = HttpUtility.UrlDecode(Params("lockowner"))
                        ' Duration 0 is passed because the chain is only checked here, not held.
                        ' Guid.Parse throws FormatException for a malformed lockowner or dataset
                        ' ID, which the inner Catch turns into an "INF_FormatException ..."
                        ' message.
                        ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(sLockOwner), sWinUser, 0, Guid.Parse(sDSID)))

                        'Datei löschen
                        If File.Exists(sFilePath) Then
                            ' The file goes before the record, so if deleting the file fails, the
                            ' record stays and the uninstall can be retried.
                            File.Delete(sFilePath)
                        End If

                        'Record löschen
                        DeleteActionsetRecord(oRecord)

                        moLogger.Info("SendResponse: DATASET '{0}' UNINSTALLED ({1})", oRecord.Name, sFilePath)

                    Catch ex As Exception
                        ' The type test is exact, so subclasses not listed, such as
                        ' DirectoryNotFoundException, fall to the last branch instead of this one.
                        If ex.GetType Is GetType(IOException) OrElse
                                ex.GetType Is GetType(UnauthorizedAccessException) OrElse
                                ex.GetType Is GetType(FileNotFoundException) Then
                            moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
                            ' The message reads roughly "the dataset is being processed" and
                            ' carries the INF prefix, so the outer handler logs it as info but
                            ' still answers with status 500.
                            Throw New Exception(String.Format("INF_Das Datenset '{0}' ist in Bearbeitung", oRecord.Name))
                        ElseIf Left(ex.Message, 3).ToUpper = "INF" Then
                            Throw
                        Else
                            Throw New Exception(String.Format("INF_{0} {1}", ex.GetType.Name, ex.Message))
                        End If

                    End Try
                End If

                'return success
                poContext.Response.StatusCode = 200

            Catch ex As Exception
                ' Only file-system errors raised outside the inner block, for example by the
                ' record lookup, are answered with success here.
                If ex.GetType Is GetType(IOException) OrElse
                        ex.GetType Is GetType(UnauthorizedAccessException) OrElse
                        ex.GetType Is GetType(FileNotFoundException) Then
                    moLogger.Error(ex, "SendResponse.IGNOREDCOMPLETLY: {0}", ex.Message)
                    'return success
                    poContext.Response.StatusCode = 200
                Else
                    ' Mid is 1-based. For "INF_Das Datenset..." character 4 is "_", and sMessage
                    ' starts at character 5. The description sent back keeps the full message,
                    ' prefix included.
                    If Mid(ex.Message, 4, 1) = "_" Then
                        Dim sMessage As String = Mid(ex.Message, 5)
                        If Left(ex.Message, 3).ToUpper = "INF" Then
                            moLogger.Info("SendResponse: {0}", sMessage)
                        Else
                            moLogger.Error("SendResponse: {0}", sMessage)
                        End If
                    Else
                        moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                    End If
                    With poContext.Response
                        .StatusCode = 500
                        .StatusDescription = EncodeHTML(ex.Message)
                    End With
                End If

            Finally
                ' Wrapped separately so that a failure in queue cleanup or tracing cannot stop the
                ' response from being closed below.
                Try
                    DeleteFromRequestQueue(gID)
                    If ConfigSettings.ActivateMethodTrace Then
                        With stimeKeeper
                            .Stop()
                            TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
                        End With
                        stimeKeeper = Nothing
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' Immer flushen und den Stream danach zumachen
                With poContext.Response
                    ' Write the HTML content
                    .OutputStream.Dispose()
                    ' Don't forget closing the HTTP connection
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub


        ''' <summary>
        ''' Calls the uninstall endpoint with the dataset ID and lock owner as query parameters and
        ''' ignores the response body. Server-side failures come back as exceptions.
        ''' </summary>
        Public Sub SendRequest(ByVal poLockOwner As Guid, poAssessmentID As Guid)
            TraceEnterMethods(Me, "")

            Dim AssessmentId As String = poAssessmentID.ToString

            Try
                Dim ExtWebClient As ExtendedWebClient = GetNewWebClient()

                ' The parameters are appended with "&" directly to the text of GetURI.
                Dim URI As New Uri(GetURI.ToString & "&actionsetid=" &
                              HttpUtility.UrlEncode(AssessmentId, Text.Encoding.UTF8) & "&lockowner=" &
                              HttpUtility.UrlEncode(poLockOwner.ToString, Text.Encoding.UTF8))

                ExtWebClient.DownloadString(URI.ToString)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'The server returned a protocol error. Get the response status and status description.
                Dim Response As HttpWebResponse = ex.Response
                ' The server HTML-encodes its description, so it is decoded here, and "<br>" is
                ' turned back into line breaks.
                Dim sMessage As String = WebUtility.HtmlDecode(Response.StatusDescription).Replace("<br>", vbNewLine)
                ' "ERR_disk full" becomes "disk full", while "INF_..." is kept whole. A message
                ' without a prefix gets the status, for example " (status=InternalServerError)".
                ' The WebException is attached as the inner exception.
                Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
                    IIf(Left(sMessage, 3).ToUpper <> "INF", Mid(sMessage, 5), sMessage),
                    sMessage & String.Format(" (status={0})", Response.StatusCode.ToString)).ToString, ex)
            Finally
                ' Runs on success and failure alike, pairing the TraceEnterMethods call at the
                ' start.
                TraceLeaveMethods(Me, "")
            End Try

        End Sub
    End Class

End Namespace
