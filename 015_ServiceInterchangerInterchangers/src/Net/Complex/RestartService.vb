Imports System.Net
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex

    ''' <summary>
    ''' Restarts the Windows service through a command shell, but only when no requests are queued.
    ''' The client reads the outcome from an exception message, because the server answers with
    ''' status 500 even on success.
    ''' </summary>
    Public Class RestartService
        Inherits BaseInterchangerComplex
        ''' <summary>
        ''' One logger is shared by every instance of this class and returned through the moLogger
        ''' override.
        ''' </summary>
        Shared _moLogger As NLog.Logger = LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                moLogger = _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "RestartService"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.NONE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            ' Tiny cost figures, handed to the base class.
            Return 0.0001
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.00001
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Try
                ' Any queued request blocks the restart. For example, with 3 entries the client is
                ' told that 3 requests are still running. The catch here logs the exception as is,
                ' so the ERR_ prefix stays in the status text.
                Dim lnCountLockEntries As Integer = SelectReuestqueue.Count
                If lnCountLockEntries > 0 Then
                    Throw New Exception(String.Format("ERR_Aktuell laufen noch {0} Anfrage(n)...{1}Bitte probieren Sie es später noch einmal.", lnCountLockEntries, vbNewLine))
                End If

                ' The "INF_" status description is set before the restart is launched. The client
                ' therefore receives it as an error status carrying an information message.
                With poContext.Response
                    .StatusCode = System.Net.HttpStatusCode.InternalServerError
                    .StatusDescription = "INF_Der dorvitec auditService wurde neu gestartet."
                End With

                ' The shell runs "net stop" and then "net start". Because of "&&", the service is
                ' only started again if stopping it succeeded.
                Dim loStartInfo As New ProcessStartInfo
                With loStartInfo
                    .CreateNoWindow = True
                    .FileName = "cmd.exe"
                    .Arguments = "/C net stop dorvitecAuditService && net start dorvitecAuditService"
                    .LoadUserProfile = False
                    .UseShellExecute = False
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .ErrorDialog = False
                End With

                Dim loProcess As New Process With {.StartInfo = loStartInfo}
                ' The process is started without waiting for it, so the response can be closed
                ' before the service stops.
                loProcess.Start()


            Catch ex As Exception
                moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                With poContext.Response
                    .StatusCode = System.Net.HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Sends a GET and ignores the body. lbResponse stays False on every path that returns, so
        ''' the outcome reaches the caller only as an exception.
        ''' </summary>
        Public Function SendRequest() As Boolean
            ASCommon.Logging.TraceEnterMethods(Me, "")

            Dim lbResponse As Boolean = False
            Try
                Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
                Dim loURI As New Uri(GetURI.ToString)

                loWebClient.DownloadString(loURI.ToString)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim loWebResponse As HttpWebResponse = ex.Response
                ' Unlike the other interchangers, no prefix handling is done here. A successful
                ' restart reaches the caller as an exception whose text starts with "INF_".
                Throw New Exception(System.Net.WebUtility.HtmlDecode(loWebResponse.StatusDescription).Replace("<br>", vbNewLine), ex)

            End Try
            Return lbResponse
        End Function

    End Class

End Namespace
