' Handles deletion by query across the interchanger's POST channel. Instead of listing records,
' the caller sends one Query and the rows it selects are deleted. BuildResponseObjOnRequestObj
' deserializes the Query, runs DeleteObjects in one transaction and replies with the count.
' SendRequest posts the Query as XML.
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
    ''' Implies a DELETE request for a particular dbrecord.
    ''' </summary>
    Public MustInherit Class DAODeleteByQuery(Of T As Record)
        Inherits InterchangerNETPost(Of T)


        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return DAODeleteByQuery(Of T)._moLogger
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
                Return InterchangeResponseContentType.NUM
            End Get
        End Property

        ''' <summary>
        ''' The request must be XML of a single Query, not a record list. The reply starts as
        ''' Nothing and is set to the count text only after a successful commit. A failure rolls
        ''' back and rethrows.
        ''' </summary>
        Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
            Logging.TraceEnterMethods(Me, "")

            Dim lsResponseObject As String = Nothing

            Dim loQuery As Query = StringToObject(psRequestObjectXML, GetType(Query), InterchangerNET.DeSerializationType.XML)

            Dim loMSSQLHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loMSSQLHandler.BeginTransaction()

            Try

                ' Passing a Query selects the query overload of DeleteObjects, rather than the
                ' list overload that DAODelete uses.
                Dim lnCount As Long = loMSSQLHandler.DeleteObjects(loQuery)

                loMSSQLHandler.CommitTransaction()
                lsResponseObject = lnCount.ToString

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
        ''' Posts the Query as UTF-8 XML. The reply body is ignored, so the sender does not learn
        ''' the deleted count.
        ''' </summary>
        Sub SendRequest(ByVal poQuery As Query)
            Logging.TraceEnterMethods("SendRequest", "")

            Try

                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim loUploadUri As New Uri(GetURI.ToString)
                Dim lnBytesSent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poQuery, InterchangerNET.DeSerializationType.XML))
                loWebClient.UploadData(loUploadUri, "POST", lnBytesSent)

            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = e.Response
                Dim lsException As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).
                    Replace("<br>", vbNewLine)
                ' Shapes the message as DAOCreate.SendRequest does: "ERR_x" becomes "x", "INF_x"
                ' is kept whole, and anything else gets " (status=...)" appended. The WebException
                ' stays as the inner exception.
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
