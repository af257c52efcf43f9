Imports ServiceInterchanger.Interchangers.Common
Imports ASCommon

Namespace Net.Complex
  ''' <summary>
  ''' Receives an uploaded service license file over HTTP, checks it against the license already
  ''' applied, and places it in the application's startup folder. SendRequest is the client
  ''' counterpart: it uploads a local license file to this action.
  ''' </summary>
  Public Class ApplyNewServiceLicense
    Inherits BaseInterchangerComplex

#Region "Private properties"
    ''' <summary>
    ''' Shared logger that the moLogger override returns, so every instance logs under this class.
    ''' </summary>
    Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Constructors/Destructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property moLogger As NLog.Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "ApplyNewServiceLicense"
      End Get
    End Property

    Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
      Get
        Return InterchangeRequestMethodType.POST
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
      Get
        ' The request body carries the raw license bytes, which SendResponse reads from the
        ' request InputStream.
        Return InterchangeRequestContentType.FILE
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
      Get
        ' No response body is written. The outcome, success included, travels in the status
        ' description.
        Return InterchangeResponseContentType.NONE
      End Get
    End Property
#End Region

#Region "Public methods"
    Public Overrides Function RequestDuration() As Double
      Return 5
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.1
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Steps: base checks, file name validation, writing the body to the temp folder, three license
    ''' checks, deleting old .asal files in the startup folder, and copying the new file there. It
    ''' then ends by throwing an INF_ exception, so the client gets status 500 with a message even
    ''' on success. Finally removes the temp copy and closes the response.
    ''' </summary>
    Public Overrides Sub SendResponse(ByVal poContext As System.Net.HttpListenerContext, ByVal pdMaxRequestDuration As Double)
      ' The stopwatch exists only when method tracing is on. Finally stops it under the same
      ' setting, so the two checks must stay paired.
      Dim loSWWatch As Stopwatch = Nothing
      If ConfigSettings.ActivateMethodTrace Then
        loSWWatch = Stopwatch.StartNew
        Logging.TraceEnterMethods(Me)
      End If
      ' A new id for each call. It is passed to the base checks and handed to
      ' DeleteFromRequestQueue in Finally on every path.
      Dim loRequestID As Guid = Guid.NewGuid
      ' Declared outside Try so that Finally can delete the temp file. If the failure comes before
      ' the path is built, it stays empty, and File.Exists("") is False, so cleanup does nothing.
      Dim lsFQNewLicense As String = ""

      Try
        ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

        'get parameter
        Dim loParams As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Text.Encoding.UTF8)

        Dim lsLicenseFilename As String = loParams("licensefilename")
        ' The name must be a bare file name. GetFileName strips any directory part, so
        ' "..\new.asal" yields "new.asal", which differs and is rejected. "." and ".." pass
        ' through GetFileName unchanged, which is why they are tested explicitly.
        If String.IsNullOrEmpty(lsLicenseFilename) OrElse
           IO.Path.GetFileName(lsLicenseFilename) <> lsLicenseFilename OrElse
           lsLicenseFilename = "." OrElse lsLicenseFilename = ".." Then
          ' The ERR_ prefix makes the Catch block log only the text after it, and SendRequest on
          ' the client strips the prefix before rethrowing.
          Throw New Exception($"ERR_Ungültiger Name der Lizenzdatei '{lsLicenseFilename}'")
        End If

        lsFQNewLicense = IO.Path.Combine(Interchanger.TempFolder, lsLicenseFilename)
        ' The whole body is read into memory. The byte count comes from the request's
        ' Content-Length.
        Dim lbyBinary As Byte() = New IO.BinaryReader(poContext.Request.InputStream).ReadBytes(poContext.Request.ContentLength64)
        ' FileShare.None keeps other openers out while the file is written. Using closes the file
        ' before the license handler reads it from the temp folder.
        Using lsTarget As IO.FileStream = New IO.FileStream(lsFQNewLicense, IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.None)
          lsTarget.Write(lbyBinary, 0, lbyBinary.Length)
          moLogger.Debug("SendResponse.FILE WRITTEN: ApplyNewServiceLicense'{0}'", lsFQNewLicense)
        End Using

        'check current servicelicense against the new licensefile
        Dim loAudSerLicHandler As New auditServiceLicense.Handler(Interchanger.TempFolder, lsLicenseFilename)

        Dim lsError As String = ""
        ' The checks run in order and the first one that fails throws. CheckLicenseCreateDate
        ' fills lsError with the creation date of the newer license already applied, and the
        ' message quotes it.
        If Not loAudSerLicHandler.CheckLicenseCreateDate(lsError) Then
          Throw New Exception($"ERR_Die Lizenzdatei '{loParams("licensefilename")}', erstellt am {loAudSerLicHandler.CreatedAt.ToString("dd.MM.yyyy")} um {loAudSerLicHandler.CreatedAt.ToString("HH: mm : ss")},{vbNewLine}kannn nicht mehr verwendet werden, da bereits eine neuere Lizenz, erstellt am {lsError}, eingespielt  wurde.")
        End If

        ' lsError is reused. Each check overwrites it with the conflicting vendor or customer
        ' shown in its message.
        If Not loAudSerLicHandler.CheckBinding_Vendor(lsError, loAudSerLicHandler.BindingVendorReplace) Then
          Throw New Exception($"ERR_Die Lizenzdatei '{loParams("licensefilename")}' wurde von dem Hersteller '{loAudSerLicHandler.BindingVendor}' erstellt{vbNewLine}und kannn nicht verwendet werden, da bereits eine Lizenz des Herstellers '{lsError}' eingespielt  wurde.")
        End If

        If Not loAudSerLicHandler.CheckBinding_Customer(lsError, loAudSerLicHandler.BindingCustomerReplace) Then
          Throw New Exception($"ERR_Die Lizenzdatei '{loParams("licensefilename")}' wurde für den Kunden '{loAudSerLicHandler.BindingCustomer}' erstellt{vbNewLine}und kannn nicht verwendet werden, da bereits eine Lizenz für den Kunden '{lsError}' eingespielt  wurde.")
        End If
        loAudSerLicHandler = Nothing


        'damit die neue lizenz oder evtl. neue Addons sofort greifen muss der Service gestoppt und neu gestartet werden.
        '->deshalb alte Lizenzdatei im Serviceverzeichnis löschen
        Dim lasServiceLicenseFiles As String() = IO.Directory.GetFiles(Windows.Forms.Application.StartupPath, "*.asal", IO.SearchOption.TopDirectoryOnly)
        ' Every *.asal file at the top level of the startup folder is removed, not just one. After
        ' the copy below, the new license is the only .asal file there.
        If lasServiceLicenseFiles.Length > 0 Then
          For Each lsFQLicenseFile As String In lasServiceLicenseFiles.ToList
            IO.File.Delete(lsFQLicenseFile)
          Next
        End If

        'copy file into serviceDirectory for future Useage
        Dim lsFQTargetLicenseFilename As String = IO.Path.Combine(Windows.Forms.Application.StartupPath, lsLicenseFilename)
        ' Overwrite is True, so a file of the same name that was not caught by the .asal pattern
        ' is replaced.
        IO.File.Copy(lsFQNewLicense, lsFQTargetLicenseFilename, True)

        ' Success is reported through an exception. The INF_ prefix makes the Catch block log at
        ' Info level, and SendRequest keeps the prefix, so a caller can tell this notice apart
        ' from an error.
        Throw New Exception($"INF_Die Lizenzdatei '{loParams("licensefilename")}' wurde im Verzeichnis des dorvitec auditService abgelegt.{vbNewLine}Um diese einzuspielen starten Sie den dorvitec auditService bitte einmal neu.")


      Catch ex As Exception
        ' A fourth character "_" marks a coded message. For example, "ERR_X" logs "X" as an error
        ' and "INF_X" logs "X" as info. Any other exception, such as an IOException, is logged
        ' together with its stack. In every case the status description gets the full message,
        ' prefix included.
        If Mid(ex.Message, 4, 1) = "_" Then
          Dim lsMessage As String = Mid(ex.Message, 5)
          If Left(ex.Message, 3).ToUpper = "INF" Then
            moLogger.Info("SendResponse: {0}", lsMessage)
          Else
            moLogger.Error("SendResponse: {0}", lsMessage)
          End If
        Else
          moLogger.Error(ex, "SendResponse: {0}", ex.Message)
        End If
        'we are not using the moHTTPListener.stop() command,
        'so the client doesn't broke the connection.
        'therefor we have to set the delivery info to the client
        With poContext.Response
          ' Errors and the INF success notice both use 500. The text travels in the status
          ' description, which SendRequest HTML-decodes.
          .StatusCode = 500
          .StatusDescription = EncodeHTML(ex.Message)
        End With

      Finally
        ' The outer Try keeps a failure in cleanup, dequeueing or tracing from escaping, so the
        ' response close below still runs.
        Try
          ' The inner Try means a failed delete of the temp file is only logged and does not skip
          ' DeleteFromRequestQueue.
          Try
            'cleanup
            If IO.File.Exists(lsFQNewLicense) Then
              IO.File.Delete(lsFQNewLicense)
              moLogger.Debug("SendResponse.DELETED: NewLicenseFile '{0}'", lsFQNewLicense)
            End If
          Catch IgnoredCompletely As Exception
            moLogger.Error("SendResponse.IGNOREDCOMPLETELY [0]: Type: '{0}' Msg.: '{1}'", IgnoredCompletely.GetType.Name, IgnoredCompletely.Message)
          End Try

          DeleteFromRequestQueue(loRequestID)

          If ConfigSettings.ActivateMethodTrace Then
            With loSWWatch
              .Stop()
              Logging.TraceLeaveMethods(Me, $"[{.Elapsed.ToString("mm\:ss\:ff")}]")
            End With
            loSWWatch = Nothing
          End If

        Catch ex As Exception
          moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
        End Try
        ' Runs on every path: the output stream is disposed, keep-alive is turned off and the
        ' response is closed.
        With poContext.Response
          .OutputStream.Dispose()
          .KeepAlive = False
          .Close()
        End With

      End Try
    End Sub

    ''' <summary>
    ''' Only the file name part goes into the licensefilename parameter, for example
    ''' "C:\lic\new.asal" becomes "new.asal". The file's full content is the POST body.
    ''' </summary>
    Public Overloads Sub SendRequest(ByVal psFQLicenseFilename As String)
      Logging.TraceEnterMethods(Me)

      Try
        '//calling of the downloadhandler
        Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
        Dim loURI As New Uri(Me.GetURI.ToString &
                                        "&licensefilename=" & System.Web.HttpUtility.UrlEncode(IO.Path.GetFileName(psFQLicenseFilename), System.Text.Encoding.UTF8))

        loWebClient.UploadData(loURI, "POST", IO.File.ReadAllBytes(psFQLicenseFilename))

      Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim loResponse As System.Net.HttpWebResponse = ex.Response
        Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(CType(loResponse, System.Net.HttpWebResponse).StatusDescription).Replace("<br>", vbNewLine)
        ' Mapping: "ERR_Bad name" becomes "Bad name", "INF_Placed…" is kept whole, and unprefixed
        ' text gets the status appended, as in "Denied (status=InternalServerError)". The
        ' WebException becomes the inner exception.
        Throw New Exception(IIf(Mid(lsMessage, 4, 1) = "_",
                          IIf(Left(lsMessage, 3).ToUpper <> "INF", Mid(lsMessage, 5), lsMessage),
                          lsMessage & $" (status={loResponse.StatusCode.ToString})").ToString, ex)

      Finally
        Logging.TraceLeaveMethods(Me)
      End Try
    End Sub
#End Region

  End Class
End Namespace
