Imports System.Data
Imports System.Data.SqlClient
Imports auditDAL.Handlers
Imports auditDAO.Queries
Imports auditDAO.Records
Imports Record = auditDAO.Records.Record
Imports Npgsql
Imports Xunit

''' <summary>
''' Integration tests for MSSQLDataHandler against the shared TestDatabase fixture. xUnit builds the
''' fixture once for this class and hands it to the constructor, so every test writes into the same
''' database and uses fresh GUIDs or names to avoid colliding with the other tests.
''' </summary>
Public Class DataHandlerTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly moDb As TestDatabase

    Public Sub New(oDb As TestDatabase)
        moDb = oDb
    End Sub

    ''' <summary>
    ''' Runs one call of the handler the way the service does: in its own transaction, committed on
    ''' success and rolled back on error.
    ''' </summary>
    Private Function Run(Of T As Record, R)(oCall As Func(Of MSSQLDataHandler(Of T), R)) As R
        ' A new handler per call gives each call its own transaction. Rows committed by one call
        ' are visible to the next, which is how the tests read back what they wrote.
        Dim oHandler As New MSSQLDataHandler(Of T)(moDb.ConnectionString)
        oHandler.BeginTransaction()
        Try
            Dim oResult = oCall(oHandler)
            oHandler.CommitTransaction()
            Return oResult
        Catch
            oHandler.RollbackTransaction()
            Throw
        End Try
    End Function

    Private Shared Function Subject(sName As String, bGroup As Boolean, oParent As Guid) As SubjectsRecord
        ' A fresh ID per record keeps inserts apart. CreateDate has whole seconds only, so it can
        ' be compared exactly after the round trip.
        Return New SubjectsRecord With {.ID = Guid.NewGuid, .Name = sName, .IsGroup = bGroup, .Parent = oParent, .CreateDate = New Date(2024, 5, 6, 7, 8, 9)}
    End Function

    <Fact>
    Public Sub InsertThenSelect_AndChainsAreORed_OrderClausesSort()
        Dim oGroup = Subject("S-Gruppe", True, Guid.Empty)
        Dim oRecords = {oGroup, Subject("S-A", False, oGroup.ID), Subject("S-B", False, oGroup.ID), Subject("S-C", False, Guid.Empty)}
        ' The four records go in with one call, and the result is the number of rows written.
        Assert.Equal(4L, Run(Of SubjectsRecord, Long)(Function(h) h.InsertObjects(oRecords)))

        ' (parent = group AND name <> S-B) OR (istgruppe = True), newest name first
        Dim oQuery As New Query
        ' And links the name condition onto the parent condition, so the two form a single OR
        ' term. Each entry in OrConditions is a separate OR term.
        Dim oChain As New WhereCondition("parent", ConditionOperators.Equal, oGroup.ID)
        oChain.And(New WhereCondition("name", ConditionOperators.NotEqual, "S-B"))
        oQuery.OrConditions.Add(oChain)
        oQuery.OrConditions.Add(New WhereCondition("istgruppe", ConditionOperators.Equal, True))
        oQuery.OrderClauses.Add(New OrderClause("name", SortTypes.Descending))
        Dim oFound = Run(Of SubjectsRecord, List(Of SubjectsRecord))(Function(h) h.SelectObjects(oQuery))

        ' Tracing the query: S-A matches the chain, S-B fails the name test, S-C has an empty
        ' parent, and S-Gruppe matches istgruppe. Sorting by name descending puts "S-Gruppe"
        ' before "S-A" because "G" > "A" at the third character.
        Assert.Equal({"S-Gruppe", "S-A"}, oFound.Select(Function(r) r.Name))
        Assert.Equal(oGroup.ID, oFound(1).Parent)
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), oFound(1).CreateDate)
        ' Description was never set, so its null column must come back as Nothing.
        Assert.Null(oFound(1).Description)
        ' Passing Nothing as the query selects the whole table, so at least the four rows inserted
        ' above are returned.
        Assert.True(Run(Of SubjectsRecord, List(Of SubjectsRecord))(Function(h) h.SelectObjects(Nothing)).Count >= 4)
    End Sub

    <Fact>
    Public Sub Update_ByRecordsAndByQuery_ConditionValuesTakeTheColumnsType()
        Dim oTask = Guid.NewGuid
        Dim oEntries = {New TimeEntriesRecord With {.ID = Guid.NewGuid, .TaskID = oTask, .Hours = 1.5},
                        New TimeEntriesRecord With {.ID = Guid.NewGuid, .TaskID = oTask, .Hours = 2}}
        Run(Of TimeEntriesRecord, Long)(Function(h) h.InsertObjects(oEntries))

        oEntries(0).Hours = 4.25
        ' Updating by record matches the row on its key, so only the first entry changes.
        Assert.Equal(1L, Run(Of TimeEntriesRecord, Long)(Function(h) h.UpdateObjects({oEntries(0)})))
        Dim oDelete As New Query
        oDelete.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, oEntries(1).ID))
        ' Updating by query sets geloescht only on the rows the OR conditions match; here that is
        ' the second entry alone.
        oDelete.ColumnNameValuePairs.Add(New ColumnNameValuePair("geloescht", True))
        Assert.Equal(1L, Run(Of TimeEntriesRecord, Long)(Function(h) h.UpdateObjects(oDelete)))

        ' As the service asks for entries not deleted: geloescht = 0 on a boolean column.
        Dim oQuery As New Query
        oQuery.OrConditions.Add(New WhereCondition("id_aufgabe", ConditionOperators.Equal, oTask).And(New WhereCondition("geloescht", ConditionOperators.Equal, 0)))
        Dim oLeft = Run(Of TimeEntriesRecord, List(Of TimeEntriesRecord))(Function(h) h.SelectObjects(oQuery))
        ' Of the two entries for oTask, the second is now marked deleted, so only the first
        ' remains, with its updated 4.25 hours.
        Assert.Equal(4.25, Assert.Single(oLeft).Hours)

        ' An enum is stored as its number and read back as the enum.
        Dim oAssessment As New AssessmentsRecord With {.ID = Guid.NewGuid, .Name = "P-" & oTask.ToString, .State = AssessmentsRecord.AssessmentState.Stopped}
        Run(Of AssessmentsRecord, Long)(Function(h) h.InsertObjects({oAssessment}))
        ' The raw column is read through the fixture, bypassing the handler, to check that the
        ' stored form is a number rather than the enum's name.
        Assert.Equal(2, CInt(moDb.Scalar("SELECT status FROM pruefungen WHERE id = @p0", oAssessment.ID)))
        Dim oByState As New Query
        ' The name is built from oTask, so it is unique to this test. The condition's enum value
        ' is compared against the numeric column.
        oByState.OrConditions.Add(New WhereCondition("name", ConditionOperators.Equal, oAssessment.Name).And(New WhereCondition("status", ConditionOperators.NotEqual, AssessmentsRecord.AssessmentState.Deleted)))
        Assert.Equal(AssessmentsRecord.AssessmentState.Stopped, Assert.Single(Run(Of AssessmentsRecord, List(Of AssessmentsRecord))(Function(h) h.SelectObjects(oByState))).State)
    End Sub

    <Fact>
    Public Sub ReadOnlyColumns_AreNeverWritten()
        ' BindingCustomer, LicenseDate and Version are expected to be read-only columns. The
        ' insert skips them, so they stay null, as the reads below assert.
        Dim oInfo As New DatabaseInfoRecord With {.ID = Guid.NewGuid, .BindingCustomer = "K1", .LicenseDate = "01.01.2024 00:00:00", .State = "BY"}
        Run(Of DatabaseInfoRecord, Long)(Function(h) h.InsertObjects({oInfo}))
        oInfo.State = "HE"
        oInfo.Version = "9"
        ' State is writable and Version is not, so this update changes State alone.
        Run(Of DatabaseInfoRecord, Long)(Function(h) h.UpdateObjects({oInfo}))
        Dim oQuery As New Query
        oQuery.ColumnNameValuePairs.Add(New ColumnNameValuePair("kundenbindung", "K2"))
        ' The query has no conditions and sets only a read-only column, so nothing is written and
        ' 0 rows are reported.
        Assert.Equal(0L, Run(Of DatabaseInfoRecord, Long)(Function(h) h.UpdateObjects(oQuery)))

        ' Only this test writes DatabaseInfoRecord rows in the freshly created database, so
        ' exactly one row exists.
        Dim oRead = Assert.Single(Run(Of DatabaseInfoRecord, List(Of DatabaseInfoRecord))(Function(h) h.SelectObjects(Nothing)))
        Assert.Equal("HE", oRead.State)
        Assert.Null(oRead.BindingCustomer)
        Assert.Null(oRead.LicenseDate)
        Assert.Null(oRead.Version)
    End Sub

    <Fact>
    Public Sub Delete_ByRecordsAndByQuery()
        Dim oGroup = Guid.NewGuid
        Run(Of UsergroupsRecord, Long)(Function(h) h.InsertObjects({New UsergroupsRecord With {.ID = oGroup, .Name = "G-" & oGroup.ToString}}))
        Dim oUsers = Enumerable.Range(1, 3).Select(Function(i) New UsersRecord With {.ID = Guid.NewGuid, .Name = "U-" & Guid.NewGuid.ToString, .Identity = "1|U|M"}).ToArray
        Run(Of UsersRecord, Long)(Function(h) h.InsertObjects(oUsers))
        Dim oLinks = oUsers.Select(Function(u) New UsergroupUserRecord With {.ID = Guid.NewGuid, .idUsergroup = oGroup, .idUser = u.ID}).ToArray
        ' The links refer to the group and the users by ID, so they are inserted after both.
        Run(Of UsergroupUserRecord, Long)(Function(h) h.InsertObjects(oLinks))

        Assert.Equal(1L, Run(Of UsergroupUserRecord, Long)(Function(h) h.DeleteObjects({oLinks(0)})))
        Dim oQuery As New Query
        oQuery.OrConditions.Add(New WhereCondition("id_benutzergruppe", ConditionOperators.Equal, oGroup))
        ' oLinks(0) is already gone, so the query on the group finds only the remaining two links.
        Assert.Equal(2L, Run(Of UsergroupUserRecord, Long)(Function(h) h.DeleteObjects(oQuery)))
        Assert.Empty(Run(Of UsergroupUserRecord, List(Of UsergroupUserRecord))(Function(h) h.SelectObjects(oQuery)))
    End Sub

    <Fact>
    Public Sub RolledBackTransaction_LeavesNothing()
        ' The handler is used directly, not through Run, so that its Transaction and DBConnection
        ' can be inspected around the rollback.
        Dim oHandler As New MSSQLDataHandler(Of UsergroupsRecord)(moDb.ConnectionString)
        Dim oGroup As New UsergroupsRecord With {.ID = Guid.NewGuid, .Name = "G-" & Guid.NewGuid.ToString}
        oHandler.BeginTransaction()
        oHandler.InsertObjects({oGroup})
        Assert.NotNull(oHandler.Transaction)
        oHandler.RollbackTransaction()

        ' After a rollback the handler no longer holds a connection.
        Assert.Null(oHandler.DBConnection)
        ' The count goes through a separate fixture connection, so it sees only committed data.
        Assert.Equal(0L, CLng(moDb.Scalar("SELECT count(*) FROM benutzergruppen WHERE id = @p0", oGroup.ID)))
    End Sub

    <Fact>
    Public Sub EncryptedColumns_AreStoredEncrypted_ReadPlain_AndQueriedByTheEncryptedValue()
        Dim oTemplate As New VendortemplatesRecord With {.ID = Guid.NewGuid, .BindingTemplate = "LG-Basis", .BindingVendor = "HV1", .Description = "Basis"}
        Run(Of VendortemplatesRecord, Long)(Function(h) h.InsertObjects({oTemplate}))

        ' Reading the raw column bypasses the handler, so it returns the stored, encrypted form of
        ' BindingTemplate.
        Dim sStored = CStr(moDb.Scalar("SELECT vorlagenbindung FROM herstellervorlagen WHERE id = @p0", oTemplate.ID))
        Assert.NotEqual("LG-Basis", sStored)
        ' Description is not encrypted and is stored exactly as written.
        Assert.Equal("Basis", moDb.Scalar("SELECT beschreibung FROM herstellervorlagen WHERE id = @p0", oTemplate.ID))

        ' The service compares binding columns with values it has encrypted itself.
        Dim oQuery As New Query
        oQuery.OrConditions.Add(New WhereCondition("vorlagenbindung", ConditionOperators.Equal, sStored))
        Dim oRead = Assert.Single(Run(Of VendortemplatesRecord, List(Of VendortemplatesRecord))(Function(h) h.SelectObjects(oQuery)))
        ' Reading through the handler decrypts both binding fields back to the values that were
        ' inserted.
        Assert.Equal("LG-Basis", oRead.BindingTemplate)
        Assert.Equal("HV1", oRead.BindingVendor)
    End Sub

    <Fact>
    Public Sub DuplicateKey_SurfacesAsSqlServersError2627()
        ' A fixed name is safe here because the fixture recreates the database on each run.
        Dim oFirst As New UsergroupsRecord With {.ID = Guid.NewGuid, .Name = "Doppelt"}
        Run(Of UsergroupsRecord, Long)(Function(h) h.InsertObjects({oFirst}))

        ' A second insert with the same name but a new ID fails. Run rolls back that insert before
        ' the exception reaches Assert.Throws.
        Dim oSameName = Assert.Throws(Of SqlException)(Sub() Run(Of UsergroupsRecord, Long)(Function(h) h.InsertObjects({New UsergroupsRecord With {.ID = Guid.NewGuid, .Name = "Doppelt"}})))
        Assert.Equal(2627, oSameName.Number)
        ' Reusing the existing ID with a different name raises the same error number as a repeated
        ' name.
        Dim oSameKey = Assert.Throws(Of SqlException)(Sub() Run(Of UsergroupsRecord, Long)(Function(h) h.InsertObjects({New UsergroupsRecord With {.ID = oFirst.ID, .Name = "Anders"}})))
        Assert.Equal(2627, oSameKey.Number)
    End Sub

    <Fact>
    Public Sub Schema_HasATableForEveryRecord()
        ' Every Record subclass in the DAO assembly is covered. The handler is built by reflection
        ' because the record type is only known at run time.
        For Each oType In GetType(Record).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Record)))
            ' oHandler is typed Object, so the calls below are late-bound. A select against a
            ' table missing from schema.sql would throw and fail the test.
            Dim oHandler = Activator.CreateInstance(GetType(MSSQLDataHandler(Of )).MakeGenericType(oType), moDb.ConnectionString)
            oHandler.BeginTransaction()
            Assert.NotNull(oHandler.SelectObjects(Nothing))
            oHandler.CommitTransaction()
        Next
    End Sub

    <Fact>
    Public Sub ServiceIsBusy_WhenTheQueuedWorkExceedsTheMaximumDuration()
        ' Called as Interchanger.BusyOnInsertIntoRequestQueue calls it.
        Dim IsBusy = Function(oId As Guid, nDuration As Double) As Boolean
                         Using oConnection As New NpgsqlConnection(moDb.ConnectionString)
                             oConnection.Open()
                             Using oCommand As New NpgsqlCommand("spServiceIsBusy", oConnection) With {.CommandType = CommandType.StoredProcedure}
                                 ' The stored procedure is called directly through Npgsql. These
                                 ' tuples supply its inputs, including a maximum request duration
                                 ' of 10.
                                 For Each oParameter In {("@poRequestId", CObj(oId)), ("@psRequestType", "Test"), ("@pfRequestDuration", nDuration),
                                                         ("@pfRequestLoad", 1.0), ("@pfMaxRequestDuration", 10.0), ("@pfDurationBeforeBusy", 40.0)}
                                     oCommand.Parameters.AddWithValue(oParameter.Item1, oParameter.Item2)
                                 Next
                                 oCommand.Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pbReturnValue", .Direction = ParameterDirection.Output, .DbType = DbType.Boolean})
                                 oCommand.ExecuteNonQuery()
                                 ' The output parameter holds the busy answer only after
                                 ' ExecuteNonQuery has run.
                                 Return CBool(oCommand.Parameters("@pbReturnValue").Value)
                             End Using
                         End Using
                     End Function
        Dim oFirst = Guid.NewGuid
        Assert.False(IsBusy(oFirst, 6))
        ' Both requests have a duration of 6. The first, on an empty queue, is not busy; the
        ' second, added while the first is still queued, is expected to be busy.
        Assert.True(IsBusy(Guid.NewGuid, 6))
        moDb.Scalar("delete FROM requestqueue where id  = @p0", oFirst)
        ' The count covers the whole requestqueue table, so this check depends on no other test
        ' writing to it.
        Assert.Equal(1L, CLng(moDb.Scalar("SELECT count(*) FROM requestqueue")))
    End Sub

End Class
