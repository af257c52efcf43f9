/*
 * Edits or shows a block of multi-line text in a modal window. The caller fills EditString, and
 * for display only makes txtString read-only before the form loads. Load copies the text into the
 * box and hides Cancel in the read-only case. The OK handler copies the text back and closes with
 * DialogResult.OK.
 */
using System;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Modal editor for a long, multi-line text (also used read-only to show a result log). Set
    /// EditString before showing it; it is written back only on OK.
    /// </summary>
    public partial class frmLongTextEdit : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private readonly frmMain moFrmMain;

        /// <summary>
        /// Stays as the caller left it after Cancel, or when the box is read-only.
        /// </summary>
        public string EditString;

        public frmLongTextEdit(Engine poAMEngine, frmMain poFrmMain)
        {
            moFrmMain = poFrmMain;
            InitializeComponent();
        }

        private void frmLongTextEdit_Load(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_OK;
                btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
                // A read-only text has nothing to take over: one button closes it.
                btnCancel.Visible = !txtString.ReadOnly;
                txtString.Text = EditString;
                // Setting the selection explicitly leaves the caret at the start with nothing
                // highlighted when the box first gets focus, so a first key press does not replace
                // the whole text.
                txtString.SelectionStart = 0;
                txtString.SelectionLength = 0;
            }
            catch (Exception ex)
            {
                moLogger.Error("Load: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// btnOK has no DialogResult in the designer, so this handler must set OK itself before
        /// Close, or the caller would not see OK.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (!txtString.ReadOnly)
                {
                    EditString = txtString.Text;
                }
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnOK_Click: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void txtString_KeyUp(object sender, KeyEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // KeyUp fires once the key is released, so the whole text is selected when A is
                // let go while Ctrl is still held.
                if (e.KeyCode == Keys.A && e.Control)
                {
                    txtString.SelectAll();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("txtString_KeyUp: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
