Namespace Net.Complex

    ''' <summary>
    ''' These classes only supply the action key and the file extension. The uninstall behaviour
    ''' comes from BaseUninstallDatasetFile.
    ''' </summary>
    Public Class UninstallNoteSetFile
        Inherits BaseUninstallDatasetFile

        ''' <summary>
        ''' The key spells out the class name exactly, as each action key in these files does, and
        ''' it is the only thing that tells this class apart from the other two uninstall classes.
        ''' </summary>
        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "UninstallNoteSetFile"
            End Get
        End Property

        ''' <summary>
        ''' Extensions include the leading dot.
        ''' </summary>
        Public Overrides ReadOnly Property FileExtension As String
            Get
                ' The note-set extension matches none of its class name. It is a fixed literal, so
                ' changing the key never changes which files are matched.
                Return ".aenotes"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This has the same shape as the note-set class. Only the key and the extension differ, so
    ''' another dataset type needs just these two overrides.
    ''' </summary>
    Public Class UninstallValueSetFile
        Inherits BaseUninstallDatasetFile

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "UninstallValueSetFile"
            End Get
        End Property
        Public Overrides ReadOnly Property FileExtension As String
            Get
                Return ".aevalues"
            End Get
        End Property
    End Class

    Public Class UninstallAdaptionNodeSetFile
        Inherits BaseUninstallDatasetFile

        Overrides ReadOnly Property ActionKey() As String
            Get
                Return "UninstallAdaptionNodeSetFile"
            End Get
        End Property
        Public Overrides ReadOnly Property FileExtension As String
            Get
                ' The adaption-node extension is not derived from the class name either.
                Return ".aeindivs"
            End Get
        End Property
    End Class


End Namespace
