/*
 * Integration tests drive AMEngine.Engine against the service host and database that EngineFixture
 * starts once for the "engine" collection. They cover logon and customer binding, the licence
 * check, user groups, locks between two sessions, the assessment life cycle up to archiving, time
 * entries, note sets and the reference history. Each test gets a new TESTER session, and some
 * tests open a second session as OTHER to see what the first one's locks refuse. Tests that take
 * locks or create assessments release or delete them at the end, so later tests in the shared
 * service start without them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AMEngine;
using auditDAO.Records;
using AuditHandler;
using ServiceInterchanger.Interchangers.Net.Complex;
using Xunit;

/// <summary>
/// The engine's jobs through a running service and its database. The tests share the service's
/// state (records, locks) and the interchangers' shared settings: one after another.
/// </summary>
[Collection("engine")]
public class EngineTests
{
    private readonly EngineFixture moFixture;
    private readonly Engine moEngine;

    /// <summary>
    /// xUnit builds a new instance for every test, so each test gets a fresh engine session. The
    /// fixture, with its service, database and cached Template, is shared by the whole collection.
    /// </summary>
    public EngineTests(EngineFixture poFixture)
    {
        moFixture = poFixture;
        moEngine = poFixture.NewEngine("TESTER");
    }

    [Fact]
    public void ServerLogon_SignsOnTheLicensedUser_AndReportsAnotherCustomerBinding()
    {
        string lsServerMessage = null;
        // ServerLogon writes the server's message into the ref argument; after a CustomerMatchFail
        // that message is the customer the database is bound to.
        Assert.Equal(BaseInterchangerComplex.LicenseStatus.OK, moEngine.ServerLogon(ref lsServerMessage));
        Assert.True(moEngine.SignedOn);
        // The format is "customer: user name (Windows user)": Prüfkunde is the fixture's binding,
        // and Tester and TESTER come from its UsersRecord.
        Assert.Equal("Prüfkunde: Tester (TESTER)", moEngine.CurrentBindingAndUsernames);

        // This is the same user under a customer name that differs from the database binding
        // Prüfkunde, so the logon is refused and the session stays signed off.
        Engine loOtherCustomer = moFixture.NewEngine("TESTER", "Andere GmbH");
        Assert.Equal(BaseInterchangerComplex.LicenseStatus.CustomerMatchFail, loOtherCustomer.ServerLogon(ref lsServerMessage));
        Assert.Equal(EngineFixture.Customer, lsServerMessage);
        Assert.False(loOtherCustomer.SignedOn);
    }

    [Fact]
    public void Constructor_RunsTheFrameworksLicenceCheck_AndRefusesWithoutLicence()
    {
        // The startup folder gets branding and system settings but nothing in
        // ApplicationLicenseDir, so the licence check has no licence to find.
        string lsStartup = Path.Combine(moFixture.Folder, "startup");
        Directory.CreateDirectory(Path.Combine(lsStartup, "repository", "images"));
        Serialize(new PritaNex.BrandingSettings(), Path.Combine(lsStartup, "BrandingConfig.xml"));
        Serialize(new PritaNex.SystemSettings
        {
            UserDir = Path.Combine(lsStartup, "user"), ApplicationLicenseDir = Path.Combine(lsStartup, "license"),
            ApplicationTempDir = Path.Combine(lsStartup, "temp"), ContainerDir = Path.Combine(lsStartup, "container"),
            ApplicationDownloadDir = Path.Combine(lsStartup, "download"), ApplicationLayoutDir = Path.Combine(lsStartup, "layout"),
            CustomTemplatesDir = Path.Combine(lsStartup, "custom"), ApplicationReportDir = Path.Combine(lsStartup, "report")
        }, Path.Combine(lsStartup, "SystemConfig.xml"));
        // The current directory is restored in finally, so if the constructor changes it before
        // throwing, later tests still resolve relative paths as before.
        string lsCurrentDir = Directory.GetCurrentDirectory();
        try
        {
            // Assert.Throws needs exactly AppFrameException here, not a subclass.
            Assert.Throws<PritaNex.AppFrameException>(() => new Engine(lsStartup, "SystemConfig.xml", "BrandingConfig.xml", false));
        }
        finally
        {
            Directory.SetCurrentDirectory(lsCurrentDir);
        }
    }

    /// <summary>
    /// Writes poObject as XML through XmlSerializer to psFile, replacing any existing file.
    /// </summary>
    private static void Serialize<T>(T poObject, string psFile)
    {
        using (var loWriter = new StreamWriter(psFile))
            new System.Xml.Serialization.XmlSerializer(typeof(T)).Serialize(loWriter, poObject);
    }

    [Fact]
    public void ServerIsAvailable_IsFalseWhereNoServiceListens()
    {
        Assert.True(moEngine.ServerIsAvailable());
        Assert.True(moEngine.DatabaseIsAvailable());
        // The prefix names a loopback port where no service listens; ServerIsAvailable must give
        // false there rather than throw.
        Engine loNowhere = moFixture.NewEngine("TESTER", psPrefix: "http://127.0.0.1:9/auditServer/");
        Assert.False(loNowhere.ServerIsAvailable());
    }

    [Fact]
    public void UserGroup_CreateReadUpdateDelete()
    {
        UsergroupsRecord loGroup = moEngine.CreateNewUserGroup(Guid.NewGuid(), "Prüfteam", "Team A");
        // The group can be read back both by name and, after the update, by its ID.
        Assert.Equal(loGroup.ID, moEngine.DAOReadUsergroup("Prüfteam").ID);

        loGroup.Description = "Team B";
        moEngine.DAOUpdateUsergroups(new List<UsergroupsRecord> { loGroup });
        Assert.Equal("Team B", moEngine.DAOReadUsergroup(loGroup.ID).Description);

        // The lower-case name still finds the fixture's user, so this lookup does not depend on
        // case.
        UsersRecord loTester = moEngine.DAOReadUser("tester");
        moEngine.DAOCreateUsergroupUsers(loGroup.ID, new List<UsergroupUserRecord> { new UsergroupUserRecord { idUser = loTester.ID } });
        Assert.Equal(loTester.ID, moEngine.DAOReadUsergroupUsers(loGroup.ID).Single().idUser);

        // The group's members are removed before the group itself.
        moEngine.DAODeleteUsergroupUsers(moEngine.DAOReadUsergroupUsers(loGroup.ID));
        moEngine.DAODeleteUsergroups(new List<UsergroupsRecord> { loGroup });
        // Reading a deleted group gives null instead of throwing.
        Assert.Null(moEngine.DAOReadUsergroup(loGroup.ID));
    }

    [Fact]
    public void Locks_HeldByOneSession_RefuseAnotherUntilUnlocked()
    {
        Engine loOther = moFixture.NewEngine("OTHER");
        moEngine.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, 60, "Ressourcenplanung");
        // A second call from the session that holds the lock refreshes it instead of failing.
        moEngine.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, 60, "Ressourcenplanung");

        // The other session is refused, and the message names the holder by user name in single
        // quotes.
        Exception loRefusal = Assert.ThrowsAny<Exception>(() => loOther.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, 60, "Ressourcenplanung"));
        Assert.Contains("'Tester'", loRefusal.Message);

        moEngine.UnLock(Engine.LockTarget.Utility, Guid.Empty, "Ressourcenplanung");
        // Unlocking a lock that was already released throws; the same call with the last argument
        // true does not.
        Assert.ThrowsAny<Exception>(() => moEngine.UnLock(Engine.LockTarget.Utility, Guid.Empty, "Ressourcenplanung"));
        moEngine.UnLock(Engine.LockTarget.Utility, Guid.Empty, "Ressourcenplanung", true);

        // Once the lock is free the other session can take it, and it releases it again so the
        // shared service keeps no lock for later tests.
        loOther.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, 60, "Ressourcenplanung");
        loOther.UnLock(Engine.LockTarget.Utility, Guid.Empty, "Ressourcenplanung");
    }

    /// <summary>
    /// A CreateAssessment the service refuses (the template's container, saved by a newer editor,
    /// doesn't load) leaves neither a record nor a container file.
    /// </summary>
    [Fact]
    public void CreateAssessment_FromATemplateThatDoesNotLoad_IsRefused_AndLeavesNothingBehind()
    {
        // The fixture signs a fresh template, which is then re-saved with the editor version
        // 99.0.0, so the install succeeds but loading it when an assessment is created fails.
        string lsFile = moFixture.SignedTemplateFile("Vorlage Neu");
        using (var loC = new Container())
        {
            loC.LoadContainer(false, lsFile, true);
            loC.MetaData.EditorVersion = "99.0.0";
            loC.SaveContainer(false, null, true, false, false);
        }
        moEngine.InstallTemplateContainer(lsFile, false, DateTime.Now, Guid.Empty);
        TemplatesRecord loTemplate = moEngine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage Neu");
        // This counts the container files before the attempt; the same count afterwards shows the
        // refused creation left no file.
        int liFiles = Directory.GetFiles(ServiceInterchanger.Interchangers.Interchanger.AssessmentsFolder).Length;

        Exception loRefusal = Assert.ThrowsAny<Exception>(() => moFixture.NewAssessment(moEngine, "Prüfung Neu", DateTime.Today, DateTime.Today, loTemplate));
        // The refusal message names the version that does not load.
        Assert.Contains("99.0.0", loRefusal.Message);
        Assert.DoesNotContain(moEngine.DAOReadAllAssessments(), a => a.Name == "Prüfung Neu");
        Assert.Equal(liFiles, Directory.GetFiles(ServiceInterchanger.Interchangers.Interchanger.AssessmentsFolder).Length);
    }

    [Fact]
    public void Assessment_CreateCopyDelete_AndAnotherSessionsLockRefusesTheDelete()
    {
        AssessmentsRecord loAR = NewAssessment("Prüfung 2024");
        // A new assessment starts in the Stopped state.
        Assert.Equal(AssessmentsRecord.AssessmentState.Stopped, moEngine.DAOReadAssessmentById(loAR.ID).State);

        AssessmentsRecord loCopy = moEngine.CopyAsNewAssessment(loAR.ID, "Prüfung 2025");
        Assert.Equal("Prüfung 2025", moEngine.DAOReadAssessmentById(loCopy.ID).Name);

        // The session's own lock on the assessment stays after a job that needed it.
        moEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAR.ID, 60);
        moEngine.ActivateAssessment(loAR);
        Assert.Equal(AssessmentsRecord.AssessmentState.Activated, moEngine.DAOReadAssessmentById(loAR.ID).State);
        Engine loOther = moFixture.NewEngine("OTHER");
        Assert.ThrowsAny<Exception>(() => loOther.DeleteAssessment(loAR.ID));
        // The refused delete leaves the record in place.
        Assert.NotNull(loOther.DAOReadAssessmentById(loAR.ID));
        moEngine.UnLock(Engine.LockTarget.Assessment, loAR.ID);

        // Once its own lock is released, the session deletes both the original and the copy; the
        // copy was never locked.
        moEngine.DeleteAssessment(loAR.ID);
        moEngine.DeleteAssessment(loCopy.ID);
        Assert.Null(moEngine.DAOReadAssessmentById(loAR.ID));
        Assert.Null(moEngine.DAOReadAssessmentById(loCopy.ID));
    }

    [Fact]
    public void TimeEntries_WrittenNewAndChanged_AreReadBack()
    {
        AssessmentsRecord loAR = NewAssessment("Prüfung Zeiten");
        var loEntry = new TimeEntriesRecord
        {
            ID = Guid.NewGuid(), TaskID = loAR.ID, UserName = "Tester", WinUser = "TESTER",
            BeginDate = new DateTime(2024, 3, 4, 8, 0, 0), EndDate = new DateTime(2024, 3, 4, 12, 0, 0), Hours = 4, Description = "Belegprüfung"
        };
        moEngine.TimeEntriesWrite(new List<TimeEntriesRecord> { loEntry });
        loEntry.ChargedFlag = true;
        // Writing the same ID a second time updates the entry rather than adding one, as Single()
        // below proves.
        moEngine.TimeEntriesWrite(new List<TimeEntriesRecord> { loEntry });

        TimeEntriesRecord loRead = moEngine.TimeEntriesRead(loAR.ID).Single();
        Assert.Equal(4, loRead.Hours);
        Assert.True(loRead.ChargedFlag);
        // Deletes the assessment so later tests do not see it.
        moEngine.DeleteAssessment(loAR.ID);
    }

    [Fact]
    public void NoteSet_InstalledFromFile_IsFoundByItsKind_AndUninstalled()
    {
        string lsFile = Path.Combine(moFixture.Folder, "Notizen.aenotes");
        // The note file's content is a NotesSeries serialized to a string.
        File.WriteAllText(lsFile, AMEngine.Helper.StringFunctions.ObjectToString(new AuditData.Merge.Series.NotesSeries { Name = "Notizen" }));
        moEngine.InstallNoteSetFromFile(lsFile, "Notizen", "", "", "Datei", 0, false, Guid.Empty, DateTime.Now, "TESTER", Guid.Empty);

        DatasetsRecord loDataset = moEngine.DAOReadDataset("Notizen", Guid.Empty, "aenotes", false);
        Assert.Equal((int)BaseInterchangerComplex.DatasetContentType.Notes, loDataset.Type);
        // The dataset is found only under its own kind: "aenotes" gives it with the Notes type,
        // while "aevalues" gives null.
        Assert.Null(moEngine.DAOReadDataset("Notizen", Guid.Empty, "aevalues", false));

        moEngine.UninstallNoteSetFile(loDataset.ID);
        Assert.Null(moEngine.DAOReadDataset(loDataset.ID));
    }

    [Fact]
    public void ArchiveAssessment_KeepsTheContainerAsSystemFile_AndAttachedFilesAreDeleted()
    {
        AssessmentsRecord loAR = NewAssessment("Prüfung Archiv");
        // The assessment is locked, the session takes its lock, and only then is it archived.
        moEngine.LockAssessment(loAR);
        moEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAR.ID, 60);
        moEngine.ArchiveAssessment(loAR);
        // Archiving removes the assessment record and adds an archive record with the same ID and
        // name.
        Assert.Null(moEngine.DAOReadAssessmentById(loAR.ID));
        Assert.Equal("Prüfung Archiv", moEngine.DAOReadArchive(loAR.ID).Name);
        // The container stays in the archive as the system file "<ID>.aec".
        string lsSystemFile = loAR.ID + ".aec";
        Assert.Equal(lsSystemFile, moEngine.GetAdditionalArchiveFiles(loAR.ID));

        string lsDownload = Path.Combine(moFixture.Folder, "archive");
        Directory.CreateDirectory(lsDownload);
        // Downloads the system file under a new name into lsDownload; loading it as a Container
        // checks that it is still a valid container.
        moEngine.DownloadOrDeleteArchiveFile(loAR.ID, lsSystemFile, "Prüfung Archiv.aec", lsDownload, true);
        using (var loContainer = new Container())
            loContainer.LoadContainer(false, Path.Combine(lsDownload, "Prüfung Archiv.aec"), true, null);

        string lsAttached = Path.Combine(lsDownload, "Bericht.txt");
        File.WriteAllText(lsAttached, "Bericht");
        moEngine.UploadArchiveFile(lsAttached, loAR.ID);
        // The additional file names are joined with '|': after the upload the list is
        // "<ID>.aec|Bericht.txt", and after the delete below it is back to "<ID>.aec".
        Assert.Equal(lsSystemFile + "|Bericht.txt", moEngine.GetAdditionalArchiveFiles(loAR.ID));
        moEngine.DownloadOrDeleteArchiveFile(loAR.ID, "Bericht.txt", "", "", false, true);
        Assert.Equal(lsSystemFile, moEngine.GetAdditionalArchiveFiles(loAR.ID));
    }

    [Fact]
    public void ReferenceHistory_KeepsItsLines_WhenAnUpdatedItemHasNoReferences()
    {
        // This runs before any container is made, as SignedTemplateFile also does.
        Behind.ChecksPassed();
        string lsZip = Path.Combine(moFixture.Folder, "historie.zip");
        using (var loC = new Container())
        using (ICSharpCode.SharpZipLib.Zip.ZipFile loZip = dorvitec.SharpZip.CreateAndLoad(lsZip))
        {
            loC.CreateContainer("1.0.0");
            AuditData.DatastoreItems.BaseItem loItem = loC.DatastoreHandler.CreateNewItem(typeof(AuditData.DatastoreItems.Branches.ClassItem));
            loItem.Name = loItem.Text = "Firma";
            loC.ClasstreeHandler.RootNode.AddNode(loItem.CreateNewDeclarationNode());
            // Seeds the history with one old line, which must survive the write.
            dorvitec.SharpZip.AddEntryBytes(loZip, "ExterneReferenzen.csv", System.Text.Encoding.UTF8.GetBytes("\"alt\"\r\n"));

            // The updated item "Firma" has no references at all.
            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteExternalReferencesLog(loZip, new AuditData.Merge.MergeResult { UpdatedItems = { loItem } }, null, "TESTER");

            string lsHistory = dorvitec.SharpZip.ExtractEntryString(loZip, "ExterneReferenzen.csv");
            Assert.StartsWith("\"alt\"", lsHistory);
            // The item's line ends its first field with ": Firma" and has an empty field after it.
            Assert.Contains(": Firma\";\"\";", lsHistory);
        }
    }

    /// <summary>
    /// Every assessment made here covers March 2024 and comes from the fixture's template.
    /// </summary>
    private AssessmentsRecord NewAssessment(string psName) => moFixture.NewAssessment(moEngine, psName, new DateTime(2024, 3, 1), new DateTime(2024, 3, 31));
}
