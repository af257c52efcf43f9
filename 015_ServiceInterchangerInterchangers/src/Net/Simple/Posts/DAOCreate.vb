' Handles creation of T records across the interchanger's POST channel.
' BuildResponseObjOnRequestObj runs on the receiving side. It deserializes an XML List(Of T),
' stamps timestamps and inserts the records in one database transaction. It answers with the
' inserted count as text and logs the record type and name through NLog scope properties.
' SendRequest runs on the sending side: it posts records as XML to GetURI and turns HTTP protocol
' errors into plain exceptions.
Imports System.Net
Imports System.Text
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports ServiceInterchanger.Interchangers.Net
Imports auditDAL
Imports auditDAO.Records
Imports auditDAO.Queries

Namespace Net.Simple.Posts

    ''' <summary>
    ''' Implies a CREATE request for a record.
    ''' </summary>
    Public MustInherit Class DAOCreate(Of T As Record)
        Inherits InterchangerNETPost(Of T)

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return DAOCreate(Of T)._moLogger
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
        ''' The request must be XML of a List(Of T), and the reply is the inserted count as a
        ''' string, e.g. "3" for three records. A failed insert or commit rolls back and rethrows
        ''' instead of returning.
        ''' </summary>
        Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
            Logging.TraceEnterMethods(Me, "")
            Dim lsResponseObject As String = "0"

            Dim loRecords As List(Of T) = StringToObject(psRequestObjectXML, GetType(List(Of T)), InterchangerNET.DeSerializationType.XML)

            ' Set the current datetime on the records
            Dim loCurrentDatetime As DateTime = DateTime.Now
            ' One timestamp, taken before the loop, goes on every record. GetField finds only
            ' public fields, so a CreateDate or ModifyDate property is left untouched.
            For Each loRecord As T In loRecords
                If GetType(T).GetField("CreateDate") IsNot Nothing Then loRecord.GetType.GetField("CreateDate").SetValue(loRecord, loCurrentDatetime)
                If GetType(T).GetField("ModifyDate") IsNot Nothing Then loRecord.GetType.GetField("ModifyDate").SetValue(loRecord, loCurrentDatetime)
            Next

            ' The name is captured only when exactly one record arrives. For zero or several
            ' records, msItemName keeps its earlier value.
            If GetType(T).GetField("Name") IsNot Nothing AndAlso loRecords.Count = 1 Then
                With loRecords(0)
                    msItemName = CStr(.GetType.GetField("Name").GetValue(loRecords(0)))
                    NLog.ScopeContext.PushProperty("Name", msItemName)
                End With
            End If

            Dim loMSSQLHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loMSSQLHandler.BeginTransaction()
            Try
                Dim lnCount As Long = loMSSQLHandler.InsertObjects(loRecords)
                loMSSQLHandler.CommitTransaction()
                lsResponseObject = lnCount.ToString

                ' RecordType is pushed only for these six types. For any other T nothing is pushed
                ' here, and the log line may show an empty type.
                If GetType(T).Equals(GetType(SubjectsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Subject")
                ElseIf GetType(T).Equals(GetType(UsergroupsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Usergroup")
                ElseIf GetType(T).Equals(GetType(UsersRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "User")
                ElseIf GetType(T).Equals(GetType(DatasetsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Actionset")
                ElseIf GetType(T).Equals(GetType(AssessmentsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Assessment")
                ElseIf GetType(T).Equals(GetType(AppointmentsRecord)) Then
                    NLog.ScopeContext.PushProperty(Of String)("RecordType", "Appointment")
                End If
                Dim loType As New Object()
                Dim lsRecordType As String = ""
                Dim lsName As String = ""

                ' Reads back the pushed properties. When a lookup yields Nothing the text stays
                ' empty, and loType is refreshed before the Name lookup.
                NLog.ScopeContext.TryGetProperty("RecordType", loType)
                If loType IsNot Nothing Then
                    lsRecordType = loType.ToString
                Else
                    loType = New Object()
                End If

                NLog.ScopeContext.TryGetProperty("Name", loType)
                If loType IsNot Nothing Then
                    lsName = loType.ToString
                End If

                ' Runs only after a successful commit and logs a line such as "Subject 'Alpha'
                ' CREATED".
                moLogger.Info("BuildResponseObjOnRequestObj: {0} '{1}' CREATED", lsRecordType, lsName)
            Catch ex As Exception
                loMSSQLHandler.RollbackTransaction()
                Throw
            Finally
                loMSSQLHandler = Nothing
            End Try

            Logging.TraceLeaveMethods(Me, "")
            Return lsResponseObject
        End Function

        Private lsWinUser As String = "moWinUser"

        ''' <summary>
        ''' Posts the records as UTF-8 XML. The reply body is discarded, so failures surface only as
        ''' exceptions.
        ''' </summary>
        Sub SendRequest(ByVal poRecords As IEnumerable(Of T))
            Logging.TraceEnterMethods("SendRequest", "")

            Try

                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim loUploadUri As New Uri(GetURI.ToString)
                Dim lnBytesSent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poRecords, InterchangerNET.DeSerializationType.XML))
                loWebClient.UploadData(loUploadUri, "POST", lnBytesSent)

            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                ' Only protocol errors, where a response carries an error status, land here.
                ' Connection failures and other WebExceptions propagate unchanged.
                Dim loWebResponse As HttpWebResponse = e.Response
                Dim lsException As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).
                    Replace("<br>", vbNewLine)
                ' Shapes the decoded status description. "ERR_Not found" becomes "Not found", and
                ' an "INF_" prefix (in any case) is kept. Text without an underscore as its fourth
                ' character gets the status appended, e.g. "Timeout (status=InternalServerError)".
                ' The WebException is kept as the inner exception.
                Throw New Exception(IIf(Mid(lsException, 4, 1) = "_",
                                        IIf(Left(lsException, 3).ToUpper <> "INF",
                                            Mid(lsException, 5),
                                            lsException), lsException & String.Format(" (status={0})", loWebResponse.StatusCode.ToString)).ToString, e)

            Finally
                Logging.TraceLeaveMethods("SendRequest", "")
            End Try
        End Sub

    End Class
End Namespace
