/*
 * Drives dialogs of the shared manager window the way its user does. Each test sets up records
 * through the engine or the service, then clicks commands. Clicks that open a modal dialog are
 * started with Begin, because the dialog blocks the window's thread. The dialog is then found with
 * WaitForForm, WaitUntil or WaitForMessage, answered, and the click's task is awaited with Done.
 * Dialogs are closed in the reverse order they were opened, so each Begin task can end.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using auditDAO.Records;
using DevComponents.AdvTree;
using RenvaTix;
using RenvaTix.GUI.ModalForms;
using Xunit;

/// <summary>
/// Jobs inside the manager's dialogs, each started as its user starts it on the window of
/// ManagerFixture.
/// </summary>
[Collection("manager")]
public class DialogJobsTests
{
    /// <summary>
    /// One fixture serves the whole "manager" collection, so the window, engine and database a test
    /// leaves behind are what the next test starts with.
    /// </summary>
    private readonly ManagerFixture F;
    private frmMain M => F.Main;

    public DialogJobsTests(ManagerFixture poFixture)
    {
        F = poFixture;
    }

    /// <summary>
    /// The archive's system file (the container) of an archive whose name holds a '_' is
    /// downloaded under its shown name.
    /// </summary>
    [Fact]
    public void Archive_SystemFileOfAnArchiveNamedWithAnUnderscore_IsDownloaded()
    {
        AssessmentsRecord loAssessment = F.NewAssessment("Prüfung_Q1", DateTime.Today, DateTime.Today.AddDays(1));
        // Lock and archive each get a record read fresh by ID, not loAssessment itself.
        F.Engine.LockAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        F.Engine.ArchiveAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        string lsTarget = Path.Combine(F.Engine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir, "Prüfung_Q1.aec");
        F.Ui(() =>
        {
            // Selecting the pane and refreshing it before the lookup means the tree already holds
            // the new archive when its node is searched by text.
            M.dciArchive.Selected = true;
            F.Click("biRefreshArchives");
            M.advArchivesTree.SelectNode(M.advArchivesTree.FindNodeByText("Prüfung_Q1"), eTreeAction.Mouse);
        });
        // Begin is used because the edit dialog is modal; a Ui call would time out while it is
        // open.
        Task loEdit = F.Begin(() => F.Click("biEditArchiveOrGroup"));
        frmArchiveCUDialog loDialog = F.WaitForForm<frmArchiveCUDialog>();
        Assert.Equal("Prüfung_Q1.aec", F.Ui(() => loDialog.lvArchiveFiles.SelectedItems[0].Text));

        Task loDownload = F.Begin(() => loDialog.biDownloadFiles.RaiseClick());
        Form loFolder = null;
        // The folder picker is found by its runtime type name, the same way AnswerFileDialog finds
        // file dialogs. Its accept button is pressed without entering anything.
        F.WaitUntil(() => (loFolder = F.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "DialogForm"))) != null, "the folder dialog");
        F.Begin(() => ((Button)loFolder.AcceptButton).PerformClick());
        F.Done(loDownload);
        // The file is deleted after the check so a later run cannot pass on an old copy.
        Assert.True(File.Exists(lsTarget));
        File.Delete(lsTarget);
        // Cancelling ends the edit dialog's modal loop, which lets loEdit complete.
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loEdit);
        // Puts the main window back on the assessments pane.
        F.Ui(() => M.dciAssessments.Selected = true);
    }

    /// <summary>
    /// A group of two on both variables of an assessment, 4 hours each: removed from the tree at
    /// one of them, the group keeps the other's 2 x 4 hours.
    /// </summary>
    [Fact]
    public void Permissions_GroupRemovedFromTheTreeAtOneOfTwoVariables_KeepsTheOthersEffort()
    {
        var loUsers = new[] { new UsersRecord { ID = Guid.NewGuid(), Name = "Prüfer Drei", Identity = "1|PRUEFER3|E" },
                              new UsersRecord { ID = Guid.NewGuid(), Name = "Prüfer Vier", Identity = "1|PRUEFER4|E" } };
        F.Service.Insert(loUsers);
        var loGroup = new UsergroupsRecord { ID = Guid.NewGuid(), Name = "Prüfteam" };
        F.Service.Insert(loGroup);
        // One membership row per user makes the group a group of two.
        F.Service.Insert(loUsers.Select(u => new UsergroupUserRecord { ID = Guid.NewGuid(), idUsergroup = loGroup.ID, idUser = u.ID }).ToArray());
        try
        {
            AssessmentsRecord loAR = F.Service.NewAssessment(F.Engine, "Prüfung Team", DateTime.Today, DateTime.Today.AddDays(3), TwoVariablesTemplate());
            F.Engine.UnLock(AMEngine.Engine.LockTarget.Assessment, loAR.ID, "", true);
            F.Done(F.Begin(() => F.Click("biRefreshWS")));
            F.Ui(() =>
            {
                F.Click("biMonthView");
                M.scAssessments.SelectedAppointments.Clear();
                // Single fails if the calendar shows no appointment, or more than one, whose
                // ASSESSMENT field carries the new ID.
                M.scAssessments.SelectedAppointments.Add(M.scAssessments.DataStorage.Appointments.Items.Single(a => (a.CustomFields["ASSESSMENT"] as AssessmentsRecord)?.ID == loAR.ID));
                M.ActiveControl = M.scAssessments;
                M.UpdateControlAccessibility();
            });
            Task loEdit = F.Begin(() => F.Click("biEditAssessment"));
            frmAssessmentCUDialog loDialog = F.WaitForForm<frmAssessmentCUDialog>();
            Task loOpen = F.Begin(() => F.Click("btnPermissions", loDialog));
            // The holidays' state is asked for once, by the first planning.
            Form loOpened = null;
            // Either form can come up first, so the wait accepts both.
            F.WaitUntil(() => (loOpened = F.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && (f is frmSelectState || f is frmEditVariableUsersDialog)))) != null, "the permissions");
            if (loOpened is frmSelectState loState)
                F.Ui(() =>
                {
                    // Picks the state entry ending in "(BY)".
                    loState.cboState.SelectedItem = loState.cboState.Items.Cast<string>().First(s => s.EndsWith("(BY)"));
                    F.Click("btnOK", loState);
                });
            frmEditVariableUsersDialog loPermissions = F.WaitForForm<frmEditVariableUsersDialog>();
            // The group's row is found through its Tag, so a display name cannot be matched by
            // mistake.
            ListViewItem loTeam = F.Ui(() => loPermissions.lvUsersAndGroups.Items.Cast<ListViewItem>().Single(i => (i.Tag as UsergroupsRecord)?.ID == loGroup.ID));
            F.Ui(() =>
            {
                // The group is added at the class node "Firma", which holds both variables.
                loPermissions.advPermissionsTree.SelectedNode = loPermissions.advPermissionsTree.FindNodeByText("Firma");
                foreach (ListViewItem loItem in loPermissions.lvUsersAndGroups.Items) loItem.Selected = loItem == loTeam;
                F.Click("btnAdd", loPermissions);
            });
            Task loEffort = F.Begin(() => F.Click("btnPredictedEffort", loPermissions));
            frmEffortPrediction loEffortDialog = F.WaitForForm<frmEffortPrediction>();
            F.Ui(() => { loEffortDialog.diEffort.Value = 8; F.Click("btnOK", loEffortDialog); });
            F.Done(loEffort);
            // 16 = 2 variables × 2 members × 4 hours.
            Assert.Equal("16", F.Ui(() => loTeam.SubItems[3].Text));

            F.Ui(() => loPermissions.advPermissionsTree.SelectedNode = loPermissions.advPermissionsTree.FindNodeByText("Umsatz"));
            Task loRemove = F.Begin(() => F.Click("btnRemoveFromTree", loPermissions));
            // The removal asks for confirmation, which is answered Yes.
            F.WaitForMessage(DialogResult.Yes);
            F.Done(loRemove);
            // 8 = 2 members × 4 hours, on the variable that remains.
            Assert.Equal("8", F.Ui(() => loTeam.SubItems[3].Text));

            // Closing the permissions dialog lets loOpen end, and cancelling the edit dialog then
            // lets loEdit end.
            F.Ui(() => loPermissions.Close());
            F.Done(loOpen);
            F.Ui(() => F.Click("btnCancel", loDialog));
            F.Done(loEdit);
        }
        finally
        {
            // Only the group is deleted here; the users and the assessment remain in the shared
            // database.
            F.Engine.DAODeleteUsergroups(new List<UsergroupsRecord> { loGroup });
        }
    }

    /// <summary>
    /// The signed template of EngineFixture.SignedTemplateFile with a second variable "Kosten" in its
    /// class "Firma", installed.
    /// </summary>
    private TemplatesRecord TwoVariablesTemplate()
    {
        F.Engine.InstallTemplateContainer(F.Service.SignedTemplateFile("Vorlage Zwei", true, "Kosten"), false, DateTime.Now, Guid.Empty);
        // The name "Vorlage Zwei" keeps this lookup apart from the fixture's "Vorlage".
        return F.Engine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage Zwei");
    }
}
