Imports System.Net
Imports System.Web
Imports ServiceInterchanger.Interchangers.Common

Namespace Files.Gets
    Public Class OfficeTemplateExists
        Inherits Interchanger

        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

#Region "Public Interface"

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "OfficeTemplateExists"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                RequestMethodType = InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
            Get
                RequestContentType = InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                ' Assigning to the property name supplies the Get's return value.
                ResponseContentType = InterchangeResponseContentType.NUM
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

        ''' <summary>
        ''' Answers whether templatefilename names an existing file inside OfficeTemplatesFolder, as
        ''' the text "True" or "False" in a 200 response. Exceptions become a 500 status whose
        ''' description carries the message.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            moLogger.Trace("SendResponse.ENTER")

            Dim loGuid As Guid = Guid.NewGuid
            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, loGuid, pdMaxRequestDuration)

                Dim vsQueryParams = System.Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                Dim vsTemplateFilename As String = vsQueryParams("templatefilename")

                Dim vsResult As String = ""

                ' A missing templatefilename makes Path.Combine throw ArgumentNullException, so
                ' the caller gets a 500 rather than "False".
                Dim vsFQFilename As String = IO.Path.Combine(OfficeTemplatesFolder, vsTemplateFilename)
                ' IsInsideFolder runs first, so a name that resolves outside the folder answers
                ' "False" even if that file exists.
                If IsInsideFolder(OfficeTemplatesFolder, vsFQFilename) AndAlso IO.File.Exists(vsFQFilename) Then
                    vsResult = Boolean.TrueString
                Else
                    vsResult = Boolean.FalseString
                End If

                ' TrueString and FalseString are "True" and "False", so the body is 4 or 5 UTF-8
                ' bytes.
                Dim arrBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(vsResult)
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = arrBytes.Length
                    .SendChunked = False
                    .StatusCode = HttpStatusCode.OK
                    .OutputStream.Write(arrBytes, 0, arrBytes.Length)
                    .OutputStream.Dispose()
                End With
            Catch ex As Exception
                ' Logs the exception directly; the message prefixes used by the download actions
                ' are not interpreted here.
                moLogger.Error(ex)
                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' On success and on failure alike, the Guid given to
                ' ThrowExceptionOnInvalidBaseChecks is passed to DeleteFromRequestQueue before the
                ' response closes.
                DeleteFromRequestQueue(loGuid)
                'we must always close the output stream
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Client side of this action. psTemplateName is sent as given, not reduced to a file name,
        ''' and the server then resolves it against its own template folder.
        ''' </summary>
        Public Function SendRequest(psTemplateName As String) As Boolean
            Dim voResult As Boolean
            Try
                ' The Catch only rethrows, so False is returned only when the server's body
                ' converts to False.
                voResult = False

                Dim oClient As ExtendedWebClient = GetNewWebClient()
                Dim loURI As Uri = New Uri(GetURI.ToString & "&templatefilename=" + HttpUtility.UrlEncode(psTemplateName, System.Text.Encoding.UTF8))

                ' DownloadString returns the body text, which is converted implicitly to Boolean.
                ' "True" and "False" convert, while other text raises InvalidCastException, which
                ' the Catch below does not handle.
                voResult = oClient.DownloadString(loURI)
            Catch objException As WebException When objException.Status = WebExceptionStatus.ProtocolError
                Dim objResponse As HttpWebResponse = objException.Response
                Dim vsMessage = objResponse.StatusDescription
                ' A description that starts with "msg", in any case, loses its first four
                ' characters, e.g. "MSG_Not allowed" becomes "Not allowed". Otherwise the numeric
                ' status is appended, e.g. "Denied (status=500)", because & converts the enum to
                ' its underlying number. The description is used without HTML decoding.
                If Left(vsMessage.ToLower, 3) = "msg" Then
                    vsMessage = Mid(vsMessage, 5)
                    Throw New Exception(vsMessage, objException)
                Else
                    Throw New Exception(objResponse.StatusDescription & " (status=" & objResponse.StatusCode & ")", objException)
                End If
            End Try
            Return voResult
        End Function

#End Region

        ''' <summary>
        ''' GetFullPath resolves ".." first, and the separator appended to the folder stops a
        ''' sibling directory sharing a name prefix from matching. For example, D:\Tpl2\a.dotx is
        ''' not inside D:\Tpl. An empty folder means the current directory, and the comparison
        ''' ignores case.
        ''' </summary>
        Private Shared Function IsInsideFolder(psFolder As String, psFQFilename As String) As Boolean
            Dim vsBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(psFolder), ".", psFolder))
            If Not vsBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                vsBase &= IO.Path.DirectorySeparatorChar.ToString()
            End If
            Dim vsFull As String = IO.Path.GetFullPath(psFQFilename)
            Return vsFull.StartsWith(vsBase, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
