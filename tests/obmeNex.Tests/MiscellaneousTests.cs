/*
 * Checks how BaseRenderer folds small data points into miscellaneous points before drawing. A
 * minimal renderer runs only that grouping, so the tests see the reduced labels and series without
 * any image being made.
 */
using System.Collections.Generic;
using obmeNex.Charts;
using obmeNex.Renderers;
using Xunit;

public class MiscellaneousTests
{
    // Reaches BaseRenderer's grouping, which every renderer runs before drawing.
    sealed class Reducer : BaseRenderer
    {
        /// <summary>
        /// CreateImage ignores the file name and title and only reduces the chart in place.
        /// </summary>
        public override void CreateImage(BaseChartData poChart, string psImageFilename, string psTitle) => ReduceChartDataByMiscellaneousSettings(poChart);
        public override bool PrepareRenderer() => true;
        public override bool ClearRenderer() => true;
    }

    static DevCompChartData Reduce(double pThreshold, string[] psLabels, params decimal[][] pValues)
    {
        var loChart = new DevCompChartData { MiscellaneousDatapointThreshold = pThreshold };
        loChart.DatapointsXAchis.AddRange(psLabels);
        foreach (var loValues in pValues)
            loChart.DataSeries.Add(new BaseChartData.Series { Values = new List<decimal>(loValues) });
        new Reducer().CreateImage(loChart, null, null);
        return loChart;
    }

    [Fact]
    public void SmallPoints_AreSummedIntoOneMiscellaneousPoint()
    {
        // B (3) and C (2) fall under the 0.05 threshold and are removed. Their sum, 5, is appended
        // as "Übrige" after the points that stay.
        var loChart = Reduce(0.05, new[] { "A", "B", "C", "D" }, new[] { 100m, 3m, 2m, 50m });

        Assert.Equal(new[] { "A", "D", "Übrige" }, loChart.DatapointsXAchis);
        Assert.Equal(new[] { 100m, 50m, 5m }, loChart.DataSeries[0].Values);
    }

    [Fact]
    public void PositiveAndNegativeParts_GetOwnPoints_ShortSeriesArePadded()
    {
        // The second series is one value short and is padded with 0 for C. Grouping works per
        // point across all series, so series 1 gets 1 in the positive point and 0 in the negative
        // one.
        var loChart = Reduce(0.1, new[] { "A", "B", "C" }, new[] { 100m, 2m, -3m }, new[] { 0m, 1m });

        Assert.Equal(new[] { "A", "Übrige (positiv)", "Übrige (negativ)" }, loChart.DatapointsXAchis);
        Assert.Equal(new[] { 100m, 2m, -3m }, loChart.DataSeries[0].Values);
        Assert.Equal(new[] { 0m, 1m, 0m }, loChart.DataSeries[1].Values);
    }

    [Fact]
    public void ZeroThreshold_OrASingleSmallPoint_LeavesTheChart()
    {
        var loChart = Reduce(0, new[] { "A", "B", "C" }, new[] { 100m, 1m, 2m });
        Assert.Equal(new[] { "A", "B", "C" }, loChart.DatapointsXAchis);

        // Only B is small here, and a lone small point is left where it is, with its label and
        // value unchanged.
        loChart = Reduce(0.1, new[] { "A", "B", "C" }, new[] { 100m, 1m, 50m });
        Assert.Equal(new[] { "A", "B", "C" }, loChart.DatapointsXAchis);
        Assert.Equal(new[] { 100m, 1m, 50m }, loChart.DataSeries[0].Values);
    }
}
