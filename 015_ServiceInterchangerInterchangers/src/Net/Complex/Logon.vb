Imports System.Collections.Specialized
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Web
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAO.Records
Imports AuditHandler
Imports ASCommon
Imports AEZip

Namespace Net.Complex
    ''' <summary>
    ''' Serves the GET action "Logon". It checks the Windows user's license and the binding customer
    ''' and vendor, then answers with a LicenseStatus name as UTF-8 text, after a failed binding
    ''' check followed by "|" and the service's own value.
    ''' </summary>
    Public Class Logon
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "Logon"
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

        ''' <summary>
        ''' Smallest duration and load figures of the three interchangers, with no busy info.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 0.02
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function


        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)

            Dim t1 As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then
                t1 = Stopwatch.StartNew
                Logging.TraceEnterMethods(Me)
            End If
            Dim oRequestID As Guid = Guid.NewGuid

            Try
                ' Logs the AuditHandler DLL version on every logon request, before the base checks
                ' run.
                moLogger.Info("Internal AuditHandler DLL Version " & AuditHandler.Common.AuditHandlerDLLVersionComplete())

                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestID, pdMaxRequestDuration)

                Dim oQS As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
                ' The response starts as "OK" and each failed check below overwrites it, so only
                ' the last failing check is reported.
                Dim oResponse As Byte() = Encoding.UTF8.GetBytes((BaseInterchangerComplex.LicenseStatus.OK).ToString)
                ' The scope is upper-cased, so "am" counts as "AM". Customer and vendor keep their
                ' case here and are compared case-insensitively below.
                Dim sDecodedBindingScope As String = HttpUtility.UrlDecode(oQS("bindingscope")).ToUpper
                Dim sDecodedBindingVendor As String = HttpUtility.UrlDecode(oQS("bindingvendor"))
                Dim sDecodedBindingCustomer As String = HttpUtility.UrlDecode(oQS("bindingcustomer"))
                ' An unknown winuser yields UserNotFound, and the license and active checks are
                ' skipped.
                Dim oUserRecord As UsersRecord = SelectUserRecord(HttpUtility.UrlDecode(oQS("winuser")))
                If oUserRecord Is Nothing Then
                    oResponse = Encoding.UTF8.GetBytes((BaseInterchangerComplex.LicenseStatus.UserNotFound).ToString)
                Else
                    Dim bValidUser As Boolean = False
                    ' And binds tighter than OrElse, so this reads (scope AM and LicenseAM) or
                    ' (scope AE and LicenseAE). Any other scope value leaves the user unlicensed.
                    If sDecodedBindingScope = "AM" And oUserRecord.LicenseAM _
                    OrElse sDecodedBindingScope = "AE" And oUserRecord.LicenseAE Then
                        bValidUser = True
                    End If
                    ' A user without the license is reported as unlicensed even when also
                    ' inactive; the active flag is checked only for licensed users.
                    If Not bValidUser Then
                        oResponse = Encoding.UTF8.GetBytes(BaseInterchangerComplex.LicenseStatus.UnlicensedApplicationUser.ToString)
                    ElseIf Not oUserRecord.Active Then
                        oResponse = Encoding.UTF8.GetBytes(BaseInterchangerComplex.LicenseStatus.UserInactive.ToString)
                    End If
                End If
                ' Runs even when the user check failed and overwrites its result. Example: an
                ' inactive user with a wrong customer gets "CustomerMatchFail|" plus the service's
                ' customer, not UserInactive.
                If sDecodedBindingCustomer.ToUpper <> SelectBindingCustomer.ToUpper Then
                    oResponse = Encoding.UTF8.GetBytes(BaseInterchangerComplex.LicenseStatus.CustomerMatchFail.ToString & "|" & SelectBindingCustomer)
                End If
                ' Runs last, so a vendor mismatch replaces every earlier result, a customer
                ' mismatch included.
                If sDecodedBindingVendor.ToUpper <> SelectBindingVendor.ToUpper Then
                    oResponse = Encoding.UTF8.GetBytes(BaseInterchangerComplex.LicenseStatus.VendorMatchFail.ToString & "|" & SelectBindingVendor)
                End If
                ' "OK" can only remain when the user was found, licensed and active and both
                ' bindings matched, so oUserRecord is set here. Only then is LastLogin stamped
                ' with local time and saved.
                If oResponse.SequenceEqual(Encoding.UTF8.GetBytes((BaseInterchangerComplex.LicenseStatus.OK).ToString)) Then
                    oUserRecord.LastLogin = DateTime.Now
                    UpdateUserRecord(oUserRecord)
                End If
                ' Every license outcome, failures included, goes out as a 200 with the status text
                ' in the body; the 500 path below is taken only when an exception is thrown.
                With poContext.Response
                    .ContentType = "application/octet-stream"
                    .ContentLength64 = oResponse.Length
                    .SendChunked = False
                    .StatusCode = HttpStatusCode.OK
                    .OutputStream.Write(oResponse, 0, oResponse.Length)
                    .OutputStream.Dispose()
                End With
            Catch ex As Exception
                ' Prefixed messages are logged without their first four characters, at info level
                ' for "INF" and as errors otherwise.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim sUserText As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info(String.Format("SendResponse: {0}", sUserText))
                    Else
                        moLogger.Error(String.Format("SendResponse: {0}", sUserText))
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If
                With poContext.Response
                    .StatusCode = HttpStatusCode.InternalServerError
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                Try
                    ' The queue entry is removed on every path; failures here are only logged, so
                    ' the response is still closed.
                    DeleteFromRequestQueue(oRequestID)
                    If ConfigSettings.ActivateMethodTrace Then
                        With t1
                            .Stop()
                            Dim sDuration As String = .Elapsed.ToString("mm\:ss\:ff")
                            Logging.TraceLeaveMethods(Me, String.Format("[{0}]", sDuration))
                        End With
                        t1 = Nothing
                    End If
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

        ''' <summary>
        ''' SendRequest
        ''' </summary>
        ''' <returns>LicenseStatus</returns>
        Public Function SendRequest(
                                ByVal psBindingScope As String _
                              , ByVal psBindingVendor As String _
                              , ByVal psBindingCustomer As String _
                              , ByRef psAddInfo As String _
                                 ) As BaseInterchangerComplex.LicenseStatus
            ' Client side: returns the LicenseStatus parsed from the body and starts from ERROR.
            ' psAddInfo receives the text after "|" and is left untouched when the answer has no
            ' "|".
            Logging.TraceEnterMethods(Me)
            SendRequest = BaseInterchangerComplex.LicenseStatus.ERROR
            Try

                Dim oWC As ExtendedWebClient = GetNewWebClient()
                Dim oURL As Uri = New Uri(GetURI.ToString _
                                    & "&bindingscope=" & HttpUtility.UrlEncode(psBindingScope, System.Text.Encoding.UTF8) _
                                    & "&bindingvendor=" & HttpUtility.UrlEncode(psBindingVendor, System.Text.Encoding.UTF8) _
                                    & "&bindingcustomer=" & HttpUtility.UrlEncode(psBindingCustomer, System.Text.Encoding.UTF8) _
                                    )

                Dim oResponse As Byte() = oWC.DownloadData(oURL)
                If oResponse.Length > 0 Then
                    Dim sResponse As String = Encoding.UTF8.GetString(oResponse)
                    ' Example: "VendorMatchFail|V" returns VendorMatchFail with psAddInfo "V",
                    ' while "OK" returns OK. A text that is not a LicenseStatus name makes
                    ' Enum.Parse throw, and the protocol-error filter below does not catch that.
                    If InStr(sResponse, "|") > 0 Then
                        psAddInfo = Split(sResponse, "|")(1)
                        SendRequest = CInt([Enum].Parse(GetType(BaseInterchangerComplex.LicenseStatus), Split(sResponse, "|")(0)))
                    Else
                        SendRequest = CInt([Enum].Parse(GetType(BaseInterchangerComplex.LicenseStatus), sResponse))
                    End If
                Else
                    ' An empty body counts as ERROR.
                    SendRequest = BaseInterchangerComplex.LicenseStatus.ERROR
                End If
            Catch ex As WebException When TypeOf ex Is WebException AndAlso ex.Status = WebExceptionStatus.ProtocolError
                Dim oWebResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sUserText As String = WebUtility.HtmlDecode(oWebResponse.StatusDescription).Replace("<br>", vbCrLf)
                ' Non-INF prefixes are dropped, INF texts stay whole, and unprefixed text gets the
                ' status name appended, as in the other clients.
                Throw New Exception(IIf(Mid(sUserText, 4, 1) = "_", IIf(Left(sUserText, 3).ToUpper <> "INF", Mid(sUserText, 5), sUserText), sUserText & String.Format(" (status={0})", oWebResponse.StatusCode.ToString)).ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Function

    End Class
End Namespace
