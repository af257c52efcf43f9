' Turns an assessment's working copy into a dataset file plus a dataset record, over an HTTP GET
' exchange. SendRequest packs every parameter into a UTF-8 URL-encoded query string and calls the
' interchanger. On the receiving end, SendResponse parses the query, checks the locks built by
' GetLockChain and loads the assessment record and the working-copy container. It then hands
' control to the abstract InstallDataset, whose subclasses supply FileExtension and FileType.
' Failures travel back as the HTTP status description, where a three-letter prefix and underscore
' mark severity; SendRequest turns that into a new exception, and both sides must share the
' createdate pattern.
Imports AuditData
Imports AuditData.Handler
Imports AuditHandler
Imports ServiceInterchanger.Interchangers.Common
Imports System.IO
Imports System.Net
Imports System.Web
Imports NLog
Imports auditDAO.Records

Namespace Net.Complex
Public MustInherit Class BaseInstallDatasetFromAssessment
	Inherits BaseInterchangerComplex

	''' <summary>
	''' Appended to the new dataset GUID to form the file name in the datasets folder, e.g.
	''' "&lt;guid&gt;.aenotes".
	''' </summary>
	Public MustOverride ReadOnly Property FileExtension As String

	''' <summary>
	''' Dataset content type code that subclasses write into the new record's Type.
	''' </summary>
	Public MustOverride ReadOnly Property FileType As Integer

	''' <summary>
	''' Called once per request by SendResponse, after the container is loaded and built; it writes
	''' psFQActionsetFile and inserts the record. Any exception it throws reaches SendResponse's
	''' Catch, so an "ERR_" message ends up in the status description.
	''' </summary>
	Public MustOverride Sub InstallDataset(
		ByVal poC As Container,
		ByVal psName As String,
		ByVal psDescription As String,
		ByVal psClassNodeKey As String,
		ByVal pbIgnoreInvertValueFlag As Boolean,
		ByVal psFQActionsetFile As String,
		ByVal psAssessmentname As String,
		ByVal poNewActionsetId As Guid,
		ByVal pbIsReplacement As Boolean,
		ByVal pdtCreateDate As Date,
		ByVal psCreateUser As String,
		ByVal psWinUser As String,
		ByVal psSource As String,
		ByVal psParentGuid As String,
		ByVal pbRepetitionanswersOnly As Boolean
	)

	Protected Overrides ReadOnly Property moLogger() As NLog.Logger
		Get
			Return _moLogger
		End Get
	End Property
	''' <summary>
	''' Shared by all instances; GetCurrentClassLogger names it after this declaring class, so
	''' subclasses that do not override moLogger log under this name.
	''' </summary>
	Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "BaseInstallDatasetFromAssessment"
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

	Public Overloads Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
		Get
			Return InterchangeResponseContentType.NONE
		End Get
	End Property

	Public Overrides Function RequestDuration() As Double
		Return 6
	End Function
	Public Overrides Function RequestLoad() As Double
		Return 0.2
	End Function
	Public Overrides Function CanThrowBusyInfo() As Boolean
		Return True
	End Function

	Public Overloads Overrides Sub SendResponse(
		ByVal poContext As HttpListenerContext,
		ByVal pdMaxRequestDuration As Double
	)
		' Stays Nothing when method tracing is off; the Finally block tests the same setting
		' before touching it.
		Dim oTraceWatch As Stopwatch = Nothing
		If ASCommon.ConfigSettings.ActivateMethodTrace Then
			oTraceWatch = System.Diagnostics.Stopwatch.StartNew()
			ASCommon.Logging.TraceEnterMethods(Me, "")
		End If

		' The same id goes to the base checks and to DeleteFromRequestQueue in Finally, so this
		' request's queue entry is removed whether the call succeeds or fails.
		Dim sRequestId As Guid = Guid.NewGuid()
		Dim sAssessmentId As String = ""
		Dim sWorkingCopyFileName As String = ""
		Dim sWinUser As String = ""

		Try
			ThrowExceptionOnInvalidBaseChecks(poContext, sRequestId, pdMaxRequestDuration)

			' All parameters arrive in the query string, because the request is a GET with no
			' body.
			Dim oQueryString As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
			sAssessmentId = HttpUtility.UrlDecode(oQueryString("assessmentid"))
			sWinUser = HttpUtility.UrlDecode(oQueryString("winuser"))
			' CombineInsideFolder rejects a working-copy name that resolves outside the temp
			' folder, such as "..\x" or an absolute path, with an ERR_ message.
			sWorkingCopyFileName = CombineInsideFolder(Interchanger.TempFolder, oQueryString("workingcopyfilename"))
			Dim sLockOwner = HttpUtility.UrlDecode(oQueryString("lockowner"))

			' Guid.Parse throws a FormatException on a missing or malformed lockowner or
			' assessmentid. That message has no prefix, so it is logged with its stack and
			' returned unchanged.
			ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(sLockOwner), sWinUser, 0, Guid.Parse(sAssessmentId)))

			' A missing assessment becomes an ERR_ exception, so nothing is loaded or written for
			' it.
			Dim oAsr As AssessmentsRecord = SelectAssessmentRecord(Guid.Parse(sAssessmentId))

			If oAsr Is Nothing Then
				Throw New Exception($"ERR_Prüfungsdatensatz '{sAssessmentId}' nicht gefunden")
			End If

			' This one GUID names the dataset file and becomes the record ID, which ties the two
			' together.
			Dim sNewActionsetId As Guid = Guid.NewGuid()
			moLogger.Info(Path.Combine(Interchanger.DatasetsFolder, sNewActionsetId.ToString & FileExtension))
			Dim sFQDatasetFile = Path.Combine(Interchanger.DatasetsFolder, sNewActionsetId.ToString & FileExtension)

			Dim oC As New Container
			' The container must be loaded from the working copy and its assembly built before
			' InstallDataset reads its handlers and template record.
			oC.LoadContainer(False, sWorkingCopyFileName, True, Nothing)
			oC.BuildAssembly()

			' createdate must use the same pattern that SendRequest writes. Both sides use the
			' invariant culture, so the time separator does not depend on the machine's culture.
			InstallDataset(oC, oQueryString("actionsetname"), oQueryString("actionsetdescription"), oQueryString("classnodekey"), CBool(oQueryString("ignoreinvertvalueflag")), sFQDatasetFile, oAsr.Name, sNewActionsetId, CBool(oQueryString("isreplacement")), Date.ParseExact(oQueryString("createdate"), "dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), oQueryString("createuser"), oQueryString("winuser"), oQueryString("source"), oQueryString("parentid"), CBool(oQueryString("repetitionanswersonly")))

			' Reached only when every step succeeded; the response carries no body, just the
			' status.
			poContext.Response.StatusCode = HttpStatusCode.OK

		Catch ex As Exception
			'INF_ is not an error
			If Mid(ex.Message, 4, 1) = "_" Then
				' Mid is 1-based. For "ERR_Lock missing", character 4 is "_", sMsg is "Lock
				' missing" and Left gives "ERR", so it is logged as an error; an "INF_" message is
				' logged as info only.
				Dim sMsg As String = Mid(ex.Message, 5)
				Select Case Left(ex.Message, 3).ToUpper
					Case "INF"
						moLogger.Info("SendResponse: {0}", sMsg)
					Case Else
						moLogger.Error("SendResponse: {0}", sMsg)
				End Select

			Else
				' A message without a prefix is treated as unexpected and logged with the full
				' exception.
				moLogger.Error(ex, "SendResponse: {0}", ex.Message)
			End If

			With poContext.Response
				' Every failure, INF_ included, becomes status 500. The whole message, prefix
				' intact, is HTML-encoded into the status description, which SendRequest decodes.
				.StatusCode = HttpStatusCode.InternalServerError
				.StatusDescription = EncodeHTML(ex.Message)
			End With

		Finally
			Try
				' The inner Try keeps a failing queue cleanup or trace from stopping the response
				' from being closed below.
				DeleteFromRequestQueue(sRequestId)

				If ASCommon.ConfigSettings.ActivateMethodTrace Then
					With oTraceWatch
						.Stop()
						ASCommon.Logging.TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
					End With
					oTraceWatch = Nothing
				End If

			Catch ex As Exception
				moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
			End Try

			With poContext.Response
				' Runs after both success and failure, so the caller always gets a closed,
				' non-keep-alive response.
				.OutputStream.Dispose()
				' Close the response message
				.KeepAlive = False
				.Close()
			End With

		End Try
	End Sub

	''' <summary>
	''' Resolves psFileName under the base folder and throws unless the result stays inside it; an
	''' empty base means the current directory. With base "C:\tmp", "a.txt" gives "C:\tmp\a.txt",
	''' while "..\a.txt" gives "C:\a.txt" and throws. The separator appended to the prefix stops
	''' "C:\tmp2\a.txt" from passing, and the comparison ignores case.
	''' </summary>
	Private Shared Function CombineInsideFolder(ByVal psBaseFolder As String, ByVal psFileName As String) As String
		Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(psBaseFolder), ".", psBaseFolder))
		Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, psFileName))
		Dim sPrefix As String = If(sBase.EndsWith(Path.DirectorySeparatorChar.ToString()), sBase, sBase & Path.DirectorySeparatorChar.ToString())
		If Not sFull.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) Then
			Throw New Exception($"ERR_Die Arbeitskopie '{psFileName}' liegt nicht im temporären Ordner")
		End If
		Return sFull
	End Function

	''' <summary>
	''' Builds a chain owned by poLockOwner with two locks, one on the assessment record and one on
	''' its file in the assessments folder. SendResponse builds it with duration 0 and passes it to
	''' ThrowExceptionOnMissingLocks.
	''' </summary>
	Public Function GetLockChain(ByVal poLockOwner As Guid,
															 ByVal psWinUser As String,
															 ByVal pdDuration As Double,
															 ByVal poAssessmentGuid As Guid) As ICLockChain

		Dim oLc As New ICLockChain(poLockOwner)

		With oLc.Locks
			.Add(New ICAssessmentRecordLock(oLc.OwnerID, poAssessmentGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
			.Add(New ICFileLock(oLc.OwnerID, Interchanger.TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
		End With

		Return oLc
	End Function

	''' <summary>
	''' Each value is URL-encoded as UTF-8. GUIDs and Booleans go through ToString, which
	''' SendResponse reads back with Guid.Parse and CBool, and the date uses the pattern
	''' SendResponse parses with.
	''' </summary>
	Public Sub SendRequest(
		ByVal poLockOwner As Guid,
		ByVal poAssessmentID As Guid,
		ByVal psActionsetName As String,
		ByVal psDescription As String,
		ByVal poClassNodeKey As Guid,
		ByVal psSource As String,
		ByVal pbIsReplacement As Boolean,
		ByVal pdtCreateDate As Date,
		ByVal psCreateUser As String,
		ByVal pbIgnoreInvertValueFlag As Boolean,
		ByVal psWorkingCopyFileName As String,
		ByVal poParentID As Guid,
		ByVal pbRepetitionAnswersOnly As Boolean
	)

		ASCommon.Logging.TraceEnterMethods(Me, "")

		Try
			Dim oWC As ServiceInterchanger.Interchangers.Common.ExtendedWebClient = GetNewWebClient()

			Dim oUri As New Uri(GetURI().ToString &
				"&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8) &
				"&assessmentid=" & HttpUtility.UrlEncode(poAssessmentID.ToString, System.Text.Encoding.UTF8) &
				"&actionsetname=" & HttpUtility.UrlEncode(psActionsetName, System.Text.Encoding.UTF8) &
				"&actionsetdescription=" & HttpUtility.UrlEncode(psDescription, System.Text.Encoding.UTF8) &
				"&classnodekey=" & HttpUtility.UrlEncode(poClassNodeKey.ToString(), System.Text.Encoding.UTF8) &
				"&source=" & HttpUtility.UrlEncode(psSource, System.Text.Encoding.UTF8) &
				"&isreplacement=" & HttpUtility.UrlEncode(pbIsReplacement.ToString(), System.Text.Encoding.UTF8) &
				"&createdate=" & HttpUtility.UrlEncode(pdtCreateDate.ToString("dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), System.Text.Encoding.UTF8) &
				"&createuser=" & HttpUtility.UrlEncode(psCreateUser, System.Text.Encoding.UTF8) &
				"&ignoreinvertvalueflag=" & HttpUtility.UrlEncode(pbIgnoreInvertValueFlag.ToString(), System.Text.Encoding.UTF8) &
				"&workingcopyfilename=" & HttpUtility.UrlEncode(psWorkingCopyFileName, System.Text.Encoding.UTF8) &
				"&parentid=" & HttpUtility.UrlEncode(poParentID.ToString, System.Text.Encoding.UTF8) &
				"&repetitionanswersonly=" & HttpUtility.UrlEncode(pbRepetitionAnswersOnly.ToString, System.Text.Encoding.UTF8)
			)

			' The body is ignored; success is signalled only by the absence of an error status.
			Dim sResponse = oWC.DownloadString(oUri.ToString)

			Return

		Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
			Dim oResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
			' Undoes SendResponse's HTML encoding and turns "<br>" back into line breaks.
			Dim sMsgBack As String = System.Net.WebUtility.HtmlDecode(oResponse.StatusDescription).Replace("<br>", vbCrLf)
			' "ERR_Not found" becomes "Not found", "INF_Busy" stays "INF_Busy", and an unprefixed
			' "boom" becomes "boom (status=InternalServerError)". The original WebException is
			' kept as the inner exception.
			Throw New Exception(
				IIf(Mid(sMsgBack, 4, 1) = "_",
						IIf(Left(sMsgBack, 3).ToUpper <> "INF", Mid(sMsgBack, 5), sMsgBack),
						sMsgBack & String.Format(" (status={0})", oResponse.StatusCode.ToString())
				).ToString,
				ex
			)

		Finally
			' Pairs with the enter trace at the top on both the success and the failure path.
			ASCommon.Logging.TraceLeaveMethods(Me, "")
		End Try
	End Sub

End Class
End Namespace
