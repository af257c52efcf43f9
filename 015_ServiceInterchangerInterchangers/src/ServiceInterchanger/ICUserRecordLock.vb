' Serializable lock for a user record that refuses to lock once the record is gone. Lock reads the
' rows whose id equals RecordID inside a transaction and commits. It creates the lock record
' through the base class only if exactly one row was found. A lookup error rolls back and
' propagates; a missing record raises an exception after the transaction ends. Unlock defers to
' the base removal.
Imports ServiceInterchanger.Interchangers
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.Xml.XPath
Imports System.Xml.Serialization



Imports NLog
Imports System.Web


Imports AuditData
Imports ASCommon

Namespace Global.ServiceInterchanger
<Serializable()> Public Class ICUserRecordLock
    Inherits ICRecordLock

    Public Sub New(ByVal poOwner As Guid, ByVal poRecordID As Guid, ByVal pdPerformanceFactor As Double, ByVal pdLockDuration As Double, ByVal psWinUser As String)
        MyBase.New(poOwner, poRecordID, pdPerformanceFactor, pdLockDuration, psWinUser)
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
        Logging.TraceEnterMethods(Me, "")

        Dim user As auditDAO.Records.UsersRecord = Nothing

        Dim objectHandler As auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsersRecord) = New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsersRecord)(psMSSQLConnectionString)
        objectHandler.BeginTransaction()

        Try

            Dim whereQuery As auditDAO.Queries.Query = New auditDAO.Queries.Query()
            whereQuery.OrConditions.Add(New auditDAO.Queries.WhereCondition("id", auditDAO.Queries.ConditionOperators.Equal, Me.RecordID))

            Dim users As List(Of auditDAO.Records.UsersRecord) = objectHandler.SelectObjects(whereQuery)

            ' Count must be exactly 1; 0 or 2 rows leave user as Nothing.
            If users IsNot Nothing AndAlso users.Count = 1 Then user = users(0)

            objectHandler.CommitTransaction()

        Catch ex As Exception
            ' Rollback, then rethrow: the caller sees the original error and nothing is locked.
            objectHandler.RollbackTransaction()

            Throw
        Finally
            objectHandler = Nothing
        End Try

        If user Is Nothing Then
            Throw New Exception($"INF_Der Prüfungsbenutzer mit der ID  '{Me.RecordID.ToString()}' wurde gelöscht.")
        Else
            CreateLockRecord(psMSSQLConnectionString)
        End If


        Logging.TraceLeaveMethods(Me, "")
    End Sub

    Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
        RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
    End Sub


    ''' <summary>
    ''' Type name and RecordID joined by a pipe, e.g. "ICUserRecordLock|" plus the GUID.
    ''' </summary>
    Public Overrides Function LockName() As String
        Return Me.GetType().Name & "|" & Me.RecordID.ToString()
    End Function


End Class
End Namespace
