' Serves a fixed HTML page over GET that reports a successful call, showing the current date and
' time, the interchanger DLL version and the machine name. SendResponse builds the page with
' BuildWebsite, encodes it as UTF-8 and writes it with an explicit length and status 200. If
' anything throws, the client gets status 500 with the exception message as the status
' description. The Finally block closes the response and turns off keep-alive on both paths.
Imports System.Net
Imports System.Text

Namespace Html.Gets
    Public Class DefaultWebsiteInterchanger
        Inherits Interchanger

        ''' <summary>
        ''' One shared logger for the class, handed out through the moLogger override so that
        ''' logging under that property carries this class's name.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Injected Dependencies" '###########################################################################################################################################################
        Private _ServerRootPath As String

#End Region 'Injected Dependencies ##########################################################################################################################################################

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        ''' <summary>
        ''' Together with RequestMethodType GET, this key string identifies this interchanger.
        ''' </summary>
        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "website"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.GET
            End Get
        End Property


        Public Overrides ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.HTML
            End Get
        End Property


        Public Overrides Function RequestDuration() As Double
            Return 0.5 '0.5 Sekunden werden gebraucht (default-Wert)
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01 'Minimale Last verursachen (default-Wert)
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean

            'Hat die Anwendung Trödelpotenzial 
            '               =>          False:  Auch bei Serverüberlast direkt die Response abliefern 
            '                           False:  Keine Warteschleife einbauen
            '               oder 
            '               =>          TRUE:   Cache ich die Anfragen ein kurzs Weilchen um den Server nicht zu fluten
            '                           TRUE:   Warteschleife einbauen 

            Return False

        End Function

        ''' <summary>
        ''' The page is built before any header is set, so an exception from BuildWebsite reaches
        ''' the Catch with the response still untouched.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)

            moLogger.Trace("SendResponse.ENTER")

            Try
                ' ContentLength64 takes the UTF-8 byte count rather than the character count, so
                ' multi-byte characters in the page are counted correctly.
                Dim mbResponse() As Byte = System.Text.Encoding.UTF8.GetBytes(BuildWebsite)
                With poContext.Response
                    .ContentType = "text/html; charset=utf-8"
                    .ContentLength64 = mbResponse.Length
                    ' Chunking is turned off because the full length is known and already set.
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(mbResponse, 0, mbResponse.Length)
                    .OutputStream.Dispose()
                End With

            Catch ex As Exception
                moLogger.Error(ex)
                With poContext.Response
                    ' On error no body is written, so the status description is the only place the
                    ' client sees the message.
                    .StatusCode = 500
                    .StatusDescription = ex.Message
                End With

            Finally
                ' Runs on success and on error, so the connection is always ended and never kept
                ' for reuse.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try

        End Sub

        ''' <summary>
        ''' The date and time come from slicing Date.Now.ToString by position: the first ten
        ''' characters with "/" turned into ".", then up to ten characters from position 12. This
        ''' relies on the current culture printing a ten-character date followed by one separator.
        ''' </summary>
        Private Function BuildWebsite() As String

            Dim sb As New StringBuilder
            sb.AppendLine("<HTML><BODY>" &
              "<div style=""text-align:center"">" &
              "am " & Replace(Mid(Date.Now.ToString, 1, 10), "/", ".") & " um " & Mid(Date.Now.ToString, 12, 10) & " Uhr<br>" &
              "zum dorvitec auditService V." & InterchangerDllVersionComplete & "<br>" &
              "auf " & Environment.MachineName & "<br>" &
              "war<br><strong>ERFOLGREICH</strong></div>")
            sb.AppendLine("</BODY></HTML>")

            Return sb.ToString

        End Function

    End Class

End Namespace
