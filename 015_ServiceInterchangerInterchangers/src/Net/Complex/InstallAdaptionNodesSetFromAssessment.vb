' Builds an adaption-node dataset from an assessment's working copy. The base class handles
' parsing, locking and the response; this class supplies the action key, the ".aeindivs"
' extension, the AdaptionNodes type and the InstallDataset step. That step fills an
' AdaptionNodeSeries from the container, serializes it to XML, writes the file and inserts a
' matching dataset record.
Imports System.IO
Imports System.Web
Imports AuditData
Imports AuditData.Merge.Series
Imports AuditHandler
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAO.Records

Namespace Net.Complex
Public Class InstallAdaptionNodesSetFromAssessment
	Inherits BaseInstallDatasetFromAssessment

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallAdaptionNodesSetFromAssessment"
		End Get
	End Property

	''' <summary>
	''' Fill reads the template record and four tree and datastore handlers from the built
	''' container. An empty serialization throws an ERR_ exception, with no file written and no
	''' record inserted.
	''' </summary>
	Public Overrides Sub InstallDataset(
		ByVal poC As Container,
		ByVal psName As String,
		ByVal psDescription As String,
		ByVal psClassNodeKey As String,
		ByVal pbIgnoreInvertValueFlag As Boolean,
		ByVal psFQDatasetFile As String,
		ByVal psAssessmentname As String,
		ByVal poNewActionsetId As Guid,
		ByVal pbIsReplacement As Boolean,
		ByVal pdtCreateDate As Date,
		ByVal psCreateUser As String,
		ByVal psWinUser As String,
		ByVal psSource As String,
		ByVal psParentGuid As String,
		ByVal pbRepetitionanswersOnly As Boolean
	)

		Dim oAdaptionNodesData As New AdaptionNodeSeries With {
		.Name = psName,
		.Description = psDescription,
		.ExportWinUser = psWinUser,
		.ExportDateTime = Date.Now()
		}

		oAdaptionNodesData.Fill(poC.TemplateRecord, poC.DatastoreHandler, poC.ClasstreeHandler, poC.DocumentTreeHandler, poC.DialogTreeHandler)

		Dim sData As String = Me.ObjectToString(oAdaptionNodesData, DeSerializationType.XML)

		If Not String.IsNullOrWhiteSpace(sData) Then
			' Append is False, so any existing file at this path is overwritten; the path is named
			' after a fresh GUID.
			Using sw As New IO.StreamWriter(psFQDatasetFile, False)
				sw.Write(sData)
				moLogger.Debug("SendResponse.FILE WRITTEN: AdaptionNodeSet '{0} 'File '{1}'", psName, psFQDatasetFile)
			End Using

			' Initializers run in order, so .ModifyDate and .ModifiedBy are already set when
			' CreateDate and CreatedBy read them. A replacement keeps the passed create date and
			' user; otherwise both equal the modify values. ElementCount is 0 when Actions is
			' Nothing, and Guid.Parse throws on a malformed parent id.
			Dim oNewDSR As New DatasetsRecord With {
				.ID = poNewActionsetId,
				.Name = psName,
				.Targetflag = "",
				.ElementCount = If(oAdaptionNodesData.Actions Is Nothing, 0, oAdaptionNodesData.Actions.Count),
				.Description = psDescription,
				.ModifyDate = Date.Now(),
				.CreateDate = CDate(IIf(pbIsReplacement, pdtCreateDate, .ModifyDate)),
				.ModifiedBy = psWinUser,
				.CreatedBy = IIf(pbIsReplacement, psCreateUser, .ModifiedBy).ToString(),
				.Datasource = psSource,
				.Type = FileType,
				.Parent = Guid.Parse(psParentGuid)
			}

			' Inserted only after the file has been written, so a failed write leaves no record.
			InsertDatasetRecord(oNewDSR)
		Else
			Throw New System.Exception($"ERR_Das Überabeitungs-Datenset konnte nicht aus der Prüfung '{psAssessmentname}') exportiert werden")
		End If

	End Sub

	Public Overrides ReadOnly Property FileExtension As String
		Get
			Return ".aeindivs"
		End Get
	End Property

	Public Overrides ReadOnly Property FileType As Integer
		Get
			Return DatasetContentType.AdaptionNodes
		End Get
	End Property

End Class
End Namespace
