Imports ICSharpCode.SharpZipLib.Zip
Imports ServiceInterchanger.Interchangers.Common
Imports ServiceInterchanger.Interchangers.Files
Imports System.Net
Imports System.IO

Namespace Files.Gets
''' <summary>
''' Serves the GET action that packs the *.log files of one log target's directory and returns them
''' as a single file, and also calls that action from the client side. SendResponse runs on the
''' server and SendRequest on the client, and they are linked only by the query key nlogtargetname.
''' </summary>
Public Class ReceiveZippedLogFiles
  Inherits Interchanger

#Region "Attributes"

  ' objectspezifischer Logger
  Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#End Region

#Region "Properties"

  Protected Overrides ReadOnly Property moLogger As NLog.Logger
    Get
      Return _moLogger
    End Get
  End Property

  Public Overrides ReadOnly Property ActionKey As String
    Get
      Return "ReceiveZippedLogFiles"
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

#Region "Functions"

  Public Overrides Function RequestDuration() As Double
    Return 5
  End Function

  Public Overrides Function RequestLoad() As Double
    Return 0.2
  End Function

  Public Overrides Function CanThrowBusyInfo() As Boolean
    Return True
  End Function


#End Region

#Region "Methods"

  Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
    moLogger.Trace("SendResponse.ENTER")
    ' The request id is created before the Try so that the Finally block can always pass it to
    ' DeleteFromRequestQueue, even when the base checks throw.
    Dim oNewGuid As Guid = Guid.NewGuid()

    Try
      ' --- Standardprüfungen ausführen
      ThrowExceptionOnInvalidBaseChecks(poContext, oNewGuid, pdMaxRequestDuration)

      Dim oParameters As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

      Dim sLogTargetName As String = oParameters.Item("nlogtargetname")
      ' Only the directory part of the target's file name is used, so every *.log file in that
      ' folder is collected, not only the target's current file. A missing or unknown target name
      ' that yields Nothing makes Directory.Exists return False, and the request fails below.
      Dim sLogFilePath As String = Path.GetDirectoryName(ASCommon.Logging.GetNLogFilename(sLogTargetName))

      If Not Directory.Exists(sLogFilePath) Then
        Throw New Exception(String.Format("Der Dateipfad zum Log-Ziel '{0}' konnte nicht ermittelt werden.", sLogTargetName))
      End If

      Dim oZipOutputStream As ZipOutputStream = Nothing

      Using sresult As New MemoryStream
        ' The directory, an empty memory stream and the pattern *.log go to the zip helper with
        ' Zip64 switched on, and whatever bytes end up in sresult are sent as the response.
        dorvitec.SharpZip.GetZippedMemoryStream(sLogFilePath, sresult, oZipOutputStream, "*.log", UseZip64.On)

        With poContext.Response
          ' The whole archive is held in memory so that its exact length can be set as
          ' ContentLength64 and chunked transfer can be turned off. A large log directory
          ' therefore costs that much memory.
          Dim oBytes() As Byte = sresult.ToArray
          .ContentType = "application/octet-stream"
          .ContentLength64 = oBytes.Length
          .SendChunked = False

          ' Statuscode - OK
          .StatusCode = HttpStatusCode.OK
          .OutputStream.Write(oBytes, 0, oBytes.Length)
          .OutputStream.Dispose()
        End With
      End Using

      Dim sDBName As String = Web.HttpUtility.UrlDecode(oParameters.Item("filename"), System.Text.Encoding.UTF8)

    Catch ex As Exception
      ' On any failure the client gets status 500 with the HTML-encoded message as the status
      ' description, which SendRequest decodes again.
      moLogger.Error(ex, "SendResponse: {0}", ex.Message)

      ' StatusCode und zugehörigen Text ensprechend der Exception setzen
      With poContext.Response
        .StatusCode = HttpStatusCode.InternalServerError
        .StatusDescription = EncodeHTML(ex.Message)
      End With

    Finally
      Try
        DeleteFromRequestQueue(oNewGuid)

        ASCommon.Logging.TraceLeaveMethods(Me)

      Catch ex As Exception
        moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
      End Try

      With poContext.Response
        ' Abschließend Dispose und close auf den Response Stream. Dies ist zwingend da sonst
        ' der Connetion Client immer Timeout wartet und somit die Performance deutlich schlechter ist
        .OutputStream.Dispose()
        .KeepAlive = False
        .Close()
      End With
    End Try
  End Sub


  Public Sub SendRequest(psSavepath As String, psLogTargetName As String)
    ASCommon.Logging.TraceEnterMethods(Me)

    Try
      Dim oWebClient As ExtendedWebClient = GetNewWebClient()

      ' GetURI must already contain a query string, because the target name is appended with "&"
      ' and not "?".
      Dim uri As New Uri(GetURI.ToString() & "&nlogtargetname=" & Web.HttpUtility.UrlEncode(psLogTargetName, System.Text.Encoding.UTF8))
      oWebClient.DownloadFile(uri, psSavepath)

    Catch wex As WebException When wex.Status = WebExceptionStatus.ProtocolError
      Dim response As HttpWebResponse = wex.Response
      Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
      ' This maps the server's status description to the message of the new exception. "ERR_Disk
      ' full" becomes "Disk full". "INF_Done" is kept whole, prefix included. A text without an
      ' underscore as its fourth character, such as "Boom", becomes "Boom
      ' (status=InternalServerError)".
      Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Not Left(sMsg, 3).ToUpper = "INF", Mid(sMsg, 5), sMsg), sMsg & $" (status={response.StatusCode.ToString})").ToString, wex)

    Finally
      ASCommon.Logging.TraceLeaveMethods(Me)
    End Try
  End Sub

#End Region


End Class
End Namespace
