Imports AuditData
Imports ServiceInterchanger
Imports System.Net
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common


Namespace Net.Complex

    ''' <summary>
    ''' Client side of assessment creation: builds the new record locally, posts it as XML and reads
    ''' the response back as an AssessmentsRecord.
    ''' </summary>
    Public Class CreateAssessment
        Inherits BaseInterchangerComplex


#Region " Declarations "
        ''' <summary>
        ''' One logger is shared by every instance of this class and created once when the class is
        ''' first used.
        ''' </summary>
        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        ''' <summary>
        ''' Overrides the base class's logger member so that this class's log entries go to the
        ''' shared logger above.
        ''' </summary>
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property
#End Region 'Declarations

#Region " AbstractInterchanger "
        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "CreateAssessment"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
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
        ''' The locks are on the template the assessment is based on, its record and file. The
        ''' assessment is not locked because it does not exist yet.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poTemplateID As Guid) As ICLockChain
            ' The chain belongs to the given lock owner, and each lock below is created with the
            ' chain's OwnerID so that all of them share one owner.
            Dim loLockChain As New ICLockChain(poLockOwner)

            With loLockChain.Locks
                ' Both locks are keyed by the template ID only. The server calls this with a
                ' duration of 0.0 and passes the chain to ThrowExceptionOnMissingLocks, so the
                ' caller must hold these locks before it sends the request.
                .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateID, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateID), PerformanceFactor, pdDuration, psWinUser))
            End With

            Return loLockChain
        End Function

        Public Overrides Function RequestDuration() As Double
            Return 8
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.2
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region 'AbstractInterchanger

#Region "Server"

        ''' <summary>
        ''' Creates the assessment from the posted record: the locked template file is copied as
        ''' &lt;id&gt;.aec and loaded (a copy that doesn't load is removed again), the record is
        ''' stored with the template's and subject's data, the users of the template's licence group
        ''' are linked (InsertAssessmentUsers removes file and record again when the group is not
        ''' licensed), and the container gets its assessment, subject and user tables. The stored
        ''' record is the answer.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim loswAction As Stopwatch = Nothing
            ' The stopwatch exists only when method tracing is on. The Finally block checks the
            ' same setting before it stops the stopwatch.
            If ConfigSettings.ActivateMethodTrace Then loswAction = Stopwatch.StartNew : Logging.TraceEnterMethods(Me, "")

            ' This ID is passed to the base checks, and the Finally block removes the request from
            ' the request queue with it, whether the request succeeds or fails.
            Dim loRequestGuid As Guid = Guid.NewGuid()

            Try
                ' This runs first, so nothing is read from the request until the base checks pass.
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestGuid, pdMaxRequestDuration)

                Dim loParameters As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                Dim lsWinUser As String = loParameters("winuser")

                ' Reads exactly ContentLength64 bytes of the body. CInt limits the length to the
                ' Int32 range.
                Dim lbyBody As Byte() = New IO.BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
                ' The body is XML in UTF-8, the form the client's SendRequest produces from an
                ' AssessmentsRecord.
                Dim loAssessmentRecord As AuditDAO.Records.AssessmentsRecord = StringToObject(Encoding.UTF8.GetString(lbyBody), GetType(AuditDAO.Records.AssessmentsRecord), DeSerializationType.XML)
                If loAssessmentRecord Is Nothing Then
                    ' A message starts with a three-letter code and an underscore, here "ERR_".
                    ' The Catch block uses that prefix to choose the log level and the client uses
                    ' it to reformat the text.
                    Throw New Exception("ERR_Kein Prüfungsdatensatz übergeben")
                End If

                ' The lock owner is URL-decoded and parsed as a Guid, and an invalid value throws
                ' an uncoded exception. The locks are checked against the template ID taken from
                ' the posted record, so the body must be parsed first.
                ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(HttpUtility.UrlDecode(loParameters("lockowner"))), lsWinUser, 0.0, loAssessmentRecord.IdTemplate))

                Dim loTemplateRecord As AuditDAO.Records.TemplatesRecord = SelectTemplateRecord(loAssessmentRecord.IdTemplate.ToString)
                If loTemplateRecord Is Nothing Then
                    Throw New Exception(String.Format("ERR_Vorlagendatensatz '{0}' nicht gefunden", loAssessmentRecord.IdTemplate))
                End If
                Dim lsTemplateFile As String = IO.Path.Combine(Interchanger.TemplatesFolder, GetTemplateFilename(loTemplateRecord.ID))
                If Not IO.File.Exists(lsTemplateFile) Then
                    Throw New Exception(String.Format("ERR_Vorlagendatei '{0}' ({1}) nicht gefunden", GetTemplateFilename(loTemplateRecord.ID), loTemplateRecord.Name))
                End If
                Dim loSubjectRecord As AuditDAO.Records.SubjectsRecord = SelectSubjectRecord(loAssessmentRecord.IdSubject)
                If loSubjectRecord Is Nothing Then
                    Throw New Exception(String.Format("ERR_Gegenstandsdatensatz '{0}' nicht gefunden", loAssessmentRecord.IdSubject))
                End If
                ' Assessment names must be unique. The "INF_" code makes this an Info-level log
                ' entry rather than an error, and the client keeps the code in the text it throws.
                If SelectAssessmentRecord(loAssessmentRecord.Name) IsNot Nothing Then
                    Throw New Exception(String.Format("INF_Prüfungsname '{0}' schon vergeben", loAssessmentRecord.Name))
                End If

                ' These fields are filled from the server's own template and subject records and
                ' overwrite anything the client sent. ModifyDate is set to the same instant as
                ' CreateDate.
                With loAssessmentRecord
                    .Subject = loSubjectRecord.Name
                    .TemplateName = loTemplateRecord.Name
                    .TemplateVersion = loTemplateRecord.Version
                    .TemplateIdentity = loTemplateRecord.Identity
                    .CreateDate = DateTime.Now
                    .ModifyDate = .CreateDate
                End With

                ' The file is named after the ID that the client generated for the record.
                Dim lsFQAssessmentFile As String = IO.Path.Combine(Interchanger.AssessmentsFolder, GetAssessmentFilename(loAssessmentRecord.ID))
                ' overwrite is False, so File.Copy throws if a file with this assessment ID
                ' already exists. The template file itself is left untouched.
                IO.File.Copy(lsTemplateFile, lsFQAssessmentFile, False)
                Dim loContainer As New AuditHandler.Container
                Try
                    ' Loading checks that the copy is a usable container. On failure the copy is
                    ' deleted and Throw re-raises the original exception with its stack intact.
                    loContainer.LoadContainer(False, lsFQAssessmentFile, True, Nothing)
                Catch
                    IO.File.Delete(lsFQAssessmentFile)
                    Throw
                End Try
                ' The record is inserted before the users are linked, because
                ' InsertAssessmentUsers works from the stored record and the file path.
                InsertAssessmentRecord(loAssessmentRecord)
                InsertAssessmentUsers(loAssessmentRecord, loTemplateRecord.BindingTemplate, loTemplateRecord.BindingVendor, lsFQAssessmentFile)

                loContainer.AssessmentRecord = loAssessmentRecord
                loContainer.SubjectRecord = loSubjectRecord
                CopyUserTablesIntoContainer(loContainer)
                ' The user relations are read back from storage after insertion, so the container
                ' holds what InsertAssessmentUsers actually stored.
                loContainer.AssessmentUserRelationRecords = SelectAssessmentUserRecords(loAssessmentRecord.ID.ToString)
                loContainer.SaveContainer(False, Nothing, True, True, False)
                loContainer = Nothing

                ' The answer is the record with the server-filled fields, serialized as UTF-8 XML,
                ' the same form the client deserializes.
                Dim lbyTemp As Byte() = Encoding.UTF8.GetBytes(ObjectToString(loAssessmentRecord, DeSerializationType.XML))
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    ' The length is set and chunking is turned off before the write, so the client
                    ' receives one body of known size.
                    .ContentLength64 = lbyTemp.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(lbyTemp, 0, lbyTemp.Length)
                    .OutputStream.Dispose()
                End With

                moLogger.Info("SendResponse: ASSESSMENT '{0}' CREATED FROM TEMPLATE '{1}' ({2})", loAssessmentRecord.Name, loTemplateRecord.Name, lsFQAssessmentFile)

            Catch ex As Exception
                ' Mid is 1-based. For "ERR_abc", character 4 is "_", so "abc" is logged. The first
                ' three characters choose the level: "INF" gives Info and any other code gives
                ' Error. Uncoded messages are logged with the full exception.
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
                    ' The full message, including its code, goes back HTML-encoded in the status
                    ' description, and the client HtmlDecodes it.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Cleanup errors are only logged, so they never stop the response below from being
                ' closed.
                Try
                    DeleteFromRequestQueue(loRequestGuid)
                    If ConfigSettings.ActivateMethodTrace Then loswAction.Stop() : Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loswAction.Elapsed.ToString("mm\:ss\:ff"))) : loswAction = Nothing
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try

                ' The response is always closed and keep-alive is turned off, so each request uses
                ' its own connection.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try

        End Sub

#End Region

#Region "Client"


        ''' <summary>
        ''' Sends a request.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Function SendRequest(ByVal poLockOwner As Guid,
                               ByVal poStartDate As Date,
                               ByVal poEndDate As Date,
                               ByVal psName As String,
                               ByVal psDescription As String,
                               ByVal psIdTemplate As String,
                               ByVal psIdSubject As String) As AuditDAO.Records.AssessmentsRecord
            ' Unlike the server side, the client always traces, whatever the configuration says.
            Logging.TraceEnterMethods(Me, "")

            Dim loToReturn As AuditDAO.Records.AssessmentsRecord = Nothing
            Try
                ' The ID is generated here on the client, so the record's identity is fixed before
                ' the request is sent.
                Dim loAssessment As New AuditDAO.Records.AssessmentsRecord
                loAssessment.ID = Guid.NewGuid
                loAssessment.StartDate = poStartDate
                loAssessment.EndDate = poEndDate
                loAssessment.Name = psName
                loAssessment.Description = psDescription
                ' Guid.Parse throws on an empty or malformed template or subject ID before
                ' anything is sent. Only WebException protocol errors are caught below, so this
                ' reaches the caller unchanged.
                loAssessment.IdTemplate = Guid.Parse(psIdTemplate)
                loAssessment.IdSubject = Guid.Parse(psIdSubject)
                ' A new assessment starts in the Stopped state and is attributed to the current
                ' WinUser. The server fills in the dates and the template and subject details.
                loAssessment.State = AuditDAO.Records.AssessmentsRecord.AssessmentState.Stopped
                loAssessment.CreatedBy = Interchanger.WinUser
                loAssessment.ModifiedBy = Interchanger.WinUser

                Dim loExtendedWebClient As Common.ExtendedWebClient = GetNewWebClient()
                Dim lbyTemp As Byte() = Encoding.UTF8.GetBytes(ObjectToString(loAssessment, DeSerializationType.XML))
                ' Only the lock owner travels in the query; the record itself is the POST body.
                Dim loUri = New Uri(GetURI.ToString & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))
                ' UploadData blocks until the server answers and returns the response body as
                ' bytes.
                Dim lByResponse = loExtendedWebClient.UploadData(loUri, "POST", lbyTemp)

                ' The result is the record as the server stored it, with CreateDate, TemplateName
                ' and the other fields it filled in.
                loToReturn = StringToObject(Encoding.UTF8.GetString(lByResponse), GetType(AuditDAO.Records.AssessmentsRecord), DeSerializationType.XML)
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'protocol without connection in error case
                Using loResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    ' Reverses the server's EncodeHTML, and turns "<br>" into line breaks.
                    Dim lsStatusDescription As String = WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
                    ' Coded non-INF server messages lose their code, and INF ones keep it. Uncoded
                    ' ones get the status appended.
                    Throw New Exception(IIf(Mid(lsStatusDescription, 4, 1) = "_", IIf(Left(lsStatusDescription, 3).ToUpper <> "INF", Mid(lsStatusDescription, 5), lsStatusDescription), lsStatusDescription & String.Format(" (status={0})", loResponse.StatusCode.ToString)).ToString, ex)
                End Using

            Finally
                Logging.TraceLeaveMethods(Me, "")

            End Try
            ' Other exceptions, such as connection failures or WebExceptions that aren't protocol
            ' errors, pass through this method unchanged.
            Return loToReturn
        End Function

#End Region

    End Class
End Namespace
