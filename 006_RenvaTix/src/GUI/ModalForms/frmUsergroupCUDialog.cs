/*
 * A modal dialog for creating or editing a user group's name, description and member list. The
 * caller opens it through ShowDialogCreate or ShowDialogEdit. Each of those stores the engine and
 * main form, sets the labels and then calls SetupControls, which fills both list boxes through
 * FillListboxesFromDB and resets the change flags. While the dialog is open, users move between
 * the left list (not in the group) and the right list (in the group); every edit or move sets a
 * change flag and enables OK. On closing, FormClosing checks a changed name against existing
 * groups, logins and user names, rebuilds loUsergroupUserList from the right list, and copies the
 * name and description into public fields for the caller. In edit mode a record lock is taken at
 * open, refreshed by a timer, and released once closing goes ahead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using auditDAO.Records;
using PritaNex;
using RenviVik;
using AMEngine;
using AMEngine.Helper;
using NLog;
using Timer = System.Windows.Forms.Timer;

namespace RenvaTix.GUI.ModalForms
{
    using static PritaNex.Handler;
    public partial class frmUsergroupCUDialog
    {
        private Timer _moLockTimer;
        /// <summary>
        /// The setter unhooks Tick from the old timer before hooking the new one. Assigning null,
        /// as the constructor and FormClosing do, leaves no timer refreshing the lock. Synchronized
        /// locks on the form instance for get and set.
        /// </summary>
        private Timer moLockTimer
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _moLockTimer;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick -= moLockTimer_Tick;
                }

                _moLockTimer = value;
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick += moLockTimer_Tick;
                }
            }
        }

        /// <summary>
        /// This is both input and output. SetupControls reads it to prefill the name, and an
        /// accepted OK close overwrites it with the trimmed name.
        /// </summary>
        public string UsergroupName = null;
        public string UsergroupDescription = null;
        /// <summary>
        /// The TextChanged handler sets this to true, but FormClosing recomputes it by comparing
        /// with msPrevUsergroupname. Typing a name and then restoring the original therefore counts
        /// as unchanged.
        /// </summary>
        public bool UsergroupNameChanged = false;
        public bool UsergroupDescChanged = false;
        /// <summary>
        /// Only AddUserToGroup and RemoveUserFromGroup set this to true, and SetupControls clears
        /// it. The caller can read it through the property below.
        /// </summary>
        private bool _UsergroupUserChanged = false;
        public bool UsergroupUserChanged
        {
            get { return _UsergroupUserChanged; }
        }
        /// <summary>
        /// In edit mode this is loaded from the database. If members were moved, FormClosing
        /// replaces it with one record per right-list user. If nothing was moved, it keeps the
        /// loaded records, or stays empty when creating.
        /// </summary>
        public List<UsergroupUserRecord> loUsergroupUserList = new List<UsergroupUserRecord>();
        private frmMain moFrmMain;
        private Engine moAMEngine;
        /// <summary>
        /// Only ShowDialogEdit sets this. It controls whether members are loaded, whether an
        /// unchanged close becomes Cancel, and whether the lock is released.
        /// </summary>
        private bool mbEditMode = false;
        /// <summary>
        /// This stays null when creating, so the membership records built at closing then carry no
        /// idUsergroup.
        /// </summary>
        private UsergroupsRecord moUserGroup;
        /// <summary>
        /// This is the baseline for detecting a name change. It also lets the name check accept a
        /// hit whose name or login equals this value. For example, an unchanged group name finds
        /// its own record and is not reported.
        /// </summary>
        private string msPrevUsergroupname = string.Empty;
        private string msMsgBoxTitle = "";

        private readonly Logger moLogger = LogManager.GetCurrentClassLogger();

        public frmUsergroupCUDialog()
        {
            // At this point there is no previous timer, so the setter only stores null.
            moLockTimer = null;
            InitializeComponent();
        }

        /// <summary>
        /// This reads moAMEngine, so ShowDialogCreate or ShowDialogEdit must assign it first.
        /// </summary>
        private void SetupControls()
        {
            Logging.TraceEnterMethods(this,"");
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + @" - " + msMsgBoxTitle;
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", IconHandler.ImageSizes.Size16x16);

            lblItem.Text = msMsgBoxTitle;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            lblName.Text = LanguageHandler.AllText.Labels.T_Name + @":";
            lblDescription.Text = LanguageHandler.AllText.Labels.T_Description + @":";
            // When no name is passed in, the default name is shown and msPrevUsergroupname stays
            // empty here. ShowDialogCreate sets the baseline afterwards, once the number suffix
            // has been added.
            if (!string.IsNullOrEmpty(UsergroupName))
            {
                txtName.Text = UsergroupName;
                msPrevUsergroupname = UsergroupName;
            }
            else
            {
                txtName.Text = LanguageHandler.AllText.Specials.T_NewUsergroupDefaultName;
            }

            txtDescription.Text = UsergroupDescription;

            FillListboxesFromDB();

            // Setting txtName.Text and txtDescription.Text above fires both TextChanged handlers,
            // which set these flags and enable OK. They are cleared here so that prefilled values
            // do not count as user edits.
            UsergroupNameChanged = false;
            UsergroupDescChanged = false;
            _UsergroupUserChanged = false;

            gpUsers.Text = LanguageHandler.AllText.Labels.T_ContainsNot;
            gpUsergroupUsers.Text = LanguageHandler.AllText.Labels.T_Contains;

            btnAdd2Group.Tooltip = LanguageHandler.AllText.ToolTips.T_AddUser2Group;
            btnRemoveFromGroup.Tooltip = LanguageHandler.AllText.ToolTips.T_RemoveUserFromGroup;

            txtName.Focus();
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// The right list is filled first, in edit mode only, because the left list is built by
        /// leaving out anyone already on the right.
        /// </summary>
        private void FillListboxesFromDB()
        {
            Logging.TraceEnterMethods(this, "");
            if (mbEditMode)
            {
                loUsergroupUserList = moAMEngine.DAOReadUsergroupUsers(moUserGroup.ID);
                lbUsersInGroup.BeginUpdate();
                // Members whose user record cannot be read are skipped. Inactive users appear as
                // *Name*, and RemoveUserFromGroup relies on that trailing asterisk.
                foreach (UsergroupUserRecord loUsergroupuserRecord in loUsergroupUserList)
                {
                    UsersRecord loUser = moAMEngine.DAOReadUser(loUsergroupuserRecord.idUser);
                    if (loUser != null)
                    {
                        var loItem = loUser.Active ? new ListBoxItem { Text = loUser.Name, Tag = loUser } : new ListBoxItem { Text = string.Format("*{0}*", loUser.Name), Tag = loUser };
                        loItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("user");
                        lbUsersInGroup.Items.Add(loItem);
                    }
                }
                lbUsersInGroup.Items.Sort();
                lbUsersInGroup.EndUpdate();
            }

            lbUsers.BeginUpdate();
            // Only active users are offered on the left. For example, if the group holds A
            // (active) and B (inactive), and the users are A, B and C (all active), the right list
            // shows "A" and "*B*" and the left list shows only "C".
            foreach (UsersRecord loUser in moAMEngine.DAOReadAllUsers())
            {
                if (loUser.Active)
                {
                    bool lbInsert = true;
                    var loItem = new ListBoxItem { Text = loUser.Name, Tag = loUser };
                    loItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("user");
                    if (lbUsersInGroup.Items.Count > 0)
                    {
                        // Each candidate is compared by ID against every item on the right, and
                        // any match keeps it off the left list.
                        foreach (ListBoxItem loItemSearch in lbUsersInGroup.Items)
                        {
                            if (((UsersRecord)loItemSearch.Tag).ID.Equals(((UsersRecord)loItem.Tag).ID))
                            {
                                lbInsert = false;
                            }
                        }
                    }
                    if (lbInsert)
                    {
                        lbUsers.Items.Add(loItem);
                    }
                }
            }
            lbUsers.Items.Sort();
            lbUsers.EndUpdate();
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Create mode leaves mbEditMode false and moUserGroup null, so no lock or timer is used.
        /// </summary>
        public DialogResult ShowDialogCreate(Engine poAMEngine, int piNextNewUserGroupCount, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this,"");
            Cursor.Current = Cursors.WaitCursor;

            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            btnOK.Text = LanguageHandler.AllText.Labels.T_CreateUC;
            msMsgBoxTitle = LanguageHandler.AllText.Labels.T_CreateUsergroup;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("usergroup_add", IconHandler.ImageSizes.Size32x32);
            SetupControls();
            // A positive count appends a number to the default name. For example, a count of 2
            // gives the default name followed by " (2)". Zero or a negative count leaves the name
            // as it is.
            if (piNextNewUserGroupCount > 0)
            {
                txtName.Text += " (" + piNextNewUserGroupCount + ")";
            }
            // The baseline is set after the suffix is added, so closing with the suggested name
            // counts as an unchanged name.
            msPrevUsergroupname = txtName.Text;
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
            // The main form is passed as owner. The result is what FormClosing leaves in
            // DialogResult.
            return ShowDialog(moFrmMain);
        }

        public DialogResult ShowDialogEdit(Engine poAMEngine, UsergroupsRecord poRecord, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this,"");
            Cursor.Current = Cursors.WaitCursor;

            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;

            // set a lock
            moAMEngine.StartOrRefreshLock(Engine.LockTarget.Usergroup, poRecord.ID, moFrmMain.RecordLockDuration, string.Empty);
            // This Windows Forms timer ticks on the UI thread once the dialog's message loop runs.
            // By then moUserGroup, which moLockTimer_Tick reads, has been set.
            moLockTimer = new Timer { Interval = moFrmMain.RecordLockTimerInterval };
            moLockTimer.Start();

            // Both of these must be set before SetupControls, because FillListboxesFromDB reads
            // them to load the current members.
            moUserGroup = poRecord;
            mbEditMode = true;

            btnOK.Text = LanguageHandler.AllText.Labels.T_Save;
            msMsgBoxTitle = LanguageHandler.AllText.Labels.T_EditUsergroup;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("usergroup_edit", IconHandler.ImageSizes.Size32x32);
            SetupControls();
            // This comes after SetupControls because that method, and the TextChanged handlers it
            // triggers, set the Cancel label and enable OK. Edit mode starts with Close and a
            // disabled OK until something changes.
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Close;
            btnOK.Enabled = false;
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
            return ShowDialog(moFrmMain);
        }

        /// <summary>
        /// Any path that sets e.Cancel returns early and skips the timer stop and the unlock at the
        /// end, so the lock stays held while the dialog remains open.
        /// </summary>
        private void frmUsergroupCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                UsergroupNameChanged = (txtName.Text != msPrevUsergroupname);
                // The Cancel button and the window's close box both end up here. If anything
                // changed, the user is asked to confirm, and answering No keeps the dialog open.
                if ((DialogResult == DialogResult.Cancel) && (UsergroupNameChanged | UsergroupDescChanged | UsergroupUserChanged))
                {
                    if (MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    {
                        e.Cancel = true;
                        return;
                    }
                }
                else
                {
                    // A changed name is checked three ways: against group names, against user
                    // logins (via DAOReadUser) and against user names. A hit is ignored only when
                    // its name or login equals the previous group name.
                    if (UsergroupNameChanged)
                    {
                        bool lbFound = false;
                        if (string.IsNullOrEmpty(txtName.Text))
                        {
                            MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            lbFound = true;
                        }
                        else
                        {
                            UsergroupsRecord loGroupRecord = moAMEngine.DAOReadUsergroup(txtName.Text);
                            if (loGroupRecord != null)
                            {
                                if ((loGroupRecord.Name ?? "") != msPrevUsergroupname)
                                {
                                    MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Informations.T_UserGroupNameExists, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    lbFound = true;
                                }
                            }
                            UsersRecord tempUser = moAMEngine.DAOReadUser(txtName.Text.Trim());
                            if (tempUser != null)
                            {
                                if ((tempUser.WinLogin ?? "") != msPrevUsergroupname)
                                {
                                    MessageBoxEx.Show(this, string.Format(LanguageHandler.AllText.Messages.Informations.T1_WinLoginExistsForUser, tempUser.Name), msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    lbFound = true;
                                }
                            }
                            tempUser = moAMEngine.DAOReadUserByName(txtName.Text.Trim());
                            if (tempUser != null)
                            {
                                if ((tempUser.Name ?? "") != msPrevUsergroupname)
                                {
                                    MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Informations.T_UsernameExists, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    lbFound = true;
                                }
                            }
                        }
                        // The name is restored before UsergroupNameChanged is cleared. Setting
                        // txtName.Text fires TextChanged, which would otherwise set the flag back
                        // to true. When there is no previous name, the typed text is left in
                        // place.
                        if (lbFound)
                        {
                            if (!string.IsNullOrWhiteSpace(msPrevUsergroupname))
                            {
                                txtName.Text = msPrevUsergroupname;
                                UsergroupName = msPrevUsergroupname;
                                UsergroupNameChanged = false;
                            }
                            txtName.Focus();
                            e.Cancel = true;
                            return;
                        }
                    }

                    // Each member gets a fresh Guid. An empty right list leaves the list empty,
                    // which the caller receives as a group with no members.
                    if (UsergroupUserChanged)
                    {
                        loUsergroupUserList.Clear();
                        if (lbUsersInGroup.Items.Count > 0)
                        {
                            foreach (ListBoxItem loUsergroupItem in lbUsersInGroup.Items)
                            {
                                if (moUserGroup == null)
                                {
                                    loUsergroupUserList.Add(new UsergroupUserRecord { ID = Guid.NewGuid(), idUser = ((UsersRecord)loUsergroupItem.Tag).ID });
                                }
                                else
                                {
                                    loUsergroupUserList.Add(new UsergroupUserRecord { ID = Guid.NewGuid(), idUser = ((UsersRecord)loUsergroupItem.Tag).ID, idUsergroup = moUserGroup.ID });
                                }
                            }
                        }
                    }
                    else
                    {
                        // Only edit mode is affected. An unchanged create still closes with OK, so
                        // the caller adds the group.
                        if (!UsergroupNameChanged && !UsergroupDescChanged && mbEditMode)
                        {
                            DialogResult = DialogResult.Cancel; //Workaround - wenn beim Editieren nichts geändert wird, dann einen Cancel erzeugen
                        }
                    }

                    // The name is trimmed but the description is passed on as typed.
                    UsergroupName = txtName.Text.Trim();
                    UsergroupDescription = txtDescription.Text;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this, "");
            }
            // This runs only when closing goes ahead. Setting the property to null also detaches
            // the Tick handler.
            if (moLockTimer != null)
            {
                moLockTimer.Stop();
                moLockTimer.Dispose();
            }
            moLockTimer = null;
            // moUserGroup is set only in edit mode, which is why the unlock is gated on
            // mbEditMode.
            if (mbEditMode)
            {
                moAMEngine.UnLock(Engine.LockTarget.Usergroup, moUserGroup.ID);
            }
        }

        /// <summary>
        /// This also fires for text set by code, such as in SetupControls, in ShowDialogCreate's
        /// suffix and in FormClosing's revert. The flags are reset or recomputed in those places.
        /// </summary>
        private void txtName_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                UsergroupNameChanged = true;
                btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtName_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Pressing in the left list arms only Add and resets the right list's selection, so the
        /// buttons act on one list at a time. If the press selected nothing, lbUsers_MouseUp then
        /// disables both buttons.
        /// </summary>
        private void lbUsers_MouseDown(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                btnRemoveFromGroup.Enabled = false;
                btnAdd2Group.Enabled = true;
                lbUsersInGroup.SetSelected(-1, false);
            }
            catch (Exception ex)
            {
                moLogger.Error("lbUsers_MouseDown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// This mirrors lbUsers_MouseDown: it arms only Remove and resets the left list's
        /// selection.
        /// </summary>
        private void lbUsersInGroup_MouseDown(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                btnAdd2Group.Enabled = false;
                btnRemoveFromGroup.Enabled = true;
                lbUsers.SetSelected(-1, false);
            }
            catch (Exception ex)
            {
                moLogger.Error("llbUsersInGroup_MouseDown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// This runs after every move, so a new selection and a mouse press are needed before the
        /// next add or remove.
        /// </summary>
        private void DisableAddRemoveButtons()
        {
            Logging.TraceEnterMethods(this,"");
            lbUsers.SetSelected(-1, false);
            lbUsersInGroup.SetSelected(-1, false);
            btnRemoveFromGroup.Enabled = false;
            btnAdd2Group.Enabled = false;
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// The selection is copied with ToList so that removing items does not change the
        /// collection being looped over. Items are deselected before any move, so they do not
        /// arrive selected in the other list.
        /// </summary>
        private void RemoveUserFromGroup()
        {
            Logging.TraceEnterMethods(this,"");
            lbUsersInGroup.BeginUpdate();
            lbUsers.BeginUpdate();
            foreach (var loItem in lbUsersInGroup.SelectedItems.ToList()) //die ListBox verhindert, dass man collection.RemoveRange machen kann
            {
                lbUsersInGroup.Items.Remove(loItem);
                loItem.SetIsSelected(false, eEventSource.Code);
                // Inactive users, shown as *Name*, leave the right list but are not put back on
                // the left. This matches FillListboxesFromDB, which lists only active users there.
                if (!loItem.Text.EndsWith("*"))
                {
                    lbUsers.Items.Add(loItem); //nicht inaktive wieder links einfügen
                }
            }
            lbUsers.Items.Sort();
            lbUsers.EndUpdate();
            lbUsersInGroup.EndUpdate();
            // The flag is set and OK is enabled even when nothing was selected and the loop moved
            // no item.
            _UsergroupUserChanged = true;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            btnOK.Enabled = true;
            DisableAddRemoveButtons();
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// This mirrors RemoveUserFromGroup, except that every moved item goes to the right list,
        /// since the left list holds only active users.
        /// </summary>
        private void AddUserToGroup()
        {
            Logging.TraceEnterMethods(this,"");
            lbUsers.BeginUpdate();
            lbUsersInGroup.BeginUpdate();
            foreach (var loItem in lbUsers.SelectedItems.ToList()) //die ListBox verhindert, dass man collection.RemoveRange machen kann
            {
                lbUsers.Items.Remove(loItem);
                loItem.SetIsSelected(false, eEventSource.Code);
                lbUsersInGroup.Items.Add(loItem); //rechts einfügen
            }
            lbUsersInGroup.Items.Sort();
            lbUsersInGroup.EndUpdate();
            lbUsers.EndUpdate();
            _UsergroupUserChanged = true;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            btnOK.Enabled = true;
            DisableAddRemoveButtons();
            Logging.TraceLeaveMethods(this, "");
        }

        private void btnRemoveFromGroup_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                RemoveUserFromGroup();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnRemoveFromGroup_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void btnAdd2Group_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                AddUserToGroup();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnAdd2Group_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// A double-click adds all selected left-list users, the same as the Add button.
        /// </summary>
        private void lbUsers_ItemdDoubleClick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                AddUserToGroup();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnAdd2Group_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// A double-click removes all selected right-list users, the same as the Remove button.
        /// </summary>
        private void lbUsersInGroup_ItemDoubleClick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                RemoveUserFromGroup();
            }
            catch (Exception ex)
            {
                moLogger.Error("lbUsersInGroup_ItemDoubleClick: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// This runs after MouseDown. If the press ended with no selection, such as a click on
        /// empty space, both buttons are disabled again.
        /// </summary>
        private void lbUsers_MouseUp(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                if (lbUsers.SelectedItems.Count == 0)
                {
                    DisableAddRemoveButtons();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("lbUsers_MouseUp: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void lbUsersInGroup_MouseUp(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                if (lbUsersInGroup.SelectedItems.Count == 0)
                {
                    DisableAddRemoveButtons();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("lbUsersInGroup_MouseUp: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Unlike the name, this flag is never recomputed at closing, so any typing counts as a
        /// change. The text is also copied to UsergroupDescription as it is typed.
        /// </summary>
        private void txtDescription_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                UsergroupDescChanged = true;
                UsergroupDescription = txtDescription.Text;
                btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
                btnOK.Enabled = true;
            }
            catch (Exception ex)
            {
                moLogger.Error("txtDescription_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void frmUsergroupCUDialog_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                // In edit mode the description gets focus, since the name already exists. In
                // create mode the name gets focus so the default can be overwritten.
                if (mbEditMode) GUIFunctions.SetFocus(txtDescription); else GUIFunctions.SetFocus(txtName);
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// The timer exists only in edit mode, so moUserGroup is set. Each tick renews the lock for
        /// another RecordLockDuration.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this,"");
            try
            {
                 moAMEngine.StartOrRefreshLock(Engine.LockTarget.Usergroup, moUserGroup.ID, moFrmMain.RecordLockDuration, string.Empty);
            }
            catch (Exception ex)
            {
                // The timer is stopped on failure so the same error is not reported on every tick.
                // After that the lock is no longer renewed while the dialog stays open.
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// The button's DialogResult of OK closes the form. All checks and the copying of results
        /// happen in frmUsergroupCUDialog_FormClosing.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {

        }
    }
}
