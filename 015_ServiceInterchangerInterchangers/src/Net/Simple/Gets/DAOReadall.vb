' Serves read-all requests, where each concrete class returns every row of one record type, in a
' fixed sort order where one is set. The generic base DAOReadAll(Of T) does the work in
' BuildResponseData. It opens an MSSQL data handler on Interchanger.MSSQLConnectionString, selects
' inside a transaction with the protected OrderBy query and commits before returning the list; on
' failure it rolls back and rethrows. Subclasses supply only their ActionKey, their own shared
' logger, the duration and load hints and, in an optional constructor, the OrderBy clauses.
' DAOReadAllUsers replaces BuildResponseData to also unpack each user's Identity field, and the
' base also offers a client-side SendRequest that returns the typed list.
Imports System.Collections.Generic
Imports auditDAO
Imports auditDAO.Records
Imports auditDAO.Queries
Imports auditDAL.Handlers
Imports ASCommon


Namespace Net.Simple.Gets

    ''' <summary>
    ''' Returns all absence reasons, sorted by grund.
    ''' </summary>
    Public Class DAOReadAllAbsenceReasons
        Inherits DAOReadAll(Of AbsenceReasonsRecord)

        ''' <summary>
        ''' GetCurrentClassLogger names the logger after the declaring class, so each subclass logs
        ''' under its own name; the moLogger override hands this shared instance to the base class.
        ''' </summary>
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllAbsenceReasons"
            End Get
        End Property

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        ''' <summary>
        ''' Duration and load hints read by the base class; every read-all here reports 0.5 and
        ''' 0.01, except DAOReadAllUsers and DAOReadAllAssessmentUser with 1.0 and 0.02.
        ''' </summary>
        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        ''' <summary>
        ''' False for every class in this file.
        ''' </summary>
        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' A single sort clause, grund ascending. Classes without a constructor keep OrderBy at
        ''' Nothing, and that Nothing is what SelectObjects receives.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "grund",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class
    ''' <summary>
    ''' Returns all appointment labels in listindex order.
    ''' </summary>
    Public Class DAOReadAllAppointmentLabels
        Inherits DAOReadAll(Of AppointmentLabelsRecord)

        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property


        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllAppointmentLabels"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' listindex ascending, so the label with the lowest listindex comes first; rows with equal
        ''' listindex have no further clause.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "listindex",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class
    ''' <summary>
    ''' Has no constructor, so OrderBy stays Nothing for this read.
    ''' </summary>
    Public Class DAOReadAllTimeEntries
        Inherits DAOReadAll(Of TimeEntriesRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllTimeEntries"
            End Get
        End Property

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all archives, with a two-level sort set in the constructor.
    ''' </summary>
    Public Class DAOReadAllArchives
        Inherits DAOReadAll(Of ArchivesRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllArchives"
            End Get
        End Property

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The clauses apply in sequence: rows with higher istgruppe values come first, and within
        ''' equal istgruppe rows are sorted by name ascending.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "istgruppe",
                            .SortType = SortTypes.Descending
                        },
                        New OrderClause With {
                            .ColumnName = "name",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class

    ''' <summary>
    ''' Has no constructor, so system infos are selected with OrderBy left at Nothing.
    ''' </summary>
    Public Class DAOReadAllSystemInfos
        Inherits DAOReadAll(Of SysteminfosRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllSystemInfos"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Same shape as the other read-alls but with the doubled hints 1.0 and 0.02, and no sort
    ''' order.
    ''' </summary>
    Public Class DAOReadAllAssessmentUser
        Inherits DAOReadAll(Of AssessmentUserRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllAssessmentUser"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 1.0
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.02
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all appointments sorted by typ.
    ''' </summary>
    Public Class DAOReadAllAppointments
        Inherits DAOReadAll(Of AppointmentsRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllAppointments"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' typ ascending only; rows with equal typ have no further clause.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "typ",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class
    ''' <summary>
    ''' Despite the Read name, it goes through the read-all base and answers with a List(Of
    ''' ServiceInfoRecord), not a single record.
    ''' </summary>
    Public Class DAOReadServiceInfo
        Inherits DAOReadAll(Of ServiceInfoRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadServiceInfo"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all datasets with the same two-level order as archives and subjects.
    ''' </summary>
    Public Class DAOReadAllDatasets
        Inherits DAOReadAll(Of DatasetsRecord)

        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllDatasets"
            End Get
        End Property

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' istgruppe descending first, then name ascending within each istgruppe value.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "istgruppe",
                            .SortType = SortTypes.Descending
                        },
                        New OrderClause With {
                            .ColumnName = "name",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class

    ''' <summary>
    ''' Returns all user groups; with no constructor, OrderBy stays Nothing.
    ''' </summary>
    Public Class DAOReadAllUsergroups
        Inherits DAOReadAll(Of UsergroupsRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllUsergroups"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all VendortemplatesRecord rows, with no sort order set.
    ''' </summary>
    Public Class DAOReadAllVendortemplates
        Inherits DAOReadAll(Of VendortemplatesRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                ' The key that the manager sends for this read; it is part of the wire protocol.
                Return "DAOCreateDocumenttemplateRecord"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Like DAOReadServiceInfo, the response is a list built by the read-all base, here of
    ''' DatabaseInfoRecord.
    ''' </summary>
    Public Class DAOReadDatabaseInfo
        Inherits DAOReadAll(Of DatabaseInfoRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadDatabaseInfo"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all assessments, with OrderBy left at Nothing.
    ''' </summary>
    Public Class DAOReadAllAssessments
        Inherits DAOReadAll(Of AssessmentsRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllAssessments"
            End Get
        End Property

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Returns all plans, with OrderBy left at Nothing.
    ''' </summary>
    Public Class DAOReadAllPlans
        Inherits DAOReadAll(Of PlansRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllPlans"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Returns all subjects with the istgruppe-then-name order used for archives and datasets.
    ''' </summary>
    Public Class DAOReadAllSubjects
        Inherits DAOReadAll(Of SubjectsRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllSubjects"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Higher istgruppe values first, then name ascending among rows that share an istgruppe
        ''' value.
        ''' </summary>
        Public Sub New()
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "istgruppe",
                            .SortType = SortTypes.Descending
                        },
                        New OrderClause With {
                            .ColumnName = "name",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub
    End Class
    ''' <summary>
    ''' Returns all templates sorted by name, identity column and version.
    ''' </summary>
    Public Class DAOReadAllTemplates
        Inherits DAOReadAll(Of TemplatesRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllTemplates"
            End Get
        End Property

        Public Sub New()
            ' Three ascending clauses in order name, identitaet, version; rows (B,1,2), (A,1,2)
            ' and (A,1,1) come back as (A,1,1), (A,1,2), (B,1,2), so the versions of one template
            ' sit together in rising order.
            OrderBy = New Query With {
                    .OrderClauses = New List(Of OrderClause) From {
                        New OrderClause With {
                            .ColumnName = "name",
                            .SortType = SortTypes.Ascending
                        },
                        New OrderClause With {
                            .ColumnName = "identitaet",
                            .SortType = SortTypes.Ascending
                        },
                        New OrderClause With {
                            .ColumnName = "version",
                            .SortType = SortTypes.Ascending
                        }
                    }
                }
        End Sub

        Public Overrides Function RequestDuration() As Double
            Return 0.5
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.01
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Does not use OrderBy; its own BuildResponseData selects with Nothing and then fills the
    ''' derived user fields.
    ''' </summary>
    Public Class DAOReadAllUsers
        Inherits DAOReadAll(Of UsersRecord)
        Shared _moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Protected Overrides ReadOnly Property moLogger As NLog.Logger
            Get
                Return _moLogger
            End Get
        End Property

        Public Overrides ReadOnly Property ActionKey As String
            Get
                Return "DAOReadAllUsers"
            End Get
        End Property

        Public Overrides Function RequestDuration() As Double
            Return 1.0
        End Function

        Public Overrides Function RequestLoad() As Double
            Return 0.02
        End Function

        Public Overrides Function CanThrowBusyInfo() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' reads users, and cares about transaction
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function BuildResponseData() As Object
            Logging.TraceEnterMethods(Me)
            ' Same handler and transaction pattern as DAOReadAll.BuildResponseData, but the commit
            ' comes straight after the select, so the parsing loop below runs after the
            ' transaction has ended.
            Dim loUserhandler As New MSSQLDataHandler(Of UsersRecord)(Interchanger.MSSQLConnectionString)
            loUserhandler.BeginTransaction()
            Dim loUsers As List(Of UsersRecord) = Nothing

            Try
                loUsers = loUserhandler.SelectObjects(Nothing)
                loUserhandler.CommitTransaction()

                For Each loRecord As UsersRecord In loUsers
                    Dim lsIdentity() As String = Split(loRecord.Identity, "|")
                    loRecord.Active = lsIdentity(0) = "1"
                    loRecord.WinLogin = lsIdentity(1)
                    ' ToUpper lets lower-case m and e count too; InStr is 1-based and returns 0
                    ' when the letter is missing, which makes the flag False.
                    loRecord.LicenseAM = InStr(lsIdentity(2).ToUpper, "M") > 0
                    Dim liIdxAE As Integer = InStr(lsIdentity(2).ToUpper, "E")
                    loRecord.LicenseAE = liIdxAE > 0
                    If loRecord.LicenseAE Then
                        ' Everything after the E must be numeric: "E2M" leaves "2M" and a trailing
                        ' "E" leaves "", and both fall back to Standard. When no E is present,
                        ' UserLevelAE is not assigned here.
                        If IsNumeric(Mid(lsIdentity(2), liIdxAE + 1)) Then
                            loRecord.UserLevelAE = CType(CInt(Mid(lsIdentity(2), liIdxAE + 1)), UserLevelAE)
                        Else
                            loRecord.UserLevelAE = UserLevelAE.Standard
                        End If

                    End If
                Next

                ' The value is captured before the Finally clears loUsers, so the caller still
                ' receives the list.
                Return loUsers

            Catch ex As Exception
                loUserhandler.RollbackTransaction()
                Throw
            Finally
                loUsers = Nothing
                loUserhandler = Nothing

                Logging.TraceLeaveMethods(Me)
            End Try

        End Function
    End Class

    ''' <summary>
    ''' Generic base where T is the record type read. Subclasses set OrderBy in their constructor,
    ''' so it is in place before any request calls BuildResponseData.
    ''' </summary>
    Public MustInherit Class DAOReadAll(Of T As Record)
        Inherits InterchangerNETGet

        ''' <summary>
        ''' Nothing by default; BuildResponseData passes it to SelectObjects as it stands.
        ''' </summary>
        Protected OrderBy As Query = Nothing

        Public Overrides Function BuildResponseData() As Object

            Logging.TraceEnterMethods(Me)
            ' A new handler for each call. BeginTransaction sits before the Try, so a failure
            ' there propagates without a rollback.
            Dim loDataHandler As New MSSQLDataHandler(Of T)(Interchanger.MSSQLConnectionString)
            loDataHandler.BeginTransaction()
            Try
                Dim loReturn As List(Of T) = loDataHandler.SelectObjects(OrderBy)
                loDataHandler.CommitTransaction()
                ' Assigning to the function name sets the return value; execution then passes the
                ' Finally and reaches the trace line.
                BuildResponseData = loReturn
            Catch ex As Exception
                loDataHandler.RollbackTransaction()
                Throw
            Finally
                loDataHandler = Nothing
            End Try
            ' Placed after the Try, so the leave trace is written only when the read succeeds; a
            ' rethrown error skips it.
            Logging.TraceLeaveMethods(Me)
        End Function


        ''' <summary>
        ''' Client side: asks the base SendRequest for a List(Of T) and casts the Object it returns,
        ''' which throws InvalidCastException if anything else comes back. Overloads adds this
        ''' parameterless form beside the inherited one.
        ''' </summary>
        Public Overloads Function SendRequest() As List(Of T)
            Dim loReturn As List(Of T) = CType(SendRequest(GetType(List(Of T))), List(Of T))

            Return loReturn
        End Function

    End Class

End Namespace
