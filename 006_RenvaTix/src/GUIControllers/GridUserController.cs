/*
 * Shows user records in a SuperGrid, one row per user, and lets the operator edit a user's name or
 * delete inactive users. SetupControls builds the columns and stores each data column's
 * UsersRecord field info in its Tag, then ReloadUsersData fetches every user, AddGridRows keeps
 * the ones that pass the inactive filter and UpdateGridRowByRecord fills each row by reflection or
 * by header name. Each row carries its record in Tag, and the reload, delete and edit paths all
 * read the record back from there. Double-clicking below the header runs EditUser, which locks the
 * user, checks the new name is free, saves it, raises UserNameChanged and reloads the grid.
 */
using ValbeTo;
using static PritaNex.Handler;
using static PritaNex.IconHandler;
using RenviVik;
using Logging = RenviVik.Logging;
using AMEngine;
using auditDAO.Records;
using DevComponents.DotNetBar.SuperGrid;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace RenvaTix.GUIControllers
{
    /// <summary>
    /// Supplies the users-specific overrides of GridRecordController: icon, entity name, status
    /// text and image, columns, record loading and row filling.
    /// </summary>
    public class GridUserController : GridRecordController<UsersRecord>
    {
        /// <summary>
        /// Receives the old name, the new name and the Windows login; EditUser raises it after a
        /// successful save.
        /// </summary>
        public delegate void UserNameChangedEventHandler(string psOLdUserName, string psNewUerName, string psWinLogin);

        private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Read only inside AddGridRows, so changing it shows or hides inactive users on the next
        /// ReloadUsersData.
        /// </summary>
        public bool bShowInactiveUsers = false;

        private SuperGridControl _EventGrid;

        /// <summary>
        /// Assigning moves the double-click handler from the previous grid to the new one, so only
        /// the current grid calls into this controller; both accessors lock on the instance.
        /// </summary>
        private SuperGridControl moEventGrid
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _EventGrid;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_EventGrid != null)
                {
                    _EventGrid.MouseDoubleClick -= moEventGrid_MouseDoubleClick;
                }
                _EventGrid = value;
                if (_EventGrid != null)
                {
                    _EventGrid.MouseDoubleClick += moEventGrid_MouseDoubleClick;
                }
            }
        }

        protected override NLog.Logger moLogger
        {
            get
            {
                return _Logger;
            }
        }

        public event UserNameChangedEventHandler UserNameChanged;

        public GridUserController(Engine poAMEngine, SuperGridControl poGrid, frmMain poFrmMain)
          : base(poAMEngine, poGrid, poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            // Assigning through the property hooks the double-click handler onto the same grid the
            // base controller is given.
            moEventGrid = poGrid;
            Logging.TraceLeaveMethods(this);
        }

        public override Image GetEntityImage(ImageSizes Size)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("user", Size);
        }

        public override string GetEntityName()
        {
            return LanguageHandler.AllText.Labels.T_Users;
        }

        protected override string GetStatusText(UsersRecord poRecord)
        {
            Logging.TraceEnterMethods(this);
            var result = poRecord.Active ? LanguageHandler.AllText.Labels.T_Active : LanguageHandler.AllText.Labels.T_Inactive;
            Logging.TraceLeaveMethods(this);
            return result;
        }

        protected override Image GetStatusImage(UsersRecord poRecord)
        {
            Logging.TraceEnterMethods(this);
            var result = poRecord.Active
                ? moAMEngine.AppHandler.IconHandler.GetImage("ok", ImageSizes.Size16x16)
                : moAMEngine.AppHandler.IconHandler.GetImage("excluded", ImageSizes.Size16x16);

            Logging.TraceLeaveMethods(this);
            return result;
        }

        /// <summary>
        /// Gives an empty string when the user has no LicenseAE; otherwise Manager and Developer
        /// get their own labels and any other level falls through to the Reporter label.
        /// </summary>
        private string GetAEditorText(UsersRecord poRecord)
        {
            Logging.TraceEnterMethods(this);
            var result = string.Empty;

            if (poRecord.LicenseAE)
            {
                switch (poRecord.UserLevelAE)
                {
                    case UserLevelAE.Manager:
                        result = LanguageHandler.AllText.Labels.T_AE_Manager;
                        break;
                    case UserLevelAE.Developer:
                        result = LanguageHandler.AllText.Labels.T_AE_Developer;
                        break;
                    default:
                        result = LanguageHandler.AllText.Labels.T_AE_Reporter;
                        break;
                }
            }

            Logging.TraceLeaveMethods(this);
            return result;
        }

        protected override void SetupControls()
        {
            Logging.TraceEnterMethods(this);
            // Clearing everything first means a repeated SetupControls rebuilds the columns rather
            // than appending duplicates.
            moGrid.PrimaryGrid.Rows.Clear();
            moGrid.PrimaryGrid.Columns.Clear();
            // Status and Type have no Tag, so UpdateGridRowByRecord fills them by matching the
            // header text: Status gets text plus an ok/excluded image, and Type gets the entity
            // name as info text.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Status) { Width = 20, AllowSelection = false, InfoImageAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Type) { Width = 34, AllowSelection = false, InfoImageAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter, InfoImage = moAMEngine.AppHandler.IconHandler.GetImage("user", ImageSizes.Size16x16) });

            // Tag holds the public field Name of UsersRecord, which UpdateGridRowByRecord reads by
            // reflection; if GetField finds no such field, the Tag is null and the column falls to
            // the header-name branch.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Name) { Width = 160, SortDirection = SortDirection.Ascending, Tag = typeof(UsersRecord).GetField("Name"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl), SortIndicator = SortIndicator.Auto });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_WinLogin) { Width = 160, Tag = typeof(UsersRecord).GetField("WinLogin"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl) });
            // Date columns render through a DateTimeInput whose custom format shows day.month.year
            // then hours:minutes in 24-hour time.
            var loCol = new GridColumn(LanguageHandler.AllText.Labels.T_LastLogin) { Width = 115, Tag = typeof(UsersRecord).GetField("LastLogin"), AllowEdit = false, DataType = typeof(DateTime), EditorType = typeof(GridDateTimeInputEditControl), RenderType = typeof(GridDateTimeInputEditControl) };
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).Format = DevComponents.Editors.eDateTimePickerFormat.Custom;

            moGrid.PrimaryGrid.Columns.Add(loCol);
            loCol = new GridColumn(LanguageHandler.AllText.Labels.T_ModifyDate) { Width = 115, Tag = typeof(UsersRecord).GetField("ModifyDate"), AllowEdit = false, DataType = typeof(DateTime), EditorType = typeof(GridDateTimeInputEditControl), RenderType = typeof(GridDateTimeInputEditControl) };
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).Format = DevComponents.Editors.eDateTimePickerFormat.Custom;

            moGrid.PrimaryGrid.Columns.Add(loCol);
            loCol = new GridColumn(LanguageHandler.AllText.Labels.T_CreateDate) { Width = 115, Tag = typeof(UsersRecord).GetField("CreateDate"), AllowEdit = false, DataType = typeof(DateTime), EditorType = typeof(GridDateTimeInputEditControl), RenderType = typeof(GridDateTimeInputEditControl) };
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).Format = DevComponents.Editors.eDateTimePickerFormat.Custom;

            moGrid.PrimaryGrid.Columns.Add(loCol);
            moGrid.PrimaryGrid.AllowRowResize = true;
            moGrid.PrimaryGrid.ShowColumnHeader = true;
            // Loading comes after the columns exist because AddGridRows creates one cell per
            // current column.
            ReloadUsersData();
            // Turns the active row, restored by ReloadUsersData, into a visible selection.
            if (moGrid.ActiveRow != null)
            {
                moGrid.ActiveRow.IsSelected = true;
            }

            Logging.TraceLeaveMethods(this);
        }

        protected override List<UsersRecord> GetAllRecords()
        {
            return moAMEngine.DAOReadAllUsers();
        }

        protected override void AddGridRows(List<UsersRecord> poRecordList)
        {
            Logging.TraceEnterMethods(this);

            var loGridPanel = moGrid.PrimaryGrid;
            loGridPanel.Rows.Clear();

            foreach (var loRecord in poRecordList)
            {
                // Inactive users are skipped unless bShowInactiveUsers is set.
                if ((loRecord.Active) || (bShowInactiveUsers))
                {
                    var loRow = new GridRow { RowHeight = 22, Tag = loRecord };

                    // One empty cell per column, so UpdateGridRowByRecord can address cells by
                    // column position.
                    for (int i = 0; i < moGrid.PrimaryGrid.Columns.Count; i++)
                    {
                        loRow.Cells.Add(new GridCell());
                    }

                    UpdateGridRowByRecord(loRow);
                    moGrid.PrimaryGrid.Rows.Add(loRow);
                }
            }

            // Column 1 is the Type column from SetupControls, and its width is fitted to the
            // widest cell across all rows; this depends on that column order.
            loGridPanel.Columns[1].Width = loGridPanel.Columns[1].GetMaximumCellSize(RowScope.AllRowsInGrid, true).Width;
            moGrid.Refresh();

            Logging.TraceLeaveMethods(this);
        }

        protected override void UpdateGridRowByRecord(GridRow poRow)
        {
            Logging.TraceEnterMethods(this);

            var loRecord = (UsersRecord)poRow.Tag;

            // Cell index kept in step with the column being visited.
            int i = 0;
            foreach (GridColumn loCol in moGrid.PrimaryGrid.Columns)
            {
                if (loCol.Tag != null)
                {
                    var loFieldInfo = (FieldInfo)loCol.Tag;
                    // The value is copied only when the record's runtime type is the type that
                    // declares the field; otherwise the cell keeps what it had.
                    if (loRecord.GetType().Equals(loFieldInfo.DeclaringType))
                    {
                        poRow.Cells[i].Value = loFieldInfo.GetValue(loRecord);
                    }
                }
                else
                {
                    // Untagged columns are identified by their localized header text, with a null
                    // on either side compared as an empty string.
                    if ((loCol.Name ?? "") == (LanguageHandler.AllText.Labels.T_Status ?? ""))
                    {
                        poRow.Cells[i].InfoText = GetStatusText(loRecord);
                        poRow.Cells[i].InfoImage = GetStatusImage(loRecord);
                    }
                    else if ((loCol.Name ?? "") == (LanguageHandler.AllText.Labels.T_Auditmanager ?? ""))
                    {
                        // Only a licensed user gets the Yes text; otherwise the cell is not
                        // written.
                        if (loRecord.LicenseAM)
                        {
                            poRow.Cells[i].Value = LanguageHandler.AllText.Labels.T_Yes;
                        }
                    }
                    else if ((loCol.Name ?? "") == (LanguageHandler.AllText.Labels.T_Auditeditor ?? ""))
                    {
                        poRow.Cells[i].Value = GetAEditorText(loRecord);
                    }
                    else if ((loCol.Name ?? "") == (LanguageHandler.AllText.Labels.T_Type ?? ""))
                    {
                        poRow.Cells[i].InfoText = GetEntityName();
                    }
                }
                // Advances for every column, tagged or not, so i always equals the column's
                // position.
                i += 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        protected override void UpdateContextMenuStates()
        {
        }

        /// <summary>
        /// Remembers the active record's ID, rebuilds all rows from fresh data and restores the
        /// active row by that ID; with no active row, Guid.Empty is passed.
        /// </summary>
        public void ReloadUsersData()
        {
            Logging.TraceEnterMethods(this);

            // Pauses the main form's assessments auto-refresh before the rebuild.
            moFrmMain.SuspendAssessmentsAutoRefresh();
            Guid loActiveRecordID = Guid.Empty;
            if (moGrid.ActiveRow != null)
            {
                loActiveRecordID = ((UsersRecord)moGrid.ActiveRow.Tag).ID;
            }
            AddGridRows(GetAllRecords());
            SetSelectedRowByRecordID(loActiveRecordID);

            Logging.TraceLeaveMethods(this);
        }

        public void DeleteInactiveUsers()
        {
            Logging.TraceEnterMethods(this);

            var loUsersToDeleteList = new List<UsersRecord>();

            // Only selected rows whose user is inactive are collected. If, say, three rows are
            // selected and one is inactive, the question appears and only that one user is
            // deleted.
            foreach (GridRow loRow in moGrid.PrimaryGrid.SelectedRows)
            {
                var loUser = (UsersRecord)loRow.Tag;
                if (! loUser.Active)
                {
                    loUsersToDeleteList.Add(loUser);
                }
            }

            // With no inactive user among the selection, no question is shown.
            if (loUsersToDeleteList.Count > 0)
            {
                var loResult = DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedUsersYN, LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (loResult == DialogResult.Yes)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    moAMEngine.DAODeleteInactiveUsers(loUsersToDeleteList);
                    // Reloading drops the deleted rows from the grid; SelectGridRow then also runs
                    // after the if block, whatever the answer.
                    ReloadUsersData();
                    SelectGridRow();
                    Cursor.Current = Cursors.Default;
                }
            }
            SelectGridRow();

            Logging.TraceLeaveMethods(this);
        }

        private void moEventGrid_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                // e.Y is measured from the top of the control, so a double-click on the column
                // header area is ignored and does not open the editor.
                if (e.Y > ((SuperGridControl)sender).PrimaryGrid.ColumnHeader.Bounds.Height)
                {
                    // The paired resume is in the finally block, so it runs even when EditUser
                    // throws.
                    moFrmMain.SuspendAssessmentsAutoRefresh();
                    EditUser();
                }
            }
            catch (Exception ex)
            {
                // A message starting with INF_, in any case, marks an informational exception: it
                // is logged at Info without the prefix and shown as a message. Anything else is
                // logged as an error and handed to HandleException.
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("GridUser.MouseDoubleClick: {0}", ex.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                }
                else
                {
                    moLogger.Error("GridUser.MouseDoubleClick: {0}", ex);
                    moFrmMain.HandleException(moFrmMain, ex, false);
                }
            }
            finally
            {
                // Restores the cursor that EditUser may have switched to wait.
                Cursor.Current = Cursors.Default;
                moFrmMain.ResumeAssessmentsAutoRefresh();
            }

            Logging.TraceLeaveMethods(this);
        }

        public void EditUser()
        {
            Logging.TraceEnterMethods(this);

            // With no active row or no record in its Tag, no dialog is shown and only the reload
            // at the end runs.
            if ((moGrid.ActiveRow != null) && (moGrid.ActiveRow.Tag != null))
            {
                moFrmMain.SuspendAssessmentsAutoRefresh();
                var loUser = (UsersRecord)moGrid.ActiveRow.Tag;

                // The dialog is prefilled with the current ID, name and Windows login; only
                // UserName is read back afterwards.
                var loFrmUserCu = new GUI.ModalForms.frmUserCUDialog() { UserID = loUser.ID, UserName = loUser.Name, UserWinLogin = loUser.WinLogin, StartPosition = FormStartPosition.CenterParent };
                bool blUsernameFree = true;

                // The user is locked before the dialog opens, and the finally block below releases
                // it, including when the dialog is cancelled or the update throws; after a taken
                // name the retry saves and releases it.
                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.User, loUser.ID, 100, "");
                try
                {
                    if (loFrmUserCu.ShowDialogEdit(moAMEngine, moFrmMain) == DialogResult.OK)
                    {
                        // prüfen ob der neue Benutzername noch verfügbar ist
                        if ((loFrmUserCu.UserName.ToUpper() ?? "") != (loUser.Name.ToUpper() ?? ""))
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            // The name counts as free when the lookup by real name returns null.
                            blUsernameFree = moAMEngine.DAOReadUserByRealName(loFrmUserCu.UserName) == null;
                        }

                        // On a taken name, the recursive call reopens the editor on the same
                        // active row with a new dialog, and every retry repeats this check.
                        if (!blUsernameFree)
                        {
                            string lsmessage = String.Format(LanguageHandler.AllText.Messages.Informations.T1_UsernameAlreadyTaken, loFrmUserCu.UserName);
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lsmessage, LanguageHandler.AllText.Labels.T_RefreshUC, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            loFrmUserCu.UserName = loUser.Name;
                            EditUser();
                            // The early return skips the reload here, because the nested EditUser
                            // call has already reloaded.
                            return;
                        }

                        // Keeps the old name before the record is overwritten, so the event can
                        // report both names.
                        string sOldUsername = loUser.Name;
                        loUser.Name = loFrmUserCu.UserName;
                        moAMEngine.DAOUpdateUser(loUser);

                        // Raised after every OK that saves, even when the name did not change, in
                        // which case old and new are equal.
                        UserNameChanged?.Invoke(sOldUsername, loUser.Name, loUser.WinLogin);
                    }
                }
                finally
                {
                    if (blUsernameFree) moAMEngine.UnLock(AMEngine.Engine.LockTarget.User, loUser.ID, "", false);
                }
            }

            // Runs on both the edited and the no-active-row paths, refreshing the rows so the grid
            // shows the saved name.
            ReloadUsersData();
            Logging.TraceLeaveMethods(this);
        }
    }
}
