Imports ServiceInterchanger.Interchangers.Common
Imports AuditHandler
Imports ASCommon

Namespace Net.Complex
  ''' <summary>
  ''' Recomputes the stored statistics of one assessment from its .aec container file, saves the
  ''' updated record, and returns it to the client as XML.
  ''' </summary>
  Public Class RecalcAssessmentStatistics
    Inherits BaseInterchangerComplex

#Region "Private properties"
    Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Constructors/Destructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "RecalcAssessmentStatistics"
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

#Region "Public methods"
    Public Overrides Function RequestDuration() As Double
      Return 2
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.2
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Steps: base checks, record lookup (which must succeed), locating &lt;id&gt;.aec in the
    ''' assessments folder, optional user preparation, copying to a temp file, loading the copy,
    ''' building, updating the statistics and the record, then returning the record.
    ''' </summary>
    Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loSWWatch As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loSWWatch = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If
      Dim loRequestID As Guid = Guid.NewGuid
      ' Declared outside Try for use in Finally. lsTargetFile stays empty until the copy, and
      ' File.Exists("") is False, so an earlier failure skips the delete.
      Dim lsAssessmentID As String = ""
      Dim lsTargetFile As String = ""
      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        'get parameter
        Dim loParams As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Text.Encoding.UTF8)
        lsAssessmentID = loParams("assessmentid")
        Dim lsWinUser As String = loParams("winuser")

        ' Guid.Parse rejects a malformed id before the lookup. The raw string is then used for the
        ' file name and the user lookup.
        Dim loAssessments As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(lsAssessmentID))
        If loAssessments Is Nothing Then Throw New Exception($"ERR_Prüfungsdatensatz '{lsAssessmentID}' nicht gefunden")

        'first check if assessment exists
        Dim lsSourceFile As String = IO.Path.Combine(Interchanger.AssessmentsFolder, lsAssessmentID & ".aec")
        ' The .aec file must exist even when the record does. The record's Name goes into the
        ' message.
        If Not IO.File.Exists(lsSourceFile) Then
          Throw New Exception($"ERR_Prüfungsdatei '{(lsAssessmentID & ".aec")}' ({loAssessments.Name}) nicht gefunden")
        End If

        ' One Container object is reused: it is loaded from the source when prerequisites are
        ' checked, and later reloaded from the temp copy.
        Dim loContainer As New Container
        'first check if all users assigned to the assessment have been updated
        If loParams("checkprerequisites") Then
          moLogger.Debug("SendResponse.checkprerequisites: TRUE")
          'load cleaned Assessmentcontainer
          loContainer.LoadContainer(False, lsSourceFile, True, Nothing)
          ' User tables are copied in first. Relation records are fetched from the database only
          ' when the container has none.
          CopyUserTablesIntoContainer(loContainer)
          If loContainer.AssessmentUserRelationRecords Is Nothing Then loContainer.AssessmentUserRelationRecords = SelectAssessmentUserRecords(lsAssessmentID)
          ' This save happens before the copy below, so the prerequisite step is complete before
          ' the temp copy is taken.
          loContainer.SaveContainer(False, Nothing, True, True)
        End If

        'first copy AECfile to temporary container 
        lsTargetFile = IO.Path.Combine(Interchanger.TempFolder, IO.Path.GetFileNameWithoutExtension(IO.Path.GetRandomFileName) & ".recalcAS")
        ' GetRandomFileName yields a name such as "k3j2x1qa.p0w", which becomes
        ' "k3j2x1qa.recalcAS" in the temp folder. The recalculation loads this copy rather than
        ' the source, and overwrite is True.
        IO.File.Copy(lsSourceFile, lsTargetFile, True)
        moLogger.Debug("SendResponse.COPIED: AssessmentFile '{0}' to  TempUpdPermsFile '{1}'", lsSourceFile, lsTargetFile)

        'now update and send the tempfile
        loContainer.LoadContainer(False, lsTargetFile, True, Nothing)
        ' Built after loading and before the statistics are calculated from the container.
        loContainer.BuildAssembly()
        'updates each table counters and builds tableCounters for each. returns values for AssessmentsTablecounters
        UpdateAssessmentStatistics(loAssessments, loContainer)
        'save the changed record
        UpdateAssessmentRecord(loAssessments)

        ' The body is the updated record, XML-serialized and encoded as UTF-8. SendRequest
        ' reverses this with StringToObject of the same type.
        Dim lbyBinary As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(loAssessments, DeSerializationType.XML))
        With poContext.Response
          .ContentType = "application/octet-stream"
          ' LongLength is the byte count, which can differ from the XML's character count for
          ' non-ASCII text.
          .ContentLength64 = lbyBinary.LongLength
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(lbyBinary, 0, lbyBinary.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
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
        'we are not using the moHTTPListener.stop() command,
        'so the client doesn't broke the connection.
        'therefor we have to set the delivery info to the client
        With poContext.Response
          ' Errors become 500 with the message in the status description.
          .StatusCode = 500
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        ' Dequeueing, temp-copy deletion and tracing failures are only logged, so the response is
        ' still closed below.
        Try
          DeleteFromRequestQueue(loRequestID)

          '//cleanup
          If IO.File.Exists(lsTargetFile) Then
            IO.File.Delete(lsTargetFile)
          End If

          If ConfigSettings.ActivateMethodTrace Then
            With loSWWatch
              .Stop()
              Logging.TraceLeaveMethods(Me, $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
            End With
            loSWWatch = Nothing
          End If

        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try
        ' Every path closes the response with keep-alive off.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With

      End Try
    End Sub

    ''' <summary>
    ''' Returns the recalculated record, or Nothing when the body is empty.
    ''' Interchanger.RequestTimeout is set to 200 before GetNewWebClient is called. HTTP errors are
    ''' rethrown with the prefix mapping.
    ''' </summary>
    Public Overloads Function SendRequest(ByVal poAssessmentID As Guid,
                                          ByVal pbCheckPrerequisites As Boolean) As auditDAO.Records.AssessmentsRecord
      Logging.TraceEnterMethods(Me)
      Dim loResult As auditDAO.Records.AssessmentsRecord = Nothing

      Interchanger.RequestTimeout = 200
      Dim lsRequestInfo As String = poAssessmentID.ToString

      Try
        '//calling of the downloadhandler
        Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
        Dim loURI As New Uri(Me.GetURI.ToString &
                              "&assessmentid=" & System.Web.HttpUtility.UrlEncode(poAssessmentID.ToString, System.Text.Encoding.UTF8) &
                              "&checkprerequisites=" & System.Web.HttpUtility.UrlEncode(pbCheckPrerequisites.ToString, System.Text.Encoding.UTF8))

        ' A GET request. The returned bytes are the UTF-8 XML written by SendResponse.
        Dim lbyResult() As Byte = loWebClient.DownloadData(loURI)
        If lbyResult.Length > 0 Then
          loResult = StringToObject(System.Text.Encoding.UTF8.GetString(lbyResult), GetType(auditDAO.Records.AssessmentsRecord), DeSerializationType.XML)
        End If


      Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim loResponse As System.Net.HttpWebResponse = ex.Response
        Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
        ' ERR_ is stripped, INF_ is kept, and unprefixed text gets the status appended. The
        ' WebException becomes the inner exception.
        Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_",
                          IIf(Left(lsMessage, 3).ToUpper <> "INF", Mid(lsMessage, 5), lsMessage),
                          lsMessage & $" (status={loResponse.StatusCode.ToString})").ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me)
      End Try
      Return loResult
    End Function
#End Region

  End Class
End Namespace
