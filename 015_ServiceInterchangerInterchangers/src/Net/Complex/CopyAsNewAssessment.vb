' Copies a stored assessment under a new name on the server and returns the new record to the
' client. SendResponse fetches the source record, reuses it as the new record with a fresh GUID,
' and takes the lock chain from GetLockChain. It copies the source .aec file to a file named after
' that GUID, inserts the record if the target name is free, and re-saves the copied container with
' the new record. SendRequest is the client side: it passes IDs and the target name in the query
' string and deserializes the XML reply. Failures travel as HTTP 500 with an "ERR_" or "INF_"
' prefixed status description.
Imports AuditData
Imports AuditData.TreeNodes
Imports ServiceInterchanger
Imports ServiceInterchanger.Interchangers.Common
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Windows.Forms
Imports ASCommon

Namespace Net.Complex
    Public Class CopyAsNewAssessment
        Inherits BaseInterchangerComplex


#Region " Declarations "
        ''' <summary>
        ''' Shared by all instances of this class; the override below hands it to the inherited
        ''' code.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

#End Region 'Declarations

#Region " AbstractInterchanger "

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "CopyAsNewAssessment"
            End Get
        End Property

        ''' <summary>
        ''' GET means every input travels in the query string, which is why SendResponse parses
        ''' Url.Query and SendRequest appends its values to the URI.
        ''' </summary>
        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NET
            End Get
        End Property


        ''' <summary>
        ''' Builds a chain owned by poLockOwner with two locks on one assessment: its database
        ''' record, and its file in the assessments folder. SendResponse calls it with the source
        ''' assessment's GUID and a duration of 0.0.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poAssessmentGuid As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)
            With loLockChain.Locks
                .Add(New ICAssessmentRecordLock(loLockChain.OwnerID, poAssessmentGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
            Return loLockChain
        End Function


        Public Overrides Function RequestDuration() As Double
            Return 60
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.1
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region 'AbstractInterchanger

#Region "Server"

        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim loswAction As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then loswAction = Stopwatch.StartNew : Logging.TraceEnterMethods(Me, "")

            ' Identifies this request for DeleteFromRequestQueue in the Finally block, so the
            ' entry is removed on success and on failure alike.
            Dim loRequestGuid As Guid = Guid.NewGuid()
            Dim lsAssessmentID As String = ""
            Dim lsAssessmentName As String = ""

            Try
                ' Runs before any parameter is read. An exception here, like any below, lands in
                ' the Catch and is answered with status 500.
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestGuid, pdMaxRequestDuration)

                Dim loParameters As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                lsAssessmentID = loParameters("assessmentid")
                Dim lsTargetAssessmentName = loParameters("targetassessmentname")
                Dim lsWinUser As String = loParameters("winuser")

                moLogger.Debug("SendResponse.TargetAssessmentName: {0}", loParameters("targetassessmentname"))

                ' A single GUID serves as both the new record ID and the new file name, so the
                ' copied file and the record stay paired.
                Dim lsNewAssessmentID As String = System.Guid.NewGuid.ToString()
                ' A missing or malformed assessmentid makes Guid.Parse throw. That exception has
                ' no prefix, so the Catch logs it with its stack trace.
                Dim loAssessmentRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentID))

                If loAssessmentRecord Is Nothing Then
                    Throw New Exception(String.Format("ERR_Zu kopierenden Prüfungsdatensatz '{0}' nicht gefunden; ev. wurde die Prüfung archiviert / gelöscht", lsAssessmentID))
                Else
                    ' The fetched record is reused as the new record. From here on it carries the
                    ' new ID, name and Stopped (deactivated) state, and lsAssessmentName is the only place the
                    ' source name survives.
                    With loAssessmentRecord
                        lsAssessmentName = .Name
                        .ID = Guid.Parse(lsNewAssessmentID)
                        .Name = lsTargetAssessmentName
                        .CreateDate = DateTime.Now
                        .ModifyDate = .CreateDate
                        .State = AuditDAO.Records.AssessmentsRecord.AssessmentState.Stopped
                        .ModifiedBy = lsWinUser
                        .SyncChangesTotal = 0
                    End With
                End If

                ' The source file is located purely by ID: <AssessmentsFolder>\<assessmentid>.aec.
                Dim lsSourceFQAssessment As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentID & ".aec")
                If Not File.Exists(lsSourceFQAssessment) Then
                    Throw New Exception(String.Format("ERR_Zu kopierende Prüfungsdatei '{0}' ({1}) nicht gefunden", lsAssessmentID & ".aec", loAssessmentRecord.Name))
                End If

                Dim lsUserName As String = SelectUserRecord(lsWinUser).Name
                Dim lsTargetFQAssessment As String = Path.Combine(Interchanger.AssessmentsFolder, lsNewAssessmentID & ".aec")
                ' ParseQueryString has already decoded the value once. A GUID string holds only
                ' hex digits and hyphens, so this second decode leaves it unchanged.
                Dim lsLockOwner As String = HttpUtility.UrlDecode(loParameters("lockowner"))
                ' The locks are requested for the source assessment, not the new GUID. The copy
                ' continues only if ThrowExceptionOnMissingLocks returns without throwing.
                Dim loLockChain As ICLockChain = GetLockChain(Guid.Parse(lsLockOwner), lsWinUser, 0.0, Guid.Parse(lsAssessmentID))
                ThrowExceptionOnMissingLocks(loLockChain)

                'copy existing template file:
                Try
                    ' Overwrite is allowed, but the target name is a freshly generated GUID. The
                    ' original exception is dropped, so only the ERR_ text reaches the log and the
                    ' client.
                    File.Copy(lsSourceFQAssessment, lsTargetFQAssessment, True)
                Catch ex As Exception
                    Throw New Exception(String.Format("ERR_Die Prüfungsdatei '{0}' ({1}) konnte nicht kopiert werden", lsAssessmentID & ".aec", loAssessmentRecord.Name))
                End Try

                'persist assessment record:
                Dim loExistingAssessment = SelectAssessmentRecord(loAssessmentRecord.Name)
                ' The name check runs after the file copy. InsertAssessmentRecord therefore
                ' happens before the container is cleaned and saved, and a failure in those later
                ' steps leaves the record stored.
                If loExistingAssessment Is Nothing Then
                    InsertAssessmentRecord(loAssessmentRecord)
                Else
                    'remove created template file to keep the consistency:
                    Try
                        File.Delete(lsTargetFQAssessment)
                    Catch ex As Exception
                        ' A failed delete is only logged, so the name-conflict INF_ exception
                        ' below still reaches the client.
                        moLogger.Error("SendResponse.IGNOREDCOMPLETELY: {0}", ex.Message)
                    End Try

                    ' With the INF_ prefix, the Catch logs this at Info level and SendRequest
                    ' keeps the prefix in the message it throws.
                    Throw New Exception(String.Format("INF_Prüfungsname '{0}' schon vergeben", loAssessmentRecord.Name))
                End If

                'clean copied container:
                Dim loContainer As New AuditHandler.Container
                loContainer.LoadContainer(False, lsTargetFQAssessment, True, Nothing)
                ' Both copy calls receive the source ID, the new ID and the loaded container. They
                ' run after the insert, so the new record is already stored when they are called.
                CopyAssessmentUsers(lsAssessmentID, lsNewAssessmentID, loContainer)
                CopyAssessmentUserGroups(lsAssessmentID, lsNewAssessmentID, loContainer)

                ' Replaces the record held in the copied file with the modified one, so the saved
                ' container carries the new ID, name and Stopped state instead of the source's.
                loContainer.AssessmentRecord = loAssessmentRecord

                ' Flags the values assigned under the root node, with a note built from a fixed
                ' prefix plus the source name preserved in lsAssessmentName.
                loContainer.SetImportFlagOnAssignedValues(New List(Of BaseNode) From {loContainer.ClasstreeHandler.RootNode}, "Kopiert aus " & lsAssessmentName)
                loContainer.SaveContainer(False, Nothing, True, True, False)
                loContainer = Nothing

                'prepare response...
                Dim lbyTemp As Byte() = Encoding.UTF8.GetBytes(ObjectToString(loAssessmentRecord, DeSerializationType.XML))

                'send response:
                With poContext.Response
                    ' The length is set and chunking is turned off before the write. For a
                    ' 1,234-byte XML body, ContentLength64 is 1234.
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = lbyTemp.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(lbyTemp, 0, lbyTemp.Length)
                    .OutputStream.Dispose()
                End With

                moLogger.Info("SendResponse: '{0}' COPIED TO '{1}' ({2})", lsAssessmentName, lsTargetAssessmentName, lsTargetFQAssessment)

            Catch ex As Exception
                ' Decodes the prefix convention. For "ERR_Copy failed", character 4 is "_",
                ' Mid(…,5) gives "Copy failed", and Left 3 is "ERR", so it is logged as an error.
                ' "INF_…" is logged as info. A message without a prefix is logged with its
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
                    ' Carries the full message, prefix included, back to the client. SendRequest
                    ' reads it from the WebException response.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' The inner Try keeps a failure in queue cleanup or tracing from skipping the
                ' response close below.
                Try

                    DeleteFromRequestQueue(loRequestGuid)
                    ' The stopwatch exists only when ActivateMethodTrace is set, and the same flag
                    ' guards its use. An elapsed time of 1:02.345 is formatted as "01:02:34".
                    If ConfigSettings.ActivateMethodTrace Then loswAction.Stop() : Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loswAction.Elapsed.ToString("mm\:ss\:ff"))) : loswAction = Nothing

                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try

                ' Runs on every path. On success the output stream was already disposed above, and
                ' the response is closed with keep-alive off.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try

        End Sub

#End Region

#Region "Client"

        Public Overloads Function SendRequest(poLockOwner As Guid, poAssessmentID As Guid, psTargetAssessmentName As String) As AuditDAO.Records.AssessmentsRecord
            Logging.TraceEnterMethods(Me, "")
            Dim loToReturn As AuditDAO.Records.AssessmentsRecord = Nothing
            Try
                Dim loAssessmentRecord As New AuditDAO.Records.AssessmentsRecord 'fake, to insert the download-compatibility for real in an upgrade version
                Dim loClient As WebClient = GetNewWebClient()
                ' The parameters are appended with "&", so this relies on GetURI already ending in
                ' a query part.
                Dim loUri = New Uri(GetURI.ToString & ("&assessmentid=" & HttpUtility.UrlEncode(poAssessmentID.ToString, Encoding.UTF8) & "&targetassessmentname=" & HttpUtility.UrlEncode(psTargetAssessmentName, Encoding.UTF8) & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8)))
                Dim lbyLoaded = loClient.DownloadData(loUri)

                ' An empty body yields Nothing rather than an exception.
                If lbyLoaded.Length > 0 Then
                    loToReturn = StringToObject(Encoding.UTF8.GetString(lbyLoaded), GetType(AuditDAO.Records.AssessmentsRecord), DeSerializationType.XML)
                End If

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'protocol without connection in error case
                Dim loResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim lsStatusDescription As String = WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' Status texts with a non-INF prefix lose it ("ERR_x" becomes "x"). INF texts keep
                ' the whole "INF_x" so callers can still tell that it is only information.
                ' Unprefixed texts get the status name appended, e.g. "…
                ' (status=InternalServerError)". Other WebException statuses propagate unchanged.
                Throw New Exception(IIf(Mid(lsStatusDescription, 4, 1) = "_", IIf(Left(lsStatusDescription, 3).ToUpper <> "INF", Mid(lsStatusDescription, 5), lsStatusDescription), lsStatusDescription & String.Format(" (status={0})", loResponse.StatusCode.ToString)).ToString, ex)

            Finally

                Logging.TraceLeaveMethods(Me, "")

            End Try
            Return loToReturn
        End Function
#End Region

    End Class

End Namespace
