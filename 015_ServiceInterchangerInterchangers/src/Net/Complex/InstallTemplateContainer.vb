Imports ServiceInterchanger
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
    ''' <summary>
    ''' Client side of template installation: uploads a template file as the raw POST body, with its
    ''' metadata in the query.
    ''' </summary>
    Public Class InstallTemplateContainer
        Inherits BaseInterchangerComplex


#Region " Declarations "
        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

#End Region 'Declarations

#Region " AbstractInterchanger "
        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "InstallTemplateContainer"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.FILE
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NONE
            End Get
        End Property


        ''' <summary>
        ''' Only a replacement needs locks, on the existing template record and file. A new install
        ''' returns an empty chain.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal pbIsReplacement As Boolean, ByVal poTemplateGuid As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)
            If pbIsReplacement Then
                With loLockChain.Locks
                    .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, PerformanceFactor, pdDuration, psWinUser))
                    .Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), PerformanceFactor, pdDuration, psWinUser))
                End With
            End If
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

#End Region 'AbstractInterchanger

#Region "Client"


        Public Sub SendRequest(poLockOwner As Guid, psFilenameToInstall As String, pbIsReplacement As Boolean, pdtCreateDate As Date, poTemplateId As Guid)

            Logging.TraceEnterMethods(Me, "")
            Try
                Dim loClient As Common.ExtendedWebClient = GetNewWebClient()
                ' The whole file is read into memory. A missing or unreadable file throws here
                ' before any request is sent.
                Dim lbyFileBuffer As Byte() = File.ReadAllBytes(psFilenameToInstall)
                ' Only the file name is sent, not its local path. The create date goes in the
                ' fixed pattern "dd.MM.yyyy HH:mm:ss", and the replacement flag as "True" or
                ' "False".
                Dim loUri = New Uri(GetURI.ToString & ("&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8) & "&filename=" & HttpUtility.UrlEncode(Path.GetFileName(psFilenameToInstall), Encoding.UTF8) & "&createdate=" & HttpUtility.UrlEncode(pdtCreateDate.ToString("dd.MM.yyyy HH:mm:ss"), Encoding.UTF8) & "&isreplacement=" & HttpUtility.UrlEncode(pbIsReplacement.ToString, Encoding.UTF8) & "&templateid=" & HttpUtility.UrlEncode(poTemplateId.ToString, Encoding.UTF8)))
                loClient.UploadData(loUri, "POST", lbyFileBuffer)

            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                'protocol without connection in error case
                Dim loResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim lsStatusDescription As String = WebUtility.HtmlDecode(loResponse.StatusDescription).Replace("<br>", vbNewLine)
                ' Coded non-INF server messages lose their code, and INF ones keep it. Uncoded
                ' ones get the status appended.
                Throw New Exception(IIf(Mid(lsStatusDescription, 4, 1) = "_", IIf(Left(lsStatusDescription, 3).ToUpper <> "INF", Mid(lsStatusDescription, 5), lsStatusDescription), lsStatusDescription & String.Format(" (status={0})", loResponse.StatusCode.ToString)).ToString, ex)
            Finally
                Logging.TraceLeaveMethods(Me, "")

            End Try


        End Sub

#End Region

    End Class

End Namespace
