Imports ServiceInterchanger.Interchangers.Common
Imports AuditHandler
Imports ASCommon

Namespace Net.Complex
  ''' <summary>
  ''' Serves one dataset file to a client that holds both the record lock and the file lock for it.
  ''' SendRequest is the client counterpart and downloads the file to a local path.
  ''' </summary>
  Public Class DownloadDatasetFile
    Inherits BaseInterchangerComplex

#Region "Private properties"
    ''' <summary>
    ''' Shared logger that the moLogger override returns.
    ''' </summary>
    Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Constructors/Destructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DownloadDatasetFile"
      End Get
    End Property

    Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
      Get
        Return InterchangeRequestMethodType.GET
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
      Get
        Return InterchangeRequestContentType.NONE
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
      Get
        Return InterchangeResponseContentType.FILE
      End Get
    End Property
#End Region


#Region "Public methods"
    ''' <summary>
    ''' Both locks share the chain's owner id and receive Interchanger.PerformanceFactor, the
    ''' duration and the Windows user. The file lock names the dataset file under
    ''' Interchanger.TargetFolders.DatasetsFolder. SendResponse builds the chain with duration 0 and
    ''' passes it to ThrowExceptionOnMissingLocks.
    ''' </summary>
    Public Overloads Function GetLockChain(ByVal poLockOwner As Guid,
                                           ByVal psWinUser As String,
                                           ByVal pdDuration As Double,
                                           ByVal poDatasetID As Guid,
                                           ByVal psDatasetFileextension As String) As ICLockChain
      Dim loResult As New ICLockChain(poLockOwner)
      With loResult.Locks
        .Add(New ICDatasetRecordLock(loResult.OwnerID, poDatasetID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        .Add(New ICFileLock(loResult.OwnerID,
                            Interchanger.TargetFolders.DatasetsFolder,
                            GetDatasetFilename(poDatasetID, psDatasetFileextension),
                            Interchanger.PerformanceFactor,
                            pdDuration,
                            psWinUser))
      End With
      Return loResult
    End Function

    Public Overrides Function RequestDuration() As Double
      Return 2
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.15
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Sends the locked dataset file &lt;id&gt;&lt;datasetfileextension&gt; from the datasets
    ''' folder.
    ''' </summary>
    Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
      ' The stopwatch is created only under method tracing, and Finally stops it under the same
      ' condition.
      Dim loSWWatch As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loSWWatch = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If
      ' The same id goes to the base checks and to DeleteFromRequestQueue in Finally.
      Dim loRequestID As Guid = Guid.NewGuid

      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loParams As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Text.Encoding.UTF8)
        ' Guid.Parse throws on a missing or malformed id. That exception has no ERR_ prefix, so it
        ' is logged with its stack, and the client sees its text with the status appended.
        Dim loDatasetID As Guid = Guid.Parse(loParams("id"))
        Dim lsDatasetFilename As String = GetDatasetFilename(loDatasetID, loParams("datasetfileextension"))
        ' The extension comes from the client. If it brings a directory part into the combined
        ' name, GetFileName returns something shorter and the request is rejected before any file
        ' access.
        If IO.Path.GetFileName(lsDatasetFilename) <> lsDatasetFilename Then
          Throw New Exception($"ERR_Ungültige Dateiendung '{loParams("datasetfileextension")}'")
        End If

        ' The record must exist before the locks are checked. Its Name is used only in the
        ' missing-file message.
        Dim loDSR As auditDAO.Records.DatasetsRecord = SelectDatasetRecord(loDatasetID.ToString)
        If loDSR Is Nothing Then
          Throw New Exception($"ERR_Datensetdatensatz '{loDatasetID}' nicht gefunden")
        End If

        ' Duration 0 here. lockowner is parsed like id, so a missing value throws before the lock
        ' check runs.
        ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loParams("lockowner")), loParams("winuser"), 0, loDatasetID, loParams("datasetfileextension")))

        Dim lsFQDatasetFile As String = IO.Path.Combine(Interchanger.DatasetsFolder, lsDatasetFilename)
        If Not IO.File.Exists(lsFQDatasetFile) Then
          Throw New Exception($"ERR_Datensetdatei '{lsDatasetFilename}' ({loDSR.Name}) nicht gefunden")
        End If

        ' The file is read whole. ContentLength64 is set to its size and chunking is turned off,
        ' so the client receives an exact length.
        Dim lyFile As Byte() = IO.File.ReadAllBytes(lsFQDatasetFile)
        With poContext.Response
          .ContentType = "application/octet-stream"
          .ContentLength64 = lyFile.Length
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(lyFile, 0, lyFile.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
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
        ' 500 with the message in the status description, which SendRequest decodes and maps by
        ' prefix.
        With poContext.Response
          .StatusCode = 500
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        ' Dequeueing and tracing failures are only logged, so the response close below always
        ' runs.
        Try
          DeleteFromRequestQueue(loRequestID)
          If ConfigSettings.ActivateMethodTrace Then
            With loSWWatch
              .Stop()
              Logging.TraceLeaveMethods(Me, $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
            End With
            loSWWatch = Nothing
          End If
        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try
        ' Every path closes the response with keep-alive off.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try
    End Sub

    ''' <summary>
    ''' The extension requested comes from the save path, for example "D:\out\data.ads" sends
    ''' ".ads". The local file name therefore decides which dataset file is fetched. No winuser
    ''' parameter is appended.
    ''' </summary>
    Public Overloads Sub SendRequest(ByVal poLockOwner As Guid,
                                     ByVal poDatasetID As Guid,
                                     ByVal psSavePath As String)

      Logging.TraceEnterMethods(Me)
      Try
        '//calling of the downloadhandler
        Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
        Dim loURI As New Uri(Me.GetURI.ToString &
                             "&id=" & System.Web.HttpUtility.UrlEncode(poDatasetID.ToString, System.Text.Encoding.UTF8) &
                             "&datasetfileextension=" & System.Web.HttpUtility.UrlEncode(IO.Path.GetExtension(psSavePath), System.Text.Encoding.UTF8) &
                             "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8))

        ' DownloadFile writes the response body directly to psSavePath.
        loWebClient.DownloadFile(loURI, psSavePath)

      Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim loResponse As System.Net.HttpWebResponse = ex.Response
        Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
        ' Same prefix mapping as the other SendRequest methods: ERR_ is stripped, INF_ is kept,
        ' and unprefixed text gets the status appended.
        Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_",
                          IIf(Left(lsMessage, 3).ToUpper <> "INF", Mid(lsMessage, 5), lsMessage),
                          lsMessage & $" (status={loResponse.StatusCode.ToString})").ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub
#End Region

  End Class
End Namespace
