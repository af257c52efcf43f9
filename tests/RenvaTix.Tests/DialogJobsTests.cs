using System;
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
        F.Engine.LockAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        F.Engine.ArchiveAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        string lsTarget = Path.Combine(F.Engine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir, "Prüfung_Q1.aec");
        F.Ui(() =>
        {
            M.dciArchive.Selected = true;
            F.Click("biRefreshArchives");
            M.advArchivesTree.SelectNode(M.advArchivesTree.FindNodeByText("Prüfung_Q1"), eTreeAction.Mouse);
        });
        Task loEdit = F.Begin(() => F.Click("biEditArchiveOrGroup"));
        frmArchiveCUDialog loDialog = F.WaitForForm<frmArchiveCUDialog>();
        Assert.Equal("Prüfung_Q1.aec", F.Ui(() => loDialog.lvArchiveFiles.SelectedItems[0].Text));

        Task loDownload = F.Begin(() => loDialog.biDownloadFiles.RaiseClick());
        Form loFolder = null;
        F.WaitUntil(() => (loFolder = F.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "DialogForm"))) != null, "the folder dialog");
        F.Begin(() => ((Button)loFolder.AcceptButton).PerformClick());
        F.Done(loDownload);
        Assert.True(File.Exists(lsTarget));
        File.Delete(lsTarget);
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loEdit);
        F.Ui(() => M.dciAssessments.Selected = true);
    }
}
