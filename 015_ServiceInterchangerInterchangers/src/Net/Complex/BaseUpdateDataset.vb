Imports System.Text
Imports AuditData
Imports auditDAO.Records
Imports AuditData.Merge.Series
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common
Imports NLog

Namespace Net.Complex
  ''' <summary>
  ''' Base for POST handlers that upload an edited dataset record. A subclass supplies the file
  ''' extension and the rewrite of the locked file.
  ''' </summary>
  Public MustInherit Class BaseUpdateDataset
    Inherits BaseInterchangerComplex

    Protected MustOverride ReadOnly Property FileExtension As String
    Protected MustOverride Sub UpdateDataset(psFQLockFile As String, poDSR As DatasetsRecord)
    Private Shared _moLogger As Logger = LogManager.GetCurrentClassLogger
    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property RequestContentType As InterchangeRequestContentType
      Get
        Return InterchangeRequestContentType.NET
      End Get
    End Property
    Public Overrides ReadOnly Property RequestMethodType As InterchangeRequestMethodType
      Get
        Return InterchangeRequestMethodType.POST
      End Get
    End Property
    Public Overrides ReadOnly Property ResponseContentType As InterchangeResponseContentType
      Get
        Return InterchangeResponseContentType.NET
      End Get
    End Property

    ''' <summary>
    ''' Both locks share the chain owner: the record lock comes first, then the file lock. The file
    ''' name is derived from the dataset ID plus FileExtension.
    ''' </summary>
    Public Overloads Function GetLockChain(poLockOwner As Guid, psWinUser As String, pdDuration As Double, poDatasetID As Guid) As ICLockChain

      Dim loLockChain As New ICLockChain(poLockOwner)
      With loLockChain.Locks
        .Add(New ICDatasetRecordLock(loLockChain.OwnerID, poDatasetID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
        .Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.DatasetsFolder, GetDatasetFilename(poDatasetID, FileExtension), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      End With
      Return loLockChain

    End Function

    Public Overrides Function RequestDuration() As Double
      Return 2
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.1
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return True
    End Function

    Public Sub SendRequest(poLockOwner As Guid, poASR As DatasetsRecord)

      Logging.TraceEnterMethods(Me)
      Try
        Dim loWebclient As ExtendedWebClient = GetNewWebClient()
        Dim lsRequest As String = ObjectToString(poASR, DeSerializationType.XML)
        Dim loRequest As Byte() = Encoding.UTF8.GetBytes(lsRequest)
        ' The owner is appended with "&", so GetURI must already end in a query string.
        Dim loURL As New Uri(GetURI().ToString & "&lockowner=" & System.Web.HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))

        Call loWebclient.UploadData(loURL, "POST", loRequest)

      Catch e As System.Net.WebException When e.Status = System.Net.WebExceptionStatus.ProtocolError
        Dim response As System.Net.HttpWebResponse = e.Response
        ' The server encodes line breaks as "<br>" in the status description; they are turned back
        ' into newlines here.
        Dim lsExeption As String = System.Net.WebUtility.HtmlDecode(response.StatusDescription).Replace("<br>", vbNewLine)
        ' If the fourth character is "_", the message has a three-letter prefix. A prefix other
        ' than INF is stripped ("ERR_x" becomes "x"), while "INF_x" is kept whole. Unprefixed text
        ' gets the status code appended.
        Throw New Exception(IIf(Mid(lsExeption, 4, 1) = "_", IIf(Left(lsExeption, 3).ToUpper <> "INF", Mid(lsExeption, 5), lsExeption), lsExeption & $" (status={response.StatusCode.ToString})").ToString, e)
      Finally
        Logging.TraceLeaveMethods(Me)
      End Try

    End Sub

  End Class

End Namespace
