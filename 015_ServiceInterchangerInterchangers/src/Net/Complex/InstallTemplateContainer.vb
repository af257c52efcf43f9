Imports ServiceInterchanger
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    ''' <summary>
    ''' Client side of template installation: uploads a template file as the raw POST body, with its
    ''' metadata in the query.
    ''' </summary>
    Public Class InstallTemplateContainer
        Inherits BaseInterchangerComplex


#Region " Declarations "
        ''' <summary>
        ''' One logger is shared by all instances of this class.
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
                Return "InstallTemplateContainer"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                ' The request body is the raw template file. The server sends no response body
                ' back, only a status.
                Return InterchangeRequestContentType.FILE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property


        ''' <summary>
        ''' Only a replacement needs locks, on the existing template record and file. A new install
        ''' returns an empty chain.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal pbIsReplacement As Boolean, ByVal poTemplateGuid As Guid) As ICLockChain
            ' The chain is always returned, so the server can run the same missing-lock check for
            ' new installs and for replacements.
            Dim loLockChain As New ICLockChain(poLockOwner)
            If pbIsReplacement Then
                With loLockChain.Locks
                    ' Both locks are keyed by the template ID that the client sent, which is the
                    ' ID of the template being replaced.
                    .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, PerformanceFactor, pdDuration, psWinUser))
                    .Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), PerformanceFactor, pdDuration, psWinUser))
                End With
            End If
            Return loLockChain
        End Function


        Public Overrides Function RequestDuration() As Double
            Return 2
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region 'AbstractInterchanger

#Region "Server"

        ''' <summary>
        ''' Stores the posted template container as &lt;id&gt;.aet and its template record, read from
        ''' the container. A new install gets a new ID; a replacement keeps the ID of the locked
        ''' template it replaces, so the assessments made from it stay linked.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim loswAction As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then loswAction = Stopwatch.StartNew : Logging.TraceEnterMethods(Me, "")

            Dim loRequestGuid As Guid = Guid.NewGuid()
            ' Starts as an empty path so that the Finally block's File.Exists check is simply
            ' false when the request fails before the upload is written.
            Dim lsFQUploadFile As String = ""

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestGuid, pdMaxRequestDuration)

                Dim loParameters As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                Dim lsWinUser As String = loParameters("winuser")
                ' CBool accepts the "True" or "False" text that the client sends. A missing or
                ' different value throws an uncoded exception, which is logged with its stack and
                ' returned with status 500.
                Dim lbIsReplacement As Boolean = CBool(loParameters("isreplacement"))
                Dim loTemplateID As Guid = Guid.Parse(loParameters("templateid"))

                ' ParseQueryString has already URL-decoded the value, so Guid.Parse receives the
                ' plain text.
                ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loParameters("lockowner")), lsWinUser, 0.0, lbIsReplacement, loTemplateID))

                Dim loOldTemplateRecord As AuditDAO.Records.TemplatesRecord = Nothing
                If lbIsReplacement Then
                    loOldTemplateRecord = SelectTemplateRecord(loTemplateID.ToString)
                    If loOldTemplateRecord Is Nothing Then
                        Throw New Exception(String.Format("ERR_Zu ersetzender Vorlagendatensatz '{0}' nicht gefunden", loTemplateID))
                    End If
                Else
                    ' For a new install the sent template ID is discarded. Its lock chain was
                    ' empty, so the ID only matters for replacements.
                    loTemplateID = Guid.NewGuid
                End If

                ' A random file name in the temp folder keeps concurrent uploads from overwriting
                ' each other.
                lsFQUploadFile = Path.Combine(Interchanger.TempFolder, Path.GetRandomFileName)
                File.WriteAllBytes(lsFQUploadFile, New BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64)))
                moLogger.Debug("SendResponse.FILE WRITTEN: Template '{0}' to '{1}'", loParameters("filename"), lsFQUploadFile)

                ' The container is opened only to read the template record from it. The Finally
                ' block closes it even when reading fails, and before the file is copied.
                Dim loZipFile As AEZip.BaseZipFile = AuditHandler.ContainerStructure.Open(lsFQUploadFile, "")
                Dim loTemplateRecord As AuditDAO.Records.TemplatesRecord = Nothing
                Try
                    loTemplateRecord = SelectTemplateRecordFromZipFile(loZipFile)
                Finally
                    loZipFile.Close()
                End Try
                If loTemplateRecord Is Nothing Then
                    Throw New Exception(String.Format("ERR_Die Datei '{0}' enthält keine Vorlageninformationen", loParameters("filename")))
                End If

                With loTemplateRecord
                    ' The ID stored inside the container is replaced by the server's choice, so a
                    ' replacement keeps the old template's ID.
                    .ID = loTemplateID
                    ' The client's create date must match "dd.MM.yyyy HH:mm:ss" exactly. Any other
                    ' form makes ParseExact throw.
                    .CreateDate = Date.ParseExact(loParameters("createdate"), "dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    .ModifyDate = Date.Now
                End With

                Dim lsFQTemplateFile As String = Path.Combine(Interchanger.TemplatesFolder, GetTemplateFilename(loTemplateID))
                ' overwrite is True because a replacement writes over the existing file of the
                ' same ID. A new install always gets a fresh ID.
                File.Copy(lsFQUploadFile, lsFQTemplateFile, True)
                ' The old record is deleted before the new one, which has the same ID, is
                ' inserted.
                If loOldTemplateRecord IsNot Nothing Then
                    DeleteTemplateRecord(loOldTemplateRecord)
                End If
                InsertTemplateRecord(loTemplateRecord)

                moLogger.Info("SendResponse: TEMPLATE '{0}' INSTALLED ({1})", loTemplateRecord.Name, lsFQTemplateFile)

                ' Success is signalled only by status 200, and no body is written.
                poContext.Response.StatusCode = 200

            Catch ex As Exception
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
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                Try
                    ' The temporary upload is always removed. The installed copy in the templates
                    ' folder is kept.
                    If File.Exists(lsFQUploadFile) Then File.Delete(lsFQUploadFile)
                    DeleteFromRequestQueue(loRequestGuid)
                    If ConfigSettings.ActivateMethodTrace Then loswAction.Stop() : Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loswAction.Elapsed.ToString("mm\:ss\:ff"))) : loswAction = Nothing
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try

                ' The response is always closed with keep-alive off, whether the request succeeded
                ' or failed.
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
        ''' Returns nothing. Success means the server answered with a status that UploadData does
        ''' not treat as an error.
        ''' </summary>
        Public Sub SendRequest(poLockOwner As Guid, psFilenameToInstall As String, pbIsReplacement As Boolean, pdtCreateDate As Date, poTemplateId As Guid)

            Logging.TraceEnterMethods(Me, "")
            Try
                Dim loClient As Common.ExtendedWebClient = GetNewWebClient()
                ' The whole file is read into memory. A missing or unreadable file throws here
                ' before any request is sent.
                Dim lbyFileBuffer As Byte() = File.ReadAllBytes(psFilenameToInstall)
                ' Only the file name is sent, not its local path. The create date goes in the
                ' fixed pattern "dd.MM.yyyy HH:mm:ss", and the replacement flag as "True" or
                ' "False".
                Dim loUri = New Uri(GetURI.ToString & ("&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8) & "&filename=" & HttpUtility.UrlEncode(Path.GetFileName(psFilenameToInstall), Encoding.UTF8) & "&createdate=" & HttpUtility.UrlEncode(pdtCreateDate.ToString("dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), Encoding.UTF8) & "&isreplacement=" & HttpUtility.UrlEncode(pbIsReplacement.ToString, Encoding.UTF8) & "&templateid=" & HttpUtility.UrlEncode(poTemplateId.ToString, Encoding.UTF8)))
                ' The response body is ignored because the server sends no content.
                loClient.UploadData(loUri, "POST", lbyFileBuffer)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'protocol without connection in error case
                Dim loResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                ' Reverses the server's EncodeHTML, and turns "<br>" into line breaks before the
                ' text is reformatted below.
                Dim lsStatusDescription As String = WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' Coded non-INF server messages lose their code, and INF ones keep it. Uncoded
                ' ones get the status appended.
                Throw New Exception(IIf(Mid(lsStatusDescription, 4, 1) = "_", IIf(Left(lsStatusDescription, 3).ToUpper <> "INF", Mid(lsStatusDescription, 5), lsStatusDescription), lsStatusDescription & String.Format(" (status={0})", loResponse.StatusCode.ToString)).ToString, ex)
            Finally
                ' Tracing is always closed here, whether the upload succeeded or threw.
                Logging.TraceLeaveMethods(Me, "")

            End Try


        End Sub

#End Region

    End Class

End Namespace
