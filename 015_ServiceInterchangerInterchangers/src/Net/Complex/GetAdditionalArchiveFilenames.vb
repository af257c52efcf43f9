' Serves and requests the names of the files stored in an assessment's archive folder. On the
' server, SendResponse confines the assessmentid query value to Interchanger.ArchivesFolder
' through CombineWithinFolder. It then reads the "system" and "customer" subfolders and writes
' their file names as one UTF-8 string. SendRequest is the client call that fetches that string.
' Failures return HTTP 500 with the message as status description, where a three-letter code plus
' "_" tells both sides how to treat it.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Net.Complex

    Public Class GetAdditionalArchiveFilenames
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "GetAdditionalArchiveFilenames"
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As Interchangers.Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.GET
            End Get
        End Property
        Public Overrides ReadOnly Property RequestContentType() As Interchangers.Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.NONE
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As Interchangers.Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 5.0#
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
            Dim oWatch As Stopwatch = Nothing
            If ASCommon.ConfigSettings.ActivateMethodTrace Then
                oWatch = Stopwatch.StartNew() : ASCommon.Logging.TraceEnterMethods(Me, "")
            End If
            ' The same GUID goes to DeleteFromRequestQueue in Finally, so the queue entry is
            ' removed whether the request succeeds or fails.
            Dim oRequestGuid As Guid = Guid.NewGuid()
            Try
                'Super Base Checks
                ThrowExceptionOnInvalidBaseChecks(poContext, oRequestGuid, pdMaxRequestDuration)

                'Purse Request-Parameter
                Dim oQueryValues As System.Collections.Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)
                ' The folder name comes from the client, so it is kept inside the archives folder;
                ' a value such as "..\x" raises an ERR_ exception before any directory is read.
                Dim sAssessmentFullFilename As String = CombineWithinFolder(Interchanger.ArchivesFolder, Web.HttpUtility.UrlDecode(oQueryValues("assessmentid")))
                If Not IO.Directory.Exists(sAssessmentFullFilename) Then Throw New Exception(String.Format("ERR_Das Prüfungsarchivverzeichnis '{0}' existiert nicht.", sAssessmentFullFilename))

                'Calculate Archive-File-List
                Dim sSystemFiles() As String = Directory.GetFiles(IO.Path.Combine(sAssessmentFullFilename, "system"))
                Dim sCustomerFiles() As String = Directory.GetFiles(IO.Path.Combine(sAssessmentFullFilename, "customer"))
                ' Only names, not paths, are sent: ";" joins names within a group and "|"
                ' separates system from customer names, e.g. system a.pdf, b.pdf and customer
                ' c.txt give "a.pdf;b.pdf|c.txt".
                Dim sReturnFiles As String = ""
                Dim bIsFirst As Boolean = True
                For Each sFile As String In sSystemFiles
                    If Not bIsFirst Then sReturnFiles &= ";"
                    sReturnFiles &= IO.Path.GetFileName(sFile)
                    bIsFirst = False
                Next
                ' The separator depends only on customer files, so an empty system folder gives a
                ' leading "|" ("|c.txt") and no customer files gives no "|" at all.
                If sCustomerFiles.Count > 0 Then sReturnFiles &= "|"
                bIsFirst = True
                For Each sFile As String In sCustomerFiles
                    If Not bIsFirst Then sReturnFiles &= ";"
                    sReturnFiles &= IO.Path.GetFileName(sFile)
                    bIsFirst = False
                Next

                'Return-Stream 
                Dim baReturn() As Byte = Encoding.UTF8.GetBytes(sReturnFiles)
                Dim oResponse As HttpListenerResponse = poContext.Response
                oResponse.ContentType = "application/octet-stream"
                oResponse.ContentLength64 = baReturn.Length
                oResponse.SendChunked = False
                oResponse.StatusCode = 200
                oResponse.OutputStream.Write(baReturn, 0, baReturn.Length)
                oResponse.OutputStream.Dispose()
            Catch oExc As Exception
                ' Mid is 1-based, so this tests the fourth character: "ERR_Das ..." is logged as
                ' error without its prefix, "INF_..." as info, and anything else with the
                ' exception object.
                If Mid(oExc.Message, 4, 1) = "_" Then
                    Dim sMsg As String = Mid(oExc.Message, 5)
                    If Left(oExc.Message, 3).ToUpper = "INF" Then moLogger.Info("SendResponse: {0}", sMsg) Else moLogger.Error("SendResponse: {0}", sMsg)
                Else
                    moLogger.Error(oExc, "SendResponse: {0}", oExc.Message)
                End If
                With poContext.Response
                    .StatusCode = 500
                    ' The full message, prefix included, goes out so the client can read the code
                    ' again.
                    .StatusDescription = EncodeHTML(oExc.Message)
                End With
            Finally
                Try
                    DeleteFromRequestQueue(oRequestGuid)
                    If ASCommon.ConfigSettings.ActivateMethodTrace Then
                        With oWatch : .Stop() : ASCommon.Logging.TraceLeaveMethods(Me, $"[{ .Elapsed.ToString("mm\:ss\:ff")}]") : End With
                    End If
                Catch oExc As Exception : moLogger.Error(oExc, "SendResponse.FINALLY: {0}", oExc.Message) : End Try
                With poContext.Response
                    .OutputStream.Dispose() : .KeepAlive = False : .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Rejects any combination that leaves the base folder. Both paths are made absolute, and
        ''' the base gets a trailing separator so "C:\Arch" does not accept "C:\Archive2\x".
        ''' Example: "C:\Arch" with "..\x" resolves to "C:\x", which fails the case-insensitive
        ''' prefix test. An empty relative path resolves to the base itself and is rejected too.
        ''' Returns the unresolved combination.
        ''' </summary>
        Private Shared Function CombineWithinFolder(ByVal psBaseFolder As String, ByVal psRelativePath As String) As String
            Dim sCombined As String = IO.Path.Combine(psBaseFolder, psRelativePath)
            Dim sBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(psBaseFolder), ".", psBaseFolder))
            If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then sBase &= IO.Path.DirectorySeparatorChar
            If Not IO.Path.GetFullPath(sCombined).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Throw New Exception(String.Format("ERR_Ungültiger Dateiname '{0}'", psRelativePath))
            Return sCombined
        End Function

        Function SendRequest(ByVal poAssessmentID As Guid) As String
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Dim sReturnNames As String = ""
            Try
                Dim oWC As Common.ExtendedWebClient = GetNewWebClient()
                Dim oTargetUri As Uri = New Uri(GetURI().ToString() & "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString(), Encoding.UTF8))
                Dim baReturn() As Byte = oWC.DownloadData(oTargetUri)
                If baReturn.Length > 0 Then sReturnNames = Encoding.UTF8.GetString(baReturn)
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(oRes.StatusDescription).Replace("<br>", vbCrLf)
                ' An ERR-style coded message loses its prefix ("ERR_x" becomes "x"), while an INF_
                ' message stays whole so callers can still detect it. An uncoded message gets the
                ' status appended, e.g. "Timeout (status=InternalServerError)". HTML encoding and
                ' "<br>" breaks are undone first.
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", oRes.StatusCode.ToString)).ToString, ex)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
            Return sReturnNames
        End Function


    End Class

End Namespace
