' Creates a working copy of an assessment on the server and asks for one from the client.
' SendResponse looks up the assessment record and copies its .aec file into the temp folder under
' a fresh GUID. It also copies the history zip under the same GUID, or creates an empty zip when
' none exists. It answers with the copied file's name as UTF-8 bytes. SendRequest calls this
' action over HTTP, returns that name, and turns a 500 status description back into an exception.
Imports System.Net
Imports System.Text
Imports ASCommon
Imports auditDAO.Records
Imports dorvitec.SharpZip
Imports AEZip
Imports AuditHandler.ContainerStructure
Imports System.IO
Imports NLog
Namespace Net.Complex

  Public Class CreateAssessmentWorkingCopies
    Inherits BaseInterchangerComplex

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "CreateWorkingCopy"
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
      Get
        Return Common.InterchangeRequestContentType.NONE
      End Get
    End Property

    Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
      Get
        Return Common.InterchangeRequestMethodType.GET
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
      Get
        Return Common.InterchangeResponseContentType.NONE
      End Get
    End Property

    Public Overrides Function RequestDuration() As Double
      Return 0.02
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.25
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

      ' Passed to the base checks and removed from the request queue in Finally on every path,
      ' success or failure.
      Dim loRequestID As Guid = Guid.NewGuid
      Dim lsAssessmentRecordID As String = ""

      Try

        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loQueryString = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        lsAssessmentRecordID = Web.HttpUtility.UrlDecode(loQueryString("assessmentid"))

        ' A missing or malformed assessmentid makes Guid.Parse throw, which ends in the 500 branch
        ' just like a failed lookup.
        Dim loAssessmentRecord As AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentRecordID))

        If loAssessmentRecord Is Nothing Then
          Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", lsAssessmentRecordID))
        End If

        Dim lsSourceAssessmentFilePath As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentRecordID & ".aec")

        If Not File.Exists(lsSourceAssessmentFilePath) Then
          Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", lsAssessmentRecordID & ".aec", loAssessmentRecord.Name))
        End If

        ' One GUID names both copies, so the assessment copy and its history copy differ only by
        ' extension: GUID g gives g + msAssessmentWCFileExtension and g + msHistoryWCFileExtension
        ' in the temp folder.
        Dim loWCID As Guid = Guid.NewGuid
        Dim lsTmpFileName As String = loWCID.ToString & msAssessmentWCFileExtension
        Dim lsTmpFilePath As String = Path.Combine(Interchanger.TempFolder, lsTmpFileName)
        File.Copy(lsSourceAssessmentFilePath, lsTmpFilePath, True)
        moLogger.Debug("SendResponse.COPIED: Assessment '{0}' to WorkingCopyFile '{1}'", lsSourceAssessmentFilePath, lsTmpFilePath)

        ' die zugehörige zip-file mit kopieren.
        Dim lsSourceFilePath As String = Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentRecordID & msHistoryZipFilePostfix)
        Dim lsTmpFilePathHistory As String = Path.Combine(Interchanger.TempFolder, loWCID.ToString & msHistoryWCFileExtension)
        If File.Exists(lsSourceFilePath) Then
          File.Copy(lsSourceFilePath, lsTmpFilePathHistory, True)
          moLogger.Debug("SendResponse.COPIED: History to WorkingCopyFile '{0}'", lsTmpFilePathHistory)
        Else
          ' With no stored history zip, an empty zip with Zip64 on is created, so a working copy
          ' always has a history file beside it.
          dorvitec.SharpZip.CreateFile(lsTmpFilePathHistory, True, "", ICSharpCode.SharpZipLib.Zip.UseZip64.On)
          moLogger.Debug("SendResponse.CREATED: WorkingCopyFile for History '{0}'", lsTmpFilePathHistory)
        End If

        ' Only the bare file name is sent, not the temp path; DeleteTempFile accepts such a name
        ' and resolves it against the same temp folder.
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(lsTmpFileName)
        With poContext.Response
          .ContentType = "application/octet-stream"
          .ContentLength64 = buffer.Length
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(buffer, 0, buffer.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
        ' A fourth character of '_' marks a coded message such as 'ERR_x' or 'INF_x'. The prefix
        ' is stripped, INF goes to the info log and any other prefix to the error log without a
        ' stack trace. Uncoded messages are logged together with the exception.
        If Strings.Mid(ex.Message, 4, 1) = "_" Then
          Dim lsMsg As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper = "INF" Then
            moLogger.Info(String.Format("SendResponse: {0}", lsMsg))
          Else
            moLogger.Error(String.Format("SendResponse: {0}", lsMsg))
          End If
        Else
          moLogger.Error(ex, "SendResponse: {0}", ex.Message)
        End If

        With poContext.Response
          .StatusCode = 500
          ' The full message, prefix included, is sent HTML-encoded in the status description,
          ' which SendRequest decodes.
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        ' Cleanup errors are only logged, so the response below is still closed.
        Try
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


        ' The response is closed here on every path, even after the success branch has already
        ' disposed its stream.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With

      End Try

    End Sub

    Public Function SendRequest(poAssessmentID As Guid) As String

      Logging.TraceEnterMethods(Me, "")
      Dim lsSourceTmpFileName As String = ""

      Try

        Dim loWC As Common.ExtendedWebClient = GetNewWebClient()

        ' The ID is appended with '&', so it joins the query that GetURI already returns.
        Dim uri As New Uri(GetURI.ToString & "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString, Encoding.UTF8))

        Dim lada As Byte() = loWC.DownloadData(uri)

        If lada.Length > 0 Then
          lsSourceTmpFileName = Encoding.UTF8.GetString(lada)
        End If

      Catch ex As System.Net.WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = ex.Response
        Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' After '<br>' is turned into line breaks: 'ERR_Not found' becomes 'Not found', 'INF_Busy'
        ' stays whole, and 'Boom' becomes 'Boom (status=InternalServerError)'. The WebException is
        ' kept as the inner exception.
        Throw New Exception(IIf(Strings.Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", response.StatusCode.ToString)).ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me, "")

      End Try

      Return lsSourceTmpFileName

    End Function

  End Class

End Namespace
