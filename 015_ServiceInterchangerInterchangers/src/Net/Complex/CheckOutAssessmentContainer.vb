Imports System.Net
Imports ServiceInterchanger.Interchangers.Common
Imports AuditHandler
Imports auditDAO.DAOs
Imports auditDAO.Records
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports AEZip
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports dorvitecSharpZip
Imports ASCommon
Imports auditServiceLicense.Hashing
Imports auditServiceLicense.Licensing

Namespace Net.Complex
    Public Class CheckOutAssessmentContainer
        Inherits BaseInterchangerComplex

        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "CheckOutAssessmentContainer"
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

        Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.FILE
            End Get
        End Property

        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid _
                                   , ByVal psWinUser As String _
                                   , ByVal pdDuration As Double _
                                   , ByVal poAssessmentGuid As Guid) As ICLockChain
            GetLockChain = New ICLockChain(poLockOwner)
            With GetLockChain.Locks
                .Add(New ICAssessmentRecordLock(GetLockChain.OwnerID, poAssessmentGuid, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(GetLockChain.OwnerID, TargetFolders.AssessmentsFolder, GetAssessmentFilename(poAssessmentGuid), PerformanceFactor, pdDuration, psWinUser))
            End With
        End Function

        Public Overrides Function RequestDuration() As Double
            Return 60
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.15
        End Function


        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

        Public Sub SendRequest(ByVal poLockOwner As Guid _
                             , ByVal poAssessmentGuid As Guid _
                             , ByVal psSavePath As String)
            Logging.TraceEnterMethods(Me)
            Try
                Dim oWC As ExtendedWebClient = GetNewWebClient()
                Dim oURL As Uri = New Uri(GetURI().ToString _
                                        & "&id=" & HttpUtility.UrlEncode(poAssessmentGuid.ToString, System.Text.Encoding.UTF8) _
                                        & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8) _
                                    )
                oWC.DownloadFile(oURL, psSavePath)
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
