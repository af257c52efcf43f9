/*
 * Edits a user's display name and shows the Windows login read-only, both taken from the public
 * fields the caller fills before ShowDialogEdit. Every text change recomputes whether Save is
 * enabled, and the cancel button reads Cancel while there is something to save and Close
 * otherwise. When the dialog closes with OK, the trimmed name is written back to UserName for the
 * caller to read, and the name box gets the focus once the form is shown. Errors in the handlers
 * are logged and passed to the main form.
 */
using System;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using AMEngine.Helper;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Edits the display name of a user; the Windows login is shown but stays as it is. The caller
    /// locks the user, checks the new name and writes the record.
    /// </summary>
    public partial class frmUserCUDialog : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        private frmMain moFrmMain;

        public Guid UserID;
        /// <summary>
        /// On the way in, this is the name the dialog starts from and compares against; after OK it
        /// holds the trimmed new name.
        /// </summary>
        public string UserName;
        /// <summary>
        /// Only displayed; the closing handler never writes it back.
        /// </summary>
        public string UserWinLogin;

        public frmUserCUDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The engine and the main form are stored before any text is set, because setting
        /// txtName.Text below raises txtName_TextChanged, whose error path needs moFrmMain.
        /// </summary>
        public DialogResult ShowDialogEdit(Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = AppHandler.LanguageHandler.AllText.Labels;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loLabels.T_EditUser;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loLabels.T_EditUser;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size24x24);
            lblName.Text = loLabels.T_Username + ":";
            lblWinLogin.Text = loLabels.T_WinLogin + ":";
            btnOK.Text = loLabels.T_Save;
            btnCancel.Text = loLabels.T_Close;
            // This raises txtName_TextChanged when the text differs from the box's current text;
            // with the unchanged name that leaves Save off and the cancel button labelled Close.
            txtName.Text = UserName;
            txtWinLogin.Text = UserWinLogin;
            // Save is offered only once the name differs from the one the dialog opened with.
            btnOK.Enabled = false;
            Logging.TraceLeaveMethods(this);
            return ShowDialog();
        }

        private void txtName_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // A null UserName counts as empty, so any non-blank name enables Save. For
                // example, with UserName "Anna", typing "Ann" enables Save, and typing "Anna"
                // again disables it.
                btnOK.Enabled = !string.IsNullOrWhiteSpace(txtName.Text) && txtName.Text != (UserName ?? "");
                // This keeps the button's label in step with whether closing would discard an
                // edit.
                btnCancel.Text = btnOK.Enabled ? AppHandler.LanguageHandler.AllText.Labels.T_Cancel : AppHandler.LanguageHandler.AllText.Labels.T_Close;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtName_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmUserCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (DialogResult == DialogResult.OK)
                {
                    // Trimmed, so leading or trailing blanks never reach the caller.
                    UserName = txtName.Text.Trim();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmUserCUDialog_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // This runs in Shown rather than in ShowDialogEdit, because a control can only
                // take the focus once its form is visible.
                GUIFunctions.SetFocus(txtName, true);
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
