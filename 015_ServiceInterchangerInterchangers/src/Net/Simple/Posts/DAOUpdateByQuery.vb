Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Simple.Posts

  ''' <summary>
  ''' Generic base for updates driven by a Query. On the server side, one query is applied to rows
  ''' of T and the affected count is returned. SendRequest posts such a query from the client side.
  ''' Subclasses supply only the record type.
  ''' </summary>
  Public MustInherit Class DAOUpdateByQuery(Of T As auditDAO.Records.Record)
    Inherits InterchangerNETPost(Of T)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Properties"

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    ''' <summary>
    ''' The NET request and NUM response types match what the methods exchange: a serialized Query
    ''' comes in and a count goes out as text.
    ''' </summary>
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

#End Region

#Region "Methods"

    ''' <summary>
    ''' Deserializes the Query, logs the raw request XML at Info level, runs a single
    ''' UpdateObjects(query) inside a transaction and returns the affected count as a string. On
    ''' failure the transaction is rolled back and the exception is rethrown.
    ''' </summary>
    Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
      TraceEnterMethods(Me)

      Dim lsResultXML As String = Nothing
      Dim loQuery As auditDAO.Queries.Query = StringToObject(psRequestObjectXML, GetType(auditDAO.Queries.Query), InterchangerNET.DeSerializationType.XML)

      moLogger.Info("BuildResponseObjOnRequestObj.psRequestObjectXML: {0}", psRequestObjectXML)

      Dim loDataHandler As New auditDAL.Handlers.MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
      loDataHandler.BeginTransaction()
      Try
        Dim lnUpdatedCount As Long

        lnUpdatedCount = loDataHandler.UpdateObjects(loQuery)
        loDataHandler.CommitTransaction()

        lsResultXML = lnUpdatedCount.ToString

      Catch loEx As Exception
        loDataHandler.RollbackTransaction()
        Throw
      Finally
        loDataHandler = Nothing
      End Try

      TraceLeaveMethods(Me)
      Return lsResultXML

    End Function

    ''' <summary>
    ''' Serializes poQuery to XML and sends it as UTF-8 in a POST to GetURI. The response body is
    ''' ignored, so success shows only as the absence of an exception.
    ''' </summary>
    Public Sub SendRequest(ByVal poQuery As auditDAO.Queries.Query)
      TraceEnterMethods("SendRequest")

      Try
        Dim loWebClient = GetNewWebClient()
        Dim loWebURI As New Uri(GetURI.ToString)
        Dim loRequestContent As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(poQuery, InterchangerNET.DeSerializationType.XML))
        Dim loResponseContent As Byte() = loWebClient.UploadData(loWebURI, "POST", loRequestContent)

      Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim loErrRep As System.Net.HttpWebResponse = CType(ex.Response, System.Net.HttpWebResponse)
        Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(loErrRep.StatusDescription).Replace("<br>", vbCrLf)
        ' A four-character prefix ending in "_" is removed, so "XYZ_Row busy" becomes "Row busy",
        ' but an "INF_" prefix is kept. Text without an underscore at position 4 gets the status
        ' code appended.
        Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_",
                               IIf(Left(lsMessage, 3).ToUpper <> "INF",
                                   Mid(lsMessage, 5), lsMessage),
                               lsMessage & $" (status={loErrRep.StatusCode.ToString})").ToString, ex)
      Finally
        TraceLeaveMethods("SendRequest")
      End Try
    End Sub

#End Region

  End Class

End Namespace
