using System;
using System.Linq;
using auditDAO.Records;
using DevComponents.DotNetBar.SuperGrid;
using DevExpress.XtraScheduler;
using RenvaTix;
using Xunit;

/// <summary>
/// The manager's start behind the licence checks: its Load and first detail-timer tick log on to
/// the service and fill the workspaces with its data.
/// </summary>
[Collection("manager")]
public class StartTests
{
    private readonly ManagerFixture F;

    public StartTests(ManagerFixture poFixture)
    {
        F = poFixture;
    }

    [Fact]
    public void MainWindow_ComesUpWithTheServicesAssessment_InCalendarAndList()
    {
        AssessmentsRecord loAR = F.NewAssessment("Prüfung Neustart", DateTime.Today, DateTime.Today.AddDays(3));
        frmMain loWindow = F.StartWindow();
        try
        {
            Assert.True(F.Engine.SignedOn);
            F.Ui(() =>
            {
                Appointment loAppointment = F.Field<SchedulerControl>("scAssessments", loWindow).DataStorage.Appointments.Items
                    .Single(a => (a.CustomFields["ASSESSMENT"] as AssessmentsRecord)?.ID == loAR.ID);
                Assert.Equal("Prüfung Neustart", ((AssessmentsRecord)loAppointment.CustomFields["ASSESSMENT"]).Name);
                Assert.Equal(DateTime.Today, loAppointment.Start.Date);

                GridPanel loList = F.Field<SuperGridControl>("sgAssessments", loWindow).PrimaryGrid;
                Assert.Contains(loList.Rows.Cast<GridRow>(), r => ((AssessmentsRecord)r.Tag).ID == loAR.ID && r.Visible);
                // The user's own row (TESTER, logged on) in the users' workspace.
                Assert.Contains(F.Field<SuperGridControl>("sgUsers", loWindow).PrimaryGrid.Rows.Cast<GridRow>(), r => ((UsersRecord)r.Tag).WinLogin == "TESTER");
            });
        }
        finally
        {
            F.Ui(() => loWindow.Close());
        }
    }

    /// <summary>
    /// The texts are the shipped language file's (as InitFramework loads it), not the built-in
    /// defaults marked with "@".
    /// </summary>
    [Fact]
    public void MainWindow_ShowsTheListsDatesUnderTheLanguageFilesLabels()
    {
        string[] laHeaders = F.Ui(() => F.Main.sgAssessments.Columns.Cast<System.Windows.Forms.DataGridViewColumn>()
            .Where(c => F.Main.sgAssessments.PrimaryGrid.Columns[c.Index].DataType == typeof(DateTime)).Select(c => c.HeaderText).ToArray());
        Assert.Equal(new[] { "Start", "Ende", "Geändert am" }, laHeaders);
    }
}
