' Deletes a file from the interchanger's temp folder on request. SendResponse takes the name from
' the tmpfilename query value and resolves it against the temp folder. It rejects any result that
' IsInsideFolder places outside that folder, then deletes the file if it is present. A missing
' file is only logged and still answers 200. SendRequest is the client call: it sends the name and
' turns an HTTP error status into an exception, using the same prefix rules as the working-copy
' action.
Imports System.Net
Imports System.Text
Imports ASCommon
Imports NLog

Namespace Net.Complex

  Public Class DeleteTempFile
    Inherits BaseInterchangerComplex

    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DeleteTempFile"
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
      Get
        Return Common.InterchangeRequestContentType.NONE
      End Get
    End Property

    Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
      Get
        Return Common.InterchangeRequestMethodType.GET
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
      Get
        Return Common.InterchangeResponseContentType.NONE
      End Get
    End Property

    Public Overrides Function RequestDuration() As Double
      Return 0.02
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
      Dim loSWbenchmark As Stopwatch = Nothing

      If ConfigSettings.ActivateMethodTrace Then
        loSWbenchmark = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me, "")
      End If

      Dim loRequestID As Guid = Guid.NewGuid

      Try

        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        Dim loQueryString = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

        ' Path.Combine returns the query value unchanged when it is rooted, and throws when
        ' tmpfilename is absent, which ends in the 500 branch; the containment check below decides
        ' in every other case.
        Dim lsTmpFileName As String = IO.Path.Combine(Interchanger.TempFolder, loQueryString("tmpfilename"))

        ' Example: with temp folder C:\Temp, the name '..\x.txt' resolves to C:\x.txt, which does
        ' not start with 'C:\Temp\', so the request fails with an ERR_ message.
        If Not IsInsideFolder(Interchanger.TempFolder, lsTmpFileName) Then
          Throw New Exception(String.Format("ERR_Ungültiger Dateiname '{0}'", lsTmpFileName))
        End If

        ' Deleting is idempotent: a file that is already gone is logged and still answered with
        ' 200, so repeated calls do not fail.
        If IO.File.Exists(lsTmpFileName) Then
          IO.File.Delete(lsTmpFileName)
          moLogger.Debug("SendResponse.DELETED: File '{0}'", lsTmpFileName)
        Else
          moLogger.Debug("SendResponse.FILENOTFOUND: '{0}'", lsTmpFileName)
        End If

        poContext.Response.StatusCode = 200

      Catch ex As Exception
        If Strings.Mid(ex.Message, 4, 1) = "_" Then
          Dim lsMsg As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper = "INF" Then
            moLogger.Info(String.Format("SendResponse: {0}", lsMsg))
          Else
            moLogger.Error(String.Format("SendResponse: {0}", lsMsg))
          End If
        Else
          moLogger.Error(ex, "SendResponse: {0}", ex.Message)
        End If

        With poContext.Response
          .StatusCode = 500
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        Try
          DeleteFromRequestQueue(loRequestID)

          If ConfigSettings.ActivateMethodTrace Then
            With loSWbenchmark
              .Stop()
              Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
            End With
          End If
        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try


        ' The response is closed here on every path, whether the delete succeeded or failed.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With

      End Try

    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath, so '..' segments are collapsed before the comparison,
    ''' then checks by prefix, ignoring case. The separator appended to the base keeps a sibling
    ''' such as C:\TempOld\a from matching C:\Temp. A null or empty folder stands for the current
    ''' directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(psFolder As String, psPath As String) As Boolean
      Dim lsBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
      If Not lsBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then
        lsBase &= IO.Path.DirectorySeparatorChar.ToString
      End If
      Dim lsFull As String = IO.Path.GetFullPath(psPath)
      Return lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Sub SendRequest(psTmpFileName As String)

      Logging.TraceEnterMethods(Me, "")

      Try

        Dim loWC As Common.ExtendedWebClient = GetNewWebClient()

        ' The name is URL-encoded so that separators and spaces pass through the query string
        ' intact.
        Dim uri As New Uri(GetURI.ToString & "&tmpfilename=" & Web.HttpUtility.UrlEncode(psTmpFileName, Encoding.UTF8))

        ' The response body is ignored; success means only that no exception was raised.
        loWC.DownloadString(uri.ToString)

      Catch ex As System.Net.WebException When ex.Status = WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = ex.Response
        Dim sMsg As String = WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' Same translation as the other clients: an ERR_ description loses its prefix, INF_ stays
        ' whole, and uncoded text gets the status name appended.
        Throw New Exception(IIf(Strings.Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", response.StatusCode.ToString)).ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me, "")

      End Try

    End Sub

  End Class

End Namespace
