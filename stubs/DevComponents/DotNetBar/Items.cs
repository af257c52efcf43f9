// Stand-in for the outside DevComponents control library: items (buttons, labels, check boxes, containers) that
// bars, ribbons and menus show; each item is shown through a Windows Forms ToolStrip item.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ShortcutsCollection : Collection<eShortcut> { }

    public class SubItemsCollection : Collection<BaseItem>
    {
        private readonly Action _Changed;
        internal SubItemsCollection(Action changed) { _Changed = changed; }

        public void AddRange(BaseItem[] items)
        {
            foreach (var i in items) Items.Add(i);
            _Changed?.Invoke();
        }

        public BaseItem this[string name]
        {
            get { foreach (var i in this) if (i.Name == name) return i; return null; }
        }

        protected override void InsertItem(int index, BaseItem item) { base.InsertItem(index, item); _Changed?.Invoke(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _Changed?.Invoke(); }
        protected override void ClearItems() { base.ClearItems(); _Changed?.Invoke(); }
    }

    public class BaseItem : Component
    {
        public BaseItem() { SubItems = new SubItemsCollection(() => ContainerChanged()); }

        private string _Text;
        private bool _Visible = true;
        private bool _Enabled = true;
        private string _Tooltip;
        internal ToolStripItem View;
        internal Action ContainerChanged = () => { };

        public string Name { get; set; }
        public object Tag { get; set; }
        public bool BeginGroup { get; set; }
        public bool CanCustomize { get; set; } = true;
        public bool GlobalItem { get; set; }
        /// <summary>
        /// Stored only: no key tips appear in this stub, while the library's ribbon shows them over
        /// items when Alt is pressed.
        /// </summary>
        public string KeyTips { get; set; }
        public eItemAlignment ItemAlignment { get; set; }
        public SubItemsCollection SubItems { get; }
        public bool ShowSubItems { get; set; } = true;

        public event EventHandler Click;
        public event MouseEventHandler MouseUp;

        public string Text { get => _Text; set { _Text = value; if (View != null) View.Text = value; } }
        public virtual bool Visible { get => _Visible; set { _Visible = value; if (View != null) View.Visible = value; } }
        public bool Enabled { get => _Enabled; set { _Enabled = value; if (View != null) View.Enabled = value; } }
        public string Tooltip { get => _Tooltip; set { _Tooltip = value; if (View != null) View.ToolTipText = value; } }

        public Rectangle Bounds => View?.Bounds ?? Rectangle.Empty;

        // Whether the item's drop-down is open.
        public bool Expanded
        {
            get => (View as ToolStripDropDownItem)?.DropDown.Visible ?? false;
            set
            {
                if (!(View is ToolStripDropDownItem dd)) return;
                if (value) dd.ShowDropDown(); else dd.HideDropDown();
            }
        }

        public void RaiseClick() { OnClick(); }
        protected virtual void OnClick() { Click?.Invoke(this, EventArgs.Empty); }

        // The ToolStrip item that shows this item on a bar (inMenu false) or in a drop-down menu.
        internal virtual ToolStripItem CreateView(bool inMenu)
        {
            ToolStripItem v = SubItems.Count > 0 && ShowSubItems
                ? (inMenu ? new ToolStripMenuItem() : new ToolStripDropDownButton())
                : inMenu ? new ToolStripMenuItem() : new ToolStripButton();
            if (v is ToolStripDropDownItem dd)
                foreach (var sub in SubItems) ItemViews.Add(sub, dd.DropDownItems, true);
            return v;
        }

        internal void Bind(ToolStripItem v)
        {
            View = v;
            v.Name = Name;
            v.Text = _Text;
            v.Visible = _Visible;
            v.Enabled = _Enabled;
            v.ToolTipText = _Tooltip;
            v.Tag = this;
            v.Click += (s, e) => { if (!(v is ToolStripDropDownButton) || SubItems.Count == 0) OnClick(); };
            v.MouseUp += (s, e) => MouseUp?.Invoke(this, e);
        }
    }

    internal static class ItemViews
    {
        // Adds the views of an item (and of a container's children) to a ToolStrip item list.
        public static void Add(BaseItem item, ToolStripItemCollection target, bool inMenu)
        {
            if (item is ItemContainer c)
            {
                foreach (var sub in c.SubItems) Add(sub, target, inMenu);
                return;
            }
            if (item.BeginGroup && target.Count > 0) target.Add(new ToolStripSeparator());
            var v = item.CreateView(inMenu);
            item.Bind(v);
            target.Add(v);
        }
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem() { }
        public ButtonItem(string name, string text) { Name = name; Text = text; }

        private Image _Image;
        private bool _Checked;

        /// <summary>
        /// Stored only: pressing a listed shortcut does nothing here, while the library's
        /// ButtonItem raises its click for it.
        /// </summary>
        public ShortcutsCollection Shortcuts { get; } = new ShortcutsCollection();
        public eButtonStyle ButtonStyle { get; set; }
        public eImagePosition ImagePosition { get; set; }
        public int SubItemsExpandWidth { get; set; }
        public bool AutoExpandOnClick { get; set; }
        public eHotTrackingStyle HotTrackingStyle { get; set; }
        public Size ImageFixedSize { get; set; }
        public int ImagePaddingHorizontal { get; set; }
        public int ImagePaddingVertical { get; set; }
        public bool EnableMarkup { get; set; } = true;
        public EllipticalShapeDescriptor Shape { get; set; }
        public eButtonColor ColorTable { get; set; }
        public Image Image { get => _Image; set { _Image = value; if (View != null) View.Image = value; } }

        public bool Checked
        {
            get => _Checked;
            set
            {
                _Checked = value;
                if (View is ToolStripButton b) b.Checked = value;
                else if (View is ToolStripMenuItem m) m.Checked = value;
            }
        }

        internal override ToolStripItem CreateView(bool inMenu)
        {
            var v = base.CreateView(inMenu);
            v.Image = _Image;
            if (!inMenu)
            {
                v.DisplayStyle = ButtonStyle == eButtonStyle.Default && _Image != null ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.ImageAndText;
                v.TextImageRelation = ImagePosition == eImagePosition.Top ? TextImageRelation.ImageAboveText
                    : ImagePosition == eImagePosition.Bottom ? TextImageRelation.TextAboveImage : TextImageRelation.ImageBeforeText;
                if (v.DisplayStyle == ToolStripItemDisplayStyle.Image && string.IsNullOrEmpty(Tooltip)) v.ToolTipText = Text;
            }
            if (v is ToolStripButton b) b.Checked = _Checked;
            else if (v is ToolStripMenuItem m) m.Checked = _Checked;
            return v;
        }
    }

    // The round application button of the ribbon: its sub-items form the application menu.
    public class Office2007StartButton : ButtonItem
    {
        internal override ToolStripItem CreateView(bool inMenu)
        {
            var v = new ToolStripDropDownButton { Image = Image, ShowDropDownArrow = false };
            foreach (var sub in SubItems) ItemViews.Add(sub, v.DropDownItems, true);
            return v;
        }
    }

    public class LabelItem : BaseItem
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public Color ForeColor { get; set; } = Color.Empty;
        public StringAlignment TextAlignment { get; set; }
        public StringAlignment TextLineAlignment { get; set; }
        public Image Image { get; set; }
        public eBorderSide BorderSide { get; set; }
        public int Width { get; set; }

        /// <summary>
        /// Only Image, ForeColor and Width reach the label here; BackgroundStyle, BorderSide and
        /// the text alignments are ignored, though the library's LabelItem draws with them.
        /// </summary>
        internal override ToolStripItem CreateView(bool inMenu)
        {
            var v = new ToolStripLabel { Image = Image };
            if (!ForeColor.IsEmpty) v.ForeColor = ForeColor;
            if (Width > 0) { v.AutoSize = false; v.Width = Width; }
            return v;
        }
    }

    public class CheckBoxItem : BaseItem
    {
        private bool _Checked;

        public Image CheckBoxImageChecked { get; set; }
        public Image CheckBoxImageUnChecked { get; set; }
        public event EventHandler CheckedChanged;

        public bool Checked
        {
            get => _Checked;
            set
            {
                if (_Checked == value) return;
                _Checked = value;
                UpdateView();
                CheckedChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        private void UpdateView()
        {
            if (View is ToolStripButton b)
            {
                b.Checked = _Checked;
                b.Image = _Checked ? CheckBoxImageChecked : CheckBoxImageUnChecked;
            }
            else if (View is ToolStripMenuItem m) m.Checked = _Checked;
        }

        // As in the real control, Click comes before the check state changes: its handlers read the old state.
        protected override void OnClick()
        {
            base.OnClick();
            Checked = !Checked;
        }

        internal override ToolStripItem CreateView(bool inMenu)
        {
            ToolStripItem v = inMenu ? new ToolStripMenuItem() : new ToolStripButton { DisplayStyle = ToolStripItemDisplayStyle.ImageAndText };
            View = v;
            UpdateView();
            return v;
        }
    }

    // A group of items laid out together; on a ToolStrip its items stand in its place.
    public class ItemContainer : BaseItem
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleMouseOverStyle { get; } = new ElementStyle();
        /// <summary>
        /// Not applied: the container's children are added one after another to the host strip, so
        /// a vertical layout takes the strip's own flow instead.
        /// </summary>
        public eOrientation LayoutOrientation { get; set; }
        public int ItemSpacing { get; set; }
        public Size MinimumSize { get; set; }
    }

    public class QatCustomizeItem : BaseItem
    {
        /// <summary>
        /// This stub shows an empty label; the library's item offers a menu for customizing the
        /// quick access toolbar.
        /// </summary>
        internal override ToolStripItem CreateView(bool inMenu) => new ToolStripLabel();
    }

    public class EllipticalShapeDescriptor { }

    // A page of the ribbon: its tab selects its panel.
    public class RibbonTabItem : ButtonItem
    {
        public RibbonPanel Panel { get; set; }
    }

    // A pane of a docking bar: its Control is shown while the item is selected.
    public class DockContainerItem : BaseItem
    {
        public DockContainerItem() { }
        public DockContainerItem(string name, string text) { Name = name; Text = text; }

        private Image _Image;
        internal Bar Bar;

        public Control Control { get; set; }
        public Image Image { get => _Image; set { _Image = value; if (View != null) View.Image = value; } }
        public int Width => Control?.Width ?? 0;
        public int Height => Control?.Height ?? 0;
        public Size MinimumSize { get; set; }

        public override bool Visible
        {
            get => base.Visible;
            set { base.Visible = value; Bar?.ItemVisibilityChanged(this); }
        }

        public bool Selected
        {
            get => Bar != null && Bar.SelectedDockContainerItem == this;
            set { if (value && Bar != null) Bar.SelectedDockContainerItem = this; }
        }

        internal override ToolStripItem CreateView(bool inMenu) => new ToolStripButton { Image = _Image, DisplayStyle = ToolStripItemDisplayStyle.ImageAndText };

        protected override void OnClick()
        {
            Selected = true;
            base.OnClick();
        }
    }
}
