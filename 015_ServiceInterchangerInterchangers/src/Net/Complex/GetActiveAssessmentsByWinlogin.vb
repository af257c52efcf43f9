Imports System.Collections.Specialized
Imports System.Net
Imports System.Web
Imports ASCommon
Imports ASCommon.Logging
Imports auditDAL.Handlers
Imports auditDAO
Imports auditDAO.Queries
Imports auditDAO.Records
Imports AuditData
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    ''' <summary>
    ''' Serves and consumes one GET exchange: the server side returns, as an XML file body, the
    ''' activated assessments linked to a Windows login, and the client side downloads that body and
    ''' turns it back into a list.
    ''' </summary>
    Public Class GetActiveAssessmentsByWinlogin
        Inherits BaseInterchangerComplex

        ''' <summary>
        ''' One logger is shared by all instances; NLog names it after this class, and the moLogger
        ''' override hands it to the base class.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger() As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "GetActiveAssessmentsByWinlogin"
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property
        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 1.5
        End Function
        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The stopwatch and trace calls run only when ActivateMethodTrace is on; the outer Catch
        ''' turns every failure into a 500 response, and the Finally always removes the request from
        ''' the queue and closes the connection.
        ''' </summary>
        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim stimeKeeper As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                stimeKeeper = Stopwatch.StartNew
                TraceEnterMethods(Me, "")
            End If

            ' The request ID is created before the Try, so the Finally can remove it from the
            ' request queue even when the base checks throw.
            Dim gID As Guid = Guid.NewGuid()

            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, gID, pdMaxRequestDuration)

                Dim Params As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                Dim sWinUser As String = HttpUtility.UrlDecode(Params("winuser"))

                Dim aResultList As New List(Of AssessmentsRecord)

                ' This transaction spans the whole read and the writing of the response body, and
                ' it is committed only after the body has been sent.
                Dim moRecordhandler As New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
                moRecordhandler.BeginTransaction()
                Try

                    Dim gUserID As Guid = Guid.Empty

                    ' Error messages carry a three-letter prefix and an underscore; the outer
                    ' Catch uses that prefix to choose the log level. An unknown user is ERR,
                    ' while an inactive or unlicensed login is INF.
                    Dim oUser As UsersRecord = SelectUserRecord(sWinUser)
                    If oUser Is Nothing Then Throw New Exception(String.Format("ERR_Benutzerdatensatz '{0}' nicht gefunden.", sWinUser))
                    If Not oUser.Active Then Throw New Exception(String.Format("INF_Der Windows-Login '{0}' ist inaktiv.", sWinUser))
                    If Not oUser.LicenseAE Then Throw New Exception(String.Format("INF_Der Windows-Login '{0}' besitzt keine AuditEditor-Lizenz.", sWinUser))
                    gUserID = oUser.ID

                    'Prüfungen lesen

                    Dim AssLinkHandler As New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)
                    Dim query As Query

                    '1) Assessments verlinkt zum aktuell ausführenden Benutzer lesen
                    query = New Query
                    ' A single OR condition works as a plain filter: link rows whose id_benutzer
                    ' equals the user's ID.
                    query.OrConditions.Add(New WhereCondition With {
                        .ColumnName = "id_benutzer",
                        .Operator = ConditionOperators.Equal,
                        .Value = gUserID
                    })
                    ' Each handler has its own transaction, and these are nested. The inner ones
                    ' commit first, and on failure each Catch rolls back its own transaction and
                    ' rethrows, so all of them unwind in turn.
                    AssLinkHandler.BeginTransaction()
                    Try
                        Dim bAnyResult As Boolean = False
                        Dim aUserAssList As List(Of AssessmentUserRecord) = AssLinkHandler.SelectObjects(query)
                        If aUserAssList.Count = 0 Then Throw New Exception(String.Format("INF_Für den Windows-Login '{0}' wurden keine lizensierten Prüfungen gefunden.", sWinUser))

                        '2) Für die gelesenen Assessments je die Assessment Daten (Namen) nachladen
                        Dim MainAssHandler As New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)
                        MainAssHandler.BeginTransaction()
                        Try
                            bAnyResult = False
                            Dim iNonReleased As Integer = 0
                            Dim iNoVars As Integer = 0
                            For Each oUserAss As AssessmentUserRecord In aUserAssList
                                ' iNoVars only feeds the message below; whether an assessment is
                                ' included is decided separately at the activation check.
                                If oUserAss.TotalVarsUserAssigned = 0 AndAlso
                                        oUserAss.VarsUsergroupsAssigned = 0 Then iNoVars += 1

                                'Assessments prüfen und nur die freigegebene mit lesen Rechten zurückgeben
                                query = New Query
                                ' One query is run per link row, so two link rows pointing at the
                                ' same assessment add that assessment twice.
                                query.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, oUserAss.idAssessment))

                                Dim aResult As List(Of AssessmentsRecord) = MainAssHandler.SelectObjects(query)
                                For Each oAss As AssessmentsRecord In aResult
                                    ' Only activated assessments whose link row has user variables
                                    ' or user groups assigned are returned. Each non-activated
                                    ' record adds one to iNonReleased.
                                    If oAss.State = AssessmentsRecord.AssessmentState.Activated Then
                                        If oUserAss.TotalVarsUserAssigned > 0 OrElse oUserAss.UserGroupsAssigned > 0 Then
                                            bAnyResult = True
                                            aResultList.Add(oAss)
                                        End If
                                    Else
                                        iNonReleased += 1
                                    End If
                                Next
                            Next
                            ' Example with 3 links, 2 not activated and 1 without variables:
                            ' "INF_Für den WindowsLogin 'x' wurden 3 lizensierte Prüfung(en)
                            ' gefunden. Davon  sind 2 Prüfungen nicht freigegeben und in 1
                            ' Prüfung(en) sind dem Windows-Login keine Variablen zugeordnet".
                            If Not bAnyResult Then

                                'Es wurden keine Prüfungen gefunden - gemäss WhereKlausel
                                Dim sMsg As String = String.Format("INF_Für den WindowsLogin '{0}' wurden ", sWinUser)
                                sMsg += String.Format("{0} lizensierte Prüfung(en) gefunden", aUserAssList.Count.ToString)

                                Dim bHasMore As Boolean = False
                                If iNonReleased > 0 Then
                                    bHasMore = True
                                    sMsg += ". Davon "
                                    If iNonReleased > 1 Then
                                        sMsg += String.Format(" sind {0} Prüfungen nicht freigegeben", iNonReleased.ToString)
                                    Else
                                        sMsg += String.Format("ist {0} Prüfung nicht freigegeben", iNonReleased.ToString)
                                    End If
                                Else
                                    sMsg += "."
                                End If
                                If iNoVars > 0 Then
                                    If bHasMore Then sMsg += " und in " Else sMsg += ". In "
                                    sMsg += String.Format("{0} Prüfung(en) sind dem Windows-Login keine Variablen zugeordnet", iNoVars.ToString)
                                Else
                                    sMsg += "."
                                End If
                                Throw New Exception(sMsg)
                            End If

                            ' This line is reached only when at least one assessment qualified,
                            ' because otherwise the exception above was thrown.
                            MainAssHandler.CommitTransaction()

                        Catch
                            MainAssHandler.RollbackTransaction()
                            Throw
                        Finally
                            ' Setting the handler to Nothing only drops the reference after its
                            ' commit or rollback.
                            MainAssHandler = Nothing
                        End Try

                        AssLinkHandler.CommitTransaction()

                    Catch
                        AssLinkHandler.RollbackTransaction()
                        Throw
                    Finally
                        AssLinkHandler = Nothing
                    End Try

                    'Liste zurückgeben
                    Dim FileContent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(aResultList, InterchangerNET.DeSerializationType.XML))

                    With poContext.Response
                        .ContentType = "application/octet-stream"

                        ' Die Länge muss dem HTML Header mitgegeben werden
                        .ContentLength64 = FileContent.Length
                        .SendChunked = False
                        .StatusCode = 200
                        .OutputStream.Write(FileContent, 0, FileContent.Length)
                        ' The stream is disposed here and again in the Finally, which then closes
                        ' the response.
                        .OutputStream.Dispose()
                    End With

                    ' If writing the body fails, this commit is skipped and the Catch rolls the
                    ' user transaction back.
                    moRecordhandler.CommitTransaction()

                Catch
                    moRecordhandler.RollbackTransaction()
                    Throw
                Finally
                    moRecordhandler = Nothing
                End Try

            Catch ex As Exception
                ' Example: "INF_Der Windows-Login 'x' ist inaktiv." has "_" as its fourth
                ' character and starts with INF, so it is logged as Info without the prefix. A
                ' message without a prefix is logged as Error together with the exception. In
                ' every case the status description carries the full message, prefix included,
                ' HTML-encoded.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sMessage As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", sMessage)
                    Else
                        moLogger.Error("SendResponse: {0}", sMessage)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If
                With poContext.Response
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' Errors during cleanup are only logged here, so they cannot stop the response
                ' from being closed below.
                Try
                    DeleteFromRequestQueue(gID)
                    If ConfigSettings.ActivateMethodTrace Then
                        ' stimeKeeper is only set when tracing was switched on at entry.
                        With stimeKeeper
                            .Stop()
                            TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
                        End With
                        stimeKeeper = Nothing
                    End If
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' Immer flushen und den Stream danach zumachen
                With poContext.Response
                    ' Write the HTML content
                    .OutputStream.Dispose()
                    ' Don't forget closing the HTTP connection
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Fetches the server's response through a fresh web client and the base class's URI. An
        ''' empty body returns Nothing; otherwise the UTF-8 XML is deserialized back into the
        ''' assessment list.
        ''' </summary>
        Public Function SendRequest() As List(Of AssessmentsRecord)
            TraceEnterMethods(Me, "")

            Dim oResultList As List(Of AssessmentsRecord) = Nothing

            Try
                Dim ExtWebClient As ExtendedWebClient = GetNewWebClient()

                Dim URI As New Uri(GetURI.ToString)
                Dim XmlContents As Byte() = ExtWebClient.DownloadData(URI)

                If XmlContents.Length > 0 Then
                    oResultList = CType(StringToObject(Text.Encoding.UTF8.GetString(XmlContents), GetType(List(Of AssessmentsRecord)), InterchangerNET.DeSerializationType.XML), List(Of AssessmentsRecord))
                End If

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'The server returned a protocol error. Get the response status and status description.
                Dim Response As HttpWebResponse = ex.Response
                ' The status description was HTML-encoded by SendResponse. Decoding it and turning
                ' "<br>" into line breaks restores readable text.
                Dim sMessage As String = WebUtility.HtmlDecode(Response.StatusDescription).Replace("<br>", vbNewLine)
                ' Example: "ERR_Benutzerdatensatz 'x' nicht gefunden." becomes "Benutzerdatensatz
                ' 'x' nicht gefunden.", an "INF_…" message is kept whole with its prefix, and an
                ' unprefixed "Timeout" becomes "Timeout (status=InternalServerError)". The
                ' WebException is kept as the inner exception, and other exceptions pass through
                ' unchanged.
                Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_",
                    IIf(Left(sMessage, 3).ToUpper <> "INF", Mid(sMessage, 5), sMessage),
                    sMessage & String.Format(" (status={0})", Response.StatusCode.ToString)).ToString, ex)
            Finally
                ' Unlike SendResponse, the enter and leave trace calls here run whether or not
                ' ActivateMethodTrace is on.
                TraceLeaveMethods(Me, "")
            End Try

            Return oResultList

        End Function

    End Class
End Namespace
