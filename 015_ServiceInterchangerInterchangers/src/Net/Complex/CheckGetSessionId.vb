' Answers and issues a GET used as a session check. The server side runs only the shared base
' checks and answers 200 with an empty body. Any failed check becomes a 500 whose status
' description carries the HTML-encoded message. The client side issues the GET and turns an HTTP
' error reply back into an exception.
Imports System.Net
Imports System.Text
Imports System.Web
Imports ServiceInterchanger.Interchangers.Common
Imports NLog
Imports System.Collections.Specialized
Imports ASCommon


Namespace Net.Complex
  Public Class CheckGetSessionId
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
        Return "CheckGetSessionId"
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
      Return 5
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.1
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

      ' The ID passed to the base checks, which is removed again from the request queue in Finally
      ' whatever the outcome.
      Dim poRequestGuid As Guid = Guid.NewGuid
      Try

        ThrowExceptionOnInvalidBaseChecks(poContext, poRequestGuid, pdMaxRequestDuration)

        Dim loQueries As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

        With poContext.Response
          .StatusCode = HttpStatusCode.OK
        End With

      Catch e As Exception
        ' Mid is 1-based, so 'INF_x' has '_' at position 4 and is logged as 'x' at info level.
        ' 'ERR_x' is handled the same way but logged at error level. Messages without that shape
        ' are logged together with the exception.
        If Mid(e.Message, 4, 1) = "_" Then
          Dim lsSub As String = Mid(e.Message, 5)
          If Left(e.Message, 3).ToUpper = "INF" Then
            moLogger.Info($"SendResponse: {lsSub}")
          Else
            moLogger.Error($"SendResponse: {lsSub}")
          End If
        Else
          moLogger.Error(e, "SendResponse: {0}", e.Message)
        End If
        With poContext.Response
          .StatusCode = HttpStatusCode.InternalServerError
          .StatusDescription = EncodeHTML(e.Message)
        End With
      Finally
        ' Queue removal and tracing are guarded separately, so an error there is only logged and
        ' the response below is still closed.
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

        ' Closing with KeepAlive off ends the connection in every case, including the 200 reply,
        ' which writes no body.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With
      End Try

    End Sub

    Public Function SendRequest(ByVal pbNewID As Boolean) As String

      Logging.TraceEnterMethods(Me)

      Dim lsSessionId As String = "error"

      Try
        Dim loWebclient As ExtendedWebClient = GetNewWebClient()
        Dim loURL As New Uri(GetURI().ToString)
        ' The downloaded text is discarded, and only whether the call throws matters here.
        Call loWebclient.DownloadString(loURL.ToString)

      Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = e.Response
        Dim lsExeption As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={response.StatusCode.ToString})").ToString, e)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

      Return lsSessionId

    End Function


  End Class

End Namespace
