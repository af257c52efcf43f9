' Installs adaption-flag datasets through the shared upload path, storing each posted file as
' <id>.aeflags and typing its record as AdaptionFlags unless the repetition flag is set.
Namespace Net.Complex
	Public Class InstallAdaptionFlagSetFromFile
		Inherits BaseInstallDatasetFromFile

		Public Overrides ReadOnly Property ActionKey As String
			Get
				Return NameOf(InstallAdaptionFlagSetFromFile)
			End Get
		End Property

		Public Overrides ReadOnly Property FileExtension As String
			Get
				Return ".aeflags"
			End Get
		End Property

		Public Overrides ReadOnly Property FileType As Integer
			Get
				Return DatasetContentType.AdaptionFlags
			End Get
		End Property
	End Class
End Namespace
