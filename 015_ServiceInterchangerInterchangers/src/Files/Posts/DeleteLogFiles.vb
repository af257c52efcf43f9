Imports ServiceInterchanger.Interchangers.Common
Imports System.Net


Namespace Files.Posts
''' <summary>
''' Handles a POST action that deletes a log target's whole log directory on the server, and
''' provides the client call for it. Success is signalled through the same error channel as failure,
''' using an "INF_" message.
''' </summary>
Public Class DeleteLogFiles
  Inherits Interchanger

#Region "Attributes"

  Private _ServerRootPath As String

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
      Return "DeleteLogFiles"
    End Get
  End Property

  Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
    Get
      Return InterchangeRequestMethodType.POST
    End Get
  End Property

  Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
    Get
      Return InterchangeRequestContentType.NONE
    End Get
  End Property

  Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
    Get
      Return InterchangeResponseContentType.NONE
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

  Public Property ServerRootPath As String
    Get
      Return _ServerRootPath
    End Get
    Set(pValue As String)
      _ServerRootPath = pValue
    End Set
  End Property

#End Region


#Region "Methods"

  ''' <summary>
  ''' The request id links ThrowExceptionOnInvalidBaseChecks to DeleteFromRequestQueue in Finally.
  ''' The response is always closed with KeepAlive off, whichever path is taken.
  ''' </summary>
  Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
    moLogger.Trace("SendResponse.ENTER")
    Dim oNewGuid As Guid = Guid.NewGuid()

    Try
      ' --- Standardprüfungen ausführen
      ThrowExceptionOnInvalidBaseChecks(poContext, oNewGuid, pdMaxRequestDuration)

      Dim oParameters As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

      Dim sLogTargetName As String = oParameters.Item("nlogtargetname")
      ' The directory is derived exactly as in ReceiveZippedLogFiles. A target name that resolves
      ' to Nothing fails the Exists check below.
      Dim sLogFilePath As String = IO.Path.GetDirectoryName(ASCommon.Logging.GetNLogFilename(sLogTargetName))

      If Not IO.Directory.Exists(sLogFilePath) Then
        Throw New Exception(String.Format("Der Dateipfad zu dem LogZiel '{0}' konnte nicht ermittelt werden.", sLogTargetName))
      End If

      ' The delete is recursive, so it removes the directory itself, its subfolders and every file
      ' in it, not only *.log files.
      IO.Directory.Delete(sLogFilePath, True)

      ' Success is reported by throwing. The catch logs the text at Info level, and the client
      ' receives status 500 with "INF_Die Logdateien wurden erfolgreich gelöscht." as the
      ' description.
      Throw New Exception($"INF_Die Logdateien wurden erfolgreich gelöscht.")

    Catch ex As Exception
      ' A message whose fourth character is "_" carries a three-letter code. "INF" is logged at
      ' Info level and any other code at Error level, both without the prefix and without a stack
      ' trace. Messages with no code are logged as errors together with the exception.
      If Mid(ex.Message, 4, 1) = "_" Then
        Dim s As String = Mid(ex.Message, 5)
        If Left(ex.Message, 3).ToUpper = "INF" Then
          moLogger.Info("SendResponse: {0}", s)
        Else
          moLogger.Error("SendResponse: {0}", s)
        End If
      Else
        moLogger.Error(ex, "SendResponse: {0}", ex.Message)
      End If

      ' StatusCode und zugehörigen Text ensprechend der Exception setzen
      With poContext.Response
        .StatusCode = HttpStatusCode.InternalServerError
        .StatusDescription = EncodeHTML(ex.Message)
        moLogger.Debug("SendResponse-ErrMsg: {0}", .StatusDescription)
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


  ''' <summary>
  ''' The empty body only serves to make UploadString send a POST. Because the server reports
  ''' success as a 500, this method throws even after a successful delete. The exception text then
  ''' starts with "INF_", and callers have to check for that prefix.
  ''' </summary>
  Public Sub SendRequest(psLogTargetName As String)
    ASCommon.Logging.TraceEnterMethods(Me)

    Try
      Dim oWebClient As ExtendedWebClient = GetNewWebClient()

      Dim uri As New Uri(GetURI.ToString() & "&nlogtargetname=" & Web.HttpUtility.UrlEncode(psLogTargetName, System.Text.Encoding.UTF8))
      oWebClient.UploadString(uri, "")

    Catch wex As WebException When wex.Status = WebExceptionStatus.ProtocolError
      Dim response As HttpWebResponse = wex.Response
      Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
      ' This uses the same mapping as the other SendRequest methods: an "INF_" text keeps its
      ' prefix, another code such as "ERR_x" is reduced to "x", and an uncoded text gets "
      ' (status=...)" appended.
      Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Not Left(sMsg, 3).ToUpper = "INF", Mid(sMsg, 5), sMsg), sMsg & $" (status={response.StatusCode.ToString})").ToString, wex)

    Finally
      ASCommon.Logging.TraceLeaveMethods(Me)
    End Try
  End Sub

#End Region

End Class
End Namespace
