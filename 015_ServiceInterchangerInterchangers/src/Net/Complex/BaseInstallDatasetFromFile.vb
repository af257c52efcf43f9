' Moves a dataset file from a client into the server's datasets folder and records it. SendRequest
' reads a local file and posts its bytes, with the dataset metadata in the query string.
' SendResponse parses that query, checks the locks from GetLockChain, writes the bytes and inserts
' or updates the dataset record. Subclasses supply only FileExtension and FileType. A failure
' comes back as a 500 whose status description carries the exception message, and SendRequest
' turns that back into an exception.
Imports ASCommon
Imports NLog
Imports System.Web

Namespace Net.Complex
	Public MustInherit Class BaseInstallDatasetFromFile
		Inherits BaseInterchangerComplex


#Region "Members"
		''' <summary>
		''' Shared by all instances and handed out through the moLogger override, so every subclass
		''' logs under this class's name.
		''' </summary>
		Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()

#End Region


#Region "Methods"

		''' <summary>
		''' Appended to the dataset ID to name both the stored file and the file locked for a
		''' replacement.
		''' </summary>
		Public MustOverride ReadOnly Property FileExtension As String
		Public MustOverride ReadOnly Property FileType As Integer

#End Region


#Region "Class-Interface (Overrides/Overloads)"

#Region "Properties"

		Protected Overrides ReadOnly Property moLogger As NLog.Logger
			Get
				Return _moLogger
			End Get
		End Property

		Public Overrides ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
			Get
				Return Common.InterchangeRequestMethodType.POST
			End Get
		End Property

		Public Overrides ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
			Get
				Return Common.InterchangeRequestContentType.FILE
			End Get
		End Property

		Public Overrides ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
			Get
				Return Common.InterchangeResponseContentType.NONE
			End Get
		End Property

#End Region

#Region "Methods"

		''' <summary>
		''' For a replacement, locks both the existing dataset record and its file under the given
		''' owner; for a new install the chain holds no locks.
		''' </summary>
		Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String,
																					 pdDuration As Double,
																					 pbIsReplacement As Boolean, poDatasetID As Guid) As ICLockChain
			Dim loLockChain = New ICLockChain(poLockOwner)
			If pbIsReplacement Then
				With loLockChain.Locks
					.Add(New ICDatasetRecordLock(loLockChain.OwnerID, poDatasetID, PerformanceFactor, pdDuration, psWinUser))
					.Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.DatasetsFolder,
															GetDatasetFilename(poDatasetID, FileExtension),
															PerformanceFactor,
															pdDuration, psWinUser))
				End With
			End If
			Return loLockChain
		End Function

		Public Overrides Function RequestDuration() As Double
			Return 2
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.2
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return True
		End Function

		''' <summary>
		''' Used in place of FileType when repetitionanswersonly is true, for every subclass.
		''' </summary>
		Private RepetetiveFileType As Integer = DatasetContentType.RepetitionAnswersOnly
#End Region

		''' <summary>
		''' Stores the posted file as &lt;id&gt;FileExtension in the datasets folder and writes its
		''' record. A replacement keeps the ID, creation date and creator of the replaced dataset and
		''' needs its locks; a new install gets a new ID.
		''' </summary>
		Public Overrides Sub SendResponse(poContext As System.Net.HttpListenerContext, pdMaxRequestDuration As Double)
			Dim loTimer As Stopwatch = Nothing
			If ConfigSettings.ActivateMethodTrace Then
				loTimer = Stopwatch.StartNew
				Logging.TraceEnterMethods(Me, "")
			End If
			' Identifies this request for the base checks, and is removed from the request queue
			' in Finally whether or not the install succeeds.
			Dim loRequestID As Guid = Guid.NewGuid

			Try
				ThrowExceptionOnInvalidBaseChecks(poContext, loRequestID, pdMaxRequestDuration)

				Dim loQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
				Dim lsWinUser As String = loQuery("winuser")
				' CBool accepts the True/False text that SendRequest writes with Boolean.ToString;
				' an unparseable value throws, and the request ends with 500.
				Dim lbIsReplacement As Boolean = CBool(loQuery("isreplacement"))
				' Parsed even for a new install, so the query must carry a valid GUID here;
				' SendRequest always sends one.
				Dim loReplacedID As Guid = Guid.Parse(loQuery("replacedid"))

				ThrowExceptionOnMissingLocks(GetLockChain(Guid.Parse(loQuery("lockowner")), lsWinUser, 0, lbIsReplacement, loReplacedID))

				Dim loDatasetID As Guid = Guid.NewGuid
				If lbIsReplacement Then
					' A replacement must find its record first; the ERR_ prefix makes the handler
					' below log only the text after it.
					If SelectDatasetRecord(loReplacedID.ToString) Is Nothing Then
						Throw New Exception(String.Format("ERR_Zu ersetzender Datensetdatensatz '{0}' nicht gefunden", loReplacedID))
					End If
					loDatasetID = loReplacedID
				End If

				Dim lsFQDatasetFile As String = IO.Path.Combine(Interchanger.DatasetsFolder, GetDatasetFilename(loDatasetID, FileExtension))
				' Reads exactly the declared content length; CInt throws OverflowException for a
				' body longer than Int32.MaxValue bytes.
				Dim lyBody() As Byte = New IO.BinaryReader(poContext.Request.InputStream).ReadBytes(CInt(poContext.Request.ContentLength64))
				' Overwrites any existing file, so a replacement keeps its file name and swaps the
				' content.
				IO.File.WriteAllBytes(lsFQDatasetFile, lyBody)
				moLogger.Debug("SendResponse.FILE WRITTEN: Dataset '{0}' File '{1}'", loQuery("name"), lsFQDatasetFile)

				' As in the install from an assessment: CreateDate and CreatedBy read ModifyDate and
				' ModifiedBy, so keep that order.
				Dim loDSR As New DatasetsRecord With {
					.ID = loDatasetID,
					.Name = loQuery("name"),
					.Description = loQuery("description"),
					.Targetflag = loQuery("targetflag"),
					.ElementCount = CInt(loQuery("valuecount")),
					.ModifyDate = Date.Now,
					.CreateDate = If(lbIsReplacement, Date.ParseExact(loQuery("createdate"), "dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), .ModifyDate),
					.ModifiedBy = lsWinUser,
					.CreatedBy = If(lbIsReplacement, loQuery("createuser"), .ModifiedBy),
					.Datasource = loQuery("source"),
					.Parent = Guid.Parse(loQuery("parentid")),
					.Type = If(CBool(loQuery("repetitionanswersonly")), RepetetiveFileType, FileType)
				}
				If lbIsReplacement Then
					UpdateDatasetRecord(loDSR)
				Else
					InsertDatasetRecord(loDSR)
				End If
				moLogger.Info("SendResponse: DATASET '{0}' INSTALLED ({1})", loDSR.Name, lsFQDatasetFile)

				poContext.Response.StatusCode = 200

			Catch ex As Exception
				' Mid is 1-based: for "ERR_Zu ersetzender ..." the fourth character is "_", and
				' the text from the fifth character on is logged, at Info level only for an INF
				' prefix; a message without the prefix is logged together with the exception.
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

				With poContext.Response
					.StatusCode = 500
					' The whole message, prefix included, is HTML-encoded into the status
					' description, which SendRequest decodes and unwraps.
					.StatusDescription = EncodeHTML(ex.Message)
				End With

			Finally
				' Kept in its own Try so that a failure in queue removal or tracing is only logged
				' and the response below is still closed.
				Try
					DeleteFromRequestQueue(loRequestID)
					If ConfigSettings.ActivateMethodTrace Then
						loTimer.Stop()
						Logging.TraceLeaveMethods(Me, String.Format("[{0}]", loTimer.Elapsed.ToString("mm\:ss\:ff")))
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
		''' Reads the whole file into memory and posts it, with each argument as a UTF-8 URL-encoded
		''' query parameter named as SendResponse reads it; createdate uses the same invariant
		''' dd.MM.yyyy HH:mm:ss pattern that SendResponse parses exactly.
		''' </summary>
		Public Sub SendRequest(poLockOwner As Guid, psFilenameToInstall As String,
													 psActionsetName As String, psDescription As String, psTargetFlag As String,
													 psSource As String, piValueCount As Integer, pbIsReplacement As Boolean, poDatasetToReplaceID As Guid,
													 pdtCreateDate As DateTime, psCreateUser As String, poParentId As Guid, pbRepetitionAnswersOnly As Boolean)
			Logging.TraceEnterMethods(Me, "")
			Try
				Dim loWebClient = GetNewWebClient()
				Dim lbyDataSet() As Byte = IO.File.ReadAllBytes(psFilenameToInstall)
				Dim sEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
				Dim loURI As Uri = New Uri(GetURI().ToString +
										"&lockowner=" + HttpUtility.UrlEncode(poLockOwner.ToString, sEncoding) +
										"&filename=" + HttpUtility.UrlEncode(psFilenameToInstall, sEncoding) +
										"&name=" + HttpUtility.UrlEncode(psActionsetName, sEncoding) +
										"&description=" + HttpUtility.UrlEncode(psDescription, sEncoding) +
										"&source=" + HttpUtility.UrlEncode(psSource, sEncoding) +
										"&valuecount=" + HttpUtility.UrlEncode(piValueCount.ToString, sEncoding) +
										"&isreplacement=" + HttpUtility.UrlEncode(pbIsReplacement.ToString, sEncoding) +
										"&replacedid=" + HttpUtility.UrlEncode(poDatasetToReplaceID.ToString, sEncoding) +
										"&createdate=" + HttpUtility.UrlEncode(pdtCreateDate.ToString("dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), sEncoding) +
										"&createuser=" + HttpUtility.UrlEncode(psCreateUser, sEncoding) +
										"&targetflag=" + HttpUtility.UrlEncode(psTargetFlag, sEncoding) +
										"&parentid=" + HttpUtility.UrlEncode(poParentId.ToString, sEncoding) +
										"&repetitionanswersonly=" + HttpUtility.UrlEncode(pbRepetitionAnswersOnly.ToString, sEncoding))

				loWebClient.UploadData(loURI, "POST", lbyDataSet)
			Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
				' Only HTTP error responses are caught here; other failures, such as a missing
				' local file, propagate unchanged.
				Using loHttpResponse = CType(ex.Response, System.Net.HttpWebResponse)
					Dim lsReturnData As String = System.Net.WebUtility.HtmlDecode(loHttpResponse.StatusDescription).Replace("<br>", vbCrLf)
					' Rebuilds the server's message: "ERR_text" becomes "text", an INF_ message
					' stays whole, and one without a prefix gets the status appended, e.g. "text
					' (status=InternalServerError)"; the WebException is kept as the inner
					' exception.
					Throw New Exception(IIf(Mid(lsReturnData, 4, 1) = "_",
										IIf(Left(lsReturnData, 3).ToUpper <> "INF", Mid(lsReturnData, 5), lsReturnData),
										lsReturnData + String.Format(" (status={0})", loHttpResponse.StatusCode.ToString)).ToString, ex)
				End Using
			Finally
				Logging.TraceLeaveMethods(Me, "")
			End Try
		End Sub
#End Region

	End Class
End Namespace
