' Handles deletion of a given list of T records across the interchanger's POST channel.
' BuildResponseObjOnRequestObj deserializes an XML List(Of T), deletes those records inside one
' database transaction and answers with the deleted count as text. SendRequest posts records as
' XML to GetURI. Unlike DAOCreate, this class stamps no timestamps and logs nothing beyond method
' tracing.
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
    Public MustInherit Class DAODelete(Of T As Record)
        Inherits InterchangerNETPost(Of T)

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return DAODelete(Of T)._moLogger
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
        ''' The request must be XML of a List(Of T), and DeleteObjects decides which rows match each
        ''' record. The reply is the count it returns, e.g. "2". On any error the transaction is
        ''' rolled back and the exception rethrown, so "0" is never sent for a failure.
        ''' </summary>
        Public Overloads Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
            Logging.TraceEnterMethods(Me, "")

            ' Default response is 0, which means no records were deleted
            Dim lsResponseObject As String = "0"

            Dim loRecords As List(Of T) = StringToObject(psRequestObjectXML, GetType(List(Of T)), InterchangerNET.DeSerializationType.XML)

            Dim loMSSQLHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loMSSQLHandler.BeginTransaction()
            Try

                Dim lnCount As Long = loMSSQLHandler.DeleteObjects(loRecords)

                ' The commit comes only after DeleteObjects returns, so a failure inside it
                ' reaches the rollback below before anything is committed.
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
        ''' Posts the records as UTF-8 XML to GetURI. The reply body is ignored, so success means
        ''' only that no exception was raised.
        ''' </summary>
        Sub SendRequest(ByVal poRecords As IEnumerable(Of T))
            Logging.TraceEnterMethods("SendRequest", "")

            Try
                Dim loWebClient As ExtendedWebClient = GetNewWebClient()
                Dim loUploadUri As New Uri(GetURI.ToString)
                Dim lnBytesSent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poRecords, InterchangerNET.DeSerializationType.XML))
                loWebClient.UploadData(loUploadUri, "POST", lnBytesSent)

            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = e.Response
                Dim lsException As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).
                    Replace("<br>", vbNewLine)
                ' Uses the same message shaping as DAOCreate.SendRequest. A three-letter prefix
                ' plus underscore is stripped unless it reads INF; otherwise the HTTP status is
                ' appended.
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
