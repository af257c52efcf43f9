Namespace Net.Complex
	Public Class InstallNoteSetFromFile
		Inherits BaseInstallDatasetFromFile

		Public Overrides ReadOnly Property ActionKey As String
			Get
				' The key is the class name, so renaming the class changes it.
				Return NameOf(InstallNoteSetFromFile)
			End Get
		End Property

		Public Overrides ReadOnly Property FileExtension As String
			Get
				' Names the dataset file locked when a replacement is installed.
				Return ".aenotes"
			End Get
		End Property

		Public Overrides ReadOnly Property FileType As Integer
			Get
				Return DatasetContentType.Notes
			End Get
		End Property
	End Class
End Namespace
