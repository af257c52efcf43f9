/*
 * Event handlers and helpers of the main form for its workspaces. They build a final report for
 * the selected assessment, switch the active workspace, save and load the docking layout, download
 * template containers, refresh the archives tree, set view-button visibility and supply DotNetBar
 * UI strings. Many handlers call SuspendAssessmentsAutoRefresh before their work and
 * ResumeAssessmentsAutoRefresh in a finally block, so auto-refresh comes back even after an
 * exception. Errors go to moLogger and HandleException, and several handlers treat messages
 * starting with "INF_" as informational. Report building first checks AssessmentIsDeleted, then
 * holds an engine lock on the assessment until its finally block.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using CefSharp.WinForms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.Charts;
using DevComponents.AdvTree;
using PritaNex;
using auditDAO;
using AMEngine;
using AMEngine.Helper;
using RenviVik;
using RenviVik.Helper;
using RenvaTix.GUI.ModalForms;

namespace RenvaTix
{
    public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
    {
        #region Methods

        #region Event Handler

        /// <summary>
        /// Builds the report for whichever assessment is active. The grid control is asked first
        /// and the schedule control second, so a grid selection wins when both have one. If neither
        /// has an active record, nothing happens.
        /// </summary>
        private void biBuildFinalReport_Click(object sender, System.EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                if (moGridAssessmentCtl.GetActiveRecord() != null)
                    BuildFinalReport(moGridAssessmentCtl.GetActiveRecord());
                else if (moScheduleAssessmentCtl.GetActiveRecord() != null)
                    BuildFinalReport(moScheduleAssessmentCtl.GetActiveRecord());
            }
            catch (Exception ex)
            {
                // A message prefix of "INF_" is compared case-insensitively, so "inf_" also
                // matches. Such messages are logged at info level with the first four characters
                // removed, for example "INF_No template" is logged as "No template". The dialog
                // receives the full message. Any other exception is logged as an error and passed
                // to HandleException.
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biBuildFinalReport_Click: {0}", ex.Message.Substring(4));
                    ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("biBuildFinalReport_Click: {0}", ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// If the assessment no longer exists in the database, the method removes it from the
        /// visible view without asking and returns, taking no lock. Otherwise it locks the record,
        /// asks the user for a Word template, calls the engine to build the report and may offer to
        /// open the result. The finally block always stops and disposes the lock timer, unlocks the
        /// assessment and resumes auto-refresh. This also happens on the early returns for a
        /// missing Excel install or a missing template.
        /// </summary>
        private void BuildFinalReport(auditDAO.Records.AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            // AssessmentIsDeleted is called with its default argument, so the user sees the
            // "archived or deleted" message before the stale entry is removed.
            if (AssessmentIsDeleted(poAR))
            {
                // if the assessment is selected in an ActiveView but deleted from the DB, delete it in the ActiveView
                if (scAssessments.Visible)
                {
                    // The selection is cleared first, so that a count above zero afterwards can
                    // only come from SetSelectedAppointmentByRecordID finding this record. Without
                    // the clear, an earlier selection could be deleted instead.
                    scAssessments.SelectedAppointments.Clear();
                    moScheduleAssessmentCtl.SetSelectedAppointmentByRecordID(poAR);
                    if (scAssessments.SelectedAppointments.Count > 0)
                        moScheduleAssessmentCtl.DeleteAssessment(pbShowDeleteQuestion: false);
                }
                else if (sgAssessments.Visible)
                {
                    // The row is located by record ID, and its Tag is then set to the passed
                    // record before selection and deletion. If no row matches, nothing is removed.
                    // If neither the scheduler nor the grid is visible, the stale entry stays in
                    // place.
                    GridRow oGR = moGridAssessmentCtl.GetRowByRecordID(poAR.ID);
                    if (oGR != null)
                    {
                        oGR.Tag = poAR;
                        moGridAssessmentCtl.SetSelectedRowByRecord(poAR);
                        // don't ask for a confirmation to delete the assessment
                        moGridAssessmentCtl.DeleteSelectedAssessments(bShowQuestion: false);
                    }
                }
                return;
            }
            // lock the assessment to avoid modification of the content while the report is generated
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                // The lock lasts for RecordLockDuration, and moLockedAssessmentID records which
                // assessment holds it. A WinForms timer with RecordLockTimerInterval is started
                // alongside it. The timer is stopped and cleared in the finally block below.
                moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, poAR.ID, RecordLockDuration);
                moLockedAssessmentID = poAR.ID;
                moLockTimer = new System.Windows.Forms.Timer
                {
                    Interval = RecordLockTimerInterval
                };
                moLockTimer.Start();

                PritaNex.LanguageHandler.C_AllText oAllText = Handler.LanguageHandler.AllText;
                string sCaption = oAllText.Labels.T_Report + " " + oAllText.Labels.T_BuildLC;
                // An empty ID skips the whole build, but the lock taken above is still released in
                // the finally block.
                if (poAR.ID != Guid.Empty)
                {
                    // Excel availability is checked before any dialog opens. When it is missing, a
                    // combined warning is shown and the method returns.
                    if (!ExcelIsAvailable)
                    {
                        ExclamationMsg(this, oAllText.Messages.Informations.T_ExcelIsNotInstalled + System.Environment.NewLine + System.Environment.NewLine + oAllText.Messages.Informations.T_ReportBuildFailure, sCaption);
                        return;
                    }
                    frmSelectDotxDialog oDlg = new frmSelectDotxDialog();
                    if (oDlg.ShowDialogSelect(moAMEngine, this, poAR.Name) == DialogResult.OK)
                    {
                        // An OK result with no template chosen ends the build without calling the
                        // engine.
                        if (oDlg.SelectedFQWordTemplate == null) return;
                        // moDetailTimer is paused while the engine builds the report. The inner
                        // finally restarts it even if BuildFinalReport throws, and the exception
                        // then continues to the outer handlers.
                        moDetailTimer.Stop();
                        string sFilename;
                        try
                        {
                            sFilename = moAMEngine.BuildFinalReport(poAR.ID, poAR.Name, oDlg.SelectedFQWordTemplate, this);
                        }
                        finally
                        {
                            moDetailTimer.Start();
                        }
                        // The user is asked whether to open the report only when the engine
                        // returned a file name and Word is available. Process.Start with a file
                        // path opens it in the application associated with that file type.
                        if (sFilename != null && WordIsAvailable && YesNoMsg(this, oAllText.Messages.Questions.T_OpenReportYN, sCaption) == System.Windows.Forms.DialogResult.Yes)
                            System.Diagnostics.Process.Start(sFilename);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // This null check covers exceptions thrown before the timer was created, for
                // example by StartOrRefreshLock.
                if (moLockTimer != null)
                {
                    moLockTimer.Stop();
                    moLockTimer.Dispose();
                }
                moLockTimer = null;
                // release lock of Assessment 
                moAMEngine.UnLock(Engine.LockTarget.Assessment, poAR.ID);

                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// On mouse-up in the assessments container, the grid control selects its current grid row
        /// while auto-refresh is suspended.
        /// </summary>
        private void dciAssessments_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                moGridAssessmentCtl.SelectGridRow();
            }
            catch (Exception ex)
            {
                moLogger.Error("dciAssessments_MouseUp: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        #endregion

        #region View Toolbar

        /// <summary>
        /// All four view buttons are first made visible, and then the button for the current view
        /// is hidden so that only the other views can be chosen. The toolbar icon is set to match
        /// the current view. The view is stored as "LastView", using the scheduler enum value cast
        /// to long, or -1 for the list view. A scheduler view type other than Month, Year or
        /// Timeline leaves all four buttons visible, keeps the icon and stores nothing.
        /// </summary>
        private void SetViewIcon()
        {
            Logging.TraceEnterMethods(this);
            PritaNex.IconHandler oIH = moAMEngine.AppHandler.IconHandler;
            biListView.Visible = true;
            biTimeLineView.Visible = true;
            biYearView.Visible = true;
            biMonthView.Visible = true;
            if (pnlScheduleControl.Visible)
            {
                DevExpress.XtraScheduler.SchedulerViewType eSVT = scAssessments.ActiveViewType;
                if (eSVT == DevExpress.XtraScheduler.SchedulerViewType.Month)
                {
                    biViews.Image = oIH.GetImage("assessment_view_month", PritaNex.IconHandler.ImageSizes.Size32x32);
                    biMonthView.Visible = false;
                    moAMEngine.AppHandler.DynamicSettings.SetNumericValue("LastView", (long)DevExpress.XtraScheduler.SchedulerViewType.Month);
                }
                else if (eSVT == DevExpress.XtraScheduler.SchedulerViewType.Year)
                {
                    biViews.Image = oIH.GetImage("assessment_view_year", PritaNex.IconHandler.ImageSizes.Size32x32);
                    biYearView.Visible = false;
                    moAMEngine.AppHandler.DynamicSettings.SetNumericValue("LastView", (long)DevExpress.XtraScheduler.SchedulerViewType.Year);
                }
                else if (eSVT == DevExpress.XtraScheduler.SchedulerViewType.Timeline)
                {
                    biViews.Image = oIH.GetImage("assessment_view_timeline", PritaNex.IconHandler.ImageSizes.Size32x32);
                    biTimeLineView.Visible = false;
                    moAMEngine.AppHandler.DynamicSettings.SetNumericValue("LastView", (long)DevExpress.XtraScheduler.SchedulerViewType.Timeline);
                }
            }
            else
            {
                biViews.Image = oIH.GetImage("assessment_view_list", PritaNex.IconHandler.ImageSizes.Size32x32);
                biListView.Visible = false;
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue("LastView", -1);
            }
            Logging.TraceLeaveMethods(this);
        }

        #endregion
        #region File Ribbon

        #region Templates

        /// <summary>
        /// The suggested file name is the template name with characters that
        /// CleanInvalidFilenameChars rejects replaced by '_', plus the branding extension. For
        /// example, "Q1/Audit" with extension "tpl" would become "Q1_Audit.tpl". The save dialog
        /// opens in the configured download directory, and its filter allows only that extension.
        /// </summary>
        private void biDownloadTemplate_Click(object sender, System.EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                auditDAO.Records.TemplatesRecord oTR = moGridTemplateCtl.GetActiveRecord();
                if (oTR != null)
                {
                    string sFilename = oTR.Name.CleanInvalidFilenameChars('_') + "." + moAMEngine.AppHandler.BrandingSettings.TemplateFileExtension;
                    SaveFileDialog oSFD = new SaveFileDialog
                    {
                        InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir,
                        FileName = sFilename,
                        Filter = Handler.LanguageHandler.AllText.Labels.T_Container + "|*." + moAMEngine.AppHandler.BrandingSettings.TemplateFileExtension
                    };
                    if (oSFD.ShowDialog(this) == DialogResult.OK)
                    {
                        sFilename = oSFD.FileName;
                        try
                        {
                            this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
                            // The progress window is opened with 3 steps, and two steps are
                            // advanced around the download. After the download the code sleeps 500
                            // ms. The inner finally always closes the progress window and restores
                            // the form cursor, even if DownloadTemplateContainer throws.
                            Handler.ShowProgress(Handler.LanguageHandler.AllText.Labels.T_DownloadTemplateContainer,
                                                      Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...",
                                                      true, 3, this);

                            Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
                            moAMEngine.DownloadTemplateContainer(oTR.ID, sFilename);
                            Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
                            System.Threading.Thread.Sleep(500);
                        }
                        finally
                        {
                            Handler.CloseProgress();
                            this.Cursor = System.Windows.Forms.Cursors.Default;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biDownloadTemplate_Click: {0}", ex.Message.Substring(4));
                    ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("biDownloadTemplate_Click: {0}", ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                // Cursor.Current is reset here in addition to this.Cursor, so both cursor settings
                // end at the default, whatever path the method took.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        #endregion
        #region Users

        /// <summary>
        /// When the checkbox is checked, the delete-inactive-users button is disabled; this handler
        /// never enables it again. The grid's bShowInactiveUsers flag is set to the negation of
        /// Checked as read at click time, and then the user data is reloaded.
        /// </summary>
        private void chkShowInactiveUsers_Click(object sender, System.EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (chkShowInactiveUsers.Checked) biDeleteInactiveUsers.Enabled = false;
                moGridUserCtl.bShowInactiveUsers = !chkShowInactiveUsers.Checked;
                moGridUserCtl.ReloadUsersData();
            }
            catch (Exception ex)
            {
                moLogger.Error("chkShowInactiveUsers_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        #endregion
        #region Refresh 

        /// <summary>
        /// Enables or disables the six workspace refresh buttons together. Callers use it to block
        /// repeated refreshes while a reload is running and to unblock them afterwards.
        /// </summary>
        private void SetRefreshAvailability(bool bOnOff)
        {
            Logging.TraceEnterMethods(this);
            biRefreshWS.Enabled = bOnOff;
            biRefreshDatasets.Enabled = bOnOff;
            biRefreshSubjects.Enabled = bOnOff;
            biRefreshTemplates.Enabled = bOnOff;
            biRefreshUsergroups.Enabled = bOnOff;
            biRefreshUsers.Enabled = bOnOff;
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #endregion

        #region DevComponents Events

        /// <summary>
        /// Supplies captions for DotNetBar built-in strings. The navigation bar and customize
        /// strings are fixed German texts. The message box and month calendar buttons come from the
        /// language handler. MessageBoxTryAgainButton and MessageBoxRetryButton both use T_Retry.
        /// Each listed key sets Handled to true so the given text is used. Keys not listed leave
        /// Handled unchanged and keep the control's default text.
        /// </summary>
        private void DevComponentsLocalizeString(object sender, LocalizeEventArgs e)
        {
            switch (e.Key)
            {
                case DevComponents.DotNetBar.LocalizationKeys.NavBarOptions:
                    e.LocalizedValue = "&Optionen";
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.NavBarShowFewerButtons:
                    e.LocalizedValue = "&Weniger Oberflächen Anzeigen";
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.NavBarShowMoreButtons:
                    e.LocalizedValue = "&Mehr Oberflächen Anzeigen";
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.CustomizeItemAddRemove:
                    e.LocalizedValue = "&Schaltflächen hinzufügen oder entfernen";
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxCloseButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Close;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxCancelButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Cancel;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxContinueButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Next;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxHelpButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Help;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxIgnoreButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Ignore;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxNoButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_No;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxOkButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_OK;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxRetryButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Retry;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxTryAgainButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Retry;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MessageBoxYesButton:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Yes;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MonthCalendarTodayButtonText:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Today;
                    e.Handled = true;
                    break;
                case DevComponents.DotNetBar.LocalizationKeys.MonthCalendarClearButtonText:
                    e.LocalizedValue = Handler.LanguageHandler.AllText.Labels.T_Clear;
                    e.Handled = true;
                    break;
            }
        }

        #endregion

        #region Other


        /// <summary>
        /// An assessment counts as deleted when the engine finds no record with its ID. The shown
        /// message says "archived or deleted", so archived records take the same path. With
        /// pbShowMsg false the check is silent. The returned flag is the only effect the caller
        /// receives.
        /// </summary>
        public bool AssessmentIsDeleted(auditDAO.Records.AssessmentsRecord poAR, bool pbShowMsg = true)
        {
            Logging.TraceEnterMethods(this);
            bool bisDeleted = false;
            if (moAMEngine.DAOReadAssessmentById(poAR.ID) == null)
            {
                // The assessment's name is formatted into the message template, filling its single
                // placeholder.
                if (pbShowMsg) InfoMsgDialog(this, string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, poAR.Name));
                bisDeleted = true;
            }
            Logging.TraceLeaveMethods(this);
            return bisDeleted;
        }

        #endregion

        #region Private Event Handler

        #region Workspaces

        /// <summary>
        /// Each workspace button makes sure the docking bar hosting its container is visible before
        /// selecting the container. It also records that container in moActiveContainerView, which
        /// other handlers in this file read as the current workspace.
        /// </summary>
        private void biShowWorkspaceAssessments_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciAssessments);
                moActiveContainerView = dciAssessments;
                dciAssessments.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceAssessments_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceDatasets_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciDatasets);
                moActiveContainerView = dciDatasets;
                dciDatasets.Selected = true;
            }
            catch (Exception ex)
            {
                // This handler and the layout handlers use the logger overload that takes the
                // exception object plus its message. The other handlers format the exception into
                // the text.
                moLogger.Error(ex, "biShowWorkspaceDatasets: {0}", ex.Message);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceDetails_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciDetails);
                moActiveContainerView = dciDetails;
                dciDetails.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceDetails_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceSubjects_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciSubjects);
                moActiveContainerView = dciSubjects;
                dciSubjects.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceSubjects_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceTemplates_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciTemplates);
                moActiveContainerView = dciTemplates;
                dciTemplates.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceTemplates_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceUsergroups_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciUsergroups);
                moActiveContainerView = dciUsergroups;
                dciUsergroups.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceUsergroups_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void biShowWorkspaceUsers_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EnsureVisibleBar(dciUsers);
                moActiveContainerView = dciUsers;
                dciUsers.Selected = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("biShowWorkspaceUsers_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The layout is written by DotNetBarManagerMain to a file in the layout directory, with
        /// the branding extension added automatically. "LastUsedLayout" is updated only after
        /// SaveLayout returns. If saving fails, the previously stored path is kept.
        /// </summary>
        private void biSaveWorkspaceLayout_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                SaveFileDialog oSFD = new SaveFileDialog
                {
                    InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationLayoutDir,
                    AddExtension = true,
                    DefaultExt = "." + moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension,
                    Filter = "Layout|*." + moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension
                };
                if (oSFD.ShowDialog(this) == DialogResult.OK)
                {
                    DotNetBarManagerMain.SaveLayout(oSFD.FileName);
                    moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastUsedLayout", oSFD.FileName);
                    moLogger.Info(string.Format("LastUsedLayout saved to file {0}", oSFD.FileName));
                }
            }
            catch (Exception ex)
            {
                moLogger.Error(ex, "biSaveWorkspaceLayout_Click: {0}", ex.Message);
                HandleException(this, ex);
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The same rule applies on load: the stored "LastUsedLayout" path changes only after
        /// LoadLayout succeeds. A cancelled dialog changes neither the layout nor the setting.
        /// </summary>
        private void biLoadWorkspaceLayout_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                OpenFileDialog oOFD = new OpenFileDialog
                {
                    InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationLayoutDir,
                    DefaultExt = "." + moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension,
                    Filter = "Layout|*." + moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension
                };
                if (oOFD.ShowDialog(this) == DialogResult.OK)
                {
                    DotNetBarManagerMain.LoadLayout(oOFD.FileName);
                    moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastUsedLayout", oOFD.FileName);
                    moLogger.Info(string.Format("LastUsedLayout loaded from file {0}", oOFD.FileName));
                }
            }
            catch (Exception ex)
            {
                moLogger.Error(ex, "biLoadWorkspaceLayout_Click: {0}", ex.Message);
                HandleException(this, ex);
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }
        #endregion
        #region Datasets
        /// <summary>
        /// A dataset group is created only while the datasets tree is visible; otherwise the click
        /// does nothing.
        /// </summary>
        private void biCreateDatasetsGroup_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                if (advDatasetsTree.Visible)
                    moTreeDatasetCtl.CreateDatasetGroup();
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biCreateDatasetsGroup_Click: {0}", ex.Message.Substring(4));
                    ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("biCreateDatasetsGroup_Click: {0}", ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }
        #endregion
        #region Archive
        /// <summary>
        /// When the archives tree gains focus and has nodes, the first node is selected if none is
        /// selected yet. The archive buttons are then enabled according to the selected node's Tag.
        /// With an empty tree, or a Tag of another type, the buttons keep their state. In every
        /// case the archive container becomes the active view.
        /// </summary>
        private void advArchivesTree_GotFocus(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                if (advArchivesTree.Nodes.Count > 0)
                {
                    // The node is selected as a keyboard action. This guarantees that SelectedNode
                    // is not null for the Tag checks below.
                    if (advArchivesTree.SelectedNode == null)
                        advArchivesTree.SelectNode(advArchivesTree.Nodes[0], eTreeAction.Keyboard);
                    // A node with no Tag carries no archive record, so only creating a group is
                    // offered.
                    if (advArchivesTree.SelectedNode.Tag == null)
                    {
                        biCreateArchivesGroup.Enabled = true;
                        biEditArchiveOrGroup.Enabled = false;
                        biDeleteArchivesGroup.Enabled = false;
                    }
                    else if (advArchivesTree.SelectedNode.Tag.GetType() == typeof(auditDAO.Records.ArchivesRecord))
                    {
                        auditDAO.Records.ArchivesRecord oAR = (auditDAO.Records.ArchivesRecord)advArchivesTree.SelectedNode.Tag;
                        biCreateArchivesGroup.Enabled = true;
                        biEditArchiveOrGroup.Enabled = true;
                        // Deleting is allowed only for a group record, and only when
                        // DAOReadArchive(oAR.ID, false) returns null.
                        biDeleteArchivesGroup.Enabled = oAR.IsGroup && moAMEngine.DAOReadArchive(oAR.ID, false) == null;
                    }
                }
                moActiveContainerView = dciArchive;
                ChangePGStart(200);
            }
            catch (Exception ex)
            {
                moLogger.Error("advArchivesTree_GotFocus: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Deselects inactive nodes in the sending tree, which must be an AdvTree for the cast to
        /// succeed, and marks the archive container as active.
        /// </summary>
        private void advArchivesTree_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                DeselectInactiveTreeNodes((AdvTree)sender, true);
                moActiveContainerView = dciArchive;
                ChangePGStart(200);
            }
            catch (Exception ex)
            {
                // Exceptions raised before mbGridsAreInitizialised is set are dropped without
                // logging or a dialog. Auto-refresh is still resumed in the finally block.
                if (mbGridsAreInitizialised)
                {
                    moLogger.Error("advArchivesTree_MouseUp: {0}", ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The wait cursor is set before the try block, so the finally block always restores it.
        /// The refresh buttons are disabled during ReloadArchivesData and are re-enabled in the
        /// finally block whether or not the reload fails.
        /// </summary>
        private void biRefreshArchives_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                SetRefreshAvailability(false);
                moTreeArchivesCtl.ReloadArchivesData();
            }
            catch (Exception ex)
            {
                moLogger.Error("biRefreshArchives_Click: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                SetRefreshAvailability(true);
                ResumeAssessmentsAutoRefresh();
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Editing is delegated to the archives tree control. "INF_" exceptions are reported as
        /// informational, as in the report handler above.
        /// </summary>
        private void biEditArchive_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                moTreeArchivesCtl.EditArchiveOrGroup();
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biEditArchive_Click: {0}", ex.Message.Substring(4));
                    ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("biEditArchive_Click: {0}", ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Selects a tree node through the archives control and then deselects inactive nodes. If
        /// any node remains selected, the selection-changed handler is called directly with null
        /// sender and arguments, so that it refreshes the views that depend on the archive
        /// selection. That handler must therefore not rely on its parameters.
        /// </summary>
        private void dciArchives_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Avoid refresh during interaction and changes
                SuspendAssessmentsAutoRefresh();
                moTreeArchivesCtl.SelectTreeNode();
                DeselectInactiveTreeNodes(advArchivesTree, true);
                if (advArchivesTree.SelectedNodes.Count > 0)
                {
                    // refresh dependencies
                    advArchivesTree_SelectionChanged(null, null);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dciArchives_MouseUp: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                // Re-enable the autorefresh timer
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }
        #endregion

        #endregion
        #endregion
    }
}
