' Serializable lock for a subject record that checks the record still exists before locking it.
' Lock selects rows with the matching id in a short transaction and commits. It calls the base
' CreateLockRecord only when exactly one row came back; otherwise it throws, and no lock record
' exists. Unlock hands removal to the base class, passing through whether missing locks are
' ignored.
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
<Serializable()> Public Class ICSubjectRecordLock
    Inherits ICRecordLock

    Public Sub New(ByVal poOwner As Guid, ByVal poRecordID As Guid, ByVal pdPerformanceFactor As Double, ByVal pdLockDuration As Double, ByVal psWinUser As String)
        MyBase.New(poOwner, poRecordID, pdPerformanceFactor, pdLockDuration, psWinUser)
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
        Logging.TraceEnterMethods(Me, "")

        Dim subject As auditDAO.Records.SubjectsRecord = Nothing

        ' The handler lives only for this lookup; its transaction is committed or rolled back
        ' before any lock record is written.
        Dim objectHandler As auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.SubjectsRecord) = New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.SubjectsRecord)(psMSSQLConnectionString)
        objectHandler.BeginTransaction()

        Try

            Dim whereQuery As auditDAO.Queries.Query = New auditDAO.Queries.Query()
            whereQuery.OrConditions.Add(New auditDAO.Queries.WhereCondition("id", auditDAO.Queries.ConditionOperators.Equal, Me.RecordID))

            Dim subjects As List(Of auditDAO.Records.SubjectsRecord) = objectHandler.SelectObjects(whereQuery)

            ' A Nothing list, no row, or more than one row all count as missing.
            If subjects IsNot Nothing AndAlso subjects.Count = 1 Then subject = subjects(0)

            objectHandler.CommitTransaction()

        Catch ex As Exception
            objectHandler.RollbackTransaction()

            Throw
        Finally
            objectHandler = Nothing
        End Try

        If subject Is Nothing Then
            Throw New Exception($"INF_Die Prüfgegenstand/Gruppe mit der ID  '{Me.RecordID.ToString()}' wurde gelöscht.")
        Else
            CreateLockRecord(psMSSQLConnectionString)
        End If


        Logging.TraceLeaveMethods(Me, "")
    End Sub

    Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
        RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
    End Sub


    ''' <summary>
    ''' Built from the runtime type, e.g. "ICSubjectRecordLock|" plus the GUID, so subclasses get
    ''' their own names.
    ''' </summary>
    Public Overrides Function LockName() As String
        Return Me.GetType().Name & "|" & Me.RecordID.ToString()
    End Function


End Class
End Namespace
