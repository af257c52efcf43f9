Imports System.Net
Imports System.Web
Imports AuditHandler
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    Public Class DeleteAssessment
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DeleteAssessment"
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

        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid _
                                   , ByVal psWinUser As String _
                                   , ByVal pdDuration As Double _
                                   , ByVal poAssessmentGuid As Guid) As ICLockChain
            GetLockChain = New ICLockChain(poLockOwner)
            With GetLockChain.Locks
                .Add(New ICAssessmentRecordLock(GetLockChain.OwnerID, poAssessmentGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLockIfExists(GetLockChain.OwnerID, TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
        End Function

        Public Overrides Function RequestDuration() As Double
            Return 2
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.1
        End Function


        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        Public Sub SendRequest(ByVal poLockOwner As Guid, ByVal poAssessmentID As Guid)
            Logging.TraceEnterMethods(Me)
            Dim sAssessmentID As String = poAssessmentID.ToString
            Try
                Dim oWC As ExtendedWebClient = GetNewWebClient()
                Dim oURL As Uri = New Uri(GetURI().ToString _
                                        & "&assessmentid=" & HttpUtility.UrlEncode(sAssessmentID, System.Text.Encoding.UTF8) _
                                        & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8) _
                                    )
                oWC.DownloadString(oURL.ToString)
            Catch ex As WebException When TypeOf ex Is WebException AndAlso ex.Status = WebExceptionStatus.ProtocolError
                Dim oWebResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim sUserText As String = WebUtility.HtmlDecode(oWebResponse.StatusDescription).Replace("<br>", vbCrLf)
                Throw New Exception(IIf(Mid(sUserText, 4, 1) = "_", IIf(Left(sUserText, 3).ToUpper <> "INF", Mid(sUserText, 5), sUserText), sUserText & String.Format(" (status={0})", oWebResponse.StatusCode.ToString)).ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me)
            End Try
        End Sub

    End Class
End Namespace
