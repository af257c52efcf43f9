Option Explicit On
Option Strict On

Imports ServiceInterchanger.Interchangers.Common
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Web

Imports dorvitec.SharpZip

Imports NLog
Imports System.IO
Imports System.Linq
Imports System.Data.SqlClient
Imports auditDAO
Imports AuditData

Imports System.Security.Cryptography
Imports AuditHandler
Imports ASCommon
Imports System.Windows.Forms

Namespace Files.Posts

    ''' <summary>
    ''' Accepts an uploaded update archive over HTTP POST, starts a separate updater program from
    ''' it, and also provides the client-side call that uploads such an archive. SendResponse
    ''' refuses the upload while other requests are queued. Otherwise it writes the request body to
    ''' Update\ServiceUpdate.zip under the startup folder, extracts auditServiceUpdater.exe from it,
    ''' copies the zip library and NLog files beside it, and launches the updater hidden. A message
    ''' whose fourth character is an underscore (such as "ERR_...") is logged without that prefix
    ''' and returned as the HTTP 500 status description; SendRequest turns that description back
    ''' into an exception message.
    ''' </summary>
    Public Class UpdateService
        Inherits Interchanger

        ''' <summary>
        ''' Shared by all instances and exposed through the moLogger override below.
        ''' </summary>
        Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As Logger
            Get
                Return UpdateService._moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "UpdateService"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType As ServiceInterchanger.Interchangers.Common.InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.FILE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType As ServiceInterchanger.Interchangers.Common.InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 5.0
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.1
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        Private _ServerRootPath As String

        Public Property ServerRootPath As String
            Get
                Return _ServerRootPath
            End Get
            Set(value As String)
                _ServerRootPath = value
            End Set
        End Property

        ''' <summary>
        ''' Answers with status 200 once the updater process has been started, and with 500 plus the
        ''' error text otherwise; the response is closed in every case.
        ''' </summary>
        Public Overrides Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)

            moLogger.Trace("SendResponse.ENTER")
            ' A fresh Guid for each call is passed to the base checks, and the Finally block uses
            ' it to call DeleteFromRequestQueue.
            Dim obRequestGuid As Guid = Guid.NewGuid()

            Try
                'throws exception if INVALID
                ThrowExceptionOnInvalidBaseChecks(poContext, obRequestGuid, pdMaxRequestDuration)

                '2. Request Parameter abholen
                Dim oQueryString = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Encoding.UTF8)

                '3. Aktuell laufende Requests holen (Achtung, hier wird die aktuelle Anfrage entfernt)
                Dim anzReqs As Integer = SelectReuestqueue().Count
                ' Any other queued request blocks the update; with two queued the message reads
                ' "Aktuell laufen noch 2 Anfrage(n)..." and the ERR_ prefix marks it for the Catch
                ' block.
                If anzReqs > 0 Then
                    Throw New Exception("ERR_" & String.Format("Aktuell laufen noch {0} Anfrage(n)...{1}Bitte probieren Sie es später noch einmal.", anzReqs, vbCrLf))
                End If

                'Lösche vorhandene Daten
                Dim updatedir As String = Path.Combine(Application.StartupPath, "Update")
                If Not Directory.Exists(updatedir) Then
                    Directory.CreateDirectory(updatedir)
                End If

                Dim updatedest As String = Path.Combine(updatedir, "ServiceUpdate.zip")

                ' The Update folder is guaranteed to exist above, so deleting an archive that
                ' isn't there raises no error.
                File.Delete(updatedest)
                Dim reader As New BinaryReader(poContext.Request.InputStream)
                ' The byte count comes from the Content-Length header; CInt throws for bodies over
                ' 2,147,483,647 bytes, and ReadBytes returns fewer bytes if the stream ends early.
                Dim bytes As Byte() = reader.ReadBytes(CInt(poContext.Request.ContentLength64))
                Using fs As New FileStream(updatedest, FileMode.Create)
                    fs.Write(bytes, 0, bytes.Length)
                End Using

                moLogger.Debug("ServiceUpdate.zip in {0} abgelegt.", updatedir)

                Dim updatelauncher As String = Path.Combine(updatedir, "auditServiceUpdater.exe")

                ' An empty or Nothing result means the archive holds no entry of that name, which
                ' aborts before anything is launched; only this single entry is extracted,
                ' overwriting any older copy.
                Dim entrypath As String = dorvitec.SharpZip.FindEntryAndReturnPath(updatedest, "auditServiceUpdater.exe")
                If Not String.IsNullOrEmpty(entrypath) Then
                    dorvitec.SharpZip.UnzipFileEntry(updatedest, entrypath, updatedir, True, "")
                Else
                    Throw New Exception("ERR_" & "Die 'auditServiceUpdater.exe' konnte nicht gefunden werden.")
                End If

                Dim copysource As String = Application.StartupPath

                moLogger.Debug("CopySourcePath: '{0}'.", copysource)

                ' Each of these three files must exist in the startup folder; they overwrite older
                ' copies in the Update folder, and a missing one aborts with ERR_ before the
                ' updater starts.
                If File.Exists(Path.Combine(copysource, "dorvitecSharpZip.dll")) Then
                    File.Copy(Path.Combine(copysource, "dorvitecSharpZip.dll"), Path.Combine(updatedir, "dorvitecSharpZip.dll"), True)
                    moLogger.Debug("DotNetZip.dll von '{0}' nach '{1}' kopiert.", copysource, updatedir)
                Else
                    Throw New Exception("ERR_" & String.Format("Die Datei 'dorvitecSharpZip.dll' wurde nicht in '{0}' gefunden.", copysource))
                End If
                If File.Exists(Path.Combine(copysource, "NLog.config")) Then
                    File.Copy(Path.Combine(copysource, "NLog.config"), Path.Combine(updatedir, "NLog.config"), True)
                    moLogger.Debug("NLog.config von '{0}' nach '{1}' kopiert.", copysource, updatedir)
                Else
                    Throw New Exception("ERR_" & String.Format("Die Datei 'NLog.config' wurde nicht in '{0}' gefunden.", copysource))
                End If
                If File.Exists(Path.Combine(copysource, "NLog.dll")) Then
                    File.Copy(Path.Combine(copysource, "NLog.dll"), Path.Combine(updatedir, "NLog.dll"), True)
                    moLogger.Debug("NLog.dll von '{0}' nach '{1}' kopiert.", copysource, updatedir)
                Else
                    Throw New Exception("ERR_" & String.Format("Die Datei 'NLog.dll' wurde nicht in '{0}' gefunden.", copysource))
                End If

                ' No window, no shell and no working directory are set, so the updater inherits
                ' this process's working directory; the process is not waited on, so status 200 is
                ' sent while it runs.
                Dim LauncherInfo As New System.Diagnostics.ProcessStartInfo
                LauncherInfo.CreateNoWindow = True
                LauncherInfo.FileName = updatelauncher
                LauncherInfo.LoadUserProfile = False
                LauncherInfo.UseShellExecute = False
                LauncherInfo.WindowStyle = ProcessWindowStyle.Hidden
                LauncherInfo.ErrorDialog = False
                Dim launch As New System.Diagnostics.Process()
                launch.StartInfo = LauncherInfo
                launch.Start()

                moLogger.Debug("auditServiceUpdater.exe gestartet.", updatedir)

                poContext.Response.StatusCode = 200

            Catch ex As Exception
                'send error
                If (Mid(ex.Message, 4, 1) = "_") Then
                    Dim el As String = Mid(ex.Message, 5)
                    If Left(ex.Message, 3).ToUpper() = "INF" Then
                        moLogger.Info("SendResponse: {0}", el)
                    Else
                        moLogger.Error("SendResponse: {0}", el)
                    End If
                Else
                    moLogger.Error(ex, "SendResponse: {0}", ex.Message)
                End If

                With poContext.Response
                    .StatusCode = 500
                    ' The status description keeps the full message, prefix included, because
                    ' SendRequest inspects that prefix.
                    .StatusDescription = EncodeHTML(ex.Message)
                End With
            Finally
                ' The queue removal has its own Try so a failure there still lets the response be
                ' closed.
                Try
                    DeleteFromRequestQueue(obRequestGuid)
                Catch exDel As Exception
                    moLogger.Error(exDel, "SendResponse.FINALLY: {0}", exDel.Message)
                End Try

                With poContext.Response
                    .OutputStream.Dispose()
                    .KeepAlive = False
                    .Close()
                End With
            End Try
        End Sub

        ''' <summary>
        ''' Posts the whole zip file as the request body to GetURI; the response body is not used,
        ''' so success means only that no exception was raised.
        ''' </summary>
        Sub SendRequest(psFQZipFile As String)
            TraceEnterMethods(Me, "")
            Try
                Dim oWebclient As ExtendedWebClient = GetNewWebClient()

                Dim fileBytes = File.ReadAllBytes(psFQZipFile)

                Dim uri As New Uri(GetURI().ToString)

                Dim resp = oWebclient.UploadData(uri, "POST", fileBytes)

            Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
                ' Only HTTP error statuses reach this handler; other WebExceptions propagate
                ' unchanged. For "ERR_Aktuell..." the thrown message is "Aktuell...", an "INF_"
                ' message is kept whole, and an unmarked one gets " (status=InternalServerError)"
                ' appended for a 500.
                Dim resp = CType(ex.Response, HttpWebResponse)
                Dim respString = WebUtility.HtmlDecode(resp.StatusDescription).Replace("<br>", vbCrLf)
                Throw New Exception(
                    IIf(Mid(respString, 4, 1) = "_",
                           IIf(Left(respString, 3).ToUpper <> "INF", Mid(respString, 5), respString),
                           respString & String.Format(" (status={0})", resp.StatusCode.ToString())).ToString(),
                    ex)
            Finally
                TraceLeaveMethods(Me, "")
            End Try
        End Sub

    End Class


End Namespace
