Imports System.Net
Imports System.Threading.Tasks
Imports auditDAO.Queries
Imports auditDAO.Records
Imports Npgsql
Imports ServiceInterchanger
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Files.Gets
Imports ServiceInterchanger.Interchangers.Net.Complex
Imports ServiceInterchanger.Interchangers.Net.Simple.Gets
Imports ServiceInterchanger.Interchangers.Net.Simple.Posts
Imports Xunit

<Collection("service")>
Public Class ServiceTests

    ''' <summary>
    ''' This is the one fixture shared by the whole collection, so the database keeps rows from
    ''' other tests; names and IDs below are made unique per test.
    ''' </summary>
    Private ReadOnly moFixture As ServiceFixture

    Public Sub New(oFixture As ServiceFixture)
        moFixture = oFixture
    End Sub

    ''' <summary>
    ''' Sends a raw GET and returns the body, or the decoded status description of an error reply.
    ''' </summary>
    Private Function RawGet(sQuery As String) As String
        ' Only protocol errors, where the server sent a status reply, become text. Connection
        ' failures still throw.
        Try
            Return New WebClient().DownloadString(moFixture.Prefix & sQuery)
        Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
            Dim oResponse = CType(ex.Response, HttpWebResponse)
            ' The numeric code comes first and the description is HTML-decoded, so tests can match
            ' text such as "404 ERR_...".
            Return CInt(oResponse.StatusCode) & " " & WebUtility.HtmlDecode(oResponse.StatusDescription)
        End Try
    End Function

    ''' <summary>
    ''' Builds the parameters that every action's base checks read: client type and version, the
    ''' client time as dd.MM.yyyy HH:mm:ss, the login and the interchanger version.
    ''' </summary>
    Private Shared Function BaseQuery(sAction As String, dClientTime As Date, sICVersion As String) As String
        Return "?req=NONE&resp=NONE&action=" & sAction & "&clienttype=1&clientversion=1.0&clientdatetime=" &
               dClientTime.ToString("dd.MM.yyyy HH:mm:ss") & "&winuser=" & ServiceFixture.WinUser & "&icversion=" & sICVersion
    End Function

    <Fact>
    Public Sub Host_AnswersWebsiteWithoutActionAndRefusesUnknownAction()
        ' Without an action parameter the host answers with its website page.
        Assert.Contains("ERFOLGREICH", RawGet(""))
        Assert.StartsWith("404 ERR_Unbekannte Aktion 'NoSuchAction'", RawGet("?action=NoSuchAction"))
    End Sub

    ''' <summary>
    ''' The page is sent as HTML, so that a browser (the connection test's) shows it.
    ''' </summary>
    <Fact>
    Public Sub Website_IsSentAsHtml()
        Dim oClient As New WebClient
        oClient.DownloadString(moFixture.Prefix)
        Assert.StartsWith("text/html", oClient.ResponseHeaders(HttpResponseHeader.ContentType))
    End Sub

    <Fact>
    Public Sub GetServerDateTime_AnswersTheServersTime()
        ' CDate parses the reply with the current culture. The server's time must be within one
        ' minute of the test machine's.
        Dim dServerTime As Date = CDate(New GetServerDateTime().SendRequest())
        Assert.InRange(dServerTime, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub BaseChecks_RefuseOtherInterchangerVersionAndClock()
        Dim sICVersion As String = GetType(Interchanger).Assembly.GetName.Version.ToString(2)
        Assert.InRange(CDate(RawGet(BaseQuery("GetServerDateTime", Date.Now, sICVersion))), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        ' Version 9.9 does not match, so the reply is a 500 that names the client's version.
        Assert.StartsWith("500 ERR_Inkompatible Interchanger-Versionen: auditClient [V.9.9]", RawGet(BaseQuery("GetServerDateTime", Date.Now, "9.9")))
        ' A client clock five minutes behind is beyond the 30-second tolerance, so the request is
        ' refused.
        Assert.Contains("unterscheiden sich um mehr als 30 Sekunden", RawGet(BaseQuery("GetServerDateTime", Date.Now.AddMinutes(-5), sICVersion)))
        ' With no icversion parameter at all, the refusal names the missing parameter.
        Assert.StartsWith("500 ERR_Parameter 'icversion' fehlt", RawGet("?action=GetServerDateTime"))
    End Sub

    <Fact>
    Public Sub DAO_CreateReadUpdateDeleteSubject()
        Dim oSubject As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Kasse " & Guid.NewGuid.ToString("N"), .Description = "neu"}
        Dim oQuery As New Query
        oQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, oSubject.ID))

        Call New DAOCreateSubjects().SendRequest({oSubject})
        Assert.Equal("neu", New DAOReadSubjects().SendRequest(oQuery).Single.Description)

        ' The duplicate has the same name but a new ID, and it is refused on the name. The
        ' service's INF_ text arrives as the exception message.
        Dim oDuplicate As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = oSubject.Name}
        Dim oError = Assert.ThrowsAny(Of Exception)(Sub() Call New DAOCreateSubjects().SendRequest({oDuplicate}))
        Assert.Equal("INF_Gegenstandsname '" & oSubject.Name & "' bereits vergeben", oError.Message)

        oSubject.Description = "geändert"
        Call New DAOUpdateSubjects().SendRequest({oSubject})
        Assert.Equal("geändert", New DAOReadSubjects().SendRequest(oQuery).Single.Description)

        Call New DAODeleteSubjects().SendRequest({oSubject})
        ' After the delete, the query by ID finds no row.
        Assert.Empty(New DAOReadSubjects().SendRequest(oQuery))
    End Sub

    <Fact>
    Public Sub Locks_HeldByOneOwnerRefuseAnotherUntilRemoved()
        Dim oSubject As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Gesperrt " & Guid.NewGuid.ToString("N")}
        Call New DAOCreateSubjects().SendRequest({oSubject})
        Dim oChainA As New ICLockChain(Guid.NewGuid)
        oChainA.Locks.Add(New ICSubjectRecordLock(oChainA.OwnerID, oSubject.ID, 1, 60, ServiceFixture.WinUser))
        Dim oChainB As New ICLockChain(Guid.NewGuid)
        oChainB.Locks.Add(New ICSubjectRecordLock(oChainB.OwnerID, oSubject.ID, 1, 60, "OTHER"))

        Dim oCreate As New CreateLocks
        oCreate.SendRequest(oChainA)
        Assert.True(oCreate.Result)
        Dim oCheck As New CheckLocksAvailable
        ' Checking availability for the owner that already holds the lock answers true; its own
        ' locks do not count against it.
        oCheck.SendRequest(oChainA)
        Assert.True(oCheck.Result)

        Dim oRefused = Assert.ThrowsAny(Of Exception)(Sub() Call New CreateLocks().SendRequest(oChainB))
        ' The refusal names the holder by the Name of the user row ("Tester"), found through the
        ' login TESTER.
        Assert.Equal("INF_Das Element wird gerade von 'Tester' bearbeitet.", oRefused.Message)
        oCheck = New CheckLocksAvailable
        oCheck.SendRequest(oChainB)
        Assert.False(oCheck.Result)

        ' Once owner A's locks are removed, the same request from owner B succeeds.
        Call New RemoveLocks().SendRequest(oChainA)
        oCreate = New CreateLocks
        oCreate.SendRequest(oChainB)
        Assert.True(oCreate.Result)
    End Sub

    ''' <summary>
    ''' Two owners that lock one target at the same moment, both looking before either inserts: one
    ''' of them gets it. The test holds the inserts back (not the look-ups) until both wait.
    ''' </summary>
    <Fact>
    Public Sub Locks_TakenAtOnceGoToOneOwner()
        Dim oSubject As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Gesperrt " & Guid.NewGuid.ToString("N")}
        Call New DAOCreateSubjects().SendRequest({oSubject})
        Dim aoTasks() As Task
        Using oConnection As New NpgsqlConnection(moFixture.ConnectionString)
            oConnection.Open()
            Dim oHold As NpgsqlTransaction = oConnection.BeginTransaction
            ' SHARE mode lets the service's SELECTs through but blocks its inserts into sperrungen
            ' until this transaction ends. As a result, both requests finish their look-up and
            ' then wait to insert.
            Call New NpgsqlCommand("LOCK TABLE sperrungen IN SHARE MODE", oConnection, oHold).ExecuteNonQuery()
            aoTasks = {ServiceFixture.WinUser, "OTHER"}.Select(
                Function(sUser) Task.Run(
                    Sub()
                        Dim oChain As New ICLockChain(Guid.NewGuid)
                        oChain.Locks.Add(New ICSubjectRecordLock(oChain.OwnerID, oSubject.ID, 1, 60, sUser))
                        Call New CreateLocks().SendRequest(oChain)
                    End Sub)).ToArray
            ' Each blocked insert shows up as one lock row that is not granted on sperrungen.
            Dim oWaiting As New NpgsqlCommand("SELECT count(*) FROM pg_locks WHERE NOT granted AND relation = 'sperrungen'::regclass", oConnection, oHold)
            Dim dUntil As Date = Date.Now.AddSeconds(30)
            ' Polls every 50 ms until both inserts wait, for at most 30 seconds. On timeout it
            ' goes on anyway and leaves the outcome to the assertions.
            While CLng(oWaiting.ExecuteScalar) < 2 AndAlso Date.Now < dUntil
                Threading.Thread.Sleep(50)
            End While
            ' Committing releases the table lock, so both inserts proceed and only one may hold
            ' the lock.
            oHold.Commit()
        End Using
        ' WaitAll throws if any task faulted, which the losing owner's request must do.
        Assert.ThrowsAny(Of Exception)(Sub() Task.WaitAll(aoTasks))
        ' Exactly one of the two requests must have completed.
        Assert.Equal(1, aoTasks.Count(Function(oTask) oTask.Status = TaskStatus.RanToCompletion))
    End Sub

    ''' <summary>
    ''' A lock held under a login that no user row carries (its user deleted or renamed) refuses
    ''' another owner with that login.
    ''' </summary>
    <Fact>
    Public Sub Locks_HeldByLoginWithoutUserRefuseAnotherWithTheLogin()
        Dim oSubject As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Gesperrt " & Guid.NewGuid.ToString("N")}
        Call New DAOCreateSubjects().SendRequest({oSubject})
        Dim oChainA As New ICLockChain(Guid.NewGuid)
        ' GELOESCHT is a login that no user row carries. The refusal below therefore names the
        ' login itself, since there is no user name to show.
        oChainA.Locks.Add(New ICSubjectRecordLock(oChainA.OwnerID, oSubject.ID, 1, 60, "GELOESCHT"))
        Call New CreateLocks().SendRequest(oChainA)
        Dim oChainB As New ICLockChain(Guid.NewGuid)
        oChainB.Locks.Add(New ICSubjectRecordLock(oChainB.OwnerID, oSubject.ID, 1, 60, ServiceFixture.WinUser))

        Dim oRefused = Assert.ThrowsAny(Of Exception)(Sub() Call New CreateLocks().SendRequest(oChainB))
        Assert.Equal("INF_Das Element wird gerade von 'GELOESCHT' bearbeitet.", oRefused.Message)
    End Sub

    ''' <summary>
    ''' A template installed from its container file and an assessment of oSubject created from it
    ''' (under the template's locks).
    ''' </summary>
    Private Function NewAssessment(oOwner As Guid, oSubject As SubjectsRecord) As AssessmentsRecord
        Dim sTemplateName As String = "Vorlage " & Guid.NewGuid.ToString("N")
        Dim oTemplate As New AuditHandler.Container
        ' The container is cleared before the template record and metadata are set.
        oTemplate.ClearContainer()
        oTemplate.TemplateRecord = New TemplatesRecord With {.Name = sTemplateName, .Identity = "JA", .Version = 1,
                                                             .BindingTemplate = "templates", .BindingVendor = "Prüfgesellschaft", .BindingCustomer = ""}
        oTemplate.RefreshMetaData("1.0.0", AuditHandler.StructureVersionConverter.LatestVersion, False)
        Dim sTemplateFile As String = IO.Path.Combine(moFixture.Folder, "vorlage.aet")
        ' The saved file is what InstallTemplateContainer uploads.
        oTemplate.SaveContainerAs(False, sTemplateFile, Nothing, True, True, False)
        Call New InstallTemplateContainer().SendRequest(oOwner, sTemplateFile, False, Date.Now, Guid.Empty)
        ' The random template name is unique, so Single finds exactly the installed template and
        ' gives its ID.
        Dim oTemplateID As Guid = New DAOReadAllTemplates().SendRequest().Single(Function(t) t.Name = sTemplateName).ID

        Call New DAOCreateSubjects().SendRequest({oSubject})
        ' CreateAssessment needs the template's locks, so its lock chain is created before the
        ' call and removed after it. The template and subject IDs are passed as strings.
        Dim oTemplateLocks As ICLockChain = New CreateAssessment().GetLockChain(oOwner, ServiceFixture.WinUser, 60, oTemplateID)
        Call New CreateLocks().SendRequest(oTemplateLocks)
        Dim oAssessment As AssessmentsRecord = New CreateAssessment().SendRequest(oOwner, Date.Today, Date.Today.AddDays(3), "Prüfung " & oSubject.Name, "",
                                                                                 oTemplateID.ToString, oSubject.ID.ToString)
        Call New RemoveLocks().SendRequest(oTemplateLocks)
        Assert.Equal(sTemplateName, oAssessment.TemplateName)
        Assert.Equal(oSubject.Name, oAssessment.Subject)

        Return oAssessment
    End Function

    ''' <summary>
    ''' A template is installed from its container file, an assessment is created from it (under
    ''' the template's locks), downloaded and deleted (under the assessment's locks).
    ''' </summary>
    <Fact>
    Public Sub Assessment_CreatedFromInstalledTemplateDownloadedAndDeleted()
        Dim oOwner As Guid = Guid.NewGuid
        Dim oSubject As New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Firma " & Guid.NewGuid.ToString("N")}
        Dim oAssessment As AssessmentsRecord = NewAssessment(oOwner, oSubject)

        Dim sDownload As String = IO.Path.Combine(moFixture.Folder, "download.aec")
        ' Without the assessment's locks the download is refused; it succeeds once the lock chain
        ' from DownloadAssessmentWC is created.
        Assert.ThrowsAny(Of Exception)(Sub() Call New DownloadAssessmentWC().SendRequest(oOwner, oAssessment.ID, sDownload))
        Dim oAssessmentLocks As ICLockChain = New DownloadAssessmentWC().GetLockChain(oOwner, ServiceFixture.WinUser, 60, oAssessment.ID)
        Call New CreateLocks().SendRequest(oAssessmentLocks)
        Call New DownloadAssessmentWC().SendRequest(oOwner, oAssessment.ID, sDownload)
        Dim oDownloaded As New AuditHandler.Container
        oDownloaded.LoadContainer(False, sDownload, True, Nothing)
        Assert.Equal(oAssessment.ID, oDownloaded.AssessmentRecord.ID)
        Assert.Equal(oSubject.ID, oDownloaded.SubjectRecord.ID)
        Assert.Equal(2, oDownloaded.AssessmentUserRelationRecords.Count)
        ' The check-out writes into the same file, which is loaded again to read its user records.
        Call New CheckOutAssessmentContainer().SendRequest(oOwner, oAssessment.ID, sDownload)
        oDownloaded.LoadContainer(False, sDownload, True, Nothing)
        Assert.Equal(2, oDownloaded.UserRecords.Count)

        ' Deleting needs its own lock chain, taken from DeleteAssessment.
        Call New CreateLocks().SendRequest(New DeleteAssessment().GetLockChain(oOwner, ServiceFixture.WinUser, 60, oAssessment.ID))
        Call New DeleteAssessment().SendRequest(oOwner, oAssessment.ID)
        Dim oQuery As New Query
        oQuery.OrConditions.Add(New WhereCondition("id", ConditionOperators.Equal, oAssessment.ID))
        Assert.Empty(New DAOReadAssessments().SendRequest(oQuery))
        ' The delete removes both the record and the container file under the fixture folder's
        ' data/Assessments path.
        Assert.False(IO.File.Exists(IO.Path.Combine(moFixture.Folder, "data", "Assessments", oAssessment.ID.ToString & ".aec")))
    End Sub

    ''' <summary>
    ''' A container that holds no last sync result, as an assessment that was never synced, replaces
    ''' the assessment on sync (under the assessment's locks); the old file goes to the backups.
    ''' </summary>
    <Fact>
    Public Sub Assessment_ReplacedOnSyncByContainerWithoutSyncResult()
        Dim oOwner As Guid = Guid.NewGuid
        Dim oAssessment As AssessmentsRecord = NewAssessment(oOwner, New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Firma " & Guid.NewGuid.ToString("N")})
        Dim oReplace As New ReplaceAssessmentContainerSync
        Call New CreateLocks().SendRequest(oReplace.GetLockChain(oOwner, ServiceFixture.WinUser, 60, oAssessment.ID))
        Dim sReplacement As String = IO.Path.Combine(moFixture.Folder, "ersatz.aec")
        ' The replacement is a copy of the service's own container for this assessment, which has
        ' never been synced and so holds no last sync result.
        IO.File.Copy(IO.Path.Combine(Interchanger.AssessmentsFolder, oAssessment.ID.ToString & ".aec"), sReplacement, True)

        oReplace.SendRequest(oOwner, sReplacement, oAssessment.ID)
        ' The old file must be kept as exactly one backup named after the assessment ID with
        ' _ReplacedAssessment_ and an .aeb extension.
        Assert.Single(IO.Directory.GetFiles(Interchanger.BackupsFolder, oAssessment.ID.ToString & "_ReplacedAssessment_*.aeb"))
    End Sub

    ''' <summary>
    ''' The service's licence checks: the logon compares the client's bindings with the database's
    ''' (empty here, the test data hold no licence row), and a new service licence file that cannot
    ''' be verified is refused and not put beside the service.
    ''' </summary>
    <Fact>
    Public Sub LicenceChecks_RefuseWhatDoesNotMatch()
        Dim sInfo As String = ""
        ' The client sends empty bindings and the database holds no licence row, so they match.
        Assert.Equal(BaseInterchangerComplex.LicenseStatus.OK, New Logon().SendRequest("AM", "", "", sInfo))
        ' A vendor that the empty database does not carry gives VendorMatchFail.
        Assert.Equal(BaseInterchangerComplex.LicenseStatus.VendorMatchFail, New Logon().SendRequest("AM", "Fremdhersteller", "", sInfo))

        Dim sLicense As String = IO.Path.Combine(moFixture.Folder, "service.asal")
        ' Plain text that cannot be verified as a licence file.
        IO.File.WriteAllText(sLicense, "Lizenz")
        Dim oRefused = Assert.ThrowsAny(Of Exception)(Sub() Call New ApplyNewServiceLicense().SendRequest(sLicense))
        Assert.Equal("Die Lizenzdatei 'service.asal' kann nicht geprüft werden und wird nicht eingespielt.", oRefused.Message)
        ' The refused file must not be copied beside the service's startup path.
        Assert.False(IO.File.Exists(IO.Path.Combine(Windows.Forms.Application.StartupPath, "service.asal")))
    End Sub

    ''' <summary>
    ''' A note set is installed from its file, downloaded, and renamed through its update (under
    ''' the dataset's locks), which rewrites the file.
    ''' </summary>
    <Fact>
    Public Sub Dataset_InstalledFromFileDownloadedAndUpdated()
        Dim oOwner As Guid = Guid.NewGuid
        Dim sName As String = "Notizen " & Guid.NewGuid.ToString("N")
        Dim sFile As String = IO.Path.Combine(moFixture.Folder, "notizen.aenotes")
        Using oWriter As New IO.StreamWriter(sFile)
            Call New Xml.Serialization.XmlSerializer(GetType(AuditData.Merge.Series.NotesSeries)).Serialize(oWriter, New AuditData.Merge.Series.NotesSeries With {.Name = sName})
        End Using
        Call New InstallNoteSetFromFile().SendRequest(oOwner, sFile, sName, "", "", "Datei", 0, False, Guid.Empty, Date.Now, "", Guid.Empty, False)
        Dim oDataset As DatasetsRecord = New DAOReadAllDatasets().SendRequest().Single(Function(d) d.Name = sName)
        ' The installed note set is stored with Type 2.
        Assert.Equal(2, oDataset.Type)

        Dim sDownload As String = IO.Path.Combine(moFixture.Folder, "download.aenotes")
        ' The lock chain for a dataset download also takes the file extension.
        Call New CreateLocks().SendRequest(New DownloadDatasetFile().GetLockChain(oOwner, ServiceFixture.WinUser, 60, oDataset.ID, ".aenotes"))
        Call New DownloadDatasetFile().SendRequest(oOwner, oDataset.ID, sDownload)
        ' The downloaded file is byte-for-byte the installed one.
        Assert.Equal(IO.File.ReadAllBytes(sFile), IO.File.ReadAllBytes(sDownload))

        oDataset.Name = sName & " neu"
        ' The update rewrites the stored file with the new name; the second download reuses the
        ' locks created above.
        Call New UpdateNoteSet().SendRequest(oOwner, oDataset)
        Call New DownloadDatasetFile().SendRequest(oOwner, oDataset.ID, sDownload)
        Assert.Contains(sName & " neu", IO.File.ReadAllText(sDownload))
        ' ModifiedBy records the client's login.
        Assert.Equal(ServiceFixture.WinUser, New DAOReadAllDatasets().SendRequest().Single(Function(d) d.ID = oDataset.ID).ModifiedBy)
    End Sub

    ''' <summary>
    ''' A permission set from an assessment's working copy (under the assessment's locks): the service
    ''' refuses an unsigned container, since it must compile it first, and stores no dataset. Behind
    ''' that check, the handler's export step stores the set as a dataset of its kind.
    ''' </summary>
    <Fact>
    Public Sub Dataset_FromAssessmentRefusedUnsignedAndStoredBehindTheCheck()
        Dim oOwner As Guid = Guid.NewGuid
        Dim oAssessment As AssessmentsRecord = NewAssessment(oOwner, New SubjectsRecord With {.ID = Guid.NewGuid, .Name = "Firma " & Guid.NewGuid.ToString("N")})
        Dim sName As String = "Berechtigungen " & Guid.NewGuid.ToString("N")
        Dim oInstall As New InstallPermissionSetFromAssessment
        Call New CreateLocks().SendRequest(oInstall.GetLockChain(oOwner, ServiceFixture.WinUser, 60, oAssessment.ID))
        ' Returns the working copy's file name, which is then found under TempFolder.
        Dim sWorkingCopy As String = New CreateAssessmentWorkingCopies().SendRequest(oAssessment.ID)
        Dim oRefused = Assert.ThrowsAny(Of Exception)(Sub() oInstall.SendRequest(oOwner, oAssessment.ID, sName, "", Guid.Empty, "Prüfung", False, Date.Now, "", False, sWorkingCopy, Guid.Empty, False))
        Assert.StartsWith("Der Container ist nicht signiert und kann nicht kompiliert werden.", oRefused.Message)
        ' After the refusal no dataset with that name exists.
        Assert.DoesNotContain(New DAOReadAllDatasets().SendRequest(), Function(d) d.Name = sName)

        Dim oWorkingCopy As New AuditHandler.Container
        oWorkingCopy.LoadContainer(False, IO.Path.Combine(Interchanger.TempFolder, sWorkingCopy), True, Nothing)
        Dim sFile As String = IO.Path.Combine(Interchanger.DatasetsFolder, Guid.NewGuid.ToString & ".aeperms")
        ' The export step is called directly on the handler. The dataset ID is the GUID in the
        ' file name, so the record and its file share it.
        oInstall.InstallDataset(oWorkingCopy, sName, "aus Prüfung", "", False, sFile, oAssessment.Name, Guid.Parse(IO.Path.GetFileNameWithoutExtension(sFile)),
                                False, Date.Now, "", ServiceFixture.WinUser, "Prüfung", Guid.Empty.ToString, False)
        Dim oDataset As DatasetsRecord = New DAOReadAllDatasets().SendRequest().Single(Function(d) d.Name = sName)
        ' A permission set is stored with Type 5, the creator's login and the ID taken from the
        ' file name.
        Assert.Equal({"5", ServiceFixture.WinUser, IO.Path.GetFileNameWithoutExtension(sFile)}, {oDataset.Type.ToString, oDataset.CreatedBy, oDataset.ID.ToString})
        Using oReader As New IO.StreamReader(sFile)
            Assert.Equal("aus Prüfung", CType(New Xml.Serialization.XmlSerializer(GetType(AuditData.Merge.Series.PermissionsSeries)).Deserialize(oReader), AuditData.Merge.Series.PermissionsSeries).Description)
        End Using
    End Sub

    ''' <summary>
    ''' A file attached to an archive is stored under its own name, also with a plus sign in it.
    ''' </summary>
    <Fact>
    Public Sub ArchiveFile_StoredUnderItsName()
        Dim oArchiveID As Guid = Guid.NewGuid
        ' A "+" can turn into a space when a query string is decoded; the test checks that the
        ' name is kept as given.
        Dim sFile As String = IO.Path.Combine(moFixture.Folder, "Bericht+Anlage.txt")
        IO.File.WriteAllText(sFile, "Bericht")
        Call New Files.Posts.UploadArchiveFile().SendRequest(sFile, oArchiveID)
        ' Attached files go under ArchivesFolder, then the archive ID, then customer.
        Assert.Equal("Bericht", IO.File.ReadAllText(IO.Path.Combine(Interchanger.ArchivesFolder, oArchiveID.ToString, "customer", "Bericht+Anlage.txt")))
    End Sub

    ''' <summary>
    ''' A dataset whose file is already gone, locked by another user: the uninstall is refused and
    ''' the record stays.
    ''' </summary>
    <Fact>
    Public Sub Dataset_WithoutFileLockedByOtherIsNotUninstalled()
        Dim sName As String = "Notizen " & Guid.NewGuid.ToString("N")
        Dim sFile As String = IO.Path.Combine(moFixture.Folder, "ohne_datei.aenotes")
        Using oWriter As New IO.StreamWriter(sFile)
            Call New Xml.Serialization.XmlSerializer(GetType(AuditData.Merge.Series.NotesSeries)).Serialize(oWriter, New AuditData.Merge.Series.NotesSeries With {.Name = sName})
        End Using
        Call New InstallNoteSetFromFile().SendRequest(Guid.NewGuid, sFile, sName, "", "", "Datei", 0, False, Guid.Empty, Date.Now, "", Guid.Empty, False)
        Dim oDataset As DatasetsRecord = New DAOReadAllDatasets().SendRequest().Single(Function(d) d.Name = sName)
        ' The dataset's file is removed so that only the record is left.
        IO.File.Delete(IO.Path.Combine(Interchanger.DatasetsFolder, oDataset.ID.ToString & ".aenotes"))
        ' The lock is created under a new owner for the login OTHER, and the uninstall below comes
        ' from yet another owner.
        Call New CreateLocks().SendRequest(New UninstallNoteSetFile().GetLockChain(Guid.NewGuid, "OTHER", 60, oDataset.ID))

        Dim oRefused = Assert.ThrowsAny(Of Exception)(Sub() Call New UninstallNoteSetFile().SendRequest(Guid.NewGuid, oDataset.ID))
        Assert.Contains("nicht vom Ausführenden für die Bearbeitung gesperrt", oRefused.Message)
        ' The record is still there after the refusal.
        Assert.Contains(New DAOReadAllDatasets().SendRequest(), Function(d) d.ID = oDataset.ID)
    End Sub

    ''' <summary>
    ''' An archive with customer files only: its names come after the "|" that parts system from
    ''' customer names.
    ''' </summary>
    <Fact>
    Public Sub ArchiveFilenames_CustomerFilesOnlyFollowTheSeparator()
        Dim oArchiveID As Guid = Guid.NewGuid
        Dim sArchive As String = IO.Path.Combine(Interchanger.ArchivesFolder, oArchiveID.ToString)
        ' The system folder is left empty and the customer folder holds one file.
        IO.Directory.CreateDirectory(IO.Path.Combine(sArchive, "system"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sArchive, "customer"))
        IO.File.WriteAllText(IO.Path.Combine(sArchive, "customer", "bericht.pdf"), "Bericht")

        ' Empty system names, then "|", then the customer names, which gives "|bericht.pdf".
        Assert.Equal("|bericht.pdf", New GetAdditionalArchiveFilenames().SendRequest(oArchiveID))
    End Sub

End Class
