/*
 * Shows user groups in a SuperGrid and lets the user create, edit and delete them through a modal
 * dialog. SetupControls builds five columns and fills them from the engine, and every reload
 * reselects the row that was active by its record ID. Membership edits and deletions of groups
 * assigned to assessments first lock each of those assessments through the engine. A WinForms
 * timer then refreshes the locks at a form-supplied interval until moLockTimer_Dispose stops it in
 * a finally block. The shared moAssessmentIDsToLock list must be filled before SetAssessmentsLock
 * runs, because both it and every tick read that list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.Editors;
using DevComponents.Editors.DateTimeAdv;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using auditDAO.Records;
using static PritaNex.Handler;
using RenviVik;
using AMEngine;
using AMEngine.Helper;
using RenvaTix.GUI.ModalForms;
using NLog;

namespace RenvaTix.GUIControllers
{
    /// <summary>
    /// Grid controller specialised for UsergroupsRecord; row Tags hold the record shown in that
    /// row.
    /// </summary>
    public class GridUserGroupController : GridRecordController<UsergroupsRecord>
    {
        #region Properties
        private readonly Logger _Logger = LogManager.GetCurrentClassLogger();

        protected override Logger moLogger => _Logger;

        /// <summary>
        /// Backing field for moLockTimer; assign through the property so the Tick handler follows
        /// the current timer.
        /// </summary>
        private System.Windows.Forms.Timer _LockTimer;

        /// <summary>
        /// Assessment IDs whose locks are held and refreshed; rebuilt before each edit or per
        /// deleted group, then read by SetAssessmentsLock and every tick.
        /// </summary>
        private List<Guid> moAssessmentIDsToLock;

        /// <summary>
        /// Synchronized accessors lock on this instance; the setter detaches Tick from the old
        /// timer before attaching it to the new one, so assigning null only unhooks the handler.
        /// </summary>
        private System.Windows.Forms.Timer moLockTimer
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _LockTimer;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_LockTimer != null)
                {
                    _LockTimer.Tick -= moLockTimer_Tick;
                }

                _LockTimer = value;
                if (_LockTimer != null)
                {
                    _LockTimer.Tick += moLockTimer_Tick;
                }
            }
        }

        private SuperGridControl _EventGrid;
        /// <summary>
        /// Same swap pattern as moLockTimer, wiring the grid's MouseDoubleClick to the edit
        /// handler.
        /// </summary>
        private SuperGridControl moEventGrid
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _EventGrid;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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
        #endregion

        #region Constructor

        /// <summary>
        /// The timer created here is not started, so no lock refresh happens until
        /// SetAssessmentsLock replaces it with a started one.
        /// </summary>
        public GridUserGroupController(Engine poAMEngine, SuperGridControl poGrid, frmMain poFrmMain) : base(poAMEngine, poGrid, poFrmMain)
        {
            Logging.TraceEnterMethods(this, "");
            moLockTimer = new System.Windows.Forms.Timer();
            moEventGrid = poGrid;

            Logging.TraceLeaveMethods(this, "");
        }

        #endregion

        #region Functions

        public override System.Drawing.Image GetEntityImage(PritaNex.IconHandler.ImageSizes Size)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("user_group", Size);
        }

        public override string GetEntityName()
        {
            return LanguageHandler.AllText.Labels.T_Usergroup;
        }

        /// <summary>
        /// Every user group reports the same OK status text, whatever the record holds.
        /// </summary>
        protected override string GetStatusText(UsergroupsRecord poRecord)
        {
            return LanguageHandler.AllText.Labels.T_OK;
        }

        /// <summary>
        /// Status image is likewise fixed, independent of the record.
        /// </summary>
        protected override System.Drawing.Image GetStatusImage(UsergroupsRecord poRecord)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("ok");
        }

        /// <summary>
        /// Rebuilds the grid from scratch; later code reaches columns by position (2, 3, 4), so the
        /// add order below must not change.
        /// </summary>
        protected override void SetupControls()
        {
            Logging.TraceEnterMethods(this, "");

            // Grid
            moGrid.PrimaryGrid.Rows.Clear();
            moGrid.PrimaryGrid.Columns.Clear();
            // Narrow type column that shows only the user group icon and can't be selected.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Type)
            {
                Width = 34,
                AllowSelection = false,
                InfoImageAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter,
                InfoImage = moAMEngine.AppHandler.IconHandler.GetImage("user_group")
            });
            // Tag carries the record field's FieldInfo (null if UsergroupsRecord has no public
            // field of that name); rows start sorted ascending by name.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Name)
            {
                Width = 250,
                SortDirection = SortDirection.Ascending,
                SortIndicator = SortIndicator.Auto,
                Tag = typeof(UsergroupsRecord).GetField("Name"),
                AllowEdit = false,
                DataType = typeof(string),
                EditorType = typeof(GridTextBoxXEditControl),
            });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_Description)
            {
                Width = 300,
                Tag = typeof(UsergroupsRecord).GetField("Description"),
                AllowEdit = false,
                DataType = typeof(string),
                EditorType = typeof(GridTextBoxXEditControl),
            });
            // Index 2 is Description, the third column added, so long descriptions wrap inside the
            // cell.
            moGrid.PrimaryGrid.Columns[2].CellStyles.Default.AllowWrap = DevComponents.DotNetBar.SuperGrid.Style.Tbool.True;
            // Index 3; the render control is cast and set to the custom day.month.year hour:minute
            // format right after adding.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_ModifyDate)
            {
                Width = 115,
                Tag = typeof(UsergroupsRecord).GetField("ModifyDate"),
                AllowEdit = false,
                DataType = typeof(DateTime),
                EditorType = typeof(GridDateTimeInputEditControl),
                RenderType = typeof(GridDateTimeInputEditControl)
            });
            ((GridDateTimeInputEditControl)moGrid.PrimaryGrid.Columns[3].RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((GridDateTimeInputEditControl)moGrid.PrimaryGrid.Columns[3].RenderControl).Format = eDateTimePickerFormat.Custom;
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(LanguageHandler.AllText.Labels.T_CreateDate)
            {
                Width = 115,
                Tag = typeof(UsergroupsRecord).GetField("CreateDate"),
                AllowEdit = false,
                DataType = typeof(DateTime),
                EditorType = typeof(GridDateTimeInputEditControl),
                RenderType = typeof(GridDateTimeInputEditControl)
            });
            ((GridDateTimeInputEditControl)moGrid.PrimaryGrid.Columns[4].RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((GridDateTimeInputEditControl)moGrid.PrimaryGrid.Columns[4].RenderControl).Format = eDateTimePickerFormat.Custom;

            moGrid.PrimaryGrid.AllowRowResize = true;
            moGrid.PrimaryGrid.ShowColumnHeader = true;

            // Rows are loaded only after all columns exist.
            ReloadUserGroupsData();

            // Marks the active row selected so the highlight matches the active record after the
            // rebuild.
            if (moGrid.ActiveRow != null)
                moGrid.ActiveRow.IsSelected = true;

            Logging.TraceLeaveMethods(this, "");
        }

        protected override List<UsergroupsRecord> GetAllRecords()
        {
            return moAMEngine.DAOReadAllUsergroups();
        }


        #endregion

        #region Events

        protected override void UpdateContextMenuStates()
        {
            // Not implemented!
        }

        #endregion

        #region --- Reloads ---

        /// <summary>
        /// Remembers the active record's ID (Guid.Empty when no row is active), reloads all records
        /// into the grid, then passes that ID to SetSelectedRowByRecordID.
        /// </summary>
        public void ReloadUserGroupsData()
        {
            Logging.TraceEnterMethods(this, "");

            moFrmMain.SuspendAssessmentsAutoRefresh();
            Guid loActiveRowID = Guid.Empty;
            if (moGrid.ActiveRow != null)
            {
                // Requires the active row's Tag to be a UsergroupsRecord; the cast throws
                // otherwise.
                loActiveRowID = ((UsergroupsRecord)moGrid.ActiveRow.Tag).ID;
            }

            AddGridRows(GetAllRecords());

            SetSelectedRowByRecordID(loActiveRowID);

            Logging.TraceLeaveMethods(this, "");
        }

        #endregion

        #region Context-Menu Events

        /// <summary>
        /// Double-clicks in the column header area (e.Y not below the header height) are ignored;
        /// others open the edit flow.
        /// </summary>
        private void moEventGrid_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                if (e.Y > ((SuperGridControl)sender).PrimaryGrid.ColumnHeader.Bounds.Height)
                {
                    moFrmMain.SuspendAssessmentsAutoRefresh();
                    EditUserGroup();
                }
            }
            catch (Exception exc)
            {
                // Messages whose first four characters are "INF_" in any case are logged without
                // that prefix at info level and shown as they are; all others go to the general
                // exception handler.
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("GridUsergroup_MouseDoubleClick: {0}", exc.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, exc.Message);
                }
                else
                {
                    moLogger.Error("GridUsergroup_MouseDoubleClick: {0}", exc);
                    moFrmMain.HandleException(moFrmMain, exc, false);
                }
            }
            finally
            {
                // Runs on every exit, so the cursor and assessment auto-refresh are restored even
                // when editing throws.
                Cursor.Current = Cursors.Default;
                moFrmMain.ResumeAssessmentsAutoRefresh();
            }
            Logging.TraceLeaveMethods(this, "");
        }

        // Checks if a useergroup is already deleted
        private bool IsUsergroupDeleted(UsergroupsRecord poUGR)
        {
            Logging.TraceEnterMethods(this, "");
            Boolean llDeleted = false;

            // A null result for the group's ID means it no longer exists; the user is told, the
            // grid is reloaded and true is returned.
            if (moAMEngine.DAOReadUsergroup(poUGR.ID) == null)
            {
                String lsText = String.Format(LanguageHandler.AllText.Messages.Informations.T1_UsergroupIsDeleted, poUGR.Name);
                moFrmMain.InfoMsgDialog(moFrmMain, lsText);
                ReloadUserGroupsData();
                llDeleted = true;
            }
            Logging.TraceLeaveMethods(this, "");
            return llDeleted;
        }

        // Create new usergroup
        public void CreateUsergroup()
        {
            Logging.TraceEnterMethods(this, "");
            // Starts as the active row's record, so if creation throws this record is what the
            // finally block reselects.
            UsergroupsRecord loUGR = null;
            if (moGrid.ActiveRow != null && moGrid.ActiveRow.Tag != null)
            {
                loUGR = (UsergroupsRecord)moGrid.ActiveRow.Tag;
            }

            frmUsergroupCUDialog loUsergroupDlg = new frmUsergroupCUDialog
            {
                StartPosition = FormStartPosition.CenterParent
            };

            // Reloads first so the default-name numbering sees the latest group names.
            ReloadUserGroupsData();
            List<string> loAllUsergroupNames = new List<string>();
            foreach (GridRow loRow in moGrid.PrimaryGrid.Rows)
            {
                // Cells are read by the Name column's header text, so this key must match the
                // label used in SetupControls.
                loAllUsergroupNames.Add(loRow[LanguageHandler.AllText.Labels.T_Name].Value.ToString());
            }
            // The number found among existing names is handed to the create dialog.
            int liNextFreeFileNumber = StringFunctions.GetNextFileNumber(loAllUsergroupNames, LanguageHandler.AllText.Specials.T_NewUsergroupDefaultName, true);

            if (loUsergroupDlg.ShowDialogCreate(moAMEngine, liNextFreeFileNumber, moFrmMain) == DialogResult.OK)
            {
                Cursor.Current = Cursors.WaitCursor;
                // ID is generated here so the same value can attach the dialog's users to the new
                // group.
                Guid lgNewUGID = Guid.NewGuid();
                try
                {
                    loUGR = moAMEngine.CreateNewUserGroup(lgNewUGID, loUsergroupDlg.UsergroupName, loUsergroupDlg.UsergroupDescription);
                    // Membership rows are written only when the dialog returned at least one user.
                    if (loUsergroupDlg.loUsergroupUserList.Count > 0)
                    {
                        moAMEngine.DAOCreateUsergroupUsers(lgNewUGID, loUsergroupDlg.loUsergroupUserList);
                    }
                }
                catch (Exception)
                {
                    // Rethrows to the caller; the finally block still reloads and selects the new
                    // group, or the previous active one if creation failed.
                    throw;
                }
                finally
                {
                    ReloadUserGroupsData();
                    if (loUGR != null)
                    {
                        SetSelectedRowByRecordID(loUGR.ID);
                    }
                }
                // Reached only when creation succeeded, because the rethrow skips it.
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        // Edits a usergroup
        public void EditUserGroup()
        {
            // Rereads the selected group, opens the edit dialog, saves name and description, and
            // replaces membership under assessment locks only when users changed.
            Logging.TraceEnterMethods(this, "");

            // Quit if an invalid record is selected
            if (moGrid.ActiveRow != null && moGrid.ActiveRow.Tag != null)
            {
                // Auto-refresh is suspended while the dialog and database writes run.
                moFrmMain.SuspendAssessmentsAutoRefresh();
                UsergroupsRecord loUGR = (UsergroupsRecord)moGrid.ActiveRow.Tag;

                // Check if entry was deleted
                if (IsUsergroupDeleted(loUGR))
                    return;

                // Reread data from db
                loUGR = moAMEngine.DAOReadUsergroup(loUGR.ID);
                // Replaces the row's Tag with the fresh database copy so the dialog and the update
                // work on current values.
                moGrid.ActiveRow.Tag = loUGR;

                frmUsergroupCUDialog loUsergroupDlg = new frmUsergroupCUDialog
                {
                    UsergroupName = loUGR.Name,
                    UsergroupDescription = loUGR.Description,
                    StartPosition = FormStartPosition.CenterParent
                };

                // The deletion check is repeated because the group may have been removed while the
                // dialog was open.
                if (loUsergroupDlg.ShowDialogEdit(moAMEngine, loUGR, moFrmMain) == DialogResult.OK)
                {
                    // Check if entry was deleted
                    if (IsUsergroupDeleted(loUGR))
                        return;

                    Cursor.Current = Cursors.WaitCursor;

                    loUGR.Name = loUsergroupDlg.UsergroupName;
                    loUGR.Description = loUsergroupDlg.UsergroupDescription;

                    // Name and description are saved before and independent of any lock; only
                    // membership changes need the assessment locks.
                    moAMEngine.DAOUpdateUsergroups(new List<UsergroupsRecord> { loUGR });

                    try
                    {
                        if (loUsergroupDlg.UsergroupUserChanged)
                        {
                            Cursor.Current = Cursors.WaitCursor;

                            // Get lock for every assessment including the usergroup
                            moAssessmentIDsToLock = new List<Guid>();
                            List<auditDAO.Records.AssessmentUsergroupRecord> loUsergroupAssessments = new List<auditDAO.Records.AssessmentUsergroupRecord>();
                            foreach (auditDAO.Records.AssessmentUsergroupRecord loUGAR in moAMEngine.DAOReadUsergroupAssessments(loUGR.ID))
                            {
                                moAssessmentIDsToLock.Add(loUGAR.idAssessment);
                                loUsergroupAssessments.Add(loUGAR);
                            }
                            // Short-circuit: with no assigned assessments no lock is requested,
                            // otherwise every assessment must be locked before membership is
                            // replaced.
                            if ((loUsergroupAssessments.Count == 0) || SetAssessmentsLock())
                            {
                                // Delete usergroup users
                                moAMEngine.DAODeleteUsergroupUsers(moAMEngine.DAOReadUsergroupUsers(loUGR.ID));

                                // Create usergroup users
                                if (loUsergroupDlg.loUsergroupUserList.Count > 0)
                                {
                                    // Membership is replaced wholesale: all existing rows were
                                    // deleted just above and the dialog's full list is written
                                    // back.
                                    moAMEngine.DAOCreateUsergroupUsers(loUGR.ID, loUsergroupDlg.loUsergroupUserList);
                                }

                                // Refresh all assigned assessments
                                RefreshPermissions(loUsergroupAssessments);
                                // Reloads after the permissions of all assigned assessments have
                                // been refreshed.
                                ReloadUserGroupsData();
                            }
                            else
                            {
                                // Error handling
                                String lsText = LanguageHandler.AllText.Messages.Informations.T_UserGroupEdit + Environment.NewLine + LanguageHandler.AllText.Messages.Informations.T_RetryLater;
                                // Shown when any assessment lock could not be obtained; membership
                                // stays unchanged.
                                DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lsText, LanguageHandler.AllText.Labels.T_EditUsergroup + ": " + loUGR.Name, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                    finally
                    {
                        // The grid is reloaded and the group reselected only when name or
                        // description changed; membership alone does not alter the visible
                        // columns.
                        if (loUsergroupDlg.UsergroupNameChanged || loUsergroupDlg.UsergroupDescChanged)
                        {
                            ReloadUserGroupsData();
                            if (loUGR != null)
                            {
                                SetSelectedRowByRecordID(loUGR.ID);
                            }
                        }
                        // Always stops the refresh timer, so locks are renewed only while this
                        // edit runs.
                        moLockTimer_Dispose();
                        Cursor.Current = Cursors.Default;
                    }
                }
                else
                {
                    // Cancelled dialog: reloads and reselects so the grid reflects the database.
                    ReloadUserGroupsData();
                    if (loUGR != null)
                    {
                        SetSelectedRowByRecordID(loUGR.ID);
                    }
                }
            }

            Logging.TraceLeaveMethods(this, "");
        }

        // Refresh all assigned assessments
        private void RefreshPermissions(List<auditDAO.Records.AssessmentUsergroupRecord> poUsergroupAssessments)
        {
            // Recomputes container permissions for each given assessment, showing progress, and
            // collects failures into one summary instead of stopping at the first.
            Logging.TraceEnterMethods(this, "");

            if (poUsergroupAssessments.Count > 0)
            {
                var loAllText = LanguageHandler.AllText.Labels;

                // Progress maximum is count + 1: for 3 assessments that is 4 steps, one per
                // assessment plus the final step after the loop.
                PritaNex.Handler.ShowProgress(loAllText.T_Permissions + " " + loAllText.T_RefreshLC, "", true, poUsergroupAssessments.Count + 1, moFrmMain);
                List<String> loErrorListInfo = new List<String>();
                String lcName = "";
                Int32 liCnt = 0;
                foreach (auditDAO.Records.AssessmentUsergroupRecord loUGAR in poUsergroupAssessments)
                {
                    // The name is read before the update so a failure entry can still name its
                    // assessment.
                    lcName = moAMEngine.DAOReadAssessmentById(loUGAR.idAssessment).Name;
                    PritaNex.Handler.NextProgressStep(lcName + "...");
                    liCnt++;
                    try
                    {
                        // A failure here is recorded and the loop moves on to the next assessment.
                        moAMEngine.UpdateContainerPermissions(loUGAR.idAssessment);
                    }
                    catch (Exception exc)
                    {
                        if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                        {
                            moLogger.Info("EditUsergroup: {0}", exc.Message.Substring(4));
                            // Info failures are listed without the "INF_" prefix; other failures
                            // keep their full message.
                            loErrorListInfo.Add(String.Format("{0} ({1})", lcName, exc.Message.Substring(4)));
                        }
                        else
                        {
                            moLogger.Error("EditUsergroup: {0}", exc);
                            loErrorListInfo.Add(String.Format("{0} ({1})", lcName, exc.Message));
                        }
                    }
                }
                // Final progress step fills the count + 1 maximum before the assessments are
                // reloaded.
                PritaNex.Handler.NextProgressStep(lcName + "...");
                moFrmMain.ReloadAssessments();
                // Keeps the completed progress display visible for half a second before closing
                // it.
                System.Threading.Thread.Sleep(500);
                PritaNex.Handler.CloseProgress();
                Cursor.Current = Cursors.Default;
                if (loErrorListInfo.Count > 0)
                {
                    // Fixed header text followed by one "name (message)" line per failed
                    // assessment.
                    lcName = "%Bitte führen Sie die Berechtigungsaktualisierung für folgende Prüfungen manuell durch:" + Environment.NewLine;
                    foreach (String lsInfo in loErrorListInfo)
                    {
                        lcName = lcName + Environment.NewLine + lsInfo;
                    }
                    DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lcName, loAllText.T_Permissions + " " + loAllText.T_RefreshLC, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }

            Logging.TraceLeaveMethods(this, "");
        }

        // Deletes all selected user groups
        public void DeleteSelectedUserGroups()
        {
            // Deletes every selected group after one overall confirmation; groups assigned to
            // assessments are locked and confirmed again one by one.
            Logging.TraceEnterMethods(this, "");

            List<UsergroupsRecord> loUsergroupsSelect = new List<UsergroupsRecord>();

            foreach (GridRow loRow in moGrid.PrimaryGrid.SelectedRows)
            {
                // Collects the selected records before any deletion changes the grid.
                loUsergroupsSelect.Add((UsergroupsRecord)loRow.Tag);
            }

            // With no selected rows the question is not asked and nothing happens.
            if (loUsergroupsSelect.Count > 0 && DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedUsergroupsYN, LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                foreach (var loUsergroup in loUsergroupsSelect)
                {
                    try
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // Rebuilt for each group so the timer refreshes locks only for the group
                        // being processed.
                        moAssessmentIDsToLock = new List<Guid>();
                        List<auditDAO.Records.AssessmentUsergroupRecord> loUsergroupAssessments = new List<auditDAO.Records.AssessmentUsergroupRecord>();
                        // Get lock for every assessment including the usergroup
                        foreach (auditDAO.Records.AssessmentUsergroupRecord loUGAR in moAMEngine.DAOReadUsergroupAssessments(loUsergroup.ID))
                        {
                            moAssessmentIDsToLock.Add(loUGAR.idAssessment);
                            loUsergroupAssessments.Add(loUGAR);
                        }
                        // Groups without assessments are deleted straight away, with no lock and
                        // no second question.
                        if (loUsergroupAssessments.Count == 0)
                        {
                            // No assessments with usergroup, so use delete usergrooup without lock!
                            moAMEngine.DAODeleteUsergroups(new List<UsergroupsRecord> { loUsergroup });
                        }
                        else if (SetAssessmentsLock())
                        {
                            // For assessments A and B this builds NewLine, NewLine, "- A",
                            // NewLine, "- B", NewLine: the first entry seeds a leading line break,
                            // missing assessments are skipped, and a trailing break is added.
                            String lsAssessmentList = "";
                            foreach (auditDAO.Records.AssessmentUsergroupRecord loUGAR in loUsergroupAssessments)
                            {
                                auditDAO.Records.AssessmentsRecord loAR = moAMEngine.DAOReadAssessmentById(loUGAR.idAssessment);
                                if (String.IsNullOrEmpty(lsAssessmentList))
                                {
                                    lsAssessmentList = Environment.NewLine;
                                }
                                if (loAR != null)
                                {
                                    lsAssessmentList = lsAssessmentList + Environment.NewLine + "- " + loAR.Name;
                                }
                            }
                            if (!String.IsNullOrEmpty(lsAssessmentList))
                            {
                                lsAssessmentList = lsAssessmentList + Environment.NewLine;
                            }
                            // The list is inserted into the group-assigned message, followed by
                            // the note about users and the per-group delete question.
                            String lsText = String.Format(LanguageHandler.AllText.Messages.Informations.T2_UserGroupAssigned, loUsergroup.Name, lsAssessmentList + Environment.NewLine) + " ";
                            lsText = lsText + String.Format(LanguageHandler.AllText.Messages.Informations.T1_UsersShouldSendData, Environment.NewLine) + Environment.NewLine + Environment.NewLine;
                            lsText += LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedUsergroupYN;
                            // Answering No keeps this group and continues with the next selected
                            // one.
                            if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lsText, LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                            {
                                Cursor.Current = Cursors.WaitCursor;
                                moAMEngine.DAODeleteUsergroups(new List<UsergroupsRecord> { loUsergroup });
                                // Permissions are refreshed only for assessments of a group that
                                // was actually deleted.
                                RefreshPermissions(loUsergroupAssessments);
                            }
                        }
                        else
                        {
                            // Error handling
                            String lsText = LanguageHandler.AllText.Messages.Informations.T_UserGroupDelete + Environment.NewLine + LanguageHandler.AllText.Messages.Informations.T_RetryLater;
                            // Lock failure leaves this group in place and moves on to the next
                            // one.
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lsText, LanguageHandler.AllText.Labels.T_DeleteUsergroup + ": " + loUsergroup.Name, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }
                    }
                    catch (Exception)
                    {
                        // Do nothing, exception itself is already handled in engine-procedure, controller only needed for unlocking records
                    }
                    finally
                    {
                        // Stops this group's lock refresh before the next group rebuilds the ID
                        // list.
                        moLockTimer_Dispose();
                        Cursor.Current = Cursors.Default;
                    }
                }
            }

            Logging.TraceLeaveMethods(this, "");
        }
        #endregion

        #region Lock-Timer
        /// <summary>
        /// Locks every listed assessment; if any call throws, false is returned before a timer
        /// exists, and locks taken earlier in the loop are left as they were.
        /// </summary>
        private bool SetAssessmentsLock()
        {
            Logging.TraceEnterMethods(this, "");
            Boolean llRetVal;
            try
            {
                foreach (Guid loAID in moAssessmentIDsToLock)
                {
                    moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAID, moFrmMain.RecordLockDuration, "");
                }
                llRetVal = true;
            }
            catch (Exception)
            {
                return false;
            }
            // Assigning through the property unhooks Tick from the previous timer and hooks it to
            // this one, which renews the locks every interval.
            moLockTimer = new System.Windows.Forms.Timer
            {
                Interval = moFrmMain.RecordLockTimerInterval
            };
            moLockTimer.Start();

            Logging.TraceLeaveMethods(this, "");
            return llRetVal;
        }

        /// <summary>
        /// Stops and disposes the current timer if there is one; setting the property to null also
        /// unhooks Tick, so calling this without a timer does nothing.
        /// </summary>
        private void moLockTimer_Dispose()
        {
            Logging.TraceEnterMethods(this, "");
            if (moLockTimer != null)
            {
                moLockTimer.Stop();
                moLockTimer.Dispose();
            }
            moLockTimer = null;
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Renews each lock for another lock duration; on the first failure the timer stops, the
        /// rest of that pass is skipped and the error is reported.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");

            try
            {
                foreach (Guid loAID in moAssessmentIDsToLock)
                {
                    moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAID, moFrmMain.RecordLockDuration, "");
                }
            }
            catch (Exception exc)
            {
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", exc);
                moFrmMain.HandleException(moFrmMain, exc, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion
    }
}
