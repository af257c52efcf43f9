Option Explicit On
Option Infer On
Option Strict On

Imports System.Net
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Gets
''' <summary>
''' Returns the server's current local date and time as text; SendResponse produces it and
''' SendRequest fetches it raw. The text is Now.ToString encoded with the system default code page,
''' so its format follows the server's culture and the client receives it unparsed. Failures become
''' a 500 whose description carries the exception message.
''' </summary>
Public Class GetServerDateTime
    Inherits Interchanger


    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger() As NLog.Logger
        Get
            Return _moLogger
        End Get
    End Property

    Public Overrides ReadOnly Property ActionKey() As String
        Get
            Return "GetServerDateTime"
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
            Return InterchangeResponseContentType.NONE
        End Get
    End Property

    Public Overrides Function RequestDuration() As Double
        Return 5
    End Function

    Public Overrides Function RequestLoad() As Double
        Return 0.2
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
        Return False
    End Function

    Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
        moLogger.Trace("SendResponse.ENTER")
        Dim loRequestID As Guid = Guid.NewGuid
        Try
            ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

            Dim loNVC = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
            Dim lsLogRuleName As String = loNVC.Item("logrulename")

            With poContext.Response
                ' The format and encoding depend on the server's culture and code page, and
                ' nothing on either side parses or normalizes them.
                Dim lbBytes() As Byte = System.Text.Encoding.Default.GetBytes(Now.ToString)
                .ContentType = "application/octet-stream"
                .ContentLength64 = lbBytes.Length
                .SendChunked = False
                .StatusCode = 200
                .OutputStream.Write(lbBytes, 0, lbBytes.Length)
                .OutputStream.Dispose()
            End With

        Catch ex As Exception
            ' A message shaped like XXX_text is a prepared message: the four-character prefix is
            ' stripped for the log, and an INF prefix in any case logs at Info rather than Error,
            ' e.g. INF_busy logs busy as Info. Other messages are logged with the full exception.
            If Mid(ex.Message, 4, 1) = "_" Then
                Dim lsMessage = Mid(ex.Message, 5)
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
                ' The description keeps the prefix, so the client can apply its own prefix rule.
                .StatusDescription = EncodeHTML(ex.Message)
            End With
        Finally
            ' Cleanup errors are caught and logged so the response below is still closed.
            Try
                DeleteFromRequestQueue(loRequestID)

                ASCommon.Logging.TraceLeaveMethods(Me, "")
            Catch ex As Exception
                moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
            End Try

            With poContext.Response
                .OutputStream.Dispose()
                .KeepAlive = False
                .Close()
            End With
        End Try
    End Sub

    Public Function SendRequest() As String
        ASCommon.Logging.TraceEnterMethods(Me, "")
        Try
            Dim loWebClient As ExtendedWebClient = GetNewWebClient()
            Dim loUri As New Uri(GetURI.ToString)
            ' Returns the server's text unchanged; non-HTTP failures such as a refused connection
            ' propagate as WebException.
            Return loWebClient.DownloadString(loUri)
        Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
            Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            Dim lsMsg As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbCrLf)
            ' A non-INF XXX_ prefix is stripped, INF_ messages stay whole, and unprefixed messages
            ' get the status name appended.
            Throw New Exception(IIf(Mid(lsMsg, 4, 1) = "_", IIf(Left(lsMsg, 3).ToUpper <> "INF", Mid(lsMsg, 5), lsMsg), lsMsg & String.Format(" (status={0})", response.StatusCode.ToString)).ToString, ex)
        Finally
            ASCommon.Logging.TraceLeaveMethods(Me, "")
        End Try
    End Function

End Class
End Namespace
