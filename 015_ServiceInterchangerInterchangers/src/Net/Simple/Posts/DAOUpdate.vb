' Handles updates of T records across the interchanger's POST channel.
' BuildResponseObjOnRequestObj deserializes an XML List(Of T), stamps ModifyDate and builds a
' display name from the Name field. It then updates the records in one database transaction,
' replies with the updated count and logs type and name through NLog scope properties. SendRequest
' posts records as XML and, unlike the create and delete senders, returns the reply text.
Imports System.Net
Imports System.Text
Imports auditDAL
Imports auditDAO.Records
Imports auditDAO.Queries
Imports ServiceInterchanger.Interchangers.Common
Imports ServiceInterchanger.Interchangers.Net
Imports ASCommon

Namespace Net.Simple.Posts

    ''' <summary>
    ''' Implies a UPDATE request for a particular dbrecord.
    ''' </summary>
    Public MustInherit Class DAOUpdate(Of T As Record)
        Inherits InterchangerNETPost(Of T)

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return DAOUpdate(Of T)._moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NUM
            End Get
        End Property

        ''' <summary>
        ''' The request must be XML of a List(Of T), and the reply is the count from UpdateObjects
        ''' as text, e.g. "1". Errors roll back and rethrow.
        ''' </summary>
        Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
            Logging.TraceEnterMethods(Me, "")
            Dim lsResponseObject As String = "0"

            Dim loRecords As List(Of T) = StringToObject(psRequestObjectXML, GetType(List(Of T)), InterchangerNET.DeSerializationType.XML)

            ' Set update time on all records that we want to update.
            If GetType(T).GetField("ModifyDate") IsNot Nothing Then
                ' Each record gets its own DateTime.Now, so stamps within a batch can differ
                ' slightly, unlike DAOCreate's single shared value. An empty list takes the Else
                ' branch and stamps nothing.
                If loRecords.Count = 1 Then
                    loRecords(0).GetType.GetField("ModifyDate").SetValue(loRecords(0), DateTime.Now)
                Else
                    For Each loRecord As T In loRecords
                        loRecord.GetType.GetField("ModifyDate").SetValue(loRecord, DateTime.Now)
                    Next
                End If
            End If


            ' Unlike DAOCreate, a name is built for batches too, so the log line names every
            ' record.
            If GetType(T).GetField("Name") IsNot Nothing Then
                If loRecords.Count = 1 Then
                    With loRecords(0)
                        msItemName = CStr(.GetType.GetField("Name").GetValue(loRecords(0)))
                        NLog.ScopeContext.PushProperty("Name", msItemName)
                    End With
                Else
                    ' Joins names with ", ", so "Alpha" and "Beta" give "Alpha, Beta". The
                    ' separator is added only once lsName is non-empty, so a leading empty name
                    ' leaves no trace: "" and "Beta" give "Beta". An empty list pushes an empty
                    ' Name.
                    Dim lsName As String = ""
                    For Each loRec In loRecords
                        If lsName <> "" Then lsName &= ", "
                        ' A record whose Name field is Nothing contributes an empty name.
                        lsName &= Convert.ToString(loRec.GetType.GetField("Name").GetValue(loRec))
                    Next
                    NLog.ScopeContext.PushProperty(Of String)("Name", lsName)
                End If

            End If

            Dim loMSSQLHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loMSSQLHandler.BeginTransaction()
            Try
                ' UpdateObjects decides which rows and columns change; only its returned count is
                ' used here.
                Dim lnCount As Long = loMSSQLHandler.UpdateObjects(loRecords)

                loMSSQLHandler.CommitTransaction()
                lsResponseObject = lnCount.ToString


                ' Seven types are mapped here, including ServiceInfoRecord, which DAOCreate does
                ' not map. Any other T pushes no RecordType.
                If GetType(T).Equals(GetType(SubjectsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Subject(s)")
                ElseIf GetType(T).Equals(GetType(UsergroupsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Usergroup")
                ElseIf GetType(T).Equals(GetType(UsersRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "User")
                ElseIf GetType(T).Equals(GetType(DatasetsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Actionset(s)")
                ElseIf GetType(T).Equals(GetType(AssessmentsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Assessment")
                ElseIf GetType(T).Equals(GetType(ServiceInfoRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Serviceinfo")
                ElseIf GetType(T).Equals(GetType(AppointmentsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Appointment")
                End If
                Dim loType As New Object()
                Dim lsRecordType As String = ""

                ' When the RecordType lookup yields Nothing, the type text stays empty and loType
                ' is refreshed before the Name lookup.
                NLog.ScopeContext.TryGetProperty("RecordType", loType)
                If loType IsNot Nothing Then
                    lsRecordType = loType.ToString
                Else
                    loType = New Object()
                End If

                ' msItemName is overwritten with the pushed Name, which for a batch is the joined
                ' list. If the lookup yields Nothing, it keeps its earlier value.
                NLog.ScopeContext.TryGetProperty("Name", loType)
                If loType IsNot Nothing Then
                    msItemName = loType.ToString
                End If

                ' Logged only after commit, as a line such as "User 'Alpha, Beta' UPDATED".
                moLogger.Info("BuildResponseObjOnRequestObj: {0} '{1}' UPDATED", lsRecordType, msItemName)

            Catch ex As Exception
                loMSSQLHandler.RollbackTransaction()
                Throw
            Finally
                loMSSQLHandler = Nothing
            End Try
            Logging.TraceLeaveMethods(Me, "")
            Return lsResponseObject
        End Function

        ''' <summary>
        ''' Returns the reply body as UTF-8 text without parsing it. An empty string comes back only
        ''' if the server sends an empty body.
        ''' </summary>
        Function SendRequest(ByVal poRecords As IEnumerable(Of T)) As String
            Logging.TraceEnterMethods("SendRequest", "")
            Dim lsResponse As String = ""

            Try

                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim loUploadUri As New Uri(GetURI.ToString)
                Dim lnBytesSent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poRecords, InterchangerNET.DeSerializationType.XML))
                lsResponse = System.Text.Encoding.UTF8.GetString(loWebClient.UploadData(loUploadUri, "POST", lnBytesSent))

            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = e.Response
                Dim lsException As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).
                    Replace("<br>", vbNewLine)
                ' Shapes the message as DAOCreate.SendRequest does: a three-letter prefix with
                ' underscore is stripped unless it is INF; otherwise the HTTP status is appended.
                Throw New Exception(IIf(Mid(lsException, 4, 1) = "_",
                                        IIf(Left(lsException, 3).ToUpper <> "INF",
                                            Mid(lsException, 5),
                                            lsException), lsException & String.Format(" (status={0})", loWebResponse.StatusCode.ToString)).ToString, e)

            Finally
                Logging.TraceLeaveMethods("SendRequest", "")
            End Try

            Return lsResponse
        End Function

    End Class
End Namespace
