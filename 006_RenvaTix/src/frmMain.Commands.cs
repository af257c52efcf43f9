/*
 * Starts the main window's workspaces, shows messages and errors, tests the way to the service
 * through a proxy, and routes the ribbon, tool bar and dock pane events to the controllers. The
 * detail timer drives the start: its first tick runs StartWorkspaces, which checks the server,
 * creates the eight controllers, restores the saved layout values and sets
 * mbGridsAreInitizialised, and later ticks go to ChangePGDo instead. That flag is the state the
 * rest of the file shares: closing, F5 and reconnect look at it before touching the controllers,
 * which exist only after a complete start. Button handlers run through RunCommand, which holds the
 * assessments auto refresh off for the whole command and resumes it in its finally block, and
 * which shows "INF_" messages as expected refusals while other exceptions go to HandleException.
 * Errors of this part reach HandleException, which also turns a "407" from a proxy into the proxy
 * login dialog.
 */
using System;
using System.IO;
using System.Windows.Forms;
using PritaNex;
using RenviVik;
using RenvaTix.GUI;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUIControllers;
using auditDAO.Records;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevExpress.XtraScheduler;
using MiveDor;
using miteDex;

namespace RenvaTix
{
    public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
    {
        #region Start-up

        /// <summary>
        /// The first tick of the detail timer (started at the end of frmMain_Load) checks the
        /// server, logs on and builds the workspaces; every later tick shows the details report of
        /// the active view.
        /// </summary>
        private void moDetailTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // Stopped before the work so the timer doesn't tick again while a long start or
                // details load runs; it ticks again only after it is started anew.
                moDetailTimer.Stop();
                // The flag is set only at the very end of StartWorkspaces, so a start that throws
                // or closes early leaves it false and a later tick of a restarted timer tries the
                // whole start again.
                if (mbGridsAreInitizialised)
                {
                    ChangePGDo();
                }
                else
                {
                    StartWorkspaces();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("moDetailTimer_Tick: {0}", ex);
                // The exception was just logged here, so HandleException is called with its
                // default of not logging it a second time.
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Connects to the service (proxy, server, database, logon). When that fails the reason is
        /// shown and the window closes; otherwise the eight controllers are created, each filling
        /// its workspace, and the last used view, the auto refresh and the update notice are set.
        /// </summary>
        private void StartWorkspaces()
        {
            Logging.TraceEnterMethods(this);
            // Both values are filled by DisplayServerStatus through ref; an exit with an empty
            // message closes the window without any dialog.
            string lsLicenseMsg = "";
            bool lbExitApp = false;
            Cursor.Current = Cursors.WaitCursor;

            // The update address from the system settings is put on the static BaseHandler before
            // the server status and the update check below run.
            BaseHandler.UpdateBaseURL = moAMEngine.AppHandler.SystemSettings.UpdateBaseURL;

            moApplicationLogger.Debug("StartWorkspaces: DisplayServerStatus");
            DisplayServerStatus(ref lsLicenseMsg, ref lbExitApp);
            if (lbExitApp)
            {
                Cursor.Current = Cursors.Default;
                // The localized notice that the application will be closed is added after two line
                // breaks to the reason DisplayServerStatus gave.
                if (!string.IsNullOrEmpty(lsLicenseMsg))
                {
                    ErrorMsgDialog(this, lsLicenseMsg + Environment.NewLine + Environment.NewLine + Handler.LanguageHandler.AllText.Messages.Informations.T_AppWillBeClosed);
                }
                // Returning here leaves every controller null and the flag false, so FormClosing
                // skips saving the column widths and the splitter.
                Close();
                return;
            }

            moApplicationLogger.Debug("StartWorkspaces: Controllers");
            moGridUserCtl = new GridUserController(moAMEngine, sgUsers, this);
            moGridUsergroupCtl = new GridUserGroupController(moAMEngine, sgUsergroups, this);
            moGridTemplateCtl = new GridTemplateController(moAMEngine, sgTemplates, this);
            moTreeSubjectCtl = new TreeSubjectController(moAMEngine, advSubjectsTree, this);
            moTreeDatasetCtl = new TreeDatasetController(moAMEngine, advDatasetsTree, this);
            moTreeArchivesCtl = new TreeArchiveController(moAMEngine, advArchivesTree, this);
            // The schedule controller must exist before the grid controller is filled, since the
            // grid takes its rows from the schedule controller's Assessments list.
            moScheduleAssessmentCtl = new ScheduleAssessmentController(moAMEngine, scAssessments, this);
            moGridAssessmentCtl = new GridAssessmentController(moAMEngine, sgAssessments, this);
            // The grid starts with the assessments the schedule controller loaded, so both views
            // show the same records without a second load.
            moGridAssessmentCtl.RefreshOrReloadGridRows(moScheduleAssessmentCtl.Assessments);

            // These restore what FormClosing saved at the end of the last session with the
            // matching SaveGridColSizes and SaveSplitterPosition calls.
            moGridUserCtl.RestoreGridColSizes();
            moGridUsergroupCtl.RestoreGridColSizes();
            moGridTemplateCtl.RestoreGridColSizes();
            moGridAssessmentCtl.RestoreGridColSizes();
            moScheduleAssessmentCtl.RestoreSplitterPosition(ScheduleSplitter);

            // "LastView" holds the scheduler view type of the last session, or -1 for the list.
            long llLastView = moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue("LastView", (long)SchedulerViewType.Month);
            // Month is the fallback for any stored value other than -1, Year or Timeline, and also
            // the default when nothing was stored; a stored Day view, for example, opens as Month.
            if (llLastView == -1)
                SwitchToListView();
            else if (llLastView == (long)SchedulerViewType.Year)
                SwitchToYearView();
            else if (llLastView == (long)SchedulerViewType.Timeline)
                SwitchToTimelineView();
            else
                SwitchToMonthView();

            // An interval of zero or below leaves the auto refresh off.
            if (moAMEngine.AppHandler.UserSettings.RefreshIntervall > 0)
            {
                EnableAssessmentsAutoRefresh(moAMEngine.AppHandler.UserSettings.RefreshIntervall);
            }

            // The update notice, when the user wants it and the web features are on. An update
            // server that can't be reached leaves it off; a proxy asking for a login is asked for it.
            if (moAMEngine.AppHandler.UserSettings.CheckForUpdates && moAMEngine.AppHandler.SystemSettings.EnableWebfeatures)
            {
                try
                {
                    // IsUpdateAvailable may throw, for example when the update server can't be
                    // reached; then ShowUpdateOverlay keeps the value it had before.
                    ShowUpdateOverlay = frmDownloadCenter.IsUpdateAvailable(moAMEngine);
                }
                catch (Exception ex)
                {
                    moLogger.Warn("StartWorkspaces: update check: {0}", ex.Message);
                    // The "UPDATENOTIFIER" marker tells HandleException to test the proxy login
                    // against the update server's address instead of the service's.
                    if (ex.Message.IndexOf("407") > -1)
                        HandleException(this, new Exception("407 UPDATENOTIFIER"));
                }
                // The update button follows the overlay flag, whether the check succeeded or kept
                // the earlier value.
                btnUpdateImg.Visible = ShowUpdateOverlay;
            }

            // Set only after every controller, view and timer is ready, since closing, F5 and
            // reconnect use the controllers once it is true.
            mbGridsAreInitizialised = true;
            // The assessments pane starts as the active view before the buttons are enabled and
            // the details load.
            moActiveContainerView = dciAssessments;
            UpdateControlAccessibility();
            Cursor.Current = Cursors.Default;
            ChangePGStart();
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region Messages

        /// <summary>
        /// Shows what went wrong over the owner: the message of the exception, or for a proxy that
        /// asks for a login ("407") the proxy login, after which the user repeats the last action.
        /// With pbLogException the exception is written to the log first; callers that log it
        /// themselves pass false.
        /// </summary>
        internal void HandleException(IWin32Window poOwner, Exception poEx, bool pbLogException = false)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Exceptions of other threads are shown on the window's thread.
                if (InvokeRequired)
                {
                    // Invoke waits until the window's thread has shown the dialog, so the calling
                    // thread continues only after the user answered; the pbLogException flag is
                    // passed on unchanged.
                    Invoke(new HandleExceptionD(HandleException), poOwner, poEx, pbLogException);
                    return;
                }
                if (pbLogException)
                {
                    moLogger.Error("HandleException: {0}", poEx);
                }
                PritaNex.LanguageHandler.C_AllText.C_AllMessages loMessages = Handler.LanguageHandler.AllText.Messages;
                // Any message containing "407" anywhere is taken as a proxy that asks for a login;
                // all others show their message as an error.
                if (poEx.Message.IndexOf("407") > -1)
                {
                    // The update server and the service are reached through the same proxy, but
                    // are tested at their own address.
                    bool lbUpdateNotifier = poEx.Message.IndexOf("UPDATENOTIFIER") > -1;
                    // The update-notifier case tests against BaseHandler.ProxyTestUrl, any other
                    // 407 against the service's listener prefix from the system settings.
                    Uri loUri = new Uri(lbUpdateNotifier ? BaseHandler.ProxyTestUrl : moAMEngine.AppHandler.SystemSettings.ServerListenerPrefix);
                    // Only the update-notifier case asks first; a user who declines gets an
                    // information message and no login dialog.
                    if (lbUpdateNotifier && YesNoMsg(poOwner, string.Format(loMessages.Questions.T1_UpdateNotifierProxyLogin, Environment.NewLine + Environment.NewLine), Handler.LanguageHandler.AllText.Labels.T_ProxyLogon) != DialogResult.Yes)
                    {
                        InfoMsgDialog(poOwner, string.Format(loMessages.Informations.T1_UpdateNotifierProxyTLoginRejected, Environment.NewLine + Environment.NewLine));
                    }
                    else if (new frmProxyCredentials().ShowProxyCredentialsDialog(new ProxyProvider(), loUri, moAMEngine, this, (poOwner as Form) ?? this) == DialogResult.OK)
                    {
                        InfoMsgDialog(poOwner, string.Format(loMessages.Informations.T1_ProxyReconnected, Environment.NewLine + Environment.NewLine));
                    }
                    else if (lbUpdateNotifier)
                    {
                        ErrorMsgDialog(poOwner, string.Format(loMessages.Informations.T2_UpdateNotifierProxyLoginFailed, Environment.NewLine, Environment.NewLine + Environment.NewLine));
                    }
                    else
                    {
                        // A failed proxy login for the service closes the main window, while a
                        // failed login for the update server only shows the error.
                        ErrorMsgDialog(poOwner, string.Format(loMessages.Informations.T3_ServiceProxyLoginFailed, Environment.NewLine, Environment.NewLine + Environment.NewLine, Environment.NewLine + Environment.NewLine));
                        Close();
                    }
                }
                else
                {
                    ErrorMsgDialog(poOwner, poEx.Message);
                }
            }
            catch (Exception ex)
            {
                // The handler itself must not throw into the caller's catch block.
                moLogger.Error("HandleException: {0}", ex);
                // The plain MessageBox with the original message is the last resort when the
                // localized dialogs themselves fail.
                MessageBox.Show(poEx.Message);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        internal DialogResult ErrorMsgDialog(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            // Error dialogs are built by GUIStaticMethods, which also takes the optional caption.
            return GUIStaticMethods.ErrorMsgDialog(poOwner, psMessage, psCaption);
        }

        internal DialogResult InfoMsgDialog(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            // Without a caption the localized "Information" label is used; the text goes through
            // GUIStaticMethods.MessageText first.
            return MessageBoxEx.Show(poOwner, GUIStaticMethods.MessageText(psMessage), psCaption ?? Handler.LanguageHandler.AllText.Labels.T_Information, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        internal DialogResult ExclamationMsg(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            // Without a caption the exclamation dialog is titled with the application name; its
            // text also goes through MessageText.
            return MessageBoxEx.Show(poOwner, GUIStaticMethods.MessageText(psMessage), psCaption ?? ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Asks a yes/no question; without a caption the dialog is titled with the application
        /// name.
        /// </summary>
        internal DialogResult YesNoMsg(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            // Unlike the information and exclamation dialogs, the question text is shown as given,
            // without MessageText.
            return MessageBoxEx.Show(poOwner, psMessage, psCaption ?? ApplicationName, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }

        #endregion

        #region Proxy

        /// <summary>
        /// Tests the way to the service through the proxy of the system. A proxy that asks for a
        /// login gets one through the proxy credentials dialog; without it, or when the proxy fails,
        /// the user is told why, rbExitApp is set and false is returned.
        /// </summary>
        private bool CheckProxy(string psUrl, string psCheckTarget, ref bool rbExitApp)
        {
            Logging.TraceEnterMethods(this);
            // The result stays true when no proxy is found, when the proxy needs no login or is
            // already authenticated, or when the login succeeds.
            bool lbResult = true;
            string lsCheckResult = "";
            Uri loUri = new Uri(psUrl);
            PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations loInformations = Handler.LanguageHandler.AllText.Messages.Informations;
            ProxyProvider loPP = new ProxyProvider();
            // The user's manual proxy settings are put on the static ProxyProvider before
            // ProxyExists runs, so the test uses them rather than only the system proxy.
            ProxyProvider.ManualProxyAddress = moAMEngine.AppHandler.UserSettings.ManualProxyAddress;
            ProxyProvider.ManualProxyBypassOnLocal = moAMEngine.AppHandler.UserSettings.BypassProxyOnLocal;
            try
            {
                // ProxyExists fills lsCheckResult through ref and takes the TLS detection setting;
                // a login is asked only when a proxy exists, needs authentication and isn't yet
                // authenticated.
                if (loPP.ProxyExists(loUri, ref lsCheckResult, psCheckTarget, moAMEngine.AppHandler.SystemSettings.DetectTLS)
                    && ProxyProvider.ProxyNeedsAuthentification && !ProxyProvider.ProxyIsAuthenticated)
                {
                    // The user is told why the login comes before the credentials dialog opens.
                    InfoMsgDialog(this, string.Format(loInformations.T1_ServiceProxyLoginInfo, Environment.NewLine + Environment.NewLine));
                    if (new frmProxyCredentials().ShowProxyCredentialsDialog(loPP, loUri, moAMEngine, this, this) != DialogResult.OK)
                    {
                        ErrorMsgDialog(this, string.Format(loInformations.T3_ServiceProxyLoginFailed, Environment.NewLine, Environment.NewLine + Environment.NewLine, Environment.NewLine + Environment.NewLine));
                        // rbExitApp is only ever set to true here, never back to false, so a
                        // caller's earlier exit request stays.
                        rbExitApp = true;
                        lbResult = false;
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("CheckProxy.{0}: {1}", psCheckTarget, ex);
                // The text ProxyExists wrote before failing is preferred over the exception's own
                // message, since it carries the braced error code GetProxyHint looks for.
                string lsMessage = string.IsNullOrEmpty(lsCheckResult) ? ex.Message : lsCheckResult;
                // Passing false makes a timeout code count as the target's timeout, not the
                // proxy's.
                string lsHint = GetProxyHint(lsMessage, loUri, false);
                if (!string.IsNullOrEmpty(lsHint))
                {
                    // The hint is joined with " / ", e.g. "'{404} Not Found' / " followed by the
                    // 404 hint for the service address.
                    lsMessage += " / " + lsHint;
                }
                // Whether a manual proxy address is set picks the message: the system proxy error
                // or the manual proxy error text.
                if (string.IsNullOrWhiteSpace(ProxyProvider.ManualProxyAddress))
                {
                    ErrorMsgDialog(this, string.Format(loInformations.T4_ServiceSystemProxyError, Environment.NewLine + Environment.NewLine, lsMessage, Environment.NewLine + Environment.NewLine, Environment.NewLine + Environment.NewLine));
                }
                else
                {
                    ErrorMsgDialog(this, string.Format(loInformations.T5_ServiceManualProxyError, Environment.NewLine + Environment.NewLine, lsMessage, Environment.NewLine + Environment.NewLine, Environment.NewLine, Environment.NewLine));
                }
                rbExitApp = true;
                lbResult = false;
            }
            Logging.TraceLeaveMethods(this);
            return lbResult;
        }

        /// <summary>
        /// A hint for the error code in braces that the proxy test wrote into psMessage, e.g.
        /// "'{404} Not Found'". A timeout ({14}) is the proxy's when pbProxyTimeout is set, else the
        /// target's: the update server or the service. Unknown codes give an empty hint.
        /// </summary>
        internal string GetProxyHint(string psMessage, Uri poUri, bool pbProxyTimeout)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations loInformations = Handler.LanguageHandler.AllText.Messages.Informations;
            string lsHint = "";
            // A null message is treated as empty, which gives an empty hint.
            psMessage = psMessage ?? "";
            // The codes are tested in this order and the first found wins: a message with both
            // "{403}" and "{14}" gets the 403 hint.
            if (psMessage.IndexOf("{403}") > -1)
            {
                lsHint = string.Format(loInformations.T1_ProxyHint_403, poUri);
            }
            else if (psMessage.IndexOf("{404}") > -1)
            {
                lsHint = string.Format(loInformations.T1_ProxyHint_404, poUri);
            }
            else if (psMessage.IndexOf("{11001}") > -1)
            {
                lsHint = loInformations.T_ProxyHint_11001;
            }
            else if (psMessage.IndexOf("{14}") > -1)
            {
                // The proxy's own timeout hint needs its host and port, so it is used only when
                // the flag is set and a proxy with an address is known.
                if (pbProxyTimeout && ProxyProvider.Proxy != null && ProxyProvider.Proxy.Address != null)
                {
                    lsHint = string.Format(loInformations.T2_TimeOutHint_PROXY, ProxyProvider.Proxy.Address.Host, ProxyProvider.Proxy.Address.Port);
                }
                else if (poUri.ToString().StartsWith(BaseHandler.ProxyTestUrl ?? "\0"))
                {
                    lsHint = string.Format(loInformations.T1_TimeOutHint_UPDATENOTIFIER, poUri.Host);
                }
                else
                {
                    lsHint = string.Format(loInformations.T1_TimeOutHint_SERVICE, poUri.Host);
                }
            }
            else if (psMessage.IndexOf("{4}") > -1)
            {
                lsHint = string.Format(loInformations.T1_ProxyHint_4, poUri);
            }
            Logging.TraceLeaveMethods(this);
            return lsHint;
        }

        #endregion

        #region Form

        private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // The auto refresh and the detail timer are stopped first so neither runs against
                // controls that are being closed.
                DisableAssessmentsAutoRefresh();
                moDetailTimer.Stop();
                // The widths and the splitter are kept only when the workspaces were built.
                if (mbGridsAreInitizialised)
                {
                    moGridUserCtl.SaveGridColSizes();
                    moGridUsergroupCtl.SaveGridColSizes();
                    moGridTemplateCtl.SaveGridColSizes();
                    moGridAssessmentCtl.SaveGridColSizes();
                    moScheduleAssessmentCtl.SaveSplitterPosition(ScheduleSplitter);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmMain_FormClosing: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Writes the user's settings (dynamic and user configuration) when the window is gone.
        /// </summary>
        private void frmMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // Errors here are only logged: the window is already gone and can't own a dialog.
                moAMEngine.AppHandler.Save();
            }
            catch (Exception ex)
            {
                moLogger.Error("frmMain_FormClosed: {0}", ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// F5 reloads all workspaces, as the ribbon's refresh button does.
        /// </summary>
        private void frmMain_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // F5 does nothing before the workspaces are built, since the controllers
                // ReloadGrids would use are still null.
                if (e.KeyCode == Keys.F5 && mbGridsAreInitizialised)
                {
                    // Going through the click handler gives F5 the same RunRefresh handling:
                    // buttons off, wait cursor, and the error handling of RunCommand.
                    biRefreshWS_Click(sender, EventArgs.Empty);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmMain_KeyDown: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The panels around the calendar take the background of the grids, so the list and the
        /// calendar views look alike.
        /// </summary>
        private void ColorSettings()
        {
            Logging.TraceEnterMethods(this);
            pnlScheduleControl.Appearance.BackColor = sgAssessments.BackColor;
            pnlScheduleControl.Appearance.Options.UseBackColor = true;
            PanelControl1.Appearance.BackColor = sgAssessments.BackColor;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Whether the Office application behind the ProgID is installed. Mono has no COM: there the
        /// lookup throws, and Visual Basic's CreateObject makes the class whose ProgId fits (in the
        /// program or a DLL beside it), or refuses.
        /// </summary>
        private static bool ProgIDIsRegistered(string psProgID)
        {
            try
            {
                // GetTypeFromProgID returns null for a ProgID that isn't registered, which answers
                // false without an exception.
                return System.Type.GetTypeFromProgID(psProgID) != null;
            }
            catch (NotImplementedException)
            {
                // CreateObject makes an instance only to test it; the object isn't kept, and any
                // failure counts as not installed.
                try { return Microsoft.VisualBasic.Interaction.CreateObject(psProgID) != null; }
                catch (Exception) { return false; }
            }
        }

        private void ShowMaintanance()
        {
            Logging.TraceEnterMethods(this);
            // The auto refresh is held off while the modal maintenance window is open and resumed
            // in the finally block, even when the dialog throws.
            SuspendAssessmentsAutoRefresh();
            try
            {
                // The window is kept in the field only while it is open; the finally block sets it
                // back to null.
                moFrmMaintanance = new frmMaintenance();
                moFrmMaintanance.ShowDialog(moAMEngine, this);
            }
            finally
            {
                moFrmMaintanance = null;
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The download center or the maintenance window reports that the updates were taken.
        /// </summary>
        private void HideUpDateOverlays()
        {
            Logging.TraceEnterMethods(this);
            // The flag and the update button are both cleared, so a later check of
            // ShowUpdateOverlay agrees with what is shown.
            ShowUpdateOverlay = false;
            btnUpdateImg.Visible = false;
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region Controller events

        /// <summary>
        /// Each of the four view handlers wraps one SwitchTo call, so a failing switch is logged
        /// and shown instead of leaving the event handler.
        /// </summary>
        private void ShowAsListViewClick()
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SwitchToListView();
            }
            catch (Exception ex)
            {
                moLogger.Error("ShowAsListViewClick: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void ShowAsMonthViewClick()
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SwitchToMonthView();
            }
            catch (Exception ex)
            {
                moLogger.Error("ShowAsMonthViewClick: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void ShowAsYearViewClick()
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SwitchToYearView();
            }
            catch (Exception ex)
            {
                moLogger.Error("ShowAsYearViewClick: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void ShowAsTimelineViewClick()
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SwitchToTimelineView();
            }
            catch (Exception ex)
            {
                moLogger.Error("ShowAsTimelineViewClick: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The context menu of the calendar or the list asks for the final report of an assessment.
        /// </summary>
        private void BuildFinalReportEvent(AssessmentsRecord poAR) => RunCommand("BuildFinalReportEvent", () => BuildFinalReport(poAR));

        /// <summary>
        /// A renamed user appears in the user groups and in the reports: both are shown anew.
        /// </summary>
        private void moGridUserCtl_UserNameChanged(string psOLdUserName, string psNewUerName, string psWinLogin)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // The user groups grid is reloaded from the service so it shows the new name.
                moGridUsergroupCtl.ReloadUserGroupsData();
                // The details of the active view are then loaded anew, as the reports carry the
                // user name too.
                ChangePGStart();
            }
            catch (Exception ex)
            {
                moLogger.Error("moGridUserCtl_UserNameChanged: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The assessments carry their subject's name, so the visible assessment view is reloaded.
        /// </summary>
        private void moTreeSubjectCtl_SubjectEdited()
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // The auto refresh is held off so it can't reload the assessments at the same time
                // as the reload below.
                SuspendAssessmentsAutoRefresh();
                // Only the visible view is reloaded; when neither the calendar nor the list is
                // visible nothing is reloaded.
                if (scAssessments.Visible)
                {
                    // No list is passed, only the active record, which the controller gets from
                    // its own selection.
                    moScheduleAssessmentCtl.RefreshOrReloadCalendarEntries(null, moScheduleAssessmentCtl.GetActiveRecord());
                }
                else if (sgAssessments.Visible)
                {
                    // The grid gets no list either, only its active record and true for the last
                    // argument.
                    moGridAssessmentCtl.RefreshOrReloadGridRows(null, moGridAssessmentCtl.GetActiveRecord(), true);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("moTreeSubjectCtl_SubjectEdited: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        #endregion

        #region Ribbon and tool bars

        /// <summary>
        /// Runs a command of a ribbon or tool bar button with the auto refresh held off. "INF_"
        /// messages are expected refusals and are shown; anything else goes to HandleException.
        /// </summary>
        private void RunCommand(string psName, Action poCommand)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // Every command runs with the auto refresh held off; the finally block resumes it,
                // so each suspend is matched by one resume.
                SuspendAssessmentsAutoRefresh();
                poCommand();
            }
            catch (Exception ex)
            {
                // The prefix test ignores case, so "inf_" counts too; for "INF_No rows selected"
                // the log gets "No rows selected" and the dialog the whole message.
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("{0}: {1}", psName, ex.Message.Substring(4));
                    ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("{0}: {1}", psName, ex);
                    HandleException(this, ex);
                }
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                // The cursor is reset here, so commands that set the wait cursor need not reset it
                // themselves.
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Runs a reload with the refresh buttons off and the wait cursor on.
        /// </summary>
        private void RunRefresh(string psName, Action poReload)
        {
            RunCommand(psName, () =>
            {
                Cursor.Current = Cursors.WaitCursor;
                // The refresh buttons are switched off so a second reload can't start while this
                // one runs.
                SetRefreshAvailability(false);
                try
                {
                    poReload();
                }
                finally
                {
                    // This inner finally runs before RunCommand's catch, so the buttons are back
                    // on before any error dialog appears.
                    SetRefreshAvailability(true);
                }
            });
        }

        private void biEditAssessment_Click(object sender, EventArgs e)
        {
            RunCommand("biEditAssessment_Click", () =>
            {
                // The visible view decides which controller edits; with neither visible nothing is
                // edited, but the buttons are still updated.
                if (scAssessments.Visible)
                    moScheduleAssessmentCtl.EditAssessment();
                else if (sgAssessments.Visible)
                    moGridAssessmentCtl.EditAssessment();
                UpdateControlAccessibility();
            });
        }

        private void biAssessmentTimeEntries_Click(object sender, EventArgs e)
        {
            RunCommand("biAssessmentTimeEntries_Click", () =>
            {
                // Time entries follow the same rule: the calendar's controller when it is visible,
                // else the list's.
                if (scAssessments.Visible)
                    moScheduleAssessmentCtl.EditTimeEntries();
                else if (sgAssessments.Visible)
                    moGridAssessmentCtl.EditTimeEntries();
            });
        }

        private void biApplicationSettings_Click(object sender, EventArgs e)
        {
            // The settings dialog is modal, so the auto refresh stays held off until it closes.
            RunCommand("biApplicationSettings_Click", () => new frmApplicationSettings(moAMEngine, this).ShowDialog(this));
        }

        private void biShowMaintanance_Click(object sender, EventArgs e)
        {
            // ShowMaintanance holds the auto refresh off again inside RunCommand's own hold and
            // resumes it before RunCommand does.
            RunCommand("biShowMaintanance_Click", ShowMaintanance);
        }

        /// <summary>
        /// Connects to the service again, as at start, and reloads every workspace.
        /// </summary>
        private void biReconnect_Click(object sender, EventArgs e)
        {
            RunCommand("biReconnect_Click", () =>
            {
                string lsLicenseMsg = "";
                bool lbExitApp = false;
                Cursor.Current = Cursors.WaitCursor;
                DisplayServerStatus(ref lsLicenseMsg, ref lbExitApp);
                // Unlike at start, a failed reconnect only shows the reason; the window stays
                // open.
                if (lbExitApp)
                {
                    ErrorMsgDialog(this, lsLicenseMsg);
                }
                else if (mbGridsAreInitizialised)
                {
                    ReloadGrids();
                }
                else
                {
                    StartWorkspaces();
                }
            });
        }

        private void biRefreshWS_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshWS_Click", ReloadGrids);
        }

        /// <summary>
        /// Loads the layout the manager ships with and makes it the one used at the next start.
        /// </summary>
        private void biResetLayout_Click(object sender, EventArgs e)
        {
            RunCommand("biResetLayout_Click", () =>
            {
                // The path is relative to the process's current directory; e.g. a default layout
                // "Default" with the extension "layout" becomes "Default.layout" in that
                // directory, made absolute.
                string lsLayoutFileDefault = Path.GetFullPath(string.Format(@"./{0}.{1}",
                    moAMEngine.AppHandler.SystemSettings.DefaultLayoutFile,
                    moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension));
                DotNetBarManagerMain.LoadLayout(lsLayoutFileDefault);
                // Storing the path as "LastUsedLayout" is what makes the reset layout the one
                // loaded at the next start.
                moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastUsedLayout", lsLayoutFileDefault);
                moLogger.Info("Layout reset to file {0}", lsLayoutFileDefault);
            });
        }

        private void biExitApplication_Click(object sender, EventArgs e)
        {
            // Close raises FormClosing and FormClosed, which save the column widths, the splitter
            // and the settings.
            RunCommand("biExitApplication_Click", Close);
        }

        private void biAddUsergroup_Click(object sender, EventArgs e)
        {
            RunCommand("biAddUsergroup_Click", () => moGridUsergroupCtl.CreateUsergroup());
        }

        private void biEditUsergroup_Click(object sender, EventArgs e)
        {
            RunCommand("biEditUsergroup_Click", () => moGridUsergroupCtl.EditUserGroup());
        }

        private void biDeleteUsergroup_Click(object sender, EventArgs e)
        {
            RunCommand("biDeleteUsergroup_Click", () =>
            {
                // The grid is reloaded after the delete so removed groups disappear from it.
                moGridUsergroupCtl.DeleteSelectedUserGroups();
                moGridUsergroupCtl.ReloadUserGroupsData();
            });
        }

        private void biRefreshUsergroups_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshUsergroups_Click", () => moGridUsergroupCtl.ReloadUserGroupsData());
        }

        private void biCreateSubject_Click(object sender, EventArgs e)
        {
            // false creates a single subject; the group button below passes true.
            RunCommand("biCreateSubject_Click", () => moTreeSubjectCtl.CreateSubjectOrGroup(false));
        }

        private void biCreateSubjectsGroup_Click(object sender, EventArgs e)
        {
            RunCommand("biCreateSubjectsGroup_Click", () => moTreeSubjectCtl.CreateSubjectOrGroup(true));
        }

        private void biEditSubjectOrGroup_Click(object sender, EventArgs e)
        {
            RunCommand("biEditSubjectOrGroup_Click", () => moTreeSubjectCtl.EditSubjectOrGroup());
        }

        private void biDeleteSubjectOrGroup_Click(object sender, EventArgs e)
        {
            RunCommand("biDeleteSubjectOrGroup_Click", () => moTreeSubjectCtl.DeleteSelectedSubjectRecords());
        }

        private void biRefreshSubjects_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshSubjects_Click", () => moTreeSubjectCtl.ReloadSubjectsData());
        }

        private void biInstallDatasetFromFile_Click(object sender, EventArgs e)
        {
            RunCommand("biInstallDatasetFromFile_Click", () => moTreeDatasetCtl.InstallDatasetFromFile());
        }

        private void biInstallDatasetFromBookings_Click(object sender, EventArgs e)
        {
            RunCommand("biInstallDatasetFromBookings_Click", () => moTreeDatasetCtl.InstallValueSetFromBookings());
        }

        private void biEditDatasetOrGroup_Click(object sender, EventArgs e)
        {
            RunCommand("biEditDatasetOrGroup_Click", () => moTreeDatasetCtl.EditDatasetOrGroup());
        }

        private void biDeleteDatasetOrGroup_Click(object sender, EventArgs e)
        {
            RunCommand("biDeleteDatasetOrGroup_Click", () => moTreeDatasetCtl.DeleteSelectedDatasetRecords());
        }

        private void biRefreshDatasets_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshDatasets_Click", () => moTreeDatasetCtl.ReloadDatasetsData());
        }

        private void biInstallTemplate_Click(object sender, EventArgs e)
        {
            RunCommand("biInstallTemplate_Click", () => moGridTemplateCtl.InstallTemplateFromFile());
        }

        private void biDeleteTemplate_Click(object sender, EventArgs e)
        {
            RunCommand("biDeleteTemplate_Click", () =>
            {
                // After uninstalling, the templates grid is reloaded so it shows what is still
                // installed.
                moGridTemplateCtl.UninstallSelectedTemplates();
                moGridTemplateCtl.ReloadTemplatesData();
            });
        }

        private void biRefreshTemplates_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshTemplates_Click", () => moGridTemplateCtl.ReloadTemplatesData());
        }

        private void biEditUser_Click(object sender, EventArgs e)
        {
            RunCommand("biEditUser_Click", () => moGridUserCtl.EditUser());
        }

        private void biDeleteInactiveUsers_Click(object sender, EventArgs e)
        {
            RunCommand("biDeleteInactiveUsers_Click", () => moGridUserCtl.DeleteInactiveUsers());
        }

        private void biRefreshUsers_Click(object sender, EventArgs e)
        {
            RunRefresh("biRefreshUsers_Click", () => moGridUserCtl.ReloadUsersData());
        }

        #endregion

        #region Dock panes

        /// <summary>
        /// The pane brought to the front becomes the active view, and the details show its record.
        /// </summary>
        private void Bar1_DockTabChange(object sender, DockTabChangeEventArgs e)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                // A change without a new tab keeps the previous active view.
                if (e.NewTab != null)
                {
                    moActiveContainerView = e.NewTab;
                }
                // The details are loaded again for the pane now in front.
                ChangePGStart(200);
            }
            catch (Exception ex)
            {
                moLogger.Error("Bar1_DockTabChange: {0}", ex);
                HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// A click on a grid pane's tab selects its row again and clears the other selections, as
        /// a click into the grid does.
        /// </summary>
        private void ActivateGridPane(string psName, DockContainerItem poPane, SuperGridControl poGrid, Action poSelectGridRow)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                // The pane's own row is selected first, then the selections of the other grids are
                // cleared, and only then the pane becomes the active view for the details.
                poSelectGridRow();
                DeselectInactiveGridsRows(poGrid);
                moActiveContainerView = poPane;
                ChangePGStart(200);
            }
            catch (Exception ex)
            {
                moLogger.Error("{0}: {1}", psName, ex);
                HandleException(this, ex);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        private void dciTemplates_MouseUp(object sender, MouseEventArgs e)
        {
            ActivateGridPane("dciTemplates_MouseUp", dciTemplates, sgTemplates, () => moGridTemplateCtl.SelectGridRow());
        }

        private void dciUsers_MouseUp(object sender, MouseEventArgs e)
        {
            ActivateGridPane("dciUsers_MouseUp", dciUsers, sgUsers, () => moGridUserCtl.SelectGridRow());
        }

        private void dciUsergroups_MouseUp(object sender, MouseEventArgs e)
        {
            ActivateGridPane("dciUsergroups_MouseUp", dciUsergroups, sgUsergroups, () => moGridUsergroupCtl.SelectGridRow());
        }

        /// <summary>
        /// A click on a tree pane's tab, as on the archives' tab: the tree's selection is synced
        /// first, the other selections are dropped, and only then the buttons follow the nodes.
        /// </summary>
        private void ActivateTreePane(string psName, DockContainerItem poPane, DevComponents.AdvTree.AdvTree poTree, Action poSelectTreeNode, Action poSelectionChanged)
        {
            try
            {
                Logging.TraceEnterMethods(this);
                SuspendAssessmentsAutoRefresh();
                poSelectTreeNode();
                // Deselecting the other trees and grids keeps the buttons from acting on a
                // selection in a pane that is no longer in front.
                DeselectInactiveTreeNodes(poTree, true);
                moActiveContainerView = poPane;
                // With no node selected the selection handler isn't run, so the buttons keep their
                // state.
                if (poTree.SelectedNodes.Count > 0)
                {
                    poSelectionChanged();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("{0}: {1}", psName, ex);
                HandleException(this, ex);
            }
            finally
            {
                ResumeAssessmentsAutoRefresh();
                Logging.TraceLeaveMethods(this);
            }
        }

        private void dciSubjects_MouseUp(object sender, MouseEventArgs e)
        {
            // The selection handler is called directly with null sender and null arguments, so it
            // must not use either of them.
            ActivateTreePane("dciSubjects_MouseUp", dciSubjects, advSubjectsTree, () => moTreeSubjectCtl.SelectTreeNode(), () => advSubjectsTree_SelectionChanged(null, null));
        }

        private void dciDatasets_MouseUp(object sender, MouseEventArgs e)
        {
            // The datasets pane follows the same steps with its own tree, controller and selection
            // handler.
            ActivateTreePane("dciDatasets_MouseUp", dciDatasets, advDatasetsTree, () => moTreeDatasetCtl.SelectTreeNode(), () => advDatasetsTree_SelectionChanged(null, null));
        }

        #endregion
    }
}
