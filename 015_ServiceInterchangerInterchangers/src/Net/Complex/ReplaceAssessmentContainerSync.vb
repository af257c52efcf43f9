Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports ASCommon
Imports auditDAO
Imports auditDAO.Records
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex

    ''' <summary>
    ''' Server side of replacing an assessment file after a sync. It first checks the assessment ID,
    ''' the caller's locks and the user's licence. It then saves the uploaded container to the temp
    ''' folder, loads it, writes statistics and sync history, and finally backs up the old .aec file
    ''' and moves the new one into place.
    ''' </summary>
    Public Class ReplaceAssessmentContainerSync
        Inherits BaseInterchangerComplex
        ''' <summary>
        ''' One logger is shared by every instance of this class and exposed through the moLogger
        ''' override.
        ''' </summary>
        Shared _moLogger As NLog.Logger = LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                moLogger = _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "ReplaceAssessmentContainerSync"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.FILE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.NONE
            End Get
        End Property

        ''' <summary>
        ''' Builds a chain of two locks owned by poLockOwner: one on the assessment database record
        ''' and one on the assessment file in the assessments folder. SendResponse calls it with
        ''' duration 0 because the chain is only used to check that these locks are already held.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poAssessmentGuid As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)
            With loLockChain.Locks
                .Add(New ICAssessmentRecordLock(loLockChain.OwnerID, poAssessmentGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
            End With
            Return loLockChain
        End Function

        '##################################################################################

        Public Overrides Function RequestDuration() As Double
            ' Much larger cost figures than the lock calls, handed to the base class.
            Return 17
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        ''' <summary>
        ''' Unlike the lock calls, this interchanger reports that it may throw busy info.
        ''' </summary>
        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            ' Declared outside the If so the Finally block can stop it. It is only started when
            ' method tracing is on, and Finally checks the same setting before using it.
            Dim loTimer As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                loTimer = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me, "")
            End If

            ' A new ID is created for each request. It is passed to the base checks and removed
            ' again with DeleteFromRequestQueue in Finally.
            Dim loRequestID As Guid = Guid.NewGuid

            Try
                Me.ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)
                Dim lsAssessmentID As String
                Dim lsWinUser As String

                Dim loQuery = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' ParseQueryString has already URL-decoded these values. A missing parameter
                ' yields Nothing.
                lsAssessmentID = loQuery("assessmentid")
                lsWinUser = loQuery("winuser")

                '###############################################################################################################
                '##### GET CURRENT ASSESSMENT

                If Guid.Parse(lsAssessmentID) = Guid.Empty Then
                    ' An all-zero GUID is rejected with an ERR_ message. A missing or malformed ID
                    ' makes Guid.Parse throw first, which produces an unprefixed message that is
                    ' logged with its stack trace.
                    Throw New Exception("ERR_PrüfungsID nicht angegeben.")
                End If
                Dim loAssessment As AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentID))
                If loAssessment Is Nothing Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden.", lsAssessmentID))
                End If

                '#######################################################################################################
                Dim lsLockOwner = System.Web.HttpUtility.UrlDecode(loQuery("lockowner"))

                ' Throws unless the caller already holds both the record lock and the file lock
                ' for this assessment. The file is therefore only replaced by the lock owner.
                ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(lsLockOwner), lsWinUser, 0, Guid.Parse(lsAssessmentID)))

                '#######################################################################################################

                Dim loAssessmentUser As AssessmentUserRecord = Nothing

                ' The user checks run in a fixed order: record exists, login active, auditEditor
                ' licence, then assignment to this assessment. Only the first failure is reported.
                ' The last three use INF_ so the client shows them as information.
                Dim loUser As UsersRecord = SelectUserRecord(lsWinUser)
                If loUser Is Nothing Then
                    Throw New Exception(String.Format("ERR_Benutzerdatensatz '{0}' nicht gefunden.", lsWinUser))
                Else
                    If loUser.Active = False Then
                        Throw New Exception(String.Format("INF_Das Windows-Login '{0}' ist inaktiv.", lsWinUser))
                    End If
                    If loUser.LicenseAE = False Then
                        Throw New Exception(String.Format("INF_Das Windows-Login '{0}' besitzt keine auditEditor-Lizenz.", lsWinUser))
                    End If
                    loAssessmentUser = SelectAssessmentUserRecord(lsAssessmentID, loUser.ID)
                    If loAssessmentUser Is Nothing Then
                        Throw New Exception(String.Format("INF_Das Windows-Login '{0}' ist nicht für die Prüfung '{1}' lizensiert.", lsWinUser, loAssessment.Name))
                    End If
                End If

                ' The current .aec file must exist before anything is written, so the replacement
                ' below always has a file to back up.
                Dim lsFQAssessmentFilename As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentID & ".aec")
                If File.Exists(lsFQAssessmentFilename) = False Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden.", lsAssessmentID & ".aec", loAssessment.Name))
                End If
                Dim lsAssessmentName As String = loAssessment.Name

                '###############################################################################################################
                '##### SAVE REPLACEMENT CONTAINER
                Dim lsFQReplacementFilename = Path.Combine(Interchanger.TempFolder, lsAssessmentID & ".sync")
                ' A leftover .sync file from an earlier attempt is removed first.
                ' FileMode.OpenOrCreate does not truncate, so if a 10-byte old file were followed
                ' by 6 new bytes, its last 4 bytes would survive.
                If File.Exists(lsFQReplacementFilename) Then
                    File.Delete(lsFQReplacementFilename)
                End If
                Dim lyBody() As Byte = New BinaryReader(poContext.Request.InputStream).ReadBytes(poContext.Request.ContentLength64)
                ' FileShare.None keeps other readers out while the replacement is written.
                ' Disposing the stream at End Using flushes it before LoadContainer reads the
                ' file.
                Using loParStream As New FileStream(lsFQReplacementFilename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
                    loParStream.Write(lyBody, 0, lyBody.Length)
                    moLogger.Debug("SendResponse.FILE SAVED: Replacement-File '{0}'", lsFQReplacementFilename)
                End Using
                '###############################################################################################################

                'CONTAINER FOR SYNC READY, DO DB UPDATE - ZIP CREATE - DATASET SERVICE UPDATE
                '###############################################################################################################

                Dim loReplacementContainer As New AuditHandler.Container
                loReplacementContainer.LoadContainer(False, lsFQReplacementFilename, True, Nothing)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: LoadContainer")
                ' The database is updated from the uploaded container before the file swap. If any
                ' of these calls throws, the old .aec file stays in place and the .sync file
                ' remains in the temp folder.
                UpdateAssessmentUsersStatistics(lsAssessmentID, loReplacementContainer, True)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateAssessmentUsersStatistics")
                UpdateAssessmentStatistics(loAssessment, loReplacementContainer)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateAssessmentStatistics")
                UpdateAssessmentReferences4Assessment(loAssessment, loReplacementContainer)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateAssessmentReferences4Assessment")

                UpdateAssessmentAdaptionFlagsCount(loAssessment, loReplacementContainer)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateAssessmentAdaptionFlagsCount")
                'nur temporär, um Ausfall von Daten zu kompensieren
                UpdateTimeEntries2DB(loAssessment.ID, loReplacementContainer.TimeEntryRecords)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateTimeEntries2DB")


                ' SyncChangesTotal accumulates the six change lists of the last sync. For example,
                ' 2 flags + 0 nodes + 1 reference + 3 notes + 0 time entries + 4 values add 10.
                With loAssessment
                    .ModifyDate = DateTime.Now
                    .ModifiedBy = lsWinUser
                    .ModifiedBySync = True
                    If Not loReplacementContainer.MetaData.LastSyncResult Is Nothing Then
                        .SyncChangesTotal += loReplacementContainer.MetaData.LastSyncResult.SyncAdaptionFlags.Count _
                                            + loReplacementContainer.MetaData.LastSyncResult.SyncAdaptionNodes.Count _
                                            + loReplacementContainer.MetaData.LastSyncResult.SyncExternalReferences.Count _
                                            + loReplacementContainer.MetaData.LastSyncResult.SyncNotes.Count _
                                            + loReplacementContainer.MetaData.LastSyncResult.SyncTimeEntries.Count _
                                            + loReplacementContainer.MetaData.LastSyncResult.SyncValues.Count
                    End If
                End With
                ' Writes the modified date, user, sync flag and total back to the assessment
                ' record.
                UpdateAssessmentRecord(loAssessment)
                moLogger.Debug("ReplaceAssessmentContainerSync.After: UpdateAssessmentRecord")

                '###############################################################################################################

                If Not loReplacementContainer.MetaData.LastSyncResult Is Nothing Then
                    ' History is kept in one zip per assessment next to the .aec file. It is
                    ' created with Zip64 on the first sync that has a result.
                    Dim lsFQHistoryZiFilename As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentID & msHistoryZipFilePostfix)
                    If File.Exists(lsFQHistoryZiFilename) = False Then
                        dorvitec.SharpZip.CreateFile(lsFQHistoryZiFilename, True, "", ICSharpCode.SharpZipLib.Zip.UseZip64.On)
                    End If
                    Using loZip As ICSharpCode.SharpZipLib.Zip.ZipFile = dorvitec.SharpZip.LoadFile(lsFQHistoryZiFilename, "", ICSharpCode.SharpZipLib.Zip.UseZip64.On)
                        WriteHistorySyncLog(loZip, loReplacementContainer.MetaData.LastSyncResult, lsWinUser, loUser.WinLogin)
                        moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteHistorySyncLog")
                        Dim ldNow As Date = Date.Now
                        Dim lsDateString As String = ldNow.ToString("yyyy.MM.dd HH:mm")
                        With loReplacementContainer.MetaData.LastSyncResult
                            ' Walks every enum value, so a newly added content type needs its own
                            ' Case. ALL and NONE do nothing, and each list is written as CSV only
                            ' when it is non-empty.
                            For Each loContentType As BaseInterchangerComplex.DatasetContentType In [Enum].GetValues(GetType(BaseInterchangerComplex.DatasetContentType))
                                Select Case loContentType
                                    Case BaseInterchangerComplex.DatasetContentType.Values
                                        If Not .SyncValues Is Nothing AndAlso .SyncValues.Count > 0 Then
                                            WriteValuesCSV(loZip, .SyncValues, Nothing, "")
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteValuesCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.Notes
                                        If Not .SyncNotes Is Nothing AndAlso .SyncNotes.Count > 0 Then
                                            WriteNotesCSV(loZip, .SyncNotes, Nothing, "")
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteNotesCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.AdaptionNodes
                                        If Not .SyncAdaptionNodes Is Nothing AndAlso .SyncAdaptionNodes.Count > 0 Then
                                            WriteAdaptionNodesCSV(loZip, .SyncAdaptionNodes, Nothing, "")
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteAdaptionNodesCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.ExternalReferences
                                        If Not .SyncExternalReferences Is Nothing AndAlso .SyncExternalReferences.Count > 0 Then
                                            WriteExternalReferencesCSV(loZip, .SyncExternalReferences, Nothing, "")
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteExternalReferencesCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.TIMEENTRIES
                                        If Not .SyncTimeEntries Is Nothing AndAlso .SyncTimeEntries.Count > 0 Then
                                            ' Time entries use a different writer signature from
                                            ' the other lists: Guid.Empty and Nothing instead of
                                            ' Nothing and "".
                                            WriteTimeEntriesCSV(loZip, .SyncTimeEntries, Guid.Empty, Nothing)
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteTimeEntriesCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.AdaptionFlags
                                        If Not .SyncAdaptionFlags Is Nothing AndAlso .SyncAdaptionFlags.Count > 0 Then
                                            WriteAdaptionFlagsCSV(loZip, .SyncAdaptionFlags, Nothing, "")
                                            moLogger.Debug("ReplaceAssessmentContainerSync.After: WriteAdaptionFlagsCSV")
                                        End If
                                    Case BaseInterchangerComplex.DatasetContentType.ALL
                                    Case BaseInterchangerComplex.DatasetContentType.NONE
                                End Select
                            Next
                        End With

                        ' Closing writes the zip before the Using block disposes it.
                        loZip.Close()
                        moLogger.Debug("ReplaceAssessmentContainerSync.After: loZip.Save")
                    End Using
                End If

                loReplacementContainer = Nothing
                moLogger.Info("Step 9")

                '###############################################################################################################

                loAssessmentUser = SelectAssessmentUserRecord(lsAssessmentID, loUser.ID)
                ' The record is selected again, so the copy saved here is read after the
                ' statistics updates above rather than before them.
                loAssessmentUser.LastSync = Date.Now
                Me.UpdateAssessmentUserRecords(New List(Of AssessmentUserRecord)({loAssessmentUser}))
                moLogger.Info("Step 10")
                ' Logs the action with an "SC2A: " summary built from the assessment's name,
                ' subject and description.
                WriteSysteminfo("dorvitec auditEditor", lsWinUser, AuditHandler.Common.AuditHandlerDLLVersionComplete, "SC2A: " & loAssessment.Name & " - " & loAssessment.Subject & " - " & loAssessment.Description)
                moLogger.Info("Step 11")
                'Wenn bis hierhin kein Fehler, Ersetzt die alte Datei
                Dim lsFQBackupFilename As String = ""
                ' The backup name combines the assessment ID, "_ReplacedAssessment_" and a
                ' timestamp to the second, with the .aeb extension.
                lsFQBackupFilename = Path.Combine(Interchanger.BackupsFolder, lsAssessmentID & "_ReplacedAssessment_" & Format(Date.Now, "yyyyMMddHHmmss") & ".aeb")
                If File.Exists(lsFQAssessmentFilename) Then
                    ' The old file is moved aside first because File.Move does not overwrite an
                    ' existing target.
                    File.Move(lsFQAssessmentFilename, lsFQBackupFilename)
                End If
                moLogger.Info("Step 12")
                ' This is the last step that can fail. After it, the .sync file no longer exists
                ' in the temp folder.
                File.Move(lsFQReplacementFilename, lsFQAssessmentFilename)
                moLogger.Info("SendResponse. ASSESSMENT '{0}' REPLACED ON SYNC", loAssessment.Name)

                ' Status 200 is set only after every step above has succeeded.
                poContext.Response.StatusCode = 200

            Catch ex As Exception
                ' "INF_" messages are logged at Info and other "XXX_" messages as errors, both
                ' with the prefix stripped. Anything else is logged with the exception.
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

                ' The client reads the HTML-encoded message from the status description of the 500
                ' response.
                With poContext.Response
                    .StatusCode = System.Net.HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Wrapped in its own Try so that a failure while leaving the request queue or
                ' stopping the timer cannot skip closing the response.
                Try
                    Me.DeleteFromRequestQueue(loRequestID)
                    If ConfigSettings.ActivateMethodTrace Then
                        With loTimer
                            .Stop()
                            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
                        End With
                        loTimer = Nothing
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' Closing the response without keep-alive ends the exchange on every path.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try

        End Sub

        ''' <summary>
        ''' Client side: uploads the raw bytes of the replacement file. The assessment ID and lock
        ''' owner are appended with "&amp;", which relies on GetURI already carrying a query string.
        ''' </summary>
        Public Sub SendRequest(ByVal poLockOwner As Guid, ByVal psFQReplacementFile As String, ByVal poAssessmentID As Guid)
            Logging.TraceEnterMethods(Me, "")
            Try

                Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
                Dim lyAllBytes As Byte() = File.ReadAllBytes(psFQReplacementFile)
                Dim loURI As New Uri(GetURI.ToString & "&assessmentid=" & System.Web.HttpUtility.UrlEncode(poAssessmentID.ToString, System.Text.Encoding.UTF8) & "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8))

                ' The whole file is held in memory and sent as one POST body.
                loWebClient.UploadData(loURI, "POST", lyAllBytes)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = ex.Response
                Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(loWebResponse.StatusDescription).Replace("<br>", vbNewLine)

                ' Prefixed non-INF messages lose their prefix, INF messages keep it, and
                ' unprefixed ones get " (status=...)" appended.
                Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_", IIf(Left(lsMessage, 3).ToUpper <> "INF", Mid(lsMessage, 5), lsMessage), lsMessage & String.Format(" (status={0})", loWebResponse.StatusCode.ToString)).ToString, ex)

            Finally
                Logging.TraceLeaveMethods(Me, "")
            End Try

        End Sub

    End Class

End Namespace
