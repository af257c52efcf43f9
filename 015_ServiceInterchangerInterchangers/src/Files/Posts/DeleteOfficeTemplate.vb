Imports System.IO
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports System.Net
Imports ServiceInterchanger.Interchangers.Files

Namespace Files.Posts
''' <summary>
''' Deletes one file from the server's office templates folder when it receives a GET, and provides
''' the matching client call. The file name passes through GetTemplateFilePath before any file
''' operation, so it can only resolve inside that folder.
''' </summary>
Public Class DeleteOfficeTemplate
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
      Return "DeleteOfficeTemplate"
    End Get
  End Property

  Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
    Get
      Return InterchangeRequestContentType.NONE
    End Get
  End Property

  Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
    Get
      Return InterchangeRequestMethodType.GET
    End Get
  End Property

  Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
    Get
      Return InterchangeResponseContentType.NONE
    End Get
  End Property


#End Region

#Region "Functions"

  ''' <summary>
  ''' Builds a lock chain owned by poLockOwner that holds a single file lock on the named template
  ''' in the office templates folder. The lock carries the instance's PerformanceFactor, the
  ''' requested duration and the Windows user.
  ''' </summary>
  Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, psTemplateFilename As String) As ICLockChain
    Dim oPlsKeys As New ICLockChain(poLockOwner)

    oPlsKeys.Locks.Add(New ICFileLock(oPlsKeys.OwnerID, TargetFolders.OfficeTemplatesFolder, psTemplateFilename, PerformanceFactor, pdDuration, psWinUser))

    Return oPlsKeys
  End Function


  Public Overrides Function RequestDuration() As Double
    Return 0.02
  End Function

  Public Overrides Function RequestLoad() As Double
    Return 0.01
  End Function

  ''' <summary>
  ''' Unlike the other file actions, this one reports that it cannot throw busy information.
  ''' </summary>
  Public Overrides Function CanThrowBusyInfo() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' The base path falls back to the current directory when OfficeTemplatesFolder is empty. Both
  ''' paths are normalised before the prefix test. With base C:\Tpl, the name "a.dotx" gives
  ''' C:\Tpl\a.dotx, while "..\a.dotx" gives C:\a.dotx and is rejected. The separator is appended
  ''' after Combine so that a sibling folder such as C:\Tpl2 does not pass the test. An empty name
  ''' resolves to C:\Tpl itself and is rejected as well. A null name makes Path.Combine throw.
  ''' </summary>
  Private Function GetTemplateFilePath(psFileName As String) As String
    Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(OfficeTemplatesFolder), ".", OfficeTemplatesFolder))
    Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, psFileName))
    If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
    If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
      Throw New ArgumentException(String.Format("Der Dateiname '{0}' ist ungültig.", psFileName))
    End If
    Return sFull
  End Function

#End Region

#Region "Methods"

  Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
    Dim oStopwatch As Stopwatch = Nothing

    ' The stopwatch exists only when method tracing is on, and the Finally block checks the same
    ' setting before stopping it.
    If ConfigSettings.ActivateMethodTrace Then
      oStopwatch = Stopwatch.StartNew()
      Logging.TraceEnterMethods(Me)
    End If

    Dim oNewGuid As Guid = Guid.NewGuid()

    Try
      ' --- Standardprüfungen ausführen
      ThrowExceptionOnInvalidBaseChecks(poContext, oNewGuid, pdMaxRequestDuration)
      Dim oUriQuery As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
      Dim sPlsTemplateFileName As String
      sPlsTemplateFileName = GetTemplateFilePath(oUriQuery.Item("templatefilename"))

      ' A missing file is only logged, and the request still ends with 200. Repeating a delete
      ' therefore does not fail.
      If File.Exists(sPlsTemplateFileName) Then
        File.Delete(sPlsTemplateFileName)
        moLogger.Debug("SendResponse.DELETED: File '{0}'", sPlsTemplateFileName)
      Else
        moLogger.Debug("SendResponse.FILENOTFOUND: '{0}'", sPlsTemplateFileName)
      End If

      poContext.Response.StatusCode = HttpStatusCode.OK

    Catch ex As Exception
      ' The three-letter code before "_" selects the log level. "INF" is logged as Info and other
      ' codes as Error, without the prefix. Uncoded messages are logged as errors with the
      ' exception attached.
      If Mid(ex.Message, 4, 1) = "_" Then
        Dim s As String = Mid(ex.Message, 5)
        If Left(ex.Message, 3).ToUpper = "INF" Then
          moLogger.Info(String.Format("SendResponse: {0}", s))
        Else
          moLogger.Error(String.Format("SendResponse: {0}", s))
        End If
      Else
        moLogger.Error(ex, "SendResponse: {0}", ex.Message)
      End If

      ' StatusCode und zugehörigen Text ensprechend der Exception setzen
      With poContext.Response
        .StatusCode = HttpStatusCode.InternalServerError
        .StatusDescription = EncodeHTML(ex.Message)
      End With

    Finally
      Try
        DeleteFromRequestQueue(oNewGuid)

        If ConfigSettings.ActivateMethodTrace Then
          oStopwatch.Stop()
          ' The elapsed time is written as minutes:seconds:hundredths, for example 00:01:25 for
          ' 1.25 seconds.
          Logging.TraceLeaveMethods(Me, String.Format("[{0}]", oStopwatch.Elapsed.ToString("mm\:ss\:ff")))
          oStopwatch = Nothing
        End If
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

  Public Sub SendRequest(psTemplateFileName As String)
    Logging.TraceEnterMethods(Me)

    Try

      Dim oWebClient As ExtendedWebClient = GetNewWebClient()

      ' The query key must match the "templatefilename" key that SendResponse reads. A 200 answer
      ' ends the call without an exception.
      Dim uri As New Uri(GetURI.ToString() & "&templatefilename=" & Web.HttpUtility.UrlEncode(psTemplateFileName, System.Text.Encoding.UTF8))
      Dim bResult As String = oWebClient.DownloadString(uri.ToString)

    Catch wex As WebException When wex.Status = WebExceptionStatus.ProtocolError
      Dim response As HttpWebResponse = wex.Response
      Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
      ' A coded "INF_" description is rethrown whole, another code is rethrown without its prefix,
      ' and an uncoded text gets the HTTP status appended.
      Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Not Left(sMsg, 3).ToUpper = "INF", Mid(sMsg, 5), sMsg), sMsg & $" (status={response.StatusCode.ToString})").ToString, wex)

    Finally
      Logging.TraceLeaveMethods(Me)
    End Try
  End Sub

#End Region

End Class
End Namespace
