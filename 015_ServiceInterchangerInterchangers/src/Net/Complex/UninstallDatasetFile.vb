' Configures BaseUninstallDatasetFile for permission sets and external reference sets by supplying
' only an action key and a file extension. All other behaviour comes from the base class.
Imports System.Web
Imports AuditData
Imports AuditData.Handler
Imports AuditData.TreeNodes.Branches
Imports ServiceInterchanger.Interchangers.Common
Imports System.Data.SqlClient
Imports NLog
Imports auditDAO.Records

Imports auditDAO

Namespace Net.Complex
Public Class UninstallPermissionSetFile
	Inherits BaseUninstallDatasetFile

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UninstallPermissionSetFile"
		End Get
	End Property

	''' <summary>
	''' Matches the extension InstallPermissionSetFromFile gives the files it installs.
	''' </summary>
	Public Overrides ReadOnly Property FileExtension As String
		Get
			Return ".aeperms"
		End Get
	End Property

End Class

Public Class UninstallExternalRefrenceSetFile
	Inherits BaseUninstallDatasetFile

	Public Overrides ReadOnly Property ActionKey As String
		Get
			Return "UninstallExternalRefrenceSetFile"
		End Get
	End Property

	Public Overrides ReadOnly Property FileExtension As String
		Get
			' Matches the ".aerefs" extension both external-reference install paths write.
			Return ".aerefs"
		End Get
	End Property

End Class
End Namespace
