Imports ServiceInterchanger.Interchangers.Net
Imports auditDAO.Records

Namespace Net.Simple.Posts
    ''' <summary>
    ''' Only the group record is locked here. Unlike assessments, no file lock is added to the
    ''' chain.
    ''' </summary>
    Public Class DAOUpdateUsergroups
        Inherits DAOUpdate(Of UsergroupsRecord)


        Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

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

        ''' <summary>
        ''' Returns the lock that needs to be acquired before this interchanger starts modifying the indicated record/object
        ''' When a Usergroup is modified, you must lock the usergroup
        ''' </summary>
        ''' <remarks>This is not an override because T is usergroupsrecord, but a function with the additional pogroupid parameter for resolving the locks</remarks>
        Public Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poGroupID As Guid) As ICLockChain
            Dim loLockChain As New ICLockChain(poLockOwner)
            ' A single record lock keyed by poGroupID, owned by the chain's OwnerID and held for
            ' pdDuration.
            loLockChain.Locks.Add(New ICUsergroupRecordLock(loLockChain.OwnerID, poGroupID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
            Return loLockChain
        End Function

        Public Overrides ReadOnly Property ActionKey As String
            Get
                ' Matches the class name, like the other interchangers.
                Return "DAOUpdateUsergroups"
            End Get
        End Property
    End Class
End Namespace
