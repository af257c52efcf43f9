/*
 * Lists assessments in a SuperGrid as the list counterpart of the calendar, filling the
 * GridRecordController base with record access, status texts and images, and the rules for the
 * context menu. SetupControls builds the menu and the columns. RefreshOrReloadGridRows loads the
 * records into moARL and the rows, applies the main form's visibility flags and text filter,
 * selects a record and, on request, raises AssessmentsReloaded so the calendar follows.
 * UpdateAssessmentFromCalendar and DeleteAssessmentFromCalendar carry changes the other way,
 * raising nothing. Every menu command except the view switches runs inside RunMenuCommand, which
 * suspends the main form's auto refresh and resumes it afterwards, and every state change rereads
 * the stored record before acting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using AMEngine;
using AMEngine.Helper;
using RenviVik;
using RenvaTix.GUI;
using RenvaTix.GUI.ModalForms;
using auditDAO.Records;
using DevComponents.DotNetBar.SuperGrid;

namespace RenvaTix.GUIControllers
{
    /// <summary>
    /// Grid controller for the list view of the assessments: one row per assessment, the same
    /// commands as the calendar (create, copy, edit, time entries, activate, deactivate, lock,
    /// archive, delete, final report, view switch), but acting on every selected row where the
    /// command allows several.
    /// </summary>
    public class GridAssessmentController : GridRecordController<AssessmentsRecord>
    {
        /// <summary>
        /// poARL is the list now shown, poAR the record to select, and pbIsAutorefresh is passed
        /// through unchanged from the caller of the reload.
        /// </summary>
        internal delegate void AssessmentsReloadedEventHandler(List<AssessmentsRecord> poARL, AssessmentsRecord poAR, bool pbIsAutorefresh);

        /// <summary>
        /// Raised by RefreshOrReloadGridRows when pbRaiseevent is set, and by
        /// DeleteSelectedAssessments for a record whose stored state made it keep the row.
        /// </summary>
        internal event AssessmentsReloadedEventHandler AssessmentsReloaded;

        internal delegate void AssessmentDeletedEventHandler(AssessmentsRecord poAR);

        /// <summary>
        /// Raised once for each removed row, including rows whose assessment was already gone from
        /// the database.
        /// </summary>
        internal event AssessmentDeletedEventHandler AssessmentDeleted;

        internal delegate void ShowAsMonthViewClickEventHandler();

        /// <summary>
        /// The view switches are raised straight from the View submenu, outside RunMenuCommand;
        /// without a subscriber a click does nothing.
        /// </summary>
        internal event ShowAsMonthViewClickEventHandler ShowAsMonthViewClick;

        internal delegate void ShowAsYearViewClickEventHandler();

        internal event ShowAsYearViewClickEventHandler ShowAsYearViewClick;

        internal delegate void ShowAsTimelineViewClickEventHandler();

        internal event ShowAsTimelineViewClickEventHandler ShowAsTimelineViewClick;

        internal delegate void ShowAsListViewClickEventHandler();

        internal event ShowAsListViewClickEventHandler ShowAsListViewClick;

        internal delegate void BuildFinalReportEventHandler(AssessmentsRecord poAR);

        /// <summary>
        /// Raised through RunMenuCommand with the record that was active when clicked, and only
        /// when one was active.
        /// </summary>
        internal event BuildFinalReportEventHandler BuildFinalReport;

        private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The base class logs through this override, so its entries carry this class's logger
        /// name.
        /// </summary>
        protected override NLog.Logger moLogger => _Logger;

        /// <summary>
        /// One menu serves every row; which items are enabled is decided anew in
        /// UpdateContextMenuStates from the current selection.
        /// </summary>
        private readonly ContextMenuStrip moCM = new ContextMenuStrip();
        private ToolStripMenuItem moCICreate;
        private ToolStripMenuItem moCICopy;
        private ToolStripMenuItem moCIEdit;
        private ToolStripMenuItem moCITimeEntries;
        private ToolStripMenuItem moCIActivate;
        private ToolStripMenuItem moCIDeactivate;
        private ToolStripMenuItem moCILock;
        private ToolStripMenuItem moCIArchive;
        private ToolStripMenuItem moCIDelete;
        private ToolStripMenuItem moCIBuildFinalReport;
        private ToolStripMenuItem moCIRefreshList;

        /// <summary>
        /// This is the in-memory list behind the rows. A reload replaces it,
        /// UpdateAssessmentFromCalendar swaps single entries, and RemoveRow drops them. The names
        /// used for numbering come from it, so hidden rows count as well.
        /// </summary>
        private List<AssessmentsRecord> moARL = new List<AssessmentsRecord>();

        private SuperGridControl _EventGrid;

        /// <summary>
        /// Double-clicking a row edits its assessment; the handler moves with the grid.
        /// </summary>
        private SuperGridControl moEventGrid
        {
            // Synchronized accessors lock on the instance, so swapping the grid and moving the
            // handler are not interleaved between threads.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _EventGrid;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Unhooking first means a replaced grid no longer opens dialogs through this
                // controller, and a grid that is set again does not get the handler twice.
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

        public GridAssessmentController(Engine poAMEngine, SuperGridControl poGrid, frmMain poFrmMain)
            : base(poAMEngine, poGrid, poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            // Going through the property attaches the double-click handler to the same grid the
            // base class was given.
            moEventGrid = poGrid;
            Logging.TraceLeaveMethods(this);
        }

        public override Image GetEntityImage(PritaNex.IconHandler.ImageSizes Size)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("assessment", Size);
        }

        public override string GetEntityName()
        {
            return PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment;
        }

        /// <summary>
        /// The users of the active assessment by name, for the assessment report. Inactive users
        /// keep their row; the report marks them.
        /// </summary>
        public SortedDictionary<string, AssessmentUserRecord> UserData
        {
            // Returns null when no record is active, and an empty dictionary when the active
            // assessment has no users. The keys are user names, so of two users with the same name
            // only the one read last stays. An assessment user whose ID is missing from the user
            // list, or whose name is null, is left out.
            get
            {
                Logging.TraceEnterMethods(this);
                SortedDictionary<string, AssessmentUserRecord> loUserData = null;
                AssessmentsRecord loAR = GetActiveRecord();
                if (loAR != null)
                {
                    loUserData = new SortedDictionary<string, AssessmentUserRecord>();
                    // The ID-to-name lookup is built once, so each assessment user costs a
                    // dictionary lookup rather than a database read.
                    Dictionary<Guid, string> loNames = new Dictionary<Guid, string>();
                    foreach (UsersRecord loUser in moAMEngine.DAOReadAllUsers())
                    {
                        loNames[loUser.ID] = loUser.Name;
                    }
                    foreach (AssessmentUserRecord loAUR in moAMEngine.DAOReadAssessmentUsers(loAR.ID))
                    {
                        string lsName;
                        if (loNames.TryGetValue(loAUR.idUser, out lsName) && lsName != null)
                        {
                            loUserData[lsName] = loAUR;
                        }
                    }
                }
                Logging.TraceLeaveMethods(this);
                return loUserData;
            }
        }

        /// <summary>
        /// The external references of the active assessment, grouped by their name, for the
        /// assessment report.
        /// </summary>
        public Dictionary<string, List<ExternalReferencesRecord>> ExternalReferencesData
        {
            // Returns null when no record is active. References with a null Name are grouped under
            // the empty string. For example, references named "A", "A" and null give "A" with two
            // entries and "" with one.
            get
            {
                Logging.TraceEnterMethods(this);
                Dictionary<string, List<ExternalReferencesRecord>> loData = null;
                AssessmentsRecord loAR = GetActiveRecord();
                if (loAR != null)
                {
                    loData = new Dictionary<string, List<ExternalReferencesRecord>>();
                    foreach (ExternalReferencesRecord loERR in moAMEngine.DAOReadExternalReferences(loAR.ID))
                    {
                        string lsKey = loERR.Name ?? "";
                        if (!loData.ContainsKey(lsKey))
                        {
                            loData.Add(lsKey, new List<ExternalReferencesRecord>());
                        }
                        loData[lsKey].Add(loERR);
                    }
                }
                Logging.TraceLeaveMethods(this);
                return loData;
            }
        }

        protected override string GetStatusText(AssessmentsRecord poRecord)
        {
            // The text depends only on the state, so rows sharing a state show the same status
            // text.
            return GUIStaticMethods.AssessmentStateText(poRecord.State);
        }

        /// <summary>
        /// The same pictures as the calendar entries: locked, activated, and deactivated for every
        /// other state.
        /// </summary>
        protected override Image GetStatusImage(AssessmentsRecord poRecord)
        {
            Logging.TraceEnterMethods(this);
            Image loResult;
            // A created assessment falls through to the deactivated picture, so only the locked
            // and activated states have their own pictures.
            if (poRecord.State == AssessmentsRecord.AssessmentState.Completed)
            {
                loResult = moAMEngine.AppHandler.IconHandler.GetImage("assessment_locked");
            }
            else if (poRecord.State == AssessmentsRecord.AssessmentState.Activated)
            {
                loResult = moAMEngine.AppHandler.IconHandler.GetImage("assessment_activated");
            }
            else
            {
                loResult = moAMEngine.AppHandler.IconHandler.GetImage("assessment_deactivated");
            }
            Logging.TraceLeaveMethods(this);
            return loResult;
        }

        protected override List<AssessmentsRecord> GetAllRecords()
        {
            return moAMEngine.DAOReadAllAssessments();
        }

        protected override void SetupControls()
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;
            PritaNex.IconHandler loIH = moAMEngine.AppHandler.IconHandler;

            // The handlers given here are the click wrappers below, which all run through
            // RunMenuCommand.
            moCICreate = new ToolStripMenuItem(loLabels.T_NewAssessment + "...", loIH.GetImage("assessment_add"), CreateAssessmentClick);
            moCICopy = new ToolStripMenuItem(loLabels.T_Copy, loIH.GetImage("assessment_copy"), CopyAssessmentClick);
            moCIEdit = new ToolStripMenuItem(loLabels.T_EditUC + "...", loIH.GetImage("edit"), EditAssessmentClick);
            moCITimeEntries = new ToolStripMenuItem(loLabels.T_TimeEntries + "...", loIH.GetImage("time-table"), EditTimeEntriesClick);
            moCIActivate = new ToolStripMenuItem(loLabels.T_Activate, loIH.GetImage("assessment_activated"), ActivateAssessmentsClick);
            moCIDeactivate = new ToolStripMenuItem(loLabels.T_Deactivate, loIH.GetImage("assessment_deactivated"), DeactivateAssessmentsClick);
            moCILock = new ToolStripMenuItem(loLabels.T_Lock, loIH.GetImage("assessment_locked"), LockAssessmentsClick);
            moCIArchive = new ToolStripMenuItem(loLabels.T_Archive, loIH.GetImage("archive"), ArchiveAssessmentsClick);
            moCIDelete = new ToolStripMenuItem(loLabels.T_Delete, loIH.GetImage("delete"), DeleteAssessmentsClick);
            moCIBuildFinalReport = new ToolStripMenuItem(loLabels.T_Report + " " + loLabels.T_BuildLC + "...", loIH.GetImage("word_build"), BuildFinalReportClick);
            moCIRefreshList = new ToolStripMenuItem(loLabels.T_RefreshUC, loIH.GetImage("refresh"), RefreshListClick);
            ToolStripMenuItem loTSViewSubMenue = new ToolStripMenuItem(loLabels.T_View + "...");
            // These items invoke the view events directly, so the host that handles them also
            // decides which view appears.
            loTSViewSubMenue.DropDownItems.Add(new ToolStripMenuItem(loLabels.T_List, loIH.GetImage("assessment_view_list"), (s, e) => ShowAsListViewClick?.Invoke()));
            loTSViewSubMenue.DropDownItems.Add(new ToolStripMenuItem(loLabels.T_Month, loIH.GetImage("assessment_view_month"), (s, e) => ShowAsMonthViewClick?.Invoke()));
            loTSViewSubMenue.DropDownItems.Add(new ToolStripMenuItem(loLabels.T_Year, loIH.GetImage("assessment_view_year"), (s, e) => ShowAsYearViewClick?.Invoke()));
            loTSViewSubMenue.DropDownItems.Add(new ToolStripMenuItem(loLabels.T_TimeLine, loIH.GetImage("assessment_view_timeline"), (s, e) => ShowAsTimelineViewClick?.Invoke()));

            // The separators group the commands: create, copy, single-record editing, state
            // changes, the report, the view switch, and refresh.
            moCM.Items.Add(moCICreate);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(moCICopy);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(moCIEdit);
            moCM.Items.Add(moCITimeEntries);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(moCIActivate);
            moCM.Items.Add(moCIDeactivate);
            moCM.Items.Add(moCILock);
            moCM.Items.Add(moCIArchive);
            moCM.Items.Add(moCIDelete);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(moCIBuildFinalReport);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(loTSViewSubMenue);
            moCM.Items.Add(new ToolStripSeparator());
            moCM.Items.Add(moCIRefreshList);
            moGrid.ContextMenuStrip = moCM;

            // Rows and columns are cleared first, so running setup again does not duplicate the
            // columns.
            moGrid.PrimaryGrid.Rows.Clear();
            moGrid.PrimaryGrid.Columns.Clear();
            // Multi-selection is what lets the state commands and delete act on several rows,
            // through GetSelectedRecords.
            moGrid.PrimaryGrid.MultiSelect = true;
            // The status and type columns have no Tag, so they show pictures rather than a record
            // field, and AllowSelection false keeps them out of cell selection.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Status) { Width = 20, AllowSelection = false, InfoImageAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Type) { Width = 34, AllowSelection = false, InfoImageAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter, InfoImage = GetEntityImage(PritaNex.IconHandler.ImageSizes.Size16x16) });
            // Each Tag holds the record field that UpdateGridRowByRecord reads into the column.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Name) { Width = 220, SortDirection = SortDirection.Ascending, Tag = typeof(AssessmentsRecord).GetField("Name"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl), SortIndicator = SortIndicator.Auto });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Subject) { Width = 160, Tag = typeof(AssessmentsRecord).GetField("Subject"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl) });
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Template) { Width = 160, Tag = typeof(AssessmentsRecord).GetField("TemplateName"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl) });
            // DataType double makes this column sort numerically, so version 10 sorts after 9
            // instead of before it as text would.
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Version) { Width = 60, Tag = typeof(AssessmentsRecord).GetField("TemplateVersion"), AllowEdit = false, DataType = typeof(double), EditorType = typeof(GridTextBoxXEditControl) });
            // The dates show day.month.year, for example 05.03.2024.
            foreach (string lsField in new[] { "StartDate", "EndDate" })
            {
                // The date renderer has to be configured through its RenderControl, which is cast
                // to the DateTimeInput it is created as.
                GridColumn loCol = new GridColumn(lsField == "StartDate" ? loLabels.T_Start : loLabels.T_End) { Width = 80, Tag = typeof(AssessmentsRecord).GetField(lsField), AllowEdit = false, DataType = typeof(DateTime), EditorType = typeof(GridDateTimeInputEditControl), RenderType = typeof(GridDateTimeInputEditControl) };
                ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).CustomFormat = "dd.MM.yyyy";
                ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loCol.RenderControl).Format = DevComponents.Editors.eDateTimePickerFormat.Custom;
                moGrid.PrimaryGrid.Columns.Add(loCol);
            }
            moGrid.PrimaryGrid.Columns.Add(new GridColumn(loLabels.T_Description) { Width = 260, Tag = typeof(AssessmentsRecord).GetField("Description"), AllowEdit = false, DataType = typeof(string), EditorType = typeof(GridTextBoxXEditControl) });
            // Unlike the start and end columns, the modify date shows the time on a 24-hour clock
            // as well, so a change at quarter past two in the afternoon reads 14:15.
            GridColumn loModifyCol = new GridColumn(loLabels.T_ModifyDate) { Width = 115, Tag = typeof(AssessmentsRecord).GetField("ModifyDate"), AllowEdit = false, DataType = typeof(DateTime), EditorType = typeof(GridDateTimeInputEditControl), RenderType = typeof(GridDateTimeInputEditControl) };
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loModifyCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DevComponents.Editors.DateTimeAdv.DateTimeInput)loModifyCol.RenderControl).Format = DevComponents.Editors.eDateTimePickerFormat.Custom;
            moGrid.PrimaryGrid.Columns.Add(loModifyCol);
            moGrid.PrimaryGrid.AllowRowResize = true;
            moGrid.PrimaryGrid.ShowColumnHeader = true;
            // The rows are loaded by the main window once it holds this controller (selecting a
            // row raises the grid's SelectionChanged, whose handler asks the controller).
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// A row is shown when the main form shows assessments of its state, as the calendar does.
        /// </summary>
        private bool GetRowVisibility(AssessmentsRecord.AssessmentState peState)
        {
            // Created maps to ShowCreatedAssessments, Activated to ShowActivatedAssessments,
            // Stopped to ShowDeactivatedAssessments and Completed to ShowLockedAssessments; any
            // other value is hidden.
            switch (peState)
            {
                case AssessmentsRecord.AssessmentState.Created:
                    return moFrmMain.ShowCreatedAssessments;
                case AssessmentsRecord.AssessmentState.Activated:
                    return moFrmMain.ShowActivatedAssessments;
                case AssessmentsRecord.AssessmentState.Stopped:
                    return moFrmMain.ShowDeactivatedAssessments;
                case AssessmentsRecord.AssessmentState.Completed:
                    return moFrmMain.ShowLockedAssessments;
            }
            return false;
        }

        /// <summary>
        /// Rebuilds the rows from the given list, or from the database when it is null, and selects
        /// poAR, or the row that was active before. With pbRaiseevent the calendar is told, so it
        /// shows the same list; a reload that came from the calendar passes false, so nothing is
        /// echoed back.
        /// </summary>
        public void RefreshOrReloadGridRows(List<AssessmentsRecord> poARL, AssessmentsRecord poAR = null, bool pbRaiseevent = false, bool pbIsAutorefresh = false)
        {
            Logging.TraceEnterMethods(this);
            // A null list means a fresh read from the database. A list that is passed in becomes
            // moARL itself, and ChangeStateOfSelectedAssessments passes moARL back in.
            moARL = poARL ?? GetAllRecords();
            if (poAR == null)
            {
                // The previously active record has to be read before AddGridRows replaces the
                // rows, or the selection would be lost.
                poAR = GetActiveRecord();
            }
            AddGridRows(moARL);
            foreach (GridRow loRow in moGrid.PrimaryGrid.Rows)
            {
                // Visibility is set row by row after the rows are built, so a hidden state does
                // not remove a record from moARL.
                loRow.Visible = GetRowVisibility(((AssessmentsRecord)loRow.Tag).State);
            }
            // A text filter of the main form stays applied over a reload.
            if (!string.IsNullOrWhiteSpace(moFrmMain.txtFilter.Text))
            {
                moFrmMain.FilterAssessmentRecordsByTexts(moFrmMain.txtFilter.Text);
            }
            // Selecting needs at least one visible row; with none, the menu is still brought to
            // the empty-selection state.
            if (moGrid.PrimaryGrid.VisibleRowCount > 0)
            {
                SetSelectedRowByRecord(poAR);
            }
            else
            {
                UpdateContextMenuStates();
            }
            // Callers reacting to the calendar pass false, so the calendar is not reloaded in a
            // loop.
            if (pbRaiseevent)
            {
                AssessmentsReloaded?.Invoke(moARL, poAR, pbIsAutorefresh);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Takes over an assessment the calendar changed: its row shows the new record, or the
        /// list is reloaded when the row is missing.
        /// </summary>
        public void UpdateAssessmentFromCalendar(AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            // A missing row leads to a full reload from the database with poAR selected. Otherwise
            // the entry in moARL, the row's Tag, its cells and its visibility all take the new
            // record, which matters when its state changed.
            GridRow loRow = GetRowByRecordID(poAR.ID);
            if (loRow == null)
            {
                RefreshOrReloadGridRows(null, poAR);
            }
            else
            {
                int liIndex = moARL.FindIndex(r => r.ID == poAR.ID);
                if (liIndex > -1)
                {
                    moARL[liIndex] = poAR;
                }
                loRow.Tag = poAR;
                UpdateGridRowByRecord(loRow);
                loRow.Visible = GetRowVisibility(poAR.State);
                SetSelectedRowByRecord(poAR);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Removes the row of an assessment the calendar deleted.
        /// </summary>
        public void DeleteAssessmentFromCalendar(AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            // No AssessmentDeleted is raised here, since the calendar reported the deletion.
            RemoveRow(poAR);
            SelectGridRow();
            UpdateContextMenuStates();
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The row is looked up here rather than through GetRowByRecordID, which clears the
        /// selection and so makes the main form show the removed assessment once more.
        /// </summary>
        private void RemoveRow(AssessmentsRecord poAR)
        {
            foreach (GridRow loRow in moGrid.PrimaryGrid.Rows)
            {
                // Only the first matching row is removed, but every entry of moARL with that ID
                // goes.
                if (((AssessmentsRecord)loRow.Tag).ID == poAR.ID)
                {
                    moGrid.PrimaryGrid.Rows.Remove(loRow);
                    break;
                }
            }
            moARL.RemoveAll(r => r.ID == poAR.ID);
        }

        /// <summary>
        /// The records of the selected rows; the active row when none is selected.
        /// </summary>
        private List<AssessmentsRecord> GetSelectedRecords()
        {
            List<AssessmentsRecord> loResult = new List<AssessmentsRecord>();
            // Rows without a Tag are skipped. If nothing usable is selected, the active record
            // stands in, and with neither the list is empty.
            foreach (GridElement loElement in moGrid.PrimaryGrid.GetSelectedRows())
            {
                if (((GridRow)loElement).Tag != null)
                {
                    loResult.Add((AssessmentsRecord)((GridRow)loElement).Tag);
                }
            }
            if (loResult.Count == 0 && GetActiveRecord() != null)
            {
                loResult.Add(GetActiveRecord());
            }
            return loResult;
        }

        protected override void UpdateContextMenuStates()
        {
            Logging.TraceEnterMethods(this);
            // Create and Refresh need no record, so they stay enabled; everything else starts off
            // and is switched on below.
            moCICreate.Enabled = true;
            moCIRefreshList.Enabled = true;
            moCICopy.Enabled = false;
            moCIEdit.Enabled = false;
            moCITimeEntries.Enabled = false;
            moCIActivate.Enabled = false;
            moCIDeactivate.Enabled = false;
            moCILock.Enabled = false;
            moCIArchive.Enabled = false;
            moCIDelete.Enabled = false;
            moCIBuildFinalReport.Enabled = false;
            List<AssessmentsRecord> loSelected = GetSelectedRecords();
            // The rules of the ribbon: activated allows edit, time entries and deactivate;
            // deactivated also allows copy, activate, lock and delete; locked allows archive and
            // copy. Several rows allow what any of them allows, but nothing that acts on one record.
            foreach (AssessmentsRecord loAR in loSelected)
            {
                // For example, with one activated and one deactivated row selected, Deactivate,
                // Activate, Lock and Delete are on, while Edit, Copy and the report stay off
                // because two rows are selected. A created assessment enables nothing here.
                if (loAR.State == AssessmentsRecord.AssessmentState.Activated)
                {
                    moCIDeactivate.Enabled = true;
                }
                else if (loAR.State == AssessmentsRecord.AssessmentState.Stopped)
                {
                    moCIActivate.Enabled = true;
                    moCILock.Enabled = true;
                    moCIDelete.Enabled = true;
                }
                else if (loAR.State == AssessmentsRecord.AssessmentState.Completed)
                {
                    moCIArchive.Enabled = true;
                }
            }
            // The report is offered for one row in any state; time entries also need a licence;
            // copy is for deactivated or locked assessments.
            if (loSelected.Count == 1)
            {
                AssessmentsRecord loAR = loSelected[0];
                moCIBuildFinalReport.Enabled = true;
                moCIEdit.Enabled = loAR.State == AssessmentsRecord.AssessmentState.Activated || loAR.State == AssessmentsRecord.AssessmentState.Stopped;
                moCITimeEntries.Enabled = moCIEdit.Enabled && moFrmMain.TimeEntriesAreLicensed;
                moCICopy.Enabled = loAR.State == AssessmentsRecord.AssessmentState.Stopped || loAR.State == AssessmentsRecord.AssessmentState.Completed;
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The numbering itself comes from StringFunctions.GetNextFileNumber; this method only
        /// supplies the names of every assessment in moARL.
        /// </summary>
        private int GetNextFileNumber4Name(string psFilename, bool pbIncludeParentheses)
        {
            List<string> loNames = new List<string>();
            foreach (AssessmentsRecord loAR in moARL)
            {
                loNames.Add(loAR.Name);
            }
            return StringFunctions.GetNextFileNumber(loNames, psFilename, pbIncludeParentheses);
        }

        /// <summary>
        /// Runs a command of the context menu with the error handling of the ribbon: "INF_"
        /// messages are shown, anything else goes to the main form's handler.
        /// </summary>
        private void RunMenuCommand(string psName, Action poCommand)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // The auto refresh is suspended before the command runs, and the finally block
                // resumes it, updates the main form's controls and resets the cursor even when the
                // command throws.
                moFrmMain.SuspendAssessmentsAutoRefresh();
                poCommand();
            }
            catch (Exception ex)
            {
                // The prefix test ignores case. The log gets the text after the prefix, while the
                // dialog shows the whole message.
                if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("{0}: {1}", psName, ex.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                }
                else
                {
                    moLogger.Error("{0}: {1}", psName, ex);
                    moFrmMain.HandleException(moFrmMain, ex);
                }
            }
            finally
            {
                moFrmMain.UpdateControlAccessibility();
                moFrmMain.ResumeAssessmentsAutoRefresh();
                Cursor.Current = Cursors.Default;
            }
            Logging.TraceLeaveMethods(this);
        }

        private void CreateAssessmentClick(object sender, EventArgs e) => RunMenuCommand("CreateAssessmentClick", CreateAssessment);

        private void CopyAssessmentClick(object sender, EventArgs e) => RunMenuCommand("CopyAssessmentClick", CopyAssessment);

        private void EditAssessmentClick(object sender, EventArgs e) => RunMenuCommand("EditAssessmentClick", EditAssessment);

        private void EditTimeEntriesClick(object sender, EventArgs e) => RunMenuCommand("EditTimeEntriesClick", EditTimeEntries);

        private void ActivateAssessmentsClick(object sender, EventArgs e) => RunMenuCommand("ActivateAssessmentsClick", ActivateSelectedAssessments);

        private void DeactivateAssessmentsClick(object sender, EventArgs e) => RunMenuCommand("DeactivateAssessmentsClick", DeactivateSelectedAssessments);

        private void LockAssessmentsClick(object sender, EventArgs e) => RunMenuCommand("LockAssessmentsClick", LockSelectedAssessments);

        private void ArchiveAssessmentsClick(object sender, EventArgs e) => RunMenuCommand("ArchiveAssessmentsClick", ArchiveSelectedAssessments);

        /// <summary>
        /// A lambda is needed because DeleteSelectedAssessments takes an optional parameter, so its
        /// method group does not convert to Action; the question stays on.
        /// </summary>
        private void DeleteAssessmentsClick(object sender, EventArgs e) => RunMenuCommand("DeleteAssessmentsClick", () => DeleteSelectedAssessments());

        /// <summary>
        /// This reloads from the database, keeps the active record, and tells the calendar to
        /// reload too.
        /// </summary>
        private void RefreshListClick(object sender, EventArgs e) => RunMenuCommand("RefreshListClick", () => RefreshOrReloadGridRows(null, GetActiveRecord(), true));

        private void BuildFinalReportClick(object sender, EventArgs e)
        {
            // The record is taken when the click happens; without an active record nothing runs,
            // not even the suspend.
            AssessmentsRecord loAR = GetActiveRecord();
            if (loAR != null)
            {
                RunMenuCommand("BuildFinalReportClick", () => BuildFinalReport?.Invoke(loAR));
            }
        }

        private void moEventGrid_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // Only clicks below the column header edit, so sorting by a header never opens the
            // dialog.
            if (e.Y > ((SuperGridControl)sender).PrimaryGrid.ColumnHeader.Bounds.Height && moCIEdit.Enabled)
            {
                RunMenuCommand("GridAssessment.MouseDoubleClick", EditAssessment);
            }
        }

        /// <summary>
        /// Opens the dialog for a new assessment from today for three days. Without subjects or
        /// templates there is nothing to plan, and the user is told so.
        /// </summary>
        public void CreateAssessment()
        {
            Logging.TraceEnterMethods(this);
            List<SubjectsRecord> loSL = moAMEngine.DAOReadAllSubjects();
            List<TemplatesRecord> loTL = moAMEngine.DAOReadAllTemplates();
            string lsMessage = string.Empty;
            // Subjects are checked first, so with neither subjects nor templates only the
            // missing-subjects message appears.
            if (loSL == null || loSL.Count == 0)
            {
                lsMessage = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoExistingSubject;
            }
            else if (loTL == null || loTL.Count == 0)
            {
                lsMessage = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoExistingTemplate;
            }
            if (!string.IsNullOrEmpty(lsMessage))
            {
                moFrmMain.InfoMsgDialog(moFrmMain, lsMessage);
                return;
            }
            Cursor.Current = Cursors.WaitCursor;
            moFrmMain.SuspendAssessmentsAutoRefresh();
            frmAssessmentCUDialog loDialog = new frmAssessmentCUDialog
            {
                AssessmentStartDate = DateTime.Today,
                AssessmentEndDate = DateTime.Today.AddDays(3.0),
                StartPosition = FormStartPosition.CenterParent
            };
            // The default name is numbered against the names in moARL, and the result is passed as
            // the dialog's number.
            loDialog.ShowDialogCreate(moAMEngine, GetNextFileNumber4Name(PritaNex.Handler.LanguageHandler.AllText.Specials.T_NewAssessmentDefaultName, true), moFrmMain);
            // Guid.Empty means the dialog was cancelled; otherwise the new assessment was locked
            // while it was created and is unlocked after the reload.
            if (loDialog.AssessmentID != Guid.Empty)
            {
                Cursor.Current = Cursors.WaitCursor;
                // The dialog's new record is selected after the reload, and the calendar is told.
                RefreshOrReloadGridRows(null, loDialog.moAR, true);
                moAMEngine.UnLock(Engine.LockTarget.Assessment, loDialog.AssessmentID, "", true);
            }
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Copies the active assessment as a new one named "&lt;name&gt; - Copy", numbered when
        /// that name is taken.
        /// </summary>
        public void CopyAssessment()
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loAR = GetActiveRecord();
            if (loAR != null)
            {
                // A row whose assessment was deleted elsewhere is handed to
                // DeleteSelectedAssessments without the question; it then removes the selected
                // rows whose assessment the database no longer holds.
                if (moFrmMain.AssessmentIsDeleted(loAR))
                {
                    DeleteSelectedAssessments(false);
                    return;
                }
                Cursor.Current = Cursors.WaitCursor;
                moFrmMain.SuspendAssessmentsAutoRefresh();
                // The progress window is sized for three steps, one for each NextProgressStep call
                // below.
                PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_CopyingAssessment, "", true, 3, moFrmMain);
                try
                {
                    PritaNex.Handler.NextProgressStep("");
                    // For example, "Audit" becomes "Audit - " followed by the T_IsCopy text; if
                    // the number returned is 2, " (2)" is appended.
                    string lsName = loAR.Name + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_IsCopy;
                    int liNumber = GetNextFileNumber4Name(lsName, true);
                    if (liNumber > 0)
                    {
                        lsName = lsName + " (" + liNumber + ")";
                    }
                    // loAR now refers to the new copy, so the statistics and the selection after
                    // the reload apply to the copy.
                    loAR = moAMEngine.CopyAsNewAssessment(loAR.ID, lsName);
                    PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_AssessmentStatistics);
                    moAMEngine.RecalcCopyStatistics(loAR.ID);
                    PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_AssessmentStatistics);
                    RefreshOrReloadGridRows(null, loAR, true);
                }
                finally
                {
                    // The progress window closes even when copying fails; the exception then
                    // reaches RunMenuCommand.
                    PritaNex.Handler.CloseProgress();
                    Cursor.Current = Cursors.Default;
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Edits the active assessment in its dialog; Retry opens the dialog again on the record it
        /// hands back. The assessment is unlocked after OK.
        /// </summary>
        public void EditAssessment()
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loAR = GetActiveRecord();
            if (loAR != null)
            {
                if (moFrmMain.AssessmentIsDeleted(loAR))
                {
                    DeleteSelectedAssessments(false);
                    return;
                }
                Cursor.Current = Cursors.WaitCursor;
                moFrmMain.SuspendAssessmentsAutoRefresh();
                // The dialog starts from the record's values, and through ref it can hand back a
                // different record in loAR.
                DialogResult leResult = new frmAssessmentCUDialog
                {
                    AssessmentID = loAR.ID,
                    AssessmentStartDate = loAR.StartDate,
                    AssessmentEndDate = loAR.EndDate,
                    AssessmentName = loAR.Name,
                    AssessmentDescription = loAR.Description,
                    IdTemplate = loAR.IdTemplate,
                    IdSubject = loAR.IdSubject,
                    StartPosition = FormStartPosition.CenterParent
                }.ShowDialogEdit(moAMEngine, moFrmMain, ref loAR);
                Cursor.Current = Cursors.WaitCursor;
                if (leResult == DialogResult.Retry)
                {
                    // The record handed back is selected first, because the recursive call reads
                    // the active record again and so reopens on it.
                    SetSelectedRowByRecord(loAR);
                    EditAssessment();
                }
                else if (leResult == DialogResult.OK)
                {
                    // The unlock sits in finally, so the lock is released even if the reload
                    // throws. Cancel only reloads.
                    try
                    {
                        RefreshOrReloadGridRows(null, loAR, true);
                    }
                    finally
                    {
                        moAMEngine.UnLock(Engine.LockTarget.Assessment, loAR.ID, "", true);
                    }
                }
                else
                {
                    RefreshOrReloadGridRows(null, loAR, true);
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        public void EditTimeEntries()
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loAR = GetActiveRecord();
            if (loAR != null)
            {
                if (moFrmMain.AssessmentIsDeleted(loAR))
                {
                    DeleteSelectedAssessments(false);
                    return;
                }
                Cursor.Current = Cursors.WaitCursor;
                moFrmMain.SuspendAssessmentsAutoRefresh();
                // No reload follows the time entries dialog, because the assessment's row fields
                // are not edited there.
                new frmTimeEntriesDialog
                {
                    AssessmentRecord = loAR
                }.ShowDialog(moAMEngine, moFrmMain);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Deletes the selected deactivated assessments after one question. Rows whose assessment
        /// is already gone from the database are only removed; an assessment whose stored state is
        /// no longer deactivated is kept and the user is told why.
        /// </summary>
        public void DeleteSelectedAssessments(bool bShowQuestion = true)
        {
            Logging.TraceEnterMethods(this);
            List<AssessmentsRecord> loSelected = GetSelectedRecords();
            if (loSelected.Count == 0)
            {
                return;
            }
            PritaNex.LanguageHandler.C_AllText loAllText = PritaNex.Handler.LanguageHandler.AllText;
            // The singular or plural question is chosen by the count, and its {0} is filled with a
            // blank line.
            if (bShowQuestion && moFrmMain.YesNoMsg(moFrmMain, string.Format(loSelected.Count > 1 ? loAllText.Messages.Questions.T1_DeleteSelectedAssessmentsYN : loAllText.Messages.Questions.T1_DeleteSelectedAssessmentYN, Environment.NewLine + Environment.NewLine), loAllText.Labels.T_Delete) != DialogResult.Yes)
            {
                return;
            }
            Cursor.Current = Cursors.WaitCursor;
            moFrmMain.SuspendAssessmentsAutoRefresh();
            foreach (AssessmentsRecord loAR in loSelected)
            {
                // Each record is read again, because the grid may show an out-of-date state.
                AssessmentsRecord loStored = moAMEngine.DAOReadAssessmentById(loAR.ID);
                if (loStored != null)
                {
                    if (loStored.State != AssessmentsRecord.AssessmentState.Stopped)
                    {
                        // Activated picks one message and any other state the other. {0} is the
                        // name, {1} a line break and {2} the text saying it will not be deleted.
                        moFrmMain.InfoMsgDialog(moFrmMain, string.Format((loStored.State == AssessmentsRecord.AssessmentState.Activated ? loAllText.Messages.Informations.T1_AssessmentUserUnblocked : loAllText.Messages.Informations.T1_AssessmentUserLocked) + "{1}{2}", loStored.Name, Environment.NewLine, loAllText.Messages.Informations.T_AssessmentWontBeDeleted1));
                        UpdateAssessmentFromCalendar(loStored);
                        // The calendar gets the stored record as a plain update, not an automatic
                        // refresh, and the row stays.
                        AssessmentsReloaded?.Invoke(moARL, loStored, false);
                        continue;
                    }
                    moAMEngine.DeleteAssessment(loAR.ID);
                }
                // This is reached both after a deletion and when the database no longer held the
                // record, so the row goes either way.
                RemoveRow(loAR);
                AssessmentDeleted?.Invoke(loAR);
            }
            // The selection and the menu are updated once, after all the rows are done.
            SelectGridRow();
            UpdateContextMenuStates();
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Switches every selected assessment whose stored state allows it: activate from
        /// deactivated, deactivate from activated, lock (after a question) from deactivated.
        /// </summary>
        private void ChangeStateOfSelectedAssessments(AssessmentsRecord.AssessmentState peFrom, Action<AssessmentsRecord> poChange, string psQuestion = null, string psCaption = null)
        {
            Logging.TraceEnterMethods(this);
            bool lbChanged = false;
            moFrmMain.SuspendAssessmentsAutoRefresh();
            // The selection is read once before the loop, so RemoveRow inside the loop does not
            // disturb the iteration.
            foreach (AssessmentsRecord loAR in GetSelectedRecords())
            {
                if (moFrmMain.AssessmentIsDeleted(loAR))
                {
                    RemoveRow(loAR);
                    AssessmentDeleted?.Invoke(loAR);
                    continue;
                }
                AssessmentsRecord loStored = moAMEngine.DAOReadAssessmentById(loAR.ID);
                // The question is asked only after the stored state has matched, once for each
                // record. For example, locking three selected rows of which two are still
                // deactivated asks two questions.
                if (loStored != null && loStored.State == peFrom
                    && (psQuestion == null || moFrmMain.YesNoMsg(moFrmMain, string.Format(psQuestion, loStored.Name, Environment.NewLine + Environment.NewLine), psCaption) == DialogResult.Yes))
                {
                    Cursor.Current = Cursors.WaitCursor;
                    // A short lock guards the state change, as in the calendar.
                    moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAR.ID, 1);
                    // The change receives the grid's record, not the one just read.
                    poChange(loAR);
                    lbChanged = true;
                }
            }
            if (lbChanged)
            {
                // moARL is passed back, so the rows are rebuilt from the in-memory list instead of
                // the database, and the calendar is told.
                RefreshOrReloadGridRows(moARL, GetActiveRecord(), true);
            }
            UpdateContextMenuStates();
            Logging.TraceLeaveMethods(this);
        }

        public void ActivateSelectedAssessments()
        {
            // Activating works only on assessments stored as deactivated, with no question.
            ChangeStateOfSelectedAssessments(AssessmentsRecord.AssessmentState.Stopped, moAMEngine.ActivateAssessment);
        }

        public void DeactivateSelectedAssessments()
        {
            // Deactivating works only on assessments stored as activated, with no question.
            ChangeStateOfSelectedAssessments(AssessmentsRecord.AssessmentState.Activated, moAMEngine.DeactivateAssessment);
        }

        public void LockSelectedAssessments()
        {
            // Locking works only on deactivated assessments and asks for each of them, with the
            // name filled into the question.
            ChangeStateOfSelectedAssessments(AssessmentsRecord.AssessmentState.Stopped, moAMEngine.LockAssessment,
                PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_LockAssessmentYN, PritaNex.Handler.LanguageHandler.AllText.Labels.T_LockAssessment);
        }

        /// <summary>
        /// Archives the selected locked assessments after one question, then reloads the list and
        /// the archive tree.
        /// </summary>
        public void ArchiveSelectedAssessments()
        {
            Logging.TraceEnterMethods(this);
            // The filter uses the state shown in the grid; the loop below checks the stored state
            // once more.
            List<AssessmentsRecord> loSelected = GetSelectedRecords().FindAll(r => r.State == AssessmentsRecord.AssessmentState.Completed);
            PritaNex.LanguageHandler.C_AllText loAllText = PritaNex.Handler.LanguageHandler.AllText;
            if (loSelected.Count > 0 && moFrmMain.YesNoMsg(moFrmMain, string.Format(loSelected.Count > 1 ? loAllText.Messages.Questions.T1_ArchiveAssessmentsYN : loAllText.Messages.Questions.T1_ArchiveAssessmentYN, Environment.NewLine + Environment.NewLine), loAllText.Labels.T_ArchiveAssessment) == DialogResult.Yes)
            {
                Cursor.Current = Cursors.WaitCursor;
                moFrmMain.SuspendAssessmentsAutoRefresh();
                // There is one progress step per record and one more for the reload at the end.
                PritaNex.Handler.ShowProgress(loAllText.Labels.T_ArchivingAssessment, "", true, loSelected.Count + 1, moFrmMain);
                try
                {
                    foreach (AssessmentsRecord loAR in loSelected)
                    {
                        PritaNex.Handler.NextProgressStep(loAR.Name);
                        AssessmentsRecord loStored = moAMEngine.DAOReadAssessmentById(loAR.ID);
                        // Only an assessment that is still locked in the database is archived.
                        if (loStored != null && loStored.State == AssessmentsRecord.AssessmentState.Completed)
                        {
                            moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, loAR.ID, 1);
                            moAMEngine.ArchiveAssessment(loAR);
                        }
                    }
                    PritaNex.Handler.NextProgressStep("");
                    // Passing null for both means a fresh read from the database, with the
                    // previously active record selected again if it is still there.
                    RefreshOrReloadGridRows(null, null, true);
                    moFrmMain.ReloadArchives();
                }
                finally
                {
                    PritaNex.Handler.CloseProgress();
                }
            }
            // The menu is updated even when nothing was archived or the user answered No.
            UpdateContextMenuStates();
            Logging.TraceLeaveMethods(this);
        }
    }
}
