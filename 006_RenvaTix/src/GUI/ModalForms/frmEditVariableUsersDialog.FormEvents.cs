/*
 * Removes user and group assignments from tree rows, sets predicted efforts, handles tree expand
 * and collapse, and applies pending changes when the dialog closes. Removal starts in the button
 * or context handlers, which loop over the selected tree nodes and call RemovePermissions for
 * PermissionAction rows. That method edits the action's Permissions list and adjusts the shared
 * per-user and per-group permission counters and effort totals. It then rewrites the row's
 * semicolon-separated user column through FillUsersAndGroupsPermissionCol, which also rebuilds
 * each ancestor's column. Edits set mbFormValuesChanged, and the closing handler applies changes
 * only when that flag is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using AMEngine;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Merge.Actions;
using AuditData.Permissions;
using AuditData;
using auditDAO.Records;
using PritaNex;
using NLog;
using RenviVik;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmEditVariableUsersDialog : Form
    {
        #region Substitute Methods
        /// <summary>
        /// Removes assignments from one PermissionAction row: a null poRecord removes every name in
        /// the row's column, while a group or user record removes only that entry.
        /// mDictUserAndGroupsPermissionCounter counts permissions per user or group ID, and when a
        /// count reaches 0 the matching effort total is set to 0.0 instead of being decremented, so
        /// no rounding residue remains.
        /// </summary>
        private void RemovePermissions(Node poNode, Record poRecord)
        {
            Logging.TraceEnterMethods(this);
            // Hidden nodes keep their permissions untouched.
            if (!poNode.Visible)
                return;
            if (poNode.Tag is PermissionAction)
            {
                List<string> lsUsersAndGroupsAssigned = new List<string>();
                // The column holds names joined by "; ", as written by
                // FillUsersAndGroupsPermissionCol. For example "A; B" becomes ["A", "B"], a single
                // "A" becomes ["A"], and a blank cell gives an empty list.
                string lsUsersAndGroups = poNode.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text;
                if (lsUsersAndGroups.IndexOf(";") > -1)
                    lsUsersAndGroupsAssigned = lsUsersAndGroups.Split(new string[] { "; " },  StringSplitOptions.None).ToList();
                else if (!string.IsNullOrWhiteSpace(lsUsersAndGroups))
                    lsUsersAndGroupsAssigned.Add(lsUsersAndGroups);

                List<Guid> lsUserToBeRemoved = new List<Guid>();
                List<UsergroupsRecord> lsUserGroupToBeRemoved = new List<UsergroupsRecord>();

                // Each name is matched to a group first, then to a user. lsUserGroupToBeRemoved
                // ends up with every group shown in the row and lsUserToBeRemoved with every
                // directly listed user; later steps use them to skip users already handled and to
                // keep counters of users another listed group still covers.
                foreach (string lsName in lsUsersAndGroupsAssigned)
                {
                    if (mDictUsergroups.Values.Any(f => (f.Name ?? "") == (lsName ?? "")))
                        lsUserGroupToBeRemoved.Add(mDictUsergroups.Values.First(f => (f.Name ?? "") == (lsName ?? "")));
                    else if (mDictUsers.Values.Any(f => (f.Name ?? "") == (lsName ?? "")))
                        lsUserToBeRemoved.Add(mDictUsers.Values.First(f => (f.Name ?? "") == (lsName ?? "")).ID);
                }

                PermissionAction poAction = (PermissionAction)poNode.Tag;
                // The effort per variable comes from the Item of the BaseAction stored in the
                // predicted-effort cell's Tag; this is the amount each removal subtracts from a
                // total.
                double lPredictedEffort = ((BaseClassVariableItem)((BaseAction)poNode.Cells[(int)eTreeColNumbers.PREDICTEDEFFORTS].Tag).Item).PredictedEffortHours;

                if (poRecord is null)
                {
                    // Remove all permissions.
                    foreach (string lsUserOrGroupName in lsUsersAndGroupsAssigned.ToList())
                    {
                        Record loRecord = null;

                        if (mDictUsers.Values.Any(value => (value.Name ?? "") == (lsUserOrGroupName ?? "")))
                            loRecord = mDictUsers.Values.First(value => (value.Name ?? "") == (lsUserOrGroupName ?? ""));
                        else if (mDictUsergroups.Values.Any(value => (value.Name ?? "") == (lsUserOrGroupName ?? "")))
                            loRecord = mDictUsergroups.Values.First(value => (value.Name ?? "") == (lsUserOrGroupName ?? ""));

                        // The name is dropped even when no record matches, so an unknown name
                        // disappears from the column without touching any counter.
                        lsUsersAndGroupsAssigned.Remove(lsUserOrGroupName);

                        if (loRecord != null)
                        {
                            Guid lUserOrGroupId = loRecord.ID;

                            // ToList copies the permissions so entries can be removed from
                            // Item.Permissions while looping; every permission with this ID is
                            // removed, not only the first.
                            foreach (EditVariablePermission poPermission in poAction.Item.Permissions.ToList())
                            {
                                if (poPermission.LegitimatedID == lUserOrGroupId)
                                {
                                    poAction.Item.Permissions.Remove(poPermission);

                                    // An ID without a counter entry loses its permission, but no
                                    // counter or total changes.
                                    if (mDictUserAndGroupsPermissionCounter.ContainsKey(lUserOrGroupId))
                                    {
                                        mDictUserAndGroupsPermissionCounter[lUserOrGroupId] -= 1;

                                        // Example: a user with counter 2 and total 3.0 at effort
                                        // 1.5 drops to counter 1 and total 1.5; the next removal
                                        // reaches 0 and sets the total to 0.0.
                                        if (loRecord is UsersRecord loUser)
                                        {
                                            // User
                                            if (mDictUserAndGroupsPermissionCounter[loUser.ID] == 0)
                                                mDictUsersTotalEffortCA[loUser.ID] = 0.0;
                                            else
                                                mDictUsersTotalEffortCA[loUser.ID] -= lPredictedEffort;
                                        }
                                        else if (loRecord is UsergroupsRecord loGroup)
                                        {
                                            // Group
                                            if (mDictUserAndGroupsPermissionCounter[loGroup.ID] == 0)
                                                mDictUserGroupsTotalEffortCA[loGroup.ID] = 0.0;
                                            else
                                                mDictUserGroupsTotalEffortCA[loGroup.ID] -= lPredictedEffort * mDictUsergroupUser[loGroup.ID].Count;

                                            // update counter of group users
                                            foreach (Guid liUserIDinGroup in mDictUsergroupUser[loRecord.ID])
                                            {
                                                // Members already in lsUserToBeRemoved are skipped,
                                                // whether directly listed or handled through an
                                                // earlier group, so one pass decrements each user's
                                                // counter at most once. The ID is then added to mark
                                                // it handled.
                                                if (!lsUserToBeRemoved.Contains(liUserIDinGroup))
                                                {
                                                    lsUserToBeRemoved.Add(liUserIDinGroup);
                                                    // No ContainsKey check here: every member ID is
                                                    // expected in mDictUserAndGroupsPermissionCounter
                                                    // and mDictUsersTotalEffortCA, otherwise the indexer
                                                    // throws KeyNotFoundException.
                                                    mDictUserAndGroupsPermissionCounter[liUserIDinGroup] -= 1;

                                                    if (mDictUserAndGroupsPermissionCounter[liUserIDinGroup] == 0)
                                                        mDictUsersTotalEffortCA[liUserIDinGroup] = 0.0;
                                                    else
                                                        mDictUsersTotalEffortCA[liUserIDinGroup] -= lPredictedEffort;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else if (poRecord is UsergroupsRecord loRecordGroup)
                {
                    // Remove Group
                    if (lsUsersAndGroupsAssigned.Contains(loRecordGroup.Name))
                    {
                        lsUsersAndGroupsAssigned.Remove(loRecordGroup.Name);

                        foreach (EditVariablePermission poPermission in poAction.Item.Permissions.ToList())
                        {
                            if (poPermission.LegitimatedID == loRecordGroup.ID)
                            {
                                // Only the first matching permission is removed, because the break
                                // at the end of this block stops the scan.
                                poAction.Item.Permissions.Remove(poPermission);

                                // Without a counter entry for the group, the loop exits after
                                // removing the permission and all totals stay as they are.
                                if (!mDictUserAndGroupsPermissionCounter.ContainsKey(loRecordGroup.ID))
                                    break;

                                mDictUserAndGroupsPermissionCounter[loRecordGroup.ID] -= 1;

                                // update counter of group users
                                foreach (Guid liUserIDInGroup in mDictUsergroupUser[loRecordGroup.ID])
                                {
                                    // Update total effort
                                    if (mDictUserAndGroupsPermissionCounter[loRecordGroup.ID] == 0)
                                        mDictUserGroupsTotalEffortCA[loRecordGroup.ID] -= mDictUserGroupsTotalEffortCA[loRecordGroup.ID]; // Reset effort
                                    else
                                        mDictUserGroupsTotalEffortCA[loRecordGroup.ID] -= lPredictedEffort;

                                    if (!lsUserToBeRemoved.Contains(liUserIDInGroup))
                                    {
                                        // A member who also belongs to another group listed in
                                        // this row keeps its counter and total, since that group
                                        // still grants the permission.
                                        bool lbCanRemove = true;
                                        // check if user is also in another assigned group
                                        foreach (UsergroupsRecord loUsergroupRecord in lsUserGroupToBeRemoved)
                                        {
                                            if (loUsergroupRecord.ID != loRecordGroup.ID && mDictUsergroupUser[loUsergroupRecord.ID].Contains(liUserIDInGroup))
                                            {
                                                lbCanRemove = false;
                                                break;
                                            }
                                        }

                                        // Members without a counter entry are skipped silently.
                                        if (lbCanRemove && mDictUserAndGroupsPermissionCounter.ContainsKey(liUserIDInGroup))
                                        {
                                            mDictUserAndGroupsPermissionCounter[liUserIDInGroup] -= 1;

                                            if (mDictUserAndGroupsPermissionCounter[liUserIDInGroup] == 0)
                                                mDictUsersTotalEffortCA[liUserIDInGroup] = 0.0;
                                            else
                                                mDictUsersTotalEffortCA[liUserIDInGroup] -= lPredictedEffort;
                                        }
                                    }
                                }
                                break;
                            }
                        }
                    }
                }
                else if (poRecord is UsersRecord loRecordUser)
                {
                    // Remove User
                    if (lsUsersAndGroupsAssigned.Contains(loRecordUser.Name))
                    {
                        lsUsersAndGroupsAssigned.Remove(loRecordUser.Name);
                        foreach (EditVariablePermission poPermission in poAction.Item.Permissions.ToList())
                        {
                            if (poPermission.LegitimatedID == loRecordUser.ID)
                            {
                                poAction.Item.Permissions.Remove(poPermission);

                                // Check if user can be removed from other groups
                                bool lbUserCanBeRemoved = true;
                                // If the user belongs to any group listed in the row, the
                                // permission entry is still removed, but the counter and total
                                // stay because that group still covers the user.
                                foreach (UsergroupsRecord loGroupRecord in lsUserGroupToBeRemoved)
                                {
                                    if (mDictUsergroupUser[loGroupRecord.ID].Contains(loRecordUser.ID))
                                    {
                                        lbUserCanBeRemoved = false; //don't update CA because user can be found in another group too
                                        break;
                                    }
                                }

                                // This break leaves the permission loop, so in every case only the
                                // first matching permission of the user is removed.
                                if (!lbUserCanBeRemoved || !mDictUserAndGroupsPermissionCounter.ContainsKey(loRecordUser.ID))
                                    break;

                                mDictUserAndGroupsPermissionCounter[loRecordUser.ID] -= 1;

                                if (mDictUserAndGroupsPermissionCounter[loRecordUser.ID] == 0)
                                    mDictUsersTotalEffortCA[loRecordUser.ID] = 0.0;
                                else
                                    mDictUsersTotalEffortCA[loRecordUser.ID] -= lPredictedEffort;
                                break;
                            }
                        }
                    }
                }

                // apply new user name permission list
                FillUsersAndGroupsPermissionCol(poNode, lsUsersAndGroupsAssigned, ePermissionsColSource.REMOVEPERMISSIONS);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Runs AssignUsersAndGroups first and then UpdateUserCounter(true), so the counter refresh
        /// follows the new assignments.
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                moLogger.Debug("btnAdd_Click: Before AssignUsersAndGroups");
                AssignUsersAndGroups();
                moLogger.Debug("btnAdd_Click: Before UpdateUserCounter");
                UpdateUserCounter(true);
            }
            catch (Exception loEx)
            {
                moLogger.Error<Exception>("btnAdd_Click: {0}", loEx);
                moFrmMain.HandleException(this, loEx);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Removes each selected user or group, whose Record is the list item's Tag, from each
        /// selected tree node, so 2 items and 3 nodes give 6 removal calls. PermissionAction rows
        /// go to RemovePermissions and other rows to RemovePermissionsRec with the same record.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // BeginUpdate suspends tree repaints while many cells change; EndUpdate further
                // down resumes them.
                advPermissionsTree.BeginUpdate();
                Cursor.Current = Cursors.WaitCursor;
                bool lbRemovePermission = false;

                foreach (ListViewItem poItem in lvUsersAndGroups.SelectedItems)
                {
                    foreach (Node loNode in advPermissionsTree.SelectedNodes)
                    {
                        if (loNode.Tag is PermissionAction)
                            RemovePermissions(loNode, (Record)poItem.Tag);
                        else
                            RemovePermissionsRec(loNode, (Record)poItem.Tag);
                        lbRemovePermission = true;
                        mbFormValuesChanged = true;
                        btnReset.Enabled = true;
                    }
                }

                // SetVarUnassignedCountRec runs only when at least one removal happened. It starts
                // from the node whose text equals the localized root label.
                if (lbRemovePermission)
                    SetVarUnassignedCountRec(advPermissionsTree.FindNodeByText(Handler.LanguageHandler.AllText.Labels.T_RootElement));

                UpdateUserCounter(true);
                Cursor.Current = Cursors.Default;
                advPermissionsTree.EndUpdate();
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("btnRemove_Click: {0}", Exception);
                moFrmMain.HandleException(this, Exception, true);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Runs only when a tree node is selected; RemoveFromTreeClicked then asks for confirmation
        /// before removing anything.
        /// </summary>
        private void btnRemoveFromTree_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (!(advPermissionsTree.SelectedNode is null))
                    RemoveFromTreeClicked();
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("btnPredictedEffort_Click: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Writes the sorted names into a node's users-and-groups column, then rebuilds the same
        /// column on its ancestors as the sorted, distinct union of their children's names.
        /// </summary>
        private void FillUsersAndGroupsPermissionCol(Node poNode, List<string> psAssignedUsersAndGroups, ePermissionsColSource peSource)
        {
            Logging.TraceEnterMethods(this);
            poNode.TreeControl.BeginUpdate();
            // Sorts the caller's list in place, so the caller sees the sorted order afterwards.
            psAssignedUsersAndGroups.Sort();

            if (psAssignedUsersAndGroups.Count > 1)
                poNode.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text = string.Join("; ", psAssignedUsersAndGroups);
            else if (psAssignedUsersAndGroups.Count == 1)
                poNode.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text = psAssignedUsersAndGroups[0];
            else
                poNode.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text = "";

            bool lbUpdateParent = false;

            // During initial filling (INITPERMISSIONS), ancestors are rebuilt only when the node
            // is its parent's last child, i.e. once per sibling group after all siblings are
            // filled. Any other source always rebuilds.
            if (peSource == ePermissionsColSource.INITPERMISSIONS)
                lbUpdateParent = poNode.Equals(poNode.Parent.LastNode);
            else
                lbUpdateParent = true;

            // finally update parent users permission list
            if (lbUpdateParent)
            {
                // Each pass rebuilds poNode.Parent from all of its children and moves one level
                // up. The loop ends once poNode's parent has the "root" image key, so a child of
                // the root is the last node rebuilt and the root's own cell is not changed.
                do
                {
                    List<string> lsUsersAndGroupsPermissionList = new List<string>();

                    foreach (Node poChildNode in poNode.Parent.Nodes)
                    {
                        // An empty child cell splits into [""], which the RemoveAll below
                        // discards.
                        lsUsersAndGroupsPermissionList.AddRange(poChildNode.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text.Split(new string[] { "; " },  StringSplitOptions.None).ToList());
                    }

                    lsUsersAndGroupsPermissionList.RemoveAll(x => String.IsNullOrWhiteSpace(x));

                    // Example: children "A; B" and "B; C" give the parent "A; B; C".
                    poNode.Parent.Cells[(int)eTreeColNumbers.PERMISSIONUSERSANDGROUPS].Text = string.Join("; ", lsUsersAndGroupsPermissionList.Distinct().OrderBy(s => s));

                    poNode = poNode.Parent;
                } while (poNode.Parent.ImageKey != "root");
            }
            poNode.TreeControl.EndUpdate();
            Logging.TraceLeaveMethods(this);
        }
        #endregion

        #region Form Events
        /// <summary>
        /// Applies the edited permissions and efforts, but only after checking that the assessment
        /// still exists in the data store.
        /// </summary>
        private void ApplyPermissionsAndEfforts()
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // A null result means the assessment was archived or deleted. The dialog then
                // reports it, sets AssessmentDeleted and ends with Cancel without applying
                // anything.
                if (moAMEngine.DAOReadAssessmentById(moAR.ID) is null)
                {
                    string lsMsg = string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, moAR.Name);
                    moFrmMain.InfoMsgDialog(this, lsMsg);
                    AssessmentDeleted = true;
                    DialogResult = DialogResult.Cancel;
                }
                else
                {

                    Cursor.Current = Cursors.WaitCursor;
                    // The progress display has 2 steps, one advanced before and one after
                    // ApplyPermsAndEffortsToContainer.
                    Handler.ShowProgress(Handler.LanguageHandler.AllText.Labels.T_ApplyUserAssignments + "...", "", true, 2, this);
                    Handler.NextProgressStep("");

                    ApplyPermsAndEffortsToContainer();

                    Handler.NextProgressStep("");
                    System.Threading.Thread.Sleep(500);

                    // PermissionsApplied records that the changes were written, and the button
                    // caption becomes the localized Close label.
                    PermissionsApplied = true;
                    btnClose.Text = Handler.LanguageHandler.AllText.Labels.T_Close;
                }
            }
            catch (Exception Exception)
            {
                // Messages starting with "INF_" in any letter case are treated as informational.
                // The progress display is closed, the text after the 4-character prefix is logged
                // at info level and the full message is shown. All other exceptions go to
                // HandleException.
                if (Exception.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    Handler.CloseProgress();
                    moLogger.Info("ApplyPermissionsAndEfforts: {0}", Exception.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, Exception.Message);
                }
                else
                {
                    moLogger.Error<Exception>("ApplyPermissionsAndEfforts: {0}", Exception);
                    moFrmMain.HandleException(this, Exception);
                }
                // Both kinds are rethrown, so FormClosing can react, for example by cancelling the
                // close.
                throw;
            }
            finally
            {
                // The finally block closes the progress display and restores the cursor on both
                // success and error.
                System.Threading.Thread.Sleep(500);
                Handler.CloseProgress();
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Applies pending changes only when mbFormValuesChanged is set, then stores tree column
        /// widths and form settings; an exception from applying skips both saves.
        /// </summary>
        private void frmEditVariableUsersDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (mbFormValuesChanged)
                {
                    ApplyPermissionsAndEfforts();
                }
                SaveTreeColSizes();
                moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
            }
            catch (Exception Exception)
            {
                // An "INF_" error sets e.Cancel, so the dialog stays open with the user's edits.
                // Any other error is reported and the form still closes.
                if (Exception.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    Handler.CloseProgress();
                    moLogger.Info("FormClosing: {0}", Exception.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, Exception.Message);
                    e.Cancel = true;
                }
                else
                {
                    moLogger.Error<Exception>("FormClosing: {0}", Exception);
                    moFrmMain.HandleException(this, Exception);
                }
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// F9 collapses the whole tree below the first top-level node, then reselects the node that
        /// was selected and expands only the path needed to show it.
        /// </summary>
        private void advPermissionsTree_KeyUp(object sender, KeyEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (e.KeyCode == Keys.F9 && !(advPermissionsTree.SelectedNode is null))
                {
                    Node loCheckedPos = advPermissionsTree.SelectedNode;

                    if (!(loCheckedPos is null))
                    {
                        advPermissionsTree.Nodes[0].CollapseAll();
                        advPermissionsTree.SelectedNode = loCheckedPos;
                        loCheckedPos.EnsureVisible();
                    }
                }
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("advPermissionsTree_KeyUp: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        private void advPermissionsTree_AfterExpand(object sender, AdvTreeNodeEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Expansions triggered by code (eTreeAction.Code) are ignored, including the
                // ExpandAll below, so this handler does not react to its own expansions.
                if (e.Action != eTreeAction.Code)
                {
                    // Ctrl with a click opens the whole subtree. Shift only makes every
                    // "data_group" node below visible, which opens their ancestors but leaves
                    // those nodes themselves closed.
                    if ((Control.ModifierKeys & Keys.Control) == Keys.Control)
                        e.Node.ExpandAll(eTreeAction.Code);
                    else if ((Control.ModifierKeys & Keys.Shift) == Keys.Shift)
                    {
                        ExpandAllClassNodes(e.Node);
                        e.Node.EnsureVisible();
                    }
                }
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("advPermissionsTree_AfterExpand: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Recursively visits every descendant and calls EnsureVisible on each "data_group" node,
        /// so each one's ancestors get expanded.
        /// </summary>
        private void ExpandAllClassNodes(Node poNode)
        {
            Logging.TraceEnterMethods(this);
            if (poNode.ImageKey == "data_group")
                poNode.EnsureVisible();
            foreach (Node loNode in poNode.Nodes)
            {
                ExpandAllClassNodes(loNode);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void advPermissionsTree_AfterCollapse(object sender, AdvTreeNodeEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    // A user collapse with Ctrl or Shift also collapses all descendants, so they
                    // stay closed when the node is reopened; the node is then scrolled into view.
                    if ((Control.ModifierKeys & Keys.Control) == Keys.Control || (Control.ModifierKeys & Keys.Shift) == Keys.Shift)
                        e.Node.CollapseAll();
                    e.Node.EnsureVisible();
                }
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("advPermissionsTree_AfterCollapse: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// After a yes/no confirmation, removes all users and groups from each selected node by
        /// passing a null record, which RemovePermissions treats as remove-all.
        /// </summary>
        private void RemoveFromTreeClicked()
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (MessageBoxEx.Show(this, Handler.LanguageHandler.AllText.Messages.Questions.T_RemoveAssessmentPermissionsYN, Handler.LanguageHandler.AllText.Labels.T_RemoveUC, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    advPermissionsTree.BeginUpdate();
                    Cursor.Current = Cursors.WaitCursor;
                    bool lbRemovePermission = false;

                    foreach (Node loNode in advPermissionsTree.SelectedNodes)
                    {
                        if (loNode.Tag is PermissionAction)
                            RemovePermissions(loNode, null);
                        else
                            RemovePermissionsRec(loNode, null);
                        lbRemovePermission = true;
                        mbFormValuesChanged = true;
                        btnReset.Enabled = true;
                    }

                    // Unassigned counts are recalculated only if at least one node was processed.
                    if (lbRemovePermission)
                        SetVarUnassignedCountRec(advPermissionsTree.FindNodeByText(Handler.LanguageHandler.AllText.Labels.T_RootElement));

                    UpdateUserCounter(true);
                    Cursor.Current = Cursors.Default;
                    advPermissionsTree.EndUpdate();
                }
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("RemoveFromTreeClicked: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Collects the "variable" nodes of the selection: a selected variable node itself, or all
        /// variable nodes found below any other selected node.
        /// </summary>
        private List<Node> GetSelectedVariableNodes()
        {
            Logging.TraceEnterMethods(this);
            List<Node> loVariableNodes = new List<Node>();
            foreach (Node poNode in advPermissionsTree.SelectedNodes)
            {
                if (poNode.ImageKey == "variable")
                {
                    loVariableNodes.Add(poNode);
                }
                else
                {
                    List<Node> loChildNodes = GetAllChildNodesRec(poNode);
                    if (loChildNodes != null)
                        loVariableNodes.AddRange(loChildNodes);
                }
            }
            Logging.TraceLeaveMethods(this);
            return loVariableNodes;
        }

        /// <summary>
        /// Lets the user enter a predicted effort for the selected variables and either splits it
        /// evenly or gives each variable the full value.
        /// </summary>
        private void PredictedEffortClicked()
        {
            Logging.TraceEnterMethods(this);
            try
            {
                List<Node> loVariableNodes = GetSelectedVariableNodes();
                if (loVariableNodes.Count > 0)
                {
                    frmEffortPrediction poEffortDialog = new frmEffortPrediction
                    {
                        Value = 0, SplitEffort = true
                    };

                    // ShowEdit receives the number of variables so the dialog can work with the
                    // split.
                    if (poEffortDialog.ShowEdit(moAMEngine, loVariableNodes.Count, moFrmMain, this) == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        advPermissionsTree.BeginUpdate();

                        foreach (Node poSelectedNode in loVariableNodes)
                        {
                            BaseClassVariableItem Item = (BaseClassVariableItem)((BaseAction)poSelectedNode.Cells[(int) eTreeColNumbers.PREDICTEDEFFORTS].Tag).Item;

                            // Example: 10 hours split over 4 variables gives 2.5 each; without
                            // splitting each gets 10. The cell shows the value rounded to 2
                            // decimals, while the item keeps the full value.
                            if (poEffortDialog.SplitEffort)
                                Item.PredictedEffortHours = poEffortDialog.Value/loVariableNodes.Count;
                            else
                                Item.PredictedEffortHours = poEffortDialog.Value;

                            poSelectedNode.Cells[(int) eTreeColNumbers.PREDICTEDEFFORTS].Text =
                                Math.Round(Item.PredictedEffortHours, 2).ToString();
                        }
                    }

                    // reset counter all nodes
                    List<Guid> loUsersList = mDictUsersTotalEffortCA.Keys.ToList();
                    // The user and group effort totals are zeroed before SetPredictedEffort is
                    // called on the root node. This step and the change flag also run when the
                    // effort dialog is cancelled.
                    foreach (Guid loUserID in loUsersList)
                        mDictUsersTotalEffortCA[loUserID] = 0.0;

                    List<Guid> loUserGroupsList = mDictUserGroupsTotalEffortCA.Keys.ToList();
                    foreach (Guid loUserGroupID in loUserGroupsList)
                        mDictUserGroupsTotalEffortCA[loUserGroupID] = 0.0;

                    SetPredictedEffort(advPermissionsTree.FindNodeByText(Handler.LanguageHandler.AllText.Labels.T_RootElement), true);

                    UpdateUserCounter(true);
                    mbFormValuesChanged = true;
                    btnReset.Enabled = true;
                    advPermissionsTree.EndUpdate();
                }
                else
                {
                    // With no variable nodes in the selection, only an informational message box
                    // is shown and nothing changes.
                    MessageBoxEx.Show(this, "Die aktuelle Auswahl enthält keine Variablen für eine Aufwandsschätzung!", "Aufwandsschätzung", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("PredictedEffort_Clicked: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                Logging.TraceLeaveMethods(this);
            }
        }

        private void cmiPredictedEffort_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // The context-menu entry opens the effort dialog only when a tree node is
                // selected.
                if (!(advPermissionsTree.SelectedNode is null))
                    PredictedEffortClicked();
            }
            catch (Exception Exception)
            {
                moLogger.Error<Exception>("miPredictedEffort_Click: {0}", Exception);
                moFrmMain.HandleException(this, Exception);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        #endregion

        #region misc
        /// <summary>
        /// Returns every "variable" node below poNode, descending only through non-variable nodes,
        /// so children of a variable node are not searched.
        /// </summary>
        public List<Node> GetAllChildNodesRec(Node poNode)
        {
            Logging.TraceEnterMethods(this);
            List<Node> lResult = new List<Node>();
            foreach (Node poChild in poNode.Nodes)
            {
                if (poChild.ImageKey == "variable")
                    lResult.Add(poChild);
                else
                {
                    var loChildResult = GetAllChildNodesRec(poChild);
                    if (loChildResult != null)
                        lResult.AddRange(loChildResult);
                }
            }
            Logging.TraceLeaveMethods(this);
            // Returns null instead of an empty list when nothing was found, which is why callers
            // check for null.
            return lResult.Count > 0 ? lResult : null;
        }
        #endregion
    }
}
