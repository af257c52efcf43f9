' Builds a values dataset from one branch of an assessment's class tree. The node named by
' classnodekey limits FillPartial to that subtree. The invert-value and repetition-answers flags
' shape what is collected. The XML goes to a ".aevalues" file, and the record's type depends on
' the repetition flag.
Imports System.IO
Imports System.Web
Imports auditDAO.Records
Imports AuditData
Imports AuditData.Merge.Series
Imports AuditData.TreeNodes.Branches
Imports AuditHandler
Imports AuditData.Handler
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Complex
Public Class InstallValueSetFromAssessment
	Inherits BaseInstallDatasetFromAssessment

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallValueSetFromAssessment"
		End Get
	End Property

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

		' Guid.Parse throws on a malformed key, and CType throws if the found node is not a
		' BaseBranchNode.
		Dim oClassNode As BaseBranchNode = CType(poC.ClasstreeHandler.RootNode.FindNodeByKey(Guid.Parse(psClassNodeKey)), BaseBranchNode)

		Dim oVData As New ValuesSeries With {
			.Name = psName,
			.Description = psDescription,
			.ExportWinUser = psWinUser,
			.ExportDateTime = Date.Now()
		}

		' Unlike the other sets, only the part under oClassNode is filled. The repetition flag is
		' also set on the series before serialization, so it is present when the object is
		' written.
		oVData.FillPartial(poC.TemplateRecord, poC.ClasstreeHandler, oClassNode, pbIgnoreInvertValueFlag, pbRepetitionanswersOnly)
		oVData.RepetitionAnswersOnly = pbRepetitionanswersOnly

		Dim sData As String = Me.ObjectToString(oVData, DeSerializationType.XML)

		If Not String.IsNullOrWhiteSpace(sData) Then
			Using sw As New IO.StreamWriter(psFQDatasetFile, False)
				sw.Write(sData)
				moLogger.Debug("SendResponse.FILE WRITTEN: ValueSet '{0} 'File '{1}'", psName, psFQDatasetFile)
			End Using

			' Targetflag records the series' DatasetRootPoint instead of the empty string the
			' other sets use. CreateDate and CreatedBy follow the replacement rule, reading the
			' earlier initializers.
			Dim oNewDSR As New DatasetsRecord With {
				.ID = poNewActionsetId,
				.Name = psName,
				.Targetflag = oVData.DatasetRootPoint,
				.ElementCount = If(oVData.Actions Is Nothing, 0, oVData.Actions.Count),
				.Description = psDescription,
				.ModifyDate = Date.Now(),
				.CreateDate = CDate(IIf(pbIsReplacement, pdtCreateDate, .ModifyDate)),
				.ModifiedBy = psWinUser,
				.CreatedBy = IIf(pbIsReplacement, psCreateUser, .ModifiedBy).ToString(),
				.Datasource = psSource,
				.Parent = Guid.Parse(psParentGuid)
			}

			With oNewDSR
				' With repetition answers only, the record type is RepetitionAnswersOnly;
				' otherwise it is Values. The file extension is ".aevalues" in both cases.
				If pbRepetitionanswersOnly Then
					.Type = RepetetiveFileType
				Else
					.Type = FileType
				End If
				InsertDatasetRecord(oNewDSR)
			End With

		Else
			Throw New System.Exception($"ERR_Das Werte-Datenset konnte nicht aus der Prüfung '{psAssessmentname}') exportiert werden")
		End If

	End Sub

	Public Overrides ReadOnly Property FileExtension As String
		Get
			Return ".aevalues"
		End Get
	End Property

	Public Overrides ReadOnly Property FileType As Integer
		Get
			Return DatasetContentType.Values
		End Get
	End Property

	''' <summary>
	''' Record type used instead of FileType when only repetition answers are exported.
	''' </summary>
	Private ReadOnly Property RepetetiveFileType() As Integer
		Get
			Return DatasetContentType.RepetitionAnswersOnly
		End Get
	End Property

End Class
End Namespace
