Imports System.Net
Imports System.Text
Imports System.Web
Imports System.IO
Imports AuditHandler
Imports auditServiceLicense
Imports ServiceInterchanger.Interchangers.Common
Imports AuditData.Merge.Series
Imports AuditData.Merge.Actions
Imports AuditData.Permissions

Namespace Net.Complex
    ''' <summary>
    ''' Drops variable-edit permissions whose user or group no longer exists, merges the rest back
    ''' into an assessment container, and saves it. Before the final save, it also refreshes the
    ''' related database tables and statistics.
    ''' </summary>
    Public Class UpdateContainerPermissions
        Inherits BaseInterchangerComplex

        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Properties"

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        ''' <summary>
        ''' The key differs from the class name.
        ''' </summary>
        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "UpdatePermissionsInContainer"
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

#End Region

        Public Overrides Function RequestDuration() As Double
            Return 6.50
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim oMessure As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oMessure = Stopwatch.StartNew()
                ASCommon.Logging.TraceEnterMethods(Me, "")
            End If

            Dim oRequestID As Guid = Guid.NewGuid()
            Dim sAssessmentID As String = ""
            ' Declared outside the Try so Finally can delete the temp copy after a failure. While
            ' it is still empty, File.Exists returns False and nothing is deleted.
            Dim sTempUpdPermsFile As String = ""

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestID, pdMaxRequestDuration)

                Dim oParams As Collections.Specialized.NameValueCollection
                oParams = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' Unlike in TimeEntriesRead, the value is used exactly as ParseQueryString returns
                ' it.
                sAssessmentID = oParams("assessmentid")
                ' The Windows user from the query is used both for the user lookup and as the user
                ' passed to Merge.
                Dim sWinUser As String = oParams("winuser")

                Dim oAssessmentRecord As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentID))
                If oAssessmentRecord Is Nothing Then Throw New Exception((String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", sAssessmentID)))

                Dim sAssessmentFile As String = Path.Combine(AssessmentsFolder, sAssessmentID & ".aec")
                If Not File.Exists(sAssessmentFile) Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", $"{sAssessmentID}.aec", oAssessmentRecord.Name))
                End If

                Dim sUserName As String = SelectUserRecord(sWinUser).Name
                ' All work happens on a randomly named copy in TempFolder. The .aec file is
                ' overwritten only at the very end, so a failure before that leaves the original
                ' file as it was.
                sTempUpdPermsFile = Path.Combine(TempFolder, Path.GetFileNameWithoutExtension(Path.GetRandomFileName()) & ".updPerms")
                File.Copy(sAssessmentFile, sTempUpdPermsFile, True)
                moLogger.Debug("SendResponse.COPIED: AssessmentFile '{0}' to  TempUpdPermsFile '{1}'", sAssessmentFile, sTempUpdPermsFile)

                Dim oContainer As New Container
                oContainer.LoadContainer(False, sTempUpdPermsFile, True, Nothing)

                Dim oSeries As New PermissionsSeries With {
                    .Name = "ContainerPermissions"
                }
                ' Collects permission actions from the container's template and class tree; they
                ' are filtered below and merged back afterwards.
                oSeries.FillAll(oContainer.TemplateRecord, oContainer.ClasstreeHandler)

                ' Lookup tables by ID for the checks below. Dictionary.Add throws on a duplicate
                ' ID, which would end the request with a 500.
                Dim oUserUsergroupsDict As New Dictionary(Of Guid, auditDAO.Records.UsergroupsRecord)()
                For Each oUsergroupRecord As auditDAO.Records.UsergroupsRecord In SelectAllUsergroups()
                    oUserUsergroupsDict.Add(oUsergroupRecord.ID, oUsergroupRecord)
                Next

                Dim oUsersDict As New Dictionary(Of Guid, auditDAO.Records.UsersRecord)()
                For Each oUserRecord As auditDAO.Records.UsersRecord In SelectAllUsers()
                    oUsersDict.Add(oUserRecord.ID, oUserRecord)
                Next

                For Each oAction As PermissionAction In oSeries.Actions
                    ' ToList takes a snapshot, so removing from the live Permissions collection
                    ' inside the loop does not disturb the iteration.
                    For Each oPerm As BasePermission In oAction.Item.Permissions.ToList()
                        ' Only EditVariablePermission entries are checked; every other permission
                        ' type passes through untouched.
                        If TypeOf oPerm Is EditVariablePermission Then

                            Try

                                If oPerm.LegitimationType = LegitimationTypes.ByUsergroup Then
                                    ' The indexer throws KeyNotFoundException when the group ID is
                                    ' unknown; the value itself is not used.
                                    Dim oUsergroup As auditDAO.Records.UsergroupsRecord = oUserUsergroupsDict(oPerm.LegitimatedID)

                                    Dim oUsers As List(Of auditDAO.Records.UsergroupUserRecord) = SelectAllUsergroupUsers(oPerm.LegitimatedID)
                                    ' A group without members is treated like a missing group by
                                    ' throwing the same exception, so the single catch below
                                    ' removes it.
                                    If oUsers.Count = 0 Then Throw New KeyNotFoundException()

                                ElseIf oPerm.LegitimationType = LegitimationTypes.ByUser Then
                                    ' Same check for a single user: an unknown ID throws, and the
                                    ' permission is dropped.
                                    Dim oUser As auditDAO.Records.UsersRecord = oUsersDict(oPerm.LegitimatedID)

                                End If

                            Catch exknf As KeyNotFoundException
                                ' Only lookup failures are caught here; any other exception leaves
                                ' both loops and fails the whole request.
                                oAction.Item.Permissions.Remove(oPerm)
                            End Try
                        End If
                    Next
                Next

                ' Writes the filtered permissions back into the container's class tree, passing
                ' the requesting Windows user.
                oSeries.Merge(oContainer.ClasstreeHandler, sWinUser, 0)
                CopyUserTablesIntoContainer(oContainer)

                ' These updates receive the container after Merge and CopyUserTablesIntoContainer,
                ' so they work on the filtered permissions.
                UpdateUsersAndGroupsPermissionsCounters(oSeries, sAssessmentID, oContainer, Nothing)
                UpdateAssessmentUserGroupTable(sAssessmentID, oContainer)

                oContainer.BuildAssembly()
                UpdateAssessmentStatistics(oAssessmentRecord, oContainer)
                UpdateAssessmentUsersStatistics(sAssessmentID, oContainer, True)

                ' The database record is saved with SyncChangesTotal raised by one before the
                ' container is saved. If SaveContainer or the final copy then fails, the counter
                ' stays raised while the .aec file keeps its old content.
                oAssessmentRecord.SyncChangesTotal += 1
                UpdateAssessmentRecord(oAssessmentRecord)
                ' The updated record is attached to the container before SaveContainer runs.
                oContainer.AssessmentRecord = oAssessmentRecord
                oContainer.SaveContainer(False, Nothing, True, True, False)
                oContainer = Nothing

                ' Only here is the original .aec replaced by the saved temp copy.
                File.Copy(sTempUpdPermsFile, sAssessmentFile, True)

            Catch exc As Exception
                If Mid(exc.Message, 4, 1) = "_" Then
                    Dim sLogMsg As String = Mid(exc.Message, 5)
                    If Left(exc.Message, 3).ToUpper() = "INF" Then
                        moLogger.Info("SendResponse: {0}", sLogMsg)
                    Else
                        moLogger.Error("SendResponse: {0}", sLogMsg)
                    End If
                Else
                    moLogger.Error(exc, "SendResponse: {0}", exc.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(exc.Message)
                End With
            Finally
                Try
                    ' Delete failures are only logged, so queue cleanup, tracing and the response
                    ' close still run.
                    Try
                        If File.Exists(sTempUpdPermsFile) Then
                            File.Delete(sTempUpdPermsFile)
                        End If
                    Catch exc As Exception
                        moLogger.Error("SendResponse.IGNOREDCOMPLETELY [0]: Type: '{0}' Msg.: '{1}'", exc.GetType().Name, exc.Message)
                    End Try

                    ' Removes this call's ID from the request queue on every path, success or
                    ' failure.
                    DeleteFromRequestQueue(oRequestID)

                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        oMessure.Stop()
                        ASCommon.Logging.TraceLeaveMethods(Me, $"[{oMessure.Elapsed.ToString("mm\:ss\:ff")}]")
                        oMessure = Nothing
                    End If
                Catch exc As Exception
                    moLogger.Error(exc, "SendResponse.FINALLY: {0}", exc.Message)
                End Try
                ' Closing without keep-alive ends the connection after this single reply.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Triggers the update for one assessment and discards the reply body; only a failure
        ''' reaches the caller, as the translated exception.
        ''' </summary>
        Public Sub SendRequest(poAssessmentID As Guid)
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Dim sAssessment As String = poAssessmentID.ToString
            Try
                Dim oWebClient As ExtendedWebClient = GetNewWebClient()
                ' The ID is appended with '&', relying on GetURI to return a URI that already has
                ' a query string.
                Dim oURI As New Uri(GetURI().ToString() & "&assessmentid=" & HttpUtility.UrlEncode(poAssessmentID.ToString(), System.Text.Encoding.UTF8))

                oWebClient.DownloadData(oURI)

            Catch exHttp As WebException When exHttp.Status = WebExceptionStatus.ProtocolError
                Dim resp As HttpWebResponse = DirectCast(exHttp.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(resp.StatusDescription).Replace("<br>", vbNewLine)
                ' Non-INF tags are stripped, INF messages stay whole so callers can detect them,
                ' and untagged messages get the HTTP status name appended.
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper() <> "INF", Mid(sMsg, 5), sMsg), sMsg & $" (status={resp.StatusCode.ToString()})").ToString(), exHttp)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
        End Sub

    End Class
End Namespace
