' Returns the template record stored inside an assessment file, as XML. SendResponse checks that
' the assessment record and its .aec file exist. It then builds a lock chain for the caller's lock
' owner, covering both the record and the file, and continues only when
' ThrowExceptionOnMissingLocks accepts the chain. Next it reads a randomly named copy of the file
' as a zip, extracts the template record, serializes it, and deletes the copy in Finally.
' SendRequest deserializes the reply back into a TemplatesRecord.
Imports System.Net
Imports System.Text
Imports ASCommon
Imports auditDAO.Records
Imports AuditHandler.ContainerStructure
Imports AEZip
Imports System.IO
Imports NLog
Namespace Net.Complex

  Public Class GetTemplateRecordFromAssessmentFile
    Inherits BaseInterchangerComplex

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "GetTemplateRecordFromAssessmentFile"
      End Get
    End Property

    Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
      Get
        Return Common.InterchangeRequestMethodType.GET
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
      Get
        Return Common.InterchangeRequestContentType.NONE
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
      Get
        Return Common.InterchangeResponseContentType.FILE
      End Get
    End Property

    ''' <summary>
    ''' Builds two locks under one owner ID, one on the assessment record and one on the
    ''' assessment's file in the assessments folder. Both take the interchanger's performance
    ''' factor, the given duration and the user. SendResponse passes a duration of 0 and uses the
    ''' chain only for the missing-lock check.
    ''' </summary>
    Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poAssessmentGuid As Guid) As ICLockChain

      Dim loLockChain As New ICLockChain(poLockOwner)
      Dim loLocks As List(Of ICLock) = loLockChain.Locks

      loLocks.Add(New ICAssessmentRecordLock(loLockChain.OwnerID, poAssessmentGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
      loLocks.Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      Return loLockChain

    End Function

    Public Overrides Function RequestDuration() As Double
      Return 30.0
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.2
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loSWbenchmark As Stopwatch = Nothing

      If ConfigSettings.ActivateMethodTrace Then
        loSWbenchmark = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me, "")
      End If

      Dim loRequestID As Guid = Guid.NewGuid
      Dim lsAssessmentRecordID As String = ""
      ' Starts empty, so File.Exists in Finally finds nothing to delete when a failure happens
      ' before a path is chosen.
      Dim lsTmpFilePath As String = ""

      Try

        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loQueryString = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        lsAssessmentRecordID = Web.HttpUtility.UrlDecode(loQueryString("assessmentid"))
        ' GetRandomFileName gives each request its own name, so concurrent reads of the same
        ' assessment work on separate copies.
        lsTmpFilePath = Path.Combine(Interchanger.TempFolder, Path.GetRandomFileName)

        Dim loAssessmentRecord As AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentRecordID))

        If loAssessmentRecord Is Nothing Then
          Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", lsAssessmentRecordID))
        End If

        Dim lsSourceAssessmentFilePath As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentRecordID & ".aec")

        If Not File.Exists(lsSourceAssessmentFilePath) Then
          Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", lsAssessmentRecordID & ".aec", loAssessmentRecord.Name))
        End If

        ' The winuser value from the query is attached to both locks built below.
        Dim lsWinUser As String = Web.HttpUtility.UrlDecode(loQueryString("winuser"), Encoding.UTF8)
        Dim lsUserName As String = SelectUserRecord(lsWinUser).Name

        Dim lsLockOwner As String = Web.HttpUtility.UrlDecode(loQueryString("lockowner"))
        ' A lockowner that is missing or not a GUID makes Guid.Parse throw before any file is
        ' copied.
        Dim loLockChain As ICLockChain = GetLockChain(Guid.Parse(lsLockOwner), lsWinUser, 0, Guid.Parse(lsAssessmentRecordID))
        ThrowExceptionOnMissingLocks(loLockChain)

        ' The record is read from a copy rather than the stored assessment file, and the copy is
        ' removed in Finally whatever happens.
        File.Copy(lsSourceAssessmentFilePath, lsTmpFilePath, True)
        moLogger.Debug("SendResponse.COPIED: Assessment to LockFile '{0}'", lsTmpFilePath)

        Dim loTemplateRecord As TemplatesRecord = Nothing

        ' The zip is closed in its own Finally, so the handle on the copy is released before the
        ' outer cleanup tries to delete it.
        Dim loZipFile As BaseZipFile = Open(lsTmpFilePath, "")
        Try
          loTemplateRecord = SelectTemplateRecordFromZipFile(loZipFile)
        Finally
          loZipFile.Close()
        End Try
        loZipFile = Nothing

        ' The record is sent as UTF-8 XML text; SendRequest reverses this with StringToObject for
        ' TemplatesRecord.
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(ObjectToString(loTemplateRecord, DeSerializationType.XML))
        With poContext.Response
          .ContentType = "application/octet-stream"
          .ContentLength64 = buffer.Length
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(buffer, 0, buffer.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
        If Strings.Mid(ex.Message, 4, 1) = "_" Then
          Dim lsMsg As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper = "INF" Then
            moLogger.Info("SendResponse: {0}", lsMsg)
          Else
            moLogger.Error("SendResponse: {0}", lsMsg)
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

          ' A failed delete is only logged, so the request still leaves the queue and the response
          ' is still closed.
          Try
            If File.Exists(lsTmpFilePath) Then
              File.Delete(lsTmpFilePath)
              moLogger.Debug("SendResponse.DELETED: LockFile '{0}'", lsTmpFilePath)
            End If
          Catch ex As Exception
            moLogger.Error("SendResponse.IGNOREDCOMPLETELY: {0}", ex.Message)
          End Try

          DeleteFromRequestQueue(loRequestID)

          If ConfigSettings.ActivateMethodTrace Then
            With loSWbenchmark
              .Stop()
              Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
            End With
          End If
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

    Public Function SendRequest(poLockOwner As Guid, poAssessmentID As Guid) As TemplatesRecord

      Logging.TraceEnterMethods(Me, "")

      Dim loTemplateRecord As TemplatesRecord = Nothing

      Try

        Dim loWC As Common.ExtendedWebClient = GetNewWebClient()

        ' Both IDs are URL-encoded and appended with '&' to the query that GetURI returns.
        Dim uri As New Uri(GetURI.ToString & "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString, Encoding.UTF8) & "&lockowner=" & Web.HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))

        Dim lada As Byte() = loWC.DownloadData(uri)

        ' An empty body returns Nothing instead of a record.
        If lada.Length > 0 Then
          loTemplateRecord = StringToObject(Encoding.UTF8.GetString(lada), GetType(TemplatesRecord), DeSerializationType.XML)
        End If

      Catch ex As System.Net.WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = ex.Response
        Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' After '<br>' becomes a line break, 'ERR_x' loses its prefix, 'INF_x' keeps it, and any
        ' other description gets ' (status=' plus the status code name appended; the WebException
        ' is kept as the inner exception.
        Throw New Exception(IIf(Strings.Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", response.StatusCode.ToString)).ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me, "")

      End Try

      Return loTemplateRecord

    End Function

  End Class

End Namespace
