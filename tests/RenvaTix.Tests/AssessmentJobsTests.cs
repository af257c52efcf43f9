using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using auditDAO.Records;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.Editors;
using DevExpress.XtraScheduler;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using RenvaTix;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUIControllers;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;

/// <summary>
/// The jobs of the ribbon's Assessment group and of the assessments pane (calendar and list), each
/// started as its user starts it (ribbon button after a click on the entry, dialog fields and
/// buttons, questions answered) on the window of ManagerFixture, and checked in the service's data.
/// </summary>
[Collection("manager")]
public class AssessmentJobsTests
{
    private readonly ManagerFixture F;
    private frmMain M => F.Main;

    public AssessmentJobsTests(ManagerFixture poFixture)
    {
        F = poFixture;
        F.Ui(() =>
        {
            M.dciAssessments.Selected = true;
            F.Click("biMonthView");
        });
    }

    [Fact]
    public void Assessment_CreatedInTheDialog_ShowsInCalendarAndList_IsEditedAndDeleted()
    {
        SubjectsRecord loSubject = Subject("Gegenstand Nord");
        Task loCreate = F.Begin(() => F.Click("biCreateAssessment"));
        frmAssessmentCUDialog loDialog = F.WaitForForm<frmAssessmentCUDialog>();
        F.Ui(() =>
        {
            Fill(loDialog, "Prüfung Nord", loSubject, DateTime.Today, DateTime.Today.AddDays(4));
            F.Click("btnOK", loDialog);
        });
        F.Done(loCreate);
        AssessmentsRecord loAR = F.Engine.DAOReadAllAssessments().Single(a => a.Name == "Prüfung Nord");
        Assert.Equal(loSubject.ID, loAR.IdSubject);
        Assert.Equal(DateTime.Today.AddDays(4), loAR.EndDate);
        Assert.Equal(DateTime.Today.AddDays(5), F.Ui(() => Entry(loAR.ID).End));
        Assert.Contains(F.Ui(() => M.sgAssessments.PrimaryGrid.Rows.Cast<GridRow>().ToList()), r => ((AssessmentsRecord)r.Tag).ID == loAR.ID);

        // A new assessment can be worked on: the ribbon offers edit, activate and delete for it.
        Select(loAR.ID);
        F.WaitUntil(() => F.Ui(() => M.biEditAssessment.Enabled && M.biAssessmentActivate.Enabled && M.biDeleteAssessment.Enabled), "the commands of a new assessment");

        Task loEdit = F.Begin(() => F.Click("biEditAssessment"));
        loDialog = F.WaitForForm<frmAssessmentCUDialog>();
        F.Ui(() =>
        {
            loDialog.txtName.Text = "Prüfung Nord 2026";
            loDialog.dtiEnd.Value = DateTime.Today.AddDays(9);
            F.Click("btnOK", loDialog);
        });
        F.Done(loEdit);
        loAR = F.Engine.DAOReadAssessmentById(loAR.ID);
        Assert.Equal("Prüfung Nord 2026", loAR.Name);
        Assert.Equal(DateTime.Today.AddDays(9), loAR.EndDate);
        Assert.Equal("Prüfung Nord 2026", F.Ui(() => Entry(loAR.ID).Subject));

        Select(loAR.ID);
        Task loDelete = F.Begin(() => F.Click("biDeleteAssessment"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.Null(F.Engine.DAOReadAssessmentById(loAR.ID));
        Assert.Null(F.Ui(() => Entry(loAR.ID)));
        Assert.DoesNotContain(F.Ui(() => M.sgAssessments.PrimaryGrid.Rows.Cast<GridRow>().ToList()), r => ((AssessmentsRecord)r.Tag).ID == loAR.ID);
    }

    [Fact]
    public void AssessmentDialog_RefusesAnEmptyName_AndStaysOpen()
    {
        SubjectsRecord loSubject = Subject("Gegenstand Leer");
        int liCount = F.Engine.DAOReadAllAssessments().Count;
        Task loCreate = F.Begin(() => F.Click("biCreateAssessment"));
        frmAssessmentCUDialog loDialog = F.WaitForForm<frmAssessmentCUDialog>();
        F.Ui(() => Fill(loDialog, " ", loSubject, DateTime.Today, DateTime.Today));
        Task loOK = F.Begin(() => F.Click("btnOK", loDialog));
        Assert.Equal(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, F.WaitForMessage());
        F.Done(loOK);
        Assert.True(F.Ui(() => loDialog.Visible));
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loCreate);
        Assert.Equal(liCount, F.Engine.DAOReadAllAssessments().Count);
    }

    [Fact]
    public void TimeEntries_OfAnActivatedAssessment_WrittenInTheDialog_AndReadBack()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Zeiten", DateTime.Today, DateTime.Today.AddDays(3)));
        Select(loAR.ID);
        F.Ui(() => F.Click("biAssessmentActivate"));
        Assert.Equal(AssessmentsRecord.AssessmentState.Activated, F.Engine.DAOReadAssessmentById(loAR.ID).State);

        Task loDialogTask = F.Begin(() => F.Click("biAssessmentTimeEntries"));
        frmTimeEntriesDialog loDialog = F.WaitForForm<frmTimeEntriesDialog>();
        Task loCreate = F.Begin(() => F.Click("biCreateTimeEntry", loDialog));
        frmTimeEntryCUDialog loEntry = F.WaitForForm<frmTimeEntryCUDialog>();
        F.Ui(() =>
        {
            loEntry.ctTaskUsers.SelectedIndex = loEntry.ctTaskUsers.Nodes.Cast<Node>().ToList().FindIndex(n => n.Cells[1].Text == ManagerFixture.WinUser);
            loEntry.dblHours.Value = 6.5;
            loEntry.txtWork.Text = "Belegprüfung";
            F.Click("btnOK", loEntry);
        });
        F.Done(loCreate);
        TimeEntriesRecord loWritten = F.Engine.TimeEntriesRead(loAR.ID).Single();
        Assert.Equal(ManagerFixture.WinUser, loWritten.WinUser);
        Assert.Equal(6.5, loWritten.Hours);
        Assert.Equal("Belegprüfung", loWritten.Description);
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loDialogTask);

        loDialogTask = F.Begin(() => F.Click("biAssessmentTimeEntries"));
        loDialog = F.WaitForForm<frmTimeEntriesDialog>();
        Assert.Equal("Belegprüfung", F.Ui(() => loDialog.lvTimeEntries.Items.Cast<ListViewItem>().Single().SubItems[5].Text));
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loDialogTask);
    }

    [Fact]
    public void LockedAssessment_Archived_LeavesTheCalendar_AndShowsInTheArchiveTree()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Archiv", DateTime.Today, DateTime.Today.AddDays(1)));
        Select(loAR.ID);
        Task loLock = F.Begin(() => F.Click("biAssessmentLock"));
        string lsQuestion = F.WaitForMessage(DialogResult.Yes);
        F.Done(loLock);
        // The question names the assessment once; the paragraph break stands between its sentences.
        Assert.Single(lsQuestion.Split(new[] { "Prüfung Archiv" }, StringSplitOptions.None).Skip(1));
        Assert.Equal(AssessmentsRecord.AssessmentState.Completed, F.Engine.DAOReadAssessmentById(loAR.ID).State);

        Select(loAR.ID);
        Task loArchive = F.Begin(() => F.Click("biAssessmentArchive"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loArchive);
        Assert.Null(F.Engine.DAOReadAssessmentById(loAR.ID));
        Assert.Null(F.Ui(() => Entry(loAR.ID)));
        Assert.Contains(F.Ui(() => M.advArchivesTree.Nodes[0].Nodes.Cast<Node>().Select(n => n.Text).ToList()), t => t == "Prüfung Archiv");
    }

    [Fact]
    public void TextFilter_HidesTheAssessmentInListAndCalendar_UntilCleared()
    {
        AssessmentsRecord loOne = F.NewAssessment("Prüfung Filter Eins", DateTime.Today, DateTime.Today);
        AssessmentsRecord loTwo = Shown(F.NewAssessment("Prüfung Filter Zwei", DateTime.Today, DateTime.Today));
        F.Ui(() => F.Click("biListView"));
        F.Done(F.Begin(() => F.Click("biRefreshWS")));
        F.Ui(() => M.txtFilter.Text = "filter zwei");
        Assert.Equal("Eins: -/-, Zwei: list/calendar", Shows(loOne.ID, loTwo.ID));
        F.Ui(() => F.Click("btnClearFilter"));
        Assert.Equal("Eins: list/calendar, Zwei: list/calendar", Shows(loOne.ID, loTwo.ID));
    }

    /// <summary>
    /// Copy from the calendar's menu, then from the ribbon in the list: the service compiles each
    /// copy of the signed template's assessment for its statistics, and the second is numbered.
    /// </summary>
    [Fact]
    public void Copy_FromTheCalendarMenuAndInTheListFromTheRibbon_MakesCountedCopies()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Kopie", DateTime.Today, DateTime.Today.AddDays(2)));
        string lsCopy = "Prüfung Kopie - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_IsCopy;
        Select(loAR.ID);
        F.Ui(() => F.Click("moCICopy", Calendar));
        AssessmentsRecord loCopy = F.Engine.DAOReadAllAssessments().Single(a => a.Name == lsCopy);
        Assert.Equal(1, loCopy.AllVariablesTotal);
        Assert.NotNull(F.Ui(() => Entry(loCopy.ID)));

        F.Ui(() =>
        {
            F.Click("biListView");
            M.sgAssessments.PrimaryGrid.ClearSelectedRows();
            Row(loAR.ID).SetActive(true);
            Row(loAR.ID).IsSelected = true;
            F.Click("biAssessmentCopy");
        });
        Assert.Equal(1, F.Engine.DAOReadAllAssessments().Single(a => a.Name == lsCopy + " (1)").AllVariablesTotal);
    }

    /// <summary>
    /// A Copy the service refuses (the assessment's template is unsigned, so its copy can't be
    /// compiled; the signature check stays in force) leaves no copy and no progress window.
    /// </summary>
    [Fact]
    public void Copy_OfAnUnsignedAssessment_IsRefused_AndLeavesNothingBehind()
    {
        F.Engine.InstallTemplateContainer(F.Service.SignedTemplateFile("Vorlage ohne Signatur", false), false, DateTime.Now, Guid.Empty);
        TemplatesRecord loUnsigned = F.Engine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage ohne Signatur");
        AssessmentsRecord loAR = Shown(F.Service.NewAssessment(F.Engine, "Prüfung unsigniert", DateTime.Today, DateTime.Today, loUnsigned));
        int liCount = F.Engine.DAOReadAllAssessments().Count;
        int liFiles = Directory.GetFiles(ServiceInterchanger.Interchangers.Interchanger.AssessmentsFolder).Length;
        Select(loAR.ID);
        Task loCopy = F.Begin(() => F.Click("biAssessmentCopy"));
        Assert.Contains("nicht signiert", F.WaitForMessage());
        F.Done(loCopy);
        Assert.Equal(liCount, F.Engine.DAOReadAllAssessments().Count);
        Assert.Equal(liFiles, Directory.GetFiles(ServiceInterchanger.Interchangers.Interchanger.AssessmentsFolder).Length);
        Assert.False(F.Ui(() => Application.OpenForms.OfType<PritaNex.GUI.Dialogs.FormProgressInfo>().Any()));
    }

    /// <summary>
    /// Recalc from the calendar menu's "More…" counts the compiled container's variables anew.
    /// </summary>
    [Fact]
    public void Recalc_FromTheCalendarMenu_CountsTheAssessmentsVariables()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Statistik", DateTime.Today, DateTime.Today.AddDays(1)));
        Assert.Equal(0, F.Engine.DAOReadAssessmentById(loAR.ID).AllVariablesTotal);
        Select(loAR.ID);
        F.Ui(() => F.Click("moCIRecalcAssessment", Calendar));
        Assert.Equal(1, F.Engine.DAOReadAssessmentById(loAR.ID).AllVariablesTotal);
    }

    /// <summary>
    /// The assessment's container, checked out from the calendar menu and changed outside (as the
    /// editor does), is checked in again with "Replace assessment…".
    /// </summary>
    [Fact]
    public void ReplaceContainer_ChecksInTheCheckedOutContainer_WithItsChangedValue()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Ersatz", DateTime.Today, DateTime.Today.AddDays(1)));
        string lsFile = Path.Combine(F.Service.Folder, "Prüfung Ersatz." + F.Engine.AppHandler.BrandingSettings.ApplicationsFileExtension);
        Select(loAR.ID);
        Task loCheckOut = F.Begin(() => F.Click("moCIDLContainer", Calendar));
        F.AnswerFileDialog(lsFile);
        F.Done(loCheckOut);
        Assert.Equal(250m, Revenue(lsFile, 300m));

        Task loReplace = F.Begin(() => F.Click("moCIReplaceAssessment", Calendar));
        F.AnswerFileDialog(lsFile);
        F.WaitForMessage(DialogResult.Yes);
        Assert.Equal(string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentReplacementSuccess, Environment.NewLine + Environment.NewLine), F.WaitForMessage());
        F.Done(loReplace);
        F.Engine.CheckOutAssessmentContainer(loAR.ID, lsFile);
        Assert.Equal(300m, Revenue(lsFile));
    }

    /// <summary>
    /// The value of "Umsatz" in the container file; pnNew, when given, is set afterwards and saved
    /// as the editor saves.
    /// </summary>
    private static decimal Revenue(string psFile, decimal? pnNew = null)
    {
        using (var loC = new AuditHandler.Container())
        {
            loC.LoadContainer(false, psFile, true);
            var loRevenue = loC.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassVariableItem>().Single(i => i.Name == "Umsatz");
            decimal lnValue = Convert.ToDecimal(loRevenue.Assignment.Value);
            if (pnNew != null)
            {
                loRevenue.Assignment = new AuditData.DatastoreItems.ClassElements.ClassVariableAssignment { Value = pnNew };
                loC.SaveContainer(false, null, true);
            }
            return lnValue;
        }
    }

    private string Shows(Guid poOne, Guid poTwo) => F.Ui(() =>
        string.Format("Eins: {0}/{1}, Zwei: {2}/{3}", Row(poOne).Visible ? "list" : "-", Entry(poOne) != null ? "calendar" : "-",
                      Row(poTwo).Visible ? "list" : "-", Entry(poTwo) != null ? "calendar" : "-"));

    [Fact]
    public void Resources_AfterTheStateIsChosen_ShowTheUsersInTheDialog()
    {
        Task loOpen = F.Begin(() => F.Click("btnRessourcePlanningRibbon"));
        FrmResourcesGrid loDialog = AfterState<FrmResourcesGrid>();
        Assert.Contains(F.Ui(() => loDialog.SuperGrid.PrimaryGrid.Rows.Cast<GridRow>().Select(r => (r.Tag as UsersRecord)?.WinLogin).ToList()), l => l == ManagerFixture.WinUser);
        // The grid's window stands inside the dialog (it is made with the dialog, not before it).
        Assert.True(F.Ui(() => loDialog.RectangleToScreen(loDialog.ClientRectangle).Contains(loDialog.SuperGrid.PointToScreen(Point.Empty))));
        F.Ui(() => F.Click("btnClose", loDialog));
        F.Done(loOpen);
    }

    /// <summary>
    /// With no state stored, the resource planning asks for it; cancelled there, it ends and leaves
    /// its named lock to other users.
    /// </summary>
    [Fact]
    public void Resources_StateNotChosen_LeaveTheirLockFree()
    {
        DatabaseInfoRecord loInfo = F.Engine.DAOReadDatabaseInfo();
        loInfo.State = "";
        F.Engine.DAOUpdateDatabaseinfo(loInfo);
        Task loOpen = F.Begin(() => F.Click("btnRessourcePlanningRibbon"));
        frmSelectState loState = F.WaitForForm<frmSelectState>();
        F.Ui(() => F.Click("btnCancel", loState));
        F.Done(loOpen);
        AMEngine.Engine loOther = F.Service.NewEngine("OTHER");
        string lsLock = PritaNex.Handler.LanguageHandler.AllText.Specials.T_NamedLockRessourceplanning;
        loOther.StartOrRefreshLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, 60, lsLock);
        loOther.UnLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, lsLock);
    }

    [Fact]
    public void Appointment_WithTwoParticipantsChosen_IsStoredWithThem()
    {
        frmCustomAppointment loForm = NewAppointment("Termin Teilnehmer", out Task loCreate);
        Task loChoose = F.Begin(() => F.Click("btnParticipants", loForm));
        frmSelectParticipantsDialog loParticipants = F.WaitForForm<frmSelectParticipantsDialog>();
        F.Ui(() =>
        {
            foreach (string lsName in new[] { "Tester", "Other" })
                loParticipants.lbParticipants.SetSelected(loParticipants.lbParticipants.Items.IndexOf(lsName), true);
            F.Click("btnOk", loParticipants);
        });
        F.Done(loChoose);
        F.Ui(() => F.Click("btnOK", loForm));
        F.Done(loCreate);
        AppointmentsRecord loStored = F.Engine.DAOReadAllAppointments().Single(a => a.Subject == "Termin Teilnehmer");
        Assert.Equal(new[] { "OTHER", "TESTER" }, loStored.ParticipantLogins.Split(new[] { ", " }, StringSplitOptions.None).OrderBy(l => l));
    }

    /// <summary>
    /// A daily series of three, entered in the appointment and recurrence forms. "Only this
    /// occurrence" makes the changed occurrence a row of its own (its series as base), also when it
    /// is changed again; the series keeps its row.
    /// </summary>
    [Fact]
    public void Occurrence_EditedAlone_GetsARowOfItsOwn_AndTheSeriesKeepsItsRow()
    {
        frmCustomAppointment loForm = NewAppointment("Serie", out Task loCreate);
        F.Ui(() => { loForm.txtStartTime.Text = "09:00"; loForm.txtEndTime.Text = "10:00"; loForm.dtiEnd.Value = loForm.dtiStart.Value; });
        Task loRecurrence = F.Begin(() => F.Click("btnRecurrence", loForm));
        frmCustomAppointmentRecurrence loPattern = F.WaitForForm<frmCustomAppointmentRecurrence>();
        F.Ui(() =>
        {
            F.Click("MyChkDaily", loPattern);
            loPattern.MySpinRangeOccurrencesCount.Focus();
            loPattern.MySpinRangeOccurrencesCount.Text = "3";
            // The click on OK takes the focus from the count.
            loPattern.MyBtnOk.Focus();
            F.Click("MyBtnOk", loPattern);
        });
        F.Done(loRecurrence);
        F.Ui(() => F.Click("btnOK", loForm));
        F.Done(loCreate);
        AppointmentsRecord loSeries = F.Engine.DAOReadAllAppointments().Single(a => a.Subject == "Serie");
        Assert.Equal(3, loSeries.OccurrenceCount);

        foreach (string lsSubject in new[] { "Einzeln", "Einzeln 2" })
        {
            Select(() => Entries().Single(a => a.RecurrencePattern != null && a.Start.Date == loSeries.StartDate.Date.AddDays(1)));
            Task loEdit = F.Begin(() => F.Click("moCIEdit", Calendar));
            frmEditRecurringAppointment loChoice = F.WaitForForm<frmEditRecurringAppointment>();
            F.Ui(() => { loChoice.rg.SelectedIndex = 0; F.Click("btnOk", loChoice); });
            loForm = F.WaitForForm<frmCustomAppointment>();
            F.Ui(() => { loForm.txtSubject.Text = lsSubject; F.Click("btnOK", loForm); });
            F.Done(loEdit);
            AppointmentsRecord loChanged = F.Engine.DAOReadAllAppointments().Single(a => a.Type == (int)AppointmentType.ChangedOccurrence);
            Assert.Equal((lsSubject, loSeries.ID), (loChanged.Subject, loChanged.RecurrenceBaseID));
        }
        loSeries = F.Engine.DAOReadAppointment(loSeries.ID);
        Assert.Equal(("Serie", (int)AppointmentType.Pattern), (loSeries.Subject, loSeries.Type));
    }

    /// <summary>
    /// The permissions dialog of the assessment's edit dialog: two users with an editor licence and
    /// a predicted effort given to the variable show in its row, and are stored in the assessment's
    /// container when the dialog closes.
    /// </summary>
    [Fact]
    public void Permissions_TwoUsersAndAnEffortGivenToAVariable_AreStoredInTheContainer()
    {
        var loUsers = new[] { new UsersRecord { ID = Guid.NewGuid(), Name = "Prüfer Eins", Identity = "1|PRUEFER1|E" },
                              new UsersRecord { ID = Guid.NewGuid(), Name = "Prüfer Zwei", Identity = "1|PRUEFER2|E" } };
        F.Service.Insert(loUsers);
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Rechte", DateTime.Today, DateTime.Today.AddDays(3)));
        Select(loAR.ID);
        Task loEdit = F.Begin(() => F.Click("biEditAssessment"));
        frmAssessmentCUDialog loDialog = F.WaitForForm<frmAssessmentCUDialog>();
        Task loOpen = F.Begin(() => F.Click("btnPermissions", loDialog));
        frmEditVariableUsersDialog loPermissions = AfterState<frmEditVariableUsersDialog>();
        F.Ui(() =>
        {
            loPermissions.advPermissionsTree.SelectedNode = loPermissions.advPermissionsTree.FindNodeByText("Umsatz");
            foreach (ListViewItem loUser in loPermissions.lvUsersAndGroups.Items) loUser.Selected = loUser.Text.StartsWith("Prüfer");
            F.Click("btnAdd", loPermissions);
        });
        Task loEffort = F.Begin(() => F.Click("btnPredictedEffort", loPermissions));
        frmEffortPrediction loEffortDialog = F.WaitForForm<frmEffortPrediction>();
        F.Ui(() => { loEffortDialog.diEffort.Value = 12.5; F.Click("btnOK", loEffortDialog); });
        F.Done(loEffort);
        Assert.Equal(new[] { "Umsatz", "Prüfer Eins; Prüfer Zwei", 12.5.ToString() },
                     F.Ui(() => loPermissions.advPermissionsTree.FindNodeByText("Umsatz").Cells.Cast<Cell>().Take(3).Select(c => c.Text)));

        F.Ui(() => F.Click("btnClose", loPermissions));
        F.Done(loOpen);
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loEdit);

        string lsFile = Path.Combine(F.Service.Folder, "Prüfung Rechte." + F.Engine.AppHandler.BrandingSettings.ApplicationsFileExtension);
        F.Engine.CheckOutAssessmentContainer(loAR.ID, lsFile);
        using (var loC = new AuditHandler.Container())
        {
            loC.LoadContainer(false, lsFile, true);
            var loRevenue = loC.DatastoreHandler.GetItems<AuditData.DatastoreItems.ClassElements.BaseClassVariableItem>().Single(i => i.Name == "Umsatz");
            Assert.Equal(12.5, loRevenue.PredictedEffortHours);
            Assert.Equal(loUsers.Select(u => u.ID).OrderBy(g => g), loRevenue.Permissions.Select(p => p.LegitimatedID).OrderBy(g => g));
        }
    }

    /// <summary>
    /// A user group named like a user of the assessment: the permissions dialog opens and lists it.
    /// </summary>
    [Fact]
    public void Permissions_OfAGroupNamedLikeAUser_ListTheGroup()
    {
        F.Service.Insert(new UsersRecord { ID = Guid.NewGuid(), Name = "Revisor", Identity = "1|REVISOR|E" });
        var loGroup = new UsergroupsRecord { ID = Guid.NewGuid(), Name = "Revisor" };
        F.Service.Insert(loGroup);
        try
        {
            AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Namen", DateTime.Today, DateTime.Today.AddDays(3)));
            Select(loAR.ID);
            Task loEdit = F.Begin(() => F.Click("biEditAssessment"));
            frmAssessmentCUDialog loDialog = F.WaitForForm<frmAssessmentCUDialog>();
            Task loOpen = F.Begin(() => F.Click("btnPermissions", loDialog));
            frmEditVariableUsersDialog loPermissions = AfterState<frmEditVariableUsersDialog>();
            Assert.Contains(F.Ui(() => loPermissions.lvUsersAndGroups.Items.Cast<ListViewItem>().Select(i => i.Tag).ToList()), t => (t as UsergroupsRecord)?.ID == loGroup.ID);
            F.Ui(() => F.Click("btnClose", loPermissions));
            F.Done(loOpen);
            F.Ui(() => F.Click("btnCancel", loDialog));
            F.Done(loEdit);
        }
        finally
        {
            F.Engine.DAODeleteUsergroups(new List<UsergroupsRecord> { loGroup });
        }
    }

    [Fact]
    public void FinalReport_BuiltFromTheRibbon_OnTheChosenWordTemplate_HoldsTheTextAndTheChart()
    {
        // The Word template installed in the maintenance window's Office templates (they stay on the service, where
        // the report's dialog offers them), the chart template copied into the customer's template folder.
        string lsDotx = Path.Combine(F.Service.Folder, "Bericht.dotx");
        using (WordprocessingDocument loDotx = WordprocessingDocument.Create(lsDotx, WordprocessingDocumentType.Template))
            loDotx.AddMainDocumentPart().Document = new W.Document(new W.Body());
        Task loTools = F.Begin(() => F.Click("biShowMaintanance"));
        frmMaintenance loMaintenance = F.WaitForForm<frmMaintenance>();
        Task loOffice = F.Begin(() => F.Click("btnManageOfficeTemplates", loMaintenance));
        frmOfficeTemplatesCUDialog loOfficeTemplates = F.WaitForForm<frmOfficeTemplatesCUDialog>();
        Task loInstall = F.Begin(() => F.Click("btnInstallWord", loOfficeTemplates));
        F.AnswerFileDialog(lsDotx);
        Assert.Contains("Bericht.dotx", F.WaitForMessage());
        F.Done(loInstall);
        F.Ui(() => F.Click("btnClose", loOfficeTemplates));
        F.Done(loOffice);
        F.Ui(() => loMaintenance.Close());
        F.Done(loTools);
        using (SpreadsheetDocument loChart = SpreadsheetDocument.Create(Path.Combine(F.Engine.AppHandler.SystemSettings.ResolvedCustomTemplatesDir, "Column-Chart.xlsx"), SpreadsheetDocumentType.Workbook))
            loChart.AddWorkbookPart().Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();

        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Bericht", DateTime.Today, DateTime.Today.AddDays(2)));
        Select(loAR.ID);
        Task loBuild = F.Begin(() => F.Click("biBuildFinalReport"));
        frmSelectDotxDialog loDialog = F.WaitForForm<frmSelectDotxDialog>();
        F.Ui(() =>
        {
            loDialog.lvTemplates.Items["Bericht.dotx"].Selected = true;
            F.Click("btnOK", loDialog);
        });
        F.Done(loBuild);

        using (WordprocessingDocument loReport = WordprocessingDocument.Open(Path.Combine(F.Engine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir, "Prüfung Bericht.docx"), false))
        {
            Assert.Contains("Umsatz im Bild:", loReport.MainDocumentPart.Document.InnerText);
            Assert.Single(loReport.MainDocumentPart.ImageParts);
        }
    }

    /// <summary>
    /// Activate on an entry the calendar still shows deactivated, while the assessment was
    /// activated meanwhile (from another place), leaves it activated.
    /// </summary>
    [Fact]
    public void Activate_OfAnAssessmentActivatedMeanwhile_LeavesItActivated()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Zweitaktivierung", DateTime.Today, DateTime.Today.AddDays(1)));
        F.Engine.ActivateAssessment(F.Engine.DAOReadAssessmentById(loAR.ID));
        Select(loAR.ID);
        F.Ui(() => F.Click("biAssessmentActivate"));
        Assert.Equal(AssessmentsRecord.AssessmentState.Activated, F.Engine.DAOReadAssessmentById(loAR.ID).State);
    }

    /// <summary>
    /// The entry's end pulled one day further ends the assessment a day later.
    /// </summary>
    [Fact]
    public void Resize_OfTheEntryByOneDay_EndsTheAssessmentOneDayLater()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Verlängert", DateTime.Today, DateTime.Today.AddDays(1)));
        Released("AppointmentResized", loAR.ID, 0, 1);
        Assert.Equal(DateTime.Today.AddDays(2), F.Engine.DAOReadAssessmentById(loAR.ID).EndDate);
    }

    /// <summary>
    /// The entry dropped two days later moves the assessment and keeps its length.
    /// </summary>
    [Fact]
    public void Drop_OfTheEntryTwoDaysLater_MovesTheAssessment_AndKeepsItsLength()
    {
        AssessmentsRecord loAR = Shown(F.NewAssessment("Prüfung Verschoben", DateTime.Today, DateTime.Today.AddDays(1)));
        Released("AppointmentDrop", loAR.ID, 2, 2);
        AssessmentsRecord loStored = F.Engine.DAOReadAssessmentById(loAR.ID);
        Assert.Equal(DateTime.Today.AddDays(2), loStored.StartDate);
        Assert.Equal(DateTime.Today.AddDays(3), loStored.EndDate);
    }

    /// <summary>
    /// A new appointment from the calendar's menu over three selected days spans those three days.
    /// </summary>
    [Fact]
    public void Appointment_CreatedOverThreeSelectedDays_SpansThem()
    {
        frmCustomAppointment loForm = NewAppointment("Termin drei Tage", out Task loCreate, new TimeInterval(DateTime.Today, DateTime.Today.AddDays(3)));
        F.Ui(() => F.Click("btnOK", loForm));
        F.Done(loCreate);
        AppointmentsRecord loStored = F.Engine.DAOReadAllAppointments().Single(a => a.Subject == "Termin drei Tage");
        Assert.Equal((DateTime.Today, DateTime.Today.AddDays(3)), (loStored.StartDate, loStored.EndDate));
    }

    /// <summary>
    /// After a reload of the calendar failed on the database, a new appointment is still stored.
    /// </summary>
    [Fact]
    public void Appointment_CreatedAfterAFailedReload_IsStored()
    {
        string lsDatabase = F.Field<string>("msConnectionString", F.Service);
        EngineFixture.Execute(lsDatabase, "ALTER TABLE termine RENAME TO termine_weg");
        try
        {
            F.Ui(() => Assert.ThrowsAny<Exception>(() => Calendar.RefreshOrReloadCalendarEntries(null)));
        }
        finally
        {
            EngineFixture.Execute(lsDatabase, "ALTER TABLE termine_weg RENAME TO termine");
        }
        frmCustomAppointment loForm = NewAppointment("Termin nach Fehler", out Task loCreate);
        F.Ui(() => F.Click("btnOK", loForm));
        F.Done(loCreate);
        F.Done(F.Begin(() => F.Click("biRefreshWS")));
        Assert.Contains(F.Engine.DAOReadAllAppointments(), a => a.Subject == "Termin nach Fehler");
    }

    /// <summary>
    /// The in-place editor of an appointment (F2) left with Escape frees the appointment's lock.
    /// </summary>
    [Fact]
    public void InplaceEditor_OfAnAppointmentLeftWithEscape_FreesItsLock()
    {
        // On the last day shown, which the other tests' entries leave free, so that it gets a bar.
        DateTime ldDay = F.Field<DateTime>("mVisibleEnd", M.scAssessments).AddDays(-1);
        frmCustomAppointment loForm = NewAppointment("Termin Umbenennen", out Task loCreate, new TimeInterval(ldDay, ldDay.AddDays(1)));
        F.Ui(() => F.Click("btnOK", loForm));
        F.Done(loCreate);
        F.Done(F.Begin(() => F.Click("biRefreshWS")));
        Guid loID = F.Engine.DAOReadAllAppointments().Single(a => a.Subject == "Termin Umbenennen").ID;
        Select(() => M.scAssessments.DataStorage.Appointments.Items.Single(a => a.Subject == "Termin Umbenennen"));
        F.Ui(() =>
        {
            KeyDown(M.scAssessments, Keys.F2);
            KeyDown(F.Field<InplaceEditorEx>("mEditor", M.scAssessments), Keys.Escape);
        });
        AMEngine.Engine loOther = F.Service.NewEngine("OTHER");
        loOther.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, loID, 60);
        loOther.UnLock(AMEngine.Engine.LockTarget.Appointment, loID, "", false);
    }

    #region Helpers

    /// <summary>
    /// The dialog of type T that a command opens, after the state of the holidays is chosen when
    /// it is asked for.
    /// </summary>
    private T AfterState<T>() where T : Form
    {
        Form loOpened = null;
        F.WaitUntil(() => (loOpened = F.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && (f is frmSelectState || f is T)))) != null, "the state or " + typeof(T).Name);
        if (loOpened is frmSelectState loState)
        {
            F.Ui(() =>
            {
                loState.cboState.SelectedItem = loState.cboState.Items.Cast<string>().First(s => s.EndsWith("(BY)"));
                F.Click("btnOK", loState);
            });
        }
        return F.WaitForForm<T>();
    }

    /// <summary>
    /// The calendar's "new appointment" (context menu on the days poDays selected, default today):
    /// its form with the subject, without a reminder.
    /// </summary>
    private frmCustomAppointment NewAppointment(string psSubject, out Task poCreate, TimeInterval poDays = null)
    {
        Select(() => null);
        F.Ui(() => typeof(SchedulerControl).GetProperty("SelectedInterval").SetValue(M.scAssessments, poDays ?? new TimeInterval(DateTime.Today, DateTime.Today.AddDays(1))));
        poCreate = F.Begin(() => F.Click("moCICreateApt", Calendar));
        frmCustomAppointment loForm = F.WaitForForm<frmCustomAppointment>();
        F.Ui(() => { loForm.txtSubject.Text = psSubject; loForm.chkReminder.Checked = false; });
        return loForm;
    }

    private SubjectsRecord Subject(string psName)
    {
        F.Engine.DAOCreateSubject(psName, "", Guid.Empty, false);
        return F.Engine.DAOReadSubject(psName);
    }

    /// <summary>
    /// The dialog's fields; the template is the one the fixture installed.
    /// </summary>
    private void Fill(frmAssessmentCUDialog poDialog, string psName, SubjectsRecord poSubject, DateTime pdStart, DateTime pdEnd)
    {
        poDialog.txtName.Text = psName;
        poDialog.cboSubject.SelectedItem = poDialog.cboSubject.Items.Cast<ComboItem>().First(i => ((SubjectsRecord)i.Tag).ID == poSubject.ID);
        poDialog.cboTemplate.SelectedItem = poDialog.cboTemplate.Items.Cast<ComboItem>().First(i => ((TemplatesRecord)i.Tag).ID == F.Service.Template.ID);
        poDialog.dtiStart.Value = pdStart;
        poDialog.dtiEnd.Value = pdEnd;
    }

    /// <summary>
    /// An assessment made through the engine, after the calendar's refresh button brought it in.
    /// </summary>
    private AssessmentsRecord Shown(AssessmentsRecord poAR)
    {
        F.Engine.UnLock(AMEngine.Engine.LockTarget.Assessment, poAR.ID, "", true);
        F.Done(F.Begin(() => F.Click("biRefreshWS")));
        Assert.NotNull(F.Ui(() => Entry(poAR.ID)));
        return poAR;
    }

    private ScheduleAssessmentController Calendar => F.Field<ScheduleAssessmentController>("moScheduleAssessmentCtl");

    private Appointment Entry(Guid poID) =>
        M.scAssessments.DataStorage.Appointments.Items.FirstOrDefault(a => (a.CustomFields["ASSESSMENT"] as AssessmentsRecord)?.ID == poID);

    private GridRow Row(Guid poID) =>
        M.sgAssessments.PrimaryGrid.Rows.Cast<GridRow>().First(r => ((AssessmentsRecord)r.Tag).ID == poID);

    /// <summary>
    /// The entries the calendar shows (a series by its occurrences).
    /// </summary>
    private List<Appointment> Entries() =>
        (List<Appointment>)typeof(SchedulerControl).GetMethod("VisibleAppointments", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(M.scAssessments, null);

    private void Select(Guid poID) => Select(() => Entry(poID));

    private static void KeyDown(Control poControl, Keys peKey) =>
        typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(poControl, new object[] { new KeyEventArgs(peKey) });

    /// <summary>
    /// The calendar's event psEvent (AppointmentResized or AppointmentDrop) as it raises it when
    /// the entry of poID is let go with its start and end moved by the days given.
    /// </summary>
    private void Released(string psEvent, Guid poID, int piStartDays, int piEndDays) => F.Ui(() =>
    {
        var loEdited = (Appointment)typeof(Appointment).GetMethod("Copy", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Entry(poID), null);
        DateTime ldEnd = loEdited.End.AddDays(piEndDays);
        loEdited.Start = loEdited.Start.AddDays(piStartDays);
        loEdited.End = ldEnd;
        EventArgs loArgs = psEvent == "AppointmentDrop" ? new AppointmentDragEventArgs(loEdited) : (EventArgs)new AppointmentResizeEventArgs(loEdited);
        ((Delegate)typeof(SchedulerControl).GetField(psEvent, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(M.scAssessments)).DynamicInvoke(M.scAssessments, loArgs);
    });

    /// <summary>
    /// A click on the entry poEntry gives in the calendar (null: an empty day): it is selected,
    /// the calendar has the focus, and its mouse-up starts the window's update of the ribbon and
    /// the context menu.
    /// </summary>
    private void Select(Func<Appointment> poEntry) => F.Ui(() =>
    {
        M.scAssessments.SelectedAppointments.Clear();
        if (poEntry() != null) M.scAssessments.SelectedAppointments.Add(poEntry());
        M.ActiveControl = M.scAssessments;
        typeof(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(M.scAssessments, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });
    });

    #endregion
}
