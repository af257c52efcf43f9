Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Posts

  ''' <summary>
  ''' Löscht eine Datei eines Archivs (Archives\&lt;id&gt;\customer bzw. \system), das Gegenstück zu
  ''' UploadArchiveFile. Eine schon fehlende Datei gibt ebenfalls 200.
  ''' </summary>
  Public Class DeleteArchiveFile
    Inherits Interchanger
#Region "Fields"
    ''' <summary>
    ''' One logger is shared by all instances and is handed out through the moLogger property.
    ''' </summary>
    Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
#End Region ' Fields

#Region "Methods"
    Public Overrides Function RequestDuration() As Double
      Return 0.02
    End Function
    Public Overrides Function RequestLoad() As Double
      Return(0.01)
    End Function
    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return(False)
    End Function
    ''' <summary>
    ''' Both paths are made absolute, so ".." segments collapse before the prefix test. The trailing
    ''' separator keeps "C:\Arch" from matching "C:\Archive2\x". Example: folder "Archives", path
    ''' "Archives\..\x.txt" resolves outside "...\Archives\" and gives False. An empty folder means
    ''' the current directory, and case is ignored.
    ''' </summary>
    Private Shared Function IsInsideFolder(psFolder As String, psPath As String) As Boolean
      Dim lsBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
      If Not lsBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then lsBase &= Path.DirectorySeparatorChar
      Return Path.GetFullPath(psPath).StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loSW As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loSW = Stopwatch.StartNew()
        Logging.TraceEnterMethods(Me)
      End If

      ' The GUID is created before the Try so that the Finally block can remove the same request
      ' from the queue.
      Dim loGUID As Guid = Guid.NewGuid()
      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loGUID, pdMaxRequestDuration)
        Dim loNVC As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        Dim lsIDNucleus As String = HttpUtility.UrlDecode(loNVC("idassessment"))
        Dim lsArchiveFilename As String = loNVC("filename")
        ' Only an issystemfile value equal to Boolean.TrueString ("True") picks "system". Any
        ' other value, or none, picks "customer".
        Dim lsPartFolder As String = Path.Combine(ArchivesFolder, lsIDNucleus, If(loNVC("issystemfile") = Boolean.TrueString, "system", "customer"))
        Dim lsFQArchiveFileName As String = Path.Combine(lsPartFolder, lsArchiveFilename)
        ' The first test rejects an idassessment such as "..\other". The second rejects a filename
        ' that climbs out of the part folder, or a rooted one, which Path.Combine would take as it
        ' is.
        If Not IsInsideFolder(ArchivesFolder, lsPartFolder) OrElse Not IsInsideFolder(lsPartFolder, lsFQArchiveFileName) Then
          Throw New ArgumentException(String.Format("Ungültiger Dateiname '{0}'", lsArchiveFilename))
        End If

        ' A missing file is only logged at Debug level and still answers 200.
        If File.Exists(lsFQArchiveFileName) Then
          File.Delete(lsFQArchiveFileName)
          moLogger.Info("SendResponse: ARCHIVEFILE '{0}' DELETED from Archive '{1}'", lsArchiveFilename, lsIDNucleus)
        Else
          moLogger.Debug("SendResponse.FILENOTFOUND: '{0}'", lsFQArchiveFileName)
        End If

        poContext.Response.StatusCode = HttpStatusCode.OK
      Catch ex As Exception
        ' A message like "ERR_Datei fehlt" has a three-letter prefix and an underscore as its
        ' fourth character. It is logged without the prefix, at Info level for "INF" and at Error
        ' level otherwise. The status description keeps the whole message.
        If Mid(ex.Message, 4, 1) = "_" Then
          Dim lsInfo As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper() = "INF" Then
            moLogger.Info("SendResponse: {0}", lsInfo)
          Else
            moLogger.Error("SendResponse: {0}", lsInfo)
          End If
        Else
          moLogger.Error(ex, "SendResponse: {0}", ex.Message)
        End If
        With poContext.Response
          ' 500 INTERNAL SERVER ERROR
          .StatusCode = HttpStatusCode.InternalServerError
          ' SendRequest reverses this with HtmlDecode.
          .StatusDescription = EncodeHTML(ex.Message)
        End With
      Finally
        ' The inner Try means a failure in the queue removal or in tracing cannot skip closing the
        ' response below.
        Try
          DeleteFromRequestQueue(loGUID)

          If ConfigSettings.ActivateMethodTrace Then
            With loSW
              .Stop()
              Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
            End With
            loSW = Nothing
          End If
        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try

        ' Every request closes its response with KeepAlive off.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try
    End Sub

    ''' <summary>
    ''' Appends the parameters to the text of GetURI() and issues a GET. The body of the 200 answer
    ''' is not used.
    ''' </summary>
    Public Sub SendRequest(psArchiveFilename As String, poIdAssessment As Guid, pbIsSystemFile As Boolean)
      Logging.TraceEnterMethods(Me)
      Try
        Dim loWC As ExtendedWebClient = GetNewWebClient()
        Dim loUri As Uri = New Uri(GetURI().ToString() & "&filename=" & HttpUtility.UrlEncode(psArchiveFilename, Encoding.UTF8) & "&idassessment=" & HttpUtility.UrlEncode(poIdAssessment.ToString(), Encoding.UTF8) & "&issystemfile=" & pbIsSystemFile.ToString())
        loWC.DownloadString(loUri)
      Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim rsp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
        Dim lsMsg As String = WebUtility.HtmlDecode(rsp.StatusDescription).Replace("<br>", vbCrLf)
        ' "ERR_Datei gesperrt" becomes "Datei gesperrt", an "INF_" message keeps its whole text,
        ' and an unprefixed "Boom" becomes "Boom (status=InternalServerError)". The WebException
        ' is kept as the inner exception.
        Throw New Exception(IIf(Mid(lsMsg, 4, 1) = "_", IIf(Left(lsMsg, 3).ToUpper() <> "INF", Mid(lsMsg, 5), lsMsg), lsMsg & $" (status={rsp.StatusCode.ToString()})").ToString(), ex)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try
    End Sub

#End Region ' Methods

#Region "Properties"

    Public Overrides ReadOnly Property ActionKey() As String
      Get
        Return("DeleteArchiveFile")
      End Get
    End Property

    Protected Overrides ReadOnly Property moLogger() As NLog.Logger
      Get
        Return(_moLogger)
      End Get
    End Property

    ''' <summary>
    ''' The request is a GET without content, matching the DownloadString call in SendRequest.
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
        Return InterchangeResponseContentType.NONE
      End Get
    End Property

#End Region ' Properties
  End Class ' DeleteArchiveFile

End Namespace ' ServiceInterchanger.Interchangers.Files.Posts
