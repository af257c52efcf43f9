' Ties the generic DAOUpdate base to AssessmentUserRecord, adding only fixed request figures, a
' False busy-info flag and an action key equal to the class name.
Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	Public Class DAOUpdateAssessmentUsers
		Inherits DAOUpdate(Of AssessmentUserRecord)
		''' <summary>
		''' Shared, so all instances log through one logger named after this class.
		''' </summary>
		Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
		Protected Overrides ReadOnly Property moLogger As NLog.Logger
			Get
				Return _moLogger
			End Get
		End Property

		Public Overrides Function RequestDuration() As Double
			Return 0.03
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.02
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAOUpdateAssessmentUsers"
			End Get
		End Property

	End Class
End Namespace
