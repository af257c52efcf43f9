/*
 * Defines the base for chart renderers: subclasses supply image creation plus prepare and clear
 * steps, and can call a shared helper that rewrites a chart's data in place before drawing. The
 * helper sums each x-axis datapoint's absolute values across all series. It then drops the
 * datapoints whose total falls below a fraction of the largest total. In their place it appends
 * one or two miscellaneous datapoints that carry the summed values of the dropped ones. Labels and
 * series values are matched by index, so the helper edits the label list and the series value
 * lists together.
 */
using System.Collections.Generic;
using obmeNex.Charts;

namespace obmeNex.Renderers
{
  public abstract class BaseRenderer
  {
    public abstract void CreateImage(Charts.BaseChartData poChart, string psImageFilename, string psFileTitlePropertyText);
    public abstract bool PrepareRenderer();
    public abstract bool ClearRenderer();

    /// <summary>
    /// Edits poChart in place. A series shorter than the label list counts as having no value at
    /// the missing positions. After a reduction every series is padded with zeros up to the label
    /// count before the miscellaneous values are appended.
    /// </summary>
    protected void ReduceChartDataByMiscellaneousSettings(Charts.BaseChartData poChart)
    {
      // A threshold of zero disables the reduction and leaves the chart untouched.
      if (poChart.MiscellaneousDatapointThreshold == 0)
        return;

      #region find max value of all datapoints

      double lMaxValue = 0;
      int liLabelCounter = 0;
      foreach (string lsDatapointXLabel in poChart.DatapointsXAchis)
      {
        #region determine largest x value

        double lValue = 0;
        foreach (BaseChartData.Series loNextSerie in poChart.DataSeries)
        {
          // Positions beyond a series' length contribute nothing for that series, so series of
          // unequal length do not cause an index error.
          if (liLabelCounter < (loNextSerie.Values).Count)
          {
            lValue = lValue + (double)System.Math.Abs(loNextSerie.Values[liLabelCounter]);
          }
        }

        // Absolute values are summed, so both the positive and the negative parts of a stacked bar
        // count toward its size.
        lMaxValue = System.Math.Max(lValue, lMaxValue);
        #endregion

        liLabelCounter++;
      }
      #endregion

      #region collect datapoints above threshold

      List<int> loLabelsBelowThreshold = new List<int>();
      liLabelCounter = 0;
      foreach (string lsDatapointXLabel in poChart.DatapointsXAchis)
      {
        #region determine x value

        double lValue = 0;
        foreach (BaseChartData.Series loNextSerie in poChart.DataSeries)
        {
          if (liLabelCounter < (loNextSerie.Values).Count)
          {
            lValue = lValue + (double)System.Math.Abs(loNextSerie.Values[liLabelCounter]);
          }
        }
        #endregion

        // Rounding to four places lets a total that is zero except for a tiny floating-point
        // residue match the zero check below.
        lValue = System.Math.Round(lValue, 4);
        // Example: a threshold of 0.05 and totals 100, 3, 2, 50 give a cutoff of 5, so indices 1
        // and 2 are collected. Indices are stored in ascending order, which the removal loop
        // relies on.
        if (lValue < lMaxValue * poChart.MiscellaneousDatapointThreshold)
        {
          loLabelsBelowThreshold.Add(liLabelCounter);
        }
        else if(lValue == 0)
        { // remove empty data points of stacked charts generates vertical bars instead of stacked bars
          // This branch is reached only when the cutoff is zero or less, for example when every
          // total is zero.
          loLabelsBelowThreshold.Add(liLabelCounter);
        }

        liLabelCounter++;
      }
      #endregion

      // with a single datapoint below the threshold there's nothing to sum up and aggregate into a miscellaneous datapoint
      if (loLabelsBelowThreshold.Count > 1)
      {
        #region transfer datapoints data to temporary variables


        List<double> loTempDataValues = new List<double>();

        // collect data values to be removed 
        double[,] arrLabelValues = new double[(poChart.DataSeries.Count + 1), (loLabelsBelowThreshold.Count + 1)];
        // Walks the collected indices from last to first, so each RemoveAt leaves the lower
        // indices still pointing at the same datapoints; in the example, index 2 is removed before
        // index 1. arrLabelValues keeps the removed values by series and position, and its extra
        // row and column stay zero.
        for (int liCounter = (loLabelsBelowThreshold.Count - 1); liCounter >= 0; liCounter--)
        {
          // remove data point label
          poChart.DatapointsXAchis.RemoveAt(loLabelsBelowThreshold[liCounter]);

          int liSerieCounter = 0;
          foreach (BaseChartData.Series loNextSerie in poChart.DataSeries)
          {
            if (loLabelsBelowThreshold[liCounter] < (loNextSerie.Values).Count)
            {
              loTempDataValues.Add((double)loNextSerie.Values[loLabelsBelowThreshold[liCounter]]);
              arrLabelValues[liSerieCounter, liCounter] = (double)loNextSerie.Values[loLabelsBelowThreshold[liCounter]];

              // remove data point
              loNextSerie.Values.RemoveAt(loLabelsBelowThreshold[liCounter]);
            }
            else
            {
              loTempDataValues.Add(0);
              arrLabelValues[liSerieCounter, liCounter] = 0;
            }

            liSerieCounter++;
          }
        }
        #endregion

        // fill up data points of the removed elements to allow adding new miscellaneous element for all series
        // but use new list for the filling, thus the temporary stored values aren't filled up
        foreach (BaseChartData.Series loSerie in poChart.DataSeries)
        {
          // Series that were shorter than the label list get zeros here, so the miscellaneous
          // values appended next land at the same index as their new label.
          while (loSerie.Values.Count < poChart.DatapointsXAchis.Count)
          { loSerie.Values.Add(0.0m); }
        }

        #region add new miscellaneous element and sum up data


        double[] arrPositivSeriesValues = new double[(poChart.DataSeries.Count + 1)];
        double lPositivTotalValue = 0;
        double[] arrNegativeSeriesValues = new double[(poChart.DataSeries.Count + 1)];
        double lNegativeTotalValue = 0;

        for (int liSerieCounter = 0; liSerieCounter <= poChart.DataSeries.Count - 1; liSerieCounter++)
        {
          // The <= bound also visits the spare zero column, which only adds zero to the positive
          // sums.
          for (int liBelowCounter = 0; liBelowCounter <= loLabelsBelowThreshold.Count; liBelowCounter++)
          {
            // Positive and negative values are summed separately so they do not cancel; a series
            // holding 4 and -3 among the removed points gets a positive sum of 4 and a negative
            // sum of -3.
            if (arrLabelValues[liSerieCounter, liBelowCounter] >= 0)
            { // positive values
              arrPositivSeriesValues[liSerieCounter] = arrPositivSeriesValues[liSerieCounter] + arrLabelValues[liSerieCounter, liBelowCounter];
              lPositivTotalValue = lPositivTotalValue + arrLabelValues[liSerieCounter, liBelowCounter];
            }
            else if (arrLabelValues[liSerieCounter, liBelowCounter] < 0)
            { // negative values
              arrNegativeSeriesValues[liSerieCounter] = arrNegativeSeriesValues[liSerieCounter] + arrLabelValues[liSerieCounter, liBelowCounter];
              lNegativeTotalValue = lNegativeTotalValue + arrLabelValues[liSerieCounter, liBelowCounter];
            }
          }
        }

        // add two bars, if there're positiv and negative values
        bool blCollectPositivAndNegative = lPositivTotalValue > 0 & lNegativeTotalValue < 0;

        // A miscellaneous label is added only when the removed values have a positive part. When
        // both signs are present, the two labels get suffixes and the positive datapoint comes
        // first.
        if (lPositivTotalValue > 0)
        {
          if (blCollectPositivAndNegative)
          {
            poChart.DatapointsXAchis.Add(poChart.MiscellaneousDatapointText.Trim() + " (positiv)");
          }
          else
          {
            poChart.DatapointsXAchis.Add(poChart.MiscellaneousDatapointText.Trim());
          }

          for (int liSerieCounter = 0; liSerieCounter <= poChart.DataSeries.Count - 1; liSerieCounter++)
          {
            BaseChartData.Series loNextSerie = poChart.DataSeries[liSerieCounter];
            // Every series gets an entry for the new label, zero where it had no positive value,
            // so all series stay as long as the label list.
            if (arrPositivSeriesValues[liSerieCounter] > 0)
            {
              loNextSerie.Values.Add((decimal)arrPositivSeriesValues[liSerieCounter]);
            }
            else
            {
              loNextSerie.Values.Add(0.0m);
            }
          }
        }

        // Mirrors the positive case using the negative sums.
        if (lNegativeTotalValue < 0)
        {
          if (blCollectPositivAndNegative)
          { poChart.DatapointsXAchis.Add(poChart.MiscellaneousDatapointText.Trim() + " (negativ)"); }
          else
          { poChart.DatapointsXAchis.Add(poChart.MiscellaneousDatapointText.Trim()); }

          for (int liSerieCounter = 0; liSerieCounter <= poChart.DataSeries.Count - 1; liSerieCounter++)
          {
            BaseChartData.Series loNextSerie = poChart.DataSeries[liSerieCounter];
            if (arrNegativeSeriesValues[liSerieCounter] < 0)
            {
              loNextSerie.Values.Add((decimal)arrNegativeSeriesValues[liSerieCounter]);
            }
            else
            { loNextSerie.Values.Add(0.0m); }
          }
        }
        #endregion
      }
    }
  }
}
