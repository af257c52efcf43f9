' Uninstall action for predicted-effort dataset files. It inherits all its logic from
' BaseUninstallDatasetFile and supplies only its action key and the .aepefforts extension shared
' with the install and update actions.
Namespace Net.Complex
    Public Class UninstallPredictionEffortSetFile
        Inherits BaseUninstallDatasetFile

#Region " *** Public override *** "

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "UninstallPredictionEffortSetFile"
            End Get
        End Property

#End Region

#Region " *** Public Class Level Metadata *** "

        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".aepefforts"
            End Get
        End Property


#End Region

    End Class
End Namespace
