// Stand-in for the outside DevComponents control library: bars, ribbon, status bar, radial menu, docking sites and
// the manager that saves and loads the docking layout.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace DevComponents.DotNetBar
{
    // A control that shows its items on a ToolStrip.
    public class ItemControl : Control, ISupportInitialize
    {
        /// <summary>
        /// Items are shown as ordinary ToolStrip items here, whereas DotNetBar's own item controls
        /// paint their items themselves, so look, sizing and spacing differ from the real controls.
        /// </summary>
        protected readonly ToolStrip Strip = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, Dock = DockStyle.Fill };
        private bool _Suspended;

        public ItemControl()
        {
            Items = new SubItemsCollection(RebuildItems);
            Controls.Add(Strip);
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public SubItemsCollection Items { get; }
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
        public string LicenseKey { get; set; }
        public bool AntiAlias { get; set; }
        public bool ContainerControlProcessDialogKey { get; set; }
        public bool DragDropSupport { get; set; }

        public void BeginInit() { _Suspended = true; }
        public void EndInit() { _Suspended = false; RebuildItems(); }

        protected virtual bool ShowsItem(BaseItem item) => true;

        internal virtual void RebuildItems()
        {
            if (_Suspended) return;
            Strip.SuspendLayout();
            Strip.Items.Clear();
            foreach (var item in Items.Where(ShowsItem))
            {
                Hook(item);
                ItemViews.Add(item, Strip.Items, false);
            }
            Strip.ResumeLayout();
        }

        private void Hook(BaseItem item)
        {
            item.ContainerChanged = RebuildItems;
            foreach (var sub in item.SubItems) Hook(sub);
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            Strip.Font = Font;
        }

        // Runs the Click of the visible, enabled item whose shortcut was pressed.
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            foreach (var b in AllItems(Items).OfType<ButtonItem>())
                if (b.Visible && b.Enabled && b.Shortcuts.Any(s => (Keys)s == keyData))
                {
                    b.RaiseClick();
                    return true;
                }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        internal static IEnumerable<BaseItem> AllItems(IEnumerable<BaseItem> items)
        {
            foreach (var i in items)
            {
                yield return i;
                foreach (var s in AllItems(i.SubItems)) yield return s;
            }
        }
    }

    public class DockTabChangeEventArgs : EventArgs
    {
        public DockTabChangeEventArgs(DockContainerItem oldTab, DockContainerItem newTab) { OldTab = oldTab; NewTab = newTab; }
        public DockContainerItem OldTab { get; }
        public DockContainerItem NewTab { get; }
        public bool Cancel { get; set; }
    }

    // A toolbar, or (LayoutType DockContainer) a docked pane whose items are tabs each showing its own panel.
    public class Bar : ItemControl
    {
        private eLayoutType _LayoutType;
        private DockContainerItem _Selected;

        public Bar() { Dock = DockStyle.Top; Height = 27; }
        public Bar(string text) : this() { Text = text; }

        public bool AlwaysDisplayDockTab { get; set; }
        public bool CanCustomize { get; set; }
        public bool CanDockDocument { get; set; }
        public bool CanHide { get; set; }
        public bool CanUndock { get; set; } = true;
        public bool IsMaximized { get; set; }
        public bool Stretch { get; set; }
        public bool TabNavigation { get; set; }
        public bool RoundCorners { get; set; }
        public Color SingleLineColor { get; set; }
        public eDockSide DockSide { get; set; }
        public eTabStripAlignment DockTabAlignment
        {
            get => Strip.Dock == DockStyle.Top ? eTabStripAlignment.Top : eTabStripAlignment.Bottom;
            set { if (_LayoutType == eLayoutType.DockContainer) Strip.Dock = value == eTabStripAlignment.Top ? DockStyle.Top : DockStyle.Bottom; }
        }

        public eLayoutType LayoutType
        {
            get => _LayoutType;
            set
            {
                _LayoutType = value;
                Strip.Dock = value == eLayoutType.DockContainer ? DockStyle.Bottom : DockStyle.Fill;
                RebuildItems();
            }
        }

        public event DotNetBarManager.DockTabChangeEventHandler DockTabChange;

        public int VisibleItemCount => Items.Count(i => i.Visible);

        public int SelectedDockTab
        {
            get => _Selected == null ? -1 : Items.IndexOf(_Selected);
            set { if (value >= 0 && value < Items.Count) SelectedDockContainerItem = Items[value] as DockContainerItem; }
        }

        public DockContainerItem SelectedDockContainerItem
        {
            get => _Selected;
            set
            {
                if (value == _Selected || (value != null && !Items.Contains(value))) return;
                var args = new DockTabChangeEventArgs(_Selected, value);
                if (_Selected != null && value != null) DockTabChange?.Invoke(this, args);
                if (args.Cancel) return;
                _Selected = value;
                ShowSelected();
            }
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control != Strip && _LayoutType == eLayoutType.DockContainer) ShowSelected();
        }

        private void ShowSelected()
        {
            foreach (var item in Items.OfType<DockContainerItem>())
            {
                item.Bar = this;
                if (item.Control == null) continue;
                item.Control.Dock = DockStyle.Fill;
                item.Control.Visible = item == _Selected;
                if (item == _Selected) item.Control.BringToFront();
                if (item.View is ToolStripButton b) b.Checked = item == _Selected;
            }
        }

        internal void ItemVisibilityChanged(DockContainerItem item)
        {
            if (!item.Visible && item == _Selected)
                _Selected = Items.OfType<DockContainerItem>().FirstOrDefault(i => i.Visible);
            ShowSelected();
        }

        protected override bool ShowsItem(BaseItem item)
        {
            if (item is DockContainerItem d)
            {
                d.Bar = this;
                if (_Selected == null && d.Visible) _Selected = d;
            }
            return true;
        }

        internal override void RebuildItems()
        {
            base.RebuildItems();
            if (_LayoutType == eLayoutType.DockContainer) ShowSelected();
        }
    }

    public class RibbonBar : ItemControl
    {
        public RibbonBar() { Strip.Dock = DockStyle.Fill; Strip.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow; }

        public bool AutoOverflowEnabled { get; set; }
        public int ResizeOrderIndex { get; set; }
        public ElementStyle BackgroundMouseOverStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyleMouseOver { get; } = new ElementStyle();

        // The bar's title under its items.
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(0, Height - Font.Height - 2, Width, Font.Height + 2), ForeColor, TextFormatFlags.HorizontalCenter);
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            Strip.Dock = DockStyle.Top;
            Strip.Height = Math.Max(0, Height - Font.Height - 4);
            base.OnLayout(e);
        }
    }

    public class RibbonPanel : PanelEx { }

    public class RibbonSystemText
    {
        public string MaximizeRibbonText { get; set; }
        public string MinimizeRibbonText { get; set; }
        public string QatAddItemText { get; set; }
        public string QatCustomizeMenuLabel { get; set; }
        public string QatCustomizeText { get; set; }
        public string QatDialogAddButton { get; set; }
        public string QatDialogCancelButton { get; set; }
        public string QatDialogCaption { get; set; }
        public string QatDialogCategoriesLabel { get; set; }
        public string QatDialogOkButton { get; set; }
        public string QatDialogPlacementCheckbox { get; set; }
        public string QatDialogRemoveButton { get; set; }
        public string QatPlaceAboveRibbonText { get; set; }
        public string QatPlaceBelowRibbonText { get; set; }
        public string QatRemoveItemText { get; set; }
    }

    // The ribbon: a strip with the application button and the page tabs; the checked tab's panel fills the rest.
    public class RibbonControl : ItemControl
    {
        public RibbonControl()
        {
            Strip.Dock = DockStyle.Top;
            // Built without a rebuild callback and never added to the strip, so quick access
            // toolbar items are not shown anywhere in this stub, unlike the DotNetBar ribbon,
            // which shows them in its quick access toolbar.
            QuickToolbarItems = new SubItemsCollection(null);
        }

        public SubItemsCollection QuickToolbarItems { get; }
        public RibbonSystemText SystemText { get; } = new RibbonSystemText();
        public bool AutoExpand { get; set; }
        public bool AutoKeyboardExpand { get; set; }
        public bool CaptionVisible { get; set; }
        public Font KeyTipsFont { get; set; }
        public int TabGroupHeight { get; set; }
        public bool UseCustomizeDialog { get; set; }
        public bool UseExternalCustomization { get; set; }

        public RibbonTabItem SelectedRibbonTabItem
        {
            get => Items.OfType<RibbonTabItem>().FirstOrDefault(t => t.Checked);
            set { if (value != null) SelectTab(value); }
        }

        protected override bool ShowsItem(BaseItem item)
        {
            if (item is RibbonTabItem tab)
            {
                tab.Click -= TabClick;
                tab.Click += TabClick;
                if (tab.Checked) SelectTab(tab);
            }
            return true;
        }

        private void TabClick(object sender, EventArgs e) => SelectTab((RibbonTabItem)sender);

        private void SelectTab(RibbonTabItem tab)
        {
            foreach (var t in Items.OfType<RibbonTabItem>())
            {
                t.Checked = t == tab;
                if (t.Panel == null) continue;
                t.Panel.Visible = t == tab;
            }
        }
    }

    public class RadialMenuItem : ButtonItem
    {
        public string Symbol { get; set; }
    }

    public class RadialMenuColorTable
    {
        public Color RadialMenuItemDisabledForeground { get; set; }
    }

    // A round button that opens its items as a menu.
    public class RadialMenu : Control
    {
        private readonly ContextMenuStrip _Menu = new ContextMenuStrip();

        public RadialMenu() { Items = new SubItemsCollection(null); }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public SubItemsCollection Items { get; }
        public RadialMenuColorTable Colors { get; } = new RadialMenuColorTable();
        public int Diameter { get; set; } = 180;
        public string Symbol { get; set; }
        public float SymbolSize { get; set; }
        public Image Image { get; set; }
        public int CenterButtonDiameter { get; set; } = 32;
        public Point MenuLocation { get; set; } = Point.Empty;

        /// <summary>
        /// Lists the items in a plain drop-down menu under the control or at MenuLocation, whereas
        /// DotNetBar's RadialMenu lays them out on a ring around its centre button; Diameter,
        /// Symbol, SymbolSize and CenterButtonDiameter are stored but not used by this stub.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            _Menu.Items.Clear();
            foreach (var item in Items) ItemViews.Add(item, _Menu.Items, true);
            if (MenuLocation.IsEmpty) _Menu.Show(this, new Point(0, Height)); else _Menu.Show(MenuLocation);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var r = new Rectangle(0, 0, Width - 1, Height - 1);
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            using (var b = new SolidBrush(SystemColors.ControlLight)) e.Graphics.FillEllipse(b, r);
            using (var p = new Pen(SystemColors.ControlDark)) e.Graphics.DrawEllipse(p, r);
            if (Image != null) e.Graphics.DrawImage(Image, (Width - Image.Width) / 2, (Height - Image.Height) / 2);
        }
    }

    public class DocumentBaseContainer
    {
        public int Width { get; set; }
        public int Height { get; set; }
    }

    public class DocumentBarContainer : DocumentBaseContainer
    {
        public DocumentBarContainer() { }
        public DocumentBarContainer(Bar bar, int width, int height) { Bar = bar; Width = width; Height = height; }
        public Bar Bar { get; set; }
    }

    public class DocumentDockContainer : DocumentBaseContainer
    {
        public DocumentDockContainer() { }
        public DocumentDockContainer(DocumentBaseContainer[] documents, eOrientation orientation)
        {
            Documents.AddRange(documents);
            Orientation = orientation;
        }

        public List<DocumentBaseContainer> Documents { get; } = new List<DocumentBaseContainer>();
        public eOrientation Orientation { get; set; }
    }

    // A side of the form where bars dock.
    public class DockSite : Panel
    {
        public DocumentDockContainer DocumentDockContainer { get; set; }
        public IEnumerable<Bar> Bars => Controls.OfType<Bar>();
    }

    public class PanelDockContainer : PanelEx
    {
        public DockContainerItem DockContainerItem { get; set; }
    }

    // Holds the bars of a form's dock sites and saves or loads their layout (bar size and visibility; the order,
    // visibility and selection of their panes) as an XML file.
    public class DotNetBarManager : Component
    {
        public delegate void DockTabChangeEventHandler(object sender, DockTabChangeEventArgs e);

        public DotNetBarManager() { }
        public DotNetBarManager(IContainer container) { container?.Add(this); }

        public static bool MouseDockingEnabled { get; set; } = true;

        public ShortcutsCollection AutoDispatchShortcuts { get; } = new ShortcutsCollection();
        public bool AllowUserBarCustomize { get; set; }
        public int DockSplitterSize { get; set; }
        public bool EnableFullSizeDock { get; set; }
        public string LicenseKey { get; set; }
        public Form ParentForm { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public DockSite BottomDockSite { get; set; }
        public DockSite FillDockSite { get; set; }
        public DockSite LeftDockSite { get; set; }
        public DockSite RightDockSite { get; set; }
        public DockSite TopDockSite { get; set; }
        public DockSite ToolbarBottomDockSite { get; set; }
        public DockSite ToolbarLeftDockSite { get; set; }
        public DockSite ToolbarRightDockSite { get; set; }
        public DockSite ToolbarTopDockSite { get; set; }

        private IEnumerable<DockSite> Sites => new[] { FillDockSite, LeftDockSite, RightDockSite, TopDockSite, BottomDockSite,
            ToolbarTopDockSite, ToolbarBottomDockSite, ToolbarLeftDockSite, ToolbarRightDockSite }.Where(s => s != null).Distinct();

        public List<Bar> Bars => Sites.SelectMany(s => s.Bars).ToList();

        public void SaveLayout(string fileName)
        {
            var root = new XElement("dotnetbarlayout",
                Bars.Select(b => new XElement("bar",
                    new XAttribute("name", b.Name ?? ""),
                    new XAttribute("visible", b.Visible),
                    new XAttribute("width", b.Width),
                    new XAttribute("height", b.Height),
                    new XAttribute("selected", b.SelectedDockContainerItem?.Name ?? ""),
                    b.Items.Select(i => new XElement("item", new XAttribute("name", i.Name ?? ""), new XAttribute("visible", i.Visible))))));
            root.Save(fileName);
        }

        public void LoadLayout(string fileName)
        {
            var root = XElement.Load(fileName);
            if (root.Name != "dotnetbarlayout") throw new InvalidOperationException("Keine gültige Layout-Datei: " + fileName);
            var bars = Bars;
            foreach (var e in root.Elements("bar"))
            {
                var bar = bars.FirstOrDefault(b => b.Name == (string)e.Attribute("name"));
                if (bar == null) continue;
                int pos = 0;
                foreach (var ie in e.Elements("item"))
                {
                    var item = bar.Items[(string)ie.Attribute("name")];
                    if (item == null) continue;
                    item.Visible = (bool)ie.Attribute("visible");
                    int at = bar.Items.IndexOf(item);
                    if (at != pos) { bar.Items.RemoveAt(at); bar.Items.Insert(pos, item); }
                    pos++;
                }
                var selected = bar.Items[(string)e.Attribute("selected") ?? ""] as DockContainerItem;
                if (selected != null && selected.Visible) bar.SelectedDockContainerItem = selected;
                if (bar.Dock != DockStyle.Fill) bar.Size = new Size((int)e.Attribute("width"), (int)e.Attribute("height"));
                bar.Visible = (bool)e.Attribute("visible");
            }
        }
    }

    /// <summary>
    /// Only stores its values in this stub, whereas in DotNetBar setting ManagerStyle or
    /// ManagerColorTint restyles the application's DotNetBar controls.
    /// </summary>
    public class StyleManager : Component
    {
        public StyleManager() { }
        public StyleManager(IContainer container) { container?.Add(this); }

        public Color ManagerColorTint { get; set; }
        public eStyle ManagerStyle { get; set; }
        public Metro.ColorTables.MetroColorGeneratorParameters MetroColorParameters { get; set; }
    }

    public class SuperTooltipInfo
    {
        public SuperTooltipInfo() { }
        /// <summary>
        /// footerImage is dropped in this stub, which has no FooterImage property, whereas the
        /// DotNetBar class keeps it for the tooltip footer.
        /// </summary>
        public SuperTooltipInfo(string headerText, string footerText, string bodyText, Image bodyImage, Image footerImage, eTooltipColor color)
        {
            HeaderText = headerText; FooterText = footerText; BodyText = bodyText; BodyImage = bodyImage; Color = color;
        }

        public Image BodyImage { get; set; }

        public string HeaderText { get; set; }
        public string FooterText { get; set; }
        public string BodyText { get; set; }
        public eTooltipColor Color { get; set; }
    }

    // Something that is no control but shows a super tooltip: it says when, and where on the screen.
    public interface ISuperTooltipInfoProvider
    {
        event EventHandler DisplayTooltip;
        event EventHandler HideTooltip;
        Rectangle ComponentRectangle { get; }
    }

    // The window that shows a super tooltip: header in bold, then the body text.
    public class SuperTooltipControl : Form
    {
        private readonly Label _Label = new Label { Dock = DockStyle.Fill, Padding = new Padding(6), AutoSize = false };

        public SuperTooltipControl()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            TopMost = true;
            StartPosition = FormStartPosition.Manual;
            BackColor = SystemColors.Info;
            Controls.Add(_Label);
        }

        protected override bool ShowWithoutActivation => true;

        internal void ShowInfo(SuperTooltipInfo info, Point location)
        {
            _Label.Text = string.Join(Environment.NewLine + Environment.NewLine,
                new[] { info.HeaderText, info.BodyText, info.FooterText }.Where(t => !string.IsNullOrEmpty(t)));
            Size = TextRenderer.MeasureText(_Label.Text, _Label.Font) + new Size(16, 16);
            Location = location;
            Show();
        }
    }

    // Shows a SuperTooltipInfo for controls (hovered) and for ISuperTooltipInfoProvider components (when they ask).
    public class SuperTooltip : Component
    {
        private readonly ToolTip _Tip = new ToolTip();
        private readonly Dictionary<object, SuperTooltipInfo> _Infos = new Dictionary<object, SuperTooltipInfo>();

        public SuperTooltip() { }
        public SuperTooltip(IContainer container) { container?.Add(this); }

        public string LicenseKey { get; set; }
        public SuperTooltipInfo DefaultTooltipSettings { get; set; }
        public SuperTooltipControl SuperTooltipControl { get; private set; }

        /// <summary>
        /// For a control, this stub sets a plain Windows tooltip made only of header and body,
        /// without footer, images or colour, whereas DotNetBar shows its own rich tooltip window;
        /// DefaultTooltipSettings is never applied here.
        /// </summary>
        public void SetSuperTooltip(object component, SuperTooltipInfo info)
        {
            if (component is Control c)
            {
                _Tip.SetToolTip(c, info == null ? null : string.Join(Environment.NewLine, new[] { info.HeaderText, info.BodyText }.Where(t => !string.IsNullOrEmpty(t))));
                return;
            }
            if (!(component is ISuperTooltipInfoProvider p)) return;
            if (!_Infos.ContainsKey(p))
            {
                p.DisplayTooltip += (s, e) => ShowFor(p);
                p.HideTooltip += (s, e) => SuperTooltipControl?.Hide();
            }
            _Infos[p] = info;
        }

        private void ShowFor(ISuperTooltipInfoProvider p)
        {
            if (!_Infos.TryGetValue(p, out SuperTooltipInfo info) || info == null) return;
            if (SuperTooltipControl == null || SuperTooltipControl.IsDisposed) SuperTooltipControl = new SuperTooltipControl();
            var r = p.ComponentRectangle;
            SuperTooltipControl.ShowInfo(info, new Point(r.Left, r.Bottom + 2));
        }
    }
}

namespace DevComponents.DotNetBar.Metro
{
    public class MetroStatusBar : ItemControl
    {
        public MetroStatusBar() { Dock = DockStyle.Bottom; Height = 24; }
    }
}

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    public class MetroColorGeneratorParameters
    {
        public MetroColorGeneratorParameters(Color canvasColor, Color baseColor) { CanvasColor = canvasColor; BaseColor = baseColor; }
        public Color CanvasColor { get; }
        public Color BaseColor { get; }
    }
}
