// Stand-in for the outside DevComponents control library: SuperGrid, a grid of panels, rows, columns and cells held
// as objects and shown through a Windows Forms DataGridView in virtual mode.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar.SuperGrid.Style;
using DevComponents.Editors;
using DevComponents.Editors.DateTimeAdv;
using DevComponents.DotNetBar.Controls;

namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public enum Tbool { NotSet, True, False }
    public enum Alignment { NotSet, TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }

    public class Background
    {
        public Background() { }
        public Background(Color color) { Color1 = color; }
        public Color Color1 { get; set; } = Color.Empty;
    }

    public class BorderColor
    {
        public Color Top { get; set; } = Color.Empty;
        public Color Right { get; set; } = Color.Empty;
        public Color Bottom { get; set; } = Color.Empty;
        public Color Left { get; set; } = Color.Empty;
    }

    public class Thickness
    {
        public int Top { get; set; }
        public int Right { get; set; }
        public int Bottom { get; set; }
        public int Left { get; set; }
    }

    public class Padding
    {
        public int Top { get; set; }
        public int Right { get; set; }
        public int Bottom { get; set; }
        public int Left { get; set; }
    }

    public class CellVisualStyle
    {
        public Alignment Alignment { get; set; }
        public Tbool AllowWrap { get; set; }
        public Background Background { get; set; } = new Background();
        public BorderColor BorderColor { get; set; } = new BorderColor();
        public Thickness BorderThickness { get; set; } = new Thickness();
        public Padding Padding { get; set; } = new Padding();
        public Color TextColor { get; set; } = Color.Empty;
        public Font Font { get; set; }
    }

    public class CellVisualStyles
    {
        public CellVisualStyle Default { get; } = new CellVisualStyle();
    }

    public class FilterExprColors
    {
        public Color SysFunction { get; set; }
    }
}

namespace DevComponents.DotNetBar.SuperGrid
{
    public enum SelectionGranularity { Cell, Row, RowWithCellHighlight }
    public enum SortDirection { None, Ascending, Descending }
    public enum SortIndicator { None, Auto, Ascending, Descending }
    public enum RowScope { AllRows, VisibleRows, AllRowsInGrid }
    public enum RelativeRow { None, ActiveRow, FirstRow, LastRow }
    public enum RelativeSelection { None, ActiveCell, FirstCell, Primary }
    public enum ColumnHeaderClickBehavior { None, Select, SortAndReorder }
    public enum ColumnResizeMode { None, MoveFollowingElements, MoveAllElements }
    public enum ColumnAutoSizeMode { NotSet, None, AllCells, AllCellsExceptHeader, DisplayedCells, DisplayedCellsExceptHeader, ColumnHeader, Fill }
    public enum TopLeftHeaderSelectBehavior { NoSelection, SelectAll }

    public class GridElement
    {
        internal GridPanel Panel;
        public GridPanel GridPanel => this as GridPanel ?? Panel;
        public SuperGridControl SuperGrid => GridPanel?.Control;
        public object Tag { get; set; }
        /// <summary>
        /// In this stub only rows and cells override this. For a column or any other element it is
        /// a plain stored flag that neither selects nor reports anything in the view, whereas
        /// SuperGrid ties it to the grid's selection.
        /// </summary>
        public virtual bool IsSelected { get; set; }

        // Scrolls the grid so the row, cell or column is in view.
        public void EnsureVisible()
        {
            if (this is GridRow r) SuperGrid?.EnsureRowVisible(r);
            else if (this is GridCell c && c.GridRow != null) { SuperGrid?.EnsureRowVisible(c.GridRow); if (c.GridColumn != null) SuperGrid?.EnsureColumnVisible(c.GridColumn); }
            else if (this is GridColumn col) SuperGrid?.EnsureColumnVisible(col);
        }
    }

    public class GridItemsCollection : Collection<GridElement>
    {
        internal Action Changed;

        public void AddRange(IEnumerable<GridElement> items) { foreach (var i in items) Items.Add(i); Changed?.Invoke(); }
        public new GridElement this[int index] { get => base[index]; set => base[index] = value; }

        protected override void InsertItem(int index, GridElement item) { base.InsertItem(index, item); Changed?.Invoke(); }
        protected override void SetItem(int index, GridElement item) { base.SetItem(index, item); Changed?.Invoke(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(); }
    }

    public class GridContainer : GridElement
    {
        public GridItemsCollection Rows { get; } = new GridItemsCollection();
    }

    public class GridCellCollection : Collection<GridCell>
    {
        private readonly GridRow _Row;
        internal GridCellCollection(GridRow row) { _Row = row; }

        public GridCell this[string columnName]
        {
            get
            {
                var col = _Row.GridPanel?.Columns[columnName];
                return col == null || col.ColumnIndex >= Count ? null : this[col.ColumnIndex];
            }
        }

        protected override void InsertItem(int index, GridCell item)
        {
            item.Row = _Row;
            base.InsertItem(index, item);
        }
    }

    public class GridRow : GridContainer
    {
        public GridRow() { Cells = new GridCellCollection(this); }
        public GridRow(params object[] values) : this() { foreach (var v in values) Cells.Add(new GridCell(v)); }

        private bool _Visible = true;

        public GridCellCollection Cells { get; }
        public GridCell this[string columnName] => Cells[columnName];
        public CellVisualStyles CellStyles { get; } = new CellVisualStyles();
        public int RowHeight { get; set; }
        /// <summary>
        /// False here does not stop the view from highlighting the row, and the row still counts in
        /// SelectedRows. Only its cells are dropped from the selected cells reported, while
        /// SuperGrid does not let such a row be selected.
        /// </summary>
        public bool AllowSelection { get; set; } = true;
        public bool Visible { get => _Visible; set { _Visible = value; GridPanel?.ModelChanged(); } }
        public int Index => GridPanel?.Rows.IndexOf(this) ?? -1;
        public int RowIndex => Index;
        public int GridIndex => Index;

        public override bool IsSelected
        {
            get => GridPanel?.IsRowSelected(this) ?? false;
            set => GridPanel?.SelectRow(this, value);
        }

        public void SetActive(bool active) { if (active) GridPanel?.SetActiveRow(this); }
    }

    public class GridCell : GridElement
    {
        public GridCell() { }
        public GridCell(object value) { _Value = value; }

        private object _Value;
        internal GridRow Row;

        public GridRow GridRow => Row;
        public new GridPanel GridPanel => Row?.GridPanel;
        public new SuperGridControl SuperGrid => GridPanel?.Control;
        public int ColumnIndex => Row?.Cells.IndexOf(this) ?? -1;
        public int RowIndex => Row?.RowIndex ?? -1;
        public GridColumn GridColumn => GridPanel != null && ColumnIndex >= 0 && ColumnIndex < GridPanel.Columns.Count ? GridPanel.Columns[ColumnIndex] : null;
        public CellVisualStyles CellStyles { get; } = new CellVisualStyles();
        public string InfoText { get; set; }
        public Image InfoImage { get; set; }
        public bool AllowSelection { get; set; } = true;
        /// <summary>
        /// Nothing here reads a cell's own ReadOnly, so the cell can still be edited unless its
        /// column is read-only or not editable. SuperGrid refuses edits to such a cell.
        /// </summary>
        public bool ReadOnly { get; set; }
        public Type RenderType { get; set; }

        public object Value
        {
            get => _Value;
            set
            {
                if (Equals(_Value, value)) return;
                var old = _Value;
                _Value = value;
                GridPanel?.Control?.CellChanged(this, old);
            }
        }

        public override bool IsSelected
        {
            get => GridPanel?.Control?.IsCellSelected(this) ?? false;
            set => GridPanel?.Control?.SelectCell(this, value);
        }

        public Rectangle Bounds => GridPanel?.Control?.CellBounds(this) ?? Rectangle.Empty;
    }

    public class GridColumnHeader : GridElement
    {
        /// <summary>
        /// Group headers listed here are never drawn by this stub. SuperGrid draws them as a band
        /// over the columns they span.
        /// </summary>
        public List<ColumnGroupHeader> GroupHeaders { get; } = new List<ColumnGroupHeader>();
        public Rectangle Bounds => SuperGrid == null ? Rectangle.Empty : new Rectangle(0, 0, SuperGrid.Width, SuperGrid.ColumnHeadersHeight);
    }

    public class ColumnGroupHeader : GridElement
    {
        public string Name { get; set; }
        public string HeaderText { get; set; }
        public int StartDisplayIndex { get; set; }
        public int EndDisplayIndex { get; set; }
        public CellVisualStyles HeaderStyles { get; } = new CellVisualStyles();
        public int RowHeight { get; set; }
    }

    public class GridColumn : GridElement
    {
        public GridColumn() { }
        public GridColumn(string name) { Name = name; }

        private Type _EditorType, _RenderType;
        private int _Width = 100;
        private bool _Visible = true;

        public string Name { get; set; }
        public string HeaderText { get; set; }
        public string DataPropertyName { get; set; }
        public Type DataType { get; set; }
        public bool AllowSelection { get; set; } = true;
        public bool AllowEdit { get; set; } = true;
        public bool ReadOnly { get; set; }
        public Image InfoImage { get; set; }
        public Alignment InfoImageAlignment { get; set; }
        public SortDirection SortDirection { get; set; }
        public SortIndicator SortIndicator { get; set; }
        /// <summary>
        /// ResizeMode and AutoSizeMode are only stored here, and columns keep their Width.
        /// SuperGrid sizes a column by its mode, for example filling the remaining width with Fill.
        /// </summary>
        public ColumnResizeMode ResizeMode { get; set; }
        public ColumnAutoSizeMode AutoSizeMode { get; set; }
        public string ToolTip { get; set; }
        public CellVisualStyles CellStyles { get; } = new CellVisualStyles();
        public CellVisualStyles HeaderStyles { get; } = new CellVisualStyles();
        public Control EditControl { get; private set; }
        public Control RenderControl { get; private set; }
        public int ColumnIndex => GridPanel?.Columns.IndexOf(this) ?? -1;

        public int Width { get => _Width; set { _Width = value; GridPanel?.ColumnsChanged(); } }
        internal void WidthFromView(int width) { _Width = width; }
        public bool Visible { get => _Visible; set { _Visible = value; GridPanel?.ColumnsChanged(); } }

        public Type EditorType
        {
            get => _EditorType;
            set { _EditorType = value; EditControl = value == null ? null : (Control)Activator.CreateInstance(value); }
        }

        public Type RenderType
        {
            get => _RenderType;
            set { _RenderType = value; RenderControl = value == null ? null : (Control)Activator.CreateInstance(value); }
        }

        /// <summary>
        /// The center argument is ignored here, and frozen or hidden columns do not scroll at all;
        /// any other column is brought to the left edge. SuperGrid centres the column when center
        /// is true.
        /// </summary>
        public void EnsureVisible(bool center) => SuperGrid?.EnsureColumnVisible(this);

        // The size of the widest cell text (header included unless cells only), measured in the grid's font.
        public Size GetMaximumCellSize(RowScope scope, bool includeHeader)
        {
            var grid = SuperGrid;
            Font font = grid?.Font ?? Control.DefaultFont;
            var texts = GridPanel == null ? Enumerable.Empty<string>() : GridPanel.Rows.OfType<GridRow>()
                .Where(r => scope != RowScope.VisibleRows || r.Visible)
                .Where(r => ColumnIndex < r.Cells.Count)
                .Select(r => SuperGridControl.CellText(r.Cells[ColumnIndex], this));
            if (includeHeader) texts = texts.Concat(new[] { HeaderText ?? Name ?? "" });
            var size = new Size(0, 0);
            foreach (var t in texts)
            {
                var s = TextRenderer.MeasureText(t ?? "", font);
                size = new Size(Math.Max(size.Width, s.Width + 8), Math.Max(size.Height, s.Height));
            }
            return size;
        }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        private readonly GridPanel _Panel;
        internal GridColumnCollection(GridPanel panel) { _Panel = panel; }

        public GridColumn this[string name] => this.FirstOrDefault(c => c.Name == name);
        public int GetDisplayIndex(GridColumn column) => IndexOf(column);

        protected override void InsertItem(int index, GridColumn item) { item.Panel = _Panel; base.InsertItem(index, item); _Panel.ColumnsChanged(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _Panel.ColumnsChanged(); }
        protected override void ClearItems() { base.ClearItems(); _Panel.ColumnsChanged(); }
    }

    // The selected elements of a grid (rows, cells or columns).
    public class SelectedElementCollection : List<GridElement>
    {
        public SelectedElementCollection(IEnumerable<GridElement> items) : base(items) { }
        public List<GridCell> GetCells() => this.OfType<GridCell>().ToList();
    }

    public class GridPanel : GridContainer
    {
        public GridPanel()
        {
            Columns = new GridColumnCollection(this);
            Rows.Changed = RowsChanged;
        }

        internal SuperGridControl Control;

        public GridColumnCollection Columns { get; }
        public GridColumnHeader ColumnHeader { get; } = new GridColumnHeader();
        public List<GridColumn> SortColumns { get; } = new List<GridColumn>();
        public SelectionGranularity SelectionGranularity { get; set; }
        public int FrozenColumnCount { get; set; }
        public TopLeftHeaderSelectBehavior TopLeftHeaderSelectBehavior { get; set; }
        public ColumnHeaderClickBehavior ColumnHeaderClickBehavior { get; set; } = ColumnHeaderClickBehavior.SortAndReorder;
        public ColumnHeaderClickBehavior ColumnGroupHeaderClickBehavior { get; set; }
        public bool ImmediateResize { get; set; }
        /// <summary>
        /// ShowRowDirtyMarker, AllowRowResize, EnableCellExpressions and the initial selection
        /// settings are only stored here. Nothing reads them, so there is no dirty marker, no row
        /// resizing and no formula evaluation as there is in SuperGrid.
        /// </summary>
        public bool ShowRowDirtyMarker { get; set; }
        public bool ShowColumnHeader { get; set; } = true;
        public bool AllowRowResize { get; set; }
        public bool AllowEmptyCellSelection { get; set; }
        public bool EnableCellExpressions { get; set; }
        public bool MultiSelect { get; set; } = true;
        public RelativeSelection InitialSelection { get; set; }
        public RelativeRow InitialActiveRow { get; set; }

        private void RowsChanged()
        {
            foreach (var e in Rows) e.Panel = this;
            ModelChanged();
        }

        internal void ModelChanged() => Control?.ModelChanged();
        internal void ColumnsChanged() { ColumnHeader.Panel = this; Control?.ColumnsChanged(); }

        public GridRow ActiveRow => Control?.ActiveRow;
        public GridRow FirstVisibleRow => Rows.OfType<GridRow>().FirstOrDefault(r => r.Visible);
        public GridRow LastVisibleRow => Rows.OfType<GridRow>().LastOrDefault(r => r.Visible);
        public List<GridRow> SelectedRows => Rows.OfType<GridRow>().Where(r => r.IsSelected).ToList();
        public int SelectedRowCount => SelectedRows.Count;
        public int SelectedCellCount => Control?.ModelSelectedCells().Count() ?? 0;
        public int SelectedColumnCount => Control?.ModelSelectedColumns().Count() ?? 0;

        public GridRow GetRowFromIndex(int index) => index >= 0 && index < Rows.Count ? Rows[index] as GridRow : null;
        public GridCell GetCell(int rowIndex, int columnIndex)
        {
            var row = GetRowFromIndex(rowIndex);
            return row != null && columnIndex >= 0 && columnIndex < row.Cells.Count ? row.Cells[columnIndex] : null;
        }

        internal bool IsRowSelected(GridRow row) => Control?.IsRowSelected(row) ?? false;
        internal void SelectRow(GridRow row, bool selected) => Control?.SelectRow(row, selected);

        public void SetSelectedRows(int startIndex, int count, bool selected)
        {
            for (int i = startIndex; i < startIndex + count; i++)
                if (GetRowFromIndex(i) is GridRow r) SelectRow(r, selected);
        }

        public void ClearSelectedRows() { foreach (var r in Rows.OfType<GridRow>().ToList()) SelectRow(r, false); }
        public void ClearSelectedCells() => Control?.ClearSelection();
        public bool SetActiveRow(GridElement row) => Control?.SetActiveRow(row as GridRow) ?? false;
        public int VisibleRowCount => Rows.OfType<GridRow>().Count(r => r.Visible);

        public SelectedElementCollection GetSelectedElements() => Control?.GetSelectedElements() ?? new SelectedElementCollection(new GridElement[0]);
        public SelectedElementCollection GetSelectedRows() => new SelectedElementCollection(SelectedRows);
        public SelectedElementCollection GetSelectedCells() => new SelectedElementCollection(Control?.ModelSelectedCells() ?? new GridCell[0]);
        public SelectedElementCollection GetSelectedColumns() => new SelectedElementCollection(Control?.ModelSelectedColumns() ?? new GridColumn[0]);

        public void AddSort(GridColumn column, SortDirection direction)
        {
            column.SortDirection = direction;
            SortColumns.Remove(column);
            SortColumns.Add(column);
            ModelChanged();
        }

        public void ClearSort()
        {
            foreach (var c in SortColumns) c.SortDirection = SortDirection.None;
            SortColumns.Clear();
            ModelChanged();
        }

        // Orders the rows by the sort columns (or, with none, by the columns that carry a sort direction).
        internal void ApplySort()
        {
            var keys = SortColumns.Count > 0 ? SortColumns : Columns.Where(c => c.SortDirection != SortDirection.None).ToList();
            if (keys.Count == 0) return;
            IOrderedEnumerable<GridElement> sorted = null;
            foreach (var col in keys)
            {
                int ci = col.ColumnIndex;
                Func<GridElement, object> key = e => e is GridRow r && ci < r.Cells.Count ? SortKey(r.Cells[ci].Value) : null;
                bool desc = col.SortDirection == SortDirection.Descending;
                sorted = sorted == null ? (desc ? Rows.OrderByDescending(key, KeyComparer.Instance) : Rows.OrderBy(key, KeyComparer.Instance))
                    : (desc ? sorted.ThenByDescending(key, KeyComparer.Instance) : sorted.ThenBy(key, KeyComparer.Instance));
            }
            var list = sorted.ToList();
            var changed = Rows.Changed;
            Rows.Changed = null;
            for (int i = 0; i < list.Count; i++) if (!ReferenceEquals(Rows[i], list[i])) Rows[i] = list[i];
            Rows.Changed = changed;
        }

        private static object SortKey(object v) => v is string s ? s.ToLower(CultureInfo.CurrentCulture) : v;

        private sealed class KeyComparer : IComparer<object>
        {
            public static readonly KeyComparer Instance = new KeyComparer();
            public int Compare(object a, object b)
            {
                if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
                if (a.GetType() == b.GetType() && a is IComparable c) return c.CompareTo(b);
                return string.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCulture);
            }
        }
    }

    public class GridEventArgs : EventArgs
    {
        public GridEventArgs(GridPanel gridPanel) { GridPanel = gridPanel; }
        public GridPanel GridPanel { get; }
    }

    public class GridCellValueChangedEventArgs : GridEventArgs
    {
        public GridCellValueChangedEventArgs(GridPanel panel, GridCell cell, object oldValue, object newValue) : base(panel)
        {
            GridCell = cell; OldValue = oldValue; NewValue = newValue;
        }

        public GridCell GridCell { get; }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    public class GridEditEventArgs : GridEventArgs
    {
        public GridEditEventArgs(GridPanel panel, GridCell cell, Control editControl) : base(panel) { GridCell = cell; EditControl = editControl; }
        public GridCell GridCell { get; }
        public Control EditControl { get; }
        public bool Cancel { get; set; }
    }

    public class GridCellMouseEventArgs : MouseEventArgs
    {
        public GridCellMouseEventArgs(GridPanel panel, GridCell cell, MouseEventArgs e) : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        {
            GridPanel = panel; GridCell = cell;
        }

        public GridPanel GridPanel { get; }
        public GridCell GridCell { get; }
    }

    public class GridTextBoxXEditControl : TextBoxX { }
    public class GridDoubleInputEditControl : DoubleInput { }
    public class GridDateTimeInputEditControl : DateTimeInput { }

    // The grid control: shows PrimaryGrid's visible rows in a DataGridView (virtual mode), edits cells through it and
    // reports selection, edits and value changes as grid events.
    public class SuperGridControl : DataGridView
    {
        public SuperGridControl()
        {
            VirtualMode = true;
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            AllowUserToResizeRows = false;
            RowHeadersVisible = false;
            AutoGenerateColumns = false;
            BackgroundColor = SystemColors.Window;
            PrimaryGrid = new GridPanel { Control = this };
        }

        private readonly List<GridRow> _View = new List<GridRow>();
        private bool _Dirty, _ColumnsDirty, _Syncing;

        public GridPanel PrimaryGrid { get; }
        public string LicenseKey { get; set; }
        public bool EnableFastScrolling { get; set; }
        public FilterExprColors FilterExprColors { get; } = new FilterExprColors();

        public new event EventHandler<GridEventArgs> SelectionChanged;
        public new event EventHandler<GridCellValueChangedEventArgs> CellValueChanged;
        public new event EventHandler<GridEditEventArgs> EndEdit;
        public new event EventHandler<GridCellMouseEventArgs> CellMouseMove;

        public GridRow ActiveRow
        {
            get
            {
                Sync();
                int i = CurrentCell?.RowIndex ?? -1;
                return i >= 0 && i < _View.Count ? _View[i] : null;
            }
        }

        public GridCell GetCell(int rowIndex, int columnIndex) => PrimaryGrid.GetCell(rowIndex, columnIndex);
        public SelectedElementCollection GetSelectedElements()
        {
            Sync();
            return new SelectedElementCollection(PrimaryGrid.SelectionGranularity == SelectionGranularity.Row
                ? SelectedRowsModel().Cast<GridElement>() : ModelSelectedCells().Cast<GridElement>());
        }

        public SelectedElementCollection GetSelectedRows() => PrimaryGrid.GetSelectedRows();

        // The cell (or, over the header, the column) at a point of the control.
        public GridElement GetElementAt(int x, int y)
        {
            Sync();
            var hit = HitTest(x, y);
            if (hit.Type == DataGridViewHitTestType.Cell) return ModelCell(hit.RowIndex, hit.ColumnIndex);
            if (hit.Type == DataGridViewHitTestType.ColumnHeader && hit.ColumnIndex >= 0) return PrimaryGrid.Columns[hit.ColumnIndex];
            return null;
        }

        #region Model to view

        private bool _SyncPosted;

        // Model changes are shown once the current work is done; reading view state brings the view up to date first.
        internal void ModelChanged()
        {
            _Dirty = true;
            if (!IsHandleCreated || _SyncPosted) return;
            _SyncPosted = true;
            BeginInvoke(() => { _SyncPosted = false; Sync(); });
        }

        internal void ColumnsChanged() { _ColumnsDirty = true; ModelChanged(); }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            Sync();
        }

        private void Sync()
        {
            if ((!_Dirty && !_ColumnsDirty) || _Syncing) return;
            _Syncing = true;
            try
            {
                if (_ColumnsDirty)
                {
                    _ColumnsDirty = false;
                    Columns.Clear();
                    foreach (var c in PrimaryGrid.Columns)
                    {
                        // Every column becomes a text column whatever its EditorType or
                        // RenderType, so cells show as text and are edited in a text box, and
                        // OnCellValuePushed converts the text back. SuperGrid shows and edits
                        // cells through the column's editor control.
                        var col = new DataGridViewTextBoxColumn
                        {
                            HeaderText = c.HeaderText ?? c.Name,
                            Name = c.Name,
                            Width = Math.Max(c.Width, 5),
                            Visible = c.Visible,
                            ReadOnly = c.ReadOnly || !c.AllowEdit,
                            SortMode = DataGridViewColumnSortMode.Programmatic,
                            Frozen = Columns.Count < PrimaryGrid.FrozenColumnCount,
                            ToolTipText = c.ToolTip
                        };
                        if (c.HeaderStyles.Default.Font != null) col.HeaderCell.Style.Font = c.HeaderStyles.Default.Font;
                        Columns.Add(col);
                    }
                    ColumnHeadersVisible = PrimaryGrid.ShowColumnHeader;
                }
                _Dirty = false;
                PrimaryGrid.ApplySort();
                _View.Clear();
                // Only PrimaryGrid's own rows are listed, so rows put into a GridRow's Rows never
                // appear here. SuperGrid shows nested rows below their parent.
                _View.AddRange(PrimaryGrid.Rows.OfType<GridRow>().Where(r => r.Visible));
                MultiSelect = PrimaryGrid.MultiSelect;
                SelectionMode = PrimaryGrid.SelectionGranularity == SelectionGranularity.Cell ? DataGridViewSelectionMode.CellSelect : DataGridViewSelectionMode.FullRowSelect;
                RowCount = 0;
                RowCount = _View.Count;
                for (int i = 0; i < _View.Count; i++) if (_View[i].RowHeight > 0) Rows[i].Height = _View[i].RowHeight;
                // Every sync drops the selection, and because _Syncing is set no SelectionChanged
                // is raised. Adding, hiding or sorting rows therefore clears the selection
                // silently here, whereas SuperGrid keeps selected rows selected across such
                // changes.
                ClearSelection();
            }
            finally { _Syncing = false; }
        }

        private GridCell ModelCell(int viewRow, int column)
        {
            if (viewRow < 0 || viewRow >= _View.Count || column < 0) return null;
            var r = _View[viewRow];
            return column < r.Cells.Count ? r.Cells[column] : null;
        }

        internal static string CellText(GridCell cell, GridColumn column)
        {
            object v = cell.Value;
            if (v == null) return "";
            if (v is DateTime d && column?.RenderControl is DateTimeInput dti) return dti.FormatValue(d);
            return Convert.ToString(v, CultureInfo.CurrentCulture);
        }

        protected override void OnCellValueNeeded(DataGridViewCellValueEventArgs e)
        {
            base.OnCellValueNeeded(e);
            var cell = ModelCell(e.RowIndex, e.ColumnIndex);
            if (cell != null) e.Value = CellText(cell, cell.GridColumn);
        }

        protected override void OnCellFormatting(DataGridViewCellFormattingEventArgs e)
        {
            base.OnCellFormatting(e);
            var cell = ModelCell(e.RowIndex, e.ColumnIndex);
            if (cell == null) return;
            var styles = new[] { cell.CellStyles.Default, cell.GridRow.CellStyles.Default, cell.GridColumn?.CellStyles.Default }.Where(s => s != null).ToList();
            var back = styles.Select(s => s.Background.Color1).FirstOrDefault(c => !c.IsEmpty);
            var fore = styles.Select(s => s.TextColor).FirstOrDefault(c => !c.IsEmpty);
            var font = styles.Select(s => s.Font).FirstOrDefault(f => f != null);
            var align = styles.Select(s => s.Alignment).FirstOrDefault(a => a != Alignment.NotSet);
            if (!back.IsEmpty) e.CellStyle.BackColor = back.A < 255 ? Color.FromArgb(255, Blend(back, BackgroundColor)) : back;
            if (!fore.IsEmpty) e.CellStyle.ForeColor = fore;
            if (font != null) e.CellStyle.Font = font;
            if (align != Alignment.NotSet)
            {
                int n = align - Alignment.TopLeft;
                e.CellStyle.Alignment = (DataGridViewContentAlignment)((1 << (n % 3)) << (4 * (n / 3)));
            }
            if (styles.Any(s => s.AllowWrap == Tbool.True)) e.CellStyle.WrapMode = DataGridViewTriState.True;
            if (cell.Value == null && !string.IsNullOrEmpty(cell.InfoText)) e.CellStyle.NullValue = "";
            if (!string.IsNullOrEmpty(cell.InfoText)) Rows[e.RowIndex].Cells[e.ColumnIndex].ToolTipText = cell.InfoText;
        }

        private static Color Blend(Color c, Color under)
        {
            float a = c.A / 255f;
            return Color.FromArgb((int)(c.R * a + under.R * (1 - a)), (int)(c.G * a + under.G * (1 - a)), (int)(c.B * a + under.B * (1 - a)));
        }

        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
            var cell = ModelCell(e.RowIndex, e.ColumnIndex);
            if (cell?.InfoImage == null) return;
            e.PaintBackground(e.ClipBounds, true);
            var img = cell.InfoImage;
            e.Graphics.DrawImage(img, e.CellBounds.Left + Math.Max(0, (e.CellBounds.Width - img.Width) / 2), e.CellBounds.Top + Math.Max(0, (e.CellBounds.Height - img.Height) / 2), Math.Min(img.Width, e.CellBounds.Width), Math.Min(img.Height, e.CellBounds.Height));
            e.Handled = true;
        }

        #endregion

        #region Editing

        protected override void OnCellValuePushed(DataGridViewCellValueEventArgs e)
        {
            base.OnCellValuePushed(e);
            var cell = ModelCell(e.RowIndex, e.ColumnIndex);
            if (cell == null) return;
            var col = cell.GridColumn;
            object value = e.Value;
            try
            {
                if (col?.EditControl is DoubleInput || col?.DataType == typeof(double))
                    value = Convert.ToDouble(e.Value, CultureInfo.CurrentCulture);
                else if (col?.EditControl is DateTimeInput || col?.DataType == typeof(DateTime))
                    value = Convert.ToDateTime(e.Value, CultureInfo.CurrentCulture);
                if (col?.EditControl is DoubleInput di) value = Math.Max(di.MinValue, Math.Min(di.MaxValue, (double)value));
            }
            catch (FormatException) { return; }
            cell.Value = value;
            EndEdit?.Invoke(this, new GridEditEventArgs(PrimaryGrid, cell, col?.EditControl));
        }

        internal void CellChanged(GridCell cell, object oldValue)
        {
            CellValueChanged?.Invoke(this, new GridCellValueChangedEventArgs(PrimaryGrid, cell, oldValue, cell.Value));
            Invalidate();
        }

        #endregion

        #region Selection

        protected override void OnSelectionChanged(EventArgs e)
        {
            base.OnSelectionChanged(e);
            // The selection DataGridView drops while it is disposed is no selection change of the real control.
            if (!_Syncing && !_Disposing) SelectionChanged?.Invoke(this, new GridEventArgs(PrimaryGrid));
        }

        private bool _Disposing;

        protected override void Dispose(bool disposing)
        {
            _Disposing = true;
            base.Dispose(disposing);
        }

        private int ViewIndex(GridRow row) { Sync(); return _View.IndexOf(row); }

        internal bool IsRowSelected(GridRow row)
        {
            int i = ViewIndex(row);
            return i >= 0 && Rows[i].Selected;
        }

        internal void SelectRow(GridRow row, bool selected)
        {
            int i = ViewIndex(row);
            if (i >= 0) Rows[i].Selected = selected;
        }

        private IEnumerable<GridRow> SelectedRowsModel() => PrimaryGrid.SelectedRows;

        internal IEnumerable<GridCell> ModelSelectedCells()
        {
            Sync();
            return base.SelectedCells.Cast<DataGridViewCell>()
                .OrderBy(c => c.RowIndex).ThenBy(c => c.ColumnIndex)
                .Select(c => ModelCell(c.RowIndex, c.ColumnIndex))
                .Where(c => c != null && c.AllowSelection && c.GridRow.AllowSelection && (c.GridColumn?.AllowSelection ?? true)).ToList();
        }

        internal IEnumerable<GridColumn> ModelSelectedColumns()
        {
            Sync();
            if (RowCount == 0) return new GridColumn[0];
            return Columns.Cast<DataGridViewColumn>()
                .Where(c => Enumerable.Range(0, RowCount).All(r => Rows[r].Cells[c.Index].Selected))
                .Select(c => PrimaryGrid.Columns[c.Index]).ToList();
        }

        internal bool IsCellSelected(GridCell cell)
        {
            int r = ViewIndex(cell.GridRow);
            return r >= 0 && cell.ColumnIndex < ColumnCount && Rows[r].Cells[cell.ColumnIndex].Selected;
        }

        internal void SelectCell(GridCell cell, bool selected)
        {
            int r = ViewIndex(cell.GridRow);
            if (r >= 0 && cell.ColumnIndex < ColumnCount) Rows[r].Cells[cell.ColumnIndex].Selected = selected;
        }

        internal bool SetActiveRow(GridRow row)
        {
            int i = row == null ? -1 : ViewIndex(row);
            if (i < 0) return false;
            var first = Columns.Cast<DataGridViewColumn>().FirstOrDefault(c => c.Visible);
            if (first == null) return false;
            CurrentCell = Rows[i].Cells[first.Index];
            return true;
        }

        internal void EnsureRowVisible(GridRow row)
        {
            int i = ViewIndex(row);
            if (i >= 0 && (i < FirstDisplayedScrollingRowIndex || i >= FirstDisplayedScrollingRowIndex + DisplayedRowCount(false)))
                FirstDisplayedScrollingRowIndex = i;
        }

        internal void EnsureColumnVisible(GridColumn column)
        {
            Sync();
            int i = column.ColumnIndex;
            if (i >= 0 && i < ColumnCount && Columns[i].Visible && !Columns[i].Frozen) FirstDisplayedScrollingColumnIndex = i;
        }

        internal Rectangle CellBounds(GridCell cell)
        {
            int r = ViewIndex(cell.GridRow);
            return r < 0 || cell.ColumnIndex >= ColumnCount ? Rectangle.Empty : GetCellDisplayRectangle(cell.ColumnIndex, r, false);
        }

        #endregion

        protected override void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
        {
            base.OnColumnHeaderMouseClick(e);
            if (PrimaryGrid.ColumnHeaderClickBehavior == ColumnHeaderClickBehavior.Select)
            {
                ClearSelection();
                for (int r = 0; r < RowCount; r++) Rows[r].Cells[e.ColumnIndex].Selected = true;
                return;
            }
            // A header click here only toggles the sort between ascending and descending. Columns
            // cannot be dragged to a new order, although SuperGrid's SortAndReorder allows that.
            if (PrimaryGrid.ColumnHeaderClickBehavior != ColumnHeaderClickBehavior.SortAndReorder) return;
            var col = PrimaryGrid.Columns[e.ColumnIndex];
            var dir = col.SortDirection == SortDirection.Ascending ? SortDirection.Descending : SortDirection.Ascending;
            PrimaryGrid.ClearSort();
            PrimaryGrid.AddSort(col, dir);
            Sync();
            Columns[e.ColumnIndex].HeaderCell.SortGlyphDirection = dir == SortDirection.Ascending ? System.Windows.Forms.SortOrder.Ascending : System.Windows.Forms.SortOrder.Descending;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (CellMouseMove != null) CellMouseMove(this, new GridCellMouseEventArgs(PrimaryGrid, GetElementAt(e.X, e.Y) as GridCell, e));
        }

        protected override void OnColumnWidthChanged(DataGridViewColumnEventArgs e)
        {
            base.OnColumnWidthChanged(e);
            if (!_Syncing && e.Column.Index < PrimaryGrid.Columns.Count)
            {
                var c = PrimaryGrid.Columns[e.Column.Index];
                c.WidthFromView(e.Column.Width);
            }
        }
    }
}
