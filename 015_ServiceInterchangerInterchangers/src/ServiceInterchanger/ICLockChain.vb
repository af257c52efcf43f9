' Groups named locks held by one owner so they can be taken, released, refreshed and queried as a
' unit. Lock first deletes expired lock records and then takes each lock in list order. If one
' fails, it releases the locks already taken that are still held by the owner and rethrows. The
' check methods are all-or-nothing and return True for an empty list.
Imports ServiceInterchanger.Interchangers
Imports auditDAO.Records
Imports auditDAL.Handlers
Imports auditDAO.Queries

Namespace Global.ServiceInterchanger
''' <summary>
''' Marked serializable so a chain with its owner and locks can be passed as a whole.
''' </summary>
<Serializable()>
Public Class ICLockChain

#Region "Properties"
    Public Property OwnerID As System.Guid
    ''' <summary>
    ''' Public and mutable. The list order is the order in which Lock, Unlock and Refresh handle the
    ''' entries.
    ''' </summary>
    Public Locks As New List(Of ICLock)
#End Region

#Region "Constructors"
    Public Sub New(ByVal poOwnerID As Guid)
        _OwnerID = poOwnerID
    End Sub

    Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    Protected ReadOnly Property moLogger As NLog.Logger
        Get
            Return _moLogger
        End Get
    End Property

    Public Sub New()
    End Sub
#End Region

#Region "Methods"
    Protected Sub RemoveExpiredLocks(psMSSQLConnectionString As String)
        ' Sperren löschen, deren locktime zzgl. lockduration < aktuelle Zeit ist
        Dim moRDH As MSSQLDataHandler(Of NamedLocksRecord)
        ' Loads every lock record and deletes the expired ones one by one within a single
        ' transaction. LockDuration counts seconds, so a record locked at 10:00:00 for 300 seconds
        ' expires after 10:05:00. Any error rolls back all the deletions.
        moRDH = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

        moRDH.BeginTransaction()
        Try
            Dim loQuery As New Query
            Dim loRecords As List(Of NamedLocksRecord) = moRDH.SelectObjects(loQuery)
            For Each loRecord As NamedLocksRecord In loRecords
                If Now > loRecord.LockTime.AddSeconds(loRecord.LockDuration) Then
                    moRDH.DeleteObjects({loRecord})
                End If
            Next
            moRDH.CommitTransaction()
        Catch ex As Exception
            moRDH.RollbackTransaction()
            Throw
        Finally
            moRDH = Nothing
        End Try
    End Sub
#End Region

    Public Sub DebugLockChain(psPrefix As String)
        For Each loLock As ICLock In Locks
        Next
    End Sub

    Public Function Lock(psMSSQLConnectionString As String) As Boolean
        Dim lbOK As Boolean = False
        RemoveExpiredLocks(psMSSQLConnectionString)
        Dim loFailedLocks As New List(Of ICLock)
        Try
            For Each loLock As ICLock In Locks
                loLock.Lock(psMSSQLConnectionString)
                ' A lock is added to this list only after its Lock call returns, so the list holds
                ' exactly the locks taken before a failure.
                loFailedLocks.Add(loLock)
            Next
            lbOK = True
        Catch ex As Exception
            For Each loLock As ICLock In loFailedLocks
                ' Only locks still held by the owner are released, with missing locks ignored,
                ' before the original exception is rethrown.
                If loLock.IsTargetLockedByOwner(psMSSQLConnectionString) Then
                    loLock.Unlock(psMSSQLConnectionString, True)
                End If
            Next
            Throw
        End Try
        ' Success returns True. Failure does not return False but propagates as the rethrown
        ' exception.
        Return lbOK
    End Function

    Public Sub Unlock(psMSSQLConnectionString As String, pbIgnoreMissingLocks As Boolean)
        For Each loLock As ICLock In Locks
            loLock.Unlock(psMSSQLConnectionString, pbIgnoreMissingLocks)
        Next
    End Sub

    Public Sub Refresh(psMSSQLConnectionString As String)
        For Each loLock In Locks
            loLock.Refresh(psMSSQLConnectionString)
        Next
    End Sub

    Public Function TargetsLockedByOwner(psMSSQLConnectionString As String) As Boolean
        For Each loLock In Locks
            If Not loLock.IsTargetLockedByOwner(psMSSQLConnectionString) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function TargetsLocked(psMSSQLConnectionString As String) As Boolean
        For Each loLock In Locks
            If Not loLock.IsTargetLocked(psMSSQLConnectionString) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Collects the LockUser of every lock whose target currently has a lock record, in list order,
    ''' so the same user can appear more than once.
    ''' </summary>
    Public Function GetBlockingLockUsers(psMSSQLConnectionString As String) As List(Of String)
        Dim loUsers As New List(Of String)
        For Each loLock In Locks
            Dim loLockRecord As auditDAO.Records.NamedLocksRecord = loLock.GetTargetLockRecord(psMSSQLConnectionString)
            If loLockRecord IsNot Nothing Then
                ' blockierender Lock aktiv
                loUsers.Add(loLockRecord.LockUser)
            End If
        Next
        Return loUsers
    End Function
End Class
End Namespace
