/*
 * Handles the main window's start-up and its assessment actions, and keeps a calendar view and a
 * grid view of the same assessments in step. Loading checks the licence, optionally asks for a
 * training participant, applies branding and settings, builds the form and opens the calendar in
 * month view. Each ribbon action pauses assessment auto-refresh, sends the request to whichever of
 * the calendar or grid is visible, and resumes refresh in finally. Reload, update, delete and
 * selection events from one controller are passed to the other, marshalled to the UI thread when
 * needed. The show/hide checkboxes change grid row visibility by assessment state and then refresh
 * the calendar.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using NLog;
using RenvaTix.GUI;
using static RenvaTix.GUI.GUIStaticMethods;
using auditDAO.Records;
using RenvaTix.GUIControllers;
using DevExpress.XtraScheduler;
using System.Drawing;
using DevExpress.XtraScheduler.UI;
using DevExpress.XtraEditors;
using System.Collections.Generic;
using System.Diagnostics;
using RenviVik;
using static RenviVik.Logging;

namespace RenvaTix
{
    public partial class frmMain : Office2007RibbonForm
    {
        /// <summary>
        /// Start-up sequence: licence checks first, then branding and zip settings, then the
        /// optional training-participant prompt, then SetupForm, closing the splash, and the
        /// initial calendar layout. Any exception that is not caught locally is logged, reported
        /// with the splash screen as owner, and closes the form.
        /// </summary>
        private void frmMain_Load(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                moApplicationLogger.Debug("Formload-Start");
                string liRemaining;
                // The licence's training-participant value as trimmed text. A non-empty value
                // marks a training licence. It suppresses the expiry countdown below and triggers
                // the participant prompt further down.
                liRemaining = PritaNex.Handler.ApplicationLicense.TrainingParticipants.ToString().Trim();
                // With zero or negative days left the user is told the licence is out of date and
                // the form is asked to close.
                if (PritaNex.Handler.ApplicationLicense.GetDaysLeft() <= 0)
                {
                    PritaNex.Handler.InfoMsgDialog(PritaNex.Handler.SplashForm,
                        PritaNex.Handler.LanguageHandler.AllText.Labels.T_LicenseIsOutOfDate);
                    Close();
                }
                else if (string.IsNullOrEmpty(liRemaining) && PritaNex.Handler.ApplicationLicense.GetDaysLeft() < 30)
                {
                    // Only a non-training licence with fewer than 30 days left gets the countdown
                    // warning. For example, 12 days left shows the T1 text with "12" filled in. A
                    // training licence never reaches this branch, whatever its days left.
                    PritaNex.Handler.InfoMsgDialog(PritaNex.Handler.SplashForm,
                        string.Format(PritaNex.Handler.LanguageHandler.AllText.Labels.T1_LicenseExpireInDays,
                            PritaNex.Handler.ApplicationLicense.GetDaysLeft().ToString()));
                }

                // The Metro colour scheme is generated from a white base and the branding tint,
                // and the same tint is applied as the manager's colour tint, so both follow the
                // branding settings.
                smMain.MetroColorParameters = new DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(Color.White, moAMEngine.AppHandler.BrandingSettings.ApplicationTint);
                smMain.ManagerColorTint = moAMEngine.AppHandler.BrandingSettings.ApplicationTint;

                // The system setting is stored as a number and cast straight to the
                // ZipImplementations enum. The chosen value is logged on the next line so the
                // active implementation shows up in the debug log.
                AuditHandler.ContainerStructure.ZipImplementation =
                    (AuditHandler.ContainerStructure.ZipImplementations)moAMEngine.AppHandler.SystemSettings
                        .UseZipImplementation;
                moApplicationLogger.Debug("Formload: ZipImplementation = {0}",
                    AuditHandler.ContainerStructure.ZipImplementation);

                if (!string.IsNullOrEmpty(liRemaining))
                {
                    // The participant dialog opens centred on screen and prefilled with the name
                    // saved from the last successful selection, or an empty string the first time.
                    GUI.ModalForms.frmSelectTrainingUser loSelLang = new GUI.ModalForms.frmSelectTrainingUser(moAMEngine, this)
                    {
                        StartPosition = FormStartPosition.CenterScreen,
                        Username = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue
                            ("LastUsedTrainingParticipant", "")
                    };
                    // On OK the current Windows user is handed to the interchanger, the chosen
                    // name is stored for next start-up, and the user is told which participant is
                    // active.
                    if (loSelLang.ShowDialog(this) == DialogResult.OK)
                    {
                        ServiceInterchanger.Interchangers.Interchanger.WinUser = moAMEngine.CurrentWinUser;
                        moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastUsedTrainingParticipant",
                            loSelLang.Username);
                        PritaNex.Handler.InfoMsgDialog(PritaNex.Handler.SplashForm,
                            string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations
                                .T1_TrainingParticipant, loSelLang.Username));
                    }
                    else
                    {
                        // Cancelling the participant prompt closes the form and returns at once,
                        // so SetupForm and the rest of the initialisation never run.
                        Close();
                        return;
                    }
                }

                moApplicationLogger.Debug("BeforeSetupForm");
                // The splash screen stays open, and serves as owner for the licence and
                // participant dialogs above, until SetupForm has finished.
                SetupForm();
                PritaNex.Handler.CloseSplash();
                moApplicationLogger.Debug("AfterCloseSplash");
                WindowState = FormWindowState.Maximized;
                // The calendar opens on the current date in month view, with the splitter showing
                // only its first panel.
                scAssessments.Start = DateTime.Now;
                scAssessments.ActiveViewType = SchedulerViewType.Month;
                ScheduleSplitter.PanelVisibility = SplitPanelVisibility.Panel1;

                try
                {
                    // A failure to register file associations is logged and shown to the user, but
                    // it does not stop the form from loading.
                    moAMEngine.AppHandler.UpdateFileAssociations(this, "-F");
                }
                catch (Exception exc)
                {
                    moLogger.Error("frmMain.Load: UpdateFileAssocitaion {0}", exc);
                    ErrorMsgDialog(this, $"{PritaNex.Handler.LanguageHandler.AllText.Messages.Errors.T_RegisterFileExtensions}{Environment.NewLine}{exc.Message}");
                }

                //Workaround to avoid problems in DotNetBar PerSecondMessageLoop
                RibbonPanel2.Refresh();
                // The update panel is positioned after the ribbon panel has been refreshed, so its
                // placement uses the refreshed layout.
                PositionUpdatePanel();

                // The detail timer ticks every 500 ms. It is enabled last, so it starts only when
                // every earlier step has succeeded.
                moDetailTimer.Interval = 500;
                moDetailTimer.Enabled = true;
            }
            catch (Exception exc)
            {
                // The error is reported with the splash screen as owner, because the splash may
                // still be open if setup failed before CloseSplash.
                moLogger.Error("Formload: {0}", exc);
                HandleException(PritaNex.Handler.SplashForm, exc, false);
                Close();
            }
            finally
            {
                // Runs on every path, including the early return after a cancelled participant
                // prompt, so the trace enter and leave calls always pair up.
                moApplicationLogger.Debug("Formload-End");
                TraceLeaveMethods(this);
            }


        }


        /// <summary>
        /// Creates an assessment through whichever view is showing. Auto-refresh is paused for the
        /// whole operation.
        /// </summary>
        private void biAssessmentCreate_Click(object sender, EventArgs e)
        {
            try
            {

                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                // The calendar is checked first. If neither the calendar nor the grid is visible,
                // the click does nothing.
                if (scAssessments.Visible)
                {
                    moScheduleAssessmentCtl.CreateAssessment();
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.CreateAssessment();
                }
            }
            catch (Exception exc)
            {
                // Messages that start with "INF_" (in any letter case) are treated as user
                // information. They are logged at Info level without the four-character prefix and
                // shown in a dialog. Any other exception is logged as an error and goes to
                // HandleException.
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentCreate_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentCreate_Click: {0}", exc);
                    HandleException(this, exc, false);
                }


            }
            finally
            {
                // Resuming in finally keeps auto-refresh from staying paused after a failed
                // create.
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Copies the active assessment through the visible view, with the same INF_ handling as
        /// create.
        /// </summary>
        private void biAssessmentCopy_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                if (scAssessments.Visible)
                {
                    moScheduleAssessmentCtl.CopyAssessment();
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.CopyAssessment();
                }
            }
            catch (Exception exc)
            {
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentCopy_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentCopy_Click: {0}", exc);
                    HandleException(this, exc, false);
                }

            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                // The progress display is closed on every path, so a copy that fails part-way does
                // not leave it open.
                PritaNex.Handler.CloseProgress();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Ribbon entry point for the month view. The radial menu item calls the same
        /// SwitchToMonthView.
        /// </summary>
        private void biMonthView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToMonthView();
            }
            catch (Exception exc)
            {
                moLogger.Error("biMonthView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Shows the calendar panel filling the area, hides the list and filter panels, and updates
        /// the view icon to match.
        /// </summary>
        private void SwitchToMonthView()
        {
            TraceEnterMethods(this);
            scAssessments.ActiveViewType = SchedulerViewType.Month;
            pnlScheduleControl.Visible = true;
            pnlListView.Visible = false;
            pnlFilter.Visible = false;
            pnlScheduleControl.Dock = DockStyle.Fill;
            SetViewIcon();
            TraceLeaveMethods(this);

        }

        private void biYearView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToYearView();
            }
            catch (Exception exc)
            {
                moLogger.Error("biYearView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Same panel layout as the month view, but keeps the calendar's start date.
        /// </summary>
        private void SwitchToYearView()
        {
            TraceEnterMethods(this);
            // Start is saved before the view type changes and written back afterwards, so the year
            // view starts from the date the previous view had.
            DateTime ldStart = scAssessments.Start;
            scAssessments.ActiveViewType = SchedulerViewType.Year;
            scAssessments.Start = ldStart;
            pnlScheduleControl.Visible = true;
            pnlListView.Visible = false;
            pnlFilter.Visible = false;
            pnlScheduleControl.Dock = DockStyle.Fill;
            SetViewIcon();
            TraceLeaveMethods(this);

        }

        private void biTimelineView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToTimelineView();
            }
            catch (Exception exc)
            {
                moLogger.Error("biTimeLineView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Switches the calendar to timeline view, with the same panel layout as the month and year
        /// views.
        /// </summary>
        private void SwitchToTimelineView()
        {
            TraceEnterMethods(this);
            scAssessments.ActiveViewType = SchedulerViewType.Timeline;
            pnlScheduleControl.Visible = true;
            pnlListView.Visible = false;
            pnlFilter.Visible = false;
            pnlScheduleControl.Dock = DockStyle.Fill;
            SetViewIcon();
            TraceLeaveMethods(this);

        }

        private void biListView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToListView();
            }
            catch (Exception exc)
            {
                moLogger.Error("biListView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Hides the calendar, shows the grid panel filling the area together with the filter
        /// panel, and gives the grid keyboard focus.
        /// </summary>
        private void SwitchToListView()
        {
            TraceEnterMethods(this);
            pnlScheduleControl.Visible = false;
            pnlListView.Visible = true;
            pnlListView.Dock = DockStyle.Fill;
            pnlFilter.Visible = true;
            sgAssessments.Focus();
            SetViewIcon();
            TraceLeaveMethods(this);

        }

        /// <summary>
        /// A mouse-up on the calendar makes the assessments container the active view and moves the
        /// grid selection to the calendar's active record, so both views point at the same
        /// assessment.
        /// </summary>
        private void scAssessments_MouseUp(object sender, MouseEventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                // ShowAssessmentRecordType reads this field to decide whether it may change the
                // grid selection.
                moActiveContainerView = dciAssessments;

                AssessmentsRecord activeAssessment = moScheduleAssessmentCtl.GetActiveRecord();
                // If there is no active calendar record, the grid selection is left as it is.
                if (activeAssessment != null)
                    moGridAssessmentCtl.SetSelectedRowByRecord(activeAssessment);
                ChangePGStart();
            }
            catch (Exception exc)
            {
                // Errors here are reported only once the grids are initialised. Before that they
                // are silently dropped.
                if (mbGridsAreInitizialised)
                {
                    moLogger.Error("scAssessments_MouseUp: {0}", exc);
                    HandleException(this, exc, false);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        private void biAssessmentDelete_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                if (scAssessments.Visible)
                {
                    moScheduleAssessmentCtl.DeleteAssessment();
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.DeleteSelectedAssessments();
                }
            }
            catch (Exception exc)
            {
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentDelete_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentDelete_Click: {0}", exc);
                    HandleException(this, exc, false);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Mirrors a calendar selection into the grid while auto-refresh is paused.
        /// </summary>
        private void moScheduleAssessmentCtl_AssessmentSelected(AssessmentsRecord poAR)
        {
            try
            {
                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                moGridAssessmentCtl.SetSelectedRowByRecord(poAR);

            }
            catch (Exception exc)
            {
                moLogger.Error("moScheduleAssessmentCtl_AssessmentSelected: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Raised when the grid controller reloads assessments. The list, the current record and
        /// the auto-refresh flag are passed to the calendar.
        /// </summary>
        private void moGridAssessmentCtl_AssessmentsReloaded(List<AssessmentsRecord> poARL, AssessmentsRecord poAR, bool pbIsAutorefresh)
        {
            try
            {
                TraceEnterMethods(this);
                // When raised from another thread, the handler re-invokes itself on the calendar's
                // UI thread with the same three arguments, then takes the else branch there.
                if (scAssessments.InvokeRequired)
                {
                    moGridAssessmentCtl_OnReloadAssessmentsD d = moGridAssessmentCtl_AssessmentsReloaded;
                    scAssessments.Invoke(d, new object[] { poARL, poAR, pbIsAutorefresh });
                }
                else
                {
                    // Only reached on the UI thread. The grid's list and current record go to the
                    // calendar, together with whether the reload came from auto-refresh.
                    moScheduleAssessmentCtl.RefreshOrReloadCalendarEntries(poARL, poAR, false, pbIsAutorefresh);
                }

            }
            catch (Exception exc)
            {
                moLogger.Error("moGridAssessmentCtl_AssessmentsReloaded: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// The counterpart for calendar reloads: the grid rows are rebuilt from the calendar's
        /// list, and ChangePGStart runs afterwards.
        /// </summary>
        private void moScheduleAssessmentCtl_AssessmentsReloaded(List<AssessmentsRecord> poARL, AssessmentsRecord poAR)
        {
            try
            {
                TraceEnterMethods(this);
                // Marshals onto the grid's UI thread in the same way as the grid-reload handler
                // above.
                if (sgAssessments.InvokeRequired)
                {
                    moScheduleAssessmentCtl_AssessmentsReloadedD d = moScheduleAssessmentCtl_AssessmentsReloaded;
                    sgAssessments.Invoke(d, new object[] { poARL, poAR });
                }
                else
                {
                    moGridAssessmentCtl.RefreshOrReloadGridRows(poARL, poAR);
                    ChangePGStart();
                }

            }
            catch (Exception exc)
            {
                moLogger.Error("moCalAssessmentCtl_AssessmentsReloaded: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// Copies a calendar change into the matching grid row, then runs ChangePGStart as the
        /// other calendar-driven paths do.
        /// </summary>
        private void moScheduleAssessmentCtl_AssessmentUpdated(AssessmentsRecord poAR)
        {
            try
            {
                TraceEnterMethods(this);
                moGridAssessmentCtl.UpdateAssessmentFromCalendar(poAR);
                ChangePGStart();

            }
            catch (Exception exc)
            {
                moLogger.Error("moScheduleAssessmentCtl_AssessmentUpdated: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// After the grid deletes an assessment, the appointment is removed from the calendar and
        /// the calendar selection follows the grid's new active row.
        /// </summary>
        private void moGridAssessmentCtl_AssessmentDeleted(AssessmentsRecord poAR)
        {
            try
            {
                TraceEnterMethods(this);
                moScheduleAssessmentCtl.DeleteAssessmentFromGrid(poAR);
                // The parameter is reused to hold the grid's record that is active after the
                // deletion. If no row remains active, the calendar selection is left alone.
                poAR = moGridAssessmentCtl.GetActiveRecord();
                if (poAR != null)
                    moScheduleAssessmentCtl.SetSelectedAppointmentByRecordID(poAR, false);
            }
            catch (Exception exc)
            {
                moLogger.Error("moGridAssessmentCtl_AssessmentDeleted: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// Removes the grid row for an assessment that the calendar deleted.
        /// </summary>
        private void moScheduleAssessmentCtl_AssessmentDeleted(AssessmentsRecord poAR)
        {
            try
            {
                TraceEnterMethods(this);
                moGridAssessmentCtl.DeleteAssessmentFromCalendar(poAR);
            }
            catch (Exception exc)
            {
                moLogger.Error("moCalAssessmentCtl_AssessmentDeleted: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        private void biAssessmentActivate_Click(object sender, EventArgs e)
        {
            try
            {

                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();

                // The calendar activates the single active assessment, while the grid acts on all
                // selected rows. Control accessibility is then refreshed because the allowed
                // actions depend on state.
                if (scAssessments.Visible)
                {
                    moScheduleAssessmentCtl.DeOrActivateAssessment(true);
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.ActivateSelectedAssessments();
                }

                UpdateControlAccessibility();

            }
            catch (Exception exc)
            {
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentActivate_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentActivate_Click: {0}", exc);
                    HandleException(this, exc, false);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Mirror of activation. The calendar call passes false to deactivate its active
        /// assessment, while the grid deactivates all selected rows.
        /// </summary>
        private void biAssessmentDeactivate_Click(object sender, EventArgs e)
        {
            try
            {

                TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();

                if (scAssessments.Visible)
                {
                    moScheduleAssessmentCtl.DeOrActivateAssessment(false);
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.DeactivateSelectedAssessments();
                }

                UpdateControlAccessibility();
            }
            catch (Exception exc)
            {
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentDeactivate_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentDeactivate_Click: {0}", exc);
                    HandleException(this, exc, false);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// Archives through the visible view.
        /// </summary>
        private void biAssessmentArchive_Click(object sender, EventArgs e)
        {
            try
            {

                TraceEnterMethods(this);
                // This handler suspends auto-refresh here and resumes it in finally. Like the
                // other actions, archiving is shielded from auto-refresh.
                SuspendAssessmentsAutoRefresh();
                if (scAssessments.Visible)
                {
                    // The calendar path reuses its click handler, passing null for both sender and
                    // event arguments.
                    moScheduleAssessmentCtl.ArchiveAssessmentClick(null, null);
                }
                else if (sgAssessments.Visible)
                {
                    moGridAssessmentCtl.ArchiveSelectedAssessments();
                }

                UpdateControlAccessibility();
            }
            catch (Exception exc)
            {
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAssessmentArchive_Click: {0}", exc.Message.Substring(4));
                    GUIStaticMethods.ErrorMsgDialog(this, exc.Message);
                }
                else
                {
                    moLogger.Error("biAssessmentArchive_Click: {0}", exc);
                    HandleException(this, exc, false);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The radial menu items route to the same Switch methods as the ribbon buttons, so both
        /// give identical layouts.
        /// </summary>
        private void rmiAssessmentMonthView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToMonthView();
            }
            catch (Exception exc)
            {
                moLogger.Error("rmiAssessmentMonthView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        private void rmiAssessmentYearView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToYearView();
            }
            catch (Exception exc)
            {
                moLogger.Error("rmiAssessmentYearView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        private void rmiAssessmentTimelineView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToTimelineView();
            }
            catch (Exception exc)
            {
                moLogger.Error("rmiAssessmentTimeLineView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        private void rmiAssessmentListView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                SwitchToListView();
            }
            catch (Exception exc)
            {

                moLogger.Error("rmiAssessmentListView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Places the radial menu so that its centre button sits over the control.
        /// </summary>
        private void rmAssessmentView_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                // Screen position of the control's top-left corner, shifted up and left by half
                // the menu diameter minus half the centre-button diameter. For example, a diameter
                // of 200 and a centre button of 40 give (100 − 20) = 80 pixels each way.
                Point rootPoint = rmAssessmentView.PointToScreen(new Point());
                rootPoint.X -= (int)Math.Round((rmAssessmentView.Diameter / 2.0 -
                    rmAssessmentView.CenterButtonDiameter / 2.0));
                rootPoint.Y -= (int)Math.Round((rmAssessmentView.Diameter / 2.0 -
                    rmAssessmentView.CenterButtonDiameter / 2.0));
                rmAssessmentView.MenuLocation = rootPoint;


            }
            catch (Exception exc)
            {
                moLogger.Error("rmAssessmentView_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }
        }

        private void chkFreezeLayout_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                // Mouse docking is enabled exactly when the checkbox is checked.
                DotNetBarManager.MouseDockingEnabled = chkFreezeLayout.Checked;
            }
            catch (Exception exc)
            {
                moLogger.Error("chkFreezeLayout_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// A checked box hides Activated assessments. The ShowActivatedAssessments flag stores the
        /// inverse of the box. A wait cursor is shown and auto-refresh is paused until finally.
        /// </summary>
        private void chkShowHideActivatedAssessments_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                Cursor.Current = Cursors.WaitCursor;
                SuspendAssessmentsAutoRefresh();
                ShowActivatedAssessments = !chkShowHideActivatedAssessments.Checked;
                if (chkShowHideActivatedAssessments.Checked)
                    HideAssessmentRecordType(AssessmentsRecord.AssessmentState.Activated);
                else
                    ShowAssessmentRecordType(AssessmentsRecord.AssessmentState.Activated);
            }
            catch (Exception exc)
            {
                moLogger.Error("chkShowHideActivatedAssessments_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Cursor.Current = Cursors.Default;
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// Same pattern for the Stopped state: checked hides it, and ShowDeactivatedAssessments
        /// holds the inverse.
        /// </summary>
        private void chkShowHideDeactivatedAssessments_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                Cursor.Current = Cursors.WaitCursor;
                SuspendAssessmentsAutoRefresh();
                ShowDeactivatedAssessments = !chkShowHideDeactivatedAssessments.Checked;
                if (chkShowHideDeactivatedAssessments.Checked)
                    HideAssessmentRecordType(AssessmentsRecord.AssessmentState.Stopped);
                else
                    ShowAssessmentRecordType(AssessmentsRecord.AssessmentState.Stopped);
            }
            catch (Exception exc)
            {
                moLogger.Error("chkShowHideDeactivatedAssessments_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Cursor.Current = Cursors.Default;
                TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Same pattern for the Completed state, tied to the locked checkbox and the
        /// ShowLockedAssessments flag.
        /// </summary>
        private void chkShowHideLockedAssessments_Click(object sender, EventArgs e)
        {
            try
            {
                TraceEnterMethods(this);
                Cursor.Current = Cursors.WaitCursor;
                SuspendAssessmentsAutoRefresh();
                ShowLockedAssessments = !chkShowHideLockedAssessments.Checked;
                if (chkShowHideLockedAssessments.Checked)
                    HideAssessmentRecordType(AssessmentsRecord.AssessmentState.Completed);
                else
                    ShowAssessmentRecordType(AssessmentsRecord.AssessmentState.Completed);
            }
            catch (Exception exc)
            {
                moLogger.Error("chkShowHideLockedAssessments_Click: {0}", exc);
                HandleException(this, exc, false);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Cursor.Current = Cursors.Default;
                TraceLeaveMethods(this);
            }

        }

        /// <summary>
        /// Makes the hidden grid rows of one state visible again. It selects the first visible row
        /// only if nothing was visible before and the assessments view is active. The calendar is
        /// then refreshed.
        /// </summary>
        private void ShowAssessmentRecordType(AssessmentsRecord.AssessmentState piAssessmentState)
        {
            TraceEnterMethods(this);
            DevComponents.DotNetBar.SuperGrid.GridPanel loActiveGrid = sgAssessments.PrimaryGrid;
            // An empty grid is left untouched, and the calendar is not refreshed in that case.
            if (loActiveGrid.Rows.Count > 0)
            {
                // Worked out before any row is unhidden. If rows were already visible, or another
                // container view is active, the current selection is kept.
                bool lbSupressSelectionChanged = loActiveGrid.VisibleRowCount > 0 || moActiveContainerView != dciAssessments;
                foreach (DevComponents.DotNetBar.SuperGrid.GridRow loGR in loActiveGrid.Rows)
                {
                    // Every row's Tag is cast to AssessmentsRecord, so each row must carry one.
                    // Rows that are already visible, or in another state, are not changed.
                    if (!loGR.Visible && ((AssessmentsRecord)loGR.Tag).State == piAssessmentState)
                        loGR.Visible = true;
                }

                if (!lbSupressSelectionChanged && loActiveGrid.VisibleRowCount > 0)
                {
                    // Finds the index of the first visible row. For example, with rows [hidden,
                    // visible, visible] the loop stops at 1, and row 1 becomes the active and only
                    // selected row.
                    int liRowPos = 0;
                    foreach (DevComponents.DotNetBar.SuperGrid.GridElement loRow in loActiveGrid.Rows)
                    {
                        if (((DevComponents.DotNetBar.SuperGrid.GridRow)loRow).Visible)
                            break;
                        liRowPos++;
                    }
                    loActiveGrid.SetActiveRow(loActiveGrid.Rows[liRowPos]);
                    loActiveGrid.SetSelectedRows(liRowPos, 1, true);
                }

                // Refreshes the calendar entries without a new list or record, so it reflects the
                // rows that were just made visible.
                moScheduleAssessmentCtl.RefreshOrReloadCalendarEntries(null, null, false);
            }

            TraceLeaveMethods(this);
        }

    }


}
