' Installs value datasets through the shared upload path, storing each posted file as
' <id>.aevalues and typing its record as Values unless the repetition flag is set; its action key
' is the class name.
Namespace Net.Complex
	Public Class InstallValueSetFromFile
		Inherits BaseInstallDatasetFromFile

		Public Overrides ReadOnly Property ActionKey As String
			Get
				Return NameOf(InstallValueSetFromFile)
			End Get
		End Property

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

		Private ReadOnly Property RepetetiveFileType As Integer
			Get
				Return DatasetContentType.RepetitionAnswersOnly
			End Get
		End Property
	End Class
End Namespace
