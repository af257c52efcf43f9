' Two serializable lock types, one for appointments and one for user groups, that refuse to lock a
' record which no longer exists. Lock first selects the row by its id inside a transaction and
' commits. Only then does it ask the base class to create the lock record. A missing row ends in
' an exception, and no lock is written. Unlock and the lock name rely on the base class's RecordID
' and removal logic.
Imports ServiceInterchanger.Interchangers
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.Xml.XPath
Imports System.Xml.Serialization


Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Imports NLog
Imports System.Web


Imports AuditData
Imports AuditServiceLicense
Imports ASCommon

Namespace Global.ServiceInterchanger
''' <summary>
''' Lock for one appointment row identified by RecordID; the five-argument constructor hands owner,
''' record, performance factor, duration and Windows user to the base unchanged.
''' </summary>
<Serializable()> Public Class ICAppointmentRecordLock
    Inherits ICRecordLock

    Public Sub New(ByVal poOwner As Guid, ByVal poRecordID As Guid, ByVal pdPerformanceFactor As Double, ByVal pdLockDuration As Double, ByVal psWinUser As String)
        MyBase.New(poOwner, poRecordID, pdPerformanceFactor, pdLockDuration, psWinUser)
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
        Logging.TraceEnterMethods(Me, "")

        Dim appointment As auditDAO.Records.AppointmentsRecord = Nothing

        ' A new handler is created on each call; its transaction spans only the lookup, not the
        ' later CreateLockRecord call.
        Dim objectHandler As auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.AppointmentsRecord) = New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.AppointmentsRecord)(psMSSQLConnectionString)
        objectHandler.BeginTransaction()

        Try

            Dim whereQuery As auditDAO.Queries.Query = New auditDAO.Queries.Query()
            whereQuery.OrConditions.Add(New auditDAO.Queries.WhereCondition("id", auditDAO.Queries.ConditionOperators.Equal, Me.RecordID))

            Dim appointments As List(Of auditDAO.Records.AppointmentsRecord) = objectHandler.SelectObjects(whereQuery)

            ' Exactly one match counts as present: zero rows, several rows or a Nothing list all
            ' leave appointment as Nothing, so Lock throws below.
            If appointments IsNot Nothing AndAlso appointments.Count = 1 Then appointment = appointments(0)

            objectHandler.CommitTransaction()

        Catch ex As Exception
            ' Any failure in the lookup rolls back and rethrows, so no lock record is created.
            objectHandler.RollbackTransaction()

            Throw
        Finally
            objectHandler = Nothing
        End Try

        ' Checked after the transaction is closed, so this exception does not trigger a rollback.
        If appointment Is Nothing Then
            Throw New Exception($"INF_Der Termin mit der ID  '{Me.RecordID.ToString()}' wurde gelöscht.")
        Else
            CreateLockRecord(psMSSQLConnectionString)
        End If


        Logging.TraceLeaveMethods(Me, "")
    End Sub

    Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)

        RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)

    End Sub


    ''' <summary>
    ''' Runtime type name plus RecordID, e.g. "ICAppointmentRecordLock|" followed by the GUID, so
    ''' the same ID locked as different record kinds gives different names.
    ''' </summary>
    Public Overrides Function LockName() As String
        Return Me.GetType().Name & "|" & Me.RecordID.ToString()
    End Function


End Class

<Serializable()> Public Class ICUsergroupRecordLock
    Inherits ICRecordLock

    Public Sub New(ByVal poOwner As Guid, ByVal poRecordID As Guid, ByVal pdPerformanceFactor As Double, ByVal pdLockDuration As Double, ByVal psWinUser As String)
        MyBase.New(poOwner, poRecordID, pdPerformanceFactor, pdLockDuration, psWinUser)
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
        Logging.TraceEnterMethods(Me, "")

        Dim usergroup As auditDAO.Records.UsergroupsRecord = Nothing

        ' Same sequence as the appointment lock, run against the user group records.
        Dim objectHandler As auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsergroupsRecord) = New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsergroupsRecord)(psMSSQLConnectionString)
        objectHandler.BeginTransaction()

        Try

            Dim whereQuery As auditDAO.Queries.Query = New auditDAO.Queries.Query()
            whereQuery.OrConditions.Add(New auditDAO.Queries.WhereCondition("id", auditDAO.Queries.ConditionOperators.Equal, Me.RecordID))

            Dim usergroups As List(Of auditDAO.Records.UsergroupsRecord) = objectHandler.SelectObjects(whereQuery)

            ' Zero or several matches leave usergroup as Nothing, which blocks the lock.
            If usergroups IsNot Nothing AndAlso usergroups.Count = 1 Then usergroup = usergroups(0)

            objectHandler.CommitTransaction()

        Catch ex As Exception
            objectHandler.RollbackTransaction()

            Throw
        Finally
            objectHandler = Nothing
        End Try

        If usergroup Is Nothing Then
            Throw New Exception($"INF_Die Benutzergruppe mit der ID  '{Me.RecordID.ToString()}' wurde gelöscht.")
        Else
            CreateLockRecord(psMSSQLConnectionString)
        End If


        Logging.TraceLeaveMethods(Me, "")
    End Sub

    Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
        RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
    End Sub


    Public Overrides Function LockName() As String
        Return Me.GetType().Name & "|" & Me.RecordID.ToString()
    End Function


End Class
End Namespace
