' Implements a lightweight reachability probe. The server side runs the base checks, validates the
' client's clientdatetime parameter if present, and answers 200 with a short fixed UTF-8 body.
' Failures become a 500 carrying the encoded message. The client side issues the GET and maps the
' outcome to True, False or a rethrown exception, depending on the message text and the HTTP
' status.
Imports System.Net
Imports ServiceInterchanger.Interchangers.Common
Imports System.Web
Imports System.IO
Imports System.Text
Imports NLog
Imports System.Collections.Specialized
Imports ASCommon

Namespace Net.Complex
  Public Class CheckServerAvailability
    Inherits BaseInterchangerComplex
    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Sub New()
    End Sub


    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "CheckServerAvailability"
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


    Public Overrides Function RequestDuration() As Double
      Return 0.0001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.00001
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)

      Dim loActivity As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loActivity = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If

      Dim poRequestGuid As Guid = Guid.NewGuid
      Try

        ThrowExceptionOnInvalidBaseChecks(poContext, poRequestGuid, pdMaxRequestDuration)

        Dim loQueries As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
        ' When clientdatetime is present it must match dd.MM.yyyy HH:mm:ss under the current
        ' culture. Otherwise ParseExact throws and the request is answered with a 500.
        If Not String.IsNullOrWhiteSpace(loQueries("clientdatetime")) Then
          Dim lccreateddate As Date = Date.ParseExact(loQueries("clientdatetime"), "dd.MM.yyyy HH:mm:ss", Nothing)
        End If


        ' Sende eine kurze Zeichenkette als Test
        Dim buf As Byte() = Encoding.UTF8.GetBytes("WSA_test")
        ' The content length is set before writing and chunking is off, so the body is sent with a
        ' fixed length.
        With poContext.Response
          .ContentType = "application/octet-stream"
          .ContentLength64 = buf.Length
          .SendChunked = False
          .StatusCode = HttpStatusCode.OK
          .OutputStream.Write(buf, 0, buf.Length)
          .OutputStream.Dispose()

        End With

      Catch e As Exception
        ' Coded messages such as 'ERR_…' or 'INF_…' are logged without their prefix, with INF at
        ' info level. All other messages are logged with the exception.
        If Mid(e.Message, 4, 1) = "_" Then
          Dim lsSub As String = Mid(e.Message, 5)
          If Left(e.Message, 3).ToUpper = "INF" Then
            moLogger.Info("SendResponse: {0}", lsSub)
          Else
            moLogger.Error("SendResponse: {0}", lsSub)
          End If

        Else
          moLogger.Error(e, "SendResponse: {0}", e.Message)
        End If
        With poContext.Response
          .StatusCode = HttpStatusCode.InternalServerError
          .StatusDescription = EncodeHTML(e.Message)
        End With
      Finally
        Try
          DeleteFromRequestQueue(poRequestGuid)

          If ConfigSettings.ActivateMethodTrace Then
            With loActivity
              .Stop()
              Logging.TraceLeaveMethods(Me, $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
            End With
            loActivity = Nothing
          End If

        Catch e As Exception
          moLogger.Error(e, "SendResponse.FINALLY: {0}", e.Message)
        End Try

        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try

    End Sub

    Public Function SendRequest() As Boolean

      Logging.TraceEnterMethods(Me)

      Dim loWebResponse As HttpWebResponse = Nothing
      Try
        Try

          Dim loWebclient As ExtendedWebClient = GetNewWebClient()
          Dim loURL As New Uri(GetURI().ToString)
          ' Der querystring wird als Fehlermeldung ein weiteres Mal eingeblendet; Lösung: nur den letzten Parameter übernehmer!
          Dim lsQuery As String = loURL.Query.Substring(InStr(loURL.Query, "clientdatetime") - 1)
          ' InStr is 1-based, hence the -1 for Substring. For the query
          ' '?a=1&clientdatetime=V&b=2', InStr gives 6 and Substring(5) yields
          ' 'clientdatetime=V&b=2'. Left up to the next '&' then logs 'clientdatetime=V'.
          moLogger.Debug("SendRequest.{0}", HttpUtility.UrlDecode(Left(lsQuery, InStr(lsQuery, "&") - 1)))

          Call loWebclient.DownloadString(loURL.ToString)
          Return True
        Catch e As WebException When e.Status = System.Net.WebExceptionStatus.ProtocolError
          loWebResponse = e.Response
          Dim lsExeption As String = WebUtility.HtmlDecode(loWebResponse.StatusDescription).Replace("<br>", vbNewLine)
          Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={loWebResponse.StatusCode.ToString})").ToString, e)
        End Try
      Catch e As Exception
        ' Messages containing INKOMPATIBLE or SYSTEMZEIT, in any letter case, are checked first
        ' and rethrown with their text alone, whatever the status.
        If InStr(e.Message.ToUpper, "INKOMPATIBLE") > 0 Then
          Throw New Exception(e.Message)
        ElseIf InStr(e.Message.ToUpper, "SYSTEMZEIT") > 0 Then
          Throw New Exception(e.Message)
        ElseIf Not loWebResponse Is Nothing Then
          If loWebResponse.StatusCode = HttpStatusCode.ProxyAuthenticationRequired Then
            Throw New Exception("Status: [407] " & loWebResponse.StatusDescription)
          ElseIf loWebResponse.StatusCode = HttpStatusCode.InternalServerError Then
            Throw New Exception("Status: [500] " & e.Message)
          End If
        Else
          ' No kept response means the failure was not an HTTP error reply, such as an unreachable
          ' server. That case is reported as False rather than thrown.
          Return False
        End If
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Function


  End Class

End Namespace
