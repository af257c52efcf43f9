' Writes a client's working copy of an assessment back as the stored assessment file. SendResponse
' checks the assessment record and its .aec file, confines workingcopyfilename to
' Interchanger.TempFolder and loads the working copy as a container. It optionally copies user
' tables into the container, then updates the assessment record. Finally it overwrites the .aec
' file, removes the working copy and moves any history file. SendRequest is the matching client
' call that sends the three query values. Success returns 200 with no body; every failure returns
' 500 with the message as status description.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace Net.Complex

    Public Class RestoreAssessmentWorkingCopy
        Inherits BaseInterchangerComplex

        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "RestoreWorkingCopy"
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
            Return 10
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.6
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim oWatch As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oWatch = Stopwatch.StartNew() : ASCommon.Logging.TraceEnterMethods(Me, "")
            End If
            Dim oRequestGuid As Guid = Guid.NewGuid()
            Dim sAssessmentId As String = ""
            Dim sWorkingCopyfile As String = ""
            Try
                'Do the BasicStuff
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestGuid, pdMaxRequestDuration)

                'Get Request-Values and check them
                Dim oQueryValues As System.Collections.Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                ' A missing or malformed id makes Guid.Parse throw, which reaches the outer Catch
                ' as an uncoded error logged with its exception.
                sAssessmentId = oQueryValues("assessmentid")
                Dim oAssessmentsRecord As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentId))
                If oAssessmentsRecord Is Nothing Then Throw New Exception(String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", sAssessmentId))

                'Prepare workincopyfile
                Dim sAssessmentName As String = sAssessmentId & ".aec"
                Dim sAssessmentNumber As String = oAssessmentsRecord.Name
                ' Only existence of the stored file is checked here; it is overwritten further
                ' down.
                If Not File.Exists(IO.Path.Combine(Interchanger.AssessmentsFolder, sAssessmentName)) Then Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", sAssessmentName, sAssessmentNumber))
                ' The client chooses the working-copy name, so it is confined to the temp folder;
                ' a path escaping it raises an ERR_ exception before the file is opened.
                sWorkingCopyfile = CombineWithinFolder(Interchanger.TempFolder, oQueryValues("workingcopyfilename"))

                'Do the copy an delete anything
                Try


                    Dim oSourceContainer As New AuditHandler.Container
                    oSourceContainer.LoadContainer(False, sWorkingCopyfile, True, Nothing)
                    ' The flag arrives as the text of a Boolean from SendRequest ("True" or
                    ' "False"), which CBool parses.
                    If CBool(oQueryValues("useserverprocessing")) Then
                        CopyUserTablesIntoContainer(oSourceContainer)
                        moLogger.Debug("SendResponse.USESERVERPROCESSING: True")
                    End If

                    ' The record is updated from the container before the file copy, so if the
                    ' copy below fails the record already reflects the working copy while the .aec
                    ' file is unchanged.
                    UpdateAssessmentFromContainer(oAssessmentsRecord, sAssessmentId, oSourceContainer)
                    oSourceContainer = Nothing

                    ' Okay, lets copy it
                    moLogger.Debug("SendResponse.BEFORECOPYING: WorkingCopyFile '{0}' to Assessment '{1}'", sWorkingCopyfile, IO.Path.Combine(Interchanger.AssessmentsFolder, sAssessmentName))
                    ' Overwrite is allowed; the working copy is deleted only after a successful
                    ' copy, so a failed copy leaves it in the temp folder.
                    File.Copy(sWorkingCopyfile, IO.Path.Combine(Interchanger.AssessmentsFolder, sAssessmentName), True)
                    moLogger.Debug("SendResponse.COPIED: WorkingCopyFile '{0}' to Assessment '{1}'", sWorkingCopyfile, IO.Path.Combine(Interchanger.AssessmentsFolder, sAssessmentName))
                    File.Delete(sWorkingCopyfile)
                    moLogger.Debug("SendResponse.DELETED: WorkingCopyFile '{0}'", sWorkingCopyfile)

                    ' The history file is found by the working copy's base name plus
                    ' msHistoryWCFileExtension in the temp folder and stored under the assessment
                    ' id plus msHistoryZipFilePostfix. It is optional and handled only after the
                    ' main file is in place.
                    Dim sWorkingCopyHistoryDestination As String = Path.Combine(Interchanger.AssessmentsFolder, sAssessmentId & msHistoryZipFilePostfix)
                    Dim sWorkingCopyHistoryFile As String = Path.Combine(Interchanger.TempFolder, Path.GetFileNameWithoutExtension(sWorkingCopyfile) & msHistoryWCFileExtension)
                    If File.Exists(sWorkingCopyHistoryFile) Then
                        File.Copy(sWorkingCopyHistoryFile, sWorkingCopyHistoryDestination, True)
                        moLogger.Debug("SendResponse.COPIED: WorkingHistoryCopyFile '{0}' to History '{1}'", sWorkingCopyHistoryFile, sWorkingCopyHistoryDestination)
                        File.Delete(sWorkingCopyHistoryFile)
                        moLogger.Debug("SendResponse.DELETED: WorkingCopyFile for History'{0}'", sWorkingCopyHistoryFile)
                    End If

                Catch ex As Exception
                    ' Exact type comparison is used, so subclasses such as
                    ' DirectoryNotFoundException are not mapped. The three listed types become an
                    ' INF_ "in progress" message naming the assessment, which the outer Catch logs
                    ' as info. Every other exception, including INF-coded ones, is rethrown
                    ' unchanged by the Throw below.
                    If ex.GetType Is GetType(IOException) OrElse ex.GetType Is GetType(UnauthorizedAccessException) OrElse ex.GetType Is GetType(FileNotFoundException) Then ' File is being processed ' Exception code depends on time of processing, so it may vary
                        moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
                        Throw New Exception(String.Format("INF_Die Prüfung '{0}' ist in Bearbeitung", oAssessmentsRecord.Name))
                    ElseIf Left(ex.Message, 3).ToUpper = "INF" Then
                        ' Nothing
                    End If
                    Throw
                End Try

                ' Only the status is set; no body is written, so SendRequest normally returns "".
                poContext.Response.StatusCode = HttpStatusCode.OK

            Catch oExc As Exception
                ' The fourth character decides whether the message carries a code; INF messages
                ' are logged at info level, other coded ones as errors without the prefix.
                If Mid(oExc.Message, 4, 1) = "_" Then
                    Dim sMsg As String = Mid(oExc.Message, 5)
                    If Left(oExc.Message, 3).ToUpper = "INF" Then moLogger.Info(String.Format("SendResponse: {0}", sMsg)) Else moLogger.Error(String.Format("SendResponse: {0}", sMsg))
                Else
                    moLogger.Error(oExc, "SendResponse: {0}", oExc.Message)
                End If
                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError ' 500
                    .StatusDescription = EncodeHTML(oExc.Message)
                End With
            Finally
                Try
                    DeleteFromRequestQueue(oRequestGuid)
                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        With oWatch : .Stop() : ASCommon.Logging.TraceLeaveMethods(Me, $"[{ .Elapsed.ToString("mm\:ss\:ff")}]") : End With
                    End If
                Catch oExc As Exception : moLogger.Error(oExc, "SendResponse.FINALLY: {0}", oExc.Message) : End Try
                ' Outside the inner Try, so the response is closed even if queue cleanup or
                ' tracing throws.
                With poContext.Response
                    .OutputStream.Dispose() : .KeepAlive = False : .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Throws an ERR_ exception when the full combined path leaves the base folder. The base
        ''' gets a trailing separator, so a sibling such as "Temp2" does not pass for "Temp". An
        ''' empty relative path resolves to the base itself and is rejected. Returns the unresolved
        ''' combination.
        ''' </summary>
        Private Shared Function CombineWithinFolder(ByVal psBaseFolder As String, ByVal psRelativePath As String) As String
            Dim sCombined As String = Path.Combine(psBaseFolder, psRelativePath)
            Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psBaseFolder), ".", psBaseFolder))
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
            If Not Path.GetFullPath(sCombined).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Throw New Exception(String.Format("ERR_Ungültiger Dateiname '{0}'", psRelativePath))
            Return sCombined
        End Function

        ''' <summary>
        ''' Appends the id, working-copy name and flag URL-encoded with "&amp;" to GetURI; the flag
        ''' is sent as "True" or "False". On a protocol error the server message is rethrown: other
        ''' coded messages lose their prefix, INF_ messages stay whole, and uncoded ones get the
        ''' status appended.
        ''' </summary>
        Public Function SendRequest(ByVal poAssessmentID As Guid, ByVal psWorkingCopyFileName As String, ByVal pbUseServerprocessing As Boolean) As String
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Dim sReturn As String = ""
            Try
                Dim wc As Common.ExtendedWebClient = GetNewWebClient()
                Dim targetUri As Uri = New Uri(GetURI().ToString() &
                                               "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString(), Encoding.UTF8) &
                                               "&workingcopyfilename=" & Web.HttpUtility.UrlEncode(psWorkingCopyFileName, Encoding.UTF8) &
                                               "&useserverprocessing=" & Web.HttpUtility.UrlEncode(pbUseServerprocessing.ToString(), Encoding.UTF8))
                Dim readData() As Byte = wc.DownloadData(targetUri)
                If readData.Length > 0 Then
                    sReturn = Encoding.UTF8.GetString(readData)
                End If
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(oRes.StatusDescription).Replace("<br>", vbCrLf)
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", oRes.StatusCode.ToString)).ToString, ex)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
            Return sReturn
        End Function

    End Class

End Namespace
