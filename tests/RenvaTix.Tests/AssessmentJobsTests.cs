using System;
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
        Form loOpened = null;
        F.WaitUntil(() => (loOpened = F.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && (f is frmSelectState || f is FrmResourcesGrid)))) != null, "the state or the resources");
        if (loOpened is frmSelectState loState)
        {
            F.Ui(() =>
            {
                loState.cboState.SelectedItem = loState.cboState.Items.Cast<string>().First(s => s.EndsWith("(BY)"));
                F.Click("btnOK", loState);
            });
        }
        FrmResourcesGrid loDialog = F.WaitForForm<FrmResourcesGrid>();
        Assert.Contains(F.Ui(() => loDialog.SuperGrid.PrimaryGrid.Rows.Cast<GridRow>().Select(r => (r.Tag as UsersRecord)?.WinLogin).ToList()), l => l == ManagerFixture.WinUser);
        // The grid's window stands inside the dialog (it is made with the dialog, not before it).
        Assert.True(F.Ui(() => loDialog.RectangleToScreen(loDialog.ClientRectangle).Contains(loDialog.SuperGrid.PointToScreen(Point.Empty))));
        F.Ui(() => F.Click("btnClose", loDialog));
        F.Done(loOpen);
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

    #region Helpers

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

    private RenvaTix.GUIControllers.ScheduleAssessmentController Calendar => F.Field<RenvaTix.GUIControllers.ScheduleAssessmentController>("moScheduleAssessmentCtl");

    private Appointment Entry(Guid poID) =>
        M.scAssessments.DataStorage.Appointments.Items.FirstOrDefault(a => (a.CustomFields["ASSESSMENT"] as AssessmentsRecord)?.ID == poID);

    private GridRow Row(Guid poID) =>
        M.sgAssessments.PrimaryGrid.Rows.Cast<GridRow>().First(r => ((AssessmentsRecord)r.Tag).ID == poID);

    /// <summary>
    /// A click on the assessment's entry in the calendar: it is selected, the calendar has the
    /// focus, and its mouse-up starts the window's update of the ribbon.
    /// </summary>
    private void Select(Guid poID) => F.Ui(() =>
    {
        M.scAssessments.SelectedAppointments.Clear();
        M.scAssessments.SelectedAppointments.Add(Entry(poID));
        M.ActiveControl = M.scAssessments;
        typeof(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(M.scAssessments, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });
    });

    #endregion
}
