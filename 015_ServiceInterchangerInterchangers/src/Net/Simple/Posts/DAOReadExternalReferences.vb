' Ties the generic DAORead base to ExternalReferencesRecord, adding only fixed request figures, a
' False busy-info flag and its action key.
Imports auditDAO.Records

Namespace Net.Simple.Posts
	Public Class DAOReadExternalReferences
		Inherits DAORead(Of ExternalReferencesRecord)
		''' <summary>
		''' Shared, so all instances use one logger named after this class.
		''' </summary>
		Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
		Protected Overrides ReadOnly Property moLogger As NLog.Logger
			Get
				Return _moLogger
			End Get
		End Property

		Public Overrides Function RequestDuration() As Double
			Return 0.001
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.01
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAOReadExternalReferences"
			End Get
		End Property

	End Class
End Namespace
