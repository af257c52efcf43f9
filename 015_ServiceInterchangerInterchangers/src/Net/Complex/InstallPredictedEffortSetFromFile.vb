' Declares the file-based install action for predicted-effort datasets. All of its behaviour comes
' from BaseInstallDatasetFromFile; this class only supplies its action key, the .aepefforts
' extension and the PredictedEfforts content type.
Namespace Net.Complex
    Public Class InstallPredictedEffortSetFromFile
        Inherits BaseInstallDatasetFromFile

#Region " *** Public override *** "

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "InstallPredictedEffortSetFromFile"
            End Get
        End Property

#End Region

#Region " *** Public Class Level Metadata *** "

        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".aepefforts"
            End Get
        End Property

        Public Overrides ReadOnly Property FileType As Integer
            Get
                Return DatasetContentType.PredictedEfforts
            End Get
        End Property

#End Region

    End Class

End Namespace
