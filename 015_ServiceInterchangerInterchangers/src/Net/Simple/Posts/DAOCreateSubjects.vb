' Ties the generic DAOCreate base to SubjectsRecord, adding only fixed request figures, a False
' busy-info flag and an action key matching the class name.
Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	Public Class DAOCreateSubjects
		Inherits DAOCreate(Of SubjectsRecord)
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
			Return 0.15
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.01
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAOCreateSubjects"
			End Get
		End Property

	End Class
End Namespace
