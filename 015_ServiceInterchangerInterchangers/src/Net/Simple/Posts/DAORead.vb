' Handles reading T records by query across the interchanger's POST channel.
' BuildResponseObjOnRequestObj deserializes a Query, selects the matching rows in a transaction
' and replies with the rows as XML. That is why the response content type is NET rather than NUM,
' as it is in the create, update and delete handlers. SendRequest sends the Query, or a plain GET
' when there is none, and deserializes the reply into a List(Of T).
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
    ''' Implies a READ request for a (set of) record(s).
    ''' </summary>
    Public MustInherit Class DAORead(Of T As Record)
        Inherits InterchangerNETPost(Of T)

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return DAORead(Of T)._moLogger
            End Get
        End Property
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NET
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NET
            End Get
        End Property

        ''' <summary>
        ''' Replies with XML of a List(Of T). When SelectObjects returns Nothing, the reply stays
        ''' Nothing rather than becoming an empty list.
        ''' </summary>
        Public Overloads Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
            Logging.TraceEnterMethods(Me, "")
            Dim lsResponseObject As String = Nothing
            Dim loRecords As List(Of T)
            Dim loQuery As Query = StringToObject(psRequestObjectXML, GetType(Query), InterchangerNET.DeSerializationType.XML)

            Dim loMSSQLHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loMSSQLHandler.BeginTransaction()
            Try
                ' Reads also run inside a transaction, so the select follows the same begin,
                ' commit and rollback pattern as the writing handlers.
                loRecords = loMSSQLHandler.SelectObjects(loQuery)
                If loRecords IsNot Nothing Then
                    lsResponseObject = ObjectToString(loRecords, InterchangerNET.DeSerializationType.XML)
                End If
                ' The commit runs after serialization, so a serialization error also ends in the
                ' rollback below.
                loMSSQLHandler.CommitTransaction()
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
        ''' Returns Nothing when the reply body is empty. Otherwise the body must be UTF-8 XML of a
        ''' List(Of T).
        ''' </summary>
        Function SendRequest(ByVal poQuery As Query) As IEnumerable(Of T)
            Logging.TraceEnterMethods("SendRequest", "")
            Dim loReturnObject As IEnumerable(Of T) = Nothing
            Try

                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim lnBytesReceived() As Byte
                Dim loDownloadUri As New Uri(GetURI.ToString)
                ' A Nothing query sends a GET with no body. Any other query is posted as XML to
                ' the same URI.
                If poQuery Is Nothing Then
                    lnBytesReceived = loWebClient.DownloadData(loDownloadUri)
                Else
                    Dim lnBytesSent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poQuery, InterchangerNET.DeSerializationType.XML))
                    lnBytesReceived = loWebClient.UploadData(loDownloadUri, "POST", lnBytesSent)
                End If

                If lnBytesReceived.Length > 0 Then
                    loReturnObject = CType(StringToObject(Encoding.UTF8.GetString(lnBytesReceived), GetType(List(Of T)), InterchangerNET.DeSerializationType.XML), List(Of T))
                End If

            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = e.Response
                Dim lsException As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).
                    Replace("<br>", vbNewLine)
                ' Uses the same message shaping as DAOCreate.SendRequest. Other WebExceptions and
                ' deserialization errors propagate unchanged.
                Throw New Exception(IIf(Mid(lsException, 4, 1) = "_",
                                        IIf(Left(lsException, 3).ToUpper <> "INF",
                                            Mid(lsException, 5),
                                            lsException), lsException & String.Format(" (status={0})", loWebResponse.StatusCode.ToString)).ToString, e)

            Finally
                Logging.TraceLeaveMethods("SendRequest", "")
            End Try
            Return loReturnObject
        End Function
    End Class
End Namespace
