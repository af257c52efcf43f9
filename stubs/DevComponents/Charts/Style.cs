// Stand-in for the outside DevComponents control library: the style objects of the chart control.
using System;
using System.Drawing;
using DevComponents.DotNetBar.Charts;

namespace DevComponents.DotNetBar.Charts.Style
{
    public enum Tbool { NotSet, True, False }
    public enum Alignment { NotSet, TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }
    public enum LinePattern { NotSet, None, Solid, Dash, Dot, DashDot, DashDotDot }

    public class Background
    {
        public Background() { }
        public Background(Color color) { Color1 = color; }
        public Color Color1 { get; set; } = Color.Empty;
    }

    public class BorderColor
    {
        public BorderColor() { }
        public BorderColor(Color color) { Top = Bottom = Left = Right = color; }
        public Color Top { get; set; }
        public Color Bottom { get; set; }
        public Color Left { get; set; }
        public Color Right { get; set; }
    }

    public class Thickness
    {
        public Thickness() { }
        public Thickness(int all) { All = all; }
        public int All { get; set; }
    }

    public class Padding
    {
        public Padding() { }
        public Padding(int all) { All = all; }
        public int All { get; set; }
    }

    public class DropShadowVisualStyle
    {
        public Tbool Enabled { get; set; }
    }

    public class ContainerVisualStyle
    {
        public Background Background { get; set; } = new Background();
        public BorderColor BorderColor { get; set; } = new BorderColor();
        public Thickness BorderThickness { get; set; } = new Thickness();
        public Padding Padding { get; set; } = new Padding();
        public Padding Margin { get; set; } = new Padding();
        public DropShadowVisualStyle DropShadow { get; } = new DropShadowVisualStyle();
    }

    public class ChartXyVisualStyle : ContainerVisualStyle { }

    public class ContainerVisualStyles
    {
        public ContainerVisualStyle Default { get; } = new ContainerVisualStyle();
    }

    public class ChartLegendVisualStyles
    {
        public ContainerVisualStyle Default { get; } = new ContainerVisualStyle();
    }

    public class ChartLegendItemVisualStyle
    {
        public Font Font { get; set; }
        public Color TextColor { get; set; } = Color.Empty;
    }

    public class ChartLegendItemVisualStyles
    {
        public ChartLegendItemVisualStyle Default { get; } = new ChartLegendItemVisualStyle();
    }

    public class ChartTitleVisualStyle
    {
        public Alignment Alignment { get; set; }
        public Font Font { get; set; }
        public Padding Padding { get; set; } = new Padding();
        public Color TextColor { get; set; } = Color.Empty;
    }

    public class ChartLineVisualStyle
    {
        public Color LineColor { get; set; } = Color.Empty;
    }

    public class ChartAxisVisualStyle
    {
        public Color AxisColor { get; set; } = Color.Empty;
    }

    public class TickmarkLabelVisualStyle
    {
        public Font Font { get; set; }
        public Tbool AllowWrap { get; set; }
        public string TextFormat { get; set; }
    }

    public class DataLabelVisualStyle
    {
        public Background Background { get; set; } = new Background();
        public LinePattern BorderPattern { get; set; }
        public Tbool CenterLabel { get; set; }
        public Font Font { get; set; }
        public string TextFormat { get; set; }
    }

    public class PointMarkerVisualStyle
    {
        public Background Background { get; set; } = new Background();
        public Size Size { get; set; }
        public PointMarkerType Type { get; set; }
    }

    public class BarSeriesVisualStyle
    {
        public Background Background { get; set; } = new Background();
        public ChartLineVisualStyle Border { get; } = new ChartLineVisualStyle();
    }

    public class ChartSeriesVisualStyle : IDisposable
    {
        public PointMarkerVisualStyle MarkerHighlightVisualStyle { get; } = new PointMarkerVisualStyle();
        public BarSeriesVisualStyle BarVisualStyle { get; } = new BarSeriesVisualStyle();
        public void Dispose() { }
    }

    public class CrosshairVisualStyle
    {
        public Color BorderColor { get; set; } = Color.Empty;
        public Background Background { get; set; } = new Background();
        public Color TextColor { get; set; } = Color.Empty;
        public Font Font { get; set; }
    }

    public class ScrollBarVisualStyle
    {
        public Background ArrowBackground { get; set; }
        public Background ThumbBackground { get; set; }
    }

    public class ScrollBarVisualStyles
    {
        public ScrollBarVisualStyle MouseOver { get; } = new ScrollBarVisualStyle();
        public ScrollBarVisualStyle SelectedMouseOver { get; } = new ScrollBarVisualStyle();
    }

    public class DefaultVisualStyles
    {
        public ScrollBarVisualStyles HScrollBarVisualStyles { get; } = new ScrollBarVisualStyles();
        public ScrollBarVisualStyles VScrollBarVisualStyles { get; } = new ScrollBarVisualStyles();
    }
}
