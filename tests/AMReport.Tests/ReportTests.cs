/*
 * Renders each HTML report of the manager against the shared report fixture and checks the written
 * file for expected texts, state icons and, for the container report, the hours chart. Each test
 * builds records, inserts those the report looks up into the service database, and calls
 * GenerateReport with a fresh folder from NewReportDir. It then reads back the file at the
 * returned path. The fixture lives for the whole "reports" collection, so inserted rows stay for
 * later tests, and tests keep their data apart by unique names and new IDs.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using AMReport;
using auditDAO.Records;
using dorlaVik;
using Xunit;

[Collection("reports")]
public class ReportTests
{
    private readonly ReportFixture F;
    /// <summary>
    /// These are the labels of the loaded language. Asserting them rather than literal words keeps
    /// the checks tied to whatever texts the handler provides.
    /// </summary>
    private readonly PritaNex.LanguageHandler.C_AllText.C_AllLabels L = PritaNex.Handler.LanguageHandler.AllText.Labels;

    public ReportTests(ReportFixture poFixture)
    {
        F = poFixture;
    }

    /// <summary>
    /// Every test assessment runs through March 2024 with the template name Vorlage X. Only the
    /// name and the state vary, and the state decides which icon the listing tests expect.
    /// </summary>
    private static AssessmentsRecord Assessment(string psName, AssessmentsRecord.AssessmentState peState) =>
        new AssessmentsRecord { ID = Guid.NewGuid(), Name = psName, State = peState, TemplateName = "Vorlage X", StartDate = new DateTime(2024, 3, 1), EndDate = new DateTime(2024, 3, 31) };

    /// <summary>
    /// Each entry spans 8:00 to 16:00 of the given March 2024 day, but Hours is set separately. The
    /// asserted sums, such as 2 + 3 = 5, follow Hours and not the eight-hour span.
    /// </summary>
    private static TimeEntriesRecord TimeEntry(Guid poTask, string psLogin, string psName, double pdHours, int piDay, bool pbCharged = false, bool pbDeleted = false) =>
        new TimeEntriesRecord { ID = Guid.NewGuid(), TaskID = poTask, WinUser = psLogin, UserName = psName, Hours = pdHours, ChargedFlag = pbCharged, DeletedFlag = pbDeleted,
                                BeginDate = new DateTime(2024, 3, piDay, 8, 0, 0), EndDate = new DateTime(2024, 3, piDay, 16, 0, 0) };

    [Fact]
    public void DatasetReport_ShowsTheDatasetsValues_AGroupOnlyItsDates()
    {
        var loDataset = new DatasetsRecord { ID = Guid.NewGuid(), Name = "Rechte 2024", Description = "Rechte Nord", Type = 5, Datasource = "nord.csv", ElementCount = 17, CreatedBy = "anna", ModifiedBy = "bert" };
        // The dataset is passed in directly, not inserted. ">17<" checks that the element count
        // stands as a whole cell content.
        string lsHtml = File.ReadAllText(new DatasetReport(loDataset, F.Engine).GenerateReport(F.NewReportDir()));
        foreach (string lsValue in new[] { "Rechte 2024", "Rechte Nord", L.T_Permissions, L.T_RootElement, "nord.csv", ">17<", "bert", L.T_DataSetInfo })
            Assert.Contains(lsValue, lsHtml);

        // A group record is expected to show group and system info in place of the dataset info
        // section.
        var loGroup = new DatasetsRecord { ID = Guid.NewGuid(), Name = "Gruppe Nord", IsGroup = true, ModifiedBy = "bert" };
        lsHtml = File.ReadAllText(new DatasetReport(loGroup, F.Engine).GenerateReport(F.NewReportDir()));
        Assert.Contains("Gruppe Nord", lsHtml);
        Assert.Contains(L.T_GroupInfo, lsHtml);
        Assert.Contains(L.T_System, lsHtml);
        Assert.DoesNotContain(L.T_DataSetInfo, lsHtml);
    }

    [Fact]
    public void ArchiveReport_ListsItsUsersAndTheFilesTheServiceKeeps()
    {
        // UserInfos separates users by "|" and fields by ";". From it the test expects the first
        // user's name and first number and the second user's login.
        var loArchive = new ArchivesRecord { ID = Guid.NewGuid(), Name = "Prüfung 2023", TemplateName = "Vorlage X", TemplateIdentity = "VX-1", UserInfos = "Anna Alt;ANNA;12;3|Bert Bach;BERT;4;0",
                                             Subject = "Filiale Süd", EditorVersion = "7.1", ActiveVariablesTotal = 40 };
        // The report reads files from the fixture's archives folder, under the archive's ID, in a
        // system and a customer subfolder.
        foreach (string lsPart in new[] { "system", "customer" })
            Directory.CreateDirectory(Path.Combine(F.ArchivesFolder, loArchive.ID.ToString(), lsPart));
        File.WriteAllText(Path.Combine(F.ArchivesFolder, loArchive.ID.ToString(), "system", "a1b2_bericht.docx"), "");
        File.WriteAllText(Path.Combine(F.ArchivesFolder, loArchive.ID.ToString(), "customer", "beleg.pdf"), "");

        string lsDir = F.NewReportDir();
        string lsHtml = File.ReadAllText(new ArchiveReport(loArchive, F.Engine).GenerateReport(lsDir));
        // The system file a1b2_bericht.docx is expected as "Prüfung 2023_bericht.docx", with the
        // part before the first underscore replaced by the archive's name. The customer file keeps
        // its own name.
        foreach (string lsValue in new[] { "Prüfung 2023", "VX-1", "Anna Alt", "BERT", ">12<", "Filiale Süd", "7.1", ">40<", "Prüfung 2023_bericht.docx", "beleg.pdf" })
            Assert.Contains(lsValue, lsHtml);
        // Each file type gets its icon beside the report (here the blank one for unknown types).
        Assert.True(File.Exists(Path.Combine(lsDir, ".docx.png")));
        Assert.True(File.Exists(Path.Combine(lsDir, ".pdf.png")));
    }

    [Fact]
    public void SubjectReport_ListsTheSubjectsAssessmentsByStateAndItsArchives()
    {
        var loSubject = new SubjectsRecord { ID = Guid.NewGuid(), Name = "Filiale Ost" };
        AssessmentsRecord loRunning = Assessment("Prüfung Ost 1", AssessmentsRecord.AssessmentState.Activated);
        AssessmentsRecord loDone = Assessment("Prüfung Ost 2", AssessmentsRecord.AssessmentState.Completed);
        // Only these two assessments point at the subject. The third, which has no subject, must
        // stay out of the report.
        loRunning.IdSubject = loDone.IdSubject = loSubject.ID;
        F.Insert(loSubject);
        F.Insert(loRunning, loDone, Assessment("Prüfung anderswo", AssessmentsRecord.AssessmentState.Activated));
        // The archive is tied to the subject through the subject's name in Subject, not through
        // its ID.
        F.Insert(new ArchivesRecord { ID = Guid.NewGuid(), Name = "Archiv Ost", Subject = "Filiale Ost", TemplateName = "Vorlage X" });

        string lsHtml = File.ReadAllText(new SubjectReport(loSubject, F.Engine).GenerateReport(F.NewReportDir()));
        // The expected state icons are assessment_activated.png for Activated and
        // assessment_locked.png for Completed.
        foreach (string lsValue in new[] { "Prüfung Ost 1", "assessment_activated.png", "Prüfung Ost 2", "assessment_locked.png", "Archiv Ost" })
            Assert.Contains(lsValue, lsHtml);
        Assert.DoesNotContain("Prüfung anderswo", lsHtml);
    }

    [Fact]
    public void TemplateReport_ListsItsAssessmentsAndLicensedUsers_OrSaysThereAreNone()
    {
        // The template itself is not inserted. Its vendor and binding template are the values the
        // licence record below shares.
        var loTemplate = new TemplatesRecord { ID = Guid.NewGuid(), Name = "Vorlage Prüfung", BindingVendor = "Prüfhersteller", BindingTemplate = "VT-PRUEF" };
        AssessmentsRecord loAssessment = Assessment("Prüfung mit Vorlage", AssessmentsRecord.AssessmentState.Stopped);
        loAssessment.IdTemplate = loTemplate.ID;
        var loLicence = new VendortemplatesRecord { ID = Guid.NewGuid(), BindingTemplate = "VT-PRUEF", BindingVendor = "Prüfhersteller", Description = "Lizenz" };
        var loUser = new UsersRecord { ID = Guid.NewGuid(), Name = "Clara Licht", Identity = "1|CLARA|M" };
        F.Insert(loAssessment);
        F.Insert(loLicence);
        F.Insert(loUser);
        // This row links the user to the licence, so the user is expected among the template's
        // licensed users.
        F.Insert(new VendortemplateUserRecord { ID = Guid.NewGuid(), idVendortemplate = loLicence.ID, idUser = loUser.ID });

        string lsHtml = File.ReadAllText(new TemplateReport(loTemplate, F.Engine).GenerateReport(F.NewReportDir()));
        // A Stopped assessment is expected with assessment_deactivated.png. CLARA is the middle
        // field of the user's Identity.
        foreach (string lsValue in new[] { "Vorlage Prüfung", "Prüfhersteller", "Prüfung mit Vorlage", "assessment_deactivated.png", "Clara Licht", "CLARA" })
            Assert.Contains(lsValue, lsHtml);

        // VT-KEINE has no licence record, so the no-licensed-users message is expected and the
        // licensed user from above is not.
        var loUnlicensed = new TemplatesRecord { ID = Guid.NewGuid(), Name = "Vorlage ohne Lizenz", BindingVendor = "Prüfhersteller", BindingTemplate = "VT-KEINE" };
        lsHtml = File.ReadAllText(new TemplateReport(loUnlicensed, F.Engine).GenerateReport(F.NewReportDir()));
        Assert.Contains(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoLicensedUsersFound, lsHtml);
        Assert.DoesNotContain("Clara Licht", lsHtml);
    }

    [Fact]
    public void UserGroupReport_ListsTheGroupsUsersAndAssessments()
    {
        var loGroup = new UsergroupsRecord { ID = Guid.NewGuid(), Name = "Revision" };
        var loUser = new UsersRecord { ID = Guid.NewGuid(), Name = "Dora Dorn", Identity = "1|DORA|M", LastLogin = new DateTime(2024, 2, 3, 4, 5, 0) };
        AssessmentsRecord loAssessment = Assessment("Prüfung Revision", AssessmentsRecord.AssessmentState.Activated);
        F.Insert(loGroup);
        F.Insert(loUser);
        F.Insert(loAssessment);
        F.Insert(new UsergroupUserRecord { ID = Guid.NewGuid(), idUsergroup = loGroup.ID, idUser = loUser.ID });
        F.Insert(new AssessmentUsergroupRecord { ID = Guid.NewGuid(), idUsergroup = loGroup.ID, idAssessment = loAssessment.ID });

        string lsHtml = File.ReadAllText(new UserGroupReport(loGroup, F.Engine).GenerateReport(F.NewReportDir()));
        // LastLogin is expected as day.month.year hour:minute, so 3 February 2024 at 04:05 appears
        // as 03.02.2024 04:05.
        foreach (string lsValue in new[] { "Revision", "Dora Dorn", "DORA", "03.02.2024 04:05", "Prüfung Revision", "assessment_activated.png" })
            Assert.Contains(lsValue, lsHtml);
    }

    /// <summary>
    /// A user assigned to a new assessment (effort 10 h, availability 8 h) with 2 h + 3 h booked on
    /// it (and 4 h deleted), in a user group and with a template licence.
    /// </summary>
    private UsersRecord AssignedUser(string psLogin, string psAssessment)
    {
        // WinLogin and the WinUser of the time entries below both take psLogin, and the middle
        // field of Identity carries the same login.
        var loUser = new UsersRecord { ID = Guid.NewGuid(), Name = psAssessment + " Nutzer", Identity = "1|" + psLogin + "|ME2", WinLogin = psLogin, LicenseAM = true, LicenseAE = true, UserLevelAE = UserLevelAE.Manager };
        AssessmentsRecord loAssessment = Assessment(psAssessment, AssessmentsRecord.AssessmentState.Activated);
        var loGroup = new UsergroupsRecord { ID = Guid.NewGuid(), Name = "Gruppe " + psAssessment };
        var loLicence = new VendortemplatesRecord { ID = Guid.NewGuid(), BindingTemplate = "VT " + psAssessment, Description = "Lizenz " + psAssessment };
        F.Insert(loUser);
        F.Insert(loAssessment);
        // An effort of 10 h against an availability of 8 h gives the 125 % workload that the user
        // report expects (10 / 8 = 1.25).
        F.Insert(new AssessmentUserRecord { ID = Guid.NewGuid(), idAssessment = loAssessment.ID, idUser = loUser.ID, PredictedEffort = 10, Availability = 8, UserIsActive = true });
        // The entries on 4 and 6 March add up to 5 h. The deleted 4 h on 9 March is expected
        // neither in that total nor in the period 04.03.2024 bis 06.03.2024.
        F.Insert(TimeEntry(loAssessment.ID, psLogin, loUser.Name, 2, 4), TimeEntry(loAssessment.ID, psLogin, loUser.Name, 3, 6), TimeEntry(loAssessment.ID, psLogin, loUser.Name, 4, 9, pbDeleted: true));
        F.Insert(loGroup);
        F.Insert(new UsergroupUserRecord { ID = Guid.NewGuid(), idUsergroup = loGroup.ID, idUser = loUser.ID });
        F.Insert(loLicence);
        F.Insert(new VendortemplateUserRecord { ID = Guid.NewGuid(), idVendortemplate = loLicence.ID, idUser = loUser.ID });
        return loUser;
    }

    [Fact]
    public void UserReport_ShowsAssignmentsGroupsLicences_AndTheLicensedTimeEntriesAndPlanning()
    {
        UsersRecord loUser = AssignedUser("ANNA", "Prüfung Anna");
        // ApplicationLicense is static and stays set after a test, so each user report test sets
        // its own licence before rendering.
        PritaNex.Handler.ApplicationLicense = EngineFixture.Licence(new LicenseKey { Name = "License.AddIn.IstZeiten", Value = "ANNA" }, new LicenseKey { Name = "License.AddIn.Planung", Value = "ANNA" });

        // Both add-in flags are passed as true, and the fixture's user holds both add-in keys.
        // "color:red" is expected together with the 125 % workload.
        string lsHtml = File.ReadAllText(new UserReport(loUser, F.Engine, true, true).GenerateReport(F.NewReportDir()));
        foreach (string lsValue in new[] { "Prüfung Anna", "Gruppe Prüfung Anna", "VT Prüfung Anna", "Lizenz Prüfung Anna", L.T_AE_Manager,
                                           "10 " + L.T_Hours, "8 " + L.T_Hours, "125 %", "color:red", "04.03.2024 bis 06.03.2024", "5 " + L.T_Hours })
            Assert.Contains(lsValue, lsHtml);
    }

    [Fact]
    public void UserReport_WithoutTheAddInLicences_HidesTimeEntriesAndPlanning()
    {
        UsersRecord loUser = AssignedUser("ANNA", "Prüfung ohne Add-ins");
        // This licence has no keys. Together with the false flags, the time-entry and planning
        // sections, and the " bis " of their period, must be absent.
        PritaNex.Handler.ApplicationLicense = EngineFixture.Licence();

        string lsHtml = File.ReadAllText(new UserReport(loUser, F.Engine, false, false).GenerateReport(F.NewReportDir()));
        Assert.Contains("Prüfung ohne Add-ins", lsHtml);
        foreach (string lsHidden in new[] { L.T_TimeEntries, L.T_PredictedEffort, L.T_Availability, L.T_Workload, " bis " })
            Assert.DoesNotContain(lsHidden, lsHtml);
    }

    [Fact]
    public void ContainerReport_ShowsTheAssessmentItsUsersReferencesAndChargedHours()
    {
        AssessmentsRecord loAssessment = Assessment("Prüfung Container", AssessmentsRecord.AssessmentState.Activated);
        loAssessment.Subject = "Filiale West";
        loAssessment.TemplateVersion = 2.5;
        loAssessment.PredictedEffort = 24;
        F.Insert(TimeEntry(loAssessment.ID, "ANNA", "Anna Alt", 2, 4, pbCharged: true), TimeEntry(loAssessment.ID, "ANNA", "Anna Alt", 3, 5), TimeEntry(loAssessment.ID, "ANNA", "Anna Alt", 4, 6, pbDeleted: true));
        // Users are keyed by display name. The inactive user is expected wrapped in asterisks, and
        // the active user's counts 7 and 11 are expected as whole cells.
        var loUsers = new SortedDictionary<string, AssessmentUserRecord>
        {
            ["Anna Alt"] = new AssessmentUserRecord { idAssessment = loAssessment.ID, ActiveVarsUserAssigned = 7, VarsUserReported = 11, UserIsActive = true },
            ["Bert Bach"] = new AssessmentUserRecord { idAssessment = loAssessment.ID, UserIsActive = false }
        };
        // References are grouped under the question they belong to.
        var loReferences = new Dictionary<string, List<ExternalReferencesRecord>>
        {
            ["Frage 1"] = new List<ExternalReferencesRecord> { new ExternalReferencesRecord { TaskID = loAssessment.ID, Name = "Beleg", ReferenceString = "https://beleg.example/1", ModifiedBy = "ANNA" } }
        };

        string lsDir = F.NewReportDir();
        // The 500 passed here sets the width of the hours chart written beside the report, which
        // is checked below.
        string lsHtml = File.ReadAllText(new ContainerReport(loAssessment, loUsers, loReferences, F.Engine, true, true).GenerateReport(lsDir, 500));
        // Of the three entries, the expected ">2<" matches the charged 2 h and ">5<" matches the
        // two undeleted entries (2 + 3). The deleted 4 h enters neither figure.
        foreach (string lsValue in new[] { "Prüfung Container", "Filiale West", "2.5", "24 " + L.T_Hours, L.T_Activated, ">7<", ">11<", "*Bert Bach*",
                                           "Frage 1", "Beleg", "https://beleg.example/1", L.T_Charged, ">2<", ">5<" })
            Assert.Contains(lsValue, lsHtml);
        using (Image loChart = Image.FromFile(Path.Combine(lsDir, "container_report_hours.png")))
            Assert.Equal(500, loChart.Width);
    }

    [Fact]
    public void ContainerReport_WithoutTheAddInLicences_ShowsNoHoursNorPlanning()
    {
        AssessmentsRecord loAssessment = Assessment("Prüfung ohne Zeiten", AssessmentsRecord.AssessmentState.Completed);
        loAssessment.PredictedEffort = 24;
        F.Insert(TimeEntry(loAssessment.ID, "ANNA", "Anna Alt", 2, 4, pbCharged: true));
        var loUsers = new SortedDictionary<string, AssessmentUserRecord> { ["Anna Alt"] = new AssessmentUserRecord { idAssessment = loAssessment.ID, PredictedEffort = 3, UserIsActive = true } };

        string lsDir = F.NewReportDir();
        // GenerateReport is called without a width. With both flags false, no chart file is
        // expected.
        string lsHtml = File.ReadAllText(new ContainerReport(loAssessment, loUsers, new Dictionary<string, List<ExternalReferencesRecord>>(), F.Engine, false, false).GenerateReport(lsDir));
        Assert.Contains("Anna Alt", lsHtml);
        // A Completed assessment is expected with the Locked label.
        Assert.Contains(L.T_Locked, lsHtml);
        foreach (string lsHidden in new[] { L.T_Charged, L.T_KeyedInTimes, L.T_PredictedEffort, L.T_Availability })
            Assert.DoesNotContain(lsHidden, lsHtml);
        Assert.False(File.Exists(Path.Combine(lsDir, "container_report_hours.png")));
    }
}
