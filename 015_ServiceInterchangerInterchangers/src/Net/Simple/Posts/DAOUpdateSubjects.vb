' Ties the generic DAOUpdate base to SubjectsRecord with fixed request figures, a False busy-info
' flag and an action key, and adds a lock-chain builder for one subject.
Imports auditDAO.Records
Imports System.Net.HttpListenerContext

Namespace Net.Simple.Posts
	Public Class DAOUpdateSubjects
		Inherits DAOUpdate(Of SubjectsRecord)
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
				Return "DAOUpdateSubjects"
			End Get
		End Property

		''' <summary>
		''' Builds a fresh chain owned by poLockOwner holding exactly one ICSubjectRecordLock keyed
		''' by poGroupID, created with the chain's OwnerID, Interchanger.PerformanceFactor,
		''' pdDuration and psWinUser.
		''' </summary>
		Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poGroupID As Guid) As ICLockChain
			Dim loLockChain As New ICLockChain(poLockOwner)
			loLockChain.Locks.Add(New ICSubjectRecordLock(loLockChain.OwnerID, poGroupID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
			Return loLockChain
		End Function

	End Class
End Namespace
