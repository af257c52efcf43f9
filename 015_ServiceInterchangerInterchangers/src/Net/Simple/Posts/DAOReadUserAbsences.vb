' Ties the generic DAORead base to UserAbsencesRecord with fixed figures of 0.003 and 0.02, a
' False busy-info flag and its action key; it declares no logger override.
Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	Public Class DAOReadUserAbsences
		Inherits DAORead(Of UserAbsencesRecord)

		Public Overrides Function RequestDuration() As Double
			Return 0.003
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.02
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAOReadUserAbsences"
			End Get
		End Property

	End Class
End Namespace
