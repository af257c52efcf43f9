// Stand-in for the outside DevComponents control library: panels, labels, buttons, forms and the message box.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    // A panel painted from its ItemStyle: background, border and its own text.
    public class PanelEx : Panel
    {
        public PanelEx()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer, true);
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ItemStyle Style { get; } = new ItemStyle();
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ItemStyle StyleMouseOver { get; } = new ItemStyle();
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ItemStyle StyleMouseDown { get; } = new ItemStyle();
        public Color CanvasColor { get; set; } = SystemColors.Control;
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color DisabledBackColor { get; set; } = Color.Empty;
        public bool AntiAlias { get; set; }

        [Browsable(true), EditorBrowsable(EditorBrowsableState.Always)]
        public override string Text { get => base.Text; set { base.Text = value; Invalidate(); } }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            Color back = Style.BackColor1.GetColor();
            if (!Enabled && !DisabledBackColor.IsEmpty) back = DisabledBackColor;
            using (var b = new SolidBrush(back.IsEmpty ? BackColor : back))
                e.Graphics.FillRectangle(b, ClientRectangle);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Style.Border != eBorderType.None && Style.BorderWidth > 0)
            {
                Color c = Style.BorderColor.GetColor();
                using (var pen = new Pen(c.IsEmpty ? SystemColors.ControlDark : c, Style.BorderWidth))
                {
                    if (Style.Border == eBorderType.DotDash) pen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot;
                    var r = ClientRectangle;
                    r.Width -= 1; r.Height -= 1;
                    e.Graphics.DrawRectangle(pen, r);
                }
            }
            if (!string.IsNullOrEmpty(Text))
            {
                Color fore = Style.ForeColor.GetColor();
                using (var b = new SolidBrush(fore.IsEmpty ? ForeColor : fore))
                using (var sf = new StringFormat { Alignment = Style.Alignment, LineAlignment = Style.LineAlignment })
                {
                    if (Style.UseMnemonic) sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show;
                    e.Graphics.DrawString(Text, Style.Font ?? Font, b, DisplayRectangle, sf);
                }
            }
        }
    }

    // A label that honours the alignment, wrapping and bold settings of DotNetBar labels.
    public class LabelX : Label
    {
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public eDotNetBarStyle Style { get; set; }
        /// <summary>
        /// Only stored: this stub is a plain Label, so markup tags in Text are shown as written,
        /// whereas DotNetBar's LabelX renders its text markup while this is true.
        /// </summary>
        public bool TextMarkupEnabled { get; set; } = true;
        public bool SingleLineColor { get; set; }
        public Color BorderColor { get; set; }
        public eBorderSide BorderSide { get; set; }
        public int PaddingTop { get => Padding.Top; set => Padding = new Padding(Padding.Left, value, Padding.Right, Padding.Bottom); }
        public int PaddingBottom { get => Padding.Bottom; set => Padding = new Padding(Padding.Left, Padding.Top, Padding.Right, value); }
        public eImagePosition ImagePosition { get; set; }
        public int ImageTextSpacing { get; set; }

        private StringAlignment _TextAlignment = StringAlignment.Near;
        private StringAlignment _TextLineAlignment = StringAlignment.Center;

        public StringAlignment TextAlignment
        {
            get => _TextAlignment;
            set { _TextAlignment = value; ApplyAlign(); }
        }

        public StringAlignment TextLineAlignment
        {
            get => _TextLineAlignment;
            set { _TextLineAlignment = value; ApplyAlign(); }
        }

        public bool WordWrap { get => !AutoSize; set { if (value) AutoSize = false; } }

        public bool FontBold
        {
            get => Font.Bold;
            set => Font = new Font(Font, value ? Font.Style | FontStyle.Bold : Font.Style & ~FontStyle.Bold);
        }

        private void ApplyAlign()
        {
            int col = (int)_TextAlignment, row = (int)_TextLineAlignment;
            ContentAlignment[,] map =
            {
                { ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft },
                { ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter },
                { ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight }
            };
            TextAlign = map[col, row];
        }

        public LabelX()
        {
            AutoSize = false;
            ApplyAlign();
        }
    }

    public class ButtonX : Button
    {
        public eButtonColor ColorTable { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool FadeEffect { get; set; }
        public bool FocusCuesEnabled { get; set; } = true;
        public eHotTrackingStyle HotTrackingStyle { get; set; }
        /// <summary>
        /// Ignored by this stub, which always draws a rectangular Button, whereas in DotNetBar an
        /// EllipticalShapeDescriptor makes the ButtonX round.
        /// </summary>
        public EllipticalShapeDescriptor Shape { get; set; }
        public int ImageTextSpacing { get; set; }
        public string Tooltip { get => _Tip.GetToolTip(this); set => _Tip.SetToolTip(this, value); }

        private readonly ToolTip _Tip = new ToolTip();
        private bool _Checked;
        private SubItemsCollection _SubItems;

        // The items of the button's drop-down. With items, a click on the right 16 pixels (the
        // arrow) shows them as a menu instead of clicking the button.
        public SubItemsCollection SubItems => _SubItems ?? (_SubItems = new SubItemsCollection(null));

        protected override void OnClick(EventArgs e)
        {
            if (_SubItems != null && _SubItems.Count > 0 && PointToClient(Cursor.Position).X >= Width - 16)
            {
                var loMenu = new ContextMenuStrip();
                foreach (BaseItem loItem in _SubItems) ItemViews.Add(loItem, loMenu.Items, true);
                loMenu.Show(this, new Point(0, Height));
                return;
            }
            base.OnClick(e);
        }

        // A checked button stays pressed (drawn in the highlight colour).
        public bool Checked
        {
            get => _Checked;
            set
            {
                _Checked = value;
                FlatStyle = value ? FlatStyle.Flat : FlatStyle.Standard;
                FlatAppearance.BorderColor = SystemColors.Highlight;
                FlatAppearance.CheckedBackColor = SystemColors.GradientActiveCaption;
                BackColor = value ? SystemColors.GradientActiveCaption : SystemColors.Control;
                UseVisualStyleBackColor = !value;
            }
        }

        public eButtonTextAlignment TextAlignment
        {
            get => TextAlign == ContentAlignment.MiddleLeft ? eButtonTextAlignment.Left
                : TextAlign == ContentAlignment.MiddleRight ? eButtonTextAlignment.Right : eButtonTextAlignment.Center;
            set => TextAlign = value == eButtonTextAlignment.Left ? ContentAlignment.MiddleLeft
                : value == eButtonTextAlignment.Right ? ContentAlignment.MiddleRight : ContentAlignment.MiddleCenter;
        }

        public eImagePosition ImagePosition
        {
            get => TextImageRelation == TextImageRelation.ImageAboveText ? eImagePosition.Top
                : TextImageRelation == TextImageRelation.TextAboveImage ? eImagePosition.Bottom
                : TextImageRelation == TextImageRelation.TextBeforeImage ? eImagePosition.Right : eImagePosition.Left;
            set => TextImageRelation = value == eImagePosition.Top ? TextImageRelation.ImageAboveText
                : value == eImagePosition.Bottom ? TextImageRelation.TextAboveImage
                : value == eImagePosition.Right ? TextImageRelation.TextBeforeImage : TextImageRelation.ImageBeforeText;
        }
    }

    /// <summary>
    /// Empty in this stub, so forms keep the standard Windows frame and caption, whereas
    /// DotNetBar's Office2007Form draws its own styled frame and caption.
    /// </summary>
    public class Office2007Form : Form
    {
    }

    public class Office2007RibbonForm : Office2007Form
    {
    }

    // DotNetBar's message box: shows the system's message box.
    public static class MessageBoxEx
    {
        public static DialogResult Show(string text) => MessageBox.Show(text);
        public static DialogResult Show(string text, string caption) => MessageBox.Show(text, caption);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons) => MessageBox.Show(text, caption, buttons);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => MessageBox.Show(text, caption, buttons, icon);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton) => MessageBox.Show(text, caption, buttons, icon, defaultButton);
        public static DialogResult Show(IWin32Window owner, string text) => MessageBox.Show(owner, text);
        public static DialogResult Show(IWin32Window owner, string text, string caption) => MessageBox.Show(owner, text, caption);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons) => MessageBox.Show(owner, text, caption, buttons);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => MessageBox.Show(owner, text, caption, buttons, icon);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton) => MessageBox.Show(owner, text, caption, buttons, icon, defaultButton);
    }
}

namespace DevComponents.DotNetBar.Controls
{
    public class ProgressBarX : ProgressBar
    {
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public new eDotNetBarStyle Style { get; set; }
        public bool FocusCuesEnabled { get; set; }
    }
}
