Imports ASCommon
Imports NLog
Imports System.Web

Namespace Net.Complex
	''' <summary>
	''' Uploads a local dataset file by POST and sends its details in the query string. Subclasses
	''' supply only the file extension and type.
	''' </summary>
	Public MustInherit Class BaseInstallDatasetFromFile
		Inherits BaseInterchangerComplex


#Region "Members"
		Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger()

#End Region


#Region "Methods"

		''' <summary>
		''' Used to build the name of the dataset file that is locked on replacement.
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
		''' A new install gets an empty chain for the owner. A replacement locks the dataset record
		''' and then its file, both for pdDuration.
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

		Private RepetetiveFileType As Integer = 8
#End Region


		Public Sub SendRequest(poLockOwner As Guid, psFilenameToInstall As String,
													 psActionsetName As String, psDescription As String, psTargetFlag As String,
													 psSource As String, piValueCount As Integer, pbIsReplacement As Boolean, poDatasetToReplaceID As Guid,
													 pdtCreateDate As DateTime, psCreateUser As String, poParentId As Guid, pbRepetitionAnswersOnly As Boolean)
			Logging.TraceEnterMethods(Me, "")
			Try
				Dim loWebClient = GetNewWebClient()
				' The whole file is read into memory, so a missing or unreadable file throws
				' before any request is sent.
				Dim lbyDataSet() As Byte = IO.File.ReadAllBytes(psFilenameToInstall)
				Dim sEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
				' Every value is URL-encoded as UTF-8. The create date uses a fixed day-first
				' pattern, not the culture default.
				Dim loURI As Uri = New Uri(GetURI().ToString +
										"&lockowner=" + HttpUtility.UrlEncode(poLockOwner.ToString, sEncoding) +
										"&filename=" + HttpUtility.UrlEncode(psFilenameToInstall, sEncoding) +
										"&name=" + HttpUtility.UrlEncode(psActionsetName, sEncoding) +
										"&description=" + HttpUtility.UrlEncode(psDescription, sEncoding) +
										"&source=" + HttpUtility.UrlEncode(psSource, sEncoding) +
										"&valuecount=" + HttpUtility.UrlEncode(piValueCount.ToString, sEncoding) +
										"&isreplacement=" + HttpUtility.UrlEncode(pbIsReplacement.ToString, sEncoding) +
										"&replacedid=" + HttpUtility.UrlEncode(poDatasetToReplaceID.ToString, sEncoding) +
										"&createdate=" + HttpUtility.UrlEncode(pdtCreateDate.ToString("dd.MM.yyyy HH:mm:ss"), sEncoding) +
										"&createuser=" + HttpUtility.UrlEncode(psCreateUser, sEncoding) +
										"&targetflag=" + HttpUtility.UrlEncode(psTargetFlag, sEncoding) +
										"&parentid=" + HttpUtility.UrlEncode(poParentId.ToString, sEncoding) +
										"&repetitionanswersonly=" + HttpUtility.UrlEncode(pbRepetitionAnswersOnly.ToString, sEncoding))

				loWebClient.UploadData(loURI, "POST", lbyDataSet)
			Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
				Dim loHttpResponse = CType(ex.Response, System.Net.HttpWebResponse)
				Dim lsReturnData As String = System.Net.WebUtility.HtmlDecode(loHttpResponse.StatusDescription).Replace("<br>", vbCrLf)
				' A "_" as fourth character marks a three-letter prefix: "ERR_Locked" becomes
				' "Locked", but "INF_" messages keep theirs. Without a prefix the status is
				' appended, e.g. "Failed (status=NotFound)".
				Throw New Exception(IIf(Mid(lsReturnData, 4, 1) = "_",
									IIf(Left(lsReturnData, 3).ToUpper <> "INF", Mid(lsReturnData, 5), lsReturnData),
									lsReturnData + String.Format(" (status={0})", loHttpResponse.StatusCode.ToString)).ToString, ex)
			Finally
				Logging.TraceLeaveMethods(Me, "")
			End Try
		End Sub
#End Region

	End Class
End Namespace
