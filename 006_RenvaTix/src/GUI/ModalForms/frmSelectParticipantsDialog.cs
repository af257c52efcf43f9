/*
 * Shows a modal multi-select list of the engine's active users and records the checked ones as a
 * login-to-display-name dictionary. A caller fills ParticipantsList first for preselection, then
 * calls ShowSelectDialog, which stores the engine and main form, builds the list and runs the
 * dialog. Each selection change rebuilds DictParticipants and switches the toggle button between
 * "all" and "none" labels. Form size and position are restored on setup and saved on closing.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using static PritaNex.Handler;
using RenviVik;
using AMEngine;
using auditDAO.Records;
using NLog;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmSelectParticipantsDialog
    {
        private AMEngine.Engine moAMEngine;

        private frmMain moFrmMain;

        /// <summary>
        /// Stays true while the list is being filled and preselected, so the selection and toggle
        /// handlers ignore the events those steps raise.
        /// </summary>
        private bool mbInitializing = true;

        public List<string> ParticipantsList = new List<string>();

        /// <summary>
        /// Kept index-aligned with the list box items, because FillListBox adds both in the same
        /// order; the selection handler uses a list index to look up the login here.
        /// </summary>
        public List<string> ParticipantLogins = new List<string>();

        /// <summary>
        /// Keyed by login, with the shown list text as value; rebuilt from scratch on every
        /// selection change.
        /// </summary>
        public Dictionary<string, string> DictParticipants = new Dictionary<string, string>();

        private readonly Logger moLogger = LogManager.GetCurrentClassLogger();

        public frmSelectParticipantsDialog()
            : base()
        {
            InitializeComponent();
            // Assigning through the property makes the setter detach and then reattach
            // btnDeselect_Click, so the designer-attached Click handler ends up attached once.
            this.btnAllNone = _btnAllNone;
            this.btnOk = _btnOk;
            this.btnCancel = _btnCancel;
            this._btnAllNone.Name = "btnAllNone";
            this._btnOk.Name = "btnOk";
            this._btnCancel.Name = "btnCancel";
        }

        /// <summary>
        /// The engine and main form must be set before SetupControls, which reads both; the result
        /// comes from the OK or Cancel button's DialogResult.
        /// </summary>
        public DialogResult ShowSelectDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain, Form poParentFrm)
        {
            Logging.TraceEnterMethods(this);
            Cursor.Current = Cursors.WaitCursor;
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            SetupControls();
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
            return this.ShowDialog(poParentFrm);
        }

        private void SetupControls()
        {
            Logging.TraceEnterMethods(this);

            moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);
            this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + LanguageHandler.AllText.Labels.T_SelectParticipants;
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);
            lblItem.ImageOptions.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size24x24);
            lblItem.Text = LanguageHandler.AllText.Labels.T_SelectParticipants;
            btnOk.Text = LanguageHandler.AllText.Labels.T_Accept;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            gpUser.Text = LanguageHandler.AllText.Labels.T_User;
            FillListBox();
            btnAllNone.Text = LanguageHandler.AllText.Labels.T_All;

            // For each preset entry, the first matching list index is selected, and the toggle
            // label becomes "none".
            foreach (var item in ParticipantsList)
            {
                for (var i = 0; i <= lbParticipants.Items.Count - 1; i++)
                {
                    if ((lbParticipants.GetItemText(i) ?? "") == (item ?? ""))
                    {
                        lbParticipants.SetSelected(i, true);
                        btnAllNone.Text = LanguageHandler.AllText.Labels.T_NoneMale;
                        break;
                    }
                }
            }

            mbInitializing = false;

            // Called once by hand after the flag clears, so DictParticipants and the button text
            // reflect the preselection made while events were ignored.
            lbEmployees_SelectedValueChanged(null, null);

            Logging.TraceLeaveMethods(this);
        }

        private void FillListBox()
        {
            Logging.TraceEnterMethods(this);
            foreach (UsersRecord activeUser in moAMEngine.DAOReadActiveUsers())
            {
                // A user with an empty Name is shown by WinLogin instead.
                lbParticipants.Items.Add(string.IsNullOrEmpty(activeUser.Name) ? activeUser.WinLogin : activeUser.Name);
                ParticipantLogins.Add(activeUser.WinLogin);
            }

            lbParticipants.UnSelectAll();
            Logging.TraceLeaveMethods(this);
        }

        private void frmSelectUsersDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Any error while saving form settings is logged and passed to the main form, and
                // the form still closes.
                moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
            }
            catch (Exception ex)
            {
                moLogger.Error("Formclosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }

            Logging.TraceLeaveMethods(this);
        }

        private void lbEmployees_SelectedValueChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (!mbInitializing)
                {
                    ParticipantsList.Clear();
                    DictParticipants.Clear();
                    if (lbParticipants.SelectedIndices.Count > 0)
                    {
                        foreach (int selectedIndex in (IEnumerable<int>)lbParticipants.SelectedIndices)
                        {
                            // A login that appears twice would make Add throw; the catch below
                            // logs it and hands it to the main form, leaving the dictionary partly
                            // filled.
                            DictParticipants.Add(ParticipantLogins[selectedIndex], lbParticipants.Items[selectedIndex].ToString());
                        }
                    }

                    if (DictParticipants.Count > 0)
                        btnAllNone.Text = LanguageHandler.AllText.Labels.T_NoneMale;
                    else
                        btnAllNone.Text = LanguageHandler.AllText.Labels.T_All;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("lbEmployees_SelectedValueChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }

            Logging.TraceLeaveMethods(this);
        }

        private void btnDeselect_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (!mbInitializing)
                {
                    // Toggles: with any selection it clears all, with none it selects every item;
                    // either change raises the selection event, which rebuilds the dictionary and
                    // the label.
                    if (lbParticipants.SelectedItems.Count > 0)
                        lbParticipants.UnSelectAll();
                    else
                        lbParticipants.SelectAll();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDeselect_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }

            Logging.TraceLeaveMethods(this);
        }
    }
}
