Imports System.IO
Imports System.Web
Imports AuditData
Imports AuditData.Merge.Series
Imports AuditHandler
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAO.Records

Namespace Net.Complex
''' <summary>
''' Exports the permissions of the loaded assessment's whole class tree into a .aeperms file and
''' registers it as a dataset of type 5.
''' </summary>
Public Class InstallPermissionSetFromAssessment
	Inherits BaseInstallDatasetFromAssessment

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallPermissionSetFromAssessment"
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

		Dim oPermissionsData As New PermissionsSeries With {
			.Name = psName,
			.Description = psDescription,
			.ExportWinUser = psWinUser,
			.ExportDateTime = Date.Now()
		}

		oPermissionsData.Fill(poC.TemplateRecord, poC.DatastoreHandler, poC.ClasstreeHandler, poC.DocumentTreeHandler, poC.DialogTreeHandler)

		Dim sData As String = Me.ObjectToString(oPermissionsData, DeSerializationType.XML)

		' An empty serialization writes no file and no record.
		If Not String.IsNullOrWhiteSpace(sData) Then
			Using sw As New IO.StreamWriter(psFQDatasetFile, False)
				sw.Write(sData)
				moLogger.Debug("SendResponse.FILE WRITTEN: PermissionSet '{0} 'File '{1}'", psName, psFQDatasetFile)
			End Using

			' Targetflag stores the set's root point, as the install from a file does.
			' CreateDate and CreatedBy read ModifyDate and ModifiedBy, so keep that order.
			Dim oNewDSR As New DatasetsRecord With {
				.ID = poNewActionsetId,
				.Name = psName,
				.Targetflag = oPermissionsData.DatasetRootPoint,
				.ElementCount = If(oPermissionsData.Actions Is Nothing, 0, oPermissionsData.Actions.Count),
				.Description = psDescription,
				.ModifyDate = Date.Now(),
				.CreateDate = CDate(IIf(pbIsReplacement, pdtCreateDate, .ModifyDate)),
				.ModifiedBy = psWinUser,
				.CreatedBy = IIf(pbIsReplacement, psCreateUser, .ModifiedBy).ToString(),
				.Datasource = psSource,
				.Type = FileType,
				.Parent = Guid.Parse(psParentGuid)
			}

			InsertDatasetRecord(oNewDSR)
		Else
			Throw New System.Exception($"ERR_Das Berechtigungen-Datenset konnte nicht aus der Prüfung '{psAssessmentname}' exportiert werden")
		End If

	End Sub

	Public Overrides ReadOnly Property FileExtension As String
		Get
			' Must match InstallPermissionSetFromFile and UpdatePermissionSet.
			Return ".aeperms"
		End Get
	End Property

	Public Overrides ReadOnly Property FileType As Integer
		Get
			Return DatasetContentType.Permissions
		End Get
	End Property

End Class
End Namespace
