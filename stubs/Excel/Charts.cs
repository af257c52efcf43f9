// Stand-in for the outside Excel interop library (Microsoft.Office.Interop.Excel): the chart interfaces and enums the
// callers use. Excel is a host program; its stand-in ApplicationClass holds the charts.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public interface ChartObject
    {
        Chart Chart { get; }
    }

    public interface Chart
    {
        ChartArea ChartArea { get; }
        PlotArea PlotArea { get; }
        bool HasLegend { get; set; }
        Legend Legend { get; }
        bool HasTitle { get; set; }
        ChartTitle ChartTitle { get; }

        // Excel's indexed property HasAxis[axis type, axis group]. C# declares indexed properties only for COM types,
        // so the stand-in hands out an object with that indexer.
        ChartAxes HasAxis { get; }

        dynamic SeriesCollection([Optional] object Index);
        dynamic Axes(object Type, XlAxisGroup AxisGroup);
        void SetSourceData(Range Source, object PlotBy);
        bool Export(string Filename, object FilterName);
    }

    public interface ChartAxes
    {
        object this[object Index1, object Index2] { get; }
    }

    public interface ChartArea
    {
        double Width { get; set; }
        double Height { get; set; }
    }

    public interface PlotArea
    {
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; set; }
        double Height { get; set; }
        XlChartElementPosition Position { get; set; }
    }

    public interface Legend
    {
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; set; }
        double Height { get; set; }
        Font Font { get; }
    }

    public interface ChartTitle
    {
        string Text { get; set; }
        Font Font { get; }
    }

    public interface Series
    {
        bool HasDataLabels { get; set; }
        dynamic DataLabels([Optional] object Index);
    }

    public interface DataLabel
    {
        Font Font { get; }
    }

    public interface Axis
    {
        double MinimumScale { get; set; }
        TickLabels TickLabels { get; }
    }

    public interface TickLabels
    {
        dynamic NumberFormat { get; set; }
        Font Font { get; }
    }

    public interface Font
    {
        dynamic Size { get; set; }
    }

    public enum XlAxisType
    {
        xlCategory = 1,
        xlValue = 2
    }

    public enum XlAxisGroup
    {
        xlPrimary = 1
    }

    public enum XlRowCol
    {
        xlRows = 1,
        xlColumns = 2
    }

    public enum XlChartElementPosition
    {
        xlChartElementPositionCustom = -4114
    }
}
