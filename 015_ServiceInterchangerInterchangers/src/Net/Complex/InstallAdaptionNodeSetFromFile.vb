Namespace Net.Complex
	Public Class InstallAdaptionNodeSetFromFile
		Inherits BaseInstallDatasetFromFile

		Public Overrides ReadOnly Property ActionKey As String
			Get
				' The key is the class name, so renaming the class changes it.
				Return NameOf(InstallAdaptionNodeSetFromFile)
			End Get
		End Property

		Public Overrides ReadOnly Property FileExtension As String
			Get
				' Must match the extension of InstallAdaptionNodesSetFromAssessment and
				' UpdateIndividualizationSet.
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
