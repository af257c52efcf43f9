Option Explicit On
Option Infer On
Option Strict On

Imports System.Net
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Gets
''' <summary>
''' Serves a file from below ServerRootPath as a binary attachment, and on the client downloads such
''' a file either synchronously or on a thread-pool thread. SendResponse reads the filename query
''' parameter, checks that the file exists and resolves inside the root, and streams its bytes;
''' otherwise it throws a msg_-prefixed message that becomes the 500 description. SendRequest
''' chooses ReceiveSynced or ReceiveAsync by the Async property. The async path passes a
''' ReceiveFileProgressToken through UserState to the handlers, and DownloadCompleted writes the
''' bytes to disk.
''' </summary>
Public Class ReceiveFileInterchanger
    Inherits Interchanger

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger() As NLog.Logger
        Get
            Return _moLogger
        End Get
    End Property

    Public Overrides ReadOnly Property ActionKey() As String
        Get
            Return "receivefile" 'MUST BE LOWERCASE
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

    Public Overrides Function RequestDuration() As Double
        Return 5
    End Function

    Public Overrides Function RequestLoad() As Double
        Return 0.2
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
        Return True
    End Function

    Private _ServerRootPath As String
    Public Property ServerRootPath() As String
        Get
            Return _ServerRootPath
        End Get
        Set(ByVal value As String)
            _ServerRootPath = value
        End Set
    End Property


    Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
        moLogger.Trace("SendResponse.ENTER")
        Dim loRequestID As Guid = Guid.NewGuid
        Try
            ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

            Dim lsFileName As String = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8).Item("filename")
            ' Slashes become backslashes and outer backslashes are trimmed so the name sits below
            ' the root; a missing filename parameter makes Replace throw, ending in a 500.
            Dim lsFileNameWithPath As String = ServerRootPath & "\" & lsFileName.Replace("/", "\").Trim(New Char() {"\"c})

            With poContext.Response
                ' Both tests must pass. The root is normalized to end in one separator so C:\data
                ' does not admit C:\data2\..., and GetFullPath resolves .. first, e.g. root
                ' C:\data with ..\x.txt gives C:\x.txt, which is refused.
                If IO.File.Exists(lsFileNameWithPath) AndAlso IO.Path.GetFullPath(lsFileNameWithPath).StartsWith(IO.Path.GetFullPath(ServerRootPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    ' The whole file is read into memory and sent with a fixed Content-Length
                    ' rather than chunked.
                    Dim lbBytes() As Byte = IO.File.ReadAllBytes(lsFileNameWithPath)
                    ' Only the last path segment becomes the download name, URL-encoded in UTF-8,
                    ' e.g. sub/report 1.pdf gives report+1.pdf.
                    .AddHeader("Content-disposition", "attachment; filename=" & System.Web.HttpUtility.UrlEncode(IO.Path.GetFileName(lsFileName), System.Text.Encoding.UTF8))
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = lbBytes.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(lbBytes, 0, lbBytes.Length)
                    .OutputStream.Dispose()
                Else
                    ' The msg_ prefix tells the client to strip the first four characters; a
                    ' missing file and a path outside the root give the same message.
                    Throw New Exception("msg_Die Datei: '" & lsFileName & "' existiert nicht.")
                End If
            End With
        Catch ex As Exception
            moLogger.Error(ex)
            With poContext.Response
                .StatusCode = 500
                .StatusDescription = EncodeHTML(ex.Message)
            End With
        Finally
            DeleteFromRequestQueue(loRequestID)
            With poContext.Response
                .OutputStream.Dispose()
                .KeepAlive = False
                .Close()
            End With
        End Try
    End Sub

    ''' <summary>
    ''' Passed as UserState to the progress and completion handlers; it holds where to write the
    ''' bytes, which remote name was requested, and the last recorded percentage.
    ''' </summary>
    Public Class ReceiveFileProgressToken
        Public LocalPath As String
        Public RemotePath As String
        Public LastProgressPercentage As Long
    End Class

    Private _RemoteFilename As String
    Public Property RemoteFilename() As String
        Get
            Return _RemoteFilename
        End Get
        Set(ByVal value As String)
            _RemoteFilename = value
        End Set
    End Property

    Private _LocaleFilePath As String
    Public Property LocalFilePath() As String
        Get
            Return _LocaleFilePath
        End Get
        Set(ByVal value As String)
            _LocaleFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' False by default, so SendRequest blocks until the file is written.
    ''' </summary>
    Private _Async As Boolean = False
    Public Property Async() As Boolean
        Get
            Return _Async
        End Get
        Set(ByVal value As Boolean)
            _Async = value
        End Set
    End Property

    ''' <summary>
    ''' Completion handler for the async path: it disposes the web client, then writes the bytes to
    ''' LocalPath only when the download was neither cancelled nor failed. Failures are only logged,
    ''' because no caller waits for this result.
    ''' </summary>
    Private Sub DownloadCompleted(ByVal poSender As Object, ByVal poEventArgs As System.Net.DownloadDataCompletedEventArgs)
        Dim loArgs As ReceiveFileProgressToken = CType(poEventArgs.UserState, ReceiveFileProgressToken)
        CType(poSender, IDisposable).Dispose()
        If poEventArgs.Cancelled = True Then
            moLogger.Info(String.Format("{0}: download canceled", poEventArgs.Error.Message))
        ElseIf poEventArgs.Error IsNot Nothing Then
            moLogger.Error(String.Format("{0}", poEventArgs.Error.Message))
        Else
            IO.File.WriteAllBytes(loArgs.LocalPath, poEventArgs.Result)
            moLogger.Info(String.Format("{0}: download completed", loArgs.LocalPath))
        End If
    End Sub

    Private Sub DownloadProgressChanged(ByVal poSender As Object, ByVal poEventArgs As System.Net.DownloadProgressChangedEventArgs)
        Dim loArgs As ReceiveFileProgressToken = CType(poEventArgs.UserState, ReceiveFileProgressToken)
        ' Records the percentage only after a jump of more than five points, e.g. from 0 it
        ' updates at 6, then at 12 or later.
        If poEventArgs.ProgressPercentage - loArgs.LastProgressPercentage > 5 Then
            loArgs.LastProgressPercentage = poEventArgs.ProgressPercentage
        End If
    End Sub

    Private Sub ReceiveAsync(state As Object)
        Try
            ' Unpacks the two-element array built in SendRequest: remote name first, local path
            ' second.
            Dim loState() As Object = CType(state, Object())
            Dim lsRemoteFilename As String = CStr(loState(0))
            Dim lsLocalFilePath As String = CStr(loState(1))
            Dim loWebClient As ExtendedWebClient = GetNewWebClient()
            AddHandler loWebClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
            AddHandler loWebClient.DownloadDataCompleted, AddressOf DownloadCompleted
            Dim loUri As New Uri(GetURI.ToString & "&filename=" & System.Web.HttpUtility.UrlEncode(lsRemoteFilename, System.Text.Encoding.UTF8))
            ' DownloadDataAsync returns at once; the token carries the local path to
            ' DownloadCompleted, which receives transfer errors in its Error property.
            loWebClient.DownloadDataAsync(loUri, New ReceiveFileProgressToken() With {.LocalPath = lsLocalFilePath, .RemotePath = lsRemoteFilename})
        Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
            Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            Dim lsMsg As String = response.StatusDescription
            ' A description starting with msg in any case loses its first four characters, e.g.
            ' msg_text becomes text; otherwise the numeric status is appended, e.g. (status=500).
            If Left(lsMsg.ToLower, 3) = "msg" Then
                lsMsg = Mid(lsMsg, 5)
                Throw New Exception(lsMsg, ex)
            Else
                Throw New Exception(response.StatusDescription & " (status=" & CInt(response.StatusCode) & ")", ex)
            End If
        End Try
    End Sub

    Private Sub ReceiveSynced()
        Try
            Dim loWebClient As ExtendedWebClient = GetNewWebClient()
            Dim loUri As New Uri(GetURI.ToString & "&filename=" & System.Web.HttpUtility.UrlEncode(RemoteFilename, System.Text.Encoding.UTF8))
            loWebClient.DownloadFile(loUri, LocalFilePath)
        Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
            Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            Dim lsMsg As String = response.StatusDescription
            If Left(lsMsg.ToLower, 3) = "msg" Then
                lsMsg = Mid(lsMsg, 5)
                Throw New Exception(lsMsg, ex)
            Else
                Throw New Exception(response.StatusDescription & " (status=" & CInt(response.StatusCode) & ")", ex)
            End If
        End Try
    End Sub


    Public Sub SendRequest()
        If Async Then
            ' The property values are read now and passed as state, so changing them later does
            ' not affect a queued download; this call returns before the download finishes.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf ReceiveAsync, New Object() {RemoteFilename, LocalFilePath})
        Else
            ReceiveSynced()
        End If
    End Sub


End Class
End Namespace
