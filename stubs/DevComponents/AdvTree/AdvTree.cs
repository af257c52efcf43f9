// Stand-in for the outside DevComponents control library: AdvTree, a multi-column tree built on the Windows Forms TreeView.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    public enum eTreeAction { Code, Mouse, Keyboard, Expand, Collapse }
    public enum eSelectionStyle { HighlightCells, FullRowSelect, NodeMarker }

    public class NodeConnector : Component
    {
        /// <summary>
        /// This colour is stored but nothing reads it. The connecting lines are the TreeView's own,
        /// in its colours, while the library draws them in this colour.
        /// </summary>
        public Color LineColor { get; set; } = SystemColors.ControlText;
    }

    public class ColumnWidth
    {
        internal Action Changed;
        private bool _AutoSize;
        private int _Absolute;

        public bool AutoSize { get => _AutoSize; set { _AutoSize = value; Changed?.Invoke(); } }
        public int Absolute { get => _Absolute; set { _Absolute = value; Changed?.Invoke(); } }
    }

    public class ColumnHeader : Component
    {
        public ColumnHeader() { Width.Changed = () => Tree?.InvalidateLayout(); }
        public ColumnHeader(string text) : this() { Text = text; }

        internal AdvTree Tree;
        public string Text { get; set; }
        public string Name { get; set; }
        public object Tag { get; set; }
        public bool Visible { get; set; } = true;
        public ColumnWidth Width { get; } = new ColumnWidth();
        public ElementStyle StyleNormal { get; set; }
    }

    public class ColumnHeaderCollection : System.Collections.CollectionBase
    {
        private readonly AdvTree _Tree;
        internal ColumnHeaderCollection(AdvTree tree) { _Tree = tree; }

        public ColumnHeader this[int index] => (ColumnHeader)List[index];
        public ColumnHeader this[string name] => List.Cast<ColumnHeader>().FirstOrDefault(c => c.Name == name);
        public int Add(ColumnHeader column) => List.Add(column);
        public int IndexOf(ColumnHeader column) => List.IndexOf(column);

        protected override void OnInsertComplete(int index, object value)
        {
            ((ColumnHeader)value).Tree = _Tree;
            _Tree.InvalidateLayout();
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            ((ColumnHeader)value).Tree = null;
            _Tree.InvalidateLayout();
        }

        protected override void OnClear() { foreach (ColumnHeader c in List) c.Tree = null; }
        protected override void OnClearComplete() => _Tree.InvalidateLayout();
    }

    // One cell of a node; the node's first cell is the node's own text.
    public class Cell
    {
        public Cell() { }
        public Cell(string text) { _Text = text; }

        private string _Text = "";
        public Node Parent { get; internal set; }
        public object Tag { get; set; }
        /// <summary>
        /// Cell tooltips are kept but never shown, since only the node's Tooltip reaches the
        /// TreeView. The library shows them over the cell.
        /// </summary>
        public string Tooltip { get; set; }
        /// <summary>
        /// This is stored only. Cell text is always drawn as it stands, so markup tags show
        /// literally, whereas the library renders them as formatting when this is true.
        /// </summary>
        public bool TextMarkupEnabled { get; set; } = true;
        public ElementStyle StyleNormal { get; set; }
        /// <summary>
        /// This is never read. A selected cell is painted with its node's colours, unlike the
        /// library, which applies this style to the cell while its node is selected.
        /// </summary>
        public ElementStyle StyleSelected { get; set; }
        public string TextDisplayFormat { get; set; }

        // The text as shown: formatted by TextDisplayFormat where the text is a number or a date.
        internal string DisplayText
        {
            get
            {
                if (string.IsNullOrEmpty(TextDisplayFormat)) return _Text;
                if (decimal.TryParse(_Text, out decimal d)) return d.ToString(TextDisplayFormat);
                if (DateTime.TryParse(_Text, out DateTime t)) return t.ToString(TextDisplayFormat);
                return _Text;
            }
        }

        public string Text
        {
            get => _Text;
            set
            {
                _Text = value ?? "";
                if (Parent != null)
                {
                    if (Parent.Cells.IndexOf(this) == 0) Parent.SetBaseText(_Text);
                    Parent.TreeControl?.InvalidateLayout();
                }
            }
        }
    }

    public class CellCollection : Collection<Cell>
    {
        private readonly Node _Node;
        internal CellCollection(Node node) { _Node = node; }

        protected override void InsertItem(int index, Cell item)
        {
            item.Parent = _Node;
            base.InsertItem(index, item);
            if (index == 0) _Node.SetBaseText(item.Text);
            _Node.TreeControl?.InvalidateLayout();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Parent = null;
            base.RemoveItem(index);
            _Node.TreeControl?.InvalidateLayout();
        }
    }

    public class Node : TreeNode
    {
        public Node() : this("") { }

        public Node(string text)
        {
            _Cells = new CellCollection(this);
            _Cells.Add(new Cell(text));
            _Nodes = new NodeCollection(base.Nodes, this);
        }

        private readonly CellCollection _Cells;
        private readonly NodeCollection _Nodes;
        private bool _Visible = true;
        internal NodeCollection Owner;

        public CellCollection Cells => _Cells;
        public new NodeCollection Nodes => _Nodes;
        public new Node Parent => Owner?.OwnerNode;
        public AdvTree TreeControl => TreeView as AdvTree ?? Parent?.TreeControl;
        public ElementStyle Style { get; set; }
        public ElementStyle StyleSelected { get; set; }
        public string TagString { get; set; }

        public new string Text { get => _Cells[0].Text; set => _Cells[0].Text = value; }
        public string Tooltip { get => ToolTipText; set => ToolTipText = value; }
        /// <summary>
        /// The image is stored but never drawn, unlike the library, which shows it beside the
        /// node's text.
        /// </summary>
        public Image Image { get; set; }

        // A hidden node stays in its parent's Nodes but is taken out of the tree view.
        public bool Visible
        {
            get => _Visible;
            set
            {
                if (_Visible == value) return;
                _Visible = value;
                Owner?.VisibilityChanged(this);
            }
        }

        public void CollapseAll() => Collapse(false);
        public void ExpandAll(eTreeAction action) => ExpandAll();

        internal void SetBaseText(string text) { base.Text = text; }

        // Removes the node from its parent or tree.
        public void Remove(eTreeAction action) { Owner?.Remove(this, action); }
    }

    // The nodes of a tree or node (hidden ones included; the visible ones also stand in the TreeView's own
    // collection), or a free list such as the selection.
    public class NodeCollection : IEnumerable<Node>
    {
        private readonly TreeNodeCollection _Inner;
        private readonly List<Node> _List = new List<Node>();
        internal readonly Node OwnerNode;

        internal NodeCollection(TreeNodeCollection inner, Node ownerNode) { _Inner = inner; OwnerNode = ownerNode; }
        internal NodeCollection() { }

        public int Count => _List.Count;
        public Node this[int index] => _List[index];

        public int Add(Node node) => Add(node, eTreeAction.Code);

        public int Add(Node node, eTreeAction action)
        {
            Insert(_List.Count, node, action);
            return _List.Count - 1;
        }

        public void AddRange(Node[] nodes) { foreach (var n in nodes) Add(n); }
        public void Insert(int index, Node node) => Insert(index, node, eTreeAction.Code);

        public void Insert(int index, Node node, eTreeAction action)
        {
            if (_Inner != null) node.Owner?.Remove(node);
            _List.Insert(Math.Min(index, _List.Count), node);
            if (_Inner == null) return;
            node.Owner = this;
            if (node.Visible) _Inner.Insert(ViewIndex(node), node);
        }

        private int ViewIndex(Node node) => _List.TakeWhile(n => n != node).Count(n => n.Visible);

        internal void VisibilityChanged(Node node)
        {
            if (_Inner == null) return;
            if (node.Visible) _Inner.Insert(ViewIndex(node), node); else _Inner.Remove(node);
        }

        public void Remove(Node node) => Remove(node, eTreeAction.Code);

        public void Remove(Node node, eTreeAction action)
        {
            if (!_List.Remove(node)) return;
            if (_Inner == null) return;
            _Inner.Remove(node);
            node.Owner = null;
        }

        public void RemoveAt(int index) => Remove(_List[index]);

        public void Clear()
        {
            if (_Inner != null) { foreach (var n in _List) n.Owner = null; _Inner.Clear(); }
            _List.Clear();
        }

        public bool Contains(Node node) => _List.Contains(node);
        public int IndexOf(Node node) => _List.IndexOf(node);
        public void CopyTo(Node[] array, int index) => _List.CopyTo(array, index);
        public IEnumerator<Node> GetEnumerator() => _List.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class AdvTreeNodeEventArgs : EventArgs
    {
        public AdvTreeNodeEventArgs(eTreeAction action, Node node) { Action = action; Node = node; }
        public eTreeAction Action { get; }
        public Node Node { get; }
    }

    public delegate void AdvTreeNodeEventHandler(object sender, AdvTreeNodeEventArgs e);

    public class AdvTreeMultiNodeCancelEventArgs : AdvTreeNodeEventArgs
    {
        public AdvTreeMultiNodeCancelEventArgs(eTreeAction action, Node[] nodes) : base(action, nodes.FirstOrDefault()) { Nodes = nodes; }
        public Node[] Nodes { get; }
        public bool Cancel { get; set; }
    }

    public class TreeDragDropEventArgs : AdvTreeMultiNodeCancelEventArgs
    {
        public TreeDragDropEventArgs(eTreeAction action, Node[] nodes, Node oldParentNode, Node newParentNode)
            : base(action, nodes)
        {
            OldParentNode = oldParentNode;
            NewParentNode = newParentNode;
        }

        public Node OldParentNode { get; }
        public Node NewParentNode { get; }
    }

    public delegate void TreeDragDropEventHandler(object sender, TreeDragDropEventArgs e);

    public class TreeDragFeedbackEventArgs : EventArgs
    {
        public TreeDragFeedbackEventArgs(Node parentNode, Node dragNode) { ParentNode = parentNode; DragNode = dragNode; }
        public Node ParentNode { get; }
        public Node DragNode { get; }
        public DragDropEffects Effect { get; set; } = DragDropEffects.Move;
    }

    public class MultiNodeTreeDragFeedbackEventArgs : TreeDragFeedbackEventArgs
    {
        public MultiNodeTreeDragFeedbackEventArgs(Node parentNode, Node[] dragNodes)
            : base(parentNode, dragNodes.FirstOrDefault()) { DragNodes = dragNodes; }

        public Node[] DragNodes { get; }
    }

    public delegate void TreeDragFeedbackEventHander(object sender, TreeDragFeedbackEventArgs e);

    // A TreeView whose nodes carry cells drawn in columns, with multi-selection and node drag and drop.
    public class AdvTree : TreeView, ISupportInitialize
    {
        public AdvTree()
        {
            DrawMode = TreeViewDrawMode.OwnerDrawText;
            HideSelection = false;
            ShowNodeToolTips = true;
            _Nodes = new NodeCollection(base.Nodes, null);
            Columns = new ColumnHeaderCollection(this);
            AllowDrop = true;
        }

        private readonly NodeCollection _Nodes;
        private readonly NodeCollection _SelectedNodes = new NodeCollection();
        private int[] _ColumnLefts;
        private bool _InDoubleClick;

        public new NodeCollection Nodes => _Nodes;
        public NodeCollection SelectedNodes => _SelectedNodes;
        public ColumnHeaderCollection Columns { get; }
        /// <summary>
        /// No column header row is drawn here whatever this holds, and the columns' StyleNormal is
        /// never read. The library shows the headers when this is true.
        /// </summary>
        public bool ColumnsVisible { get; set; } = true;
        public bool MultiSelect { get; set; }
        public bool DragDropEnabled { get; set; } = true;
        public bool DragDropNodeCopyEnabled { get; set; } = true;
        public bool AllowExternalDrop { get; set; } = true;
        public bool DoubleClickTogglesNode { get; set; } = true;
        public bool GridRowLines { get; set; }
        public bool GridColumnLines { get; set; } = true;
        public Color GridLinesColor { get; set; } = Color.LightGray;
        /// <summary>
        /// Nothing reads this style, so the control's background does not follow it as it does in
        /// the library.
        /// </summary>
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle NodeStyle { get; set; }
        public ElementStyle NodeStyleSelected { get; set; }
        public NodeConnector NodesConnector { get; set; }
        public Collection<ElementStyle> Styles { get; } = new Collection<ElementStyle>();
        /// <summary>
        /// This is ignored: selection is always drawn as a filled highlight across the node's
        /// cells. The library chooses cell highlight, full-row or marker selection from it.
        /// </summary>
        public eSelectionStyle SelectionBoxStyle { get; set; }
        public string LicenseKey { get; set; }

        public new Node SelectedNode
        {
            get => base.SelectedNode as Node;
            set => SelectNode(value, eTreeAction.Code);
        }

        public event EventHandler SelectionChanged;
        public new event AdvTreeNodeEventHandler AfterExpand;
        public new event AdvTreeNodeEventHandler AfterCollapse;
        public event TreeDragFeedbackEventHander NodeDragFeedback;
        public event TreeDragDropEventHandler BeforeNodeDrop;
        public event TreeDragDropEventHandler AfterNodeDrop;

        public void EndUpdate(bool performLayoutAndRefresh)
        {
            EndUpdate();
            if (performLayoutAndRefresh) InvalidateLayout();
        }

        public void BeginInit() { }
        public void EndInit() { }

        public void SelectNode(Node node, eTreeAction action)
        {
            _SelectedNodes.Clear();
            if (node != null) _SelectedNodes.Add(node);
            if (base.SelectedNode == node) { Invalidate(); SelectionChanged?.Invoke(this, EventArgs.Empty); }
            else
            {
                base.SelectedNode = node;
                // A tree without a window (the list of a ComboTree) gets no AfterSelect.
                if (!IsHandleCreated) SelectionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public Node FindNodeByText(string text) => FindNodeByText(text, null, false);
        public Node FindNodeByText(string text, Node startFromNode) => FindNodeByText(text, startFromNode, false);

        // The first node after startFromNode (depth first) whose text is the given text.
        public Node FindNodeByText(string text, Node startFromNode, bool ignoreCase)
        {
            bool passed = startFromNode == null;
            foreach (var n in AllNodes(_Nodes))
            {
                if (!passed) { passed = n == startFromNode; continue; }
                if (string.Equals(n.Text, text, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal))
                    return n;
            }
            return null;
        }

        private static IEnumerable<Node> AllNodes(NodeCollection nodes)
        {
            foreach (var n in nodes)
            {
                yield return n;
                foreach (var c in AllNodes(n.Nodes)) yield return c;
            }
        }

        internal void InvalidateLayout()
        {
            _ColumnLefts = null;
            Invalidate();
        }

        protected override void OnAfterSelect(TreeViewEventArgs e)
        {
            base.OnAfterSelect(e);
            var node = e.Node as Node;
            bool add = MultiSelect && (ModifierKeys & Keys.Control) != 0 && e.Action == TreeViewAction.ByMouse;
            if (!add) _SelectedNodes.Clear();
            if (node != null && !_SelectedNodes.Contains(node)) _SelectedNodes.Add(node);
            Invalidate();
            SelectionChanged?.Invoke(this, EventArgs.Empty);
        }

        protected override void OnAfterExpand(TreeViewEventArgs e)
        {
            base.OnAfterExpand(e);
            InvalidateLayout();
            AfterExpand?.Invoke(this, new AdvTreeNodeEventArgs(ToAction(e.Action), e.Node as Node));
        }

        protected override void OnAfterCollapse(TreeViewEventArgs e)
        {
            base.OnAfterCollapse(e);
            InvalidateLayout();
            AfterCollapse?.Invoke(this, new AdvTreeNodeEventArgs(ToAction(e.Action), e.Node as Node));
        }

        private static eTreeAction ToAction(TreeViewAction a) =>
            a == TreeViewAction.ByMouse ? eTreeAction.Mouse : a == TreeViewAction.ByKeyboard ? eTreeAction.Keyboard : eTreeAction.Code;

        protected override void OnBeforeExpand(TreeViewCancelEventArgs e)
        {
            if (_InDoubleClick && !DoubleClickTogglesNode) e.Cancel = true;
            base.OnBeforeExpand(e);
        }

        protected override void OnBeforeCollapse(TreeViewCancelEventArgs e)
        {
            if (_InDoubleClick && !DoubleClickTogglesNode) e.Cancel = true;
            base.OnBeforeCollapse(e);
        }

        protected override void WndProc(ref Message m)
        {
            const int WM_LBUTTONDBLCLK = 0x0203;
            _InDoubleClick = m.Msg == WM_LBUTTONDBLCLK;
            try { base.WndProc(ref m); }
            finally { _InDoubleClick = false; }
        }

        #region Drawing

        private void LayoutColumns(Graphics g)
        {
            _ColumnLefts = new int[Columns.Count + 1];
            int x = 0;
            for (int i = 0; i < Columns.Count; i++)
            {
                _ColumnLefts[i] = x;
                var col = Columns[i];
                int w = col.Width.Absolute > 0 && !col.Width.AutoSize ? col.Width.Absolute : 0;
                if (col.Width.AutoSize || w == 0)
                {
                    w = TextRenderer.MeasureText(g, col.Text ?? "", Font).Width;
                    foreach (var n in AllNodes(_Nodes))
                    {
                        if (i >= n.Cells.Count) continue;
                        int cw = TextRenderer.MeasureText(g, n.Cells[i].DisplayText, n.Style?.Font ?? Font).Width;
                        if (i == 0) cw += n.Bounds.Left > 0 ? n.Bounds.Left : Indent * (n.Level + 1);
                        w = Math.Max(w, cw);
                    }
                    w += 8;
                }
                x += Columns[i].Visible ? w : 0;
            }
            _ColumnLefts[Columns.Count] = x;
        }

        protected override void OnDrawNode(DrawTreeNodeEventArgs e)
        {
            var node = e.Node as Node;
            if (node == null || e.Bounds.IsEmpty) { e.DrawDefault = true; base.OnDrawNode(e); return; }
            if (_ColumnLefts == null) LayoutColumns(e.Graphics);

            bool selected = _SelectedNodes.Contains(node) || (e.State & TreeNodeStates.Selected) != 0;
            var style = selected && (node.StyleSelected ?? NodeStyleSelected) != null ? node.StyleSelected ?? NodeStyleSelected : node.Style ?? NodeStyle;
            Font font = style?.Font ?? node.NodeFont ?? Font;
            Color fore = selected && style != (node.StyleSelected ?? NodeStyleSelected) ? SystemColors.HighlightText
                : style != null && !style.ResolvedTextColor.IsEmpty ? style.ResolvedTextColor : ForeColor;
            Color back = selected ? SystemColors.Highlight : style != null && !style.ResolvedBackColor.IsEmpty ? style.ResolvedBackColor : BackColor;

            int right = Columns.Count > 0 ? Math.Max(_ColumnLefts[Math.Min(1, Columns.Count)], e.Bounds.Right) : e.Bounds.Right;
            var first = new Rectangle(e.Bounds.Left, e.Bounds.Top, Math.Max(e.Bounds.Width, right - e.Bounds.Left), e.Bounds.Height);
            using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, first);
            DrawCell(e.Graphics, node.Cells[0], first, font, fore);

            for (int i = 1; i < node.Cells.Count && i < Columns.Count; i++)
            {
                if (!Columns[i].Visible) continue;
                var r = new Rectangle(_ColumnLefts[i], e.Bounds.Top, _ColumnLefts[i + 1] - _ColumnLefts[i], e.Bounds.Height);
                var cs = node.Cells[i].StyleNormal;
                if (selected) using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, r);
                DrawCell(e.Graphics, node.Cells[i], r, cs?.Font ?? font, cs != null && !cs.ResolvedTextColor.IsEmpty ? cs.ResolvedTextColor : fore);
                if (GridColumnLines)
                    using (var p = new Pen(GridLinesColor)) e.Graphics.DrawLine(p, r.Left, r.Top, r.Left, r.Bottom - 1);
            }
            if (GridRowLines)
                using (var p = new Pen(GridLinesColor)) e.Graphics.DrawLine(p, 0, e.Bounds.Bottom - 1, Math.Max(right, _ColumnLefts[Columns.Count]), e.Bounds.Bottom - 1);
        }

        private static void DrawCell(Graphics g, Cell cell, Rectangle r, Font font, Color color)
        {
            var flags = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix;
            var align = cell.StyleNormal?.TextAlignment ?? eStyleTextAlignment.Near;
            if (align == eStyleTextAlignment.Far) flags |= TextFormatFlags.Right;
            else if (align == eStyleTextAlignment.Center) flags |= TextFormatFlags.HorizontalCenter;
            TextRenderer.DrawText(g, cell.DisplayText, font, r, color, flags);
        }

        #endregion

        #region Drag and drop of nodes

        protected override void OnItemDrag(ItemDragEventArgs e)
        {
            base.OnItemDrag(e);
            if (!DragDropEnabled || !(e.Item is Node node)) return;
            Node[] nodes = _SelectedNodes.Contains(node) ? _SelectedNodes.ToArray() : new[] { node };
            DoDragDrop(new DataObject(typeof(Node[]).FullName, nodes), DragDropNodeCopyEnabled ? DragDropEffects.Move | DragDropEffects.Copy : DragDropEffects.Move);
        }

        private Node[] DraggedNodes(DragEventArgs e) => e.Data.GetData(typeof(Node[]).FullName) as Node[];

        // Feedback for dropping the dragged nodes under the node at the mouse; none onto a dragged node or its children.
        private TreeDragFeedbackEventArgs Feedback(DragEventArgs e, out Node[] nodes)
        {
            nodes = DraggedNodes(e);
            // Nodes dragged from another tree are refused whatever AllowExternalDrop holds, unlike
            // the library, which accepts them when it is true.
            if (nodes == null || nodes.Length == 0 || nodes[0].TreeView != this) return null;
            var target = GetNodeAt(PointToClient(new Point(e.X, e.Y))) as Node;
            var args = new MultiNodeTreeDragFeedbackEventArgs(target, nodes);
            for (var p = target; p != null; p = p.Parent)
                if (nodes.Contains(p)) args.Effect = DragDropEffects.None;
            if (target == null) args.Effect = DragDropEffects.None;
            if (args.Effect != DragDropEffects.None) NodeDragFeedback?.Invoke(this, args);
            return args;
        }

        protected override void OnDragOver(DragEventArgs e)
        {
            base.OnDragOver(e);
            var args = Feedback(e, out _);
            if (args != null) e.Effect = args.Effect;
        }

        protected override void OnDragDrop(DragEventArgs e)
        {
            base.OnDragDrop(e);
            var args = Feedback(e, out Node[] nodes);
            if (args == null || args.Effect == DragDropEffects.None) return;
            var drop = new TreeDragDropEventArgs(eTreeAction.Mouse, nodes, nodes[0].Parent, args.ParentNode);
            BeforeNodeDrop?.Invoke(this, drop);
            if (drop.Cancel) return;
            // Dropped nodes are always moved, even when the drag allowed Copy, whereas the library
            // can copy them when DragDropNodeCopyEnabled is set.
            foreach (var n in nodes) args.ParentNode.Nodes.Add(n, eTreeAction.Mouse);
            args.ParentNode.Expand();
            AfterNodeDrop?.Invoke(this, drop);
        }

        #endregion
    }
}
