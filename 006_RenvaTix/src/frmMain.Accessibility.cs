/*
 * Keeps the main form's ribbon buttons and details pane in step with the control the user has
 * focused and the record they selected, and reports the server state during sign-on.
 * UpdateControlAccessibility switches every assessment action off, then switches back on only the
 * actions the selected assessment's state allows, whether the assessment was picked in the
 * scheduler or in the assessments grid. ChangePGStart restarts a detail timer so that a burst of
 * selection changes waits for one delay. ChangePGDo refreshes the ribbon, empties the report
 * directory and loads a new report for the active view's record into the browser.
 * DisplayServerStatus checks the proxy, then the server, the database and the logon, writing the
 * result into the status label and its two ref parameters.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using PritaNex;
using static PritaNex.IconHandler;
using RenviVik;
using AMEngine;
using AMEngine.Helper;
using RenvaTix.GUIControllers;
using AMReport;
using auditDAO;
using auditDAO.Records;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;
using DevExpress.Utils;
using DevExpress.XtraScheduler;
using NLog;
using ServiceInterchanger.Interchangers.Net.Complex;
using Timer = System.Windows.Forms.Timer;
using static RenvaTix.GUI.GUIStaticMethods;

namespace RenvaTix;

public partial class frmMain : Office2007RibbonForm
{
    /// <summary>
    /// Returns with no button changes when a property grid has focus or no focused control can be
    /// resolved. Otherwise it resets the buttons and derives their state from the scheduler
    /// selection or the assessments grid.
    /// </summary>
    internal void UpdateControlAccessibility()
    {
        Logging.TraceEnterMethods(this);
        if (ActiveControl != null)
        {
            // This is an exact type comparison, so a subclass of AdvPropertyGrid does not match.
            // Editing in the property grid leaves the ribbon as it was.
            if (ActiveControl.GetType() == typeof(AdvPropertyGrid))
            {
                return;
            }

            var control = GUIFunctions.FindFocussedControl(ActiveControl);
            if (control == null)
            {
                return;
            }

            // Every assessment action starts disabled. A focused control that is neither a
            // scheduler nor a super grid therefore leaves them all off, and stale state from the
            // previous selection cannot survive.
            biAssessmentCopy.Enabled = false;
            biDeleteAssessment.Enabled = false;
            biAssessmentActivate.Enabled = false;
            biAssessmentDeactivate.Enabled = false;
            biAssessmentLock.Enabled = false;
            biAssessmentArchive.Enabled = false;
            biEditAssessment.Enabled = false;
            biBuildFinalReport.Enabled = false;
            biAssessmentTimeEntries.Enabled = false;

            // The view buttons are on whenever a focused control was found, whatever is selected.
            biViews.Enabled = true;
            biListView.Enabled = true;
            biTimeLineView.Enabled = true;
            biMonthView.Enabled = true;
            biYearView.Enabled = true;

            btnRessourcePlanningRibbon.Visible = false;
            if (PlanningIsLicensed)
            {
                btnRessourcePlanningRibbon.Visible = true;
            }

            // Only the first selected appointment counts, and only when it carries an ASSESSMENT
            // custom field. The final report is then available in every state. Activated enables
            // edit, time entries and deactivate. Stopped enables edit, time entries, delete, copy,
            // activate and lock. Completed enables archive and copy.
            if (control.GetType() == typeof(SchedulerControl))
            {
                var schedulerControl = (SchedulerControl)control;
                if (schedulerControl.SelectedAppointments.Count > 0 && schedulerControl.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
                {
                    biBuildFinalReport.Enabled = true;

                    var assessmentRecord = (AssessmentsRecord)schedulerControl.SelectedAppointments[0].CustomFields["ASSESSMENT"];
                    if (assessmentRecord.State == AssessmentsRecord.AssessmentState.Activated)
                    {
                        biEditAssessment.Enabled = true;
                        // Time entries follow the license flag rather than being set to true, so
                        // an unlicensed install keeps the button off in every state.
                        biAssessmentTimeEntries.Enabled = TimeEntriesAreLicensed;
                        biAssessmentDeactivate.Enabled = true;
                    }
                    else if (assessmentRecord.State == AssessmentsRecord.AssessmentState.Stopped)
                    {
                        biEditAssessment.Enabled = true;
                        biAssessmentTimeEntries.Enabled = TimeEntriesAreLicensed;
                        biDeleteAssessment.Enabled = true;
                        biAssessmentCopy.Enabled = true;
                        biAssessmentActivate.Enabled = true;
                        biAssessmentLock.Enabled = true;
                        biDeleteAssessment.Enabled = true;
                    }
                    else if (assessmentRecord.State == AssessmentsRecord.AssessmentState.Completed)
                    {
                        biAssessmentArchive.Enabled = true;
                        biAssessmentCopy.Enabled = true;
                    }
                }

                return;
            }
            else if (control.GetType() == typeof(SuperGridControl))
            {
                // Without a template controller the grid branch leaves every assessment action
                // disabled.
                if (moGridTemplateCtl == null)
                {
                    return;
                }

                // The grid is identified by ActiveControl's name, not by the resolved control. Any
                // other super grid leaves the assessment actions off.
                if (ActiveControl.Name == "sgAssessments")
                {
                    var primaryGrid = sgAssessments.PrimaryGrid;
                    if (primaryGrid.ActiveRow != null)
                    {
                        // With several rows selected, the enabled actions are the union over all
                        // rows that have a record in their Tag. For example, one Activated row and
                        // one Stopped row enable deactivate, activate, delete and lock together.
                        // Edit, copy, time entries and the final report stay off for multiple
                        // selections.
                        if (primaryGrid.GetSelectedRows().Count > 1)
                        {
                            foreach (GridRow primaryGridSelectedRow in primaryGrid.SelectedRows)
                            {
                                if (primaryGridSelectedRow.Tag != null)
                                {
                                    if (((AssessmentsRecord)primaryGridSelectedRow.Tag).State == AssessmentsRecord.AssessmentState.Activated)
                                    {
                                        biAssessmentDeactivate.Enabled = true;
                                    }
                                    else if (((AssessmentsRecord)primaryGridSelectedRow.Tag).State == AssessmentsRecord.AssessmentState.Stopped)
                                    {
                                        biAssessmentActivate.Enabled = true;
                                        biDeleteAssessment.Enabled = true;
                                        biAssessmentLock.Enabled = true;
                                    }
                                    else if (((AssessmentsRecord)primaryGridSelectedRow.Tag).State == AssessmentsRecord.AssessmentState.Completed)
                                    {
                                        biAssessmentArchive.Enabled = true;
                                    }
                                }
                            }
                        }
                        else if (primaryGrid.GetSelectedRows().Count == 1)
                        {
                            // A single selection reads the record from ActiveRow and mirrors the
                            // scheduler rules above.
                            biBuildFinalReport.Enabled = true;
                            var activeRecord = (AssessmentsRecord)primaryGrid.ActiveRow.Tag;
                            if (activeRecord.State == AssessmentsRecord.AssessmentState.Activated)
                            {
                                biEditAssessment.Enabled = true;
                                biAssessmentTimeEntries.Enabled = TimeEntriesAreLicensed;
                                biAssessmentDeactivate.Enabled = true;
                            }
                            else if (activeRecord.State == AssessmentsRecord.AssessmentState.Stopped)
                            {
                                biEditAssessment.Enabled = true;
                                biAssessmentTimeEntries.Enabled = TimeEntriesAreLicensed;
                                biAssessmentLock.Enabled = true;
                                biAssessmentCopy.Enabled = true;
                                biAssessmentActivate.Enabled = true;
                                biDeleteAssessment.Enabled = true;
                            }
                            else if (activeRecord.State == AssessmentsRecord.AssessmentState.Completed)
                            {
                                biAssessmentArchive.Enabled = true;
                                biAssessmentCopy.Enabled = true;
                            }
                        }
                    }
                }
            }
        }

        Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Debounces detail refreshes. Each call stops the timer and starts it again with piTime
    /// milliseconds (200 by default), so five calls 50 ms apart let it elapse only once, 200 ms
    /// after the last call. Nothing happens until the engine exists and is signed on.
    /// </summary>
    private void ChangePGStart(int piTime = 200)
    {
        Logging.TraceEnterMethods(this);
        if (moAMEngine != null && moAMEngine.SignedOn)
        {
            moDetailTimer.Stop();
            // Disabling the timer, setting the interval and enabling it again makes the countdown
            // start from zero with the new interval.
            moDetailTimer.Enabled = false;
            moDetailTimer.Interval = piTime;
            moDetailTimer.Enabled = true;
        }

        Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Rebuilds the ribbon state first, then regenerates the details report for the active record
    /// of the current container view.
    /// </summary>
    private void ChangePGDo()
    {
        Logging.TraceEnterMethods(this);
        // The wait cursor and the window lock are both undone in finally, including the early
        // return when there is no assessment controller and any exception from file deletion or
        // report generation.
        Cursor.Current = Cursors.WaitCursor;
        UpdateControlAccessibility();
        // Repainting of the window is suspended here and released in finally, also when there
        // is no assessment controller yet or a report fails.
        LockWindowUpdate(Handle);
        try
        {
            if (moGridAssessmentCtl == null)
            {
                return;
            }

            // The browser is added only while the panel is empty. DisplayServerStatus clears this
            // panel on a failed logon, so the next refresh puts the browser back.
            if (pnlDetailsAll.Controls.Count == 0)
            {
                pnlDetailsAll.Controls.Add(moBrowser);
            }

            // Every file in the resolved report directory is deleted before a new report is
            // written. The directory therefore holds only what the following report generation
            // produces.
            var enumerateFiles = new DirectoryInfo(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir).EnumerateFiles();
            foreach (var fileInfo in enumerateFiles)
            {
                fileInfo.Delete();
            }

            // The first view whose controller has an active record wins. When no branch matches,
            // the browser keeps whatever it loaded last.
            if (moActiveContainerView == dciAssessments && moGridAssessmentCtl.GetActiveRecord() != null)
            {
                var containerReport = new ContainerReport(moGridAssessmentCtl.GetActiveRecord(), moGridAssessmentCtl.UserData, moGridAssessmentCtl.ExternalReferencesData, moAMEngine, TimeEntriesAreLicensed, PlanningIsLicensed);
                // Only the assessment report gets a width. It uses 76 percent of the details
                // container, so a width of 1000 gives 760.
                moBrowser.Load(containerReport.GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir, (int)Math.Round(dciDetails.Width * 0.76)));
            }
            else if (moActiveContainerView == dciUsers && moGridUserCtl.GetActiveRecord() != null)
            {
                // The user report receives the two license flags, as the assessment report does.
                // The remaining reports get only the record and the engine.
                moBrowser.Load(new UserReport(moGridUserCtl.GetActiveRecord(), moAMEngine, TimeEntriesAreLicensed, PlanningIsLicensed).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
            else if (moActiveContainerView == dciUsergroups && moGridUsergroupCtl.GetActiveRecord() != null)
            {
                moBrowser.Load(new UserGroupReport(moGridUsergroupCtl.GetActiveRecord(), moAMEngine).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
            else if (moActiveContainerView == dciSubjects && moTreeSubjectCtl.GetActiveRecord() != null)
            {
                moBrowser.Load(new SubjectReport(moTreeSubjectCtl.GetActiveRecord(), moAMEngine).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
            else if (moActiveContainerView == dciTemplates && moGridTemplateCtl.GetActiveRecord() != null)
            {
                moBrowser.Load(new TemplateReport(moGridTemplateCtl.GetActiveRecord(), moAMEngine).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
            else if (moActiveContainerView == dciDatasets && moTreeDatasetCtl.GetActiveRecord() != null)
            {
                moBrowser.Load(new DatasetReport(moTreeDatasetCtl.GetActiveRecord(), moAMEngine).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
            else if (moActiveContainerView == dciArchive && moTreeArchivesCtl.GetActiveRecord() != null)
            {
                moBrowser.Load(new ArchiveReport(moTreeArchivesCtl.GetActiveRecord(), moAMEngine).GenerateReport(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir));
            }
        }
        finally
        {
            LockWindowUpdate(IntPtr.Zero);
            Cursor.Current = Cursors.Default;
        }

        Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Returns false only when the system proxy is in use and CheckProxy fails. In every other case
    /// it returns true, and a server, database or logon failure is reported through rbExitApp and
    /// rsLicenseMsg instead.
    /// </summary>
    private bool DisplayServerStatus(ref string rsLicenseMsg, ref bool rbExitApp)
    {
        Logging.TraceEnterMethods(this);
        // The title shows the process bitness, for example ApplicationName followed by " (64bit)".
        Text = ApplicationName + (Environment.Is64BitProcess ? " (64bit)" : " (32bit)");
        var flag = true;
        // The flag stays raised while the checks run and is lowered just before returning.
        mbTestServiceProxy = true;

        // Short-circuit evaluation runs the proxy test only when UseSystemProxy is true. The test
        // URL is the listener prefix with the Windows user and action=proxytest as its query.
        if (moAMEngine.AppHandler.SystemSettings.UseSystemProxy == false || CheckProxy(moAMEngine.AppHandler.SystemSettings.ServerListenerPrefix + "?winuser=" + moAMEngine.CurrentWinUser + "&action=proxytest", "SERVICE", ref rbExitApp))
        {
            // Checks run in order: server, then database, then logon. Each failure sets rbExitApp
            // and puts a warning or error image on the status label.
            if (moAMEngine.ServerIsAvailable())
            {
                moApplicationLogger.Debug("DisplayServerStatus: ServerIsAvailable");
                if (moAMEngine.DatabaseIsAvailable())
                {
                    moApplicationLogger.Debug("DisplayServerStatus: DatabaseIsAvailable");
                    lblServerStatus.Text = Handler.LanguageHandler.AllText.Labels.T_Online;
                    string rsServerMessage = null;
                    var interchangerStatus = moAMEngine.ServerLogon(ref rsServerMessage);
                    // rsLicenseMsg is overwritten with the binding and user names whatever the
                    // logon status, so its incoming value is discarded here.
                    rsLicenseMsg = moAMEngine.CurrentBindingAndUsernames;
                    // Status 0 counts as a successful logon. The label then reads, for example,
                    // "Online - User: " followed by the names, and its tooltip shows the listener
                    // prefix.
                    if (interchangerStatus == 0)
                    {
                        var labelItem = lblServerStatus;
                        labelItem.Text = labelItem.Text + " - " + Handler.LanguageHandler.AllText.Labels.T_User + ": " + rsLicenseMsg;
                        lblServerStatus.Image = moAMEngine.AppHandler.IconHandler.GetImage("network_server_ok", ImageSizes.Size16x16);
                        lblServerStatus.Tooltip = moAMEngine.AppHandler.SystemSettings.ServerListenerPrefix;
                    }
                    else
                    {
                        // On any failed logon the details panel is emptied. ChangePGDo adds the
                        // browser back when it next runs.
                        pnlDetailsAll.Controls.Clear();
                        var informations = Handler.LanguageHandler.AllText.Messages.Informations;
                        // Each known license status appends its own localized detail. An
                        // unrecognised nonzero status adds nothing but still sets rbExitApp.
                        if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.IncompatibleInterchangerVersion)
                        {
                            // The message compares this assembly's version with the text the
                            // server returned.
                            rsLicenseMsg += " - " + string.Format(informations.T2_IncompatibleInterchanger, Assembly.GetExecutingAssembly().GetName().Version.ToString(), rsServerMessage);
                        }
                        else if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.UnlicensedApplicationUser)
                        {
                            rsLicenseMsg = rsLicenseMsg + " - " + informations.T_UnlicensedApplicationUser;
                        }
                        else if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.CustomerMatchFail)
                        {
                            // The local binding value and the server's reply are joined with " <=>
                            // " so both appear in the message.
                            rsLicenseMsg += " - " + string.Format(informations.T1_CustomerMatchFail, moAMEngine.BindingCustomer + " <=> " + rsServerMessage);
                        }
                        else if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.VendorMatchFail)
                        {
                            rsLicenseMsg += " - " + string.Format(informations.T1_VendorMatchFail, moAMEngine.BindingVendor + " <=> " + rsServerMessage);
                        }
                        else if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.UserInactive)
                        {
                            rsLicenseMsg = rsLicenseMsg + " - " + informations.T_UserInactive;
                        }
                        else if (interchangerStatus == BaseInterchangerComplex.LicenseStatus.UserNotFound)
                        {
                            rsLicenseMsg = rsLicenseMsg + " - " + informations.T_UserNotFound;
                        }

                        rbExitApp = true;
                    }
                }
                else
                {
                    moApplicationLogger.Error("DisplayServerStatus: auditDB not available");
                    rbExitApp = true;
                    rsLicenseMsg = Handler.LanguageHandler.AllText.Messages.Informations.T_DBUnavailable;
                    lblServerStatus.Image = moAMEngine.AppHandler.IconHandler.GetImage("network_server_warning", ImageSizes.Size16x16);
                    lblServerStatus.Text = Handler.LanguageHandler.AllText.Labels.T_Offline;
                }
            }
            else
            {
                moApplicationLogger.Error("DisplayServerStatus: auditServer not available");
                rbExitApp = true;
                // The three format arguments are line breaks inserted into the localized text.
                rsLicenseMsg = string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T3_ServerUnavailable, Environment.NewLine, Environment.NewLine, Environment.NewLine);
                lblServerStatus.Image = moAMEngine.AppHandler.IconHandler.GetImage("network_server_error", ImageSizes.Size16x16);
                lblServerStatus.Text = Handler.LanguageHandler.AllText.Labels.T_Offline;
            }
        }
        else
        {
            // On a failed proxy test the status label is left as it was, and rbExitApp holds
            // whatever CheckProxy set.
            flag = false;
        }

        mbTestServiceProxy = false;
        Logging.TraceLeaveMethods(this);
        return flag;
    }
}
