Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Net.Complex

    ''' <summary>
    ''' Server handler that loads a working copy container from TempFolder and returns its value-set
    ''' merge points as XML. The client counterpart deserialises them.
    ''' </summary>
    Public Class GetMergeTargetInfosFromAssessmentWC
        Inherits BaseInterchangerComplex

        ''' <summary>
        ''' There is one shared logger per class. The override below exposes it through the
        ''' protected moLogger property.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "GetMergeTargetInfosFromAssessmentWC"
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As Interchangers.Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.GET
            End Get
        End Property
        Public Overrides ReadOnly Property RequestContentType() As Interchangers.Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.NONE
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As Interchangers.Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 5.0#
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim oWatch As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oWatch = Stopwatch.StartNew() : ASCommon.Logging.TraceEnterMethods(Me, "")
            End If
            ' The same request id goes to ThrowExceptionOnInvalidBaseChecks and later to
            ' DeleteFromRequestQueue in Finally, so the removal runs on success and on failure
            ' alike.
            Dim oRequestGuid As Guid = Guid.NewGuid()
            Try
                'Super Base Checks
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestGuid, pdMaxRequestDuration)

                'Purse Request-Parameter
                Dim oQueryValues As System.Collections.Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                ' This raw string becomes part of a file name only after Guid.Parse has accepted
                ' it below. A missing or malformed id therefore throws there, and no path
                ' characters can reach the name.
                Dim sAssessmentId As String = oQueryValues("assessmentid")
                ' The working copy name is confined to TempFolder.
                Dim sWorkingCopyContainerFileName As String = CombineWithinFolder(Interchanger.TempFolder, oQueryValues("workingcopyfilename"))

                'Read WCC aus Assessmentmap extrahieren und sichern
                Dim oAssessmentsRecord As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentId))
                ' Guid.Parse has already run on the raw id, so this message always shows a
                ' well-formed id.
                If oAssessmentsRecord Is Nothing Then Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", sAssessmentId))
                ' The stored .aec file is only checked for existence. The merge points come from
                ' the working copy.
                Dim sAssessmentName As String = sAssessmentId & ".aec"
                Dim sAssessmentNumber As String = oAssessmentsRecord.Name
                If Not File.Exists(IO.Path.Combine(Interchanger.AssessmentsFolder, sAssessmentName)) Then Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", sAssessmentName, sAssessmentNumber))
                Dim oSourceContainer As New AuditHandler.Container
                ' The container is read from the confined working copy path, not from the
                ' assessment file checked above.
                oSourceContainer.LoadContainer(False, sWorkingCopyContainerFileName, True, Nothing)
                moLogger.Info("SendResponse: ContainerFile '{0}' loaded", sWorkingCopyContainerFileName)
                If oSourceContainer Is Nothing Then Throw New Exception(String.Format("ERR_Der Container konnte nicht aus der Datei '{0}' geladen werden", System.IO.Path.GetFileName(sWorkingCopyContainerFileName)))

                'SEND...
                Dim baReturn() As Byte = Encoding.UTF8.GetBytes(ObjectToString(AuditData.Merge.Series.ValuesSeries.GetValueSetPoints(oSourceContainer.ClasstreeHandler), InterchangerNET.DeSerializationType.XML)) 'Using Standard XML
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    ' The exact length is set and chunking is off, so the client receives a plain
                    ' body of known size.
                    .ContentLength64 = baReturn.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(baReturn, 0, baReturn.Length) : .OutputStream.Dispose()
                End With
            Catch oExc As Exception
                ' Messages follow a three-letter prefix convention. For example,
                ' "ERR_Prüfungsdatei …" has "_" at position 4, so only the text after the prefix
                ' is logged, as an error; an "INF_" message is logged as info; any other message
                ' is logged with its exception.
                If Mid(oExc.Message, 4, 1) = "_" Then
                    Dim sMsg As String = Mid(oExc.Message, 5)
                    If Left(oExc.Message, 3).ToUpper = "INF" Then moLogger.Info("SendResponse: {0}", sMsg) Else moLogger.Error("SendResponse: {0}", sMsg)
                Else
                    moLogger.Error(oExc, "SendResponse: {0}", oExc.Message)
                End If
                With poContext.Response
                    .StatusCode = 500
                    ' The full message, prefix included, goes into the status description. That is
                    ' where the client reads it back.
                    .StatusDescription = EncodeHTML(oExc.Message)
                End With
            Finally
                Try
                    DeleteFromRequestQueue(oRequestGuid)
                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        ' The elapsed time is shown as minutes, seconds and hundredths. oWatch is
                        ' only created when ActivateMethodTrace is set, and this block checks the
                        ' same flag.
                        With oWatch : .Stop() : ASCommon.Logging.TraceLeaveMethods(Me, $"[{ .Elapsed.ToString("mm\:ss\:ff")}]") : End With
                    End If
                Catch oExc As Exception : moLogger.Error(oExc, "SendResponse.FINALLY: {0}", oExc.Message) : End Try
                ' This sits outside the inner Try, so the response is always closed and keep-alive
                ' is switched off, even if the queue removal or the trace throws.
                With poContext.Response
                    .OutputStream.Dispose() : .KeepAlive = False : .Close()
                End With
            End Try
        End Sub


        ''' <summary>
        ''' The target is resolved to a full path and must lie under the base folder. For example,
        ''' base "C:\Temp" with "..\Windows\a" resolves to "C:\Windows\a" and throws. Path.Combine
        ''' returns a rooted second argument unchanged, so an absolute name is caught by the same
        ''' test.
        ''' </summary>
        Private Shared Function CombineWithinFolder(ByVal psBaseFolder As String, ByVal psRelativePath As String) As String
            Dim sCombined As String = IO.Path.Combine(psBaseFolder, psRelativePath)
            Dim sBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(psBaseFolder), ".", psBaseFolder))
            ' A trailing separator is added so that a sibling folder such as "C:\Temp2\a" does not
            ' pass as being inside "C:\Temp". The comparison ignores case.
            If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then sBase &= IO.Path.DirectorySeparatorChar
            If Not IO.Path.GetFullPath(sCombined).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Throw New Exception(String.Format("ERR_Ungültiger Dateiname '{0}'", psRelativePath))
            ' The combined path is returned, not the full one. It is only relative when the base
            ' itself is.
            Return sCombined
        End Function

        ''' <summary>
        ''' Client side: returns Nothing when the body is empty, otherwise the deserialised merge
        ''' point list.
        ''' </summary>
        Public Function SendRequest(ByVal poAssessmentID As Guid, ByVal psWorkingCopyFileName As String) As List(Of AuditData.Merge.Series.ValuesSeriesMergePoint)
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Dim oReturn As List(Of AuditData.Merge.Series.ValuesSeriesMergePoint) = Nothing
            Try
                Dim oWC As Common.ExtendedWebClient = GetNewWebClient()
                ' The parameter names match the ones SendResponse reads, and each value is UTF-8
                ' URL-encoded before it is appended to GetURI. Confining the file name is left to
                ' the server.
                Dim oTargetUri As Uri = New Uri(GetURI().ToString() &
                                                "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString(), Encoding.UTF8) &
                                                "&workingcopyfilename=" & Web.HttpUtility.UrlEncode(psWorkingCopyFileName, Encoding.UTF8))
                Dim baReturn() As Byte = oWC.DownloadData(oTargetUri)
                ' An empty body gives Nothing rather than an empty list.
                If baReturn.Length > 0 Then oReturn = CType(StringToObject(Encoding.UTF8.GetString(baReturn), GetType(List(Of AuditData.Merge.Series.ValuesSeriesMergePoint)), InterchangerNET.DeSerializationType.XML), List(Of AuditData.Merge.Series.ValuesSeriesMergePoint))
                ' Returning inside Try still runs the Finally trace.
                Return oReturn
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                ' Only protocol errors, meaning the server answered with an error status, are
                ' translated here. Timeouts and connection failures propagate as the original
                ' WebException.
                Dim oRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(oRes.StatusDescription).Replace("<br>", vbCrLf)
                ' The server message is HTML-decoded and <br> becomes CRLF. An "ERR_" prefix is
                ' stripped, an "INF_" message is kept whole, and an unprefixed message gets the
                ' status appended, for example " (status=InternalServerError)".
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", oRes.StatusCode.ToString)).ToString, ex)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
        End Function

    End Class

End Namespace
