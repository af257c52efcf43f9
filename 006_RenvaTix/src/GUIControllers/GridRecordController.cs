using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;

using RenviVik;
using AMEngine;
using RenvaTix.GUI.ControlHandler.Controllers;

using auditDAO.Records;

using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;

using NLog;

namespace RenvaTix.GUIControllers
{
    /// <summary>
    /// This class provides the abstract framework for a grid record controller.
    /// <para>It provides searching for rows on specific row index and record id.</para>
    /// <para>It also provides grid row adding and creating/updating based on a given record table type.</para>
    /// </summary>
    public abstract class GridRecordController<T> : AbstractController where T : Record
    {
        private readonly NLog.Logger _Logger = LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get { return _Logger; }
        }

        /// <summary>
        /// Initializes a new instance of the GridRecordController class.
        /// </summary>
        /// <param name="poAMEngine">The instance of the loaded engine.</param>
        /// <param name="poGrid">The grid used by this controller instance.</param>
        /// <param name="poFrmMain">The main form of the client app.</param>
        public GridRecordController(Engine poAMEngine, SuperGridControl poGrid, frmMain poFrmMain)
            : base(poAMEngine)
        {
            Logging.TraceEnterMethods(this);
            moFrmMain = poFrmMain;
            this.moGrid = poGrid;
            // Whole-row selection is set before SetupControls runs, so a subclass can rely on it
            // or override it.
            poGrid.PrimaryGrid.SelectionGranularity = SelectionGranularity.Row;
            // SetupControls is called from this base constructor, before a subclass constructor
            // body has run, so its fields are not yet set when SetupControls executes.
            SetupControls();
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Gets or sets the grid used by this controller.
        /// </summary>
        protected virtual SuperGridControl moGrid
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return _Grid; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The MouseUp handler is moved from the old grid to the new one so that only the
                // current grid drives context menu updates and no handler is attached twice.
                if (_Grid != null)
                    _Grid.MouseUp -= moGrid_MouseUp;
                _Grid = value;
                if (_Grid != null)
                    _Grid.MouseUp += moGrid_MouseUp;
            }
        }
        private SuperGridControl _Grid;

        /// <summary>
        /// GridItemsCollection to store items when creating/updating grid.
        /// </summary>
        protected DevComponents.DotNetBar.SuperGrid.GridItemsCollection moGridRowItemCollection = new GridItemsCollection();

        /// <summary>
        /// Gets the current record of this grid.
        /// </summary>
        /// <returns>The current selected <code>Record</code> object or null if no record is selected.</returns>
        public T GetActiveRecord()
        {
            Logging.TraceEnterMethods(this);
            // A null active row yields null; otherwise the row Tag is cast to T and throws if it
            // holds another type.
            T result = (moGrid.PrimaryGrid.ActiveRow == null) ? null : (T)moGrid.PrimaryGrid.ActiveRow.Tag;
            Logging.TraceLeaveMethods(this);
            return result;
        }

        /// <summary>
        /// Selects the active row, or the first row when no visible row is active. 
        /// </summary>
        public void SelectGridRow()
        {
            Logging.TraceEnterMethods(this);
            if ((moGrid.ActiveRow != null) && (moGrid.ActiveRow.Visible) )
            {
                // The row is re-fetched by its grid index, then scrolled into view, selected and
                // made active so that selection and active row agree.
                int index = moGrid.ActiveRow.GridIndex;
                moGrid.PrimaryGrid.GetRowFromIndex(index).EnsureVisible();
                moGrid.PrimaryGrid.SetSelectedRows(index, 1, true);
                moGrid.PrimaryGrid.SetActiveRow(moGrid.PrimaryGrid.GetRowFromIndex(index));
            }
            else
                if (moGrid.PrimaryGrid.Rows.Count > 0)
                {
                    moGrid.PrimaryGrid.Rows[0].EnsureVisible();
                    moGrid.PrimaryGrid.SetSelectedRows(0, 1, true);
                    moGrid.PrimaryGrid.SetActiveRow((GridContainer)moGrid.PrimaryGrid.Rows[0]);
                }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Gets the record ID of the specified <code>Record</code> object, and provides that to <code>SetSelectedRowByRecordID</code>.  
        /// </summary>
        /// <param name="poRecord">The Record containing the ID to search for.</param>
        public void SetSelectedRowByRecord(T poRecord)
        {
            Logging.TraceEnterMethods(this);
            if (poRecord == null)
            {
                SetSelectedRowByRecordID(System.Guid.Empty);
            }
            else
            {
                SetSelectedRowByRecordID(poRecord.ID);
            }
            Logging.TraceLeaveMethods(this);
        }
        public delegate void SetSelectedRowByRecordIDD(System.Guid poGuid);
        /// <summary>
        /// Sets the indicated row to selected in the grid of this controller based on the ID of the specified record object.  
        /// </summary>
        /// <param name="poARid">The id of a certain <code>Record</code> to select.</param>
        public void SetSelectedRowByRecordID(System.Guid poARid)
        {
            Logging.TraceEnterMethods(this);
            // The grid belongs to the UI thread, so a call from another thread is marshalled back
            // through Invoke with the same id and runs the else branch there.
            if (moGrid.InvokeRequired)
            {
                SetSelectedRowByRecordIDD d = new SetSelectedRowByRecordIDD(SetSelectedRowByRecordID);
                moGrid.Invoke(d, poARid);
            }
            else
            {
                bool rowFound = false;
                moGrid.PrimaryGrid.ClearSelectedRows();
                // Guid.Empty means no record; it skips the search and falls through to
                // SelectGridRow, so the active or first row is selected instead of leaving nothing
                // selected.
                if (poARid != System.Guid.Empty)
                    if (moGrid.PrimaryGrid.Rows.Count > 0)
                        for (int index = moGrid.PrimaryGrid.FirstVisibleRow.Index; index <= moGrid.PrimaryGrid.LastVisibleRow.Index; index++)
                            if (((T)moGrid.PrimaryGrid.GetRowFromIndex(index).Tag).ID == poARid)
                            {
                                GridColumn sortColumn = null;
                                SortDirection sortDirection = SortDirection.None;
                                bool resumeLayoutNeeded = (moGrid.PrimaryGrid.GridPanel.SortColumns.Count > 0);
                                if (resumeLayoutNeeded)
                                {
                                    moGrid.SuspendLayout();
                                    sortColumn = moGrid.PrimaryGrid.GridPanel.SortColumns[0];
                                    sortDirection = moGrid.PrimaryGrid.GridPanel.SortColumns[0].SortDirection;
                                    moGrid.PrimaryGrid.GridPanel.ClearSort();
                                    // The search temporarily replaces any user sort with an
                                    // ascending sort on the first column so the row can be
                                    // scrolled into view and activated at a stable position; only
                                    // the first sort column and its direction are saved, so any
                                    // secondary sort columns are lost after the restore.
                                    moGrid.PrimaryGrid.GridPanel.AddSort(moGrid.PrimaryGrid.Columns[0], SortDirection.Ascending);
                                }
                                moGrid.PrimaryGrid.GetRowFromIndex(index).EnsureVisible();
                                moGrid.PrimaryGrid.GetRowFromIndex(index).SetActive(true);
                                rowFound = true;
                                if (resumeLayoutNeeded)
                                {
                                    moGrid.PrimaryGrid.GridPanel.ClearSort();
                                    moGrid.PrimaryGrid.GridPanel.AddSort(sortColumn, sortDirection);
                                    moGrid.ResumeLayout();
                                }
                                break;
                            }
                if (!rowFound)
                    SelectGridRow();
                // Context menu states are refreshed on every path because the selected row may
                // have changed even when no match was found.
                UpdateContextMenuStates();
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Gets the grid row whose record has the specified ID.  
        /// </summary>
        /// <param name="poRecordID">The ID of the record to search for.</param>
        /// <returns>The matching grid row, or null if none is found.</returns>
        public GridRow GetRowByRecordID(Guid poRecordID)
        {
            Logging.TraceEnterMethods(this);
            GridRow moReturn = null;
            
            // This clears the current selection as a side effect of the lookup. When several rows
            // carry the same ID, the last matching row is returned.
            moGrid.PrimaryGrid.ClearSelectedRows();
            if (poRecordID != Guid.Empty)
                foreach (GridRow moRow in moGrid.PrimaryGrid.Rows)
                {
                    if (((T)moRow.Tag).ID == poRecordID)
                        moReturn = moRow;
                }
            Logging.TraceLeaveMethods(this);
            return moReturn;
        }

        /// <summary>
        /// Updates content of grid row based on a specific record.
        /// </summary>
        protected virtual void UpdateGridRowByRecord(GridRow poRow)
        {
            Logging.TraceEnterMethods(this);
            T moRecord = (T)poRow.Tag;
            int i = 0;
            foreach (GridColumn col in moGrid.PrimaryGrid.Columns)
            {
                // A column Tag, when set, must be a FieldInfo; its value is copied only when the
                // record's runtime type is exactly the field's declaring type, so a field declared
                // on a base class of the record is skipped.
                if (col.Tag != null)
                {
                    System.Reflection.FieldInfo fi = (System.Reflection.FieldInfo)col.Tag;
                    if (moRecord.GetType().Equals(fi.DeclaringType))
                    {
                        // Column position equals cell position here, because each row gets one
                        // cell per column in column order.
                        poRow.Cells[i].Value = fi.GetValue(moRecord);
                    }
                }
                else
                {
                    // Untagged columns are matched by their localized header name, so Status and
                    // Type cells are recognised only while the column names equal the current
                    // language labels.
                    if (col.Name == PritaNex.Handler.LanguageHandler.AllText.Labels.T_Status)
                    {
                        poRow.Cells[i].InfoText = GetStatusText(moRecord);
                        poRow.Cells[i].InfoImage = GetStatusImage(moRecord);
                    }
                    else if (col.Name == PritaNex.Handler.LanguageHandler.AllText.Labels.T_Type)
                    {
                        poRow.Cells[i].InfoText = GetEntityName();
                    }
                }
                i++;
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// All records need to be provided for this abstract class to create all the grid rows.  
        /// </summary>
        /// <returns>A sorted list of <code>Record</code> objects with the Name column as sort key.</returns>
        protected abstract List<T> GetAllRecords();

        /// <summary>
        /// Updates grid rows with content based on table type of grid. 
        /// </summary>
        /// <param name="poRecordList">A sorted list of <code>Record</code> objects with the Name column as sort key.</param>
        protected virtual void AddGridRows(List<T> poRecordList)
        {
            Logging.TraceEnterMethods(this);

            moGridRowItemCollection.Clear();

            // ToArray iterates over a snapshot, so the caller's list is not enumerated while rows
            // are built.
            foreach (T moRecord in poRecordList.ToArray())
            {
                // Rows are built hidden and kept in a side collection so the grid is cleared only
                // once every row has been filled; they are made visible as they are added.
                GridRow moRow = new GridRow() { RowHeight = 22, Visible = false, Tag = moRecord };

                for (int i = 0; i < moGrid.PrimaryGrid.Columns.Count; i++)
                    moRow.Cells.Add(new GridCell());

                UpdateGridRowByRecord(moRow);
                 
                moGridRowItemCollection.Add(moRow);
            }
            // The old rows are dropped only after every new row has been built, so an exception
            // while building leaves the previous rows in place.
            moGrid.PrimaryGrid.Rows.Clear();

            foreach (GridRow item in moGridRowItemCollection.ToList())
            {
                item.Visible = true;
                moGrid.PrimaryGrid.Rows.Add(item);
            }
            moGridRowItemCollection.Clear();
            // Column 1 is sized to its widest visible cell, so the grid needs at least two
            // columns.
            moGrid.PrimaryGrid.Columns[1].Width = moGrid.PrimaryGrid.Columns[1].GetMaximumCellSize(RowScope.VisibleRows, true).Width;
            moGrid.Refresh();

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Add one single grid row.
        /// </summary>
        /// <param name="poRecord">The <code>Record</code> object that represents a grid row.</param>
        protected virtual void AddGridRow(T poRecord)
        {
            Logging.TraceEnterMethods(this);
            GridRow moRow = new GridRow() { RowHeight = 22, Tag = poRecord };
            for (int i = 0; i < moGrid.PrimaryGrid.Columns.Count; i++)
                moRow.Cells.Add(new GridCell());

            UpdateGridRowByRecord(moRow);

            // The new row is placed where its Name would fall in sorted order. For example, with
            // existing names "Alpha" and "Gamma" and a new "Beta", the sorted set is Alpha, Beta,
            // Gamma, so the row is inserted at index 1. This assumes the existing rows are already
            // ordered by Name; a duplicate name collapses in the set and the new row goes before
            // its twin.
            string sName = moRow.Cells[moGrid.PrimaryGrid.Columns["Name"].ColumnIndex].Value.ToString();
            System.Collections.Generic.SortedSet<string> mlist = new System.Collections.Generic.SortedSet<string> { sName };
            foreach (GridRow _row in moGrid.PrimaryGrid.Rows)
                mlist.Add(_row.Cells["Name"].Value.ToString());

            for (int i = 0; i <= mlist.Count - 1; i++)
                if ((mlist.ElementAtOrDefault(i) ?? "") == (sName ?? "")) { moGrid.PrimaryGrid.Rows.Insert(i, moRow); break; }

            SetSelectedRowByRecord(poRecord);

            Logging.TraceLeaveMethods(this);
        }

        protected abstract string GetStatusText(T poRecord);

        protected abstract Image GetStatusImage(T poRecord);

        /// <summary>
        /// Updates the context menu states when the mouse button is released over the grid.
        /// </summary>
        private void moGrid_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                UpdateContextMenuStates();
            }
            catch (Exception ex)
            {
                moLogger.Error("moGrid_MouseUp: {0}", ex);
                // Exceptions are caught here because an exception escaping a WinForms event
                // handler would not reach the caller; the main form handles and reports it
                // instead.
                moFrmMain.HandleException(moFrmMain, ex, true);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Is implemented by child controllers and is mostly used to enable and disable controls on the parent form depending on the selected row in the grid.  
        /// </summary>
        protected abstract void UpdateContextMenuStates();

        /// <summary>
        /// Restores the grid column sizes from the dynamic settings.
        /// </summary>
        public void RestoreGridColSizes()
        {
            Logging.TraceEnterMethods(this);
            int colIndex = 0;
            foreach (GridColumn col in moGrid.PrimaryGrid.Columns)
            {
                // Widths are keyed by grid name and column position, for example "grdItems_2", so
                // reordering or inserting columns applies saved widths to the wrong columns. The
                // current width is the default when nothing is stored.
                col.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(moGrid.Name + "_" + colIndex, col.Width);
                colIndex++;
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves the current grid column sizes to the dynamic settings.
        /// </summary>
        internal void SaveGridColSizes()
        {
            Logging.TraceEnterMethods(this);
            int colIndex = 0;
            foreach (GridColumn col in moGrid.PrimaryGrid.Columns)
            {
                // This uses the same key scheme as RestoreGridColSizes, so both must walk the
                // columns in the same order.
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue(moGrid.Name + "_" + colIndex, col.Width);
                colIndex++;
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Sets up the grid and related controls used by this controller.
        /// </summary>
        protected abstract void SetupControls();
    }
}
