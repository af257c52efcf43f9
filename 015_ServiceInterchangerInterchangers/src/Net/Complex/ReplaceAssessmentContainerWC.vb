Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Namespace Net.Complex

    ''' <summary>
    ''' Client call that uploads a replacement working container file as the POST body.
    ''' </summary>
    Public Class ReplaceAssessmentContainerWC
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "ReplaceAssessmentContainerWC"
            End Get
        End Property
        Public Overrides ReadOnly Property RequestMethodType() As Interchangers.Common.InterchangeRequestMethodType
            Get
                Return Common.InterchangeRequestMethodType.POST
            End Get
        End Property
        Public Overrides ReadOnly Property RequestContentType() As Interchangers.Common.InterchangeRequestContentType
            Get
                Return Common.InterchangeRequestContentType.FILE
            End Get
        End Property
        Public Overrides ReadOnly Property ResponseContentType() As Interchangers.Common.InterchangeResponseContentType
            Get
                Return Common.InterchangeResponseContentType.NONE
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 17.0#
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.25
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Sub SendRequest(ByVal psFQReplacementFile As String, ByVal poAssessmentID As Guid, ByVal psWorkingCopyFileName As String, ByVal pbIsAssessmentReplacement As Boolean)
            ASCommon.Logging.TraceEnterMethods(Me, "")
            Try
                Dim oWC As Common.ExtendedWebClient = GetNewWebClient()
                ' The whole file is read into memory, and a missing file throws before any network
                ' call.
                Dim baUploadBytes() As Byte = File.ReadAllBytes(psFQReplacementFile)
                Dim oTargetUri As Uri = New Uri(GetURI().ToString() &
                                                "&assessmentid=" & Web.HttpUtility.UrlEncode(poAssessmentID.ToString(), Encoding.UTF8) &
                                                "&workingcopyfilename=" & Web.HttpUtility.UrlEncode(psWorkingCopyFileName, Encoding.UTF8) &
                                                "&isassessmentreplacement=" & Web.HttpUtility.UrlEncode(pbIsAssessmentReplacement.ToString(), Encoding.UTF8))
                ' The response body is ignored. Success is simply the absence of an exception.
                oWC.UploadData(oTargetUri, "POST", baUploadBytes)
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                Dim oRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sMsg As String = WebUtility.HtmlDecode(oRes.StatusDescription).Replace("<br>", vbCrLf)
                ' Same error translation as the other clients: ERR_ prefix stripped, INF_ kept,
                ' unprefixed messages get the status appended.
                Throw New Exception(IIf(Mid(sMsg, 4, 1) = "_", IIf(Left(sMsg, 3).ToUpper <> "INF", Mid(sMsg, 5), sMsg), sMsg & String.Format(" (status={0})", oRes.StatusCode.ToString)).ToString, ex)
            Finally
                ASCommon.Logging.TraceLeaveMethods(Me, "")
            End Try
        End Sub

    End Class

End Namespace
