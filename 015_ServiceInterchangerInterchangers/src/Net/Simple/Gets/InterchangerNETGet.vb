' Serves and fetches objects over HTTP GET as XML text encoded in UTF-8. On the server side,
' SendResponse runs the base checks, serializes whatever the subclass's BuildResponseData returns,
' and writes it with status 200. Any exception becomes a 500 whose status description holds the
' message. On the client side, TrySendAndGetAsObject downloads from GetURI, deserializes the body
' into the requested type, and turns such an error status back into an exception. Every
' SendResponse call ends in a Finally that removes its request ID from the queue and closes the
' response.
Imports System.Net
Imports System.Web
Imports ASCommon
Imports ASCommon.Logging

Namespace Net.Simple.Gets
	Public MustInherit Class InterchangerNETGet
		Inherits InterchangerNET

#Region "Building the response"

		Public MustOverride Function BuildResponseData() As Object

#End Region

#Region "Properties"

		Public Overrides ReadOnly Property RequestMethodType() As Common.InterchangeRequestMethodType
			Get
				Return Common.InterchangeRequestMethodType.GET
			End Get
		End Property

		Public Overrides ReadOnly Property RequestContentType() As Common.InterchangeRequestContentType
			Get
				Return Common.InterchangeRequestContentType.NONE
			End Get
		End Property

		Public Overrides ReadOnly Property ResponseContentType() As Common.InterchangeResponseContentType
			Get
				Return Common.InterchangeResponseContentType.NET
			End Get
		End Property

#End Region

		Public Overrides Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
			Dim loTimer As Stopwatch = Nothing
			If ConfigSettings.ActivateMethodTrace Then
				loTimer = Stopwatch.StartNew
				TraceEnterMethods(Me, "")
			End If
			' A new GUID per call ties the base checks to the queue entry deleted in Finally; it
			' is declared outside Try so that Finally can still reach it.
			Dim loRequestExecutionUID As Guid = Guid.NewGuid
			Try

				ThrowExceptionOnInvalidBaseChecks(poContext, loRequestExecutionUID, pdMaxRequestDuration)

				'' Retrieving the Request parameters passed as QueryString
				'' =======================================================
				Dim loRequestQueryString As Specialized.NameValueCollection = HttpUtility.ParseQueryString(poContext.Request.Url.Query, Text.Encoding.UTF8)

				'We request the response to implementation
				Dim oResponseDataBytes() As Byte = Text.Encoding.UTF8.GetBytes(ObjectToString(BuildResponseData(), DeSerializationType.XML))
				Dim loResponse As HttpListenerResponse = poContext.Response

				'' Sending the Response 
				'' =========================================================================

				'Setting the status
				loResponse.StatusCode = HttpStatusCode.OK

				'Setting Headers
				loResponse.ContentType = "application/octet-stream"
				loResponse.ContentLength64 = oResponseDataBytes.Length

				'Sending headers and content
				loResponse.SendChunked = False
				loResponse.OutputStream.Write(oResponseDataBytes, 0, oResponseDataBytes.Length)
				loResponse.OutputStream.Dispose()

			Catch ex As Exception
				' A message shaped 'XXX_text' carries a three-letter level. Only the text after
				' the underscore is logged, at Info when the prefix is INF in any case and at
				' Error otherwise; for example, 'inf_Queue full' logs 'SendResponse: Queue full'
				' at Info. Other messages are logged with the exception.
				If Mid(ex.Message, 4, 1) = "_" Then
					Dim lsMsg As String = Mid(ex.Message, 5)
					If Left(ex.Message, 3).ToUpper = "INF" Then
						moLogger.Info(String.Format("SendResponse: {0}", lsMsg))
					Else
						moLogger.Error(String.Format("SendResponse: {0}", lsMsg))
					End If
				Else
					moLogger.Error(ex, "SendResponse: {0}", ex.Message)
				End If

				With poContext.Response
					' The unmodified message, prefix included, goes out HTML-encoded in the status
					' description, where TrySendAndGetAsObject decodes it.
					.StatusCode = HttpStatusCode.InternalServerError
					.StatusDescription = EncodeHTML(ex.Message)
				End With
			Finally
				' This is guarded separately so that a failing cleanup or trace still lets the
				' response be closed below.
				Try
					'Deleting the RequestID from the QueueTable
					DeleteFromRequestQueue(loRequestExecutionUID)
					If ConfigSettings.ActivateMethodTrace Then
						With loTimer
							.Stop()
							TraceLeaveMethods(Me, String.Format("[{0}]", .Elapsed.ToString("mm\:ss\:ff")))
						End With
						loTimer = Nothing
					End If
				Catch ex As Exception
					moLogger.Error(ex, "SendResponse.FINALLY: {0}", ex.Message)
				End Try

				With poContext.Response
					.OutputStream.Close()
					.KeepAlive = False
					.Close()
				End With
			End Try

		End Sub

		''' <summary>
		''' Returns True and fills roObject only for a non-empty body; an empty body gives False and
		''' Nothing. An HTTP error status raises an exception rather than returning False.
		''' </summary>
		Protected Overloads Function TrySendAndGetAsObject(ByVal poType As Type, ByRef roObject As Object) As Boolean
			TraceEnterMethods(Me, "")

			Dim lbCreated As Boolean = False
			Try
				roObject = Nothing
				Dim loWebClient As Common.ExtendedWebClient = GetNewWebClient()
				Dim nURI As New Uri(GetURI.ToString)

				Dim nBinaryArray() As Byte = loWebClient.DownloadData(nURI)
				If nBinaryArray.Length > 0 Then
					roObject = StringToObject(Text.Encoding.UTF8.GetString(nBinaryArray), poType, DeSerializationType.XML)
					lbCreated = True
				End If

			Catch oEx As WebException When oEx.Status = WebExceptionStatus.ProtocolError

				'Received an HTTP exception
				Dim loExceptionResponse As HttpWebResponse = oEx.Response
				Dim lsMsg As String = WebUtility.HtmlDecode(loExceptionResponse.StatusDescription).Replace("<br>", vbNewLine)
				' Any '<br>' in the decoded description becomes a line break. A prefixed message
				' other than INF loses its prefix, so 'ERR_Locked' becomes 'Locked'. An INF
				' message keeps its prefix. An unprefixed message gains the status, for example '
				' (status=InternalServerError)'. The WebException is kept as the inner exception.
				Throw New Exception(IIf(Mid(lsMsg, 4, 1) = "_",
													  IIf(Left(lsMsg, 3).ToUpper <> "INF",
														Mid(lsMsg, 5), lsMsg),
													  lsMsg + $" (status={loExceptionResponse.StatusCode.ToString})").ToString, oEx)
			Finally
				TraceLeaveMethods(Me, "")
			End Try
			Return lbCreated
		End Function


		''' <summary>
		''' An empty body comes back as Nothing, while errors still propagate.
		''' </summary>
		Protected Overloads Function SendRequest(
									ByVal poType As Type) As Object

			TraceEnterMethods(Me, "")

			Dim nObject As Object = Nothing
			TrySendAndGetAsObject(poType, nObject)

			TraceLeaveMethods(Me, "")

			Return nObject
		End Function

	End Class
End Namespace
