/*
 * Collects one effort figure in hours and a split flag for a set of variables through a modal
 * dialog. ShowEdit stores the engine and main form, fills every caption from the language texts,
 * loads the editor from the public fields and then blocks in ShowDialog. The FormClosing handler
 * copies the editor back into those same fields. The form must be opened through ShowEdit, because
 * the closing handler relies on moFrmMain being set there.
 */
using System;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Asks for the predicted effort in hours of the selected variables. With SplitEffort the
    /// caller divides Value over the variables, otherwise each variable gets the whole value.
    /// Value and SplitEffort are set before ShowEdit and read back after OK.
    /// </summary>
    public partial class frmEffortPrediction : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        private frmMain moFrmMain;

        /// <summary>
        /// ShowEdit loads this into diEffort, whose range the designer sets to 0 to 100000, and it
        /// is overwritten only when the dialog closes with OK.
        /// </summary>
        public double Value;
        public bool SplitEffort;

        public frmEffortPrediction()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The trace is closed before ShowDialog, so it covers only the setup and not the time the
        /// dialog stays open.
        /// </summary>
        public DialogResult ShowEdit(Engine poAMEngine, int piVariableCount, frmMain poFrmMain, IWin32Window poOwner)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            PritaNex.LanguageHandler.C_AllText loText = AppHandler.LanguageHandler.AllText;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loText.Labels.T_Estimation;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loText.Labels.T_PredictedEffort + " (" + piVariableCount + " " + loText.Labels.T_Variables + ")";
            lblEffort.Text = loText.Labels.T_EffortHours + ":";
            lblHint.Text = loText.Messages.Informations.T_PredictedEffortHint;
            chkSplitEffort.Text = string.Format("Auf {0} {1} aufteilen", piVariableCount, loText.Labels.T_Variables);
            // Splitting only means something for more than one variable.
            chkSplitEffort.Enabled = piVariableCount > 1;
            btnOK.Text = loText.Labels.T_OK;
            btnCancel.Text = loText.Labels.T_Cancel;
            diEffort.Value = Value;
            // A stored true is dropped for a single variable: with SplitEffort true and
            // piVariableCount 1, the box shows unchecked and disabled, and OK then writes
            // SplitEffort back as false.
            chkSplitEffort.Checked = SplitEffort && piVariableCount > 1;
            Logging.TraceLeaveMethods(this);
            return ShowDialog(poOwner);
        }

        private void frmEffortPrediction_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Only btnOK carries DialogResult.OK, so Cancel, Esc or the title-bar close leave
                // Value and SplitEffort as the caller set them.
                if (DialogResult == DialogResult.OK)
                {
                    Value = diEffort.Value;
                    SplitEffort = chkSplitEffort.Checked;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmEffortPrediction_FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
