using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;
using obmeNex.Charts;

namespace obmeNex.Renderers
{
    /// <summary>
    /// Renders ExcelChartData through Excel: the chart template is filled with the data, scaled and
    /// docked by the chart's settings, saved as the chart's data workbook, and its chart is exported
    /// as the image. Excel is started in PrepareRenderer and ended in ClearRenderer.
    /// </summary>
    public sealed class ExcelRenderer : BaseRenderer
    {
        #region Variables

        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        private Microsoft.Office.Interop.Excel.Application moExcelApp = null;

        #endregion Variables

        #region Methods

        /// <summary>
        /// Throws a plain Exception for any data object that is not ExcelChartData, and when Excel
        /// is not there, since no chart image can be made without it.
        /// </summary>
        public override void CreateImage(BaseChartData poChart, String psImageFilename,
                                         String psFileTitlePropertyText)
        {
            moLogger.Log(NLog.LogLevel.Info, "Create Excel Chart '" + psImageFilename + "'");

            if ((poChart is ExcelChartData) == false)
                throw new Exception("Falsches Datenobjekt für ExcelRenderer!");

            if (moExcelApp == null)
                throw new Exception("Excel ist nicht installiert, das Diagramm '" + psImageFilename + "' kann nicht erzeugt werden!");

            ExcelChartData loDataChart = (ExcelChartData)poChart;

            ReduceChartDataByMiscellaneousSettings(poChart);

            Workbook loWorkbook = moExcelApp.Workbooks.Open(loDataChart.XLSChartTemplateFilename);
            try
            {
                // The data goes to the first sheet: the labels down column 1 from row 2, one column
                // per series with its text in row 1.
                Worksheet loSheet = loWorkbook.Worksheets[1];

                for (Int32 liRow = 0; liRow < loDataChart.DatapointsXAchis.Count; liRow++)
                {
                    loSheet.Cells[liRow + 2, 1].Value = loDataChart.DatapointsXAchis[liRow];
                }

                Int32 liLastRow = loDataChart.DatapointsXAchis.Count + 1;
                for (Int32 liCol = 0; liCol < loDataChart.DataSeries.Count; liCol++)
                {
                    BaseChartData.Series loSeries = loDataChart.DataSeries[liCol];
                    loSheet.Cells[1, liCol + 2].Value = loSeries.Text;
                    for (Int32 liRow = 0; liRow < loSeries.Values.Count; liRow++)
                    {
                        loSheet.Cells[liRow + 2, liCol + 2].Value = (Double)loSeries.Values[liRow];
                    }
                    liLastRow = Math.Max(liLastRow, loSeries.Values.Count + 1);
                }

                ChartObject loChartObject = loSheet.ChartObjects(1);
                Chart loChart = loChartObject.Chart;

                // The series stand in columns; TogglePlotDirection plots them by rows instead.
                loChart.SetSourceData(loSheet.get_Range(loSheet.Cells[1, 1], loSheet.Cells[liLastRow, loDataChart.DataSeries.Count + 1]),
                                      loDataChart.TogglePlotDirection ? XlRowCol.xlRows : XlRowCol.xlColumns);

                loChart.HasTitle = !String.IsNullOrEmpty(loDataChart.Title);
                if (loChart.HasTitle)
                {
                    loChart.ChartTitle.Text = loDataChart.Title;
                }
                loChart.HasLegend = loDataChart.ShowLegend;

                foreach (Microsoft.Office.Interop.Excel.Series loSeriesItem in loChart.SeriesCollection())
                {
                    loSeriesItem.HasDataLabels = loDataChart.ShowDataLabels;
                    if (loDataChart.ShowDataLabels && !String.IsNullOrEmpty(loDataChart.DataLabelFormat))
                    {
                        loSeriesItem.DataLabels().NumberFormat = loDataChart.DataLabelFormat;
                    }
                }

                if (Convert.ToBoolean(loChart.HasAxis[XlAxisType.xlValue, XlAxisGroup.xlPrimary]))
                {
                    Axis loValueAxis = loChart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary);
                    if (loDataChart.ValueAxisZeroBased)
                    {
                        loValueAxis.MinimumScale = 0;
                    }
                    if (!String.IsNullOrEmpty(loDataChart.ValueYAchisFormat))
                    {
                        loValueAxis.TickLabels.NumberFormat = loDataChart.ValueYAchisFormat;
                    }
                }

                loDataChart.GetChartDockSettings(loWorkbook);
                loDataChart.ScaleAll(loChart);

                loWorkbook.Title = psFileTitlePropertyText;
                loWorkbook.SaveAs(loDataChart.XLSChartWithDataTempFilename);

                loChart.Export(psImageFilename, "BMP");
            }
            finally
            {
                loWorkbook.Close(false);
                if (Marshal.IsComObject(loWorkbook)) Marshal.ReleaseComObject(loWorkbook);
            }
        }

        /// <summary>
        /// Starts Excel through its ProgID, the same way the manager asks whether Excel is
        /// installed. Where it is not, nothing is started, false is returned and CreateImage
        /// refuses; documents without charts still build.
        /// </summary>
        public override Boolean PrepareRenderer()
        {
            Type loExcelType = null;
            try
            {
                loExcelType = Type.GetTypeFromProgID("Excel.Application");
            }
            catch (NotImplementedException)
            {
                // Mono has no COM: there the lookup throws, and Visual Basic's CreateObject makes the
                // class whose ProgId fits (in the program or a DLL beside it), if there is one.
                try { loExcelType = Microsoft.VisualBasic.Interaction.CreateObject("Excel.Application").GetType(); }
                catch (Exception) { }
            }
            if (loExcelType == null)
            {
                moLogger.Warn("Excel ist nicht installiert.");
                return false;
            }

            moExcelApp = (Microsoft.Office.Interop.Excel.Application)Activator.CreateInstance(loExcelType);
            moExcelApp.Visible = false;
            moExcelApp.DisplayAlerts = false;
            return true;
        }

        /// <summary>
        /// Ends the Excel started by PrepareRenderer, if any.
        /// </summary>
        public override Boolean ClearRenderer()
        {
            if (moExcelApp != null)
            {
                moExcelApp.Quit();
                if (Marshal.IsComObject(moExcelApp)) Marshal.ReleaseComObject(moExcelApp);
                moExcelApp = null;
            }
            return true;
        }

        #endregion Methods
    }
}
