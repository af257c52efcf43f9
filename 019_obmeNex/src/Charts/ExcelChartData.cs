/*
 * Holds sizing factors, docking choices and font scales for an Excel interop chart, and applies
 * them to a chart. The constructor only stores two file names. GetChartDockSettings reads four
 * docking words from a "Settings" worksheet into private dock fields. ScaleAll then stretches the
 * chart area, resizes and shifts the plot area and legend by those docks, and multiplies title,
 * legend, data label and axis font sizes. The scale properties must be set, and the dock settings
 * read, before ScaleAll runs, because ScaleAll only reads the fields as they stand at that moment.
 */
using System;

using System.Windows.Forms;

using NLog;


using Microsoft.Office.Interop.Excel;

using System.Runtime.InteropServices;

namespace obmeNex.Charts
{
    public sealed class ExcelChartData : BaseChartData
    {
        public string XLSChartTemplateFilename;
        public string XLSChartWithDataTempFilename;
        #region "local variables"

        /// <summary>
        /// Says which horizontal edge stays put when a width changes: Right keeps the right edge,
        /// Center keeps the midpoint, and Left or NotSet leave Left untouched, so the left edge
        /// stays fixed.
        /// </summary>
        public enum WidthDockTypes
        {
            NotSet,
            Left,
            Right,
            Center

        }

        /// <summary>
        /// Vertical counterpart of WidthDockTypes: Bottom keeps the bottom edge, Center keeps the
        /// middle, and Top or NotSet leave Top untouched.
        /// </summary>
        public enum HeightDockTypes
        {
            NotSet,
            Top,
            Bottom,
            Center

        }


        /// <summary>
        /// These start as NotSet, the first enum member, and stay so unless GetChartDockSettings
        /// reads a recognised word for them.
        /// </summary>
        private WidthDockTypes LegendWidthDock;
        private HeightDockTypes LegendHeightDock;
        private WidthDockTypes PlotAreaWidthDock;
        private HeightDockTypes PlotAreaHeightDock;

        private bool _ShowDataLabels;
        private bool _TogglePlotDirection;
        private string _ValueYAchsisFormat;
        private string _DataLabelFormat;
        private bool _ValueAxisZeroBased;

        /// <summary>
        /// Multiplicative factors where 1.0 means unchanged; ScaleAll applies the font factors with
        /// no range check.
        /// </summary>
        private double _AxisValueFontScale = 1.0;
        private double _LabelFontScale = 1.0;
        private double _AxisCategoryFontScale = 1.0;
        private double _ChartTitleFontScale = 1.0;
        private double _ChartLegendFontScale = 1.0;

        private double _ChartHeightScale = 1.0;
        private double _ChartWidthScale = 1.0;
        /// <summary>
        /// These default to 0.0, which ResizePlotArea and ResizeLegend treat as "leave this size
        /// alone" because they require a factor above zero.
        /// </summary>
        private double _LegendWidthScale;
        private double _LegendHeightScale;
        private double _PlotAreaWidthScale;
        private double _PlotAreaHeightScale;


        #endregion


        #region "Constructors"

        /// <summary>
        /// Only stores the two file names; nothing is opened or checked here.
        /// </summary>
        public ExcelChartData(string psXLSChartTemplateFilename, string psXLSChartWithDataTempFilename)
        {
            this.XLSChartTemplateFilename = psXLSChartTemplateFilename;
            this.XLSChartWithDataTempFilename = psXLSChartWithDataTempFilename;

        }


        #endregion


        /// <summary>
        /// Row 2 of the Settings sheet holds the legend docks and row 3 the plot area docks; column
        /// 2 is the width dock and column 3 the height dock. A missing sheet or any other exception
        /// is swallowed, leaving the remaining dock fields as they were.
        /// </summary>
        public void GetChartDockSettings(Workbook wb)
        {
            try
            {
                Microsoft.Office.Interop.Excel.Worksheet wks = wb.Sheets["Settings"];
                // A cell whose text is not a recognised word maps to NotSet through the
                // interpretation helpers.
                this.LegendWidthDock = this.WidthDockInterpetation(System.Convert.ToString((wks.Cells[2, 2]).Value));
                this.LegendHeightDock = this.HeightDockInterpetation(System.Convert.ToString((wks.Cells[2, 3]).Value));
                this.PlotAreaWidthDock = this.WidthDockInterpetation(System.Convert.ToString((wks.Cells[3, 2]).Value));
                this.PlotAreaHeightDock = this.HeightDockInterpetation(System.Convert.ToString((wks.Cells[3, 3]).Value));
                // Releases the runtime wrapper for the worksheet reference once all four cells
                // have been read.
                Marshal.ReleaseComObject(wks);
            }
            catch
            {
                // if the Settings tab with the [Docking] data doesn't exist then ignore exception
            }

        }

        /// <summary>
        /// Matching ignores case and surrounding spaces, so " right " becomes "RIGHT" and returns
        /// Right. A null input throws inside Trim, and the catch turns that into NotSet.
        /// </summary>
        private WidthDockTypes WidthDockInterpetation(string psValueText)
        {
            try
            {
                switch ((psValueText.Trim().ToUpper()??""))
                {
                    case "LEFT":
                        return WidthDockTypes.Left;
                    case "RIGHT":
                        return WidthDockTypes.Right;
                    case "CENTER":
                        return WidthDockTypes.Center;
                    default:
                        return WidthDockTypes.NotSet;
                }
            }
            catch
            {
                return WidthDockTypes.NotSet;
            }
        }


        /// <summary>
        /// Same matching as WidthDockInterpetation, using TOP, BOTTOM and CENTER; any other text or
        /// a null input gives NotSet.
        /// </summary>
        private HeightDockTypes HeightDockInterpetation(string psValueText)
        {
            try
            {
                switch ((psValueText.Trim().ToUpper()??""))
                {
                    case "TOP":
                        return HeightDockTypes.Top;
                    case "BOTTOM":
                        return HeightDockTypes.Bottom;
                    case "CENTER":
                        return HeightDockTypes.Center;
                    default:
                        return HeightDockTypes.NotSet;
                }
            }
            catch
            {
                return HeightDockTypes.NotSet;
            }
        }


        /// <summary>
        /// Scales the plot area's width and height separately and shifts it so the docked edge or
        /// centre stays in place. Example: width 400 with factor 0.75 gives a new width of 300 and
        /// deltaW 100. Right dock moves Left by +100, Center dock by +50, and Left or NotSet does
        /// not move it. With factor 1.25, the new width is 500 and Left moves by -100 or -50
        /// instead.
        /// </summary>
        private void ResizePlotArea(Chart chart1)
        {
            Microsoft.Office.Interop.Excel.PlotArea plotArea = chart1.PlotArea;

            // The delta is an absolute value, so the direction of the shift comes from the factor
            // < 1.0 branches below.
            double deltaW = Math.Abs(plotArea.Width - (plotArea.Width * this._PlotAreaWidthScale));
            double deltaH = Math.Abs(plotArea.Height - (plotArea.Height * this._PlotAreaHeightScale));

            // The original geometry is captured first because changing Position or Width can
            // change the other values; every new position is computed from these saved numbers.
            double OrigLeft = plotArea.Left;
            double OrigWidth = plotArea.Width;
            double OrigTop = plotArea.Top;
            double OrigHeight = plotArea.Height;

            // increase/decrease the width and reposition if necessary
            if (deltaW != 0 && this._PlotAreaWidthScale > 0.0)
            {
                // Switches the plot area to a custom position so the manual Width and Left values
                // below are used.
                plotArea.Position = Microsoft.Office.Interop.Excel.XlChartElementPosition.xlChartElementPositionCustom;
                plotArea.Width = OrigWidth * this._PlotAreaWidthScale;
                if (this.PlotAreaWidthDock == WidthDockTypes.Right)
                {
                    if (this._PlotAreaWidthScale < 1.0)
                    {
                        plotArea.Left = OrigLeft + deltaW;
                    }
                    else
                    {
                        plotArea.Left = OrigLeft - deltaW;
                    }
                }
                else if (this.PlotAreaWidthDock == WidthDockTypes.Center)
                {
                    if (this._PlotAreaWidthScale < 1.0)
                    {
                        plotArea.Left = OrigLeft + (deltaW / 2.0);
                    }
                    else
                    {
                        plotArea.Left = OrigLeft - (deltaW / 2.0);
                       
                    }
                }
                Double abc = plotArea.Left;
                // reset the plot area size since it is often changed when its position is changed
                plotArea.Width = OrigWidth * this._PlotAreaWidthScale;
                Double bac = plotArea.Width;
            }

            // increase/decrease the height and reposition if necessary
            if (deltaH != 0 && this._PlotAreaHeightScale > 0.0)
            {
                plotArea.Position = Microsoft.Office.Interop.Excel.XlChartElementPosition.xlChartElementPositionCustom;
                plotArea.Height = OrigHeight * this._PlotAreaHeightScale;
                if (this.PlotAreaHeightDock == HeightDockTypes.Bottom)
                {
                    if (this._PlotAreaHeightScale < 1.0)
                    {
                        plotArea.Top = OrigTop + deltaH;
                    }
                    else
                    {
                        plotArea.Top = OrigTop - deltaH;
                    }
                }
                else if (this.PlotAreaHeightDock == HeightDockTypes.Center)
                {
                    if (this._PlotAreaHeightScale < 1.0)
                    {
                        plotArea.Top = OrigTop + (deltaH / 2.0);
                    }
                    else
                    {
                        plotArea.Top = OrigTop - (deltaH / 2.0);  
                    }
                }
                Double abc = plotArea.Top;
                // reset the plot area size since it is often changed when its position is changed
                plotArea.Height = OrigHeight * this._PlotAreaHeightScale;
                Double bac = plotArea.Height;
            }
        }


        /// <summary>
        /// Resizes and shifts the legend like ResizePlotArea, but works from the legend's live Left
        /// and Top after each size change instead of saved originals, and does not set a custom
        /// position. Charts without a legend are skipped. Example: height 80 with factor 0.5 gives
        /// deltaH 40, so a Bottom dock moves Top by +40.
        /// </summary>
        private void ResizeLegend(Chart chart1)
        {
            if (!chart1.HasLegend)
            {
                return;
            }

            Legend legend = chart1.Legend;
  
            // Both deltas come from the legend size before either dimension is changed.
            double deltaW = Math.Abs(legend.Width - (legend.Width * this._LegendWidthScale));
            double deltaH = Math.Abs(legend.Height - (legend.Height * this._LegendHeightScale));

            // increase/decrease the width and reposition if necessary
            if (deltaW != 0 && this._LegendWidthScale > 0.0)
            {
                legend.Width =  legend.Width * this._LegendWidthScale;
                if (this.LegendWidthDock == WidthDockTypes.Right)
                {
                    if (this._LegendWidthScale < 1.0)
                    {
                        legend.Left = legend.Left + deltaW;
                    }
                    else
                    {
                        legend.Left = legend.Left - deltaW;
                    }
                }
                else if (this.LegendWidthDock == WidthDockTypes.Center)
                {
                    if (this._LegendWidthScale < 1.0)
                    {
                        legend.Left = legend.Left + (deltaW / 2.0);
                    }
                    else
                    {
                        legend.Left = legend.Left - (deltaW / 2.0);
                    }
                }
            }

            // increase/decrease the height and reposition if necessary
            if (deltaH !=0 && this._LegendHeightScale > 0.0)
            {
                legend.Height = legend.Height * this._LegendHeightScale;
                if (this.LegendHeightDock == HeightDockTypes.Bottom)
                {
                    if (this._LegendHeightScale < 1.0)
                    {
                        legend.Top = legend.Top + deltaH;
                    }
                    else
                    {
                        legend.Top = legend.Top - deltaH;
                    }
                }
                else if (this.LegendHeightDock == HeightDockTypes.Center)
                {
                    if (this._LegendHeightScale < 1.0)
                    {
                        legend.Top = legend.Top + (deltaH / 2.0);
                    }
                    else
                    {
                        legend.Top = legend.Top - (deltaH / 2.0);
                    }
                }
            }
        }


        /// <summary>
        /// Applies every factor once, in this order: chart area size, plot area, legend, and then
        /// fonts. The plot area and legend are resized from whatever size they have after the chart
        /// area changed. Each call multiplies the current sizes again, so calling it twice with 1.2
        /// gives 1.44 times the original.
        /// </summary>
        public void ScaleAll(Chart chart1)
        {
            // strech the chart - make it wider and higher
            if ((this._ChartWidthScale != 1.0) && (this._ChartWidthScale > 0.0))
            {
                chart1.ChartArea.Width = chart1.ChartArea.Width * this._ChartWidthScale;
            }
                         
            if ((this._ChartHeightScale != 1.0) && (this._ChartHeightScale > 0.0))
            {
                chart1.ChartArea.Height = chart1.ChartArea.Height * this._ChartHeightScale;
            }

 
            // move/size the plot area if scales and dock locations are supplied
            ResizePlotArea(chart1);
            ResizeLegend(chart1);

            // scale chart legend font
            if (chart1.HasLegend)
            {
               // Example: a 10 pt legend font with factor 1.2 becomes 12 pt.
               chart1.Legend.Font.Size = (chart1.Legend.Font.Size) * this._ChartLegendFontScale;
            }

            // scale chart title font
            if (chart1.HasTitle)
            {
                // Font.Size comes back through interop as an object, so it is converted to double
                // before it is multiplied.
                chart1.ChartTitle.Font.Size = Convert.ToDouble(Convert.ToDouble(chart1.ChartTitle.Font.Size) * this._ChartTitleFontScale);
            }

            // loop through all of the series
            foreach (Microsoft.Office.Interop.Excel.Series seriesItem in chart1.SeriesCollection())
            {
                // Only series that show data labels are visited; each label's font is multiplied
                // by LabelFontScale.
                if (seriesItem != null && seriesItem.HasDataLabels)
                {
                    // rescale all of the Data Label fonts
                    foreach (Microsoft.Office.Interop.Excel.DataLabel lbl in seriesItem.DataLabels())
                    {
                        if (lbl != null && lbl.Font != null)
                        {
                           lbl.Font.Size = Convert.ToDouble(Convert.ToDouble(lbl.Font.Size) * this._LabelFontScale);
                        }
                    }
                }
            }


            // get the chart axis
            if (Convert.ToBoolean(chart1.HasAxis[Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary]))
            {
                // Axes returns an untyped object, so it is cast through dynamic to reach the tick
                // label font.
                Microsoft.Office.Interop.Excel.Axis xAxis = ((dynamic)chart1.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary));

                //  rescale the chart value axies font
                xAxis.TickLabels.Font.Size = (Convert.ToDouble(xAxis.TickLabels.Font.Size) * this._AxisValueFontScale);
            }

            // get the chart axis
            if (Convert.ToBoolean(chart1.HasAxis[Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary]))
            {
                Microsoft.Office.Interop.Excel.Axis xAxis = ((dynamic)chart1.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary));

                //  rescale the chart category axies font
                xAxis.TickLabels.Font.Size = Convert.ToDouble(Convert.ToDouble(xAxis.TickLabels.Font.Size) * this._AxisCategoryFontScale);
            }

        }


        #region "Properties"

        public bool ShowDataLabels
        {
            get { return this._ShowDataLabels; }
            set { this._ShowDataLabels = value; }
        }

        public bool TogglePlotDirection
        {
            get { return this._TogglePlotDirection; }
            set { this._TogglePlotDirection = value; }
        }


        public string ValueYAchisFormat
        {
            get { return this._ValueYAchsisFormat; }
            set { this._ValueYAchsisFormat = value; }
        }

        public string DataLabelFormat
        {
            get { return this._DataLabelFormat; }
            set { this._DataLabelFormat = value; }
        }

        public bool ValueAxisZeroBased
        {
            get { return this._ValueAxisZeroBased; }
            set { this._ValueAxisZeroBased = value; }
        }


        /// <summary>
        /// The font scale properties multiply the current point size when ScaleAll runs; 1.0 keeps
        /// the size.
        /// </summary>
        public double AxisValueFontScale
        {
            get { return this._AxisValueFontScale; }
            set { this._AxisValueFontScale = value; }
        }


        public double LabelFontScale
        {
            get { return this._LabelFontScale; }
            set { this._LabelFontScale = value; }
        }

        public double AxisCategoryFontScale
        {
            get { return this._AxisCategoryFontScale; }
            set { this._AxisCategoryFontScale = value; }
        }


        public double ChartTitleFontScale
        {
            get { return this._ChartTitleFontScale; }
            set { this._ChartTitleFontScale = value; }
        }


        public double ChartLegendFontScale
        {
            get { return this._ChartLegendFontScale; }
            set { this._ChartLegendFontScale = value; }
        }



        /// <summary>
        /// Applied to the chart area only when the value differs from 1.0 and is above zero.
        /// </summary>
        public double ChartHeightScale
        {
            get { return this._ChartHeightScale; }
            set { this._ChartHeightScale = value; }
        }


        public double ChartWidthScale
        {
            get { return this._ChartWidthScale; }
            set { this._ChartWidthScale = value; }
        }


        /// <summary>
        /// Left at 0.0 by default, which means the legend keeps its width; any positive value other
        /// than 1.0 resizes it according to LegendWidthDock.
        /// </summary>
        public double LegendWidthScale
        {
            get { return this._LegendWidthScale; }
            set { this._LegendWidthScale = value; }
        }

        public double LegendHeightScale
        {
            get { return this._LegendHeightScale; }
            set { this._LegendHeightScale = value; }
        }

        /// <summary>
        /// Left at 0.0 by default, which means the plot area keeps its width; any positive value
        /// other than 1.0 resizes it according to PlotAreaWidthDock.
        /// </summary>
        public double PlotAreaWidthScale
        {
            get { return this._PlotAreaWidthScale; }
            set { this._PlotAreaWidthScale = value; }
        }


        public double PlotAreaHeightScale
        {
            get { return this._PlotAreaHeightScale; }
            set { this._PlotAreaHeightScale = value; }
        }



        #endregion

    }
}
