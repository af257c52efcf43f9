' Implements lock objects that claim exclusive access to a file, a free-form name or a database
' record by writing a row into a named-locks table through MSSQLDataHandler. Each concrete class
' builds LockName from its own type name plus a key, and the base class looks rows up by that name
' alone, so two locks contend only when both type and key match. A subclass's Lock runs a
' precondition check, either opening the file exclusively or confirming the target record still
' exists, and then calls CreateLockRecord; Unlock calls RemoveLockRecord. Each database step opens
' its own handler and transaction, committing on success and rolling back and rethrowing on
' failure.
Imports ServiceInterchanger.Interchangers
Imports auditDAL
Imports auditDAL.Handlers
Imports auditDAO
Imports auditDAO.Queries
Imports auditDAO.Records
Imports ASCommon
Imports System.IO

Namespace Global.ServiceInterchanger
''' <summary>
''' The XmlInclude list registers the derived lock types so XmlSerializer can write and read them
''' through a reference typed as ICLock; a new subclass needs its own entry here to round-trip that
''' way, and also needs a public parameterless constructor and public read/write properties.
''' </summary>
<Serializable()> <Xml.Serialization.XmlInclude(GetType(ICLock))> <Xml.Serialization.XmlInclude(GetType(ICAppointmentRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICArchiveRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICAssessmentRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICDatasetRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICUsergroupRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICTemplateRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICUserRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICSubjectRecordLock))> <Xml.Serialization.XmlInclude(GetType(ICNamedLock))> <Xml.Serialization.XmlInclude(GetType(ICFileLock))> <Xml.Serialization.XmlInclude(GetType(ICFileLockIfExists))> Public MustInherit Class ICLock
  ''' <summary>
  ''' One logger is shared by every instance and subclass; being Shared, it is not part of the
  ''' serialized state.
  ''' </summary>
  Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
  Protected ReadOnly Property moLogger() As NLog.Logger
    Get
      Return _moLogger
    End Get
  End Property

  ''' <summary>
  ''' A fresh GUID from the parameterized constructor, written as the ID of the inserted lock row;
  ''' lookups never use it, they match by LockName, and RemoveLockRecord puts it in its error
  ''' message.
  ''' </summary>
  Private _LockID As System.Guid
  Public Property LockID() As System.Guid
    Get
      Return _LockID
    End Get
    Set(ByVal Value As System.Guid)
      _LockID = Value
    End Set
  End Property

  ''' <summary>
  ''' The requested duration before scaling; the stored LockDuration is Duration / PerformanceFactor
  ''' * 1.2, so Duration 60 with factor 0.5 gives 60 / 0.5 * 1.2 = 144.
  ''' </summary>
  Private _Duration As Double
  ''' <summary>
  ''' Maximale Gültigkeitsdauer der Sperre
  ''' </summary>
  Public Property Duration() As Double
    Get
      Return _Duration
    End Get
    Set(ByVal Value As Double)
      _Duration = Value
    End Set
  End Property

  Private _WinUser As String
  ''' <summary>
  ''' Stored as LockUser on the row; when another owner collides, CreateLockRecord passes this value
  ''' to SelectUserRecord to show a display name in the error.
  ''' </summary>
  Public Property WinUser() As String
    Get
      Return _WinUser
    End Get
    Set(ByVal Value As String)
      _WinUser = Value
    End Set
  End Property

  ''' <summary>
  ''' Leistungsfaktor der Anwendung. Je kleiner der Wert, umso langsamer ist das System und umso weniger darf das 
  ''' System zeitkritische Funktionen ausführen.
  ''' </summary>
  Private _PerformanceFactor As Double

  ''' <summary>
  ''' A smaller factor lengthens the stored lock duration; a factor of 0 makes the Double division
  ''' yield Infinity, or NaN when Duration is also 0.
  ''' </summary>
  Public Property PerformanceFactor() As Double
    Get
      Return _PerformanceFactor
    End Get
    Set(ByVal value As Double)
      _PerformanceFactor = value
    End Set
  End Property


  Private _OwnerID As System.Guid
  ''' <summary>
  ''' Separates holders of the same LockName: CreateLockRecord refreshes instead of failing when the
  ''' existing row carries this owner, and RemoveLockRecord and Refresh only find rows with this
  ''' owner.
  ''' </summary>
  Public Property OwnerID() As System.Guid
    Get
      Return _OwnerID
    End Get
    Set(ByVal Value As System.Guid)
      _OwnerID = Value
    End Set
  End Property

  ''' <summary>
  ''' The lookup key for every query in this class; it must give the same text for the same target
  ''' so that separately built or deserialized instances find the same row.
  ''' </summary>
  Public MustOverride Function LockName() As String

  ''' <summary>
  ''' The implementations in this file end in CreateLockRecord, so they throw when another owner
  ''' already holds the name.
  ''' </summary>
  Public MustOverride Sub Lock(ByVal psMSSQLConnectionString As String)

  ''' <summary>
  ''' Implementations delegate to RemoveLockRecord; pbIgnoreMissingLocks set to True suppresses the
  ''' exception when no row for this name and owner exists.
  ''' </summary>
  Public MustOverride Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)

  ''' <summary>
  ''' True when a row with this LockName and this OwnerID exists; throws when more than one matches.
  ''' </summary>
  Public Function IsTargetLockedByOwner(ByVal psMSSQLConnectionString As String) As Boolean

    If Me.GetLockRecordByOwnerAndTarget(psMSSQLConnectionString) Is Nothing Then
      Return False
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' Checks for a row with this LockName under any owner; LockTime and LockDuration are not
  ''' compared, so a row whose duration has passed still counts as locked.
  ''' </summary>
  Public Function IsTargetLocked(ByVal psMSSQLConnectionString As String) As Boolean

    If Me.GetLockRecordByTarget(psMSSQLConnectionString) Is Nothing Then
      Return False
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' Returns the row held by any owner for this LockName, or Nothing when none exists, so callers
  ''' can read the holder and time.
  ''' </summary>
  Public Function GetTargetLockRecord(ByVal psMSSQLConnectionString As String) As NamedLocksRecord

    Return Me.GetLockRecordByTarget(psMSSQLConnectionString)

  End Function

  ''' <summary>
  ''' Loads every user row, selecting with no query, and parses each row's pipe-separated Identity:
  ''' field 0 is the active flag, field 1 the Windows login, field 2 the license letters. The login
  ''' comparison ignores case.
  ''' </summary>
  Protected Function SelectUserRecord(ByVal psMSSQLConnectionString As String, ByVal psWinLogin As String) As auditDAO.Records.UsersRecord

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)
    Dim roUserRecord As auditDAO.Records.UsersRecord = Nothing
    Dim roDCH As New MSSQLDataHandler(Of UsersRecord)(psMSSQLConnectionString)

    roDCH.BeginTransaction()

    Try

      Dim roResultSet As List(Of UsersRecord) = roDCH.SelectObjects(Nothing)

      If roResultSet IsNot Nothing Then
        For Each roRecord As UsersRecord In roResultSet

          With roRecord

            Dim laUserColumns() As String = Split(.Identity, "|")

            ' WinLogin is written back on every row scanned, not just the match; the other
            ' properties are set only on the matching row.
            .WinLogin = laUserColumns(1)
            If .WinLogin.ToUpper = psWinLogin.ToUpper Then
              .Active = laUserColumns(0) = "1"
              .LicenseAM = InStr(laUserColumns(2).ToUpper, "M") > 0
              Dim lnPos As Integer = InStr(laUserColumns(2).ToUpper, "E")
              .LicenseAE = lnPos > 0

              If .LicenseAE = True Then
                ' When the text after "E" is not numeric the level defaults to 1: "ME" leaves ""
                ' and "E3M" leaves "3M", and both fail IsNumeric.
                If IsNumeric(Mid(laUserColumns(2), lnPos + 1)) Then
                  ' The integer is cast to the enum without a range check, so a value such as 9 is
                  ' kept even if the enum defines no member for it.
                  .UserLevelAE = CType(CInt(Mid(laUserColumns(2), lnPos + 1)), auditDAO.Records.UserLevelAE)
                Else
                  .UserLevelAE = CType(1, auditDAO.Records.UserLevelAE)
                End If
              End If

              ' The loop does not stop at a match, so when several rows share a login the last one
              ' wins.
              roUserRecord = roRecord

            End If
          End With

        Next
      End If

      ' Commits even though the work was read-only; any failure in parsing or selecting rolls back
      ' and rethrows.
      roDCH.CommitTransaction()

    Catch ex As Exception
      roDCH.RollbackTransaction()
      Throw
    Finally
      roDCH = Nothing
    End Try

    Logging.TraceLeaveMethods(Me)

    Return roUserRecord

  End Function


  ''' <summary>
  ''' Looks up the row by name for any owner and takes one of three paths: no row inserts a new one,
  ''' a row from this owner is refreshed, and a row from another owner throws an exception naming
  ''' the holder.
  ''' </summary>
  Protected Sub CreateLockRecord(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roLock As NamedLocksRecord = Me.GetLockRecordByTarget(psMSSQLConnectionString)

    If roLock Is Nothing Then
      ' legen den Lockdatensatz an
      roLock = New NamedLocksRecord
      roLock.ID = Me.LockID
      roLock.LockName = Me.LockName
      ' Same formula as Refresh, so insert and refresh store the same duration for equal settings;
      ' example: Duration 30 with factor 1 stores 30 / 1 * 1.2 = 36.
      roLock.LockDuration = Me.Duration / Me.PerformanceFactor * 1.2
      ' Local time from Date.Now; any expiry check against this value must also use local time.
      roLock.LockTime = Date.Now
      roLock.LockUser = Me.WinUser
      roLock.OwnerID = Me.OwnerID

      moLogger.Debug("LOCK:" & Me.LockName & " - " & Me.OwnerID.ToString & " - " & Me.WinUser & " Time=" & roLock.LockTime.ToString & " Duration=" & roLock.LockDuration.ToString)

      ' A second handler and transaction, separate from the one the lookup used, performs the
      ' insert.
      Dim roLockDCH As MSSQLDataHandler(Of NamedLocksRecord) = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

      roLockDCH.BeginTransaction()

      Try
        ' den Lockdatensatz speichern
        roLockDCH.InsertObjects(New List(Of NamedLocksRecord)({roLock}))
        roLockDCH.CommitTransaction()
      Catch ex As Exception
        roLockDCH.RollbackTransaction()
        Throw
      Finally
        roLockDCH = Nothing
      End Try

    Else
      ' ein Lock ist bereits vorhanden
      ' ist es der gleiche Besitzer?
      If roLock.OwnerID.Equals((Me.OwnerID)) Then
        ' Calling Lock again with the same owner extends the existing lock rather than failing.
        Me.Refresh(psMSSQLConnectionString)
      Else
        ' When the stored login matches no user row, the message falls back to the raw login kept
        ' in LockUser.
        Dim roBesitzer As auditDAO.Records.UsersRecord = Me.SelectUserRecord(psMSSQLConnectionString, roLock.LockUser)
        Dim lsLockBesitzer As String = roLock.LockUser
        If roBesitzer IsNot Nothing Then lsLockBesitzer = roBesitzer.Name
        Throw New Exception(String.Format("INF_Das Element wird gerade von '{0}' bearbeitet.", lsLockBesitzer))
      End If
    End If

    Logging.TraceLeaveMethods(Me)

  End Sub

  ''' <summary>
  ''' Returns this owner's row for this LockName, Nothing when none exists, and throws when more
  ''' than one row matches.
  ''' </summary>
  Protected Function GetLockRecordByOwnerAndTarget(ByVal psMSSQLConnectionString As String) As NamedLocksRecord

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim retVal As NamedLocksRecord = Nothing

    Dim roLockDCH As MSSQLDataHandler(Of NamedLocksRecord) = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

    roLockDCH.BeginTransaction()

    Try

      Dim roLockQuery As Query = New Query
      roLockQuery.OrConditions.Add(New WhereCondition("name", ConditionOperators.Equal, Me.LockName))
      ' Hanging the owner condition as AndCondition on the single OR entry makes the filter read
      ' as name AND owner.
      roLockQuery.OrConditions(0).AndCondition = New WhereCondition("besitzerid", ConditionOperators.Equal, Me.OwnerID)

      ' The filter compares the owner column "besitzerid" with OwnerID; this column name must
      ' match the table.
      Dim laLockRecords As List(Of NamedLocksRecord) = roLockDCH.SelectObjects(roLockQuery)
      roLockDCH.CommitTransaction()

      If laLockRecords IsNot Nothing AndAlso laLockRecords.Count > 0 Then
        If laLockRecords.Count > 1 Then
          Throw New Exception("INF_Der Lockdatensatz ist nicht eindeutig!")
        End If
        retVal = laLockRecords(0)
      End If

    Catch ex As Exception
      roLockDCH.RollbackTransaction()
      Throw
    Finally
      roLockDCH = Nothing
    End Try

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceLeaveMethods(Me)

    Return retVal

  End Function

  ''' <summary>
  ''' Matches on name only, so it finds the row whatever its owner and whatever its age;
  ''' CreateLockRecord and IsTargetLocked depend on this owner-blind search.
  ''' </summary>
  Protected Function GetLockRecordByTarget(ByVal psMSSQLConnectionString As String) As NamedLocksRecord

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)
    Dim retVal As NamedLocksRecord = Nothing

    Dim roLockDCH As MSSQLDataHandler(Of NamedLocksRecord) = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)


    roLockDCH.BeginTransaction()

    Try
      Dim roLockQuery As Query = New Query
      roLockQuery.OrConditions.Add(New WhereCondition("name", ConditionOperators.Equal, Me.LockName))

      Dim laLockRecords As List(Of NamedLocksRecord) = roLockDCH.SelectObjects(roLockQuery)

      If laLockRecords IsNot Nothing AndAlso laLockRecords.Count > 0 Then
        ' Each LockName may have at most one row; a second one makes every name lookup throw until
        ' it is removed.
        If laLockRecords.Count > 1 Then
          Throw New Exception("INF_Der Lockdatensatz ist nicht eindeutig!")
        End If
        retVal = laLockRecords(0)
      End If
      roLockDCH.CommitTransaction()

    Catch ex As Exception
      roLockDCH.RollbackTransaction()
      Throw
    Finally
      roLockDCH = Nothing
    End Try

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceLeaveMethods(Me)

    Return retVal

  End Function

  ''' <summary>
  ''' Deletes only this owner's row. A row held by another owner counts as missing, so it either
  ''' throws or is silently skipped, depending on pbIgnoreMissingRecord.
  ''' </summary>
  Protected Sub RemoveLockRecord(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingRecord As Boolean)

    Dim roLock As NamedLocksRecord = Me.GetLockRecordByOwnerAndTarget(psMSSQLConnectionString)

    If Not roLock Is Nothing Then

      Dim roLockDCH As MSSQLDataHandler(Of NamedLocksRecord) = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

      Try

        ' Löschen der Lockinformation
        moLogger.Debug("UNLOCK:" & Me.LockName & " - " & Me.OwnerID.ToString)

        ' The transaction starts inside Try, which is why the Catch checks for a connection and a
        ' transaction before it calls RollbackTransaction.
        roLockDCH.BeginTransaction()
        roLockDCH.DeleteObjects(New NamedLocksRecord() {roLock})
        roLockDCH.CommitTransaction()

      Catch ex As Exception
        If Not roLockDCH Is Nothing _
            AndAlso Not roLockDCH.DBConnection Is Nothing _
            AndAlso Not roLockDCH.Transaction Is Nothing Then
          roLockDCH.RollbackTransaction()
        End If
        Throw
      Finally
        'set variables to nothing
        roLockDCH = Nothing
        roLock = Nothing
      End Try
    Else
      ' The message carries LockID, not LockName, even though the lookup matched by name and
      ' owner.
      If pbIgnoreMissingRecord = False Then
        Throw New Exception(String.Format("INF_Lock-Datensatz {0} ist nicht vorhanden und konnte nicht gelöscht werden!", Me.LockID.ToString))
      End If
    End If

  End Sub

  ''' <summary>
  ''' Re-stamps this owner's row with the current time and a duration recomputed from the present
  ''' Duration and PerformanceFactor, so changing either property before calling Refresh changes the
  ''' stored duration; throws when this owner holds no row.
  ''' </summary>
  Public Sub Refresh(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roLock As NamedLocksRecord = Me.GetLockRecordByOwnerAndTarget(psMSSQLConnectionString)
    If Not roLock Is Nothing Then
      ' Lockdatensatz vorhanden

      Dim roLockDcl As MSSQLDataHandler(Of NamedLocksRecord) = New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

      Try
        roLockDcl.BeginTransaction()

        ' aktualisieren der Sperre mit der neuen Zeit.
        roLock.LockTime = Date.Now
        roLock.LockDuration = Me.Duration / Me.PerformanceFactor * 1.2

        ' Änderungen zurückschreiben
        roLockDcl.UpdateObjects(New List(Of NamedLocksRecord)({roLock}))
        moLogger.Debug("RELOCK:" & Me.LockName & " - " & Me.OwnerID.ToString & " to Time=" & roLock.LockTime.ToString & " Duration=" & roLock.LockDuration.ToString)
        roLockDcl.CommitTransaction()
        roLockDcl = Nothing


      Catch ex As Exception
        If Not roLockDcl Is Nothing _
            AndAlso Not roLockDcl.DBConnection Is Nothing _
            AndAlso Not roLockDcl.Transaction Is Nothing Then
          roLockDcl.RollbackTransaction()
        End If
        Throw
      Finally
        roLockDcl = Nothing
      End Try
    Else
      Throw New Exception(String.Format("INF_Lock für Besitzer '{0}' existiert nicht.", Me.OwnerID))
    End If

    Logging.TraceLeaveMethods(Me)
  End Sub

  ''' <summary>
  ''' Every call creates a new LockID, so two instances for the same target differ in ID but share
  ''' the same LockName.
  ''' </summary>
  Sub New(ByVal poOwner As Guid,
    ByVal pdPerformanceFactor As Double,
    ByVal pdDuration As Double,
    ByVal psWinUser As String)
    _OwnerID = poOwner
    _WinUser = psWinUser
    _Duration = pdDuration
    _PerformanceFactor = pdPerformanceFactor
    _LockID = Guid.NewGuid
  End Sub
  ''' <summary>
  ''' Used by serializers; every field keeps its default until set, and PerformanceFactor must be
  ''' set before Lock because 0 breaks the duration formula.
  ''' </summary>
  Public Sub New()
  End Sub
End Class

''' <summary>
''' Claims a file: Lock first checks that no one else has the file open, then writes the lock row.
''' </summary>
<Serializable()>
Public Class ICFileLock
  Inherits ICLock
  Private _Filename As String
  Public Property Filename() As String
    Get
      Return _Filename
    End Get
    Set(ByVal value As String)
      _Filename = value
    End Set
  End Property

  Private _TargetFolder As Interchangers.Interchanger.TargetFolders
  Public Property TargetFolder() As Interchangers.Interchanger.TargetFolders
    Get
      Return _TargetFolder
    End Get
    Set(ByVal value As Interchangers.Interchanger.TargetFolders)
      _TargetFolder = value
    End Set
  End Property

  Public Overrides Function LockName() As String
    ' TargetFolder is not part of the name, so two file locks with the same Filename in different
    ' folders contend for one row.
    Return Me.GetType.Name & "|" & _Filename
  End Function

  Public Sub New(ByVal poOwner As Guid,
      ByVal peTargetFolder As Interchangers.Interchanger.TargetFolders,
      ByVal psFileThatNeedsAccess As String,
      ByVal pdPerformanceFactor As Double,
      ByVal pdLockDuration As Double,
      ByVal psWinUser As String)

    MyBase.New(poOwner,
      pdPerformanceFactor,
      pdLockDuration,
      psWinUser)

    _TargetFolder = peTargetFolder
    _Filename = psFileThatNeedsAccess

  End Sub

  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
    ' Opening with FileShare.None throws when the file is missing or already open elsewhere, so no
    ' row is written in that case; the handle is closed at once, and afterwards the row alone
    ' marks the claim.
    Using File.Open(Path.Combine(Interchangers.Interchanger.GetServerTargetPath(Me.TargetFolder), Me.Filename),
                             FileMode.Open, FileAccess.ReadWrite, FileShare.None)

    End Using
    CreateLockRecord(psMSSQLConnectionString)
  End Sub

  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Behaves like ICFileLock, except that a missing file does not stop the lock row from being
''' written.
''' </summary>
<Serializable()>
Public Class ICFileLockIfExists
    Inherits ICLock
    Private _Filename As String
    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(ByVal value As String)
            _Filename = value
        End Set
    End Property

    Private _TargetFolder As Interchangers.Interchanger.TargetFolders
    Public Property TargetFolder() As Interchangers.Interchanger.TargetFolders
        Get
            Return _TargetFolder
        End Get
        Set(ByVal value As Interchangers.Interchanger.TargetFolders)
            _TargetFolder = value
        End Set
    End Property

    Public Overrides Function LockName() As String
        ' The type name in the key differs from ICFileLock's, so the two classes do not contend
        ' for the same Filename.
        Return Me.GetType.Name & "|" & _Filename
    End Function

    Public Sub New(ByVal poOwner As Guid,
                   ByVal peTargetFolder As Interchangers.Interchanger.TargetFolders,
                   ByVal psFileThatNeedsAccess As String,
                   ByVal pdPerformanceFactor As Double,
                   ByVal pdLockDuration As Double,
                   ByVal psWinUser As String)

        MyBase.New(poOwner, pdPerformanceFactor, pdLockDuration, psWinUser)

        _TargetFolder = peTargetFolder
        _Filename = psFileThatNeedsAccess

    End Sub

    Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)

        ' Only an existing file is test-opened; if it is in use, the open throws and no row is
        ' written.
        If File.Exists(Path.Combine(Interchangers.Interchanger.GetServerTargetPath(Me.TargetFolder), Me.Filename)) Then

            Using File.Open(Path.Combine(Interchangers.Interchanger.GetServerTargetPath(Me.TargetFolder), Me.Filename),
                            FileMode.Open, FileAccess.ReadWrite, FileShare.None)

            End Using

        End If

        CreateLockRecord(psMSSQLConnectionString)

    End Sub

    Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)

        RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)

    End Sub

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Locks an arbitrary caller-chosen name, with no file or record check before the row is written.
''' </summary>
<Serializable()>
Public Class ICNamedLock
  Inherits ICLock
  Private _Name As String
  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal pVal As String)
      _Name = pVal
    End Set
  End Property

  Public Sub New(ByVal poOwner As Guid,
                 ByVal psName As String,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner,
      pdPerformanceFactor,
      pdLockDuration,
      psWinUser)

    _Name = psName

  End Sub

  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)
    Logging.TraceEnterMethods(Me)
    CreateLockRecord(psMSSQLConnectionString)
    Logging.TraceLeaveMethods(Me)
  End Sub

  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub

  Public Overrides Function LockName() As String
    ' Two named locks contend only when their Name values are equal, including case as the table's
    ' comparison treats it.
    Return Me.GetType.Name & "|" & Me.Name
  End Function

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Base for locks keyed by a record GUID; each subclass checks that its record exists before
''' writing the lock row.
''' </summary>
Public MustInherit Class ICRecordLock
  Inherits ICLock
  Private _RecordID As System.Guid
  Public Property RecordID() As System.Guid
    Get
      Return _RecordID
    End Get
    Set(ByVal Value As System.Guid)
      _RecordID = Value
    End Set
  End Property

  Public Sub New(ByVal poOwner As Guid,
                 ByVal poRecordID As Guid,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner,
      pdPerformanceFactor,
      pdLockDuration,
      psWinUser)

    _RecordID = poRecordID
  End Sub

  ''' <summary>
  ''' Searches the lock table for a row whose ID equals RecordID and returns it only when exactly
  ''' one row matches; zero or several matches give Nothing, whereas the name lookups throw on
  ''' duplicates.
  ''' </summary>
  Protected Function GetLockRecordByID(ByVal psMSSQLConnectionString As String) As NamedLocksRecord

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim retVal As NamedLocksRecord = Nothing
    Dim roLockDCH As New MSSQLDataHandler(Of NamedLocksRecord)(psMSSQLConnectionString)

    roLockDCH.BeginTransaction()

    Try
      Dim roLockQuery As Query = New Query
      roLockQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, Me.RecordID))
      Dim laLockRecords As List(Of NamedLocksRecord) = roLockDCH.SelectObjects(roLockQuery)

      If Not laLockRecords Is Nothing AndAlso laLockRecords.Count = 1 Then
        retVal = laLockRecords(0)
      End If

      roLockDCH.CommitTransaction()
    Catch ex As Exception
      roLockDCH.RollbackTransaction()
      Throw
    Finally
      roLockDCH = Nothing
    End Try

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceLeaveMethods(Me)

    Return retVal

  End Function


  Public Sub New()
  End Sub
End Class


''' <summary>
''' Locks a template record, refusing when no single template row with RecordID exists.
''' </summary>
<Serializable()>
Public Class ICTemplateRecordLock
  Inherits ICRecordLock

  Public Sub New(ByVal poOwner As Guid,
                 ByVal poRecordID As Guid,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner, poRecordID,
               pdPerformanceFactor,
               pdLockDuration,
               psWinUser)

  End Sub


  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roTemplate As TemplatesRecord = Nothing
    Dim roTemplateDCH As New MSSQLDataHandler(Of TemplatesRecord)(psMSSQLConnectionString)
    roTemplateDCH.BeginTransaction()

    Try
      Dim roTemplateQuery As Query = New Query
      roTemplateQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, Me.RecordID))
      Dim laTemplateRecords As List(Of TemplatesRecord) = roTemplateDCH.SelectObjects(roTemplateQuery)

      ' Exactly one match is required; zero or several matching rows are both treated as a deleted
      ' template.
      If Not laTemplateRecords Is Nothing AndAlso laTemplateRecords.Count = 1 Then
        roTemplate = laTemplateRecords(0)
      End If

      roTemplateDCH.CommitTransaction()
    Catch ex As Exception
      roTemplateDCH.RollbackTransaction()
      Throw
    Finally
      roTemplateDCH = Nothing
    End Try

    ' The existence check and the lock insert run in separate transactions; the exception leaves
    ' no lock row behind.
    If roTemplate Is Nothing Then
      ' Template is not longer available. Do not set any lock.
      Throw New Exception(String.Format("INF_Die Vorlage mit der ID  '{0}' wurde gelöscht.", Me.RecordID.ToString))
    Else
      Me.CreateLockRecord(psMSSQLConnectionString)
    End If

    Logging.TraceLeaveMethods(Me)

  End Sub

  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    Me.RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub

  Public Overrides Function LockName() As String
    ' The key combines the type name and RecordID, so a template lock and an assessment lock on
    ' the same GUID do not contend.
    Return Me.GetType.Name & "|" & Me.RecordID.ToString
  End Function

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Locks an assessment record after confirming that exactly one assessment row with RecordID
''' exists.
''' </summary>
<Serializable()>
Public Class ICAssessmentRecordLock
  Inherits ICRecordLock

  Public Sub New(ByVal poOwner As Guid,
                 ByVal poRecordID As Guid,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner, poRecordID,
               pdPerformanceFactor,
               pdLockDuration,
               psWinUser)

  End Sub


  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roAssessment As AssessmentsRecord = Nothing
    Dim roAssessmentDCH As New MSSQLDataHandler(Of AssessmentsRecord)(psMSSQLConnectionString)
    roAssessmentDCH.BeginTransaction()

    Try
      Dim roAssessmentQuery As Query = New Query
      roAssessmentQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, Me.RecordID))
      Dim laAssessmentRecords As List(Of AssessmentsRecord) = roAssessmentDCH.SelectObjects(roAssessmentQuery)

      If Not laAssessmentRecords Is Nothing AndAlso laAssessmentRecords.Count = 1 Then
        roAssessment = laAssessmentRecords(0)
      End If

      roAssessmentDCH.CommitTransaction()
    Catch ex As Exception
      roAssessmentDCH.RollbackTransaction()
      Throw
    Finally
      roAssessmentDCH = Nothing
    End Try

    ' A missing assessment throws before CreateLockRecord runs, so no lock row is written.
    If roAssessment Is Nothing Then
      ' Record is not longer available. Do not set any lock.
      Throw New Exception(String.Format("INF_Der Prüfungsdatensatz mit der ID  '{0}' wurde gelöscht.", Me.RecordID.ToString))
    Else
      Me.CreateLockRecord(psMSSQLConnectionString)
    End If

    Logging.TraceLeaveMethods(Me)

  End Sub
  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub
  Public Overrides Function LockName() As String
    ' Same key shape as the other record locks: type name, a pipe, then RecordID.
    Return Me.GetType.Name & "|" & Me.RecordID.ToString
  End Function

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Locks a dataset record after confirming that exactly one dataset row with RecordID exists.
''' </summary>
<Serializable()>
Public Class ICDatasetRecordLock
  Inherits ICRecordLock

  Public Sub New(ByVal poOwner As Guid,
                 ByVal poRecordID As Guid,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner, poRecordID,
               pdPerformanceFactor,
               pdLockDuration,
               psWinUser)

  End Sub


  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roDataset As DatasetsRecord = Nothing
    Dim roDatasetDCH As New MSSQLDataHandler(Of DatasetsRecord)(psMSSQLConnectionString)
    roDatasetDCH.BeginTransaction()

    Try
      Dim roDatasetQuery As Query = New Query
      roDatasetQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, Me.RecordID))
      Dim laDatasetRecords As List(Of DatasetsRecord) = roDatasetDCH.SelectObjects(roDatasetQuery)

      If Not laDatasetRecords Is Nothing AndAlso laDatasetRecords.Count = 1 Then
        roDataset = laDatasetRecords(0)
      End If

      roDatasetDCH.CommitTransaction()
    Catch ex As Exception
      roDatasetDCH.RollbackTransaction()
      Throw
    Finally
      roDatasetDCH = Nothing
    End Try

    ' When no single dataset row matches, the method throws and writes no lock row.
    If roDataset Is Nothing Then
      ' Dataset is not longer available. Do not set any lock.
      Throw New Exception(String.Format("INF_Das Datenset mit der ID  '{0}' wurde gelöscht.", Me.RecordID.ToString))
    Else
      Me.CreateLockRecord(psMSSQLConnectionString)
    End If

    Logging.TraceLeaveMethods(Me)

  End Sub

  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    Me.RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub

  Public Overrides Function LockName() As String
    Return Me.GetType.Name & "|" & Me.RecordID.ToString
  End Function

  Public Sub New()
  End Sub
End Class

''' <summary>
''' Locks an archive record after confirming that exactly one archive row with RecordID exists.
''' </summary>
<Serializable()>
Public Class ICArchiveRecordLock
  Inherits ICRecordLock

  Public Sub New(ByVal poOwner As Guid,
                 ByVal poRecordID As Guid,
                 ByVal pdPerformanceFactor As Double,
                 ByVal pdLockDuration As Double,
                 ByVal psWinUser As String)

    MyBase.New(poOwner, poRecordID,
               pdPerformanceFactor,
               pdLockDuration,
               psWinUser)

  End Sub

  Public Overrides Sub Lock(ByVal psMSSQLConnectionString As String)

    ' Logging an Eventlog und Datei ausgeben
    Logging.TraceEnterMethods(Me)

    Dim roArchive As ArchivesRecord = Nothing
    Dim roArchiveDCH As New MSSQLDataHandler(Of ArchivesRecord)(psMSSQLConnectionString)
    roArchiveDCH.BeginTransaction()

    Try
      Dim roArchiveQuery As Query = New Query
      roArchiveQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, Me.RecordID))
      Dim laArchiveRecords As List(Of ArchivesRecord) = roArchiveDCH.SelectObjects(roArchiveQuery)

      If Not laArchiveRecords Is Nothing AndAlso laArchiveRecords.Count = 1 Then
        roArchive = laArchiveRecords(0)
      End If

      roArchiveDCH.CommitTransaction()
    Catch ex As Exception
      roArchiveDCH.RollbackTransaction()
      Throw
    Finally
      roArchiveDCH = Nothing
    End Try

    ' When no single archive row matches, the method throws and writes no lock row.
    If roArchive Is Nothing Then
      ' Archive is not longer available. Do not set any lock.
      Throw New Exception(String.Format("INF_Das Archiv mit der ID  '{0}' wurde gelöscht.", Me.RecordID.ToString))
    Else
      Me.CreateLockRecord(psMSSQLConnectionString)
    End If

    Logging.TraceLeaveMethods(Me)

  End Sub

  Public Overrides Sub Unlock(ByVal psMSSQLConnectionString As String, ByVal pbIgnoreMissingLocks As Boolean)
    Me.RemoveLockRecord(psMSSQLConnectionString, pbIgnoreMissingLocks)
  End Sub

  Public Overrides Function LockName() As String
    ' The type name keeps archive locks apart from other record locks that use the same GUID.
    Return Me.GetType.Name & "|" & Me.RecordID.ToString
  End Function

  Public Sub New()
  End Sub
End Class
End Namespace
