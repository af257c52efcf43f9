/*
 * Shows a modal dialog that asks for proxy user name and password, tests them against the proxy
 * and, on OK, can store them encrypted in the settings. ShowProxyCredentialsDialog is the entry
 * point: it fills the four fields that SetupControl and every event handler use, pre-fills the
 * text boxes from the static ProxyProvider values, runs SetupControl and only then shows the form.
 * btnTest_Click copies the typed values into the static ProxyProvider properties and calls
 * ProxyAuthenticate; only a successful test enables OK and the save checkbox, both disabled by the
 * designer. FormClosing first clears the stored values, then writes them again only after an OK
 * that followed a successful test with saving checked.
 */
using System;
using System.Drawing;
using System.Net;
using System.Windows.Forms;

using static PritaNex.Handler;
using RenviVik;
using AMEngine;
using miteDex;
using NLog;


namespace RenvaTix.GUI.ModalForms
{
    internal partial class frmProxyCredentials : Form
    {

        #region Fields

        ///
        /// Creating a logger for the current class which can be used 
        /// to write messages to the logfile.
        /// 
        private static readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Instance used only for ProxyAuthenticate; the user, password and proxy address are read
        /// and written through static ProxyProvider members instead.
        /// </summary>
        private ProxyProvider moPP;
        /// <summary>
        /// Target address passed to ProxyAuthenticate and to GetProxyHint during a test.
        /// </summary>
        private Uri moUri;
        private frmMain moFrmMain;
        private AMEngine.Engine moAmEngine;

        #endregion


        #region (De-) Constructors


        /// <summary>
        /// Sets up only the controls; the fields stay null until ShowProxyCredentialsDialog assigns
        /// them.
        /// </summary>
        public frmProxyCredentials()
            : base()
        {

            // This call is required by the Windows Form Designer.
            InitializeComponent();

        }

        #endregion


        #region Public Methods


        /// <summary>
        /// Returns Cancel without showing the form when SetupControl finds no proxy, otherwise the
        /// result of ShowDialog: OK from btnOK, Cancel from btnCancel or the form's cancel button.
        /// </summary>
        public DialogResult ShowProxyCredentialsDialog(ProxyProvider poPP,
                                                Uri poUri,
                                                Engine poAMEngine,
                                                frmMain poFrmMain,
                                                Form poParentFrm)
        {

            Logging.TraceEnterMethods(this);

            moPP = poPP;
            moUri = poUri;
            moAmEngine = poAMEngine;
            moFrmMain = poFrmMain;

            // Prefers a user name already held by ProxyProvider and falls back to the engine's
            // current Windows user.
            if (!string.IsNullOrWhiteSpace(ProxyProvider.ProxyUser))
            {
                txtProxyUser.Text = ProxyProvider.ProxyUser;
            }
            else
            {
                txtProxyUser.Text = poAMEngine.CurrentWinUser;
            }

            // The password is taken as is, with no fallback, so the box stays empty when none is
            // held.
            txtProxyPW.Text = ProxyProvider.ProxyPW;

            // On false the form was already closed inside SetupControl and the method returns
            // before the leave trace.
            if (!SetupControl()) 
            {
                return DialogResult.Cancel;
            }

            Logging.TraceLeaveMethods(this);

            return ShowDialog(poParentFrm);

        }

        #endregion


        #region Event Trigger

        /// <summary>
        /// Sets title, icons, localized texts and the proxy label; returns false only when
        /// ProxyProvider has no proxy or no proxy address.
        /// </summary>
        private bool SetupControl()
        {

            Logging.TraceEnterMethods(this);

            //
            // Dialog Title 
            //  
            string sTextTitle = LanguageHandler.AllText.Labels.T_ProxyLogon;
            this.Text = moAmEngine.AppHandler.BrandingSettings.ApplicationName + " - " + sTextTitle;

            //
            // Main Icon 
            //
            this.Icon = moAmEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);
            lblItem.Image = moAmEngine.AppHandler.IconHandler.GetImage("proxy-account", PritaNex.IconHandler.ImageSizes.Size24x24);


            //
            // Proxy Informations 
            //
            if (ProxyProvider.Proxy != null
            && ProxyProvider.Proxy.Address != null )
            {

                Uri poProxyAdress = ProxyProvider.Proxy.Address;

                try
                {
                    // A reverse DNS lookup gives a label such as "title: resolved-host [original
                    // address]"; any lookup exception falls back to the plain original address.
                    lblItem.Text = sTextTitle + ": " + Dns.GetHostEntry(poProxyAdress.DnsSafeHost).HostName + " [" + poProxyAdress.OriginalString + "]";
                }
                catch (Exception)
                {
                    lblItem.Text = sTextTitle + ": " + poProxyAdress.OriginalString;
                }

            }
            else
            {
                // Informs the user and closes the not yet shown form, so the caller returns
                // Cancel.
                moFrmMain.InfoMsgDialog(this, LanguageHandler.AllText.Messages.Informations.T_NoProxyFound);
                Close();
                return false;
            }

            //
            // Control Texts 
            //
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            btnOK.Text = LanguageHandler.AllText.Labels.T_OK;
            btnTest.Text = LanguageHandler.AllText.Labels.T_Test;
            lblUsername.Text = LanguageHandler.AllText.Labels.T_Username + ":";
            lblPassword.Text = LanguageHandler.AllText.Labels.T_Password + ":";
            gbUserData.Text = LanguageHandler.AllText.Labels.T_AuthInfos;

            //
            // Proxy Credentials
            //
            chkSaveCredentials.CheckBoxImageUnChecked = moAmEngine.AppHandler.IconHandler.GetImage("checkbox_off", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkSaveCredentials.CheckBoxImageChecked = moAmEngine.AppHandler.IconHandler.GetImage("checkbox_on", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkSaveCredentials.Text = LanguageHandler.AllText.Labels.T_SaveCredentials;
            // Reflects the user setting, but the checkbox stays disabled until a test succeeds.
            chkSaveCredentials.Checked = moAmEngine.AppHandler.UserSettings.SaveProxyCredentials;


            Logging.TraceLeaveMethods(this);

            return true;

        }


        private void frmProxyCredentials_FormClosing(object sender, FormClosingEventArgs e)
        { 

            Logging.TraceEnterMethods(this);

            try
            {

                // Clearing first means that Cancel, a failed test or an unchecked box removes
                // credentials saved earlier and resets the setting to false.
                moAmEngine.AppHandler.DynamicSettings.SetStringValue("PX", "");
                moAmEngine.AppHandler.DynamicSettings.SetStringValue("PY", "");
                moAmEngine.AppHandler.UserSettings.SaveProxyCredentials = false;


                // An enabled checkbox can only come from a successful test, so it marks the
                // credentials as tested in this session.
                if (DialogResult == DialogResult.OK 
                && chkSaveCredentials.Enabled
                && chkSaveCredentials.Checked)
                { 

                    // Stores the values btnTest_Click last wrote to ProxyProvider, not the current
                    // box text; empty values leave the cleared entry empty.
                    if (!string.IsNullOrWhiteSpace(ProxyProvider.ProxyUser))
                    {
                        moAmEngine.AppHandler.DynamicSettings.SetStringValue("PX", moAmEngine.EncryptTD(ProxyProvider.ProxyUser));
                    }

                    if (!string.IsNullOrWhiteSpace(ProxyProvider.ProxyPW))
                    {
                        moAmEngine.AppHandler.DynamicSettings.SetStringValue("PY", moAmEngine.EncryptTD(ProxyProvider.ProxyPW));
                    }
                
                    moAmEngine.AppHandler.UserSettings.SaveProxyCredentials = true;

                }

            }
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                // Errors are logged and reported, and the form still closes.
                moFrmMain.HandleException(this, ex, false);
            }

            Logging.TraceLeaveMethods(this);

        }

        /// <summary>
        /// Brings the dialog to the front and puts the focus on the user name box once it is
        /// visible.
        /// </summary>
        private void frmProxyCredentials_Shown(object sender, EventArgs e)
        {

            Logging.TraceEnterMethods(this);

            try
            {
                Activate();
                AMEngine.Helper.GUIFunctions.SetFocus(txtProxyUser, false);
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            Logging.TraceLeaveMethods(this);

        }

        #endregion


        #region Button-Events

        /// <summary>
        /// Runs the test synchronously under a wait cursor and shows the outcome in txtResultMsg.
        /// </summary>
        private void btnTest_Click(object sender, EventArgs e)
        {
            
            Logging.TraceEnterMethods(this);

            Cursor.Current = Cursors.WaitCursor;

            try
            {

                string lsMessage = "";

                // The static values change before the test and stay changed even when it fails.
                ProxyProvider.ProxyUser = txtProxyUser.Text;
                ProxyProvider.ProxyPW = txtProxyPW.Text;

                // Black is reset here and kept by the error branches below, which set no color;
                // only success turns it green and a 407 failure red.
                txtResultMsg.ForeColor = Color.Black;
                txtResultMsg.Refresh();
                PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations localInformations = LanguageHandler.AllText.Messages.Informations;

                // Disabling both first means a failed test after an earlier success leaves OK and
                // saving off.
                btnOK.Enabled = false;
                chkSaveCredentials.Enabled = false;

                // ProxyAuthenticate fills lsMessage by reference; the branches below choose the
                // text by the markers found in it.
                if (moPP.ProxyAuthenticate(moUri, ref lsMessage))
                { 
                    txtResultMsg.ForeColor = Color.Green;
                    txtResultMsg.Text = LanguageHandler.AllText.Labels.T_Notification + " " + lsMessage + localInformations.T_ProxyLoginSuceeded;
                    btnOK.Enabled = true;
                    chkSaveCredentials.Enabled = true;
                }
                else if (lsMessage.IndexOf("{407}") > -1)
                {
                    txtResultMsg.ForeColor = Color.Red;
                    txtResultMsg.Text = LanguageHandler.AllText.Labels.T_Notification + " " + lsMessage + localInformations.T_ProxyLoginFailed;
                }
                else if (lsMessage.IndexOf("{4}") > -1)
                {

                    // The last argument is false here and for 404, and true only in the "{14}"
                    // branch.
                    string lsHint = moFrmMain.GetProxyHint(lsMessage, moUri, false);

                    // The template gets a line break, the raw message and a suffix " / hint"
                    // followed by two line breaks.
                    txtResultMsg.Text = string.Format(localInformations.T3_GenerellProxyErrorMsg, 
                                                        Environment.NewLine, 
                                                        lsMessage, 
                                                        " / " + lsHint + Environment.NewLine + Environment.NewLine);

                } 
                else if (lsMessage.IndexOf("{404}") > -1)
                {

                    string lsHint = moFrmMain.GetProxyHint(lsMessage, moUri, false);

                    txtResultMsg.Text = string.Format(localInformations.T3_GenerellProxyErrorMsg, 
                                                        Environment.NewLine,
                                                        lsMessage, 
                                                        " / " + lsHint + Environment.NewLine + Environment.NewLine);

                }
                else if (lsMessage.IndexOf("{14}") > -1)
                {

                    string lsHint = moFrmMain.GetProxyHint(lsMessage, moUri, true);

                    txtResultMsg.Text = string.Format(localInformations.T3_GenerellProxyErrorMsg, 
                                                        Environment.NewLine,
                                                        lsMessage, 
                                                        " / " + lsHint + Environment.NewLine + Environment.NewLine);

                }
                else
                {
                    // Unrecognized messages get the same template without a hint.
                    txtResultMsg.Text = string.Format(localInformations.T3_GenerellProxyErrorMsg, 
                                                        Environment.NewLine,
                                                        lsMessage,
                                                        Environment.NewLine + Environment.NewLine);
                }

            }
            catch (Exception ex)
            {
                moLogger.Error("btnTest_Click: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }


            // Runs after the catch as well, so the cursor is reset even when the test throws.
            Cursor.Current = Cursors.Default;

            Logging.TraceLeaveMethods(this);
        }


        #endregion

    }
}
