Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Net.Complex

    ''' <summary>
    ''' Client call that uploads a replacement working container file as the POST body.
    ''' </summary>
    Public Class ReplaceAssessmentContainerWC
        Inherits BaseInterchangerComplex

        ''' <summary>
        ''' There is one shared logger per class, returned by the protected moLogger override so
        ''' that logging in this class goes to it.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "ReplaceAssessmentContainerWC"
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As Interchangers.Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.POST
            End Get
        End Property
        Public Overrides ReadOnly Property RequestContentType() As Interchangers.Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.FILE
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As Interchangers.Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.NONE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 17.0#
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Writes the posted container over the working copy in the temp folder. For an assessment
        ''' replacement the working copy is then restored into the assessment the way
        ''' RestoreAssessmentWorkingCopy does it, and the replaced file is kept in the backups
        ''' folder as ReplaceAssessmentContainerSync keeps it.
        ''' </summary>
        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim oWatch As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oWatch = Stopwatch.StartNew() : ASCommon.Logging.TraceEnterMethods(Me, "")
            End If
            Dim oRequestGuid As Guid = Guid.NewGuid()

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestGuid, pdMaxRequestDuration)

                ' The query carries the assessment id, the Windows user, the working copy name and
                ' the replacement flag. These are the names SendRequest builds.
                Dim oQueryValues As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                Dim sAssessmentId As String = oQueryValues("assessmentid")
                Dim sWinUser As String = oQueryValues("winuser")
                Dim sWorkingCopyName As String = oQueryValues("workingcopyfilename")
                ' Only a bare file name passes. For example, "sub\wc.aec" has GetFileName
                ' "wc.aec", which differs, so it throws. Empty or missing names throw too, and no
                ' directory part can reach the temp folder.
                If String.IsNullOrEmpty(sWorkingCopyName) OrElse Path.GetFileName(sWorkingCopyName) <> sWorkingCopyName Then
                    Throw New Exception(String.Format("ERR_Ungültiger Name der Arbeitskopie '{0}'", sWorkingCopyName))
                End If

                ' Guid.Parse throws on a missing or malformed id, so sAssessmentId is a valid GUID
                ' when it is later used in the backup file name.
                Dim oAssessmentsRecord As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentId))
                If oAssessmentsRecord Is Nothing Then Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", sAssessmentId))
                Dim sAssessmentFile As String = GetAssessmentFilename(oAssessmentsRecord.ID)
                Dim sFQAssessmentFile As String = Path.Combine(Interchanger.AssessmentsFolder, sAssessmentFile)
                ' The existing assessment file must be present before the upload is written, so a
                ' bad id never leaves a working copy behind.
                If Not File.Exists(sFQAssessmentFile) Then Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", sAssessmentFile, oAssessmentsRecord.Name))

                Dim sWorkingCopyFile As String = Path.Combine(Interchanger.TempFolder, sWorkingCopyName)
                ' The body is read using its declared ContentLength64, converted with CInt. A
                ' length beyond Integer.MaxValue makes CInt throw before anything is written, and
                ' an existing working copy of that name is overwritten.
                File.WriteAllBytes(sWorkingCopyFile, New BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64)))
                moLogger.Debug("SendResponse.FILE WRITTEN: WorkingCopyFile '{0}'", sWorkingCopyFile)

                ' The client sends Boolean.ToString(), "True" or "False", which CBool parses. With
                ' "False" only the working copy is replaced.
                If CBool(oQueryValues("isassessmentreplacement")) Then
                    Dim oContainer As New AuditHandler.Container
                    oContainer.LoadContainer(False, sWorkingCopyFile, True, Nothing)
                    ' User tables are copied into the container, and ModifiedBy is set on the
                    ' record, before both go to UpdateAssessmentFromContainer.
                    CopyUserTablesIntoContainer(oContainer)
                    oAssessmentsRecord.ModifiedBy = sWinUser
                    UpdateAssessmentFromContainer(oAssessmentsRecord, sAssessmentId, oContainer)
                    ' The container reference is released before the files below are moved.
                    oContainer = Nothing

                    ' The backup name is the id, a fixed marker and a timestamp with seconds
                    ' resolution. File.Move throws if that name already exists, for example when
                    ' one assessment is replaced twice within the same second.
                    Dim sFQBackupFile As String = Path.Combine(Interchanger.BackupsFolder, sAssessmentId & "_ReplacedAssessment_" & Format(Date.Now, "yyyyMMddHHmmss") & ".aeb")
                    ' The old file is moved out first, which keeps it as the backup. The working
                    ' copy is then copied in, and the copy stays in the temp folder.
                    File.Move(sFQAssessmentFile, sFQBackupFile)
                    File.Copy(sWorkingCopyFile, sFQAssessmentFile, True)
                    moLogger.Info("SendResponse: ASSESSMENT '{0}' REPLACED (backup '{1}')", oAssessmentsRecord.Name, sFQBackupFile)
                End If

                ' Success sends no body. SendRequest ignores the body anyway.
                poContext.Response.StatusCode = 200

            Catch ex As Exception
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sMsg As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", sMsg)
                    Else
                        moLogger.Error("SendResponse: {0}", sMsg)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If
                With poContext.Response
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                Try
                    DeleteFromRequestQueue(oRequestGuid)
                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        ' oWatch only exists when ActivateMethodTrace was set at entry. Here the
                        ' same flag guards its use.
                        oWatch.Stop()
                        ASCommon.Logging.TraceLeaveMethods(Me, String.Format("[{0}]", oWatch.Elapsed.ToString("mm\:ss\:ff")))
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' This is outside the inner Try, so the response is closed and keep-alive is
                ' switched off whatever happened before.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' pbIsAssessmentReplacement decides on the server whether the upload also replaces the
        ''' assessment file, or only the working copy.
        ''' </summary>
        Public Sub SendRequest(ByVal psFQReplacementFile As String, ByVal poAssessmentID As Guid, ByVal psWorkingCopyFileName As String, ByVal pbIsAssessmentReplacement As Boolean)
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Try
                Dim oWC As Common.ExtendedWebClient = GetNewWebClient()
                ' The whole file is read into memory, and a missing file throws before any network
                ' call.
                Dim baUploadBytes() As Byte = File.ReadAllBytes(psFQReplacementFile)
                Dim oTargetUri As Uri = New Uri(GetURI().ToString() &
                                                "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString(), Encoding.UTF8) &
                                                "&workingcopyfilename=" & Web.HttpUtility.UrlEncode(psWorkingCopyFileName, Encoding.UTF8) &
                                                "&isassessmentreplacement=" & Web.HttpUtility.UrlEncode(pbIsAssessmentReplacement.ToString(), Encoding.UTF8))
                ' The response body is ignored. Success is simply the absence of an exception.
                oWC.UploadData(oTargetUri, "POST", baUploadBytes)
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                ' Only error-status replies reach this branch. Transport failures surface as the
                ' original WebException.
                Dim oRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(oRes.StatusDescription).Replace("<br>", vbCrLf)
                ' Same error translation as the other clients: ERR_ prefix stripped, INF_ kept,
                ' unprefixed messages get the status appended.
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", oRes.StatusCode.ToString)).ToString, ex)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
        End Sub

    End Class

End Namespace
