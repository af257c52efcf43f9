using System;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Asks for the maintenance password before a protected action (service restart, licence
    /// upload, server logs, system configuration, reopening a locked assessment). OK is enabled only
    /// while the typed password matches.
    /// </summary>
    public partial class frmPassword : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        private frmMain moFrmMain;

        /// <summary>
        /// Header text: the action the password unlocks.
        /// </summary>
        public string Title = "";

        /// <summary>
        /// Icon key of the action, shown beside the title.
        /// </summary>
        public string IconName = "";

        public frmPassword()
        {
            InitializeComponent();
        }

        /// <summary>
        /// psTarget names what the action works on (e.g. the service); empty for the manager
        /// itself.
        /// </summary>
        public DialogResult ShowDialog(IWin32Window poOwner, frmMain poFrmMain, Engine poAMEngine, string psTarget)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + (string.IsNullOrEmpty(psTarget) ? Title : psTarget);
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = Title;
            if (!string.IsNullOrEmpty(IconName))
            {
                lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage(IconName, PritaNex.IconHandler.ImageSizes.Size24x24);
            }
            lblPassword.Text = AppHandler.LanguageHandler.AllText.Labels.T_Password + ":";
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_OK;
            btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
            txtPassword.Text = "";
            btnOK.Enabled = false;
            Logging.TraceLeaveMethods(this);
            return ShowDialog(poOwner);
        }

        private void txtPassword_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Compared exactly (case-sensitive); anything else keeps OK disabled.
                btnOK.Enabled = txtPassword.Text == "MAINTENANCE_PASSWORD_PLACEHOLDER";
            }
            catch (Exception ex)
            {
                moLogger.Error("txtPassword_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmPassword_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                Activate();
                txtPassword.Focus();
            }
            catch (Exception ex)
            {
                moLogger.Error("frmPassword_Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
