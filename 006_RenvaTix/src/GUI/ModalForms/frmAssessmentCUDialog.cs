/*
 * Creates or edits an assessment record in a modal dialog and, in edit mode, keeps the record's
 * server lock alive with a timer. The caller fills the public fields first. ShowDialogEdit does
 * not take AssessmentID from poAR, so the lock, the existence checks and all content tools depend
 * on the caller having set it. SetupControls copies the fields into the controls. On OK,
 * FormClosing checks the input with CheckInput and writes it back, either as an update or as a
 * newly created assessment. The three tool buttons share WorkOnContent, and every path that finds
 * the assessment gone sets mbAssessmentDeleted, which ShowDialogEdit turns into the Abort result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar;
using DevComponents.Editors;
using ICSharpCode.SharpZipLib.Zip;
using RenviVik;
using auditDAO.Records;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Creates an assessment (name, description, period, subject and template) or edits one. When
    /// editing, the assessment is locked while the dialog is open and its content can be worked on
    /// through the permissions, dataset import and clearing dialogs: each of them gets a fresh
    /// working copy of the container and its history, and what they change is written back to the
    /// server at once (UpdateAssessments tells the caller to refresh).
    /// Results of ShowDialogEdit: OK (saved; the caller releases the lock), Cancel (nothing
    /// saved), Abort (the assessment was deleted or archived meanwhile).
    /// </summary>
    public partial class frmAssessmentCUDialog : Form
    {
        /// <summary>
        /// Name of the merge log in the assessment's history, as the service writes it.
        /// </summary>
        private const string csHistoryLogNameInZip = "Historie.log";

        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        private frmMain moFrmMain;
        /// <summary>
        /// Set only by ShowDialogEdit; it selects the update branch in FormClosing and the focus
        /// behaviour when the dialog is shown.
        /// </summary>
        private bool mbEditMode;
        /// <summary>
        /// Used as the window caption suffix, the header label and the title of validation message
        /// boxes.
        /// </summary>
        private string msMsgBoxTitle = "";
        /// <summary>
        /// Once true it stays true: the tool handlers combine it with |=. ShowDialogEdit then
        /// reports Abort whatever closed the form.
        /// </summary>
        private bool mbAssessmentDeleted;
        private System.Windows.Forms.Timer _moLockTimer;

        /// <summary>
        /// Stays Guid.Empty in create mode until CreateAssessment returns. That lets CheckInput
        /// compare the name against every existing assessment.
        /// </summary>
        public Guid AssessmentID = Guid.Empty;
        public DateTime AssessmentStartDate;
        public DateTime AssessmentEndDate;
        public string AssessmentName;
        public string AssessmentDescription;
        public Guid IdTemplate;
        public Guid IdSubject;
        /// <summary>
        /// The created or edited assessment.
        /// </summary>
        public AssessmentsRecord moAR;

        public delegate void UpdateAssessmentsEventHandler(AssessmentsRecord poAR);
        /// <summary>
        /// Raised when the content of the edited assessment was changed on the server.
        /// </summary>
        public event UpdateAssessmentsEventHandler UpdateAssessments;

        /// <summary>
        /// The setter moves the Tick handler to the new timer, so assigning null unsubscribes the
        /// old one before it is dropped.
        /// </summary>
        private System.Windows.Forms.Timer moLockTimer
        {
            get
            {
                return _moLockTimer;
            }
            set
            {
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick -= moLockTimer_Tick;
                }
                _moLockTimer = value;
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick += moLockTimer_Tick;
                }
            }
        }

        public frmAssessmentCUDialog()
        {
            InitializeComponent();
        }

        #region Show

        public DialogResult ShowDialogCreate(Engine poAMEngine, int piNextNewCount, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            msMsgBoxTitle = AppHandler.LanguageHandler.AllText.Labels.T_CreateAssessment;
            // With piNextNewCount 2 the name becomes the default text plus " (2)". Zero or a
            // negative count leaves the default text alone.
            AssessmentName = AppHandler.LanguageHandler.AllText.Specials.T_NewAssessmentDefaultName + (piNextNewCount > 0 ? " (" + piNextNewCount + ")" : "");
            SetupControls("assessment_add");
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_CreateUC;
            // The tools work on an existing assessment through AssessmentID, so they are hidden
            // while creating.
            gpTools.Visible = false;
            Logging.TraceLeaveMethods(this);
            return ShowDialog();
        }

        public DialogResult ShowDialogEdit(Engine poAMEngine, frmMain poFrmMain, ref AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            moAR = poAR;
            mbEditMode = true;
            msMsgBoxTitle = AppHandler.LanguageHandler.AllText.Labels.T_EditAssessment;
            SetupControls("assessment_edit");
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_Save;
            // The template of an existing assessment stays as it is.
            cboTemplate.Enabled = false;

            // Locks the assessment before the dialog appears; the timer then refreshes the lock
            // every RecordLockTimerInterval until the dialog closes.
            moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, AssessmentID, moFrmMain.RecordLockDuration);
            moLockTimer = new System.Windows.Forms.Timer { Interval = moFrmMain.RecordLockTimerInterval };
            moLockTimer.Start();
            DialogResult leResult;
            try
            {
                leResult = ShowDialog();
            }
            finally
            {
                // Runs in finally so the refresh timer stops even if ShowDialog throws; otherwise
                // ticks would keep extending the lock.
                moLockTimer.Stop();
                moLockTimer.Dispose();
                moLockTimer = null;
            }
            // A tool that found the assessment gone closes the form with Close, which leaves a
            // non-OK result; this turns that result into Abort.
            if (mbAssessmentDeleted)
            {
                leResult = DialogResult.Abort;
            }
            // After OK the caller releases the lock once it has reloaded the assessment.
            if (leResult != DialogResult.OK)
            {
                // Cancel and Abort both release the lock here, because nothing further will happen
                // with the record.
                moAMEngine.UnLock(Engine.LockTarget.Assessment, AssessmentID, "", true);
            }
            // Hands back the newest record, for example the one reloaded after a content tool. A
            // null moAR (create mode before anything was created) leaves the caller's reference
            // unchanged.
            if (moAR != null)
            {
                poAR = moAR;
            }
            Logging.TraceLeaveMethods(this);
            return leResult;
        }

        private void SetupControls(string psIconName)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = AppHandler.LanguageHandler.AllText.Labels;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + msMsgBoxTitle;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = msMsgBoxTitle;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage(psIconName, PritaNex.IconHandler.ImageSizes.Size24x24);
            gpAssessmentInfo.Text = loLabels.T_AssessmentInfo;
            gpTimeFrame.Text = loLabels.T_TimeFrame;
            gpTools.Text = loLabels.T_Tools;
            lblName.Text = loLabels.T_Name + ":";
            lblSubject.Text = loLabels.T_Subject + ":";
            lblTemplate.Text = loLabels.T_AssessmentTemplate + ":";
            lblDescription.Text = loLabels.T_Description + ":";
            lblStart.Text = loLabels.T_Start + ":";
            lblEnd.Text = loLabels.T_End + ":";
            btnPermissions.Text = loLabels.T_EditPermissions + "...";
            btnPermissions.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size16x16);
            btnApplyDatasets.Text = loLabels.T_ActionsetsApply + "...";
            btnApplyDatasets.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_import_dataset", PritaNex.IconHandler.ImageSizes.Size16x16);
            btnClearContent.Text = loLabels.T_ClearAssessmentContent + "...";
            btnClearContent.Image = moAMEngine.AppHandler.IconHandler.GetImage("clear", PritaNex.IconHandler.ImageSizes.Size16x16);
            btnCancel.Text = loLabels.T_Cancel;

            txtName.Text = AssessmentName;
            txtDescription.Text = AssessmentDescription;
            // DateTime.MinValue means no date was supplied. The start then defaults to today and
            // the end to the start, giving a one-day period.
            dtiStart.Value = AssessmentStartDate == DateTime.MinValue ? DateTime.Today : AssessmentStartDate;
            dtiEnd.Value = AssessmentEndDate == DateTime.MinValue ? dtiStart.Value : AssessmentEndDate;

            // Subjects (groups are only folders) and templates, each sorted by name.
            cboSubject.Items.Clear();
            // Only non-group subjects are listed. If none matches IdSubject, nothing is
            // preselected and CheckInput will demand a choice.
            foreach (SubjectsRecord loSubject in moAMEngine.DAOReadAllSubjects().Where(s => !s.IsGroup).OrderBy(s => s.Name))
            {
                int liIndex = cboSubject.Items.Add(new ComboItem(loSubject.Name) { Tag = loSubject });
                if (loSubject.ID == IdSubject)
                {
                    cboSubject.SelectedIndex = liIndex;
                }
            }
            cboTemplate.Items.Clear();
            // Templates are sorted by name and then version, so versions of the same template sit
            // together, each labelled "Name (Version)".
            foreach (TemplatesRecord loTemplate in moAMEngine.DAOReadAllTemplates().OrderBy(t => t.Name).ThenBy(t => t.Version))
            {
                int liIndex = cboTemplate.Items.Add(new ComboItem(loTemplate.Name + " (" + loTemplate.Version + ")") { Tag = loTemplate });
                if (loTemplate.ID == IdTemplate)
                {
                    cboTemplate.SelectedIndex = liIndex;
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region Closing

        private void frmAssessmentCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Validation and saving happen only for OK; any other result closes the dialog
                // without touching the server.
                if (DialogResult != DialogResult.OK)
                {
                    return;
                }
                PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations loInfos = AppHandler.LanguageHandler.AllText.Messages.Informations;
                string lsMessage = CheckInput();
                if (lsMessage != null)
                {
                    MessageBoxEx.Show(this, lsMessage, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    // Cancelling the close keeps the dialog open with the focus set by CheckInput
                    // on the offending control.
                    e.Cancel = true;
                    return;
                }
                // Trimmed the same way CheckInput trims it, so the stored name is the one that was
                // checked for uniqueness.
                AssessmentName = txtName.Text.Trim();
                AssessmentDescription = txtDescription.Text;
                // Only the date parts are kept, matching the date-only comparison in CheckInput.
                AssessmentStartDate = dtiStart.Value.Date;
                AssessmentEndDate = dtiEnd.Value.Date;
                // The casts are safe here because CheckInput has already rejected an empty subject
                // or template selection.
                SubjectsRecord loSubject = (SubjectsRecord)((ComboItem)cboSubject.SelectedItem).Tag;
                IdSubject = loSubject.ID;
                IdTemplate = ((TemplatesRecord)((ComboItem)cboTemplate.SelectedItem).Tag).ID;

                Cursor.Current = Cursors.WaitCursor;
                if (mbEditMode)
                {
                    // Re-reads the record before updating. If it was deleted or archived
                    // meanwhile, the close goes ahead as Abort instead of writing to a missing
                    // record.
                    if (moAMEngine.DAOReadAssessmentById(AssessmentID) == null)
                    {
                        moFrmMain.InfoMsgDialog(this, string.Format(loInfos.T1_AssessmentIsArchivedOrDeleted, AssessmentName));
                        mbAssessmentDeleted = true;
                        DialogResult = DialogResult.Abort;
                        return;
                    }
                    // Only these fields are copied onto the record; the template is left alone
                    // because the combo is disabled in edit mode.
                    moAR.Name = AssessmentName;
                    moAR.Description = AssessmentDescription;
                    moAR.StartDate = AssessmentStartDate;
                    moAR.EndDate = AssessmentEndDate;
                    moAR.IdSubject = IdSubject;
                    moAR.Subject = loSubject.Name;
                    moAR.ModifiedBy = moAMEngine.CurrentWinUser;
                    moAMEngine.DAOUpdateAssessments(new List<AssessmentsRecord> { moAR }, false);
                }
                else
                {
                    AppHandler.ShowProgress(AppHandler.LanguageHandler.AllText.Labels.T_CreatingAssessment, "", true, 2, this);
                    AppHandler.NextProgressStep("");
                    try
                    {
                        moAR = moAMEngine.CreateAssessment(AssessmentStartDate, AssessmentEndDate, AssessmentName, AssessmentDescription, IdTemplate, IdSubject);
                        AssessmentID = moAR.ID;
                        // The new assessment stays locked until the caller has shown it.
                        moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, AssessmentID, moFrmMain.RecordLockDuration);
                    }
                    finally
                    {
                        AppHandler.CloseProgress();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure keeps the dialog open. The user's input is not lost, and the result
                // does not become OK.
                e.Cancel = true;
                ShowError("FormClosing", ex);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// The first problem of the input as a message, or null when all is well.
        /// </summary>
        private string CheckInput()
        {
            PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations loInfos = AppHandler.LanguageHandler.AllText.Messages.Informations;
            string lsName = txtName.Text.Trim();
            if (string.IsNullOrEmpty(lsName))
            {
                // Each check moves the focus to its control before returning, so the first failing
                // field is highlighted when the message shows.
                txtName.Focus();
                return loInfos.T_NameMustBeEntered;
            }
            if (cboSubject.SelectedItem == null)
            {
                cboSubject.Focus();
                return loInfos.T_SubjectMustBeSelected;
            }
            if (cboTemplate.SelectedItem == null)
            {
                cboTemplate.Focus();
                return loInfos.T_TemplateMustBeSelected;
            }
            // Times are ignored: an end one day before the start fails, while the same day for
            // both passes.
            if (dtiEnd.Value.Date < dtiStart.Value.Date)
            {
                dtiEnd.Focus();
                return AppHandler.LanguageHandler.AllText.Labels.T_End + " < " + AppHandler.LanguageHandler.AllText.Labels.T_Start;
            }
            // Names are unique among the assessments, regardless of case; the edited assessment may
            // keep its own.
            if (moAMEngine.DAOReadAllAssessments().Any(a => a.ID != AssessmentID && string.Equals((a.Name ?? "").Trim(), lsName, StringComparison.CurrentCultureIgnoreCase)))
            {
                txtName.Focus();
                return loInfos.T_AssessmentNameExists;
            }
            return null;
        }

        #endregion

        #region Content tools (edit mode)

        private void btnPermissions_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            WorkOnContent((poContainer, psHistoryFile) =>
            {
                // Read inside the lambda, after WorkOnContent has loaded the container. The last
                // argument passed to the dialog is true when the selected template has a non-blank
                // BindingCustomer.
                TemplatesRecord loTemplate = (TemplatesRecord)((ComboItem)cboTemplate.SelectedItem).Tag;
                var loDialog = new frmEditVariableUsersDialog
                {
                    AssessmentContainer = poContainer,
                    FQLocalHistoryFileWC = psHistoryFile,
                    HistoryLogNameInZip = csHistoryLogNameInZip,
                    AssessmentStartDate = dtiStart.Value.Date,
                    AssessmentEndDate = dtiEnd.Value.Date
                };
                loDialog.ShowDialogEdit(moAMEngine, moAR, this, moFrmMain, !string.IsNullOrWhiteSpace(loTemplate.BindingCustomer));
                // The period may have been changed in the permissions dialog.
                dtiStart.Value = loDialog.AssessmentStartDate;
                dtiEnd.Value = loDialog.AssessmentEndDate;
                // A deletion reported by the dialog is kept; WorkOnContent then skips the upload
                // and closes the form.
                mbAssessmentDeleted |= loDialog.AssessmentDeleted;
                // The return value tells WorkOnContent whether to upload the changed container and
                // history.
                return loDialog.PermissionsApplied;
            });
            Logging.TraceLeaveMethods(this);
        }

        private void btnApplyDatasets_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            WorkOnContent((poContainer, psHistoryFile) =>
            {
                var loDialog = new frmApplyDatasetDialog
                {
                    AssessmentContainer = poContainer,
                    FQLocalWorkingCopyHistoryFile = psHistoryFile,
                    HistoryLogNameInZip = csHistoryLogNameInZip
                };
                // The dialog changes the container and history file it was given. Whether anything
                // is sent to the server is decided by the returned flag.
                loDialog.ShowImportDialog(moAMEngine, moAR, this, moFrmMain);
                mbAssessmentDeleted |= loDialog.AssessmentDeleted;
                return loDialog.ActionsetWasApplied;
            });
            Logging.TraceLeaveMethods(this);
        }

        private void btnClearContent_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            WorkOnContent((poContainer, psHistoryFile) =>
            {
                var loDialog = new frmClearAssessmentContent
                {
                    AssessmentContainer = poContainer,
                    FQLocalWorkingCopyHistoryFile = psHistoryFile,
                    HistoryLogNameInZip = csHistoryLogNameInZip
                };
                // Same contract as the other tools: the flag returned below decides the upload,
                // and a reported deletion closes the form.
                loDialog.ShowDialog(moAMEngine, moAR, this, moFrmMain);
                mbAssessmentDeleted |= loDialog.AssessmentIsDeleted;
                return loDialog.ContentWasCleared;
            });
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Fetches a working copy of the container and of its history, lets poWork change them and,
        /// when it reports a change, puts both back in place of the assessment's (the service
        /// recounts the statistics). A working copy that is not needed is deleted on the server.
        /// </summary>
        private void WorkOnContent(Func<AuditHandler.Container, string, bool> poWork)
        {
            // The local files are named after the assessment, for example "<id>.<extension>" and
            // "<id>_history.zip", so both are overwritten by each run.
            string lsTempDir = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir;
            string lsContainerFile = Path.Combine(lsTempDir, AssessmentID + "." + moAMEngine.AppHandler.BrandingSettings.ApplicationsFileExtension);
            string lsHistoryFile = Path.Combine(lsTempDir, AssessmentID + "_history.zip");
            string lsWorkingCopy = null;
            bool lbRestored = false;
            try
            {
                // Checks existence before creating a working copy, so no working copy is created
                // for an assessment that is gone.
                if (moAMEngine.DAOReadAssessmentById(AssessmentID) == null)
                {
                    moFrmMain.InfoMsgDialog(this, string.Format(AppHandler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, moAR.Name));
                    mbAssessmentDeleted = true;
                    Close();
                    return;
                }
                Cursor.Current = Cursors.WaitCursor;
                AppHandler.ShowProgress(AppHandler.LanguageHandler.AllText.Messages.Informations.T_ReceivingAssessment, "", true, 3, this);
                // Refreshes the lock before the long transfer, so it cannot run out while the
                // working copy is being prepared.
                moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, AssessmentID, moFrmMain.RecordLockDuration);
                lsWorkingCopy = moAMEngine.CreateAssessmentWorkingCopy(AssessmentID);
                AppHandler.NextProgressStep(AppHandler.LanguageHandler.AllText.Messages.Informations.T_ReceivingAssessment);
                moAMEngine.CheckOutAssessmentContainer(AssessmentID, lsContainerFile);
                moAMEngine.DownloadWorkingCopyHistory(lsWorkingCopy, lsHistoryFile);
                // If no history was downloaded, an empty zip is created so the tool dialogs always
                // get an existing history file.
                if (!File.Exists(lsHistoryFile))
                {
                    dorvitec.SharpZip.CreateFile(lsHistoryFile, true, "", UseZip64.On);
                }
                AppHandler.NextProgressStep(AppHandler.LanguageHandler.AllText.Messages.Informations.T_OpeningAssessment);
                var loContainer = new AuditHandler.Container();
                loContainer.LoadContainer(false, lsContainerFile, true, this);
                AppHandler.CloseProgress();
                Cursor.Current = Cursors.Default;

                // Uploads only when the tool reports a change and the assessment was not found
                // deleted in the meantime.
                if (poWork(loContainer, lsHistoryFile) && !mbAssessmentDeleted)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    AppHandler.ShowProgress(AppHandler.LanguageHandler.AllText.Messages.Informations.T_UpdateAssessment, "", true, 3, this);
                    AppHandler.NextProgressStep(AppHandler.LanguageHandler.AllText.Messages.Informations.T_SavingAssessment);
                    // The order matters: save the container locally, replace it in the working
                    // copy, upload the history, then restore the working copy over the assessment.
                    loContainer.SaveContainer(false, this, true);
                    AppHandler.NextProgressStep(AppHandler.LanguageHandler.AllText.Messages.Informations.T_SendingUpdatedAssessment);
                    moAMEngine.ReplaceAssessmentContainerWC(lsContainerFile, AssessmentID, lsWorkingCopy, false);
                    moAMEngine.UploadAssessmentHistoryWC(lsHistoryFile, lsWorkingCopy);
                    moAMEngine.RestoreAssessmentWorkingCopy(AssessmentID, lsWorkingCopy);
                    // Set only after the restore succeeded, so the finally block deletes the
                    // working copy in every other case: no change, deletion or an exception.
                    lbRestored = true;
                    // Reloads the record so moAR and the UpdateAssessments subscribers see the
                    // values the service now holds.
                    moAR = moAMEngine.DAOReadAssessmentById(AssessmentID);
                    AppHandler.CloseProgress();
                    UpdateAssessments?.Invoke(moAR);
                }
            }
            catch (Exception ex)
            {
                AppHandler.CloseProgress();
                ShowError("WorkOnContent", ex);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                try
                {
                    // Cleanup errors are only logged, so a failed delete never hides the result of
                    // the work above.
                    if (lsWorkingCopy != null && !lbRestored)
                    {
                        moAMEngine.DeleteTempFile(lsWorkingCopy);
                    }
                    // Both local files are removed on every path, including when the work was
                    // skipped or failed.
                    File.Delete(lsContainerFile);
                    File.Delete(lsHistoryFile);
                }
                catch (Exception ex)
                {
                    moLogger.Error("WorkOnContent.finally: {0}", ex);
                }
            }
            // Closes only after cleanup, so the working copy and the local files are dealt with
            // before the form goes away.
            if (mbAssessmentDeleted)
            {
                Close();
            }
        }

        #endregion

        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Extends the lock by RecordLockDuration on each tick while the dialog is open.
                moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, AssessmentID, moFrmMain.RecordLockDuration);
            }
            catch (Exception ex)
            {
                // The timer stops on the first failure so the error is not reported again on every
                // tick; the dialog itself stays open.
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmAssessmentCUDialog_Shown(object sender, EventArgs e)
        {
            try
            {
                // The second argument is true only in create mode.
                AMEngine.Helper.GUIFunctions.SetFocus(txtName, !mbEditMode);
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
        }

        /// <summary>
        /// Messages of the service that begin with "INF_" are shown as they are; anything else is
        /// an error.
        /// </summary>
        private void ShowError(string psWhere, Exception poException)
        {
            // A message must have at least four characters to be checked. For "INF_Locked",
            // "Locked" is logged as info and the full message is shown to the user.
            if (poException.Message.Length > 3 && poException.Message.Substring(0, 4).ToUpper() == "INF_")
            {
                moLogger.Info("{0}: {1}", psWhere, poException.Message.Substring(4));
                moFrmMain.ErrorMsgDialog(this, poException.Message);
            }
            else
            {
                moLogger.Error("{0}: {1}", psWhere, poException);
                // Anything without the prefix is logged with its full exception and passed to the
                // main form's exception handling.
                moFrmMain.HandleException(this, poException);
            }
        }
    }
}
