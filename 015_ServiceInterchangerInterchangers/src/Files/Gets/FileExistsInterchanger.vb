Option Explicit On
Option Infer On
Option Strict On

Imports System.Net
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Gets
''' <summary>
''' Checks on the server whether a named file exists below ServerRootPath, and on the client asks a
''' remote server that question. SendResponse resolves the filename query parameter against the root
''' and writes True or False as UTF-8 text. SendRequest sends RemoteFilename and compares the reply
''' with Boolean.TrueString. Failures become a 500 whose status description the client turns into an
''' exception.
''' </summary>
Public Class FileExistsInterchanger
    Inherits Interchanger

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger() As NLog.Logger
        Get
            Return _moLogger
        End Get
    End Property

    Public Overrides ReadOnly Property ActionKey() As String
        Get
            Return "fileexists" 'MUST BE LOWERCASE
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
            Return InterchangeResponseContentType.NUM
        End Get
    End Property

    Public Overrides Function RequestDuration() As Double
        Return 0.5
    End Function

    Public Overrides Function RequestLoad() As Double
        Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
        Return False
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
            ' Base checks throw on failure, which lands in the Catch and gives a 500; Finally
            ' removes the same loRequestID from the request queue.
            ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

            ' A missing filename parameter gives Nothing, so the Replace below throws and the
            ' client gets a 500 instead of False.
            Dim lsFileName As String = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8).Item("filename")
            ' Makes the root end in exactly one separator, e.g. C:\data and C:\data\ both give
            ' C:\data\, so the prefix test below cannot accept C:\data2\x.
            Dim lsRootPath As String = IO.Path.GetFullPath(ServerRootPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            ' Slashes become backslashes and outer backslashes are trimmed so the name is appended
            ' below the root. GetFullPath then resolves .. segments, e.g. root C:\data with
            ' ..\x.txt gives C:\x.txt.
            Dim lsFileNameWithPath As String = IO.Path.GetFullPath(ServerRootPath & "\" & lsFileName.Replace("/", "\").Trim(New Char() {"\"c}))
            Dim lsStatus As String = ""

            ' The prefix test runs first, so a path that resolves outside the root answers False
            ' without touching the disk; case is ignored, as Windows paths are.
            If lsFileNameWithPath.StartsWith(lsRootPath, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(lsFileNameWithPath) Then
                lsStatus = Boolean.TrueString
            Else
                lsStatus = Boolean.FalseString
            End If
            Dim lbBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(lsStatus)
            With poContext.Response
                .ContentType = "application/octet-stream"
                .ContentLength64 = lbBytes.Length
                .SendChunked = False
                .StatusCode = 200
                .OutputStream.Write(lbBytes, 0, lbBytes.Length)
                .OutputStream.Dispose()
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

    Private _RemoteFilename As String
    Public Property RemoteFilename() As String
        Get
            Return _RemoteFilename
        End Get
        Set(ByVal value As String)
            _RemoteFilename = value
        End Set
    End Property

    Public Function SendRequest() As Boolean
        Try
            Dim bFileExists As Boolean = False
            Dim loWebClient As ExtendedWebClient = GetNewWebClient()
            ' The filename is URL-encoded in UTF-8, which matches the server's UTF-8 query parse.
            Dim loUri As New Uri(GetURI.ToString & "&filename=" & System.Web.HttpUtility.UrlEncode(RemoteFilename, System.Text.Encoding.UTF8))
            ' Any body other than True, after trimming and in any case, counts as False.
            bFileExists = String.Equals(loWebClient.DownloadString(loUri).Trim(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase)
            Return bFileExists
        Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
            Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            Dim lsMsg As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbCrLf)
            ' If the fourth character is an underscore and the prefix is not INF, the first four
            ' characters are dropped, e.g. msg_Fehler becomes Fehler. INF_ messages stay whole.
            ' Messages without the underscore get the status name appended, e.g. Boom
            ' (status=InternalServerError).
            Throw New Exception(IIf(Mid(lsMsg, 4, 1) = "_", IIf(Left(lsMsg, 3).ToUpper <> "INF", Mid(lsMsg, 5), lsMsg), lsMsg & String.Format(" (status={0})", response.StatusCode.ToString)).ToString, ex)
        Finally
            ASCommon.Logging.TraceLeaveMethods(Me, "")
        End Try
    End Function

End Class
End Namespace
