/*
 * Lets the user edit an archive record's name and description and manage the files attached to it.
 * A caller sets IdArchivesRecord, IdParentGroup, ArchiveOrGroupName and ArchiveOrGroupDescription,
 * then calls ShowDialogEdit, which stores the engine and main form, fills the controls, takes a
 * record lock that a timer keeps refreshing, loads the file list and shows the form modally. The
 * file list holds system files shown under the archive name and user files shown by their stored
 * name; the upload, download and delete buttons act on it and reload it afterwards. FormClosing
 * checks the edited name, copies the results back into the public fields and, once the close goes
 * ahead, stops the timer and releases the lock.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PritaNex;
using RenviVik;
using auditDAO.Records;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmArchiveCUDialog : Form
    {
        /// <summary>
        /// Resolved once, when the form is constructed, from the global language handler.
        /// </summary>
        private readonly LanguageHandler.C_AllText.C_AllLabels moLabels = Handler.LanguageHandler.AllText.Labels;
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Set in ShowDialogEdit; used for the window caption, the header label and every message
        /// box title.
        /// </summary>
        private string msMsgBoxTitle = "";

        /// <summary>
        /// Key of the record being edited; it must be set before ShowDialogEdit, because the lock,
        /// the file list and every upload, download and delete use it.
        /// </summary>
        public Guid IdArchivesRecord;

        /// <summary>
        /// Group inside which the new name must be unique; FormClosing passes it to
        /// GetArchivesGroup.
        /// </summary>
        public Guid IdParentGroup;

        /// <summary>
        /// Read into the name box and used as the prefix of system file names in FillListview;
        /// FormClosing writes the edited name back only when the close is accepted.
        /// </summary>
        public string ArchiveOrGroupName;

        /// <summary>
        /// txtDescription_TextChanged writes every edit here at once, so this field can hold edited
        /// text even after the user cancels.
        /// </summary>
        public string ArchiveOrGroupDescription;

        private AMEngine.Engine moAMEngine;

        private frmMain moFrmMain;

        /// <summary>
        /// Name at the time the dialog opened; it is the baseline for detecting a rename and the
        /// value restored when a new name is rejected.
        /// </summary>
        private string msPrevArchiveName = string.Empty;

        private bool mbNameChanged;

        private bool mbDescChanged;

        /// <summary>
        /// Set only by ShowDialogEdit; it picks the focused box in Shown and lets a close without
        /// edits turn into Cancel.
        /// </summary>
        private bool mbEditMode;

        /// <summary>
        /// Starts as the resolved application download folder, is replaced by each folder chosen
        /// for a download, and is what the download-folder button opens.
        /// </summary>
        private string msDownloadFolder = "";

        private Image moLblItemImage;

        private System.Windows.Forms.Timer _moLockTimer;

        /// <summary>
        /// The setter moves the Tick handler to the new timer, so assigning null or a new timer
        /// never leaves a handler attached to a discarded one.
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

        public frmArchiveCUDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Requires moAMEngine, moLblItemImage and msMsgBoxTitle to be set first, which
        /// ShowDialogEdit does before calling it.
        /// </summary>
        public void SetupControls()
        {
            Logging.TraceEnterMethods(this);
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + msMsgBoxTitle;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lvArchiveFiles.SmallImageList = moAMEngine.AppHandler.IconHandler.get_ImageList(IconHandler.ImageSizes.Size16x16);
            gpFiles.Text = moLabels.T_IncludedFiles;
            lblItem.Text = msMsgBoxTitle;
            lblItem.Image = moLblItemImage;
            biAddFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_upload");
            biAddFile.Tooltip = moLabels.T_File + " " + moLabels.T_UploadLC;
            biDownloadFiles.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download");
            biDownloadFiles.Tooltip = moLabels.T_Download;
            biDeleteFiles.Image = moAMEngine.AppHandler.IconHandler.GetImage("delete");
            biDeleteFiles.Tooltip = moLabels.T_Delete;
            btnCancel.Text = moLabels.T_Cancel;
            lblName.Text = moLabels.T_Name + ":";
            lblDescription.Text = moLabels.T_Description + ":";
            // Assigning the text boxes can raise their TextChanged handlers, which set the change
            // flags, enable OK and change the Cancel caption.
            txtName.Text = ArchiveOrGroupName;
            msPrevArchiveName = ArchiveOrGroupName;
            btnDownloadfolder.Text = moLabels.T_DownloadFolder;
            txtDescription.Text = ArchiveOrGroupDescription;
            // Clears the flags the assignments above may have set, so only edits made by the user
            // count as changes.
            mbNameChanged = false;
            mbDescChanged = false;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Builds a path of group names by recursing through Parent until DAOReadArchive returns
        /// null; for C inside B inside A the result is "A\B\C\", and it is an empty string when the
        /// first read finds nothing.
        /// </summary>
        private string GetParentGroupRec(Guid poID)
        {
            Logging.TraceEnterMethods(this);
            var sRet = string.Empty;
            ArchivesRecord oAR = moAMEngine.DAOReadArchive(poID,true);
            if (oAR != null)
            {
                var sTmp = GetParentGroupRec(oAR.Parent);
                if (string.IsNullOrEmpty(sTmp))
                {
                    sRet = oAR.Name + @"\";
                }
                else
                {
                    sRet = sTmp + oAR.Name + @"\";
                }
            }
            Logging.TraceLeaveMethods(this);
            return sRet;
        }

        /// <summary>
        /// Order matters: the engine must be stored before SetupControls reads it, and the Close
        /// caption and disabled OK are set after SetupControls because its text assignments can
        /// enable OK and switch the caption to Cancel.
        /// </summary>
        public DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            mbEditMode = true;
            btnOK.Text = moLabels.T_Save;
            msMsgBoxTitle = moLabels.T_EditArchivedAssessment;
            moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("archive", IconHandler.ImageSizes.Size48x48);
            msDownloadFolder = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
            SetupControls();
            // Locks the archive record for RecordLockDuration; the timer started below calls
            // StartOrRefreshLock again every RecordLockTimerInterval milliseconds until
            // FormClosing stops it.
            moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Archive, IdArchivesRecord, moFrmMain.RecordLockDuration);
            moLockTimer = new System.Windows.Forms.Timer() { Interval = moFrmMain.RecordLockTimerInterval };
            moLockTimer.Start();
            FillListview();
            btnCancel.Text = moLabels.T_Close;
            btnOK.Enabled = false;
            Logging.TraceLeaveMethods(this);
            return ShowDialog();
        }

        /// <summary>
        /// The engine returns one string, "system;system|user;user": the part before '|' lists
        /// system files and the part after it lists user files, each separated by ';'. psFilename,
        /// when given, names a file that should be selected after the reload.
        /// </summary>
        private void FillListview(string psFilename = "")
        {
            Logging.TraceEnterMethods(this);
            lvArchiveFiles.Items.Clear();
            
            // Retrieve additional archive files
            var sAddOns = moAMEngine.GetAdditionalArchiveFiles(IdArchivesRecord);
            
            // Munge response into System and User files
            var oSystemList = new List<string>();
            var oUserList = new List<string>();
            // For "a_1.pdf;b.xml|notes.txt" this gives two parts, so system files are a_1.pdf and
            // b.xml and the only user file is notes.txt; with any other part count only the first
            // part is read, as system files.
            var sTmp = sAddOns.Split('|');
            switch (sTmp is not null)
            {
                // Munge result into list
                case true when sTmp.Count() == 2:
                {
                    var sfirst = sTmp[0].Split(';');
                    foreach (var sItem in sfirst)
                    {
                        oSystemList.Add(sItem);
                    }
                    var sl = sTmp[1].Split(';');
                    foreach (var sItem in sl)
                    {
                        oUserList.Add(sItem);
                    }
                    break;
                }
                case true:
                {
                    var sfirst = sTmp[0].Split(';');
                    foreach (var sItem in sfirst)
                    {
                        oSystemList.Add(sItem);
                    }
                    break;
                }
            }

            // Process "SYSTEM" Files (these we're going to attempt to present with the original filename.
            foreach (var sItem in oSystemList)
            {
                // Skips empty entries, such as the one a trailing ';' produces.
                if (string.IsNullOrEmpty(sItem))
                {
                    continue;
                }
                ListViewItem oLI;
                // With archive name "Q1", "abc_report.pdf" is shown as "Q1_report.pdf" (text from
                // the first underscore on) and "abc.pdf" as "Q1.pdf"; Tag keeps the stored name,
                // which the download handler needs.
                if (sItem.IndexOf("_")>-1)
                {
                    oLI = new ListViewItem(ArchiveOrGroupName + sItem.Substring(sItem.IndexOf("_")));
                }
                else
                {
                    oLI = new ListViewItem(ArchiveOrGroupName + Path.GetExtension(sItem));
                }
                SetItemImageKey(oLI, Path.GetExtension(sItem));
                oLI.Tag = sItem;
                oLI.ToolTipText = oLI.Text;
                oLI.SubItems.Add(Handler.LanguageHandler.AllText.Labels.T_System);
                // Sets a bold font for the origin column of system rows only.
                oLI.SubItems[1].Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
                lvArchiveFiles.Items.Add(oLI);
            }

            // Process "USER" Files, and scan to see if psFilename is already in the list (user may be trying to
            // upload something already exists in the list in which case we want to reselect it.
            var iTarget = -1;
            foreach (var sItem in oUserList)
            {
                // User files are shown under their stored name, so Text and Tag are the same.
                var oLI = new ListViewItem(sItem) { Tag= sItem, ToolTipText= sItem };
                oLI.SubItems.Add(Handler.LanguageHandler.AllText.Labels.T_User);
                SetItemImageKey(oLI, Path.GetExtension(sItem));
                lvArchiveFiles.Items.Add(oLI);
                // The comparison uses only the file name part of psFilename; if several rows
                // match, the last one wins.
                if (string.IsNullOrEmpty(psFilename)) continue;
                if (sItem != Path.GetFileName(psFilename)) continue;
                iTarget = lvArchiveFiles.Items.Count - 1;
            }

            // Selecting a row raises SelectedIndexChanged, which sets the download and delete
            // buttons; without a match the first row, a system file when any exist, is selected.
            if (lvArchiveFiles.Items.Count > 0)
            {
                if (iTarget == -1)
                {
                    lvArchiveFiles.Items[0].Selected = true;
                }
                else
                {
                    lvArchiveFiles.Items[iTarget].Selected = true;
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Adds at most one image per extension to the list view's small image list, keyed by the
        /// extension such as ".pdf", and points the item at that key. The icon comes from the
        /// registry lookup and falls back to the "file_unknown" image when none is found.
        /// </summary>
        private void SetItemImageKey(ListViewItem loI, string lsExt)
        {
            Logging.TraceEnterMethods(this);
            if (!lvArchiveFiles.SmallImageList.Images.Keys.Contains(lsExt))
            {
                Image oImg = null;
                var oIcon = getIconFromReg.GetIcon(lsExt);
                if (oIcon != null) 
                    oImg = oIcon.ToBitmap();
                
                oImg ??= moAMEngine.AppHandler.IconHandler.GetImage("file_unknown");

                lvArchiveFiles.SmallImageList.Images.Add(lsExt, oImg);
            }
            loI.ImageKey = lsExt;
            Logging.TraceLeaveMethods(this);
        }

        private void frmSubjectCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Recomputed against the name at open, so a name typed and then restored counts as
                // unchanged; the description flag is not recomputed this way.
                mbNameChanged = txtName.Text != msPrevArchiveName;

                // Cancel with pending edits asks for confirmation; answering No vetoes the close
                // and keeps the form and its lock alive.
                if (DialogResult == DialogResult.Cancel && (mbNameChanged | mbDescChanged))
                {
                    if (MessageBoxEx.Show(this, Handler.LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    {
                        e.Cancel = true;
                        return;
                    }
                }
                else
                {
                    if (mbNameChanged)
                    {
                        var iRetry = false;

                        // An empty name is rejected; otherwise an existing record with this name
                        // in the parent group is rejected only when its name differs from the name
                        // at open.
                        if (string.IsNullOrEmpty(txtName.Text))
                        {
                            MessageBoxEx.Show(this, Handler.LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            iRetry = true;
                        }
                        else
                        {
                            ArchivesRecord oPar = moAMEngine.GetArchivesGroup(txtName.Text, IdParentGroup);
                            if (oPar != null)
                            {
                                if (oPar.Name != msPrevArchiveName)
                                {
                                    MessageBoxEx.Show(this, string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T1_NameExistsInGroup, txtName.Text), msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    iRetry = true;
                                }
                            }
                        }

                        if (iRetry)
                        {
                            // Restores the previous name only when it is not blank, then keeps the
                            // form open with focus on the name box.
                            if (!string.IsNullOrWhiteSpace(msPrevArchiveName))
                            {
                                txtName.Text = msPrevArchiveName;
                                ArchiveOrGroupName = msPrevArchiveName;
                                // Must follow the assignment above, whose TextChanged handler sets
                                // the flag back to true.
                                mbNameChanged = false;
                            }
                            txtName.Focus();
                            e.Cancel = true;
                            return;
                        }
                    }
                    else if (!mbDescChanged && mbEditMode)
                    {
                        DialogResult = DialogResult.Cancel;
                    }
                    ArchiveOrGroupName = txtName.Text;
                    ArchiveOrGroupDescription = txtDescription.Text;
                }
            }
            catch (Exception ex)
            {
                // Messages starting with "INF_" are treated as informational: logged at info level
                // without the prefix and shown as a message; any other exception is logged as an
                // error and passed to the main form's handler.
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("FormClosing: {0}", ex.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                }
                else
                {
                    moLogger.Error("FormClosing: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            finally
            {
                // Runs only when the close proceeds, including after an exception; a vetoed close
                // keeps the timer and the lock in place.
                if (e is { Cancel: false })
                {
                    if (moLockTimer != null)
                    {
                        moLockTimer.Stop();
                        moLockTimer.Dispose();
                    }
                    // Assigning null also detaches the Tick handler through the property setter.
                    moLockTimer = null;
                    moAMEngine.UnLock(AMEngine.Engine.LockTarget.Archive, IdArchivesRecord);
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Any change, including ones made by code, marks the name as changed, relabels the Close
        /// button as Cancel and enables OK.
        /// </summary>
        private void txtName_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                mbNameChanged = true;
                btnCancel.Text = Handler.LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtName_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Besides setting the flag, this copies the text into ArchiveOrGroupDescription right
        /// away.
        /// </summary>
        private void txtDescription_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                mbDescChanged = true;
                ArchiveOrGroupDescription = txtDescription.Text;
                btnCancel.Text = Handler.LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtDescription_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmArchiveCUDialog_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Edit mode focuses the description, since the name already holds the current
                // archive name; otherwise the name box gets focus.
                if (mbEditMode)
                {
                    AMEngine.Helper.GUIFunctions.SetFocus(txtDescription, false);
                }
                else
                {
                    AMEngine.Helper.GUIFunctions.SetFocus(txtName);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Uploads a chosen file into the archive and reloads the list with that file selected; the
        /// main form's assessment auto refresh is suspended meanwhile and resumed in finally.
        /// </summary>
        private void biAddFile_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            moFrmMain.SuspendAssessmentsAutoRefresh();
            try
            {
                OpenFileDialog opfd = new OpenFileDialog
                {
                    InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir,
                    Filter = Handler.LanguageHandler.AllText.Labels.T_AllFiles + @"|*.*"
                };

                if (opfd.ShowDialog() == DialogResult.OK)
                {
                    var iRet = DialogResult.Yes;
                    // A row with the same display name prompts for replacement only when it is not
                    // a system row; with several matches the last answer decides.
                    foreach (ListViewItem oLI in lvArchiveFiles.Items)
                    {
                        if (oLI.SubItems[0].Text == Path.GetFileName(opfd.FileName))
                        {
                            if (oLI.SubItems[1].Text != Handler.LanguageHandler.AllText.Labels.T_System)
                            {
                                iRet = moFrmMain.YesNoMsg(moFrmMain, string.Format(Handler.LanguageHandler.AllText.Messages.Questions.T2_ReplaceFile, opfd.FileName, Environment.NewLine));
                            }
                        }
                    }

                    if (iRet == DialogResult.Yes)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        var oHandler = Handler.LanguageHandler.AllText;
                        // The progress window is capped at two steps and moved through both,
                        // before and after the upload.
                        Handler.ShowProgress(oHandler.Labels.T_Upload, "", true, piMaxSteps: 2, poOwner: this);
                        Handler.NextProgressStep(string.Format(oHandler.Labels.T1_File, Path.GetFileName(opfd.FileName + @"...")));
                        moAMEngine.UploadArchiveFile(opfd.FileName, IdArchivesRecord);
                        Handler.NextProgressStep(string.Format(oHandler.Labels.T1_File, Path.GetFileName(opfd.FileName + @"...")));
                        // Pauses half a second on the UI thread before the progress window is
                        // closed.
                        Thread.Sleep(500);
                        Handler.CloseProgress();
                        // Passing the full path lets FillListview select the row whose name equals
                        // its file name part.
                        FillListview(opfd.FileName);
                        Cursor.Current = Cursors.Default;
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("biAddFile_Click: {0}", ex.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("biAddFile_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            finally
            {
                moFrmMain.ResumeAssessmentsAutoRefresh();
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The download button is enabled when at least one row is selected; the delete button
        /// reflects the last selected row and is enabled only for a user file.
        /// </summary>
        private void lvArchiveFiles_SelectedIndexChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            moFrmMain.SuspendAssessmentsAutoRefresh();
            try
            {
                biDownloadFiles.Enabled = false;
                biDeleteFiles.Enabled = false;

                foreach (ListViewItem oLI in lvArchiveFiles.SelectedItems)
                {
                    biDownloadFiles.Enabled = true;
                    biDeleteFiles.Enabled = oLI.SubItems[1].Text == Handler.LanguageHandler.AllText.Labels.T_User;
                }
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("lvArchiveFiles_SelectedIndexChanged: {0}", ex.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(this, ex.Message);
                }
                else
                {
                    moLogger.Error("lvArchiveFiles_SelectedIndexChanged: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Downloads each selected row into a folder the user picks, remembering that folder for
        /// later downloads and for the download-folder button.
        /// </summary>
        private void biDownloadFiles_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                var fbd = new FolderBrowserDialog
                {
                    SelectedPath = msDownloadFolder,
                    Description = Handler.LanguageHandler.AllText.Labels.T_DownloadTarget,
                    ShowNewFolderButton = true
                };

                if (fbd.ShowDialog() == DialogResult.OK)
                {
                    msDownloadFolder = fbd.SelectedPath;

                    var oLabels = Handler.LanguageHandler.AllText;
                    foreach (ListViewItem oLI in lvArchiveFiles.SelectedItems)
                    {
                        // Characters not valid in a file name are replaced with '_' in the local
                        // target name; an existing file of that name prompts before it is
                        // replaced.
                        var sTarget = AMEngine.Helper.StringExtensions.CleanInvalidFilenameChars(oLI.SubItems[0].Text, '_');
                        var iRet = DialogResult.Yes;
                        if (File.Exists(Path.Combine(msDownloadFolder, sTarget) ))
                        {
                            iRet = moFrmMain.YesNoMsg(moFrmMain, string.Format(oLabels.Messages.Questions.T2_ReplaceFile, sTarget,Environment.NewLine));
                        }
                        if (iRet==DialogResult.Yes)
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            var sAttachedFilename = oLI.SubItems[0].Text;
                            if (oLI.SubItems[1].Text == oLabels.Labels.T_System)
                            {
                                // System files are shown under the archive name, but requested
                                // under their stored name, which FillListview keeps in Tag.
                                sAttachedFilename = (string)oLI.Tag;
                            }

                            Handler.ShowProgress(oLabels.Labels.T_Download, oLabels.Messages.Informations.T_PrepareUC + @"...", true, piMaxSteps: 3, poOwner: this);
                            Handler.NextProgressStep(string.Format(oLabels.Labels.T1_File, oLI.SubItems[0].Text + @"..."));
                            // System rows pass the stored name from Tag and true for the system
                            // flag; user rows pass their display name, which is already the stored
                            // name.
                            moAMEngine.DownloadOrDeleteArchiveFile(IdArchivesRecord, sAttachedFilename, AMEngine.Helper.StringExtensions.CleanInvalidFilenameChars(oLI.SubItems[0].Text, '_'), msDownloadFolder, oLI.SubItems[1].Text == oLabels.Labels.T_System);
                            Handler.NextProgressStep(string.Format(oLabels.Labels.T1_File, oLI.SubItems[0].Text + @"..."));
                            Thread.Sleep(500);
                            Handler.CloseProgress();
                        }
                        Cursor.Current = Cursors.Default;
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("biDownloadFiles_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Deletes the selected user files after a separate confirmation for each; system rows are
        /// skipped without a prompt.
        /// </summary>
        private void biDeleteFiles_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                var bRefresh = false;
                var oLabels = Handler.LanguageHandler.AllText;
                foreach (ListViewItem oLI in lvArchiveFiles.SelectedItems)
                {
                    if (oLI.SubItems[1].Text!=oLabels.Labels.T_System)
                    {
                        if (moFrmMain.YesNoMsg(this, string.Format(oLabels.Messages.Questions.T1_DeleteFile, oLI.SubItems[0].Text)) == DialogResult.Yes)
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            Handler.ShowProgress(oLabels.Messages.Informations.T_DeleteFileFromArchive, oLabels.Messages.Informations.T_PrepareUC + @"...", true, piMaxSteps: 3, poOwner: this);
                            Handler.NextProgressStep(string.Format(oLabels.Labels.T1_File, oLI.SubItems[0].Text + @"..."));
                            // Empty target name and folder with the last flag true requests a
                            // delete rather than a download.
                            moAMEngine.DownloadOrDeleteArchiveFile(IdArchivesRecord, oLI.SubItems[0].Text, "", "", false, true);
                            bRefresh = true;
                            Handler.NextProgressStep(string.Format(oLabels.Labels.T1_File, oLI.SubItems[0].Text + @"..."));
                            Thread.Sleep(500);
                            Handler.CloseProgress();
                        }
                        Cursor.Current = Cursors.Default;
                    }
                }
                // Reloads once after the loop, because FillListview clears the items that
                // SelectedItems is being iterated over.
                if (bRefresh)
                {
                    FillListview();
                }
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                moLogger.Error("biDeleteFiles_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Renews the lock for another RecordLockDuration on each tick; on failure the timer is
        /// stopped, so the error is reported once and the lock is no longer renewed.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Archive, IdArchivesRecord, moFrmMain.RecordLockDuration);
            }
            catch (Exception ex)
            {
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void btnDownloadfolder_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Opens Explorer at msDownloadFolder, which is the resolved download folder until
                // a download picks another.
                System.Diagnostics.Process.Start("explorer.exe", msDownloadFolder);
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDownloadfolder_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
