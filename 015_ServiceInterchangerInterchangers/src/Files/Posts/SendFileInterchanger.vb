Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports ServiceInterchanger.Interchangers.Common
Imports NLog

Namespace Files.Posts

  ''' <summary>
  ''' Handles the "sendfile" POST on both sides. SendResponse runs on the listener and stores the
  ''' request body under ServerRootPath. SendRequest reads LocalFilePath and posts it, either
  ''' blocking or from a thread-pool work item.
  ''' </summary>
  Public Class SendFileInterchanger
    Inherits Interchanger
#Region "Fields"
    ''' <summary>
    ''' Passed as UserState to UploadDataAsync and cast back in both event handlers, so one instance
    ''' follows one upload. RemotePath holds only the file name, which is the same name sent in the
    ''' query.
    ''' </summary>
    Public Class SendFileProgressToken
      Public LocalPath, RemotePath As String
      Public LastProgressPercentage As Long
    End Class

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()
#End Region ' Fields

#Region "Methods"
    Public Overrides Function RequestDuration() As Double
      Return 5.0
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.1
    End Function
    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return(True)
    End Function
    ''' <summary>
    ''' Resolves both paths with GetFullPath, so ".." segments are applied before comparing. The
    ''' resolved path must then start with the folder plus a trailing separator, ignoring case.
    ''' Example: folder "C:\root" and path "C:\root\..\x.txt" give "C:\x.txt", which does not start
    ''' with "C:\root\" and fails. The added separator also keeps "C:\root2\a" from matching
    ''' "C:\root". An empty or null folder means the current directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(psFolder As String, psPath As String) As Boolean
      Dim lsBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
      If Not lsBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then lsBase &= Path.DirectorySeparatorChar
      Return Path.GetFullPath(psPath).StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
      moLogger.Trace("SendResponse.ENTER")
      ' The same GUID goes to the base checks and to DeleteFromRequestQueue in Finally, so both
      ' calls refer to this request. The cleanup runs whether or not the checks threw.
      Dim loGUID As Guid = Guid.NewGuid()
      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loGUID, pdMaxRequestDuration)
        Dim lsFileName As String = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)("filename")
        ' Forward slashes become backslashes, so "sub/a.txt" lands at ServerRootPath\sub\a.txt. A
        ' name such as "../x" becomes "..\x", resolves outside the root, and is rejected by the
        ' next check.
        Dim lsTargetFile As String = ServerRootPath + "\" + lsFileName.Replace("/", "\")
        If Not IsInsideFolder(ServerRootPath + "\", lsTargetFile) Then
          Throw New ArgumentException(String.Format("Ungültiger Dateiname '{0}'", lsFileName))
        End If
        ' Reads ContentLength64 bytes of the body into memory before the file is opened.
        ' FileMode.Create overwrites an existing file of that name.
        Dim lyData As Byte() = New BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
        Using loFS As New FileStream(lsTargetFile, FileMode.Create)
          loFS.Write(lyData, 0, lyData.Length)
        End Using
        ' Success answers 200 with the three-byte body "ACK" and a fixed, unchunked length.
        With poContext.Response
          ' RückMeldung senden
          Dim loResponseBuffer As Byte() = Encoding.UTF8.GetBytes("ACK")
          .ContentType = "application/octet-stream"
          .ContentLength64 = loResponseBuffer.Length
          .SendChunked = False
          ' RückMeldung senden
          .StatusCode = HttpStatusCode.OK
          .OutputStream.Write(loResponseBuffer, 0, loResponseBuffer.Length)
          .OutputStream.Dispose()
        End With
      Catch ex As Exception
        ' Any failure answers 500 with the HTML-encoded message as status description, including a
        ' failed base check or a rejected name. The client-side catch blocks read that description
        ' back.
        moLogger.Error(ex)
        With poContext.Response
          ' 500 INTERNAL SERVER ERROR
          .StatusCode = HttpStatusCode.InternalServerError
          .StatusDescription = EncodeHTML(ex.Message)
        End With
      Finally
        DeleteFromRequestQueue(loGUID)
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
    ''' Receives the token given to UploadDataAsync. A cancelled upload returns before the Error
    ''' check. Only an upload that was neither cancelled nor failed is logged as completed, with its
    ''' local path.
    ''' </summary>
    Private Sub UploadCompleted(poSender As Object, poEventArgs As UploadDataCompletedEventArgs)
      Dim loProgress As SendFileProgressToken = CType(poEventArgs.UserState, SendFileProgressToken)
      If poEventArgs.Cancelled Then
        moLogger.Info(String.Format("{0}: upload cancelled", poEventArgs.Error.Message))
        Return
      End If
      If poEventArgs.Error IsNot Nothing Then
        moLogger.Error(String.Format("{0}", poEventArgs.Error.Message))
        Return
      End If
      moLogger.Info(String.Format("{0}: upload completed", loProgress.LocalPath))
    End Sub

    ''' <summary>
    ''' Stores the percentage only when it has grown by more than 5 points since the last stored
    ''' value. Starting from 0, a report of 5 is ignored and 6 is stored; the next store then needs
    ''' more than 11.
    ''' </summary>
    Private Sub UploadProgressChanged(poSender As Object, poEventArgs As UploadProgressChangedEventArgs)
      Dim loProgess As SendFileProgressToken = CType(poEventArgs.UserState, SendFileProgressToken)
      If poEventArgs.ProgressPercentage - loProgess.LastProgressPercentage > 5 Then
        loProgess.LastProgressPercentage = poEventArgs.ProgressPercentage
      End If
    End Sub

    ''' <summary>
    ''' Reads LocalFilePath at call time and blocks until the upload ends. Only the file-name part
    ''' goes into the query, so the server places it directly under its root. The name is appended
    ''' with "&amp;" as a further parameter after the query in GetURI's result.
    ''' </summary>
    Private Sub SendSynced()
      Try
        Dim loWC As ExtendedWebClient = GetNewWebClient()
        Dim loUri As Uri = New Uri(GetURI().ToString() + "&filename=" + HttpUtility.UrlEncode(Path.GetFileName(LocalFilePath), Encoding.UTF8))
        Dim lyFile() As Byte = IO.File.ReadAllBytes(LocalFilePath)
        loWC.UploadData(loUri, "POST", lyFile)
      Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim rsp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
        Dim lsMsg As String = rsp.StatusDescription
        If Left(lsMsg.ToLower(), 3) = "msg" Then
          lsMsg = Mid(lsMsg, 5)
          Throw New Exception(lsMsg, ex)
        Else
          Throw New Exception(rsp.StatusDescription & " (status=" & CInt(rsp.StatusCode) & ")", ex)
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread with the path captured when the item was queued, so later
    ''' changes to LocalFilePath do not affect it. UploadDataAsync returns at once, and the outcome
    ''' reaches UploadCompleted through the handlers added above.
    ''' </summary>
    Private Sub SendAsync(state As Object)
      Try
        Dim lsLocalFilePath = state.ToString()
        Dim loWC As ExtendedWebClient = GetNewWebClient()
        Dim lyFile() As Byte = IO.File.ReadAllBytes(lsLocalFilePath)
        AddHandler loWC.UploadProgressChanged, New UploadProgressChangedEventHandler(AddressOf UploadProgressChanged)
        AddHandler loWC.UploadDataCompleted, New UploadDataCompletedEventHandler(AddressOf UploadCompleted)
        Dim loUri As Uri = New Uri(GetURI().ToString() + "&filename=" + HttpUtility.UrlEncode(Path.GetFileName(lsLocalFilePath), Encoding.UTF8))
        loWC.UploadDataAsync(loUri, "POST", lyFile, New SendFileProgressToken() With {.LocalPath = lsLocalFilePath, .RemotePath = Path.GetFileName(lsLocalFilePath)})
      Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim rsp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
        Dim lsMsg As String = rsp.StatusDescription
        If Left(lsMsg.ToLower(), 3) = "msg" Then
          lsMsg = Mid(lsMsg, 5)
          Throw New Exception(lsMsg, ex)
        Else
          Throw New Exception(rsp.StatusDescription & " (status=" & CInt(rsp.StatusCode) & ")", ex)
        End If
      End Try
    End Sub

    ''' <summary>
    ''' The existence check comes before the mode is chosen, so a missing file throws to the caller
    ''' in both modes. In Async mode the call returns as soon as the work item is queued.
    ''' </summary>
    Public Sub SendRequest()
      If Not IO.File.Exists(LocalFilePath) Then
        Throw New Exception("Die Datei '" + LocalFilePath + "' konnte nicht gefunden werden")
      End If

      If [Async] Then
        ThreadPool.QueueUserWorkItem(AddressOf SendAsync, LocalFilePath)
      Else
        SendSynced()
      End If
    End Sub

#End Region ' Methods

#Region "Properties"
    Public Overrides ReadOnly Property ActionKey() As String
      Get
        Return("sendfile")
      End Get
    End Property

    Protected Overrides ReadOnly Property moLogger() As Logger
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

    Private _ServerRootPath As String
    ''' <summary>
    ''' Server side only: the root folder that SendResponse writes into and checks names against.
    ''' </summary>
    Public Property ServerRootPath() As String
      Get
        Return(_ServerRootPath)
      End Get
      Set(value As String)
        _ServerRootPath = value
      End Set
    End Property

    Private _LocaleFilePath As String
    ''' <summary>
    ''' Client side: the file read by SendSynced, or handed as state to SendAsync by SendRequest.
    ''' </summary>
    Public Property LocalFilePath() As String
      Get
        Return(_LocaleFilePath)
      End Get
      Set(value As String)
        _LocaleFilePath = value
      End Set
    End Property

    Private _Async As Boolean = False
    ''' <summary>
    ''' Selects between the blocking path and the thread-pool path in SendRequest. It is False by
    ''' default.
    ''' </summary>
    Public Property [Async]() As Boolean
      Get
        Return(_Async)
      End Get
      Set(value As Boolean)
        _Async = value
      End Set
    End Property
#End Region ' Properties

  End Class ' SendFileInterchanger

End Namespace ' ServiceInterchanger.Interchangers.Files.Posts
