' Generic base for POST interchangers tied to a Record type T. SendResponse reads the raw request
' body, decodes it as UTF-8, passes it to the subclass's BuildResponseObjOnRequestObj, and writes
' the returned text back as UTF-8 with status 200. A SQL duplicate-key error is answered with an
' INF_ status description that names the record kind and, if set, msItemName. Other failures pass
' their message through as the description. The Finally block removes the request from the queue
' using the Guid created at entry, writes the trace timing, and always closes the response.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Web
Imports ASCommon
Imports auditDAO.Records

Namespace Net.Simple.Posts
    Public MustInherit Class InterchangerNETPost(Of T As Record)
        Inherits InterchangerNET

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        ''' <summary>
        ''' Subclasses set this to the item's name so the duplicate message can name the item. If it
        ''' is empty, the message names only the record kind.
        ''' </summary>
        Protected msItemName As String = "" 'Namen eines Records mitgeben für einfachere Zuordnung des Records im Fehlertext (im EXE übersetzen)

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.POST
            End Get
        End Property

        ''' <summary>
        ''' Gets the request body as text and returns the response text. Any exception it throws is
        ''' turned into a status 500 by the Catch blocks in SendResponse.
        ''' </summary>
        Public MustOverride Function BuildResponseObjOnRequestObj(psRequestObjectXML As String) As String

        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)

            Dim mookTimer As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                mookTimer = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me)
            End If
            ' A new Guid per call. The same value goes to the base checks and later to
            ' DeleteFromRequestQueue, which ties the queue entry to this request.
            Dim loRequestExecutionUID As Guid = Guid.NewGuid
            Try
                ' Any exception thrown here skips the body handling and goes to the Catch blocks,
                ' while the Finally still runs.
                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestExecutionUID, pdMaxRequestDuration)

                Dim miCol As Specialized.NameValueCollection
                miCol = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

                Dim mbBytes() As Byte
                ' If a length was announced, exactly that many bytes are read. A negative length
                ' means none was announced, so the stream is copied to its end instead.
                If poContext.Request.ContentLength64 >= 0 Then
                    mbBytes = New System.IO.BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
                Else
                    Using msBody As New System.IO.MemoryStream
                        poContext.Request.InputStream.CopyTo(msBody)
                        mbBytes = msBody.ToArray
                    End Using
                End If
                'Der Stream liegt byteweise im Array, umgewandelt wird mit Default-Encoding => damit ein korrektes Umwandeln stattfindet, muss der SendStream mit dem Encoding arbeiten das auch beim Einlesen verwendet wird => siehe oben
                Dim mSerializedObject As String
                mSerializedObject = System.Text.Encoding.UTF8.GetString(mbBytes)

                ' All type-specific work happens in the subclass. This method only deals with
                ' transport and error mapping.
                Dim ResponseOnRequestObj As String = BuildResponseObjOnRequestObj(mSerializedObject)

                With poContext.Response
                    Dim mbResponse() As Byte = System.Text.Encoding.UTF8.GetBytes(ResponseOnRequestObj)
                    ' The body is UTF-8 text despite the binary content type, so the client must
                    ' decode it as UTF-8 to match.
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = mbResponse.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(mbResponse, 0, mbResponse.Length)
                    .OutputStream.Dispose()

                End With

            Catch ex As SqlException
                If ex.Number = 2627 Then          ' Violation of PRIMARY KEY constraint
                    moLogger.Error(String.Format("SendResponse.IGNOREDWITHINFO: {0}", ex.Message))
                    ' Maps T to a label with a {0} placeholder for the item name. For any other T
                    ' nothing is pushed, which leads to the generic message further down.
                    If GetType(T).Equals(GetType(SubjectsRecord)) Then
                        NLog.ScopeContext.PushProperty("RecordType", "Gegenstandsname '{0}'")
                    ElseIf GetType(T).Equals(GetType(UsergroupsRecord)) Then
                        NLog.ScopeContext.PushProperty("RecordType", "Benutzergruppenname '{0}'")
                    ElseIf GetType(T).Equals(GetType(UsersRecord)) Then
                        NLog.ScopeContext.PushProperty("RecordType", "Benutzername '{0}'")
                    ElseIf GetType(T).Equals(GetType(DatasetsRecord)) Then
                        NLog.ScopeContext.PushProperty("RecordType", "Datenset- oder Gruppenname '{0}' in dieser Gruppe")
                    ElseIf GetType(T).Equals(GetType(AssessmentsRecord)) Then
                        NLog.ScopeContext.PushProperty("RecordType", "Prüfungsname '{0}'")
                    End If
                    With poContext.Response
                        ' Duplicates still answer 500. Only the INF_ prefix in StatusDescription
                        ' sets them apart from real errors. The code is set before the
                        ' description: Mono's HttpListenerResponse drops a description set
                        ' before the code.
                        .StatusCode = 500
                        Dim oRecordType As Object = New Object
                        Dim sRecordType As String = ""
                        ' Reads back the label pushed above. If none was pushed, sRecordType stays
                        ' empty and the generic message is used.
                        NLog.ScopeContext.TryGetProperty("RecordType", oRecordType)
                        If oRecordType IsNot Nothing Then
                            sRecordType = oRecordType.ToString
                        Else
                            oRecordType = New Object
                        End If
                        If Not String.IsNullOrWhiteSpace(sRecordType) Then
                            ' Example: T is UsersRecord and msItemName is "abc". The description
                            ' becomes "INF_Benutzername 'abc' bereits vergeben".
                            If Not String.IsNullOrWhiteSpace(msItemName) Then
                                moLogger.Info("SendResponse: INF_{0} schon vergeben", sRecordType & " '" & msItemName & "'")
                                .StatusDescription = EncodeHTML(String.Format("INF_{0} bereits vergeben", String.Format(sRecordType, msItemName)))
                            Else
                                ' Without an item name the placeholder part is removed. For
                                ' example, "Benutzername '{0}'" turns into "INF_Benutzername schon
                                ' vergeben".
                                sRecordType = sRecordType.Replace(" '{0}'", "")
                                moLogger.Info("SendResponse: INF_{0} schon vergeben", sRecordType)
                                .StatusDescription = EncodeHTML(String.Format("INF_{0} schon vergeben", sRecordType))
                            End If
                        Else
                            moLogger.Info("INF_Der Datensatz ist bereits vorhanden")
                            .StatusDescription = EncodeHTML("INF_Der Datensatz ist bereits vorhanden")
                        End If
                    End With
                Else
                    moLogger.Error(String.Format("SendResponse: {0}", ex.Message))
                    With poContext.Response
                        .StatusCode = 500
                        .StatusDescription = EncodeHTML(ex.Message)
                    End With
                End If
            Catch ex As Exception
                ' Messages whose fourth character is "_" carry a prefix code. For example,
                ' "INF_text" is logged at Info as "text", and any other prefix is logged at Error.
                ' The status description still gets the full message with its prefix.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sMsgPart As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info(String.Format("SendResponse: {0}", sMsgPart))
                    Else
                        moLogger.Error(String.Format("SendResponse: {0}", sMsgPart))
                    End If
                Else
                    ' Messages without a prefix are logged together with the exception, so the
                    ' stack trace ends up in the log.
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If
                With poContext.Response
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' This inner Try keeps a failure in queue cleanup or trace logging from stopping
                ' the response from being closed below.
                Try
                    ' loRequestExecutionUID is the same Guid handed to the base checks at the start, so this entry is
                    ' removed on success and on every error path.
                    DeleteFromRequestQueue(loRequestExecutionUID)
                    If ConfigSettings.ActivateMethodTrace Then
                        With mookTimer
                            .Stop()
                            ' The elapsed time is written as minutes:seconds:hundredths.
                            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", CObj(.Elapsed.ToString("mm\:ss\:ff"))))
                        End With
                        mookTimer = Nothing
                    End If

                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try
                ' Runs after every path, so each request ends with a closed response and no
                ' keep-alive.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()

                End With

            End Try

        End Sub

    End Class

End Namespace
