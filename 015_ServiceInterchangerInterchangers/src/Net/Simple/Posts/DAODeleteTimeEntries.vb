Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	''' <summary>
	''' Deletes TimeEntriesRecord with the 0.01 / 0.01 pair used by every delete handler.
	''' </summary>
	Public Class DAODeleteTimeEntries
		Inherits DAODelete(Of TimeEntriesRecord)
		''' <summary>
		''' Shared across all instances; NLog names it after this class, so logging the base class
		''' does through moLogger is attributed here.
		''' </summary>
		Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
		Protected Overrides ReadOnly Property moLogger As NLog.Logger
			Get
				Return _moLogger
			End Get
		End Property

		''' <summary>
		''' Fixed value that does not depend on the request's contents; RequestLoad below returns
		''' the same figure.
		''' </summary>
		Public Overrides Function RequestDuration() As Double
			Return 0.01
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.01
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		''' <summary>
		''' The key text is identical to the class name, but renaming the class leaves this string
		''' unchanged.
		''' </summary>
		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAODeleteTimeEntries"
			End Get
		End Property

	End Class
End Namespace
