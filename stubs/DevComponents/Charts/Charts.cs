// Stand-in for the outside DevComponents control library: the chart control, drawn with System.Drawing.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar.Charts.Style;
using Alignment = DevComponents.DotNetBar.Charts.Style.Alignment;

namespace DevComponents.DotNetBar.Charts
{
    public enum AxisAlignment { NotSet, Near, Far }
    public enum BarFillRange { NotSet, ByBar, BySeries, GroupMinMax }
    public enum BarLabelPosition { NotSet, None, Inside, Outside, OutsideEnd, Center }
    public enum PaletteGroup { NotSet, None, Custom, Color1, Color2, Light, Pastel, Green, Blue }
    public enum PointLabelDisplayMode { NotSet, None, All, LowHigh }
    public enum SeriesDisplayOrder { NotSet, Back, Front }
    public enum XyAlignment { NotSet, Top, Bottom, Left, Right }
    public enum Direction { NotSet, Horizontal, Vertical }
    public enum Placement { NotSet, Inside, Outside }
    public enum SeriesType { Point, Line, Bar, VerticalBar, HorizontalBar }
    public enum ScaleType { NotSet, Qualitative, Quantitative, DateTime }
    public enum CrosshairLabelMode { Common, NearestSeries, EachSeries, OnSeries }
    public enum PointMarkerType { NotSet, None, Ellipse, Rectangle, Square, Triangle }

    public class ChartElement
    {
        public string Name { get; set; }
        public bool Visible { get; set; } = true;

        // The element or chart control this one is shown in: a change is handed up to the control, which repaints.
        internal object Owner { get; set; }
        internal void Invalidate() { if (Owner is Control c) c.Invalidate(); else (Owner as ChartElement)?.Invalidate(); }
    }

    // A collection of what a chart shows: its items belong to its owner, and adding or removing one repaints the chart.
    public class ChartCollection<T> : Collection<T>
    {
        internal ChartElement Owner { get; set; }
        protected override void InsertItem(int index, T item) { if (item is ChartElement e) e.Owner = Owner; base.InsertItem(index, item); Owner?.Invalidate(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Owner?.Invalidate(); }
        protected override void ClearItems() { base.ClearItems(); Owner?.Invalidate(); }
    }

    // A collection whose items can be found by name; an unknown name gives null.
    public class CustomNamedCollection<T> : ChartCollection<T> where T : ChartElement
    {
        public T this[string name] => this.FirstOrDefault(i => i.Name == name);
    }

    public class ChartNote : ChartElement
    {
        private string _Text;
        public string Text { get => _Text; set { _Text = value; Invalidate(); } }
    }

    public class ChartTitle : ChartNote
    {
        public ChartTitleVisualStyle ChartTitleVisualStyle { get; } = new ChartTitleVisualStyle();
        public XyAlignment XyAlignment { get; set; }
    }

    public class ChartTitleCollection : CustomNamedCollection<ChartTitle> { }

    public class ChartLegend : ChartElement
    {
        public Alignment Alignment { get; set; } = Alignment.BottomCenter;
        public bool AlignVerticalItems { get; set; }
        public ChartLegendVisualStyles ChartLegendVisualStyles { get; } = new ChartLegendVisualStyles();
        public ChartLegendItemVisualStyles ChartLegendItemVisualStyles { get; } = new ChartLegendItemVisualStyles();
        public Direction Direction { get; set; }
        public double MaxHorizontalPct { get; set; }
        public Placement Placement { get; set; }
    }

    public class ChartGridLines : ChartElement
    {
        public ChartLineVisualStyle GridLinesVisualStyle { get; } = new ChartLineVisualStyle();
    }

    public class ChartTickmarks : ChartElement
    {
        public TickmarkLabelVisualStyle LabelVisualStyle { get; } = new TickmarkLabelVisualStyle();
    }

    public class ChartAxis : ChartElement
    {
        public AxisAlignment AxisAlignment { get; set; }
        public ChartGridLines MajorGridLines { get; } = new ChartGridLines();
        public ChartGridLines MinorGridLines { get; } = new ChartGridLines();
        public ChartTickmarks MajorTickmarks { get; } = new ChartTickmarks();
        public ChartTickmarks MinorTickmarks { get; } = new ChartTickmarks();
        public ChartTitle Title { get; } = new ChartTitle();
        public ChartAxisVisualStyle ChartAxisVisualStyle { get; } = new ChartAxisVisualStyle();
        public object MinValue { get; set; }
        public object MaxValue { get; set; }
    }

    public class SeriesPoint : IDisposable
    {
        public SeriesPoint() { }
        public SeriesPoint(object valueX, params object[] valueY) { ValueX = valueX; ValueY = valueY; }
        public object ValueX { get; set; }
        public object[] ValueY { get; set; }
        public void Dispose() { }

        internal double Y => ValueY != null && ValueY.Length > 0 && ValueY[0] != null ? Convert.ToDouble(ValueY[0], CultureInfo.CurrentCulture) : 0d;
    }

    public class SeriesPointCollection : ChartCollection<SeriesPoint> { }

    public class BaseSeries : ChartElement, IDisposable
    {
        public string LegendText { get; set; }
        public ChartLegendItemVisualStyles ChartLegendItemVisualStyles { get; set; } = new ChartLegendItemVisualStyles();
        public void Dispose() { }
    }

    public class ChartSeries : BaseSeries
    {
        public ChartSeries() { SeriesPoints.Owner = this; }
        public SeriesPointCollection SeriesPoints { get; } = new SeriesPointCollection();
        public SeriesType SeriesType { get; set; } = SeriesType.Point;
        public ScaleType ScaleTypeX { get; set; }
        public ScaleType ScaleTypeY { get; set; }
        public Tbool BarShadingEnabled { get; set; }
        public bool ShowHiLoBarMedianLines { get; set; }
        public BarLabelPosition BarLabelPosition { get; set; }
        public Tbool CrosshairEnabled { get; set; }
        public Tbool CrosshairHighlightPoints { get; set; }
        public object EmptyValues { get; set; }
        public ChartSeriesVisualStyle ChartSeriesVisualStyle { get; set; } = new ChartSeriesVisualStyle();
        public DataLabelVisualStyle DataLabelVisualStyle { get; set; } = new DataLabelVisualStyle();
    }

    public class ChartSeriesCollection : CustomNamedCollection<ChartSeries> { }

    public class ChartCrosshair : ChartElement
    {
        public ChartCrosshair() { Visible = false; }
        public bool ShowCrosshairLabels { get; set; }
        public CrosshairLabelMode CrosshairLabelMode { get; set; }
        public CrosshairVisualStyle CrosshairVisualStyle { get; } = new CrosshairVisualStyle();
    }

    public class ChartContainer : ChartElement
    {
        public ChartContainer() { Titles.Owner = this; }
        public ChartTitleCollection Titles { get; } = new ChartTitleCollection();
        public ChartLegend Legend { get; } = new ChartLegend();
        public ContainerVisualStyles ContainerVisualStyles { get; } = new ContainerVisualStyles();
        public ChartPanel ChartPanel { get; internal set; }

        internal virtual void Render(Graphics g, Rectangle r, Font font, Color fore) { }

        // Draws the titles that sit at the top and returns the room left below them.
        internal Rectangle RenderTitles(Graphics g, Rectangle r, Font font, Color fore)
        {
            foreach (var t in Titles.Where(t => t.Visible && !string.IsNullOrEmpty(t.Text)))
            {
                var st = t.ChartTitleVisualStyle;
                Font f = st.Font ?? font;
                int pad = st.Padding.All;
                int h = (int)Math.Ceiling(g.MeasureString(t.Text, f, Math.Max(1, r.Width - 2 * pad)).Height) + 2 * pad;
                var tr = new Rectangle(r.Left + pad, r.Top + pad, r.Width - 2 * pad, h - 2 * pad);
                using (var b = new SolidBrush(st.TextColor.IsEmpty ? fore : st.TextColor))
                using (var sf = new StringFormat { Alignment = HAlign(st.Alignment) })
                    g.DrawString(t.Text, f, b, tr, sf);
                r = new Rectangle(r.Left, r.Top + h, r.Width, Math.Max(0, r.Height - h));
            }
            return r;
        }

        internal static StringAlignment HAlign(Alignment a)
        {
            switch (a)
            {
                case Alignment.TopCenter: case Alignment.MiddleCenter: case Alignment.BottomCenter: return StringAlignment.Center;
                case Alignment.TopRight: case Alignment.MiddleRight: case Alignment.BottomRight: return StringAlignment.Far;
                default: return StringAlignment.Near;
            }
        }
    }

    public class ChartContainerCollection : CustomNamedCollection<ChartContainer>
    {
        internal ChartContainerCollection(ChartPanel panel) { Owner = panel; }

        protected override void InsertItem(int index, ChartContainer item)
        {
            item.ChartPanel = (ChartPanel)Owner;
            base.InsertItem(index, item);
        }
    }

    // An X/Y chart: bars per series side by side (or overlaid), lines or points, value labels, axes and legend.
    public class ChartXy : ChartContainer
    {
        public ChartXy() { ChartSeries.Owner = this; }
        public ChartAxis AxisX { get; } = new ChartAxis();
        public ChartAxis AxisY { get; } = new ChartAxis();
        public ChartSeriesCollection ChartSeries { get; } = new ChartSeriesCollection();
        public BarFillRange BarFillRange { get; set; }
        public BarLabelPosition BarLabelPosition { get; set; }
        public object BarOrigin { get; set; }
        public Tbool BarShadingEnabled { get; set; }
        public int BarWidthRatio { get; set; }
        public bool BarOverlayEnabled { get; set; }
        public ChartSeriesVisualStyle ChartSeriesVisualStyle { get; } = new ChartSeriesVisualStyle();
        public ChartXyVisualStyle ChartVisualStyle { get; } = new ChartXyVisualStyle();
        public DataLabelVisualStyle DataLabelVisualStyle { get; } = new DataLabelVisualStyle();
        public PaletteGroup PaletteGroup { get; set; }
        public PointLabelDisplayMode PointLabelDisplayMode { get; set; }
        public SeriesDisplayOrder SeriesDisplayOrder { get; set; }
        public ChartCrosshair ChartCrosshair { get; } = new ChartCrosshair();

        private static readonly Color[] GreenPalette = { Color.FromArgb(0, 128, 0), Color.FromArgb(102, 187, 106), Color.FromArgb(27, 94, 32), Color.FromArgb(165, 214, 167), Color.FromArgb(56, 142, 60), Color.FromArgb(200, 230, 201) };
        private static readonly Color[] DefaultPalette = { Color.SteelBlue, Color.DarkOrange, Color.ForestGreen, Color.Firebrick, Color.MediumPurple, Color.SaddleBrown, Color.HotPink, Color.Gray };

        // Where each category was drawn in the last rendering, for the crosshair.
        internal readonly List<KeyValuePair<RectangleF, object>> CategoryBands = new List<KeyValuePair<RectangleF, object>>();

        internal Color SeriesColor(ChartSeries s, int index)
        {
            Color c = s.ChartSeriesVisualStyle?.BarVisualStyle.Background.Color1 ?? Color.Empty;
            if (!c.IsEmpty) return c;
            var palette = PaletteGroup == PaletteGroup.Green ? GreenPalette : DefaultPalette;
            return palette[index % palette.Length];
        }

        internal static string FormatValue(string format, double value)
        {
            if (string.IsNullOrEmpty(format)) return value.ToString(CultureInfo.CurrentCulture);
            if (format.StartsWith("{Y:") && format.EndsWith("}")) format = format.Substring(3, format.Length - 4);
            else if (format.Contains("{")) return format.Replace("{Y}", value.ToString(CultureInfo.CurrentCulture));
            return value.ToString(format, CultureInfo.CurrentCulture);
        }

        private static double ToDouble(object o) => o == null ? 0d : Convert.ToDouble(o, CultureInfo.CurrentCulture);

        internal override void Render(Graphics g, Rectangle r, Font font, Color fore)
        {
            CategoryBands.Clear();
            Color back = ChartVisualStyle.Background.Color1;
            if (back.IsEmpty) back = ContainerVisualStyles.Default.Background.Color1;
            using (var b = new SolidBrush(back.IsEmpty ? Color.White : back)) g.FillRectangle(b, r);
            int pad = ChartVisualStyle.Padding.All + ContainerVisualStyles.Default.Padding.All;
            r.Inflate(-pad, -pad);
            r = RenderTitles(g, r, font, fore);

            var series = ChartSeries.Where(s => s.Visible).ToList();
            r = RenderLegend(g, r, font, fore, series);

            var categories = new List<object>();
            foreach (var s in series)
                foreach (var p in s.SeriesPoints)
                    if (!categories.Any(c => Equals(c, p.ValueX))) categories.Add(p.ValueX);
            if (categories.Count == 0) return;

            double min = Math.Min(0d, ToDouble(AxisY.MinValue)), max = Math.Max(0d, ToDouble(AxisY.MaxValue));
            foreach (var p in series.SelectMany(s => s.SeriesPoints)) { min = Math.Min(min, p.Y); max = Math.Max(max, p.Y); }
            if (max - min < 1e-9) max = min + 1;

            Font yFont = AxisY.MajorTickmarks.LabelVisualStyle.Font ?? font;
            Font xFont = AxisX.MajorTickmarks.LabelVisualStyle.Font ?? font;
            string yFormat = AxisY.MajorTickmarks.LabelVisualStyle.TextFormat;
            const int ticks = 5;
            int yLabelWidth = 0;
            if (AxisY.Visible)
                for (int i = 0; i <= ticks; i++)
                    yLabelWidth = Math.Max(yLabelWidth, (int)g.MeasureString(FormatValue(yFormat, min + (max - min) * i / ticks), yFont).Width + 4);
            int xLabelHeight = AxisX.Visible ? (int)(g.MeasureString("Xg", xFont).Height * 2) + 4 : 0;
            bool yRight = AxisY.AxisAlignment == AxisAlignment.Far;
            var plot = new Rectangle(r.Left + (yRight ? 0 : yLabelWidth), r.Top + 10, r.Width - yLabelWidth, r.Height - xLabelHeight - 10);
            if (plot.Width <= 0 || plot.Height <= 0) return;
            Func<double, float> yPos = v => (float)(plot.Bottom - (v - min) / (max - min) * plot.Height);

            // Value axis: tick labels and grid lines.
            using (var grid = new Pen(AxisY.MajorGridLines.GridLinesVisualStyle.LineColor.IsEmpty ? Color.Gainsboro : AxisY.MajorGridLines.GridLinesVisualStyle.LineColor))
            using (var tb = new SolidBrush(fore))
                for (int i = 0; i <= ticks; i++)
                {
                    double v = min + (max - min) * i / ticks;
                    float y = yPos(v);
                    if (AxisY.MajorGridLines.Visible) g.DrawLine(grid, plot.Left, y, plot.Right, y);
                    if (!AxisY.Visible) continue;
                    string label = FormatValue(yFormat, v);
                    var size = g.MeasureString(label, yFont);
                    g.DrawString(label, yFont, tb, yRight ? plot.Right + 2 : plot.Left - size.Width - 2, y - size.Height / 2);
                }
            using (var axis = new Pen(Color.DimGray)) g.DrawLine(axis, plot.Left, yPos(0), plot.Right, yPos(0));

            float band = (float)plot.Width / categories.Count;
            var bars = series.Where(s => s.SeriesType == SeriesType.Bar || s.SeriesType == SeriesType.VerticalBar).ToList();
            int slots = BarOverlayEnabled ? 1 : Math.Max(1, bars.Count);
            float barWidth = band * 0.8f / slots;
            Font labelFont = DataLabelVisualStyle.Font ?? font;

            using (var tb = new SolidBrush(fore))
            using (var sfCenter = new StringFormat { Alignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisWord })
            {
                for (int c = 0; c < categories.Count; c++)
                {
                    float left = plot.Left + c * band;
                    CategoryBands.Add(new KeyValuePair<RectangleF, object>(new RectangleF(left, plot.Top, band, plot.Height), categories[c]));
                    if (AxisX.Visible)
                        g.DrawString(Convert.ToString(categories[c], CultureInfo.CurrentCulture), xFont, tb,
                            new RectangleF(left, plot.Bottom + 2, band, xLabelHeight), sfCenter);
                }

                for (int si = 0; si < series.Count; si++)
                {
                    var s = series[si];
                    Color color = SeriesColor(s, si);
                    int slot = BarOverlayEnabled ? 0 : bars.IndexOf(s);
                    PointF? last = null;
                    foreach (var p in s.SeriesPoints)
                    {
                        int c = categories.FindIndex(x => Equals(x, p.ValueX));
                        float left = plot.Left + c * band + band * 0.1f;
                        float y = yPos(p.Y), y0 = yPos(0);
                        if (slot >= 0)
                        {
                            var bar = new RectangleF(left + slot * barWidth, Math.Min(y, y0), barWidth, Math.Abs(y0 - y));
                            using (var b = new SolidBrush(color)) g.FillRectangle(b, bar);
                            string fmt = string.IsNullOrEmpty(s.DataLabelVisualStyle?.TextFormat) ? DataLabelVisualStyle.TextFormat : s.DataLabelVisualStyle.TextFormat;
                            string text = FormatValue(fmt, p.Y);
                            var size = g.MeasureString(text, labelFont);
                            float ty = p.Y >= 0 ? bar.Top - size.Height : bar.Bottom;
                            g.DrawString(text, labelFont, tb, new RectangleF(bar.Left - band * 0.1f, ty, bar.Width + band * 0.2f, size.Height), sfCenter);
                        }
                        else
                        {
                            var pt = new PointF(plot.Left + c * band + band / 2, y);
                            using (var b = new SolidBrush(color)) g.FillEllipse(b, pt.X - 3, pt.Y - 3, 6, 6);
                            if (s.SeriesType == SeriesType.Line && last.HasValue)
                                using (var pen = new Pen(color, 2)) g.DrawLine(pen, last.Value, pt);
                            last = pt;
                        }
                    }
                }
            }
        }

        private Rectangle RenderLegend(Graphics g, Rectangle r, Font font, Color fore, List<ChartSeries> series)
        {
            if (!Legend.Visible || series.Count == 0) return r;
            Font f = Legend.ChartLegendItemVisualStyles.Default.Font ?? font;
            Color tc = Legend.ChartLegendItemVisualStyles.Default.TextColor;
            int lineH = (int)g.MeasureString("Xg", f).Height + 4;
            bool vertical = Legend.Direction == Direction.Vertical;
            int height = vertical ? lineH * series.Count + 8 : lineH + 8;
            bool top = Legend.Alignment == Alignment.TopLeft || Legend.Alignment == Alignment.TopCenter || Legend.Alignment == Alignment.TopRight;
            var area = new Rectangle(r.Left, top ? r.Top : r.Bottom - height, r.Width, height);
            int x = area.Left + 4, y = area.Top + 4;
            using (var tb = new SolidBrush(tc.IsEmpty ? fore : tc))
                for (int i = 0; i < series.Count; i++)
                {
                    string text = series[i].LegendText ?? series[i].Name ?? "";
                    int w = lineH + (int)g.MeasureString(text, f).Width + 12;
                    using (var b = new SolidBrush(SeriesColor(series[i], i))) g.FillRectangle(b, x, y + 3, lineH - 6, lineH - 6);
                    g.DrawString(text, f, tb, x + lineH, y);
                    if (vertical) y += lineH; else x += w;
                }
            return top ? new Rectangle(r.Left, r.Top + height, r.Width, r.Height - height) : new Rectangle(r.Left, r.Top, r.Width, r.Height - height);
        }
    }

    public class ChartPanel : ChartContainer
    {
        public ChartPanel() { ChartContainers = new ChartContainerCollection(this); }

        public ChartContainerCollection ChartContainers { get; }
        public string EmptyText { get; set; }
        public bool VScrollBarVisible { get; set; } = true;
        public bool HScrollBarVisible { get; set; } = true;
        public void EnsureVisible(bool center) { }

        internal override void Render(Graphics g, Rectangle r, Font font, Color fore)
        {
            r = RenderTitles(g, r, font, fore);
            var visible = ChartContainers.Where(c => c.Visible).ToList();
            bool empty = !visible.OfType<ChartXy>().Any(c => c.ChartSeries.Any(s => s.SeriesPoints.Count > 0));
            for (int i = 0; i < visible.Count; i++)
            {
                int h = r.Height / visible.Count;
                visible[i].Render(g, new Rectangle(r.Left, r.Top + i * h, r.Width, h), font, fore);
            }
            if (empty && !string.IsNullOrEmpty(EmptyText))
                using (var b = new SolidBrush(fore))
                using (var sf = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
                    g.DrawString(EmptyText, font, b, r, sf);
        }
    }

    public class GetCrosshairLabelItemEventArgs : EventArgs
    {
        public GetCrosshairLabelItemEventArgs(ChartXy chartXy, ChartSeries series, SeriesPoint point, string text)
        {
            ChartXy = chartXy; ChartSeries = series; CrosshairPoint = point; Text = text;
        }

        public ChartXy ChartXy { get; }
        public ChartSeries ChartSeries { get; }
        public SeriesPoint CrosshairPoint { get; }
        public string Text { get; set; }
    }

    // The chart control: paints its panel, and shows crosshair labels for the category under the mouse.
    public class ChartControl : Control
    {
        public ChartControl()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true);
            BackColor = Color.White;
            ChartPanel.Owner = this;
        }

        private readonly ToolTip _Tip = new ToolTip();
        private object _TipCategory;

        public ChartPanel ChartPanel { get; } = new ChartPanel();
        public DefaultVisualStyles DefaultVisualStyles { get; } = new DefaultVisualStyles();
        public string LicenseKey { get; set; }
        public Cursor ChartCursor { get => Cursor; set => Cursor = value; }

        public event EventHandler<GetCrosshairLabelItemEventArgs> GetCrosshairLabelItem;

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.SetClip(e.ClipRectangle);
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
            ChartPanel.Render(e.Graphics, ClientRectangle, Font, ForeColor);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            foreach (var xy in ChartPanel.ChartContainers.OfType<ChartXy>().Where(c => c.ChartCrosshair.Visible && c.ChartCrosshair.ShowCrosshairLabels))
            {
                var hit = xy.CategoryBands.FirstOrDefault(b => b.Key.Contains(e.Location));
                if (hit.Key.IsEmpty) continue;
                if (Equals(hit.Value, _TipCategory)) return;
                _TipCategory = hit.Value;
                var lines = new List<string> { Convert.ToString(hit.Value, CultureInfo.CurrentCulture) };
                foreach (var s in xy.ChartSeries.Where(s => s.Visible))
                {
                    var p = s.SeriesPoints.FirstOrDefault(sp => Equals(sp.ValueX, hit.Value));
                    if (p == null) continue;
                    var args = new GetCrosshairLabelItemEventArgs(xy, s, p, (s.LegendText ?? s.Name) + ": " + p.Y.ToString(CultureInfo.CurrentCulture));
                    GetCrosshairLabelItem?.Invoke(this, args);
                    lines.Add(args.Text);
                }
                _Tip.Show(string.Join(Environment.NewLine, lines), this, e.X + 12, e.Y + 12);
                return;
            }
            if (_TipCategory != null) { _TipCategory = null; _Tip.Hide(this); }
        }
    }
}
