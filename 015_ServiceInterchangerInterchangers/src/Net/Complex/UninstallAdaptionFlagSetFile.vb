Imports ServiceInterchanger.Interchangers.Common
Imports NLog

Namespace Net.Complex

    ''' <summary>
    ''' Only the action key and the ".aeflags" file extension are supplied here. All uninstall
    ''' behaviour comes from BaseUninstallDatasetFile.
    ''' </summary>
    Public Class UninstallAdaptionFlagSetFile
        Inherits BaseUninstallDatasetFile

        Public Overrides ReadOnly Property ActionKey() As String
            Get
                Return "UninstallAdaptionFlagSetFile"
            End Get
        End Property

        Public Overrides ReadOnly Property FileExtension() As String
            Get
                Return ".aeflags"
            End Get
        End Property

    End Class

End Namespace
