/*
 * Holds mutable chart state: a title, a legend flag, X-axis labels and value series, with labels
 * and series each kept in a source list and a second list, plus a threshold and text for a
 * miscellaneous datapoint. Properties wrap fields without checks, so lists are shared by reference
 * and can be set to null. Only subclasses can construct it.
 */
using System.Collections.Generic;

namespace obmeNex.Charts
{
  public abstract class BaseChartData
  {
    #region constants
    #endregion

    #region memebers
    private double _MiscellaneousDatapointThreshold = 0.1;
    private string _MiscellaneousDatapointText = "Übrige";

    protected bool _ShowLegend = true;
    protected string _Title;

    /// <summary>
    /// Lists start empty rather than null.
    /// </summary>
    protected List<string> _SourceDatapointsXAchis = new List<string>();
    protected List<string> _DatapointsXAchis = new List<string>();

    protected List<Series> _DataSeries = new List<Series>();
    protected List<Series> _SourceDataSeries = new List<Series>();
    #endregion

    #region properties
    public double MiscellaneousDatapointThreshold { get => _MiscellaneousDatapointThreshold; set => _MiscellaneousDatapointThreshold = value; }
    public string MiscellaneousDatapointText { get => _MiscellaneousDatapointText; set => _MiscellaneousDatapointText = value; }
    public bool ShowLegend { get => _ShowLegend; set => _ShowLegend = value; }

    public List<string> SourceDatapointsXAchis { get => _SourceDatapointsXAchis; set => _SourceDatapointsXAchis = value; }
    public List<string> DatapointsXAchis { get => _DatapointsXAchis; set => _DatapointsXAchis = value; }

    public List<Series> DataSeries { get => _DataSeries; set => _DataSeries = value; }
    public List<Series> SourceDataSeries { get => _SourceDataSeries; set => _SourceDataSeries = value; }

    public string Title { get => _Title; set => _Title = value; }
    #endregion

    #region conctructors
    protected BaseChartData()
    {
    }
    #endregion

    #region methods
    #endregion

    #region sub-classes
    /// <summary>
    /// Text and Values are unchecked, so a series' value count need not match the X-axis label
    /// count.
    /// </summary>
    public class Series
    {
      public string Text;
      public List<decimal> Values = new List<decimal>();
    }
    #endregion
  }
}
