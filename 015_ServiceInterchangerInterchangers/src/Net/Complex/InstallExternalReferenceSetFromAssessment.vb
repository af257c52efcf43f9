' Builds an external-reference dataset from an assessment's working copy. The base class parses
' the request, checks the locks and loads the container; this class fills an
' ExternalReferencesSeries from it and serializes it to XML. It then writes the ".aerefs" file and
' inserts a dataset record typed ExternalReferences with the same GUID.
Imports System.IO
Imports System.Web
Imports AuditData
Imports AuditData.Merge.Series
Imports AuditHandler
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAO.Records

Namespace Net.Complex
Public Class InstallExternalReferenceSetFromAssessment
	Inherits BaseInstallDatasetFromAssessment

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallExternalReferenceSetFromAssessment"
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

		Dim oExtrefData As New ExternalReferencesSeries With {
			.Name = psName,
			.Description = psDescription,
			.ExportWinUser = psWinUser,
			.ExportDateTime = Date.Now()
		}

		' Fill takes the template record and the datastore, class-tree, document-tree and
		' dialog-tree handlers from the container built by SendResponse.
		oExtrefData.Fill(poC.TemplateRecord, poC.DatastoreHandler, poC.ClasstreeHandler, poC.DocumentTreeHandler, poC.DialogTreeHandler)

		Dim sData As String = Me.ObjectToString(oExtrefData, DeSerializationType.XML)

		' Empty or whitespace XML is treated as a failed export: the Else branch throws an ERR_
		' message and nothing is written.
		If Not String.IsNullOrWhiteSpace(sData) Then
			' Append False truncates any existing file at this GUID-named path.
			Using sw As New IO.StreamWriter(psFQDatasetFile, False)
				sw.Write(sData)
				moLogger.Debug("SendResponse.FILE WRITTEN: ReferenceSet '{0} 'File '{1}'", psName, psFQDatasetFile)
			End Using

			' CreateDate and CreatedBy reuse the already-initialized .ModifyDate and .ModifiedBy
			' unless this is a replacement, which keeps the passed originals. ElementCount falls
			' back to 0 when Actions is Nothing, and Targetflag stays empty.
			Dim oNewDSR As New DatasetsRecord With {
					.ID = poNewActionsetId,
					.Name = psName,
					.Targetflag = "",
					.ElementCount = If(oExtrefData.Actions Is Nothing, 0, oExtrefData.Actions.Count),
					.Description = psDescription,
					.ModifyDate = Date.Now(),
					.CreateDate = CDate(IIf(pbIsReplacement, pdtCreateDate, .ModifyDate)),
					.ModifiedBy = psWinUser,
					.CreatedBy = IIf(pbIsReplacement, psCreateUser, .ModifiedBy).ToString(),
					.Datasource = psSource,
					.Type = FileType,
					.Parent = Guid.Parse(psParentGuid)
				}

			' The record is inserted only after the file is on disk.
			InsertDatasetRecord(oNewDSR)
		Else
			Throw New System.Exception($"ERR_Das Referenzen-Datenset konnte nicht aus der Prüfung '{psAssessmentname}') exportiert werden")
		End If

	End Sub

	Public Overrides ReadOnly Property FileExtension As String
		Get
			Return ".aerefs"
		End Get
	End Property

	Public Overrides ReadOnly Property FileType As Integer
		Get
			Return DatasetContentType.ExternalReferences
		End Get
	End Property

End Class
End Namespace
