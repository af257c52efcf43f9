' Serves and sends a POST that replaces a dataset's record and rewrites the dataset's file on
' disk. On the server, SendResponse runs the base checks and deserializes the posted
' DatasetsRecord from UTF-8 XML. It then checks the lock chain built by GetLockChain and hands the
' file path to the subclass's UpdateDataset. Finally it stamps and stores the record and returns
' it as XML. Subclasses supply only the file extension and the file rewrite, while SendRequest
' posts a record with its lock owner in the query.
Imports System.Text
Imports AuditData
Imports auditDAO.Records
Imports AuditData.Merge.Series
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports NLog

Namespace Net.Complex
  Public MustInherit Class BaseUpdateDataset
    Inherits BaseInterchangerComplex

    Protected MustOverride ReadOnly Property FileExtension As String
    Protected MustOverride Sub UpdateDataset(psFQLockFile As String, poDSR As DatasetsRecord)
    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
      Get
        Return InterchangeRequestContentType.NET
      End Get
    End Property
    Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
      Get
        Return InterchangeRequestMethodType.POST
      End Get
    End Property
    Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
      Get
        Return InterchangeResponseContentType.NET
      End Get
    End Property

    ''' <summary>
    ''' Builds the two locks a dataset update needs: a record lock on the dataset ID and a file lock
    ''' on its file in the datasets folder. Both belong to the chain's owner ID, so they are matched
    ''' as one set.
    ''' </summary>
    Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poDatasetID As Guid) As ICLockChain

      Dim loLockChain As New ICLockChain(poLockOwner)
      With loLockChain.Locks
        .Add(New ICDatasetRecordLock(loLockChain.OwnerID, poDatasetID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.DatasetsFolder, GetDatasetFilename(poDatasetID, FileExtension), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      End With
      Return loLockChain

    End Function

    Public Overrides Function RequestDuration() As Double
      Return 2
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.1
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Takes the posted dataset record, lets the subclass rewrite the locked dataset file from it
    ''' (which also sets ElementCount), stores the record and answers with it.
    ''' </summary>
    Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loTimer As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loTimer = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If
      Dim loRequestID As Guid = Guid.NewGuid

      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loQuery As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        Dim lsWinUser As String = loQuery("winuser")

        ' Reads exactly the Content-Length announced by the client, and the whole body is one
        ' UTF-8 XML DatasetsRecord.
        Dim lyBody() As Byte = New IO.BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
        Dim loDSR As DatasetsRecord = StringToObject(Encoding.UTF8.GetString(lyBody), GetType(DatasetsRecord), DeSerializationType.XML)
        ' A body that deserializes to nothing is rejected with an ERR_ message, which the catch
        ' block logs at error level and returns as a 500.
        If loDSR Is Nothing Then
          Throw New Exception("ERR_Kein Datensetdatensatz übergeben")
        End If

        ' Guid.Parse throws when lockowner is missing or malformed, so such requests also end as a
        ' 500 before any file is touched.
        ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loQuery("lockowner")), lsWinUser, 0, loDSR.ID))

        ' Runs before the record is stamped and stored because the subclass sets ElementCount
        ' while rewriting the file. The stored and returned record must carry that count.
        UpdateDataset(IO.Path.Combine(Interchanger.DatasetsFolder, GetDatasetFilename(loDSR.ID, FileExtension)), loDSR)

        loDSR.ModifyDate = Date.Now
        loDSR.ModifiedBy = lsWinUser
        UpdateDatasetRecord(loDSR)
        moLogger.Info("SendResponse: DATASET '{0}' UPDATED", loDSR.Name)

        ' The reply is the record after stamping, so the caller sees the new ModifyDate,
        ' ModifiedBy and ElementCount.
        Dim lyResponse() As Byte = Encoding.UTF8.GetBytes(ObjectToString(loDSR, DeSerializationType.XML))
        With poContext.Response
          .ContentType = "application/octet-stream"
          .ContentLength64 = lyResponse.Length
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(lyResponse, 0, lyResponse.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
        ' A message with an underscore at position 4, such as 'ERR_Kein…', has its three-letter
        ' prefix dropped for the log, and INF selects info level. Any other message is logged with
        ' its exception. The full message, prefix included, goes back HTML-encoded as the status
        ' description.
        If Mid(ex.Message, 4, 1) = "_" Then
          Dim lsMessage As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper = "INF" Then
            moLogger.Info("SendResponse: {0}", lsMessage)
          Else
            moLogger.Error("SendResponse: {0}", lsMessage)
          End If
        Else
          moLogger.Error(ex, "SendResponse: {0}", ex.Message)
        End If

        With poContext.Response
          .StatusCode = 500
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        ' Cleanup has its own Try, so a failure while removing the queue entry or stopping the
        ' timer cannot skip closing the response.
        Try
          DeleteFromRequestQueue(loRequestID)
          If ConfigSettings.ActivateMethodTrace Then
            loTimer.Stop()
            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loTimer.Elapsed.ToString("mm\:ss\:ff")))
          End If
        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try
    End Sub

    Public Sub SendRequest(poLockOwner As Guid, poASR As DatasetsRecord)

      Logging.TraceEnterMethods(Me)
      Try
        Dim loWebclient As ExtendedWebClient = GetNewWebClient()
        Dim lsRequest As String = ObjectToString(poASR, DeSerializationType.XML)
        Dim loRequest As Byte() = Encoding.UTF8.GetBytes(lsRequest)
        ' The lock owner is appended with '&', which relies on GetURI already carrying a query
        ' string.
        Dim loURL As New Uri(GetURI().ToString & "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))

        Call loWebclient.UploadData(loURL, "POST", loRequest)

      Catch e As System.Net.WebException When e.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = e.Response
        Dim lsExeption As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={response.StatusCode.ToString})").ToString, e)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub

  End Class

End Namespace
