/*
 * Drives the manager's main window through its panes, dialogs and menu, then checks the result in
 * the records that F.Engine reads back. Each test seeds data through F.Engine or F.Service, brings
 * a dock pane to the front and acts on M on the UI thread through F.Ui. A click that opens a
 * dialog, message box or file dialog is started with F.Begin. The test then waits for that form or
 * message, answers it, and joins the click with F.Done. The helpers at the end find tree nodes by
 * text, select nodes and grid rows, and fake mouse and drag events by calling the controls'
 * protected handlers through reflection. The constructor and Dispose both reset the shared window,
 * so each test in the "manager" collection starts from the same state.
 */
using System;
using System.ComponentModel;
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
using Npgsql;
using RenvaTix;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUIControllers;
using ServiceInterchanger.Interchangers.Net.Complex;
using Xunit;
using Labels = PritaNex.LanguageHandler.C_AllText.C_AllLabels;

/// <summary>
/// The jobs of the manager's dock panes and application menu, each started as its user starts it
/// (tool bar button, selection, drag, dialog fields and buttons, file dialog) on the window of
/// ManagerFixture, and checked in the service's data.
/// </summary>
[Collection("manager")]
public class PaneJobsTests : IDisposable
{
    /// <summary>
    /// The shared fixture. It supplies the window, the engine and service for seeding and reading
    /// records, and the helpers that click, wait for forms and answer messages.
    /// </summary>
    private readonly ManagerFixture F;
    private frmMain M => F.Main;
    /// <summary>
    /// The texts of the loaded language. Tests build expected names and property names from them,
    /// so they match whichever language is active.
    /// </summary>
    private static Labels L => PritaNex.Handler.LanguageHandler.AllText.Labels;

    public PaneJobsTests(ManagerFixture poFixture)
    {
        F = poFixture;
        // Calling Dispose here closes any modal form a previous test left open and brings the
        // assessments pane forward before this test runs.
        Dispose();
    }

    [Fact]
    public void Subjects_GroupAndSubjectCreated_SubjectDraggedToTheRoot_AndDeleted()
    {
        Pane(M.dciSubjects);
        // The group is made at the root. Selecting it before biCreateSubject is what puts the next
        // subject under it, as the parent check below shows.
        CreateSubject("biCreateSubjectsGroup", "Gruppe Nord");
        Select(M.advSubjectsTree, "Gruppe Nord");
        CreateSubject("biCreateSubject", "Firma Nord");
        SubjectsRecord loGroup = F.Engine.DAOReadSubjectsGroup("Gruppe Nord", Guid.Empty);
        Assert.Equal(loGroup.ID, F.Engine.DAOReadSubject("Firma Nord").Parent);

        // With no target, Drag drops onto the tree's first node, the root, so the subject's parent
        // becomes Guid.Empty.
        Drag(M.advSubjectsTree, "Firma Nord");
        Assert.Equal(Guid.Empty, F.Engine.DAOReadSubject("Firma Nord").Parent);

        Select(M.advSubjectsTree, "Firma Nord");
        // Deleting asks for confirmation. Begin leaves the test thread free to answer Yes, and
        // Done waits for the click to finish.
        Task loDelete = F.Begin(() => F.Click("biDeleteSubjectOrGroup"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.Null(F.Engine.DAOReadSubject("Firma Nord"));
    }

    [Fact]
    public void SubjectsGroup_DeletedTogetherWithItsSubject_BothSelected()
    {
        // The last argument marks the record as a group; the subject below gets the group's ID as
        // its parent.
        F.Engine.DAOCreateSubject("Gruppe West", "", Guid.Empty, true);
        F.Engine.DAOCreateSubject("Firma West", "", F.Engine.DAOReadSubjectsGroup("Gruppe West", Guid.Empty).ID, false);
        Pane(M.dciSubjects);
        // The records were written straight through the engine, so the tree is reloaded before
        // their nodes are looked up.
        F.Ui(() => F.Click("biRefreshSubjects"));
        Select(M.advSubjectsTree, "Gruppe West");
        // Adding to SelectedNodes keeps the group selected as well, so one delete removes both
        // records.
        F.Ui(() => M.advSubjectsTree.SelectedNodes.Add(Find(M.advSubjectsTree.Nodes, "Firma West")));
        Task loDelete = F.Begin(() => F.Click("biDeleteSubjectOrGroup"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.Null(F.Engine.DAOReadSubject("Firma West"));
        Assert.Null(F.Engine.DAOReadSubjectsGroup("Gruppe West", Guid.Empty));
    }

    [Fact]
    public void SubjectDialog_RefusesAnEmptyName_AndStaysOpen()
    {
        Pane(M.dciSubjects);
        Task loCreate = F.Begin(() => F.Click("biCreateSubject"));
        frmSubjectCUDialog loDialog = F.WaitForForm<frmSubjectCUDialog>();
        F.Ui(() => loDialog.txtName.Text = "");
        Task loOK = F.Begin(() => F.Click("btnOK", loDialog));
        // The refusal must be exactly the localized "name must be entered" message, not just some
        // message.
        Assert.Equal(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, F.WaitForMessage());
        F.Done(loOK);
        // The dialog must still be open after the refusal; Cancel then ends the create click.
        Assert.True(F.Ui(() => loDialog.Visible));
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loCreate);
    }

    [Fact]
    public void Subjects_DraggedOntoAGroupTogether_StandInNameOrder()
    {
        // B starts inside the group, while A and C start at the root.
        F.Engine.DAOCreateSubject("Gruppe Süd", "", Guid.Empty, true);
        F.Engine.DAOCreateSubject("Firma Süd B", "", F.Engine.DAOReadSubjectsGroup("Gruppe Süd", Guid.Empty).ID, false);
        F.Engine.DAOCreateSubject("Firma Süd A", "", Guid.Empty, false);
        F.Engine.DAOCreateSubject("Firma Süd C", "", Guid.Empty, false);
        Pane(M.dciSubjects);
        F.Ui(() => F.Click("biRefreshSubjects"));
        // The nodes are dragged in the order C, A. The asserted order A, B, C therefore comes from
        // sorting by name, not from drop order.
        Drag(M.advSubjectsTree, new[] { "Firma Süd C", "Firma Süd A" }, "Gruppe Süd");
        Assert.Equal("Firma Süd A, Firma Süd B, Firma Süd C", F.Ui(() => string.Join(", ", Find(M.advSubjectsTree.Nodes, "Gruppe Süd").Nodes.Cast<Node>().Select(n => n.Text))));
    }

    [Fact]
    public void Usergroup_AddedWithAMember_AndDeleted()
    {
        Pane(M.dciUsergroups);
        Task loAdd = F.Begin(() => F.Click("biAddUsergroup"));
        frmUsergroupCUDialog loDialog = F.WaitForForm<frmUsergroupCUDialog>();
        F.Ui(() =>
        {
            loDialog.txtName.Text = "Prüfteam";
            // Raises the list box's protected OnMouseDown, as a user's click would, before the
            // selection is set in code.
            Mouse(loDialog.lbUsers, "OnMouseDown");
            loDialog.lbUsers.ClearSelected();
            // Picks the item whose tagged user has WinLogin OTHER. If no such user is listed,
            // FindIndex gives -1 and SetSelected throws, failing the test here.
            loDialog.lbUsers.SetSelected(loDialog.lbUsers.Items.Cast<ListBoxItem>().ToList().FindIndex(i => ((UsersRecord)i.Tag).WinLogin == "OTHER"), true);
            F.Click("btnAdd2Group", loDialog);
            F.Click("btnOK", loDialog);
        });
        F.Done(loAdd);
        UsergroupsRecord loGroup = F.Engine.DAOReadUsergroup("Prüfteam");
        // Member IDs are mapped back to logins, so exactly one member, OTHER, is expected.
        Assert.Equal(new[] { "OTHER" }, F.Engine.DAOReadUsergroupUsers(loGroup.ID).Select(u => F.Engine.DAOReadUser(u.idUser).WinLogin));

        SelectRow<UsergroupsRecord>(M.sgUsergroups, g => g.ID == loGroup.ID);
        Task loDelete = F.Begin(() => F.Click("biDeleteUsergroup"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.Null(F.Engine.DAOReadUsergroup("Prüfteam"));
        // Deleting the group must also remove its membership rows.
        Assert.Empty(F.Engine.DAOReadUsergroupUsers(loGroup.ID));
    }

    /// <summary>
    /// A taken name is refused and the dialog opens again: the name given then is kept.
    /// </summary>
    [Fact]
    public void User_RenamedAfterATakenName_KeepsTheNewName()
    {
        // Inserted straight into the service; the tests find this user by its WinLogin, NEW.
        F.Service.Insert(new UsersRecord { ID = Guid.NewGuid(), Name = "Neuling", Identity = "1|NEW|M" });
        Pane(M.dciUsers);
        F.Ui(() => F.Click("biRefreshUsers"));
        SelectRow<UsersRecord>(M.sgUsers, u => u.WinLogin == "NEW");
        // Waits for the user dialog, sets the name and presses OK. It is used twice because the
        // dialog opens again after a taken name.
        void Rename(string psName)
        {
            frmUserCUDialog loDialog = F.WaitForForm<frmUserCUDialog>();
            F.Ui(() => { loDialog.txtName.Text = psName; F.Click("btnOK", loDialog); });
        }
        Task loEdit = F.Begin(() => F.Click("biEditUser"));
        Rename("Tester");
        // The refusal message must quote the taken name.
        Assert.Contains("Tester", F.WaitForMessage());
        Rename("Nora Neu");
        // The single biEditUser click covers both dialog rounds, so it is joined only after the
        // second name is accepted.
        F.Done(loEdit);
        Assert.Equal("Nora Neu", F.Engine.DAOReadUser("NEW").Name);
    }

    /// <summary>
    /// The box's Click handler reads the state before the click; an inactive user shows only
    /// while it is checked, and only then can be deleted.
    /// </summary>
    [Fact]
    public void Users_ShowInactive_ListsTheInactiveUser_WhomDeleteInactiveRemoves()
    {
        F.Service.Insert(new UsersRecord { ID = Guid.NewGuid(), Name = "Ehemalig", Identity = "0|GONE|M" });
        Pane(M.dciUsers);
        F.Ui(() => F.Click("biRefreshUsers"));
        // Without the box checked, the inactive user is not listed.
        Assert.DoesNotContain(Rows<UsersRecord>(M.sgUsers), u => u.WinLogin == "GONE");

        F.Ui(() => F.Click("chkShowInactiveUsers"));
        Assert.Contains(Rows<UsersRecord>(M.sgUsers), u => u.WinLogin == "GONE");
        SelectRow<UsersRecord>(M.sgUsers, u => u.WinLogin == "GONE");
        // Checked after SelectRow's faked mouse-up on the inactive user's row.
        Assert.True(F.Ui(() => M.biDeleteInactiveUsers.Enabled));
        Task loDelete = F.Begin(() => F.Click("biDeleteInactiveUsers"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.Null(F.Engine.DAOReadUser("GONE"));

        // The second click unchecks the box again, so later tests see the list as the fixture left
        // it.
        F.Ui(() => F.Click("chkShowInactiveUsers"));
        Assert.False(F.Ui(() => M.chkShowInactiveUsers.Checked));
    }

    /// <summary>
    /// A template of the customer's own installs; one of another vendor without a vendor template
    /// licence is refused (the licence check stays in force).
    /// </summary>
    [Fact]
    public void Template_OfTheCustomerInstalledFromFile_AnotherVendorsRefused_AndUninstalled()
    {
        // With EngineFixture.Customer the file carries that vendor; with null no vendor is set.
        string lsOwn = TemplateFile("Vorlage Kunde", EngineFixture.Customer);
        string lsForeign = TemplateFile("Vorlage Fremd", null);
        Pane(M.dciTemplates);
        Task loInstall = F.Begin(() => F.Click("biInstallTemplate"));
        // Answers the open-file dialog raised by the install click with the template's path.
        F.AnswerFileDialog(lsOwn);
        Assert.Contains("Vorlage Kunde", F.WaitForMessage());
        F.Done(loInstall);
        TemplatesRecord loTemplate = F.Engine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage Kunde");
        // The grid lists the new template right after the install, without a refresh click.
        Assert.Contains(Rows<TemplatesRecord>(M.sgTemplates), t => t.ID == loTemplate.ID);

        loInstall = F.Begin(() => F.Click("biInstallTemplate"));
        F.AnswerFileDialog(lsForeign);
        // The refusal message is expected to contain this text.
        Assert.Contains("Prüfgesellschaft", F.WaitForMessage());
        F.Done(loInstall);
        Assert.DoesNotContain(F.Engine.DAOReadAllTemplates(), t => t.Name == "Vorlage Fremd");

        SelectRow<TemplatesRecord>(M.sgTemplates, t => t.ID == loTemplate.ID);
        Task loUninstall = F.Begin(() => F.Click("biDeleteTemplate"));
        // Uninstalling asks for confirmation first.
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loUninstall);
        Assert.DoesNotContain(F.Engine.DAOReadAllTemplates(), t => t.ID == loTemplate.ID);
    }

    [Fact]
    public void Dataset_GroupCreated_AndValuesInstalledFromFileIntoIt()
    {
        Pane(M.dciDatasets);
        // Null selects the tree's first node, the root, so the new group is made at top level.
        Select(M.advDatasetsTree, null);
        Task loCreate = F.Begin(() => F.Click("biCreateDatasetsGroup"));
        frmDatasetCUDialog loDialog = F.WaitForForm<frmDatasetCUDialog>();
        F.Ui(() => { loDialog.txtName.Text = "Werte 2024"; F.Click("btnOK", loDialog); });
        F.Done(loCreate);

        // A values series with one action, serialized and saved under the branding's value-set
        // extension, the kind of file the install-from-file button reads.
        var loSeries = new AuditData.Merge.Series.ValuesSeries { Name = "Bilanz", Description = "aus Datei" };
        loSeries.Actions.Add(new AuditData.Merge.Actions.ValueAction());
        string lsFile = Path.Combine(F.Service.Folder, "Bilanz." + F.Engine.AppHandler.BrandingSettings.ValueSetFileExtension);
        File.WriteAllText(lsFile, AMEngine.Helper.StringFunctions.ObjectToString(loSeries));
        // Selecting the new group makes it the target. The read-back below finds the values with
        // the group's ID as their parent.
        Select(M.advDatasetsTree, "Werte 2024");
        Task loInstall = F.Begin(() => F.Click("biInstallDatasetFromFile"));
        F.AnswerFileDialog(lsFile);
        Assert.Contains("Bilanz", F.WaitForMessage());
        F.Done(loInstall);

        DatasetsRecord loGroup = F.Engine.DAOReadAllDatasets().Single(d => d.Name == "Werte 2024" && d.IsGroup);
        DatasetsRecord loValues = F.Engine.DAOReadDataset("Bilanz", loGroup.ID, F.Engine.AppHandler.BrandingSettings.ValueSetFileExtension, false);
        Assert.Equal((int)BaseInterchangerComplex.DatasetContentType.Values, loValues.Type);
        // After the install, the tree's selection moves to the new node.
        Assert.Equal("Bilanz", F.Ui(() => M.advDatasetsTree.SelectedNode.Text));
    }

    /// <summary>
    /// The import dialog reads bookings, chart of accounts and positions, proposes the dataset's
    /// name by the bookings' year and installs the positions as values.
    /// </summary>
    [Fact]
    public void DatasetFromBookings_PreparesThePositionsOfTheYear_AndInstallsThem()
    {
        // The same 18 semicolons end the header and each booking row. Every line thus has 5 + 18 =
        // 23 fields.
        string lsPad = new string(';', 18);
        string lsBookings = WriteLines("Buchungen.hfpf", "Buchungen;Mandant;2023;Bilanzkonten:1", "HAUSHALTSJAHR;KONTO;WERT;VORTRAG;ABSCHLUSSBUCHUNG" + lsPad,
                                       "2023;1200;1.000,00;false;false" + lsPad, "2023;4000;-700,00;false;false" + lsPad);
        string lsChart = WriteLines("Konten.hfpkp", "' Kontenplan", "1;1;Aktiva", "1200;1200;Bank", "4;4;Erträge", "4000;4000;Umsatz");
        string lsPositions = WriteLines("Positionen.hfpcalc", "A;A;Bank;[1200]", "B;B;Umsatz;[4000]", "C;C;Ergebnis;{A}-{B}");
        Pane(M.dciDatasets);
        Select(M.advDatasetsTree, null);
        Task loImport = F.Begin(() => F.Click("biInstallDatasetFromBookings"));
        frmImportDataDialog loDialog = F.WaitForForm<frmImportDataDialog>();
        // Each select button opens a file dialog. The loop answers each one with its file and
        // joins it before pressing the next button.
        foreach (var loFile in new[] { ("btnSelectBookingFile", lsBookings), ("btnSelectAccountsChartFile", lsChart), ("btnSelectCalcFile", lsPositions) })
        {
            Task loSelect = F.Begin(() => F.Click(loFile.Item1, loDialog));
            F.AnswerFileDialog(loFile.Item2);
            F.Done(loSelect);
        }
        F.Ui(() => F.Click("btnPrepare", loDialog));
        // The expected name is the root point label plus "_2023", the year that every booking row
        // carries.
        string lsName = L.T_BookingsDatasetRootPoint + "_2023";
        Assert.Equal(lsName, F.Ui(() => loDialog.tbASName.Text));

        Task loInstall = F.Begin(() => F.Click("btnInstallActionset", loDialog));
        Assert.Contains(lsName, F.WaitForMessage());
        F.Done(loInstall);
        // Closing the dialog ends the original biInstallDatasetFromBookings click, which is joined
        // next.
        F.Ui(() => loDialog.Close());
        F.Done(loImport);
        // The value set lies at the root (Guid.Empty parent) and has the Values content type.
        Assert.Equal((int)BaseInterchangerComplex.DatasetContentType.Values,
            F.Engine.DAOReadDataset(lsName, Guid.Empty, F.Engine.AppHandler.BrandingSettings.ValueSetFileExtension, false).Type);
    }

    /// <summary>
    /// The dialog, opened from the pane's tool bar, lists the deactivated assessment; chosen there,
    /// it shows its dataset points, and Install makes a value set of the root point that holds the
    /// assessment's value (its signed container compiles on the service).
    /// </summary>
    [Fact]
    public void DatasetFromAssessment_InstallsTheValuesOfTheChosenAssessment()
    {
        AssessmentsRecord loAssessment = F.NewAssessment("Prüfung Datenset", DateTime.Today, DateTime.Today.AddDays(1));
        Pane(M.dciAssessments);
        // The new assessment is loaded into the assessments pane first; the dialog opened from the
        // datasets pane is then expected to list it.
        F.Ui(() => F.Click("biRefreshWS"));
        Pane(M.dciDatasets);
        Select(M.advDatasetsTree, null);
        Task loOpen = F.Begin(() => F.Click("biInstallDatasetFromAssessment"));
        frmInstallDatasetDialog loDialog = F.WaitForForm<frmInstallDatasetDialog>();
        // Selected as a mouse would. Single fails the test unless the assessment is listed exactly
        // once.
        F.Ui(() => loDialog.ctAssessments.AdvTree.SelectNode(loDialog.ctAssessments.Nodes.Cast<Node>().Single(n => ((AssessmentsRecord)n.Tag).ID == loAssessment.ID), eTreeAction.Mouse));
        // The points appear only after the selection, so the test polls until one is selected
        // instead of sleeping a fixed time.
        F.WaitUntil(() => F.Ui(() => loDialog.lvDatasetPoints.SelectedItems.Count > 0), "the dataset points");

        Task loInstall = F.Begin(() => F.Click("btnInstall", loDialog));
        // The name the dialog proposes, which the success message and the read-back both use.
        string lsName = F.Ui(() => loDialog.txtDSName.Text);
        Assert.Contains(lsName, F.WaitForMessage());
        F.Done(loInstall);
        F.Ui(() => loDialog.Close());
        F.Done(loOpen);
        DatasetsRecord loValues = F.Engine.DAOReadAllDatasets().Single(d => d.Name == lsName);
        string lsFile = Path.Combine(F.Service.Folder, "Werte." + F.Engine.AppHandler.BrandingSettings.ValueSetFileExtension);
        F.Engine.DownloadDatasetFile(loValues.ID, lsFile);
        // The downloaded set must hold 250 as the whole text of an element.
        Assert.Contains(">250<", File.ReadAllText(lsFile));
    }

    [Fact]
    public void Archive_FileAttachedToTheArchivedAssessment_AndDeletedAgain()
    {
        AssessmentsRecord loAssessment = F.NewAssessment("Prüfung Ablage", DateTime.Today, DateTime.Today.AddDays(1));
        // The assessment is locked and then archived, which yields an archive of the same name.
        F.Engine.LockAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        F.Engine.ArchiveAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        ArchivesRecord loArchive = F.Engine.DAOReadAllArchives().Single(a => a.Name == "Prüfung Ablage");
        string lsReport = WriteLines("Bericht.txt", "Bericht");
        Pane(M.dciArchive);
        F.Ui(() => F.Click("biRefreshArchives"));
        Select(M.advArchivesTree, "Prüfung Ablage");
        Task loEdit = F.Begin(() => F.Click("biEditArchiveOrGroup"));
        frmArchiveCUDialog loDialog = F.WaitForForm<frmArchiveCUDialog>();

        // The dialog's tool bar items are raised directly with RaiseClick, and the file dialog
        // that follows is answered.
        Task loAttach = F.Begin(() => loDialog.biAddFile.RaiseClick());
        F.AnswerFileDialog(lsReport);
        F.Done(loAttach);
        // The archive's extra-file string is expected to end with "|Bericht.txt".
        Assert.EndsWith("|Bericht.txt", F.Engine.GetAdditionalArchiveFiles(loArchive.ID));
        // The attached file becomes the selected item, which is what the delete below acts on.
        Assert.Equal("Bericht.txt", F.Ui(() => loDialog.lvArchiveFiles.SelectedItems[0].Text));

        Task loDelete = F.Begin(() => loDialog.biDeleteFiles.RaiseClick());
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        Assert.DoesNotContain("Bericht.txt", F.Engine.GetAdditionalArchiveFiles(loArchive.ID));
        F.Ui(() => F.Click("btnCancel", loDialog));
        F.Done(loEdit);
    }

    [Fact]
    public void ArchiveGroup_DeletedWithItsSubgroup()
    {
        F.Engine.CreateArchivesGroup("Ablage Alt", "", Guid.Empty);
        F.Engine.CreateArchivesGroup("Ablage Alt 2019", "", F.Engine.GetArchivesGroup("Ablage Alt", Guid.Empty).ID);
        Pane(M.dciArchive);
        F.Ui(() => F.Click("biRefreshArchives"));
        Select(M.advArchivesTree, "Ablage Alt");
        Task loDelete = F.Begin(() => F.Click("biDeleteArchivesGroup"));
        F.WaitForMessage(DialogResult.Yes);
        F.Done(loDelete);
        // StartsWith covers both the group and its subgroup, since both names begin with "Ablage
        // Alt".
        Assert.DoesNotContain(F.Engine.DAOReadAllArchives(), a => a.Name.StartsWith("Ablage Alt"));
    }

    [Fact]
    public void Archive_DroppedOntoItsOwnParent_ThenOntoASubgroup_AndAGroupUnderAnother()
    {
        AssessmentsRecord loAssessment = F.NewAssessment("Prüfung Umzug", DateTime.Today, DateTime.Today.AddDays(1));
        F.Engine.LockAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        F.Engine.ArchiveAssessment(F.Engine.DAOReadAssessmentById(loAssessment.ID));
        F.Engine.CreateArchivesGroup("Ablage Ost", "", Guid.Empty);
        Guid lgEast = F.Engine.GetArchivesGroup("Ablage Ost", Guid.Empty).ID;
        F.Engine.CreateArchivesGroup("Ablage Ost 2026", "", lgEast);
        F.Engine.CreateArchivesGroup("Ablage West", "", Guid.Empty);
        Func<string, ArchivesRecord> loArchive = psName => F.Engine.DAOReadAllArchives().Single(a => a.Name == psName);
        Pane(M.dciArchive);
        F.Ui(() => F.Click("biRefreshArchives"));

        // The archive already lies at the root, so dropping it there must leave its parent at
        // Guid.Empty.
        Drag(M.advArchivesTree, "Prüfung Umzug");
        Assert.Equal(Guid.Empty, loArchive("Prüfung Umzug").Parent);

        Drag(M.advArchivesTree, "Prüfung Umzug", "Ablage Ost 2026");
        Assert.Equal(loArchive("Ablage Ost 2026").ID, loArchive("Prüfung Umzug").Parent);
        // The tree node must move too, not only the record.
        Assert.Equal("Ablage Ost 2026", F.Ui(() => Find(M.advArchivesTree.Nodes, "Prüfung Umzug").Parent.Text));

        // Groups can be nested by dragging, just as archives can.
        Drag(M.advArchivesTree, "Ablage West", "Ablage Ost");
        Assert.Equal(lgEast, loArchive("Ablage West").Parent);
    }

    [Fact]
    public void Details_ShowTheReportOfTheSelectedSubject()
    {
        F.Engine.DAOCreateSubject("Firma Bericht", "", Guid.Empty, false);
        Pane(M.dciSubjects);
        F.Ui(() => F.Click("biRefreshSubjects"));
        Select(M.advSubjectsTree, "Firma Bericht");
        // moBrowser is read through F.Field. The report loads after the selection, so the test
        // polls until its text begins with the subject's name.
        F.WaitUntil(() => F.Ui(() => F.Field<Control>("moBrowser").Text).StartsWith("Firma Bericht"), "the subject's report in the details");
    }

    /// <summary>
    /// The property grids of the settings dialog: a malformed proxy keeps the dialog open; a
    /// refresh interval below 30 s is raised to 30 s and the auto refresh runs at it.
    /// </summary>
    [Fact]
    public void Settings_RefuseAMalformedProxy_AndRaiseTheRefreshIntervalTo30Seconds()
    {
        // An installed database carries its licence date and version (shown read-only).
        using (var loConnection = new NpgsqlConnection(ServiceInterchanger.Interchangers.Interchanger.MSSQLConnectionString))
        using (var loCommand = new NpgsqlCommand("UPDATE datenbankinfo SET lizenzdatum = @date, version = @version", loConnection))
        {
            loConnection.Open();
            loCommand.Parameters.AddWithValue("date", "01.01.2024 00:00:00");
            loCommand.Parameters.AddWithValue("version", "1.0");
            loCommand.ExecuteNonQuery();
        }
        // The finally block resets the interval and stops the auto refresh even when an assertion
        // fails, because the window is shared with later tests.
        try
        {
            Task loSettings = F.Begin(() => F.Click("biApplicationSettings"));
            frmApplicationSettings loDialog = F.WaitForForm<frmApplicationSettings>();
            F.Ui(() =>
            {
                // 10 is below the 30 s minimum; after closing, 30 is expected in the settings and
                // 30 × 1000 = 30000 ms in the timer.
                SetProperty(loDialog.pgUserSettings, L.T_RefreshIntervall, (ushort)10);
                // Expected to be refused, with the address quoted in single quotes in the message.
                SetProperty(loDialog.pgUserSettings, L.T_ManualProxyAddress, "proxy:8080");
            });
            Task loRefused = F.Begin(() => F.Click("btnClose", loDialog));
            Assert.Contains("'proxy:8080'", F.WaitForMessage());
            // Mono's Close() of a modal dialog runs FormClosing a second time: the same refusal, closed too.
            F.WaitUntil(() => loRefused.IsCompleted || F.Ui(() => { ManagerFixture.OpenMessageBoxes().ForEach(b => b.Close()); return false; }), "the refusal's end");
            Assert.True(F.Ui(() => loDialog.Visible));

            // Clearing the proxy lets the close succeed, which ends the settings click.
            F.Ui(() => { SetProperty(loDialog.pgUserSettings, L.T_ManualProxyAddress, ""); F.Click("btnClose", loDialog); });
            F.Done(loSettings);
            Assert.Equal(30, F.Engine.AppHandler.UserSettings.RefreshIntervall);
            Assert.Equal(30000, F.Ui(() => M.moRefreshTimer.Interval));
        }
        finally
        {
            // Sets the interval to 0 and turns off the assessments auto refresh, so later tests
            // run without the timer.
            F.Ui(() => { F.Engine.AppHandler.UserSettings.RefreshIntervall = 0; M.DisableAssessmentsAutoRefresh(); });
        }
    }

    /// <summary>
    /// The box's Click handler reads the state before the click: freezing turns mouse docking off.
    /// </summary>
    [Fact]
    public void FreezeLayout_TurnsMouseDockingOff_AndUnfreezingOn()
    {
        F.Ui(() => F.Click("chkFreezeLayout"));
        Assert.True(F.Ui(() => M.chkFreezeLayout.Checked));
        // MouseDockingEnabled is static, so freezing affects docking for the whole DotNetBar
        // manager, not one pane.
        Assert.False(DotNetBarManager.MouseDockingEnabled);
        // The second click unfreezes, which restores docking for later tests.
        F.Ui(() => F.Click("chkFreezeLayout"));
        Assert.True(DotNetBarManager.MouseDockingEnabled);
    }

    /// <summary>
    /// The window as the fixture left it (before and after each test): no dialog or message box
    /// open after a failure, the assessments pane in front.
    /// </summary>
    public void Dispose()
    {
        // At most 10 rounds with 200 ms pauses, about 2 s in all. The last modal form is closed
        // first, since a message box can sit over a dialog.
        for (int i = 0; i < 10 && F.Ui(() => Application.OpenForms.Cast<Form>().Any(f => f != M && f.Visible && f.Modal)); i++)
        {
            F.Ui(() => Application.OpenForms.Cast<Form>().Last(f => f != M && f.Visible && f.Modal).Close());
            System.Threading.Thread.Sleep(200);
        }
        Pane(M.dciAssessments);
    }

    #region Helpers

    /// <summary>
    /// Selecting the dock item brings its pane to the front.
    /// </summary>
    private void Pane(DockContainerItem poPane) => F.Ui(() => poPane.Selected = true);

    /// <summary>
    /// Calls the protected Control handler named psEvent through reflection, with a single left
    /// click at (5, 40). The control then reacts as it would to a real mouse.
    /// </summary>
    private static void Mouse(Control poControl, string psEvent) =>
        typeof(Control).GetMethod(psEvent, BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(poControl, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 40, 0) });

    /// <summary>
    /// Searches depth first and returns the first node whose Text matches exactly, or null if none
    /// matches.
    /// </summary>
    private static Node Find(NodeCollection poNodes, string psText)
    {
        foreach (Node loNode in poNodes)
        {
            Node loFound = loNode.Text == psText ? loNode : Find(loNode.Nodes, psText);
            if (loFound != null) return loFound;
        }
        return null;
    }

    /// <summary>
    /// A click on the node (null: the root): it is selected and the tree's mouse-up sets the
    /// buttons and details.
    /// </summary>
    private void Select(AdvTree poTree, string psText) => F.Ui(() =>
    {
        poTree.SelectNode(psText == null ? poTree.Nodes[0] : Find(poTree.Nodes, psText), eTreeAction.Mouse);
        Mouse(poTree, "OnMouseUp");
    });

    /// <summary>
    /// Each row's Tag is cast to T; the cast throws if a row is tagged with another type.
    /// </summary>
    private T[] Rows<T>(SuperGridControl poGrid) => F.Ui(() => poGrid.PrimaryGrid.Rows.Cast<GridRow>().Select(r => (T)r.Tag).ToArray());

    private void SelectRow<T>(SuperGridControl poGrid, Func<T, bool> poWhich) => F.Ui(() =>
    {
        // Other rows are cleared first, so only the matching row is selected. First throws if no
        // row matches.
        poGrid.PrimaryGrid.ClearSelectedRows();
        GridRow loRow = poGrid.PrimaryGrid.Rows.Cast<GridRow>().First(r => poWhich((T)r.Tag));
        loRow.IsSelected = true;
        // The row is made active as well as selected, and the faked mouse-up lets the pane react
        // to the new selection.
        loRow.SetActive(true);
        Mouse(poGrid, "OnMouseUp");
    });

    /// <summary>
    /// Drags the node onto the named node (null: the root) as the mouse does (drag over, then drop there).
    /// </summary>
    private void Drag(AdvTree poTree, string psText, string psOnto = null) => Drag(poTree, new[] { psText }, psOnto);

    /// <summary>
    /// Drags the nodes, selected together in this order, onto the named node (null: the root).
    /// </summary>
    private void Drag(AdvTree poTree, string[] paTexts, string psOnto) => F.Ui(() =>
    {
        // Names that are not found give null entries in the array.
        Node[] laNodes = paTexts.Select(t => Find(poTree.Nodes, t)).ToArray();
        Node loTarget = psOnto == null ? poTree.Nodes[0] : Find(poTree.Nodes, psOnto);
        // EnsureVisible brings the target into view, so its Bounds give the point the drop aims
        // at.
        loTarget.EnsureVisible();
        poTree.SelectNode(laNodes[0], eTreeAction.Mouse);
        // The drop point is 5 px into the target and halfway down its height, turned into screen
        // coordinates as DragEventArgs expects.
        Point loAt = poTree.PointToScreen(new Point(loTarget.Bounds.X + 5, loTarget.Bounds.Y + loTarget.Bounds.Height / 2));
        // The data is keyed by the Node[] type's full name and carries the nodes in the given
        // order, allowing Move.
        var loDrag = new DragEventArgs(new DataObject(typeof(Node[]).FullName, laNodes), 0, loAt.X, loAt.Y, DragDropEffects.Move, DragDropEffects.Move);
        // Both handlers get the same arguments, so the drop happens where the drag-over was
        // checked.
        foreach (string lsStep in new[] { "OnDragOver", "OnDragDrop" })
            typeof(AdvTree).GetMethod(lsStep, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(poTree, new object[] { loDrag });
    });

    /// <summary>
    /// The same flow serves both the group and the subject buttons: wait for the dialog, set the
    /// name, press OK, then join the click.
    /// </summary>
    private void CreateSubject(string psButton, string psName)
    {
        Task loCreate = F.Begin(() => F.Click(psButton));
        frmSubjectCUDialog loDialog = F.WaitForForm<frmSubjectCUDialog>();
        F.Ui(() => { loDialog.txtName.Text = psName; F.Click("btnOK", loDialog); });
        F.Done(loCreate);
    }

    /// <summary>
    /// The indexer matches a descriptor's Name, so these settings objects name their properties
    /// with the label texts. An unknown name gives null, and the call then throws. The value is set
    /// without the grid's editor.
    /// </summary>
    private static void SetProperty(PropertyGrid poGrid, string psName, object poValue) =>
        TypeDescriptor.GetProperties(poGrid.SelectedObject)[psName].SetValue(poGrid.SelectedObject, poValue);

    /// <summary>
    /// The file is written into the service's folder, replacing any earlier file of that name, and
    /// its full path is returned.
    /// </summary>
    private string WriteLines(string psName, params string[] paLines)
    {
        string lsFile = Path.Combine(F.Service.Folder, psName);
        File.WriteAllLines(lsFile, paLines);
        return lsFile;
    }

    /// <summary>
    /// A template container the editor makes (its checks passed), named psName; psVendor, when
    /// given, stands for the editor licence's company (the customer's own template).
    /// </summary>
    private string TemplateFile(string psName, string psVendor)
    {
        Behind.ChecksPassed();
        string lsFile = Path.Combine(F.Service.Folder, psName + "." + F.Engine.AppHandler.BrandingSettings.TemplateFileExtension);
        using (var loContainer = new AuditHandler.Container())
        {
            loContainer.CreateContainer("1.0.0");
            loContainer.TemplateRecord.Name = psName;
            loContainer.TemplateRecord.Identity = psName;
            // With null the vendor is left as the new container sets it.
            if (psVendor != null) loContainer.TemplateRecord.BindingVendor = psVendor;
            loContainer.SaveContainerAs(false, lsFile, null, true, true, false);
        }
        return lsFile;
    }

    #endregion
}
