/*
 * Modal dialog that edits the appointment label record the caller puts in AptLabel before calling
 * ShowDialogEdit. ShowDialogEdit stores the engine and main form, copies the record into the
 * controls, localizes the texts, then clears the change flag and disables OK before showing the
 * form modally. Each edit handler sets mbRecordChanged and enables OK. On closing, a cancel with
 * pending edits asks for confirmation and may keep the dialog open, any other close with edits
 * writes the control values back into AptLabel, and a close without edits is turned into Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using RenviVik;
using AMEngine;

using PritaNex;

using AMEngine.Helper;

using NLog;

namespace RenvaTix.GUI.ModalForms
{
    using static PritaNex.Handler;
    public partial class frmAppointmentLabelCUDialog : Form
    {
        /// <summary>
        /// Used only in the catch blocks, next to the main form's exception handler.
        /// </summary>
        private readonly NLog.Logger moLogger = 
            NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Edited in place: the dialog never saves it, it only writes the control values back on a
        /// non-cancel close with changes. If null, the controls keep their designer defaults and
        /// nothing is written back.
        /// </summary>
        public auditDAO.Records.AppointmentLabelsRecord AptLabel = null;

        /// <summary>
        /// Set only by ShowDialogEdit, so SetupControls, FormClosing and the error paths need that
        /// call to come first.
        /// </summary>
        private AMEngine.Engine moAMEngine = null;
        private frmMain moFrmMain = null;

        /// <summary>
        /// Tracks whether any control was edited after the dialog was filled; it decides between
        /// confirm, write back and forced Cancel on closing.
        /// </summary>
        private bool mbRecordChanged = false;

        public frmAppointmentLabelCUDialog()
        {
            InitializeComponent();
        }

        #region "Setup der Controlls"

        /// <summary>
        /// Replaces the designer's percent-prefixed placeholder texts and images with localized
        /// labels and engine icons. It reads moAMEngine, so it only works after ShowDialogEdit has
        /// stored the engine.
        /// </summary>
        public void SetupControls()
        {
            Logging.TraceEnterMethods(this, "");

            // Items
            this.lblItem.Text = LanguageHandler.AllText.Labels.T_EditAppointmentLabel;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage(
                "edit_brush", 
                IconHandler.ImageSizes.Size24x24
            );

            // Icon
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon(
                "application", 
                IconHandler.ImageSizes.Size16x16
            );

            // Text
            this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + lblItem.Text;

            btnColor.Image = moAMEngine.AppHandler.IconHandler.GetImage(
                "colors",
                IconHandler.ImageSizes.Size16x16
            );
            btnColor.Tooltip = LanguageHandler.AllText.Labels.T_ChooseColor;
            btnSystemColor.Text = LanguageHandler.AllText.Labels.T_SystemColor;

            // Runs after ShowDialogEdit set T_Close, so the cancel button ends up showing
            // T_Cancel.
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;

            this.lblLabel.Text = LanguageHandler.AllText.Labels.T_Label + ":";
            this.lblFarbe.Text = LanguageHandler.AllText.Labels.T_Color + ":";
            lblDefault.Text = LanguageHandler.AllText.Labels.T_Default + ":";
            lblShowInListbox.Text = LanguageHandler.AllText.Labels.T_ShowInListbox + ":";

            Logging.TraceLeaveMethods(this, "");
        }

        #endregion

        #region "Showdialog"

        /// <summary>
        /// Call after setting AptLabel; the returned result is OK only if the closing handler did
        /// not turn it into Cancel.
        /// </summary>
        public DialogResult ShowDialogEdit(
            AMEngine.Engine poAMEngine,
            System.Windows.Forms.Form poFrmParent,
            frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this, "");

            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;

            btnOK.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Save;
            btnCancel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;

            if (AptLabel != null)
            {
                // Assigning the text and check states fires the change handlers, which set
                // mbRecordChanged and enable OK.
                txtName.Text = AptLabel.Name;
                txtUserColor.BackColor = System.Drawing.Color.FromArgb(AptLabel.UserColor);
                chkDefault.Checked = AptLabel.DefaultLabel;
                chkInListbox.Checked = AptLabel.ShowInListBox;
            }

            // Setup der Controlls
            SetupControls();

            // Undoes the flag and button state raised by filling the controls above, so an
            // untouched dialog counts as unchanged.
            btnOK.Enabled = false;
            mbRecordChanged = false;

            Logging.TraceLeaveMethods(this, "");
            return this.ShowDialog(poFrmParent);
        }

        #endregion

        #region "Events"

        #region "Main Events"

        private void frmAppointmentLabelCUDialog_FormClosing(
            object sender,
            System.Windows.Forms.FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Cancel comes from the cancel button, the Esc key via CancelButton, or the close
                // box.
                if (this.DialogResult == System.Windows.Forms.DialogResult.Cancel && 
                    mbRecordChanged)
                {
                    if (moFrmMain.YesNoMsg(
                        this, 
                        PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_CancelEditYN
                    ) == System.Windows.Forms.DialogResult.No)
                    {
                        // Keeps the dialog open with the edits still in the controls.
                        e.Cancel = true;
                        return;
                    }
                }
                else if (mbRecordChanged)
                {
                    if (AptLabel != null)
                    {
                        AptLabel.Name = txtName.Text;
                        // The colour is stored as a 32-bit ARGB integer; ToArgb here and FromArgb
                        // on loading convert between the two.
                        AptLabel.UserColor = txtUserColor.BackColor.ToArgb();
                        AptLabel.ModifiedBy = moAMEngine.CurrentWinUser;
                        AptLabel.ShowInListBox = chkInListbox.Checked;
                        AptLabel.DefaultLabel = chkDefault.Checked;
                    }
                }
                else
                {
                    // Nothing was edited, so even a close with OK is reported as Cancel and the
                    // caller has nothing to store.
                    this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void frmAppointmentLabelCUDialog_Shown(
            object sender, 
            EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Puts the cursor into the name field once the form is visible.
                GUIFunctions.SetFocus(txtName, false);
            }
            catch (Exception ex)
            {
                moLogger.Error("frmAbsenceReasonCUDialog_Shown: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion

        private void btnColor_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Opens with the custom colours kept in the application settings and the label's
                // current colour preselected.
                ColorDialog dialog = new ColorDialog
                {
                    CustomColors = RenvaTix.Properties.Settings.Default.CustomColors,
                    Color = txtUserColor.BackColor
                };

                DialogResult result = dialog.ShowDialog();
                if (result == DialogResult.OK)
                {
                    this.txtUserColor.BackColor = dialog.Color;
                    // Keeps any custom colours the user defined so the next colour dialog offers
                    // them again.
                    RenvaTix.Properties.Settings.Default.CustomColors = dialog.CustomColors;
                    mbRecordChanged = true;
                    btnOK.Enabled = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnColor_Click: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void txtName_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                mbRecordChanged = true;
                btnOK.Enabled = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtName_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Checking the default box also checks the list-box box, which fires
        /// chkInListbox_CheckedChanged in turn.
        /// </summary>
        private void chkDefault_CheckedChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                mbRecordChanged = true;
                btnOK.Enabled = true;
                if (chkDefault.Checked)
                {
                    chkInListbox.Checked = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("chkDefault_CheckedChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// While the label is the default, unchecking the list-box box is undone at once, so a
        /// default label stays shown in the list box. Setting it back to true fires this handler
        /// again, but the second run leaves the state unchanged.
        /// </summary>
        private void chkInListbox_CheckedChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                mbRecordChanged = true;
                btnOK.Enabled = true;
                if (chkDefault.Checked)
                {
                    chkInListbox.Checked = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("chkInListbox_CheckedChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void btnSystemColor_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Comparing ARGB integers means clicking when the colour already equals the system
                // colour marks nothing as changed.
                if (txtUserColor.BackColor.ToArgb() != AptLabel.SystemColor)
                {
                    txtUserColor.BackColor = System.Drawing.Color.FromArgb(AptLabel.SystemColor);
                    mbRecordChanged = true;
                    btnOK.Enabled = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnSystemColor_Click: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion
    }
}
