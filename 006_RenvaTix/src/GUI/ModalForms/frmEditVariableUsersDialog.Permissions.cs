/*
 * Handles the permissions tab of the dialog, which pairs a tree of data groups and variables with
 * a list of users and user groups. Assigning a list entry to selected tree nodes adds a read/write
 * permission to each visible variable's item, raises shared permission counters and effort totals,
 * rewrites the node's assignee column and then recounts variables with no permissions. Filtering
 * first hides the whole tree, then reveals matching nodes with their ancestors, and recomputes
 * predicted effort over the visible nodes only. The list is filled with users before groups, and
 * its owner-draw handler turns the effort dictionaries into a load bar per row.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using static PritaNex.Handler;
using auditDAO.Records;
using AuditData.Merge.Actions;
using AuditData.Permissions;
using RenviVik;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using System.Security.Policy;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmEditVariableUsersDialog
    {
        /// <summary>
        /// Sets the new "Not Assigned" count for the tree. The persistent value is stored in data_groups cells
        /// </summary>
        /// <param name="poNode">The root node</param>
        /// <returns>The number of elements in the node</returns>
        private int SetVarUnassignedCountRec(Node poNode)
        {
            Logging.TraceEnterMethods(this, "");
            int lnRet = 0;
            foreach (Node loNode in poNode.Nodes)
            {
                // Recursion covers data_group nodes and any node that has children, and their
                // count is added to this level's total.
                if (loNode.ImageKey == "data_group" || loNode.Nodes.Count > 0)
                {
                    int lnTargetCount = SetVarUnassignedCountRec(loNode);
                    lnRet += lnTargetCount;
                    // Only data_group nodes show the count of their subtree in Cells[3], and a
                    // count of zero leaves the cell blank.
                    if (loNode.ImageKey == "data_group")
                    {
                        var loCell = loNode.Cells[3];
                        if (lnTargetCount == 0)
                        {
                            loCell.Text = "";
                        }
                        else
                        {
                            loCell.Text = "" + lnTargetCount;
                        }
                    }
                }
                // Any node is also checked on its own, so a variable whose item has an empty
                // Permissions list adds one. Example: a group with three variables, one of them
                // assigned, shows "2" and passes 2 up to its parent.
                var loPermissionNode = loNode.Tag as PermissionAction;
                if (loPermissionNode != null && loPermissionNode.Item.Permissions.Count == 0)
                {
                    lnRet++;
                }
            }
            Logging.TraceLeaveMethods(this, "");
            return lnRet;
        }

        /// <summary>
        /// When RecalcUsers is true, each visible variable also credits its hours to the user and
        /// group effort dictionaries. Those credits use +=, and nothing here resets the
        /// dictionaries.
        /// </summary>
        private void SetPredictedEffort(Node poNode, bool RecalcUsers)
        {
            // The audit total is rebuilt from zero. It is the sum of each top-level child's
            // unrounded total as returned by the recursion.
            moAR.PredictedEffort = 0;
            foreach (Node loChildNode in poNode.Nodes)
            {
                // pbSetCellText is always true here, so every visible data_group refreshes its
                // displayed total.
                moAR.PredictedEffort += CalcPredictedEffortsRec(loChildNode, true, RecalcUsers);
            }
        }

        /// <summary>
        /// Returns the predicted hours of a visible subtree. A variable returns its own hours, and
        /// a data_group returns the sum of its children. Hidden nodes return 0 and credit nobody.
        /// Nodes with any other image key return 0 and are not descended into.
        /// </summary>
        private double CalcPredictedEffortsRec(Node poNode, bool pbSetCellText, bool RecalcUsers)
        {
            Logging.TraceEnterMethods(this, "");
            double lnRet = 0;

            if (poNode.Visible == false)
                return 0;

            if (poNode.ImageKey == "variable")
            {
                // Cells[2].Tag must hold a BaseAction whose Item is a BaseClassVariableItem,
                // otherwise the casts throw.
                double lnPredEff = (((BaseClassVariableItem)((BaseAction)poNode.Cells[2].Tag).Item).PredictedEffortHours);

                lnRet += lnPredEff;

                PermissionAction loPermActn = (PermissionAction)poNode.Tag;
                // Holds the users already credited for this variable, so a user reached both
                // directly and through one or more groups gets the hours only once.
                List<Guid> lstIDBlackList = new List<Guid>();

                foreach (var item in loPermActn.Item.Permissions)
                {
                    // A direct user is credited only if already a key in mDictUsersTotalEffortCA.
                    // Users without a key are skipped and are not added to the list.
                    if (item.LegitimationType == LegitimationTypes.ByUser && mDictUsersTotalEffortCA.ContainsKey(item.LegitimatedID) == true)
                    {
                        if (RecalcUsers == true)
                            mDictUsersTotalEffortCA[item.LegitimatedID] += lnPredEff;
                        lstIDBlackList.Add(item.LegitimatedID);
                    }
                }
                // Groups are handled in a second pass, after every direct user has been put in the
                // list. Example: user U holds a direct permission and is also in group G. The
                // first pass credits U, and this pass skips U for G.
                foreach (var item in loPermActn.Item.Permissions)
                {
                    if (item.LegitimationType == LegitimationTypes.ByUsergroup)
                    {
                        // mDictUsergroupUser needs an entry for every group ID found in the
                        // permissions, otherwise indexing throws KeyNotFoundException.
                        foreach (Guid userId in mDictUsergroupUser[item.LegitimatedID])
                        {
                            // This runs inside the member loop, so the group's total rises by the
                            // hours once per member. A group of three gains three times the hours,
                            // and an empty group gains nothing.
                            if (RecalcUsers == true && mDictUserGroupsTotalEffortCA.ContainsKey(item.LegitimatedID) == true)
                                mDictUserGroupsTotalEffortCA[item.LegitimatedID] += lnPredEff;
                            // Members are looked up in mDictUsersTotalEffortCA without a
                            // ContainsKey check, so a member with no entry throws.
                            if (RecalcUsers == true && lstIDBlackList.Contains(userId) == false)
                            {
                                mDictUsersTotalEffortCA[userId] += lnPredEff;
                                lstIDBlackList.Add(userId);
                            }
                        }
                    }
                }
            }
            // Data groups add up their children whether or not they hold a variable image key
            // themselves.
            if (poNode.ImageKey == "data_group")
            {
                foreach (Node loNode in poNode.Nodes)
                {
                    lnRet += CalcPredictedEffortsRec(loNode, pbSetCellText, RecalcUsers);
                }
                if (pbSetCellText == true)
                {
                    // The cell shows the value rounded to two decimals, while Tag keeps the exact
                    // sum. Example: children of 1.333 and 2.5 show "3.83" and store 3.833.
                    poNode.Cells[2].Text = Math.Round(lnRet, 2).ToString();
                    poNode.Cells[2].Tag = lnRet;
                }
            }
            Logging.TraceLeaveMethods(this, "");
            return lnRet;
        }

        /// <summary>
        /// Fills the listview with all users & usergroups
        /// </summary>
        private void FillUserAndGroupsListviewFromDB()
        {
            Logging.TraceEnterMethods(this, "");
            // Suspends repainting until the EndUpdate call at the end, so items added one by one
            // don't redraw the list each time.
            lvUsersAndGroups.BeginUpdate();

            // Users and groups share one name-keyed SortedDictionary, so the list comes out
            // alphabetical. A name that is already used as a key gets the record's ID appended.
            SortedDictionary<string, object> lstNames = new SortedDictionary<string, object>();

            // Only users linked to this assessment (moAR) are read, while all user groups are
            // read. The result is kept in moAURL.
            moAURL = moAMEngine.DAOReadAssessmentUsers(moAR.ID);
            foreach (var item in moAURL)
            {
                UsersRecord loUR = moAMEngine.DAOReadUser(item.idUser);
                // If the ID-suffixed key is also taken, SortedDictionary.Add throws
                // ArgumentException.
                lstNames.Add(lstNames.ContainsKey(loUR.Name) ? loUR.Name + " " + loUR.ID : loUR.Name, loUR);
            }
            foreach (var item in moAMEngine.DAOReadAllUsergroups())
            {
                lstNames.Add(lstNames.ContainsKey(item.Name) ? item.Name + " " + item.ID : item.Name, item);
            }
            List<UsersRecord> lstActiveUsersWAELicense = new List<UsersRecord>();
            // Users are added in this first pass and groups in the second pass below, so every
            // user row comes before every group row, each part in alphabetical key order.
            foreach (string lsKey in lstNames.Keys)
            {
                if (lstNames[lsKey].GetType().Equals(typeof(UsersRecord)) == true)
                {
                    UsersRecord userRecord = (UsersRecord)lstNames[lsKey];
                    var lcAURec = moAMEngine.DAOReadAssessmentUser(userRecord.ID, moAR.ID);

                    // For customer templates, the assessment user's active flag is first brought
                    // in line with the user record's Active flag and saved, so the check below
                    // uses the current state.
                    if (mbIsCustomerTemplate == true)
                    {
                        if (lcAURec.UserIsActive != userRecord.Active)
                        {
                            lcAURec.UserIsActive = userRecord.Active;
                            moAMEngine.DAOUpdateAssessmentUsers(new List<AssessmentUserRecord>() { lcAURec });
                        }
                    }
                    // An active assessment user is listed only if the user record is also active
                    // and holds LicenseAE. These users are collected for the group tooltips built
                    // later.
                    if (lcAURec.UserIsActive == true)
                    {
                        if (userRecord != null && userRecord.Active == true && userRecord.LicenseAE == true)
                        {
                            lstActiveUsersWAELicense.Add(userRecord);
                            var tmpItem = new ListViewItem()
                            {
                                Text = userRecord.Name,
                                Tag = userRecord,
                                ImageIndex = 0,
                                ToolTipText = userRecord.WinLogin,
                            };
                            // The five empty subitems give each row the columns it needs. Subitem
                            // 4 is the one the owner-draw handler reads.
                            tmpItem.SubItems.AddRange(new string[] { "", "", "", "", "" });
                            this.lvUsersAndGroups.Items.Add(tmpItem);
                        }
                    }
                    else if (mDictUsers.ContainsKey(lcAURec.idUser) && lcAURec.TotalVarsUserAssigned > 0)
                    {
                        // Inactive users who still have assigned variables are listed with their
                        // name wrapped in asterisks. The name is changed in mDictUsers itself, and
                        // the trailing asterisk is what AssignUsersAndGroups uses to refuse them.
                        mDictUsers[lcAURec.idUser].Name = $"*{mDictUsers[lcAURec.idUser].Name}*";
                        var tmpItem = new ListViewItem()
                        {
                            Text = mDictUsers[lcAURec.idUser].Name,
                            Tag = mDictUsers[lcAURec.idUser],
                            ImageIndex = 0,
                            ToolTipText = mDictUsers[lcAURec.idUser].WinLogin,
                        };
                        tmpItem.SubItems.AddRange(new string[] { "", "", "", "", "" });
                        this.lvUsersAndGroups.Items.Add(tmpItem);
                    }
                }
            }
            foreach (string lsKey in lstNames.Keys)
            {
                if (lstNames[lsKey] as UsergroupsRecord != null)
                {
                    List<UsersRecord> lstUserNamesInGroup = new List<UsersRecord>();
                    var groupId = ((UsergroupsRecord)lstNames[lsKey]).ID;
                    // Every group returned by DAOReadAllUsergroups needs an entry in
                    // mDictUsergroupUser, or this lookup throws.
                    if (mDictUsergroupUser[groupId].Count > 0)
                    {
                        foreach (var item in mDictUsergroupUser[groupId])
                        {
                            UsersRecord loUR = moAMEngine.DAOReadUser(item);

                            // A group's tooltip names only members who are shown in the list as
                            // active licensed users.
                            if (loUR != null && lstActiveUsersWAELicense.Exists(x => x.ID == loUR.ID) == true)
                                lstUserNamesInGroup.Add(moAMEngine.DAOReadUser(item));
                        }

                    }
                    string lsToolTip = "";
                    if (lstUserNamesInGroup.Count > 0)
                    {
                        // Members are sorted by name and joined with "; ", for example "Anna;
                        // Ben". A group with no qualifying members gets the empty-group text
                        // instead.
                        lstUserNamesInGroup.Sort((x, y) => (x.Name.CompareTo(y.Name)));
                        foreach (UsersRecord item in lstUserNamesInGroup)
                        {
                            if (string.IsNullOrEmpty(lsToolTip))
                                lsToolTip = item.Name;
                            else
                                lsToolTip += "; " + item.Name;
                        }
                    }
                    else
                        lsToolTip = LanguageHandler.AllText.Messages.Informations.T_EmptyUserGroup;

                    string lsName = "";
                    UsersRecord userRecord = lstNames[lsKey] as UsersRecord;
                    if (userRecord != null)
                        lsName = userRecord.Name;
                    else
                        lsName = ((UsergroupsRecord)lstNames[lsKey]).Name;

                    var tmpItem = new ListViewItem()
                    {
                        Text = lsName,
                        Tag = lstNames[lsKey],
                        ImageIndex = 1,
                        ToolTipText = lsToolTip,
                    };
                    tmpItem.SubItems.AddRange(new string[] { "", "", "", "", "" });
                    this.lvUsersAndGroups.Items.Add(tmpItem);
                }
            }
            SplitContainer1_SplitterMoved(null, null);
            lvUsersAndGroups.EndUpdate();
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Paints subitem 4 as a bar in three parts: OA effort, then CA effort, then remaining
        /// availability. The subitem's Tag chooses the mode. Null draws nothing. Values up to -2
        /// paint the cell white with normal styling. -1 treats the dictionary values as percentages
        /// directly. Any larger value is taken as available hours, and the dictionary values are
        /// divided by it.
        /// </summary>
        private void lvUsersAndGroups_DrawSubItem(object sender, DrawListViewSubItemEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");

            try
            {
                if (e.Item.SubItems.Count > 4)
                {
                    var loSubItem = e.Item.SubItems[4];

                    if (loSubItem.Tag != null)
                    {
                        // Shows a wait cursor while drawing. An exception jumps to the catch block
                        // and skips the reset to the default cursor.
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                        int space = 1;
                        int barwidth1 = 0, overfilled1 = 0;
                        bool overtimeUser = false;

                        if (Convert.ToDouble(loSubItem.Tag) > -2)
                        {
                            double lnSumVarHours = Convert.ToDouble(loSubItem.Tag);
                            Guid loUUID = Guid.Empty;
                            // The dictionaries are chosen by the row's Tag type. If the Tag is
                            // neither a user nor a group, they stay null and the lookups below
                            // throw into the catch block.
                            Dictionary<Guid, double> CA_Dict = null;
                            Dictionary<Guid, double> OA_Dict = null;

                            var loUser = e.Item.Tag as UsersRecord;
                            if (loUser != null)
                            {
                                loUUID = loUser.ID;
                                CA_Dict = mDictUsersTotalEffortCA;
                                OA_Dict = moDictUsersTotalEffortOA;
                            }
                            else
                            {
                                var loUserGroup = e.Item.Tag as UsergroupsRecord;
                                if (loUserGroup != null)
                                {
                                    loUUID = loUserGroup.ID;
                                    CA_Dict = mDictUserGroupsTotalEffortCA;
                                    OA_Dict = moDictUserGroupsOAEffortCounter;
                                }
                            }
                            int SumCA = 0; int widthCA = 0;
                            if (Convert.ToDouble(loSubItem.Tag) == -1) // group name column
                            {
                                // In group mode overtimeUser is always true, so a group row drawn
                                // this way always gets the overtime icon and red bold font.
                                overtimeUser = true;
                                // Example: a 200 px cell with an OA value of 37.6 rounds to 38%,
                                // giving a 76 px bar.
                                barwidth1 = (int)Math.Round(loSubItem.Bounds.Width * Math.Round(OA_Dict[loUUID]) / 100);
                            }
                            else // user column
                            {
                                // SumCA is the combined CA and OA load as a percentage of the
                                // available hours. Example: 40 available hours, CA 30 and OA 20
                                // give 75 + 50 = 125, which counts as overtime.
                                SumCA = (int)Math.Round(Math.Round(CA_Dict[loUUID] / lnSumVarHours * 100 + OA_Dict[loUUID] / lnSumVarHours * 100));
                                if (SumCA > 100)
                                {
                                    overtimeUser = true;
                                }
                                else
                                {
                                    overtimeUser = false;
                                }
                                // Example: a 200 px cell with OA 20 of 40 hours is 50%, giving a
                                // 100 px OA bar.
                                widthCA = (int)Math.Round(loSubItem.Bounds.Width * Math.Round(OA_Dict[loUUID] / lnSumVarHours * 100) / 100);
                                barwidth1 = widthCA;
                            }

                            // Keeps the OA bar inside the cell when the load is above 100%.
                            if (barwidth1 > loSubItem.Bounds.Width)
                            {
                                barwidth1 = loSubItem.Bounds.Width;
                            }

                            Rectangle barRect1 = new Rectangle
                                (
                                loSubItem.Bounds.X,
                                loSubItem.Bounds.Y + space,
                                barwidth1,
                                loSubItem.Bounds.Height - (space * 2)
                                );

                            // The CA part is sized only when the OA bar leaves room. It starts
                            // where the OA bar ends.
                            if (barwidth1 < loSubItem.Bounds.Width)
                            {
                                if (Convert.ToDouble(loSubItem.Tag) == -1) // group name column
                                {
                                    overfilled1 = (int)Math.Round(loSubItem.Bounds.Width * Math.Round(CA_Dict[loUUID]) / 100);
                                }
                                else // user column
                                {
                                    overfilled1 = (int)Math.Round(loSubItem.Bounds.Width * Math.Round(CA_Dict[loUUID] / lnSumVarHours * 100) / 100);
                                }
                            }
                            // Clamps the CA part to the space left over. With the 100 px OA bar
                            // above and CA at 75% (150 px), CA is cut to 100 px and no
                            // availability is drawn.
                            if (overfilled1 > (loSubItem.Bounds.Width - barwidth1))
                            {
                                overfilled1 = loSubItem.Bounds.Width - barwidth1;
                            }
                            Rectangle rectOverfilled1 = new Rectangle
                            (
                                loSubItem.Bounds.X + barwidth1,
                                loSubItem.Bounds.Y + space,
                                overfilled1,
                                loSubItem.Bounds.Height - (space * 2)
                            );
                            int barWidthUsedTotal = barwidth1 + overfilled1;
                            // Display rectangle for remaining percentage value
                            Rectangle rectRemain1 = new Rectangle
                            (
                                loSubItem.Bounds.X + barWidthUsedTotal,
                                loSubItem.Bounds.Y + space,
                                loSubItem.Bounds.Width - barWidthUsedTotal,
                                loSubItem.Bounds.Height - (space * 2)
                            );
                            e.Graphics.FillRectangle(moBrushOAEfforts, barRect1);
                            e.Graphics.FillRectangle(moBrushCAEfforts, rectOverfilled1);
                            e.Graphics.FillRectangle(moBrushAvailability, rectRemain1);

                            // The percentage text appears only in available-hours mode, and it
                            // shows SumCA even when that exceeds 100.
                            if (Convert.ToDouble(loSubItem.Tag) > -1)
                            {
                                e.Graphics.DrawString("  " + (SumCA).ToString() + "%", moFontMSssRegular,
                                    Brushes.Black, new Rectangle(loSubItem.Bounds.X, loSubItem.Bounds.Y + (space * 3), loSubItem.Bounds.Width, loSubItem.Bounds.Height - (space * 2)));
                            }
                            // Image indexes 0 and 1 are the normal user and group icons, and 2 and
                            // 3 are their overtime versions. Overtime rows are also drawn bold and
                            // red.
                            if (overtimeUser == true)
                            {
                                if (e.Item.Tag is UsersRecord)
                                {
                                    e.Item.ImageIndex = 2;
                                }
                                else
                                {
                                    e.Item.ImageIndex = 3;
                                }
                                e.Item.Font = moFontTahomaBold;
                                e.Item.ForeColor = Color.Red;
                            }
                            else
                            {
                                if (e.Item.Tag is UsersRecord)
                                {
                                    e.Item.ImageIndex = 0;
                                }
                                else
                                {
                                    e.Item.ImageIndex = 1;
                                }
                                e.Item.Font = moFontMSssRegular;
                                e.Item.ForeColor = Color.Black;
                            }
                        }
                        else
                        {
                            e.Graphics.FillRectangle(moBrushWhite,
                            new Rectangle
                            (
                                loSubItem.Bounds.X + space,
                                loSubItem.Bounds.Y + space,
                                loSubItem.Bounds.Width - space,
                                loSubItem.Bounds.Height - (space * 2)
                           ));
                            if (e.Item.Tag is UsersRecord)
                            {
                                e.Item.ImageIndex = 0;
                            }
                            else
                            {
                                e.Item.ImageIndex = 1;
                            }
                            e.Item.Font = moFontMSssRegular;
                            e.Item.ForeColor = Color.Black;
                        }
                        System.Windows.Forms.Cursor.Current = Cursors.Default;
                    }
                }
            }
            catch (Exception ex)
            {
                // Drawing errors are logged and handed to the main form's handler instead of
                // leaving the paint event.
                moLogger.Error("lvUsersAndGroups_DrawSubItem: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Only ever makes nodes visible, so it relies on FilterTree having hidden the tree first.
        /// A node whose text is "Hauptelement" is never matched, only descended into. A filter made
        /// only of spaces trims to empty, so nothing is revealed.
        /// </summary>
        private void FilterTreeRec(Node poNode, string psFilterText, FilterMode peFilterMode)
        {
            if (poNode.Text != "Hauptelement")
            {
                string lcCellText = poNode.Cells[1].Text;
                if (psFilterText.Trim() != "")
                {
                    if (peFilterMode == FilterMode.UserName)
                    {
                        // Matches the assignee names in Cells[1] of variable nodes,
                        // case-insensitively and as a substring. Ancestors are revealed so the
                        // match can be reached.
                        if (poNode.ImageKey == "variable" && lcCellText.ToLower().Contains(psFilterText.Trim().ToLower()))
                        {
                            SetVisibilityUpRec(poNode, true);
                        }
                        foreach (Node loNode in poNode.Nodes)
                        {
                            FilterTreeRec(loNode, psFilterText, peFilterMode);
                        }
                    }
                    else if (peFilterMode == FilterMode.GroupName)
                    {
                        // Matches the text of non-variable nodes and reveals both their ancestors
                        // and their whole subtree. The search stops there, because everything
                        // below is already visible.
                        if (poNode.ImageKey != "variable" && poNode.Text.ToLower().Contains(psFilterText.Trim().ToLower()))
                        {
                            SetVisibilityUpRec(poNode, true);
                            SetVisibilityDownRec(poNode, true);
                        }
                        else
                        {
                            foreach (Node loNode in poNode.Nodes)
                            {
                                FilterTreeRec(loNode, psFilterText, peFilterMode);
                            }
                        }
                    }
                    else if (peFilterMode == FilterMode.VarText)
                    {
                        // Matches the text of any node but reveals only its ancestors. Children of
                        // a matching group stay hidden unless they match on their own.
                        if (poNode.Text.ToLower().Contains(psFilterText.Trim().ToLower()))
                        {
                            SetVisibilityUpRec(poNode, true);
                        }

                        foreach (Node loNode in poNode.Nodes)
                        {
                            FilterTreeRec(loNode, psFilterText, peFilterMode);
                        }
                    }
                }
            }
            else
            {
                foreach (Node loNode in poNode.Nodes)
                {
                    FilterTreeRec(loNode, psFilterText, peFilterMode);
                }
            }
        }

        private void SetVisibilityDownRec(Node poNode, bool pbValue)
        {
            poNode.Visible = pbValue;
            foreach (Node loChildNode in poNode.Nodes)
            {
                SetVisibilityDownRec(loChildNode, pbValue);
            }

        }
        private void SetVisibilityUpRec(Node poNode, bool pbValue)
        {
            poNode.Visible = pbValue;
            if (poNode.Parent != null)
            {
                SetVisibilityUpRec(poNode.Parent, pbValue);
            }
        }
        private void FilterTree()
        {
            if (txtTreeFilter.Text != "")
            {
                // Hides the whole tree, reveals the matches, then rebuilds the effort totals for
                // what is visible.
                SetVisibilityDownRec(advPermissionsTree.Nodes[0], false);
                FilterTreeRec(advPermissionsTree.Nodes[0], txtTreeFilter.Text.Trim(), (FilterMode)btnFilterMode.Tag);
                // Totals are recomputed for the visible nodes only. With RecalcUsers set to false,
                // user and group totals are not credited again.
                SetPredictedEffort(advPermissionsTree.Nodes[0], false);
            }
            else
            {
                // Clearing the filter shows every node but doesn't recompute totals, so cells and
                // moAR.PredictedEffort keep their values from the last filter.
                SetVisibilityDownRec(advPermissionsTree.Nodes[0], true);
            }
        }

        /// <summary>
        /// Pairs every selected list entry with every selected tree node. A variable node
        /// (PermissionAction tag) is assigned directly. Any other node has its descendants
        /// assigned, but not itself. Example: two users and one data_group with three visible
        /// variables give six assignments.
        /// </summary>
        private void AssignUsersAndGroups()
        {
            Logging.TraceEnterMethods(this, "");
            this.advPermissionsTree.BeginUpdate();
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
            bool lbValuesChanged = false;
            foreach (ListViewItem item in this.lvUsersAndGroups.SelectedItems)
            {
                var tag = item.Tag;

                // only active users can be selected
                if (item.Text.EndsWith("*") == false)
                {
                    // The ?? "" on both sides makes a null tooltip or a null message text compare
                    // as empty rather than fail. A group whose tooltip is the empty-group text is
                    // skipped.
                    if ((item.ToolTipText ?? "") != (LanguageHandler.AllText.Messages.Informations.T_EmptyUserGroup ?? ""))
                    {
                        foreach (Node loSelectedNode in advPermissionsTree.SelectedNodes)
                        {
                            if (loSelectedNode.Tag is PermissionAction)
                            {
                                AsignPermissions(loSelectedNode, (Record)tag, item.ToolTipText);
                            }
                            else
                            {
                                AsignPermissionsRec(loSelectedNode, (Record)tag, item.ToolTipText);
                            }
                        }
                        lbValuesChanged = true;
                        mbFormValuesChanged = true;
                        btnReset.Enabled = true;
                    }
                }
            }
            if(lbValuesChanged == true)
            {
                // Counts are refreshed only after a real change, starting from the node whose text
                // equals the root label. The returned count is discarded, because only the updated
                // cells matter.
                SetVarUnassignedCountRec(advPermissionsTree.FindNodeByText(LanguageHandler.AllText.Labels.T_RootElement));
            }
            System.Windows.Forms.Cursor.Current = Cursors.Default;
            this.advPermissionsTree.EndUpdate(true);
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Depth-first walk that assigns each child and then its subtree, but not poNode itself.
        /// The visibility check is made per node inside AsignPermissions.
        /// </summary>
        private void AsignPermissionsRec(Node poNode, Record poRecord, string psLvTooltip)
        {
            Logging.TraceEnterMethods(this, "");
            foreach (Node loChildNode in poNode.Nodes)
            {
                AsignPermissions(loChildNode, poRecord, psLvTooltip);
                AsignPermissionsRec(loChildNode, poRecord, psLvTooltip);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Adds a read/write permission for a user or group to a visible variable node whose
        /// assignee column doesn't already list that name. Hidden nodes are skipped, so variables
        /// filtered out are left unchanged. Nodes without a PermissionAction are ignored.
        /// </summary>
        private void AsignPermissions(Node poNode, Record poRecord, string psLvTooltip)
        {
            Logging.TraceEnterMethods(this, "");
            if (poNode.Visible == false)
                return;
            PermissionAction loPermActn = poNode.Tag as PermissionAction;
            if (loPermActn != null)
            {
                AuditData.DatastoreItems.BaseItem loBaseItem = loPermActn.Item;
                List<string> lstAssignedUserAndGroupNames = new List<string>();
                string asd = poNode.Cells[1].Text;

                // Current assignees are parsed from Cells[1], for example "Anna; Team A" becomes
                // ["Anna", "Team A"]. The duplicate check below compares display names, not IDs.
                if (asd.IndexOf(";") > -1)
                {
                    lstAssignedUserAndGroupNames = (poNode.Cells[1].Text.Split(new string[] { "; " }, StringSplitOptions.None)).ToList();
                }
                else if (string.IsNullOrWhiteSpace(poNode.Cells[1].Text) == false)
                {
                    lstAssignedUserAndGroupNames.Add(poNode.Cells[1].Text);
                }
                List<Guid> UsersInPermissionGroup = new List<Guid>();
                List<UsergroupsRecord> lstPermisionActionsToUser = new List<UsergroupsRecord>();

                foreach (string lsName in lstAssignedUserAndGroupNames)
                {
                    // A name that matches a group is treated as a group even if a user has the
                    // same name. Names that match neither are ignored.
                    if (mDictUsergroups.Values.Any(f => f.Name == lsName) == true)
                    {
                        lstPermisionActionsToUser.Add(mDictUsergroups.Values.First(f => f.Name == lsName));

                    }
                    else if (mDictUsers.Values.Any(f => f.Name == lsName) == true)
                    {
                        UsersInPermissionGroup.Add(mDictUsers.Values.First(f => f.Name == lsName).ID);
                    }
                }


                // The same cast rule applies as in CalcPredictedEffortsRec: Cells[2].Tag must hold
                // a BaseAction with a BaseClassVariableItem.
                double lnPredEff = (((BaseClassVariableItem)((BaseAction)poNode.Cells[2].Tag).Item).PredictedEffortHours);

                if (poRecord as UsergroupsRecord != null)
                {
                    UsergroupsRecord record = poRecord as UsergroupsRecord;
                    if (lstAssignedUserAndGroupNames.Contains(record.Name) == false)
                    {
                        lstAssignedUserAndGroupNames.Add(record.Name);
                        loBaseItem.Permissions.Add(new EditVariablePermission() { AccessType = AccessTypes.ReadWriteAccess, LegitimatedID = record.ID, LegitimationType = LegitimationTypes.ByUsergroup });
                        bool lbFirst = true;
                        // raise permissions of users
                        foreach (var item in mDictUsergroupUser[record.ID])
                        {
                            // The group's permission counter rises once per assignment, on the
                            // first member only, and not at all for an empty group.
                            if (lbFirst == true)
                            {
                                mDictUserAndGroupsPermissionCounter[record.ID]++;
                                lbFirst = false;
                            }
                            // Group effort rises once per member. Example: a three-member group on
                            // a 2 h variable gets +1 on its counter and +6 h of effort.
                            mDictUserGroupsTotalEffortCA[record.ID] += lnPredEff;

                            // A member is credited only if not directly assigned already and not
                            // in another group that is already assigned. Example: Ben is in Team A
                            // (assigned) and Team B (being added), so Ben is not credited again.
                            if (UsersInPermissionGroup.Contains(item) == false)
                            {
                                bool lbApply = true;
                                for (int i = 0; i < lstPermisionActionsToUser.Count; i++)
                                {
                                    if (lstPermisionActionsToUser[i].ID != record.ID)
                                    {
                                        if (mDictUsergroupUser[lstPermisionActionsToUser[i].ID].Contains(item) == true)
                                        {
                                            lbApply = false;
                                            break;
                                        }
                                    }
                                }
                                // Members with no key in the permission counter get no counter or
                                // effort change.
                                if (lbApply == true && mDictUserAndGroupsPermissionCounter.ContainsKey(item))
                                {
                                    mDictUserAndGroupsPermissionCounter[item]++;
                                    mDictUsersTotalEffortCA[item] += lnPredEff;
                                }
                            }
                        }
                    }
                }
                else if (poRecord as UsersRecord != null)
                {
                    UsersRecord record = poRecord as UsersRecord;
                    if (lstAssignedUserAndGroupNames.Contains(record.Name) == false)
                    {
                        lstAssignedUserAndGroupNames.Add(record.Name);
                        loBaseItem.Permissions.Add(new EditVariablePermission() { AccessType = AccessTypes.ReadWriteAccess, LegitimatedID = record.ID, LegitimationType = LegitimationTypes.ByUser });
                        // A directly added user is credited only if no group already assigned to
                        // this variable contains them. The permission itself is added either way.
                        bool lbApply = true;
                        for (int i = 0; i < lstPermisionActionsToUser.Count; i++)
                        {
                            if (mDictUsergroupUser[lstPermisionActionsToUser[i].ID].Contains(record.ID) == true)
                            {
                                lbApply = false;
                                break;
                            }
                        }
                        if (lbApply == true && mDictUserAndGroupsPermissionCounter.ContainsKey(record.ID))
                        {
                            mDictUserAndGroupsPermissionCounter[record.ID]++;
                            mDictUsersTotalEffortCA[record.ID] += lnPredEff;
                        }
                    }
                }
                // Writes the updated name list back to the node through
                // FillUsersAndGroupsPermissionCol with the APPLYPERMISSIONS source.
                FillUsersAndGroupsPermissionCol(poNode, lstAssignedUserAndGroupNames, ePermissionsColSource.APPLYPERMISSIONS);

            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Walks the tree in the same order as AsignPermissionsRec: each child, then that child's
        /// subtree, leaving poNode itself untouched.
        /// </summary>
        private void RemovePermissionsRec(Node poNode, Record poRecord)
        {
            Logging.TraceEnterMethods(this, "");
            foreach (Node loChildNode in poNode.Nodes)
            {
                RemovePermissions(loChildNode, poRecord);
                RemovePermissionsRec(loChildNode, poRecord);
            }
            Logging.TraceLeaveMethods(this, "");
        }
    }
}
