/*
 * Runs a modal dialog that collects a name and a description for creating or editing a dataset or
 * group, and returns them through public fields. The caller sets IsGroup, IdParentGroup, Type and,
 * when editing, the current name and description, then calls ShowDialogEdit or ShowDialogCreate.
 * Both methods store the engine and main form, choose labels and an icon, and fill the boxes
 * through SetupControls before showing the dialog. The TextChanged handlers track edits, and
 * FormClosing validates a confirming close or asks before a cancelling one. Only a non-cancel
 * close that passes the checks writes the trimmed name and the description back.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using AMEngine.Helper;
using DevComponents.DotNetBar;
using AppHandler = PritaNex.Handler;
using Logging = RenviVik.Logging;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Creates a dataset group or edits the name and description of a dataset or group. The caller
    /// writes the record and, when editing, holds the lock; the dialog checks that the name is not
    /// taken among the siblings of the same kind.
    /// </summary>
    public partial class frmDatasetCUDialog : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private AMEngine.Engine moAMEngine;
        private frmMain moFrmMain;
        public Guid IdDataset;
        /// <summary>
        /// Together with Type, this scopes the sibling name lookup in FormClosing, so the caller
        /// must set both before showing the dialog.
        /// </summary>
        public Guid IdParentGroup;
        public string DatasetOrGroupName;
        public string DatasetOrGroupDescription;
        public bool IsGroup;
        /// <summary>
        /// Content type of the dataset (0 for groups).
        /// </summary>
        public int Type;
        /// <summary>
        /// Used as the suffix of the window title, as the header label and as the caption of every
        /// message box.
        /// </summary>
        private string msMsgBoxTitle = "";
        /// <summary>
        /// Baseline name that FormClosing compares with the text box to decide whether the name
        /// really changed.
        /// </summary>
        private string msPrevName = string.Empty;
        private bool mbNameChanged;
        private bool mbDescriptionChanged;
        /// <summary>
        /// Set only by ShowDialogEdit. It decides whether an unchanged name is still checked for
        /// duplicates and which box gets focus.
        /// </summary>
        private bool mbEditMode;
        private Image moLblItemImage;

        public frmDatasetCUDialog()
        {
            InitializeComponent();
        }

        private void SetupControls()
        {
            Logging.TraceEnterMethods(this, "");
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + msMsgBoxTitle;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = msMsgBoxTitle;
            lblItem.Image = moLblItemImage;
            btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
            lblName.Text = AppHandler.LanguageHandler.AllText.Labels.T_Name + ":";
            lblDescription.Text = AppHandler.LanguageHandler.AllText.Labels.T_Description + ":";
            // A null or empty name falls back to the localized default for a new group or a new
            // dataset.
            if (!string.IsNullOrEmpty(DatasetOrGroupName))
            {
                txtName.Text = DatasetOrGroupName;
            }
            else
            {
                txtName.Text = IsGroup ? AppHandler.LanguageHandler.AllText.Specials.T_NewGroupDefaultName : AppHandler.LanguageHandler.AllText.Specials.T_NewDatasetDefaultName;
            }
            msPrevName = txtName.Text;
            txtDescription.Text = DatasetOrGroupDescription;
            // Filling the text boxes above can raise the TextChanged handlers, which set these
            // flags, so they are reset to mean user edits only.
            mbNameChanged = false;
            mbDescriptionChanged = false;
            Logging.TraceLeaveMethods(this, "");
        }

        public DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this, "");
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            mbEditMode = true;
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_Save;
            msMsgBoxTitle = IsGroup ? AppHandler.LanguageHandler.AllText.Labels.T_EditGroup : AppHandler.LanguageHandler.AllText.Labels.T_EditDataset;
            moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage(IsGroup ? "data_group" : "data_structure", PritaNex.IconHandler.ImageSizes.Size24x24);
            // SetupControls reads IsGroup and the name and description fields, so these must be
            // set before this call.
            SetupControls();
            // These two lines undo what the TextChanged handlers did while the boxes were filled.
            // Save stays disabled and the cancel button reads Close until the user edits
            // something.
            btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Close;
            btnOK.Enabled = false;
            Logging.TraceLeaveMethods(this, "");
            return ShowDialog();
        }

        public DialogResult ShowDialogCreate(AMEngine.Engine poAMEngine, int piNextNewCount, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this, "");
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_CreateUC;
            msMsgBoxTitle = IsGroup ? AppHandler.LanguageHandler.AllText.Labels.T_CreateGroup : AppHandler.LanguageHandler.AllText.Labels.T_CreateDataset;
            moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("data_group", PritaNex.IconHandler.ImageSizes.Size24x24);
            SetupControls();
            if (piNextNewCount > 0)
            {
                // For example, a default name N with a count of 3 becomes "N (3)". A count of 0 or
                // less leaves the default unchanged.
                txtName.Text = txtName.Text + " (" + piNextNewCount + ")";
            }
            // The numbered default is the baseline, so it is checked only when it was changed.
            msPrevName = txtName.Text;
            // The text change above set the flag through the TextChanged handler, so it is cleared
            // again.
            mbNameChanged = false;
            Logging.TraceLeaveMethods(this, "");
            return ShowDialog();
        }

        private void frmDatasetCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // The flag is recomputed by comparison, so typing a name and then restoring it
                // counts as unchanged. The description flag is not recomputed this way.
                mbNameChanged = (txtName.Text ?? "") != (msPrevName ?? "");
                if (DialogResult == DialogResult.Cancel)
                {
                    // Answering No keeps the dialog open. With no changes, cancelling closes
                    // without asking.
                    if ((mbNameChanged || mbDescriptionChanged) && MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    {
                        e.Cancel = true;
                    }
                    return;
                }
                // An empty or whitespace-only name blocks every non-cancel close, in both modes.
                if (string.IsNullOrWhiteSpace(txtName.Text))
                {
                    MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    txtName.Focus();
                    e.Cancel = true;
                    return;
                }
                // A new group is always checked: its default name may be taken already.
                if ((mbNameChanged || !mbEditMode) && moAMEngine.GetDatasetTreeSibling(txtName.Text.Trim(), IdParentGroup, Type) > 0)
                {
                    MessageBoxEx.Show(this, IsGroup ? AppHandler.LanguageHandler.AllText.Messages.Informations.T_GroupNameExists : AppHandler.LanguageHandler.AllText.Messages.Informations.T_DatasetNameExists, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    txtName.Focus();
                    e.Cancel = true;
                    return;
                }
                // The name is stored trimmed, matching the trimmed value used in the sibling
                // check, while the description is stored as typed.
                DatasetOrGroupName = txtName.Text.Trim();
                DatasetOrGroupDescription = txtDescription.Text;
            }
            catch (Exception errExc)
            {
                // After logging and handing the exception to the main form, the close is not
                // cancelled.
                moLogger.Error("FormClosing: {0}", errExc);
                moFrmMain.HandleException(this, errExc, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void txtName_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Any edit enables the confirm button and turns the Close label back into Cancel.
                mbNameChanged = true;
                btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception errExc)
            {
                moLogger.Error(errExc, "txtName_TextChanged: {0}", errExc.Message);
                moFrmMain.HandleException(this, errExc, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void txtDescription_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                mbDescriptionChanged = true;
                btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception errExc)
            {
                moLogger.Error(errExc, "txtDescription_TextChanged: {0}", errExc.Message);
                moFrmMain.HandleException(this, errExc, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void frmDatasetCUDialog_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // When editing, focus goes to the description, otherwise to the name. The second
                // argument is true only when creating.
                GUIFunctions.SetFocus(mbEditMode ? txtDescription : txtName, !mbEditMode);
            }
            catch (Exception errExc)
            {
                moLogger.Error(errExc, "Shown: {0}", errExc.Message);
                moFrmMain.HandleException(this, errExc, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }
    }
}
