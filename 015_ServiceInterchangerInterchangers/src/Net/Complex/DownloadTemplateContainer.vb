Imports System.IO
Imports System.Text
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers.Common
Imports NLog
Imports ASCommon

Namespace Net.Complex
  ''' <summary>
  ''' GET download of a template container file. The server locks the template record and its file
  ''' under the client's lock owner.
  ''' </summary>
  Public Class DownloadTemplateContainer
    Inherits BaseInterchangerComplex
    ''' <summary>
    ''' Shared by all instances, so every download of this class logs through one class logger that
    ''' the moLogger override returns.
    ''' </summary>
    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DownloadTemplateContainer"
      End Get
    End Property

    ''' <summary>
    ''' A GET with no request body whose answer is the raw file, which is why SendRequest can pass
    ''' the response straight to a file on disk.
    ''' </summary>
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


    ''' <summary>
    ''' The record lock is added before the file lock, both under the same owner. The file name is
    ''' derived from the template GUID inside the templates folder.
    ''' </summary>
    Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poTemplateGuid As Guid) As ICLockChain

      ' Both locks take their owner from the chain's OwnerID, so the record lock and the file lock
      ' always carry the same owner.
      Dim loLockChain As New ICLockChain(poLockOwner)
      With loLockChain.Locks
        .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        ' GetTemplateFilename is also used by SendResponse to build the path it reads, so the
        ' locked name and the sent file come from the same template GUID.
        .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      End With
      Return loLockChain

    End Function

    ''' <summary>
    ''' Constant estimates that do not depend on the template or its file size.
    ''' </summary>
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
    ''' Sends the locked template file &lt;id&gt;.aet from the templates folder.
    ''' </summary>
    Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loTimer As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loTimer = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If
      ' A fresh ID is used for the base checks and removed from the request queue in the Finally
      ' block, so the queue entry is cleared on success and on failure.
      Dim loRequestID As Guid = Guid.NewGuid

      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loQuery As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        ' A missing or malformed id makes Guid.Parse throw; that message has no prefix, so it is
        ' logged with the exception and returned as a 500.
        Dim loTemplateID As Guid = Guid.Parse(loQuery("id"))

        Dim loTemplateRecord As TemplatesRecord = SelectTemplateRecord(loTemplateID.ToString)
        If loTemplateRecord Is Nothing Then
          Throw New Exception(String.Format("ERR_Vorlagendatensatz '{0}' nicht gefunden", loTemplateID))
        End If

        ' The duration is 0 and winuser comes from the query string; the request fails here unless
        ' the caller already holds both locks under the given lockowner.
        ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loQuery("lockowner")), loQuery("winuser"), 0, loTemplateID))

        Dim lsFQTemplateFile As String = Path.Combine(Interchanger.TemplatesFolder, GetTemplateFilename(loTemplateID))
        If Not File.Exists(lsFQTemplateFile) Then
          Throw New Exception(String.Format("ERR_Vorlagendatei '{0}' ({1}) nicht gefunden", GetTemplateFilename(loTemplateID), loTemplateRecord.Name))
        End If

        Dim lyFile As Byte() = File.ReadAllBytes(lsFQTemplateFile)
        With poContext.Response
          .ContentType = "application/octet-stream"
          ' The whole file is read into memory and sent with a fixed length instead of chunked.
          .ContentLength64 = lyFile.Length
          .SendChunked = False
          .StatusCode = 200
          .OutputStream.Write(lyFile, 0, lyFile.Length)
          .OutputStream.Dispose()
        End With

      Catch ex As Exception
        ' Messages shaped as "XXX_text" are logged without the prefix: "INF_Busy" goes to Info as
        ' "Busy" and "ERR_Vorlagendatei ..." goes to Error as "Vorlagendatei ...". Other text,
        ' such as a .NET exception message, is logged together with the exception.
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
          ' The full message, prefix included, is HTML-encoded into the status description, and
          ' SendRequest decodes it there.
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        Try
          DeleteFromRequestQueue(loRequestID)
          If ConfigSettings.ActivateMethodTrace Then
            ' This uses the same setting as the start of the method, because loTimer is only
            ' created when tracing is on.
            loTimer.Stop()
            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loTimer.Elapsed.ToString("mm\:ss\:ff")))
          End If
        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try
        ' This runs outside the inner Try, so the response is closed even if the queue cleanup or
        ' trace logging throws.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try
    End Sub

    ''' <summary>
    ''' Only id and lockowner are sent, so the download locks must already be held under poLockOwner
    ''' or the server answers 500.
    ''' </summary>
    Public Sub SendRequest(poLockOwner As Guid, poTemplateID As Guid, psSavePath As String)

      Logging.TraceEnterMethods(Me)
      Try
        Dim loWebclient As ExtendedWebClient = GetNewWebClient()
        ' Both values are URL-encoded and appended with "&", so GetURI must already contain a
        ' query string.
        Dim loURL As New Uri(GetURI().ToString & "&id=" & System.Web.HttpUtility.UrlEncode(poTemplateID.ToString, Encoding.UTF8) & "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))
        ' WebClient.DownloadFile overwrites any existing file at the save path.
        Call loWebclient.DownloadFile(loURL, psSavePath)

      Catch e As System.Net.WebException When e.Status = System.Net.WebExceptionStatus.ProtocolError
        ' Only HTTP error replies are rewritten here; timeouts and connection failures propagate
        ' as the original WebException.
        Dim response As System.Net.HttpWebResponse = e.Response
        ' For example, "ERR_Datei fehlt" becomes "Datei fehlt", "INF_Busy" stays "INF_Busy", and
        ' "boom" becomes "boom (status=InternalServerError)".
        Dim lsExeption As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' A prefixed message loses its prefix unless it is "INF"; unprefixed text gets the status
        ' code appended.
        Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={response.StatusCode.ToString})").ToString, e)
      Finally
        ' Unlike SendResponse, the leave trace is written whether or not method tracing is
        ' configured.
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub


  End Class

End Namespace
