Imports System.IO
Imports System.Text
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers.Common
Imports NLog
Imports ASCommon

Namespace Net.Complex
  ''' <summary>
  ''' GET download of a template container file. The server locks the template record and its file
  ''' under the client's lock owner.
  ''' </summary>
  Public Class DownloadTemplateContainer
    Inherits BaseInterchangerComplex
    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DownloadTemplateContainer"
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


    ''' <summary>
    ''' The record lock is added before the file lock, both under the same owner. The file name is
    ''' derived from the template GUID inside the templates folder.
    ''' </summary>
    Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poTemplateGuid As Guid) As ICLockChain

      Dim loLockChain As New ICLockChain(poLockOwner)
      With loLockChain.Locks
        .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      End With
      Return loLockChain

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

    Public Sub SendRequest(poLockOwner As Guid, poTemplateID As Guid, psSavePath As String)

      Logging.TraceEnterMethods(Me)
      Try
        Dim loWebclient As ExtendedWebClient = GetNewWebClient()
        ' Both values are URL-encoded and appended with "&", so GetURI must already contain a
        ' query string.
        Dim loURL As New Uri(GetURI().ToString & "&id=" & System.Web.HttpUtility.UrlEncode(poTemplateID.ToString, Encoding.UTF8) & "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))
        ' WebClient.DownloadFile overwrites any existing file at the save path.
        Call loWebclient.DownloadFile(loURL, psSavePath)

      Catch e As System.Net.WebException When e.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = e.Response
        Dim lsExeption As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' A prefixed message loses its prefix unless it is "INF"; unprefixed text gets the status
        ' code appended.
        Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={response.StatusCode.ToString})").ToString, e)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub


  End Class

End Namespace
