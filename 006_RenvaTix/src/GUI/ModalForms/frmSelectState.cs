/*
 * Lets the user pick a state from the application's state list and writes the choice into
 * DBInfoRecord. ShowDialog fills the combo box with the non-empty names, preselects the state
 * DBInfoRecord already holds, and then opens modally. The OK button is enabled only while an item
 * is selected; it is set once before showing and again on every selection change. When the dialog
 * closes with OK, the closing handler copies the selected text into DBInfoRecord.State, so the
 * caller sets DBInfoRecord before ShowDialog and reads it afterwards.
 */
using System;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using auditDAO.Records;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Asks for the federal state once, when the database holds none yet; the holidays of the
    /// resource planning are computed for it. The chosen state is written into DBInfoRecord and the
    /// caller stores the record.
    /// </summary>
    public partial class frmSelectState : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        private frmMain moFrmMain;

        /// <summary>
        /// Set by the caller before ShowDialog. It must not be null when the dialog closes with OK,
        /// because the closing handler writes State into it.
        /// </summary>
        public DatabaseInfoRecord DBInfoRecord;

        public frmSelectState()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Use this overload rather than the plain ShowDialog: it stores the engine and the main
        /// form, and the event handlers rely on them for error handling.
        /// </summary>
        public DialogResult ShowDialog(IWin32Window poOwner, frmMain poFrmMain, Engine poAMEngine)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + AppHandler.LanguageHandler.AllText.Labels.T_State;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = AppHandler.LanguageHandler.AllText.Messages.Informations.T_ChooseState;
            lblState.Text = AppHandler.LanguageHandler.AllText.Labels.T_State + ":";
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_OK;
            btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
            // Clearing first means that calling ShowDialog again on the same instance does not
            // list every state twice.
            cboState.Items.Clear();
            foreach (string lsState in moAMEngine.AppHandler.GetStateList())
            {
                // The empty first entry of the list is no state to choose.
                if (!string.IsNullOrEmpty(lsState))
                {
                    cboState.Items.Add(lsState);
                }
            }
            if (DBInfoRecord != null && !string.IsNullOrEmpty(DBInfoRecord.State))
            {
                // If the stored state is not among the listed names, this leaves the selection
                // empty, and the user has to choose.
                cboState.SelectedItem = DBInfoRecord.State;
            }
            // This covers the case with no preselection, where no SelectedIndexChanged was raised.
            btnOK.Enabled = cboState.SelectedItem != null;
            Logging.TraceLeaveMethods(this);
            return ShowDialog(poOwner);
        }

        private void cboState_SelectedIndexChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                btnOK.Enabled = cboState.SelectedItem != null;
            }
            catch (Exception ex)
            {
                moLogger.Error("cboState_SelectedIndexChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmSelectState_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Only OK writes the record; Cancel or closing the window leaves
                // DBInfoRecord.State as it was.
                if (DialogResult == DialogResult.OK)
                {
                    DBInfoRecord.State = cboState.SelectedItem.ToString();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmSelectState_FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
