Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Posts

  ''' <summary>
  ''' Stores a file in an assessment's archive. SendRequest posts a local file with its name, the
  ''' assessment id and a system flag in the query. SendResponse on the listener writes it to
  ''' ArchivesFolder\&lt;id&gt;\system or ArchivesFolder\&lt;id&gt;\customer.
  ''' </summary>
  Public Class UploadArchiveFile
    Inherits Interchanger
#Region "Fields"
    Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
#End Region ' Fields

#Region "Methods"
    Public Overrides Function RequestDuration() As Double
      Return 2.0
    End Function
    Public Overrides Function RequestLoad() As Double
      Return(0.15)
    End Function
    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return(True)
    End Function
    ''' <summary>
    ''' Resolves both paths with GetFullPath and requires the second to start with the first plus a
    ''' trailing separator, ignoring case. For example, folder "D:\arc" and path "D:\arc\id\..\..\x"
    ''' resolve to "D:\x" and fail.
    ''' </summary>
    Private Shared Function IsInsideFolder(psFolder As String, psPath As String) As Boolean
      Dim lsBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
      If Not lsBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then lsBase &= Path.DirectorySeparatorChar
      Return Path.GetFullPath(psPath).StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
      ' The stopwatch exists only when method tracing is on, and Finally touches it only under the
      ' same flag.
      Dim loSW As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loSW = Stopwatch.StartNew()
        Logging.TraceEnterMethods(Me)
      End If

      Dim loGUID As Guid = Guid.NewGuid()
      Dim lsIDNucleus As String = ""
      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loGUID, pdMaxRequestDuration)
        Dim loNVC As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        lsIDNucleus = loNVC("idassessment")

        ' The issystemfile value on the next line must equal Boolean.TrueString exactly. The
        ' client sends Boolean.ToString(), so True selects "system", while False or a missing
        ' value selects "customer".
        Dim lsArchiveFilename As String = loNVC("filename")
        ' Die Systemdateien eines Archivs (der Container der archivierten Prüfung) liegen unter "system".
        Dim lsPart As String = If(loNVC("issystemfile") = Boolean.TrueString, "system", "customer")

        Dim lsFQArchiveFileName As String = Path.Combine(ArchivesFolder, lsIDNucleus, lsPart, lsArchiveFilename)
        Dim lsCustomerFolder As String = Path.Combine(ArchivesFolder, lsIDNucleus, lsPart)
        ' The first check keeps the id part inside ArchivesFolder. The second keeps the file name
        ' inside its system or customer subfolder. A filename "..\system\a.bin" with the customer
        ' part stays inside the archive but leaves the customer folder, so it is rejected. A
        ' rooted filename makes Path.Combine return that rooted path, which also fails.
        If Not IsInsideFolder(ArchivesFolder, lsCustomerFolder) OrElse Not IsInsideFolder(lsCustomerFolder, lsFQArchiveFileName) Then
          Throw New ArgumentException(String.Format("Ungültiger Dateiname '{0}'", lsArchiveFilename))
        End If
        ' Das Archivverzeichnis mit beiden Teilen anlegen (GetAdditionalArchiveFilenames liest beide).
        Directory.CreateDirectory(Path.Combine(ArchivesFolder, lsIDNucleus, "system"))
        Directory.CreateDirectory(Path.Combine(ArchivesFolder, lsIDNucleus, "customer"))

        Dim lyData As Byte()
        Try
          lyData = New BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
          ' With FileShare.None, a second concurrent writer of the same file gets an IOException,
          ' which the catch below reports as an upload by another user. FileMode.Create overwrites
          ' an existing file.
          Using loFS As New FileStream(lsFQArchiveFileName, FileMode.Create, FileAccess.Write, FileShare.None)
            loFS.Write(lyData, 0, lyData.Length)
            moLogger.Debug("SendResponse.FILE WRITTEN: ArchiveFile '{0}'", lsFQArchiveFileName)
          End Using
        Catch ex As Exception
          ' Types are compared exactly, so a derived exception such as DirectoryNotFoundException
          ' takes the second branch. Both branches produce an "INF_" message, which the outer
          ' catch logs at Info level.
          If ex.GetType() Is GetType(IOException) OrElse _
             ex.GetType() Is GetType(UnauthorizedAccessException) OrElse _
             ex.GetType() Is GetType(FileNotFoundException) Then
            ' File kann gerade nicht geschrieben werden
            moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
            Throw New Exception(String.Format("INF_Die Archivdatei '{0}' wird gerade von einem anderen Benutzer hochgeladen", lsArchiveFilename))
          Else
            Throw New Exception(String.Format("INF_{0} {1}", ex.GetType().Name, ex.Message))
          End If
        End Try
        moLogger.Info("SendResponse: ARCHIVEFILE '{0}' UPLOADED to Archive '{1}')", lsArchiveFilename, lsIDNucleus)

        ' RückMeldung senden
        poContext.Response.StatusCode = HttpStatusCode.OK
      Catch ex As Exception
        ' dann halt nicht
        If Mid(ex.Message, 4, 1) = "_" Then
          ' A "_" as fourth character marks a three-letter prefix. "INF_..." is logged as Info,
          ' other prefixes as Error, both without the prefix. Anything else is logged as Error
          ' with the exception. The status description below keeps the full message, prefix
          ' included, for SendRequest to parse.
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
          .StatusDescription = EncodeHTML(ex.Message)
        End With
      Finally
        ' The inner Try keeps a failure in queue cleanup or tracing from skipping the response
        ' close below.
        Try
          ' HttpListenerContext.Request kann nicht entsorgt werden. Soll vom Server oder GC ereldigt werden.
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

        With poContext.Response
          ' In jedem Fall die NetworkStream.Write sperre des NetworkStream  freigeben.
          .OutputStream.Dispose()
          ' HttpListenerContext.Response entsorgen oder
          .KeepAlive = False
          .Close()
        End With
      End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file and posts it with the file name, the assessment GUID and the flag as
    ''' "True" or "False". The call blocks until the server answers.
    ''' </summary>
    Public Sub SendRequest(psFQUploadFile As String, poIdAssessment As Guid, Optional pbIsSystemFile As Boolean = False)
      Logging.TraceEnterMethods(Me)
      Try
        Dim loWC As ExtendedWebClient = GetNewWebClient()
        Dim lyFile() As Byte = IO.File.ReadAllBytes(psFQUploadFile)
        Dim loUri As Uri = New Uri(GetURI().ToString() & "&filename=" & HttpUtility.UrlEncode(Path.GetFileName(psFQUploadFile), Encoding.UTF8) & "&idassessment=" & HttpUtility.UrlEncode(poIdAssessment.ToString(), Encoding.UTF8) & "&issystemfile=" & pbIsSystemFile.ToString())
        loWC.UploadData(loUri, "POST", lyFile)
      Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim rsp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
        ' Reverses the HTML encoding of the status description and turns "<br>" into line breaks.
        ' "INF_..." stays whole, and another prefix such as "ERR_x" becomes "x". A description
        ' without a prefix gets the status name appended, e.g. "Failed
        ' (status=InternalServerError)".
        Dim lsMsg As String = WebUtility.HtmlDecode(rsp.StatusDescription).Replace("<br>", vbCrLf)
        Throw New Exception(IIf(Mid(lsMsg, 4, 1) = "_", IIf(Left(lsMsg, 3).ToUpper() <> "INF", Mid(lsMsg, 5), lsMsg), lsMsg & $" (status={rsp.StatusCode.ToString()})").ToString(), ex)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub

#End Region ' Methods

#Region "Properties"

    Public Overrides ReadOnly Property ActionKey() As String
      Get
        Return("UploadArchiveFile")
      End Get
    End Property

    Protected Overrides ReadOnly Property moLogger() As NLog.Logger
      Get
        Return(_moLogger)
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

#End Region ' Properties
  End Class ' UploadArchiveFile

End Namespace ' ServiceInterchanger.Interchangers.Files.Posts
