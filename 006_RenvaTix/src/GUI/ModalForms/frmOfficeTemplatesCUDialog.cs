/*
 * Shows the Office templates stored on the server in a list and lets the user install, download or
 * delete them while a named utility lock is held. ShowDialog takes the lock, starts a timer whose
 * ticks refresh it, fills the list and shows the form modally. When the form closes it stops the
 * timer and releases the lock. Each install or delete reloads the list through FillList, which
 * also resets the button states. Every list item carries its server file name in Name, and the
 * download and delete handlers pass that name to the engine.
 */
using System;
using System.IO;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Manages the Office templates on the server (Word templates for the final report, Excel
    /// templates): install from a file, download, delete. While it is open the named lock
    /// "Office templates" is held, so only one user edits them at a time.
    /// </summary>
    public partial class frmOfficeTemplatesCUDialog : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// One lock name, used by every StartOrRefreshLock and UnLock call in this class so that
        /// they all act on the same lock.
        /// </summary>
        private readonly string msLockName = AppHandler.LanguageHandler.AllText.Specials.T_NamedLockOfficeTemplatesEditing;
        private Engine moAMEngine;
        private frmMain moFrmMain;
        /// <summary>
        /// Backing field for moLockTimer; assign through the property so the Tick handler is
        /// attached and detached with it.
        /// </summary>
        private System.Windows.Forms.Timer _moLockTimer;

        /// <summary>
        /// The setter detaches moLockTimer_Tick from the old timer before attaching it to the new
        /// one, so assigning null unhooks the handler and replacing the timer never leaves two
        /// subscriptions.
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

        public frmOfficeTemplatesCUDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Fills all captions and tooltips from the language labels, takes the lock and then blocks
        /// in the base ShowDialog until the user closes the form. Engine and main form are stored
        /// first because FillList, the timer and the button handlers all use them.
        /// </summary>
        public DialogResult ShowDialog(Engine poAMEngine, frmMain poFrmMain, IWin32Window poOwner)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = AppHandler.LanguageHandler.AllText.Labels;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loLabels.T_ManageOfficeTemplates;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loLabels.T_OfficeTemplates;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("office_templates", PritaNex.IconHandler.ImageSizes.Size24x24);
            chName.Text = loLabels.T_Name;
            chType.Text = loLabels.T_Type;
            btnInstallWord.Text = loLabels.T_InstallWordTemplate + "...";
            btnInstallExcel.Text = loLabels.T_InstallExcelTemplate + "...";
            btnDownload.Text = loLabels.T_Download + "...";
            btnDownload.Tooltip = loLabels.T_DownloadOfficeTemplateFiles;
            btnDelete.Text = loLabels.T_Delete;
            btnDelete.Tooltip = loLabels.T_DeleteOfficeTemplates;
            btnClose.Text = loLabels.T_Close;

            // Taken before anything is shown; a lock held by another user throws here and the
            // dialog does not open.
            moAMEngine.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, moFrmMain.RecordLockDuration, msLockName);
            // The timer is created only after the lock call has succeeded, so the finally block
            // below never runs against a lock that was not taken. Each tick renews the lock for
            // RecordLockDuration.
            moLockTimer = new System.Windows.Forms.Timer { Interval = moFrmMain.RecordLockTimerInterval };
            moLockTimer.Start();
            // Everything after the lock is inside try, so an exception from FillList or from the
            // form itself still releases the lock.
            try
            {
                FillList();
                Logging.TraceLeaveMethods(this);
                return ShowDialog(poOwner);
            }
            finally
            {
                moLockTimer.Stop();
                moLockTimer.Dispose();
                // Setting null through the property also removes the Tick subscription from the
                // disposed timer.
                moLockTimer = null;
                // Runs after the modal loop ends, whether the user closed normally or an exception
                // left the try.
                moAMEngine.UnLock(Engine.LockTarget.Utility, Guid.Empty, msLockName, false);
            }
        }

        /// <summary>
        /// Reloads the list from the server with redraw suspended between BeginUpdate and
        /// EndUpdate.
        /// </summary>
        private void FillList()
        {
            Logging.TraceEnterMethods(this);
            Cursor.Current = Cursors.WaitCursor;
            lvTemplates.BeginUpdate();
            lvTemplates.Items.Clear();
            foreach (string lsName in moAMEngine.GetOfficeTemplateFilenames(""))
            {
                // Name holds the full server file name; btnDownload_Click and btnDelete_Click read
                // it back from the selected items.
                lvTemplates.Items.Add(new ListViewItem(new[] { lsName, GetTypeText(lsName) }) { Name = lsName });
            }
            lvTemplates.EndUpdate();
            Cursor.Current = Cursors.Default;
            // Clearing the list drops the selection, so the buttons are updated after every
            // reload.
            SetButtons();
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Maps the extension to a display type. "Report.DOTX" becomes ".dotx", which starts with
        /// ".dot" and gives the Word label. "Calc.xltm" gives the Excel label. "notes.txt" falls
        /// through and gives "txt".
        /// </summary>
        private static string GetTypeText(string psFileName)
        {
            string lsExtension = Path.GetExtension(psFileName).ToLower();
            if (lsExtension.StartsWith(".dot"))
            {
                return AppHandler.LanguageHandler.AllText.Labels.T_WordTemplate;
            }
            if (lsExtension.StartsWith(".xlt"))
            {
                return AppHandler.LanguageHandler.AllText.Labels.T_ExcelTemplates;
            }
            return lsExtension.TrimStart('.');
        }

        /// <summary>
        /// Download and delete need at least one selected item; install buttons are never disabled
        /// here.
        /// </summary>
        private void SetButtons()
        {
            btnDownload.Enabled = lvTemplates.SelectedItems.Count > 0;
            btnDelete.Enabled = lvTemplates.SelectedItems.Count > 0;
        }

        /// <summary>
        /// Renews the lock on every tick while the dialog is open.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                moAMEngine.StartOrRefreshLock(Engine.LockTarget.Utility, Guid.Empty, moFrmMain.RecordLockDuration, msLockName);
            }
            catch (Exception ex)
            {
                // Stopping the timer first means a lost lock is reported once instead of on every
                // later tick.
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void lvTemplates_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetButtons();
        }

        private void btnInstallWord_Click(object sender, EventArgs e)
        {
            // The filter is "text|patterns": the label is shown in the file dialog and both Word
            // template extensions are offered.
            InstallTemplate(AppHandler.LanguageHandler.AllText.Labels.T_WordTemplates + "|*.dotx;*.dotm", AppHandler.LanguageHandler.AllText.Labels.T_WordTemplate);
        }

        private void btnInstallExcel_Click(object sender, EventArgs e)
        {
            InstallTemplate(AppHandler.LanguageHandler.AllText.Labels.T_ExcelTemplates + "|*.xltx;*.xltm", AppHandler.LanguageHandler.AllText.Labels.T_ExcelTemplates);
        }

        /// <summary>
        /// Uploads a template file; a template of the same name on the server is replaced only
        /// after asking.
        /// </summary>
        private void InstallTemplate(string psFilter, string psCaption)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                using (var loOpen = new OpenFileDialog { Filter = psFilter, InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir })
                {
                    if (loOpen.ShowDialog(this) == DialogResult.OK)
                    {
                        string lsName = Path.GetFileName(loOpen.FileName);
                        // The server check uses only the file name, and the question is asked only
                        // when a template of that name exists. Any answer other than Yes ends the
                        // install.
                        if (moAMEngine.OfficeTemplateExists(lsName) &&
                            MessageBoxEx.Show(this, string.Format(AppHandler.LanguageHandler.AllText.Messages.Informations.T1_FileExists, lsName), AppHandler.LanguageHandler.AllText.Labels.T_Replace + "?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                        {
                            // Returning here still runs the finally block, so the cursor and trace
                            // are reset.
                            return;
                        }
                        Cursor.Current = Cursors.WaitCursor;
                        // The engine gets the full local path, while the list and the messages use
                        // only the file name.
                        moAMEngine.UploadOfficeTemplate(loOpen.FileName);
                        FillList();
                        // psCaption is used as the title of the confirmation box.
                        MessageBoxEx.Show(this, string.Format(AppHandler.LanguageHandler.AllText.Messages.Informations.T1_OfficeTemplateInstalled, lsName), psCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("InstallTemplate: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        private void btnDownload_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                using (var loFolder = new FolderBrowserDialog { SelectedPath = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir })
                {
                    if (loFolder.ShowDialog(this) == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // Each selected template is written into the chosen folder under its
                        // server file name. An exception ends the loop, so the remaining items are
                        // skipped.
                        foreach (ListViewItem loItem in lvTemplates.SelectedItems)
                        {
                            moAMEngine.DownloadOfficeTemplate(Path.Combine(loFolder.SelectedPath, loItem.Name));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDownload_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Nothing is deleted without a selection and an explicit Yes.
                if (lvTemplates.SelectedItems.Count > 0 &&
                    MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedOfficeTemplatesYN, AppHandler.LanguageHandler.AllText.Labels.T_DeleteOfficeTemplates, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    foreach (ListViewItem loItem in lvTemplates.SelectedItems)
                    {
                        moAMEngine.DeleteOfficeTemplate(loItem.Name);
                    }
                    // The list is reloaded once, after all the deletes.
                    FillList();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDelete_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }
    }
}
