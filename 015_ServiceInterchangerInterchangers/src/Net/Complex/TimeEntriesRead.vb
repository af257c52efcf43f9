Imports System.Net
Imports System.Web
Imports System.IO
Imports ServiceInterchanger.Interchangers.Common
Imports System.Text
Imports auditServiceLicense
Imports auditDAO.Records

Namespace Net.Complex
    ''' <summary>
    ''' The server half returns all time entries of one assessment as a UTF-8 XML body. The client
    ''' half fetches that body and turns it back into a list.
    ''' </summary>
    Public Class TimeEntriesRead
        Inherits BaseInterchangerComplex

        ''' <summary>
        ''' Shared by all instances and exposed through the overridden moLogger property.
        ''' </summary>
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Properties"

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "TimeEntriesRead"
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

#End Region

        Public Overrides Function RequestDuration() As Double
            Return 8
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.20
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The query must carry 'assessmentid' as a GUID.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim oMessure As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oMessure = Stopwatch.StartNew()
                ASCommon.Logging.TraceEnterMethods(Me, "")
            End If

            Dim oRequestID As Guid = Guid.NewGuid()
            Dim sAssessmentID As String = ""
            Try
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestID, pdMaxRequestDuration)

                Dim oParams As Collections.Specialized.NameValueCollection
                oParams = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                sAssessmentID = HttpUtility.UrlDecode(oParams("assessmentid"))

                ' A missing or malformed assessmentid makes Guid.Parse throw, and that untagged
                ' exception is logged with its details and returned as a 500.
                Dim oAssessmentRecord As auditDAO.Records.AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentID))
                ' The 'ERR_' prefix makes the catch block log this as an error without the tag,
                ' and the client strips the tag too.
                If oAssessmentRecord Is Nothing Then Throw New Exception((String.Format("ERR_Prüfungsdatensatz '{0}' nicht gefunden", sAssessmentID)))

                ' Before any entries are read, the assessment must exist both as a database record
                ' and as '<id>.aec' in AssessmentsFolder.
                Dim sAssessmentFile As String = Path.Combine(AssessmentsFolder, sAssessmentID & ".aec")
                If Not File.Exists(sAssessmentFile) Then
                    Throw New Exception(String.Format("ERR_Prüfungsdatei '{0}' ({1}) nicht gefunden", $"{sAssessmentID}.aec", oAssessmentRecord.Name))
                End If

                Dim oTimeEntries As List(Of TimeEntriesRecord)
                oTimeEntries = SelectTimeEntries4Task(Guid.Parse(sAssessmentID), False)
                ' Nothing is replaced by an empty list, so the client receives a serialized empty
                ' list rather than an empty body.
                If oTimeEntries Is Nothing Then oTimeEntries = New List(Of TimeEntriesRecord)
                ' XML serialization here matches the StringToObject call in SendRequest, which
                ' reads the same type back.
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(ObjectToString(oTimeEntries, InterchangerNET.DeSerializationType.XML))
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    ' With chunking off, HttpListener needs the length set before the first write.
                    ' The length counts UTF-8 bytes, not characters: an umlaut in a name adds two
                    ' bytes.
                    .ContentLength64 = bytes.Length
                    .SendChunked = False
                    .StatusCode = 200
                    .OutputStream.Write(bytes, 0, bytes.Length)
                    .OutputStream.Dispose()
                End With

            Catch exc As Exception
                If Mid(exc.Message, 4, 1) = "_" Then
                    Dim sLogMsg As String = Mid(exc.Message, 5)
                    If Left(exc.Message, 3).ToUpper() = "INF" Then
                        moLogger.Info("SendResponse: {0}", sLogMsg)
                    Else
                        moLogger.Error("SendResponse: {0}", sLogMsg)
                    End If
                Else
                    moLogger.Error(exc, "SendResponse: {0}", exc.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    ' The tagged message travels back to the client in the status description.
                    .StatusDescription = EncodeHTML(exc.Message)
                End With
            Finally
                Try
                    ' Removes this call's ID from the request queue on every path.
                    DeleteFromRequestQueue(oRequestID)

                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        oMessure.Stop()
                        ASCommon.Logging.TraceLeaveMethods(Me, $"[{oMessure.Elapsed.ToString("mm\:ss\:ff")}]")
                        oMessure = Nothing
                    End If
                Catch exc As Exception
                    moLogger.Error(exc, "SendResponse.FINALLY: {0}", exc.Message)
                End Try
                ' Closing without keep-alive ends the connection after the reply, whether it was
                ' 200 or 500.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty list when the reply body is empty. Any server failure arrives as the
        ''' translated exception instead of a list.
        ''' </summary>
        Public Function SendRequest(poAssessmentID As Guid) As List(Of TimeEntriesRecord)
            ASCommon.Logging.TraceEnterMethods(Me, "")

            Dim oTimeEntries As New List(Of TimeEntriesRecord)

            Try
                Dim oWebClient As ExtendedWebClient = GetNewWebClient()
                ' The ID is appended with '&', so the URI from GetURI is expected to carry a query
                ' string already.
                Dim oURI As New Uri(GetURI().ToString() & "&assessmentid=" & HttpUtility.UrlEncode(poAssessmentID.ToString(), System.Text.Encoding.UTF8))

                Dim oData As Byte() = oWebClient.DownloadData(oURI)
                If oData.Length > 0 Then
                    ' The body is read as UTF-8 XML of a List(Of TimeEntriesRecord), the same type
                    ' the server serialized.
                    oTimeEntries = DirectCast(StringToObject(System.Text.Encoding.UTF8.GetString(oData), GetType(List(Of TimeEntriesRecord)), InterchangerNET.DeSerializationType.XML), List(Of TimeEntriesRecord))
                End If

            Catch exHttp As WebException When exHttp.Status = WebExceptionStatus.ProtocolError
                Dim resp As HttpWebResponse = DirectCast(exHttp.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(resp.StatusDescription).Replace("<br>", vbNewLine)
                ' Same translation as the other interchangers: non-INF tags are stripped, INF
                ' messages stay whole, and untagged ones get the status name appended.
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper() <> "INF", Mid(sMsg, 5), sMsg), sMsg & $" (status={resp.StatusCode.ToString()})").ToString(), exHttp)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try

            ' Reached only when no exception escaped the Try.
            Return oTimeEntries
        End Function

    End Class
End Namespace
