Imports System.IO
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports System.Net


Namespace Files.Posts
''' <summary>
''' Handles the POST action that stores an uploaded office template in the server's templates
''' folder, and provides the client call that sends the file. The client puts the file name in the
''' query and the raw file bytes in the body. The server checks the name with GetTemplateFilePath
''' and writes the bytes to that path.
''' </summary>
Public Class UploadOfficeTemplate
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
      Return "UploadOfficeTemplate"
    End Get
  End Property

  Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
    Get
      Return InterchangeRequestMethodType.POST
    End Get
  End Property

  Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
    Get
      Return InterchangeRequestContentType.FILE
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
    Return 2
  End Function

  Public Overrides Function RequestLoad() As Double
    Return 0.15
  End Function

  Public Overrides Function CanThrowBusyInfo() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' This is the same containment check as in DeleteOfficeTemplate. Only names that resolve inside
  ''' OfficeTemplatesFolder, or inside the current directory when the folder is empty, are accepted.
  ''' Anything else throws before the body is read.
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
      ' The key "officetemplatefilename" must match the key that SendRequest appends.
      sPlsTemplateFileName = GetTemplateFilePath(oUriQuery.Item("officetemplatefilename"))

      Try
        ' Exactly ContentLength64 bytes are read. A request without a declared length reports -1,
        ' and a length above Int32.MaxValue makes CInt overflow. Either case throws here and ends
        ' up as an "INF_" message through the inner catch.
        Dim bBody() As Byte = New BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))

        ' FileMode.Create replaces an existing template of the same name. FileShare.None makes a
        ' second writer to the same file fail with an IOException.
        Using file = New FileStream(sPlsTemplateFileName, FileMode.Create, FileAccess.Write, FileShare.None)
          file.Write(bBody, 0, bBody.Length)
          moLogger.Debug("SendResponse.FILE WRITTEN: '{0}'", sPlsTemplateFileName)
        End Using

      Catch ex As Exception
        ' The type comparison is exact, so subclasses such as DirectoryNotFoundException do not
        ' match and take the Else branch. The three matched types are reported to the client as a
        ' concurrent upload by another user, with only the file name shown.
        If ex.GetType = GetType(IOException) OrElse ex.GetType = GetType(UnauthorizedAccessException) OrElse ex.GetType = GetType(FileNotFoundException) Then
          moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
          Throw New Exception(String.Format("INF_Die Officevorlage '{0}' wird gerade von einem anderen Benutzer hochgeladen.", Path.GetFileName(sPlsTemplateFileName)))
        Else
          ' Every other failure is wrapped with an "INF_" prefix. The outer catch therefore logs
          ' it at Info level, and the client receives it with the prefix and the exception type
          ' name.
          Throw New Exception(String.Format("INF_{0} {1}", ex.GetType.Name, ex.Message))
        End If
      End Try


      moLogger.Info("SendResponse: OFFICETEMPLATE '{0}' UPLOADED", sPlsTemplateFileName)

      poContext.Response.StatusCode = HttpStatusCode.OK

    Catch ex As Exception
      ' The three-letter code before "_" selects Info for "INF" and Error for other codes.
      ' Messages without a code are logged with the full exception.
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
      End With

    Finally
      Try
        DeleteFromRequestQueue(oNewGuid)

        If ConfigSettings.ActivateMethodTrace Then
          oStopwatch.Stop()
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


  ''' <summary>
  ''' The whole local file is read into memory and sent as the body. Only the file name part of
  ''' psFQUploadFile is passed, so the server stores the file under that name in its own templates
  ''' folder.
  ''' </summary>
  Public Sub SendRequest(psFQUploadFile As String)
    Logging.TraceEnterMethods(Me)

    Try
      ' Lade die Datei exklusiv über die ClientId hoch
      Dim oWebClient As ExtendedWebClient = GetNewWebClient()
      Dim abBuffer() As Byte = System.IO.File.ReadAllBytes(psFQUploadFile)

      ' Lade die Datei in den Request-Body
      Dim uri As New Uri(GetURI.ToString() & "&officetemplatefilename=" & Web.HttpUtility.UrlEncode(Path.GetFileName(psFQUploadFile), System.Text.Encoding.UTF8))
      oWebClient.UploadData(uri, "POST", abBuffer)

    Catch wex As WebException When wex.Status = WebExceptionStatus.ProtocolError
      Dim response As HttpWebResponse = wex.Response
      Dim sMessage As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
      ' A coded "INF_" description is rethrown unchanged, another code is rethrown without its
      ' prefix, and an uncoded text gets " (status=...)" appended.
      Throw New Exception(IIf(Mid(sMessage, 4, 1) = "_", IIf(Not Left(sMessage, 3).ToUpper = "INF", Mid(sMessage, 5), sMessage), sMessage & $" (status={response.StatusCode.ToString})").ToString, wex)

    Finally
      Logging.TraceLeaveMethods(Me)
    End Try
  End Sub


#End Region


End Class
End Namespace
