Imports ICSharpCode.SharpZipLib.Zip
Imports NLog
Imports ServiceInterchanger.Interchangers.Common

Namespace Net.Simple.Posts

  ''' <summary>
  ''' Binds the generic DAOCreate base to DatasetsRecord; besides the record type, this class only
  ''' supplies the cost figures, logger and action key below.
  ''' </summary>
  Public Class DAOCreateDatasets : Inherits DAOCreate(Of auditDAO.Records.DatasetsRecord)

#Region "Fields - constants"

    ''' <summary>
    ''' One NLog logger per class, created once when the type loads. GetCurrentClassLogger names it
    ''' after this class, so messages written through the moLogger override are tagged with
    ''' DAOCreateDatasets rather than the generic base.
    ''' </summary>
    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    ''' <summary>
    ''' Fixed figure that ignores the request. In this file creates use 0.15, deletes 0.01, most
    ''' reads 0.001 and updates 0.001 to 0.06, so a create is rated 150 times a plain read.
    ''' </summary>
    Public Overrides Function RequestDuration() As Double
      Return 0.15
    End Function

    ''' <summary>
    ''' Constant load figure of 0.01. Only the plan, appointment, label and template updates (0.02),
    ''' the user read (0.02) and the user update (0.04) are set higher.
    ''' </summary>
    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    ''' <summary>
    ''' Returns False, as does every class in this file.
    ''' </summary>
    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    ''' <summary>
    ''' The key is a string literal equal to the class name. It does not follow a rename of the
    ''' class, so both must be changed together.
    ''' </summary>
    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOCreateDatasets"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Same pattern as DAOCreateDatasets, but on the DAORead base and with a much lower duration
  ''' figure.
  ''' </summary>
  Public Class DAOReadDatasets : Inherits DAORead(Of auditDAO.Records.DatasetsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadDatasets"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Update binding for DatasetsRecord. It adds a GetLockChain overload that the other dataset
  ''' classes lack.
  ''' </summary>
  Public Class DAOUpdateDatasets : Inherits DAOUpdate(Of auditDAO.Records.DatasetsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

#End Region

#Region "member merhods"

    ''' <summary>
    ''' Builds a fresh chain owned by poLockOwner that holds exactly one lock, on the dataset record
    ''' poRecordID. It is declared Overloads, so it adds this four-argument signature beside any
    ''' inherited GetLockChain rather than replacing it.
    ''' </summary>
    Public Overloads Function GetLockChain(ByVal poLockOwner As System.Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poRecordID As System.Guid) As ICLockChain
      Dim loLockChain As New ICLockChain(poLockOwner)
      ' Locks are added through the chain's own Locks property rather than a separate list, so the
      ' returned chain is the one that carries them.
      Dim loLockChainCollection As List(Of ICLock) = loLockChain.Locks

      ' The lock takes its owner from loLockChain.OwnerID rather than poLockOwner, which keeps the
      ' lock and chain owners identical. The global PerformanceFactor, the requested pdDuration
      ' and the Windows user are passed through unchanged.
      loLockChainCollection.Add(New ICDatasetRecordLock(loLockChain.OwnerID, poRecordID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
      Return loLockChain

    End Function

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdateDatasets"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Delete binding for DatasetsRecord, with both figures at 0.01.
  ''' </summary>
  Public Class DAODeleteDatasets : Inherits DAODelete(Of auditDAO.Records.DatasetsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.01
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAODeleteDatasets"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' The Plans classes repeat the dataset pattern for PlansRecord. Only the update class differs,
  ''' with higher figures and no lock chain overload.
  ''' </summary>
  Public Class DAOCreatePlans : Inherits DAOCreate(Of auditDAO.Records.PlansRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.15
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOCreatePlans"
      End Get
    End Property

#End Region

  End Class

  Public Class DAOReadPlans : Inherits DAORead(Of auditDAO.Records.PlansRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadPlans"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Update for PlansRecord rated 0.03 and 0.02. Unlike the dataset and appointment updates, it
  ''' defines no GetLockChain overload.
  ''' </summary>
  Public Class DAOUpdatePlans : Inherits DAOUpdate(Of auditDAO.Records.PlansRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.03
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.02
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdatePlans"
      End Get
    End Property

#End Region

  End Class

  Public Class DAODeletePlans : Inherits DAODelete(Of auditDAO.Records.PlansRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.01
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAODeletePlans"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' The Appointment classes follow the dataset pattern with AppointmentsRecord.
  ''' </summary>
  Public Class DAOCreateAppointments : Inherits DAOCreate(Of auditDAO.Records.AppointmentsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.15
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOCreateAppointments"
      End Get
    End Property

#End Region

  End Class

  Public Class DAOReadAppointments : Inherits DAORead(Of auditDAO.Records.AppointmentsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadAppointments"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Update for AppointmentsRecord with the higher 0.03 and 0.02 figures, plus its own lock chain
  ''' overload.
  ''' </summary>
  Public Class DAOUpdateAppointments : Inherits DAOUpdate(Of auditDAO.Records.AppointmentsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.03
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.02
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

#End Region

#Region "member methods"

    ''' <summary>
    ''' Same shape as the dataset chain: one new chain holding one ICAppointmentRecordLock on
    ''' poAppointmentID, with the owner taken from the chain.
    ''' </summary>
    Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poAppointmentID As System.Guid) As ICLockChain
      Dim loLockChain As New ICLockChain(poLockOwner)
      Dim loLockChainCollection As List(Of ICLock) = loLockChain.Locks

      loLockChainCollection.Add(New ICAppointmentRecordLock(loLockChain.OwnerID, poAppointmentID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
      Return loLockChain

    End Function

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdateAppointments"
      End Get
    End Property

#End Region

  End Class

  Public Class DAODeleteAppointments : Inherits DAODelete(Of auditDAO.Records.AppointmentsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.01
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAODeleteAppointments"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Labels have only read and update classes in this file.
  ''' </summary>
  Public Class DAOReadAppointmentLabels : Inherits DAORead(Of auditDAO.Records.AppointmentLabelsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadAppointmentLabels"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Update for labels, with no lock chain overload.
  ''' </summary>
  Public Class DAOUpdateAppointmentLabels : Inherits DAOUpdate(Of auditDAO.Records.AppointmentLabelsRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.03
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.02
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdateAppointmentLabels"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Templates have read and update classes only.
  ''' </summary>
  Public Class DAOReadTemplates : Inherits DAORead(Of auditDAO.Records.TemplatesRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadTemplates"
      End Get
    End Property

#End Region

  End Class

  Public Class DAOUpdateTemplates : Inherits DAOUpdate(Of auditDAO.Records.TemplatesRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.03
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.02
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds a chain with two locks in a fixed order: the template record poTemplateGuid first,
    ''' then the template file in TemplatesFolder, whose name GetTemplateFilename derives from the
    ''' same Guid. Both locks share the chain owner, duration and user, so one chain covers the
    ''' record and its file together.
    ''' </summary>
    Public Overloads Function GetLockChain(ByVal poLockOwner As Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poTemplateGuid As Guid) As ICLockChain
      Dim loLockChain As New ICLockChain(poLockOwner)
      Dim loLockChainCollection As List(Of ICLock) = loLockChain.Locks

      loLockChainCollection.Add(New ICTemplateRecordLock(loLockChain.OwnerID, poTemplateGuid, Interchanger.PerformanceFactor, pdDuration, psWinUser))
      loLockChainCollection.Add(New ICFileLock(loLockChain.OwnerID, Interchanger.TargetFolders.TemplatesFolder, GetTemplateFilename(poTemplateGuid), Interchanger.PerformanceFactor, pdDuration, psWinUser))
      Return loLockChain

    End Function

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdateTemplates"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Declares no logger field and does not override moLogger, so logging here goes through the
  ''' inherited moLogger. It replaces the base read with its own query handling.
  ''' </summary>
  Public Class DAOReadUsers : Inherits DAORead(Of auditDAO.Records.UsersRecord)

#Region "implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.003
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.02
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadUsers"
      End Get
    End Property
    ''' <summary>
    ''' Expects the request XML to hold a Query, and serves only a query with exactly one OR
    ''' condition; any other count returns Nothing without opening a data handler. A WINLOGIN
    ''' condition loads every user and filters by login in memory. An ACTIVE condition loads every
    ''' user and keeps the active ones, without reading the condition's value. Any other single
    ''' condition goes to SelectObjects unchanged.
    ''' </summary>
    Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
      TraceEnterMethods(Me)

      Dim lsResultXML As String = Nothing
      Dim loQuery As auditDAO.Queries.Query = StringToObject(psRequestObjectXML, GetType(auditDAO.Queries.Query), InterchangerNET.DeSerializationType.XML)

      If loQuery.OrConditions.Count = 1 Then
        Dim loDataHandler As New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsersRecord)(Interchanger.MSSQLConnectionString)
        ' The selection runs inside a transaction. Any exception in the Try, including one raised
        ' by buildUserRecords, triggers RollbackTransaction and is rethrown to the caller.
        loDataHandler.BeginTransaction()
        Try
          Dim lsWinLogin As String = "", lbVerbose As Boolean = False
          Dim loUsers As New List(Of auditDAO.Records.UsersRecord)

          ' Column names are compared upper-cased, so "WinLogin" and "winlogin" both take this
          ' branch.
          If loQuery.OrConditions(0).ColumnName.ToUpper = "WINLOGIN" Then
            lsWinLogin = loQuery.OrConditions(0).Value.ToString
            ' Passing Nothing as the query fetches every row, because the login is matched only
            ' after Identity is decoded rather than in SQL.
            loUsers = loDataHandler.SelectObjects(Nothing)
          ElseIf loQuery.OrConditions(0).ColumnName.ToUpper = "ACTIVE" Then
            lbVerbose = True
            loUsers = loDataHandler.SelectObjects(Nothing)
          Else
            ' Any other column reaches the database as a normal filter. buildUserRecords then
            ' receives an empty login and False, so it keeps every returned row.
            loUsers = loDataHandler.SelectObjects(loQuery)
          End If
          loDataHandler.CommitTransaction()

          ' If SelectObjects returns Nothing, lsResultXML stays Nothing; an empty list still
          ' produces serialized XML.
          If loUsers IsNot Nothing Then
            lsResultXML = buildUserRecords(loUsers, lsWinLogin, lbVerbose)
          End If

        Catch loEx As Exception
          loDataHandler.RollbackTransaction()
          Throw
        Finally
          loDataHandler = Nothing
          TraceLeaveMethods(Me)
        End Try
      End If

      Return lsResultXML

    End Function

    ''' <summary>
    ''' Decodes each record's Identity string, shaped "active|login|licences", into Active,
    ''' WinLogin, LicenseAM, LicenseAE and UserLevelAE, then filters the records. For example,
    ''' "1|user1|ME3" gives Active True, WinLogin "user1" and LicenseAM True; "E" is found at
    ''' position 2, Mid from position 3 is "3", so UserLevelAE is 3. Identity needs at least three
    ''' pipe-separated parts, or indexing Parts throws.
    ''' </summary>
    Private Overloads Function buildUserRecords(ByVal poRL As List(Of auditDAO.Records.UsersRecord), ByVal psWinLogin As String, ByVal pbIsActive As Boolean) As String
      Dim loRecList As New List(Of auditDAO.Records.UsersRecord)

      For Each loRecord As auditDAO.Records.UsersRecord In poRL
        With loRecord
          ' Split keeps empty parts, so "0||" still yields three elements: inactive, an empty
          ' login and no licences.
          Dim Parts() As String = Split(.Identity, "|")

          ' READ ONLY discretional Identity properties
          .Active = Parts(0) = "1"
          .WinLogin = Parts(1)

          ' An "M" anywhere in the licence part, in either case, sets LicenseAM.
          .LicenseAM = InStr(Parts(2).ToUpper, "M") > 0
          ' InStr is 1-based and returns 0 when the letter is absent, so p > 0 means an "E"
          ' exists.
          Dim p As Integer = InStr(Parts(2).ToUpper, "E")
          .LicenseAE = p > 0
          If .LicenseAE Then
            ' Everything after the first E must be numeric. "E3" gives 3, while "E", "E3M" or "EM"
            ' fall back to Standard, because Mid returns "" or a non-number. With no E at all,
            ' UserLevelAE keeps the value it was loaded with.
            If IsNumeric(Mid(Parts(2), p + 1)) Then
              .UserLevelAE = CInt(Mid(Parts(2), p + 1))
            Else
              .UserLevelAE = auditDAO.Records.UserLevelAE.Standard
            End If
          End If

          ' ======================================================

          If .Active And pbIsActive Then
            ' In ACTIVE mode, where pbIsActive is True, every active record is kept.
            loRecList.Add(loRecord)
            moLogger.Debug("buildUserRecords: {0}-{1}", loRecord.Name, loRecord.Active.ToString)
          Else
            ' In login mode the comparison ignores case and only the first match is kept. The loop
            ' then stops, so later records are never decoded. In ACTIVE mode, inactive records
            ' arrive here with an empty login and are dropped.
            If Not String.IsNullOrWhiteSpace(psWinLogin) AndAlso .WinLogin.ToUpper = psWinLogin.ToUpper Then
              loRecList.Add(loRecord)
              Exit For
            ElseIf String.IsNullOrWhiteSpace(psWinLogin) AndAlso pbIsActive = False Then
              loRecList.Add(loRecord)
            End If
          End If

        End With
      Next

      ' Serializes the filtered list to XML; when nothing matches, an empty list is serialized.
      Return ObjectToString(loRecList, InterchangerNET.DeSerializationType.XML)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Update for UsersRecord that rebuilds Identity before saving and exposes a user lock chain.
  ''' </summary>
  Public Class DAOUpdateUsers : Inherits DAOUpdate(Of auditDAO.Records.UsersRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region
#Region "Implementing existing members"

    ''' <summary>
    ''' 0.06 and 0.04 are the highest figures in this file.
    ''' </summary>
    Public Overrides Function RequestDuration() As Double
      Return 0.06
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.04
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOUpdateUsers"
      End Get
    End Property

    ''' <summary>
    ''' Expects a serialized List of UsersRecord. Each record's ModifyDate is set to local
    ''' DateTime.Now, and its Identity is rebuilt from Active, WinLogin and the licence flags, the
    ''' reverse of DAOReadUsers.buildUserRecords. The whole list is then written by one
    ''' UpdateObjects call in a single transaction, and the count the handler reports is returned as
    ''' text.
    ''' </summary>
    Public Overrides Function BuildResponseObjOnRequestObj(ByVal psRequestObjectXML As String) As String
      TraceEnterMethods(Me)

      Dim lsResultXML As String = "0"
      Dim loUpdateObjects As List(Of auditDAO.Records.UsersRecord) = StringToObject(psRequestObjectXML, GetType(List(Of auditDAO.Records.UsersRecord)), InterchangerNET.DeSerializationType.XML)

      Dim loDataHandler As New auditDAL.Handlers.MSSQLDataHandler(Of auditDAO.Records.UsersRecord)(Interchanger.MSSQLConnectionString)
      loDataHandler.BeginTransaction()
      Try
        Dim lnUpdatedCount As Long

        For Each loRecord As auditDAO.Records.UsersRecord In loUpdateObjects
          With loRecord
            .ModifyDate = DateTime.Now
            ' For example, Active True, WinLogin "user1", LicenseAM True and LicenseAE True at
            ' level 3 give "1|user1|ME3". Without AE the result is "1|user1|M", and an inactive
            ' user with no licences gives "0|user1|". M is written before E so that the reader's
            ' Mid after E sees only the level digits.
            .Identity = IIf(.Active, "1", "0").ToString & "|" & .WinLogin &
            "|" & IIf(.LicenseAM, "M", "").ToString &
            IIf(.LicenseAE, "E" & CInt(.UserLevelAE), "").ToString
          End With
        Next

        lnUpdatedCount = loDataHandler.UpdateObjects(loUpdateObjects)
        loDataHandler.CommitTransaction()
        lsResultXML = lnUpdatedCount.ToString

        ' logging
        If loUpdateObjects.Count > 0 Then
          moLogger.Info("BuildResponseObjOnRequestObj: Usersrecord '{0}' UPDATED", loUpdateObjects(0).WinLogin)
        End If

      Catch loEx As Exception
        loDataHandler.RollbackTransaction()
        Throw
      Finally
        loDataHandler = Nothing
        TraceLeaveMethods(Me)
      End Try

      Return lsResultXML

    End Function

#End Region

#Region "Member Methods"

    ''' <summary>
    ''' Adds one ICUserRecordLock on the Guid passed as poGroupID, owned by the chain's OwnerID. It
    ''' has no access modifier, so VB makes it Public.
    ''' </summary>
    Overloads Function GetLockChain(ByVal poLockOwner As System.Guid, ByVal psWinUser As String, ByVal pdDuration As Double, ByVal poGroupID As System.Guid) As ICLockChain
      Dim loLockChain As New ICLockChain(poLockOwner)
      Dim loLockChainCollection As List(Of ICLock) = loLockChain.Locks

      loLockChainCollection.Add(New ICUserRecordLock(loLockChain.OwnerID, poGroupID, Interchanger.PerformanceFactor, pdDuration, psWinUser))
      Return loLockChain
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Read-only binding for VendortemplateUserRecord, using the standard read figures.
  ''' </summary>
  Public Class DAOReadUserVendortemplates : Inherits DAORead(Of auditDAO.Records.VendortemplateUserRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadUserVendortemplates"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Read-only binding for UsergroupUserRecord.
  ''' </summary>
  Public Class DAOReadUserUserGroups : Inherits DAORead(Of auditDAO.Records.UsergroupUserRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.001
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAOReadUserUserGroups"
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Delete binding on UsersRecord. Apart from its key it matches the other delete classes, and
  ''' nothing in this class filters by Active.
  ''' </summary>
  Public Class DAODeleteInactiveUsers : Inherits DAODelete(Of auditDAO.Records.UsersRecord)

#Region "Fields - constants"

    Private Shared _moLogger As Logger = NLog.LogManager.GetCurrentClassLogger

#End Region

#Region "Implementing existing members"

    Public Overrides Function RequestDuration() As Double
      Return 0.01
    End Function

    Public Overrides Function RequestLoad() As Double
      Return 0.01
    End Function

    Public Overrides Function CanThrowBusyInfo() As Boolean
      Return False
    End Function

    Protected Overrides ReadOnly Property moLogger As Logger
      Get
        Return _moLogger
      End Get
    End Property

    Public Overrides ReadOnly Property ActionKey As String
      Get
        Return "DAODeleteInactiveUsers"
      End Get
    End Property

#End Region

  End Class

End Namespace
