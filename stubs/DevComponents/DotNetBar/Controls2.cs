// Stand-in for the outside DevComponents control library: text, check, combo, list, group and tab controls, each on
// the Windows Forms control that does the same job.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public class TextBoxX : TextBox
    {
        /// <summary>
        /// The border settings are kept but never painted in this stub; the library's TextBoxX
        /// draws its border from this style.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle Border { get; } = new ElementStyle();
        public Color DisabledBackColor { get; set; } = Color.Empty;
        public bool PreventEnterBeep { get; set; }
        /// <summary>
        /// Stored only: no watermark is drawn here, while the library's TextBoxX shows this text in
        /// an empty box.
        /// </summary>
        public string WatermarkText { get; set; }
        public eWatermarkBehavior WatermarkBehavior { get; set; }

        // Enter in a single-line box does not beep when PreventEnterBeep is set.
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (PreventEnterBeep && !Multiline && e.KeyChar == '\r') e.Handled = true;
            base.OnKeyPress(e);
        }
    }

    public class CheckBoxXChangeEventArgs : EventArgs
    {
        public CheckBoxXChangeEventArgs(CheckState oldState, CheckState newState, eEventSource source)
        {
            OldCheckState = oldState; NewCheckState = newState; EventSource = source;
        }

        public CheckState OldCheckState { get; }
        public CheckState NewCheckState { get; }
        public eEventSource EventSource { get; }
    }

    public delegate void CheckBoxXChangeEventHandler(object sender, CheckBoxXChangeEventArgs e);

    public class CheckBoxX : CheckBox
    {
        private CheckState _Old;

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
        public Image CheckBoxImageChecked { get; set; }
        public Image CheckBoxImageUnChecked { get; set; }
        public event CheckBoxXChangeEventHandler CheckedChangedEx;

        // The checked state as a value: "Y" checked, "N" unchecked, null indeterminate.
        public object CheckValue
        {
            get => CheckState == CheckState.Indeterminate ? null : Checked ? "Y" : "N";
            set => CheckState = value == null ? CheckState.Indeterminate : "Y".Equals(value) || true.Equals(value) ? CheckState.Checked : CheckState.Unchecked;
        }

        // As in the real control, Click comes before the check state changes: its handlers read the old state.
        protected override void OnClick(EventArgs e)
        {
            bool lbAutoCheck = AutoCheck;
            AutoCheck = false;
            base.OnClick(e);
            AutoCheck = lbAutoCheck;
            if (lbAutoCheck) Checked = !Checked;
        }

        protected override void OnCheckStateChanged(EventArgs e)
        {
            base.OnCheckStateChanged(e);
            CheckedChangedEx?.Invoke(this, new CheckBoxXChangeEventArgs(_Old, CheckState, Focused ? eEventSource.Mouse : eEventSource.Code));
            _Old = CheckState;
        }
    }

    public class ComboBoxEx : ComboBox
    {
        public eDotNetBarStyle Style { get; set; }
        public bool WatermarkEnabled { get; set; } = true;
        public eWatermarkBehavior WatermarkBehavior { get; set; }
        public Font WatermarkFont { get; set; }
        /// <summary>
        /// Stored only, like WatermarkFont and WatermarkEnabled: this stub draws no watermark,
        /// unlike the library's ComboBoxEx.
        /// </summary>
        public string WatermarkText { get; set; }
    }

    public class ListViewEx : ListView
    {
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle Border { get; } = new ElementStyle();
        public Color DisabledBackColor { get; set; } = Color.Empty;
    }

    // A titled group of controls.
    public class GroupPanel : GroupBox
    {
        /// <summary>
        /// None of these three styles is painted here; the GroupBox draws its own frame and title
        /// instead of the library's styled caption.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle Style { get; } = new ElementStyle();
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();
        public Color CanvasColor { get; set; } = SystemColors.Control;
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;
    }

    public class ReflectionImage : PictureBox
    {
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        /// <summary>
        /// Stored only: this stub shows the plain picture, without the mirrored reflection that the
        /// library's ReflectionImage paints beneath it.
        /// </summary>
        public bool ReflectionEnabled { get; set; }
    }

    public class RichTextBoxEx : RichTextBox
    {
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
    }

    public class InputButtonSettings
    {
        public bool Visible { get; set; }
        public eShortcut Shortcut { get; set; }
    }

    // A drop-down list of tree nodes: the list shows the nodes of the tree (indented, cells side by side).
    public class ComboTree : ComboBox
    {
        public ComboTree()
        {
            DropDownStyle = ComboBoxStyle.DropDownList;
            AdvTree = new AdvTree.AdvTree();
            AdvTree.SelectionChanged += (s, e) => { SyncItems(); base.SelectedIndex = _Flat.IndexOf(AdvTree.SelectedNode); };
        }

        private readonly List<AdvTree.Node> _Flat = new List<AdvTree.Node>();

        private sealed class Entry
        {
            public AdvTree.Node Node;
            public override string ToString() =>
                new string(' ', 4 * Node.Level) + string.Join("   ", Node.Cells.Select(c => c.Text).Where(t => !string.IsNullOrEmpty(t)));
        }

        public AdvTree.AdvTree AdvTree { get; }
        public AdvTree.NodeCollection Nodes => AdvTree.Nodes;
        public AdvTree.ColumnHeaderCollection Columns => AdvTree.Columns;
        /// <summary>
        /// The list is handed to the inner tree, but the drop-down here shows text only, while the
        /// library's ComboTree draws node images.
        /// </summary>
        public ImageList ImageList { get => AdvTree.ImageList; set => AdvTree.ImageList = value; }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public InputButtonSettings ButtonDropDown { get; } = new InputButtonSettings();
        public AdvTree.eSelectionStyle SelectionBoxStyle { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool ThemeAware { get; set; }
        public string LicenseKey { get; set; }

        public AdvTree.Node SelectedNode => SelectedItem is Entry e ? e.Node : null;

        public override int SelectedIndex
        {
            get => base.SelectedIndex;
            set { SyncItems(); base.SelectedIndex = value; }
        }

        private void SyncItems()
        {
            var flat = new List<AdvTree.Node>();
            void Walk(AdvTree.NodeCollection nodes) { foreach (var n in nodes) { flat.Add(n); Walk(n.Nodes); } }
            Walk(AdvTree.Nodes);
            if (flat.SequenceEqual(_Flat)) return;
            var keep = SelectedNode;
            _Flat.Clear();
            _Flat.AddRange(flat);
            BeginUpdate();
            Items.Clear();
            foreach (var n in flat) Items.Add(new Entry { Node = n });
            EndUpdate();
            if (keep != null) base.SelectedIndex = _Flat.IndexOf(keep);
        }

        protected override void OnDropDown(EventArgs e)
        {
            SyncItems();
            base.OnDropDown(e);
        }
    }
}

namespace DevComponents.DotNetBar
{
    public class ListBoxItem : IComparable
    {
        public string Text { get; set; }
        public object Tag { get; set; }
        public Image Image { get; set; }
        public CheckState CheckState { get; set; }
        internal ListBoxAdv Owner;
        public override string ToString() => Text ?? "";

        // Selects or deselects the item in the list that holds it.
        public void SetIsSelected(bool value, eEventSource source)
        {
            int i = Owner == null ? -1 : Owner.Items.IndexOf(this);
            if (i >= 0) Owner.SetSelected(i, value);
        }
        public int CompareTo(object obj) => string.Compare(ToString(), obj?.ToString(), StringComparison.CurrentCulture);
    }

    public class ComboBoxItem : ListBoxItem { }

    // The items of a ListBoxAdv (over the ListBox's own collection), sortable by text.
    public class ListBoxAdvItemCollection : IEnumerable
    {
        private readonly ListBoxAdv _Owner;
        private readonly ListBox.ObjectCollection _Inner;
        internal ListBoxAdvItemCollection(ListBoxAdv owner, ListBox.ObjectCollection inner) { _Owner = owner; _Inner = inner; }

        public int Count => _Inner.Count;
        public object this[int index] => _Inner[index];
        public int IndexOf(object item) => _Inner.IndexOf(item);

        public int Add(object item)
        {
            if (item is ListBoxItem li) li.Owner = _Owner;
            return _Inner.Add(item);
        }

        public void Remove(object item)
        {
            _Inner.Remove(item);
            if (item is ListBoxItem li && li.Owner == _Owner) li.Owner = null;
        }

        public void Clear() => _Inner.Clear();

        public void Sort()
        {
            var all = _Inner.Cast<object>().OrderBy(o => o?.ToString(), StringComparer.CurrentCulture).ToArray();
            _Inner.Clear();
            _Inner.AddRange(all);
        }

        public IEnumerator GetEnumerator() => _Inner.GetEnumerator();
    }

    public class ListBoxAdv : ListBox
    {
        public ListBoxAdv()
        {
            _Items = new ListBoxAdvItemCollection(this, base.Items);
            base.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
        }

        private readonly ListBoxAdvItemCollection _Items;

        public new ListBoxAdvItemCollection Items => _Items;
        public new List<ListBoxItem> SelectedItems => base.SelectedItems.OfType<ListBoxItem>().ToList();
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public string CheckStateMember { get; set; }
        public bool ContainerControlProcessDialogKey { get; set; }
        public bool DragDropSupport { get; set; }
        public bool AutoScroll { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public string LicenseKey { get; set; }
        public event MouseEventHandler ItemDoubleClick;

        public new eSelectionMode SelectionMode
        {
            get => (eSelectionMode)(int)base.SelectionMode;
            set => base.SelectionMode = (System.Windows.Forms.SelectionMode)(int)value;
        }

        // An index of -1 selects nothing.
        public new void SetSelected(int index, bool value)
        {
            if (index < 0) ClearSelected(); else base.SetSelected(index, value);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (IndexFromPoint(e.Location) >= 0) ItemDoubleClick?.Invoke(this, e);
        }
    }

    public class AdvPropertyGrid : PropertyGrid, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
        public Color GridLinesColor { get => LineColor; set => LineColor = value; }
        public ePropertySort SubPropertiesDefaultSort { get; set; }
        public new bool ToolbarVisible { get => base.ToolbarVisible; set => base.ToolbarVisible = value; }
    }

    // A page of a SuperTabControl.
    public class SuperTabControlPanel : TabPage
    {
        public SuperTabItem TabItem { get; set; }
    }

    public class SuperTabItem : BaseItem
    {
        private Control _AttachedControl;

        public Image Image { get; set; }

        public Control AttachedControl
        {
            get => _AttachedControl;
            set { _AttachedControl = value; if (value != null && Text != null) value.Text = Text; }
        }

        public new string Text
        {
            get => base.Text;
            set { base.Text = value; if (_AttachedControl != null) _AttachedControl.Text = value; }
        }

        internal void RaiseTabClick() => RaiseClick();
    }

    public class SuperTabControlBox : BaseItem
    {
        /// <summary>
        /// No close or menu button is ever shown for these in this stub, unlike the control box of
        /// the library's tab strip.
        /// </summary>
        public BaseItem CloseBox { get; } = new BaseItem();
        public BaseItem MenuBox { get; } = new BaseItem();
    }

    // A TabControl whose pages are the panels attached to its tabs, in the order of Tabs.
    public class SuperTabControl : TabControl, ISupportInitialize
    {
        public SuperTabControl() { Tabs = new SubItemsCollection(OrderPages); }

        public void BeginInit() { }
        public void EndInit() { }

        public SubItemsCollection Tabs { get; }
        public SuperTabControlBox ControlBox { get; } = new SuperTabControlBox();
        /// <summary>
        /// Stored only: tabs cannot be dragged into a new order here, unlike in the library's
        /// control when this is set.
        /// </summary>
        public bool ReorderTabsEnabled { get; set; }
        public Font SelectedTabFont { get; set; }
        public Font TabFont { get; set; }

        public int SelectedTabIndex { get => SelectedIndex; set => SelectedIndex = value; }

        public new SuperTabItem SelectedTab
        {
            get => Tabs.OfType<SuperTabItem>().FirstOrDefault(t => t.AttachedControl == SelectedTab2);
            set { if (value?.AttachedControl is TabPage p) SelectedTab2 = p; }
        }

        private TabPage SelectedTab2 { get => base.SelectedTab; set => base.SelectedTab = value; }

        private void OrderPages()
        {
            int at = 0;
            foreach (var t in Tabs.OfType<SuperTabItem>())
            {
                if (!(t.AttachedControl is TabPage p) || !TabPages.Contains(p)) continue;
                if (TabPages.IndexOf(p) != at) { TabPages.Remove(p); TabPages.Insert(at, p); }
                at++;
            }
        }

        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            base.OnSelectedIndexChanged(e);
            SelectedTab?.RaiseTabClick();
        }
    }
}
