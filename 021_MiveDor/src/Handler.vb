''' <summary>
''' Concrete handlers that differ only in the two values the base class uses to build group names: a
''' fixed lowercase parent group name and a sub-type. The add-in handler and the first template
''' handler share one parent, so their group names differ only in the addins or templates part. The
''' third handler pairs a different parent with templates.
''' </summary>
Public Class OAAddInHandler
	Inherits BaseSlaveHandler
    Protected Overrides ReadOnly Property ParentLicenseGroupName As String
        Get
            Return "oa_vollversion"
        End Get
    End Property
    Protected Overrides ReadOnly Property ProductType As SubType
        Get
            Return SubType.AddIn
        End Get
    End Property
End Class

Public Class OATemplateHandler
    Inherits BaseSlaveHandler
    Protected Overrides ReadOnly Property ParentLicenseGroupName As String
        Get
            Return "oa_vollversion"
        End Get
    End Property
    Protected Overrides ReadOnly Property ProductType As SubType
        Get
            Return SubType.Template
        End Get
    End Property
End Class
Public Class OAXTemplateHandler
    Inherits BaseSlaveHandler
    Protected Overrides ReadOnly Property ParentLicenseGroupName As String
        Get
            Return "dorvitec_openanalyzerx"
        End Get
    End Property
    Protected Overrides ReadOnly Property ProductType As SubType
        Get
            Return SubType.Template
        End Get
    End Property
End Class
