' Removes an installed template on the server: it deletes the template file, if present, and then
' its database record, under a lock chain for that template. A template ID with no record is
' answered with 200 without touching anything, so repeated uninstalls succeed. Inside the deletion
' block, every failure is rethrown with an "INF_" prefix; access and I/O errors become a fixed "in
' progress" message. The outer handler turns any exception into HTTP 500 with the message as
' status description, which the client SendRequest decodes back into an exception.
Imports ServiceInterchanger
Imports System.Collections.Specialized
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    Public Class UninstallTemplateContainer
        Inherits BaseInterchangerComplex

#Region " Declarations "
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property
#End Region 'Declarations

#Region " AbstractInterchanger "

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "UninstallTemplateContainer"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NONE
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.GET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property


        ''' <summary>
        ''' Locks the template's record and, through ICFileLockIfExists, its file in the templates
        ''' folder. SendResponse builds it with a duration of 0.0.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poTemplateGuid As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)
            With loLockChain.Locks
                .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLockIfExists(loLockChain.OwnerID, TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
            Return loLockChain
        End Function


        Public Overrides Function RequestDuration() As Double
            Return 1
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.05
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function


#Region "Server"
        Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim loswAction As Stopwatch = Nothing
            If ConfigSettings.ActivateMethodTrace Then loswAction = Stopwatch.StartNew : Logging.TraceEnterMethods(Me, "")

            Dim loRequestGuid As Guid = Guid.NewGuid()
            Dim lsTemplateID As String = ""

            Try


                ThrowExceptionOnInvalidBaseChecks(poContext, loRequestGuid, pdMaxRequestDuration)

                'parse QueryString
                Dim loParameters As NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

                ' ParseQueryString has already decoded this value once; a GUID is unaffected by
                ' the second decode.
                lsTemplateID = HttpUtility.UrlDecode(loParameters("templateid"))
                ' The file is located by ID alone: <TemplatesFolder>\<templateid>.aet.
                Dim lsFQTemplateFile As String = Path.Combine(Interchanger.TemplatesFolder, lsTemplateID & ".aet")
                moLogger.Debug("SendResponse.lsFQTemplateFile: {0}", lsFQTemplateFile)

                Dim loTemplateRecord = SelectTemplateRecord(lsTemplateID)
                ' No record means nothing to uninstall. Control skips straight to status 200, and
                ' the file is neither checked nor deleted.
                If Not loTemplateRecord Is Nothing Then

                    Try

                        ' Locks are checked also when the file is already gone. The file is
                        ' deleted first, so if that fails the record remains and the uninstall
                        ' can be repeated.
                        Dim lsWinUser As String = HttpUtility.UrlDecode(loParameters("winuser"))
                        Dim lsLockOwner As String = HttpUtility.UrlDecode(loParameters("lockowner"))
                        ' A non-GUID lockowner or templateid throws a FormatException here. The
                        ' Catch below rewraps it as "INF_FormatException …", so it is logged at
                        ' Info level.
                        Dim loLockChain As ICLockChain = GetLockChain(Guid.Parse(lsLockOwner), lsWinUser, 0.0, Guid.Parse(lsTemplateID))
                        ThrowExceptionOnMissingLocks(loLockChain)

                        If File.Exists(lsFQTemplateFile) Then
                            'Delete Template File
                            File.Delete(lsFQTemplateFile)
                        End If

                        ' Runs only after the file is gone or was never there.
                        DeleteTemplateRecord(loTemplateRecord)

                        moLogger.Info("SendResponse: TEMPLATE '{0}' UNINSTALLED ({1})", loTemplateRecord.Name, lsFQTemplateFile)

                    Catch ex As Exception
                        ' The exact type is compared, so subclasses such as FileNotFoundException
                        ' do not match. They fall through to the generic INF_ wrapping.
                        If ex.GetType Is GetType(IOException) OrElse ex.GetType Is GetType(UnauthorizedAccessException) Then
                            moLogger.Error("SendResponse.IGNOREDWITHINFO [1]: {0}", ex.Message)
                            Throw New Exception(String.Format("INF_Die Vorlage '{0}' ist in Bearbeitung", loTemplateRecord.Name))
                        Else
                            ' An existing INF message is rethrown with Throw, which keeps its
                            ' stack trace and text unchanged.
                            If Left(ex.Message, 3).ToUpper = "INF" Then
                                Throw 'infos to pass further
                            Else
                                ' Every other failure becomes an INF_ message naming the exception
                                ' type. The outer Catch therefore logs it at Info level, and the
                                ' client receives it with the prefix intact.
                                Throw New Exception(String.Format("INF_{0} {1}", ex.GetType.Name, ex.Message))
                            End If
                        End If

                    End Try

                End If

                ' Also reached when no template record exists; the response has no body.
                With poContext.Response
                    .StatusCode = 200
                End With

            Catch ex As Exception
                ' Same prefix decoding as in CopyAsNewAssessment: the three-letter prefix picks
                ' the log level, and the rest is the logged text.
                If Mid(ex.Message, 4, 1) = "_" Then
                    Dim lsErrMessage = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper = "INF" Then
                        moLogger.Info("SendResponse: {0}", lsErrMessage)
                    Else
                        moLogger.Error("SendResponse: {0}", lsErrMessage)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    .StatusDescription = EncodeHTML(ex.Message)
                End With

            Finally
                ' Cleanup failures are logged so that the response below is still closed.
                Try
                    DeleteFromRequestQueue(loRequestGuid)
                    If ConfigSettings.ActivateMethodTrace Then loswAction.Stop() : Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loswAction.Elapsed.ToString("mm\:ss\:ff"))) : loswAction = Nothing
                Catch ex As Exception
                    moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
                End Try

                ' The response is closed on every path, with keep-alive off.
                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try

        End Sub
#End Region

#Region "Client"


        ''' <summary>
        ''' Sends a request.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub SendRequest(ByVal poLockOwner As Guid, ByVal poTemplateId As Guid)

            Logging.TraceEnterMethods(Me, "")
            Try
                Dim loClient As Common.ExtendedWebClient = GetNewWebClient()
                ' Only templateid and lockowner are added here, joined with "&" onto the query
                ' already carried by GetURI.
                Dim loUri = New Uri(GetURI.ToString & ("&templateid=" & HttpUtility.UrlEncode(poTemplateId.ToString, Encoding.UTF8) & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8)))
                ' The reply has no body, so the returned string is discarded. Success or a
                ' WebException is the only outcome that matters.
                loClient.DownloadString(loUri.ToString)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'protocol without connection in error case
                Dim loResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim lsStatusDescription As String = WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' A non-INF prefix is stripped, INF texts are kept whole, and unprefixed texts get
                ' " (status=<name>)" appended. The WebException is kept as the inner exception.
                Throw New Exception(IIf(Mid(lsStatusDescription, 4, 1) = "_", IIf(Left(lsStatusDescription, 3).ToUpper <> "INF", Mid(lsStatusDescription, 5), lsStatusDescription), lsStatusDescription & String.Format(" (status={0})", loResponse.StatusCode.ToString)).ToString, ex)
            Finally

                Logging.TraceLeaveMethods(Me, "")

            End Try


        End Sub

#End Region

#End Region

    End Class

End Namespace
