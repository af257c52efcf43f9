/*
 * Edits the absence reasons that the engine stores, using a list view and an editor below it.
 * ShowDialog sets the localized texts, loads every reason through FillList, and then either
 * selects the requested item or clears the editor. Selecting one item copies its record into the
 * editor. Save creates or updates that record, reloads the list and reselects the record by ID.
 * Delete removes every selected record. moEditedRecord is the shared state that decides whether
 * Save creates or updates. Each handler logs its exceptions and passes them to the main form.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar;
using RenviVik;
using auditDAO.Records;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Lists the absence reasons of the resource planning with their colours and lets the user
    /// create, edit and delete them. The resource planning that opens it holds the planning lock.
    /// RecordEditedOrCreatedOrDeleted tells the caller to reload its reasons.
    /// </summary>
    public partial class frmAbsenceReasonsDialog : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;
        /// <summary>
        /// Both the engine and the main form are set only by the ShowDialog overload below, and
        /// every handler depends on them.
        /// </summary>
        private frmMain moFrmMain;
        /// <summary>
        /// The reason in the editor; null while a new one is entered.
        /// </summary>
        private AbsenceReasonsRecord moEditedRecord;

        /// <summary>
        /// Set to true after any successful create, update or delete, and never reset here, so it
        /// reports whether anything changed during the whole session.
        /// </summary>
        public bool RecordEditedOrCreatedOrDeleted;

        public frmAbsenceReasonsDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// piSelectedIndex selects the reason the caller has chosen (-1: none).
        /// </summary>
        public DialogResult ShowDialog(Engine poAMEngine, IWin32Window poOwner, frmMain poFrmMain, int piSelectedIndex)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = AppHandler.LanguageHandler.AllText.Labels;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loLabels.T_AbsenceReasons;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loLabels.T_AbsenceReasons;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("ressources", PritaNex.IconHandler.ImageSizes.Size24x24);
            chReason.Text = loLabels.T_AbsenceReason;
            chColor.Text = loLabels.T_Color;
            lblReason.Text = loLabels.T_AbsenceReason + ":";
            btnColor.Text = loLabels.T_Color + "...";
            btnNew.Text = loLabels.T_New;
            btnNew.Tooltip = loLabels.T_CreateAbsenceReason;
            btnDelete.Text = loLabels.T_Delete;
            btnDelete.Tooltip = loLabels.T_DeleteAbsenceReasons;
            btnApply.Text = loLabels.T_Save;
            btnClose.Text = loLabels.T_Close;
            // The list is filled before selecting because piSelectedIndex refers to the order of
            // the loaded items; with 3 items, an index of 5 falls through to StartNewReason.
            FillList();
            if (piSelectedIndex > -1 && piSelectedIndex < lvReasons.Items.Count)
            {
                // Selecting the item raises SelectedIndexChanged, which loads that record into the
                // editor.
                lvReasons.Items[piSelectedIndex].Selected = true;
            }
            else
            {
                StartNewReason();
            }
            Logging.TraceLeaveMethods(this);
            // Calls Form.ShowDialog(IWin32Window), so this blocks until the dialog closes.
            return ShowDialog(poOwner);
        }

        private void FillList()
        {
            Logging.TraceEnterMethods(this);
            lvReasons.BeginUpdate();
            lvReasons.Items.Clear();
            foreach (AbsenceReasonsRecord loRecord in moAMEngine.DAOReadAllAbsenceReasons())
            {
                // Tag keeps the record so that selection, delete and SelectRecord can read it
                // back. Turning off the item style lets the colour cell use its own BackColor.
                var loItem = new ListViewItem(loRecord.Reason) { Tag = loRecord, UseItemStyleForSubItems = false };
                // The colour is stored as an ARGB int; the empty sub-item only shows that colour.
                loItem.SubItems.Add("").BackColor = Color.FromArgb(loRecord.Color);
                lvReasons.Items.Add(loItem);
            }
            lvReasons.EndUpdate();
            Logging.TraceLeaveMethods(this);
        }

        private void StartNewReason()
        {
            moEditedRecord = null;
            lblEdit.Text = AppHandler.LanguageHandler.AllText.Labels.T_CreateAbsenceReason;
            txtReason.Text = "";
            // LightGray is what a new reason is saved with if the user never picks a colour,
            // because Save reads btnColor.BackColor.
            btnColor.BackColor = Color.LightGray;
            btnDelete.Enabled = false;
            btnApply.Enabled = false;
        }

        private void lvReasons_SelectedIndexChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // With zero or several items selected, the editor and moEditedRecord keep their
                // last content; only the Delete state follows the selection.
                if (lvReasons.SelectedItems.Count == 1)
                {
                    moEditedRecord = (AbsenceReasonsRecord)lvReasons.SelectedItems[0].Tag;
                    lblEdit.Text = AppHandler.LanguageHandler.AllText.Labels.T_EditAbsenceReason;
                    // Setting the text raises TextChanged, which enables Save, so Save is disabled
                    // again afterwards; swapping these lines would leave Save enabled for an
                    // unchanged record.
                    txtReason.Text = moEditedRecord.Reason;
                    btnColor.BackColor = Color.FromArgb(moEditedRecord.Color);
                    btnApply.Enabled = false;
                }
                btnDelete.Enabled = lvReasons.SelectedItems.Count > 0;
            }
            catch (Exception ex)
            {
                moLogger.Error("lvReasons_SelectedIndexChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void btnNew_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Clearing the selection raises SelectedIndexChanged with no items, which disables
                // Delete before the editor is reset.
                lvReasons.SelectedItems.Clear();
                StartNewReason();
                txtReason.Focus();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnNew_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void txtReason_TextChanged(object sender, EventArgs e)
        {
            // A name made only of whitespace cannot be saved.
            btnApply.Enabled = !string.IsNullOrWhiteSpace(txtReason.Text);
        }

        private void btnColor_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // The dialog opens on the current colour.
                using (var loColorDialog = new ColorDialog { Color = btnColor.BackColor, FullOpen = true })
                {
                    if (loColorDialog.ShowDialog(this) == DialogResult.OK)
                    {
                        btnColor.BackColor = loColorDialog.Color;
                        // A colour change alone enables Save, as long as a name is present.
                        btnApply.Enabled = !string.IsNullOrWhiteSpace(txtReason.Text);
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnColor_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void btnApply_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                bool lbIsNew = moEditedRecord == null;
                // The GUID is created here so that SelectRecord can find the new record after the
                // reload.
                AbsenceReasonsRecord loRecord = lbIsNew ? new AbsenceReasonsRecord { ID = Guid.NewGuid() } : moEditedRecord;
                loRecord.Reason = txtReason.Text.Trim();
                // ToArgb keeps the alpha channel; FillList turns it back with Color.FromArgb.
                loRecord.Color = btnColor.BackColor.ToArgb();
                loRecord.ModifyDate = DateTime.Now;
                loRecord.ModifiedBy = moAMEngine.CurrentWinUser;
                // The DAO methods take lists, so the single record is wrapped in a one-element
                // list.
                if (lbIsNew)
                {
                    moAMEngine.DAOCreateAbsenceReasons(new List<AbsenceReasonsRecord> { loRecord });
                }
                else
                {
                    moAMEngine.DAOUpdateAbsenceReasons(new List<AbsenceReasonsRecord> { loRecord });
                }
                RecordEditedOrCreatedOrDeleted = true;
                // The reload replaces every item with records read back from the engine. The
                // earlier moEditedRecord instance is no longer in the list until SelectRecord
                // selects the new copy and SelectedIndexChanged rebinds the editor.
                FillList();
                SelectRecord(loRecord.ID);
            }
            catch (Exception ex)
            {
                moLogger.Error("btnApply_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            // This runs after the try/catch, so the cursor is reset even when saving throws.
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // The count is checked first, so no question is shown when nothing is selected.
                if (lvReasons.SelectedItems.Count > 0 &&
                    MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedAbsenceReasonsYN, AppHandler.LanguageHandler.AllText.Labels.T_DeleteAbsenceReasons, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    var loRecords = new List<AbsenceReasonsRecord>();
                    // All selected records go to the engine in a single delete call.
                    foreach (ListViewItem loItem in lvReasons.SelectedItems)
                    {
                        loRecords.Add((AbsenceReasonsRecord)loItem.Tag);
                    }
                    moAMEngine.DAODeleteAbsenceReasons(loRecords);
                    RecordEditedOrCreatedOrDeleted = true;
                    FillList();
                    // The editor is reset because moEditedRecord may refer to a record that was
                    // just deleted.
                    StartNewReason();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDelete_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Finds the first item whose record has this ID, selects it and scrolls it into view; if
        /// none matches, nothing changes.
        /// </summary>
        private void SelectRecord(Guid poID)
        {
            foreach (ListViewItem loItem in lvReasons.Items)
            {
                if (((AbsenceReasonsRecord)loItem.Tag).ID == poID)
                {
                    loItem.Selected = true;
                    loItem.EnsureVisible();
                    return;
                }
            }
        }
    }
}
