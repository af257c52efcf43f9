' Ties the generic DAOUpdate base to AbsenceReasonsRecord, adding only fixed request figures, a
' False busy-info flag and an action key equal to the class name.
Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	Public Class DAOUpdateAbsenceReasons
		Inherits DAOUpdate(Of AbsenceReasonsRecord)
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
			Return 0.06
		End Function

		Public Overrides Function RequestLoad() As Double
			Return 0.04
		End Function

		Public Overrides Function CanThrowBusyInfo() As Boolean
			Return False
		End Function

		Public Overrides ReadOnly Property ActionKey() As String
			Get
				Return "DAOUpdateAbsenceReasons"
			End Get
		End Property

	End Class
End Namespace
