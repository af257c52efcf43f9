' Configures BaseInstallDatasetFromFile for permission sets and external reference sets by
' supplying only an action key, a file extension and a dataset content type. All other install
' behaviour comes from the base class.
Namespace Net.Complex
Public Class InstallPermissionSetFromFile
	Inherits BaseInstallDatasetFromFile

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallPermissionSetFromFile"
		End Get
	End Property

	Public Overrides ReadOnly Property FileExtension As String
		Get
			' Same extension that UninstallPermissionSetFile uses.
			Return ".aeperms"
		End Get
	End Property

	Public Overrides ReadOnly Property FileType As Integer
		Get
			Return DatasetContentType.Permissions
		End Get
	End Property

End Class

Public Class InstallExternalReferenceSetFromFile
	Inherits BaseInstallDatasetFromFile

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "InstallExternalReferenceSetFromFile"
		End Get
	End Property

	Public Overrides ReadOnly Property FileExtension As String
		Get
			' Same extension as InstallExternalReferenceSetFromAssessment and the
			' external-reference uninstall and update classes.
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
