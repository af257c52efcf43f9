Imports AuditData
Imports ServiceInterchanger
Imports System.Net
Imports System.Text
Imports System.Web
Imports ASCommon
Imports ServiceInterchanger.Interchangers.Common


Namespace Net.Complex

    ''' <summary>
    ''' Client side of assessment creation: builds the new record locally, posts it as XML and reads
    ''' the response back as an AssessmentsRecord.
    ''' </summary>
    Public Class CreateAssessment
        Inherits BaseInterchangerComplex


#Region " Declarations "
        Private Shared ReadOnly _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property
#End Region 'Declarations

#Region " AbstractInterchanger "
        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "CreateAssessment"
            End Get
        End Property

        Public Overrides ReadOnly Property RequestMethodType() As InterchangeRequestMethodType
            Get
                Return InterchangeRequestMethodType.POST
            End Get
        End Property

        Public Overrides ReadOnly Property RequestContentType() As InterchangeRequestContentType
            Get
                Return InterchangeRequestContentType.NET
            End Get
        End Property

        Public Overrides ReadOnly Property ResponseContentType() As InterchangeResponseContentType
            Get
                Return InterchangeResponseContentType.NET
            End Get
        End Property


        ''' <summary>
        ''' The locks are on the template the assessment is based on, its record and file. The
        ''' assessment is not locked because it does not exist yet.
        ''' </summary>
        Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poTemplateID As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)

            With loLockChain.Locks
                .Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateID, PerformanceFactor, pdDuration, psWinUser))
                .Add(New ICFileLock(loLockChain.OwnerID, TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateID), PerformanceFactor, pdDuration, psWinUser))
            End With

            Return loLockChain
        End Function

        Public Overrides Function RequestDuration() As Double
            Return 8
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.2
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return True
        End Function

#End Region 'AbstractInterchanger

#Region "Client"


        ''' <summary>
        ''' Sends a request.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Function SendRequest(ByVal poLockOwner As Guid,
                               ByVal poStartDate As Date,
                               ByVal poEndDate As Date,
                               ByVal psName As String,
                               ByVal psDescription As String,
                               ByVal psIdTemplate As String,
                               ByVal psIdSubject As String) As AuditDAO.Records.AssessmentsRecord
            Logging.TraceEnterMethods(Me, "")

            Dim loToReturn As AuditDAO.Records.AssessmentsRecord = Nothing
            Try
                ' The ID is generated here on the client, so the record's identity is fixed before
                ' the request is sent.
                Dim loAssessment As New AuditDAO.Records.AssessmentsRecord
                loAssessment.ID = Guid.NewGuid
                loAssessment.StartDate = poStartDate
                loAssessment.EndDate = poEndDate
                loAssessment.Name = psName
                loAssessment.Description = psDescription
                ' Guid.Parse throws on an empty or malformed template or subject ID before
                ' anything is sent. Only WebException protocol errors are caught below, so this
                ' reaches the caller unchanged.
                loAssessment.IdTemplate = Guid.Parse(psIdTemplate)
                loAssessment.IdSubject = Guid.Parse(psIdSubject)
                loAssessment.State = AuditDAO.Records.AssessmentsRecord.AssessmentState.Open
                loAssessment.CreatedBy = Interchanger.WinUser
                loAssessment.ModifiedBy = Interchanger.WinUser

                Dim loExtendedWebClient As Common.ExtendedWebClient = GetNewWebClient()
                Dim lbyTemp As Byte() = Encoding.UTF8.GetBytes(ObjectToString(loAssessment, DeSerializationType.XML))
                ' Only the lock owner travels in the query; the record itself is the POST body.
                Dim loUri = New Uri(GetURI.ToString & "&lockowner=" & HttpUtility.UrlEncode(poLockOwner.ToString, Encoding.UTF8))
                Dim lByResponse = loExtendedWebClient.UploadData(loUri, "POST", lbyTemp)

                loToReturn = StringToObject(Encoding.UTF8.GetString(lByResponse), GetType(AuditDAO.Records.AssessmentsRecord), DeSerializationType.XML)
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
            Return loToReturn
        End Function

#End Region

    End Class
End Namespace
