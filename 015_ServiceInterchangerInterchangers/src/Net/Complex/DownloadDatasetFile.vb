Imports ServiceInterchanger.Interchangers.Common
Imports AuditHandler
Imports ASCommon

Namespace Net.Complex
  Public Class DownloadDatasetFile
    Inherits BaseInterchangerComplex

#Region "Private properties"
    Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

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
        Return "DownloadDatasetFile"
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
#End Region


#Region "Public methods"
    Public Overloads Function GetLockChain(ByVal poLockOwner As Guid,
                                           ByVal psWinUser As String,
                                           ByVal pdDuration As Double,
                                           ByVal poDatasetID As Guid,
                                           ByVal psDatasetFileextension As String) As ICLockChain
      Dim loResult As New ICLockChain(poLockOwner)
      With loResult.Locks
        .Add(New ICDatasetRecordLock(loResult.OwnerID, poDatasetID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        .Add(New ICFileLock(loResult.OwnerID,
                            Interchanger.TargetFolders.DatasetsFolder,
                            GetDatasetFilename(poDatasetID, psDatasetFileextension),
                            Interchanger.PerformanceFactor,
                            pdDuration,
                            psWinUser))
      End With
      Return loResult
    End Function

    Public Overrides Function RequestDuration() As Double
      Return 2
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.15
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    Public Overloads Sub SendRequest(ByVal poLockOwner As Guid,
                                     ByVal poDatasetID As Guid,
                                     ByVal psSavePath As String)

      Logging.TraceEnterMethods(Me)
      Try
        '//calling of the downloadhandler
        Dim loWebClient As ExtendedWebClient = Me.GetNewWebClient
        Dim loURI As New Uri(Me.GetURI.ToString &
                             "&id=" & System.Web.HttpUtility.UrlEncode(poDatasetID.ToString, System.Text.Encoding.UTF8) &
                             "&datasetfileextension=" & System.Web.HttpUtility.UrlEncode(IO.Path.GetExtension(psSavePath), System.Text.Encoding.UTF8) &
                             "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, System.Text.Encoding.UTF8))

        loWebClient.DownloadFile(loURI, psSavePath)

      Catch ex As System.Net.WebException When ex.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim loResponse As System.Net.HttpWebResponse = ex.Response
        Dim lsMessage As String = System.Net.WebUtility.HtmlDecode(CType(loResponse, System.Net.HttpWebResponse).StatusDescription).Replace("<br>", vbNewLine)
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
