/*
 * Renders chart data to an image file using a DevComponents ChartXy bar chart that is kept per
 * thread. CreateImage checks the data type and lets the base class reduce the data. On the first
 * call in a thread it builds the control and all its styling. On every call it clears the previous
 * series, adds one bar series per data series, widens the Y axis so it always spans zero, draws
 * the control into a bitmap of its own size and saves it under the given file name. Calls on one
 * thread reuse and overwrite the same chart state.
 */
using DevComponents.DotNetBar.Charts;
using System;
using System.Drawing;
using obmeNex.Charts;

namespace obmeNex.Renderers
{
    public sealed class DevCompRenderer : BaseRenderer
    {
        #region Variables

        /// <summary>
        /// One chart control per thread, created lazily by CreateImage. Because it is ThreadStatic,
        /// every renderer instance on the same thread shares it and each call rebuilds its series,
        /// while other threads get their own control.
        /// </summary>
        [ThreadStatic] private static ChartControl chartVarsPerUser = null;

        /// <summary>
        /// The single XY container inside chartVarsPerUser. It is created in the same setup block,
        /// so it is non-null whenever chartVarsPerUser is non-null on this thread.
        /// </summary>
        [ThreadStatic] private static ChartXy ChartXy1 = null;

        private const Double RenderingWidth  = 1024.0;

        private const Double RenderingHeight = 768.0;

        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

        private static Font moLegendFont = new Font("Calibri", 14);

        /// <summary>
        /// Starts at the usual 96 DPI and is overwritten after each render with the DPI reported by
        /// the control's Graphics object.
        /// </summary>
        private Double SystemDpiX = 96.0;

        private Double SystemDpiY = 96.0;

        #endregion Variables

        #region Methods

        /// <summary>
        /// Produces one image file per call. It relies on the per-thread control built on first
        /// use, replaces all series with those from poChart, and saves the drawn control to
        /// psImageFilename.
        /// </summary>
        public override void CreateImage(BaseChartData poChart, String psImageFilename,
                                         String psFileTitlePropertyText)
        {
            moLogger.Log(NLog.LogLevel.Info, "Create DevComp Chart '" + psImageFilename + "'");

            // Only DevCompChartData is accepted. Any other BaseChartData subtype raises an
            // exception before anything is drawn, and so does a null poChart, since the 'is' test
            // is false for null.
            if ((poChart is DevCompChartData) == false)
                throw new Exception("Falsches Datenobjekt für DevCompRenderer!");

            DevCompChartData loDataChart = (DevCompChartData)poChart;

            // Called before the series are read, so the bars built below come from the data as it
            // stands after this call.
            ReduceChartDataByMiscellaneousSettings(poChart);

            // The whole setup block runs once per thread; later calls skip it and only change the
            // title, legend visibility, series and axis range.
            if (chartVarsPerUser == null)
            {
                chartVarsPerUser = new ChartControl();

                #region Create chart control and its properties
                chartVarsPerUser.ChartPanel.Name                                   = "PrimaryPanel";
                chartVarsPerUser.DefaultVisualStyles.HScrollBarVisualStyles.MouseOver.ArrowBackground    = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.AliceBlue);
                chartVarsPerUser.DefaultVisualStyles.HScrollBarVisualStyles.MouseOver.ThumbBackground    = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.AliceBlue);
                chartVarsPerUser.DefaultVisualStyles.HScrollBarVisualStyles.SelectedMouseOver.ArrowBackground  = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                chartVarsPerUser.DefaultVisualStyles.HScrollBarVisualStyles.SelectedMouseOver.ThumbBackground  = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                chartVarsPerUser.DefaultVisualStyles.VScrollBarVisualStyles.MouseOver.ArrowBackground    = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.AliceBlue);
                chartVarsPerUser.DefaultVisualStyles.VScrollBarVisualStyles.MouseOver.ThumbBackground    = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.AliceBlue);
                chartVarsPerUser.DefaultVisualStyles.VScrollBarVisualStyles.SelectedMouseOver.ArrowBackground  = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                chartVarsPerUser.DefaultVisualStyles.VScrollBarVisualStyles.SelectedMouseOver.ThumbBackground  = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                chartVarsPerUser.ForeColor                                                 = System.Drawing.Color.Black;
                chartVarsPerUser.LicenseKey =
                    "XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX";
                chartVarsPerUser.Location = new Point(265, 76);
                chartVarsPerUser.Margin   = new System.Windows.Forms.Padding(0);
                chartVarsPerUser.Name     = "chartVarsPerUser";
                // This size fixes the output image size, because the bitmap below is created from
                // chartVarsPerUser.Size, so every saved image is 1024 by 768 pixels.
                chartVarsPerUser.Size     = new Size(1024, 768);
                chartVarsPerUser.TabIndex = 4;
                chartVarsPerUser.Text     = "";

                ChartXy1                                               = new ChartXy();
                chartVarsPerUser.ChartPanel.ChartContainers.Add(ChartXy1);

                ChartXy1.AxisX.AxisAlignment = AxisAlignment.Near;
                ChartXy1.AxisX.MajorGridLines.GridLinesVisualStyle.LineColor  = System.Drawing.Color.Gainsboro;
                ChartXy1.AxisX.MinorGridLines.GridLinesVisualStyle.LineColor  = System.Drawing.Color.WhiteSmoke;
                ChartXy1.AxisX.MinorGridLines.Visible = false;
                ChartXy1.AxisX.MajorGridLines.Visible = false;
                ChartXy1.AxisX.Title.Name = null;
                ChartXy1.AxisX.MajorTickmarks.LabelVisualStyle.Font                                   = new System.Drawing.Font("Calibri", 12F);
                ChartXy1.AxisX.MajorTickmarks.LabelVisualStyle.AllowWrap = DevComponents.DotNetBar.Charts.Style.Tbool.True;
                ChartXy1.AxisX.MinorTickmarks.Visible = false;
                ChartXy1.AxisX.MajorTickmarks.Visible = false;
                ChartXy1.AxisX.ChartAxisVisualStyle.AxisColor = System.Drawing.Color.Transparent;

                ChartXy1.AxisY.AxisAlignment = AxisAlignment.Far;
                ChartXy1.AxisY.MajorGridLines.GridLinesVisualStyle.LineColor  = System.Drawing.Color.Gainsboro;
                ChartXy1.AxisY.MinorGridLines.GridLinesVisualStyle.LineColor  = System.Drawing.Color.WhiteSmoke;
                ChartXy1.AxisY.MinorGridLines.Visible = false;
                ChartXy1.AxisY.MinorTickmarks.Visible = false;
                ChartXy1.AxisY.Title.Name = null;
                ChartXy1.AxisY.MajorTickmarks.LabelVisualStyle.Font                                   = new System.Drawing.Font("Calibri", 13F);
                // Standard .NET numeric format with thousands separators and one decimal, e.g.
                // 1234.56 is shown as 1,234.6.
                ChartXy1.AxisY.MajorTickmarks.LabelVisualStyle.TextFormat = "#,##0.0";
                ChartXy1.AxisY.MajorTickmarks.Visible = false;
                ChartXy1.AxisY.ChartAxisVisualStyle.AxisColor = System.Drawing.Color.Transparent;

                ChartXy1.BarFillRange = BarFillRange.GroupMinMax;
                ChartXy1.BarLabelPosition = BarLabelPosition.Inside;
                // Bars start at zero, which matches the later clamping that keeps zero inside the
                // Y axis range.
                ChartXy1.BarOrigin = 0m;
                ChartXy1.BarShadingEnabled = DevComponents.DotNetBar.Charts.Style.Tbool.False;
                ChartXy1.ChartSeriesVisualStyle.MarkerHighlightVisualStyle.Background  = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.Yellow);
                ChartXy1.ChartSeriesVisualStyle.MarkerHighlightVisualStyle.Size        = new System.Drawing.Size(15, 15);
                ChartXy1.ChartSeriesVisualStyle.MarkerHighlightVisualStyle.Type        = PointMarkerType.Square;
                ChartXy1.ChartVisualStyle.Background                   = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                ChartXy1.ChartVisualStyle.BorderColor                  = new DevComponents.DotNetBar.Charts.Style.BorderColor(System.Drawing.Color.Transparent);
                ChartXy1.ChartVisualStyle.BorderThickness              = new DevComponents.DotNetBar.Charts.Style.Thickness(1);
                ChartXy1.ChartVisualStyle.Padding                      = new DevComponents.DotNetBar.Charts.Style.Padding(20);
                ChartXy1.ContainerVisualStyles.Default.Background      = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.White);
                ChartXy1.ContainerVisualStyles.Default.BorderColor     = new DevComponents.DotNetBar.Charts.Style.BorderColor(System.Drawing.Color.DimGray);
                ChartXy1.ContainerVisualStyles.Default.BorderThickness = new DevComponents.DotNetBar.Charts.Style.Thickness(1);
                ChartXy1.ContainerVisualStyles.Default.DropShadow.Enabled = DevComponents.DotNetBar.Charts.Style.Tbool.False;
                ChartXy1.ContainerVisualStyles.Default.Padding = new DevComponents.DotNetBar.Charts.Style.Padding(6);
                ChartXy1.DataLabelVisualStyle.Background               = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.Transparent);
                ChartXy1.DataLabelVisualStyle.BorderPattern            = DevComponents.DotNetBar.Charts.Style.LinePattern.None;
                ChartXy1.DataLabelVisualStyle.CenterLabel              = DevComponents.DotNetBar.Charts.Style.Tbool.True;
                ChartXy1.DataLabelVisualStyle.Font                     = new System.Drawing.Font("Calibri", 12F);
                // Point labels use the same format applied to the Y value, e.g. 2500 is shown as
                // 2,500.0.
                ChartXy1.DataLabelVisualStyle.TextFormat               = "{Y:#,##0.0}";
                ChartXy1.ChartPanel.Legend.Visible                         = false;
                ChartXy1.PaletteGroup = DevComponents.DotNetBar.Charts.PaletteGroup.Green;
                ChartXy1.PointLabelDisplayMode = PointLabelDisplayMode.LowHigh;
                ChartXy1.SeriesDisplayOrder = SeriesDisplayOrder.Back;

                ChartTitle lChartTitle = new ChartTitle();
                lChartTitle.ChartTitleVisualStyle.Alignment = DevComponents.DotNetBar.Charts.Style.Alignment.TopLeft;
                lChartTitle.ChartTitleVisualStyle.Font      = new System.Drawing.Font("Calibri", 16);
                lChartTitle.ChartTitleVisualStyle.Padding   = new DevComponents.DotNetBar.Charts.Style.Padding(8);
                lChartTitle.ChartTitleVisualStyle.TextColor = System.Drawing.Color.Black;
                lChartTitle.Text           = "";
                lChartTitle.XyAlignment    = XyAlignment.Top;
                // This is the only title added, which is why later calls can address it as
                // Titles[0].
                ChartXy1.Titles.Add(lChartTitle);

                ChartXy1.Legend.Alignment = DevComponents.DotNetBar.Charts.Style.Alignment.BottomLeft;
                ChartXy1.Legend.AlignVerticalItems = true;
                ChartXy1.Legend.ChartLegendVisualStyles.Default.Background       = new DevComponents.DotNetBar.Charts.Style.Background(System.Drawing.Color.FromArgb(200,255,255,255));
                ChartXy1.Legend.ChartLegendVisualStyles.Default.BorderColor      = new DevComponents.DotNetBar.Charts.Style.BorderColor(System.Drawing.Color.Transparent);
                ChartXy1.Legend.ChartLegendVisualStyles.Default.BorderThickness = new DevComponents.DotNetBar.Charts.Style.Thickness(1);
                ChartXy1.Legend.ChartLegendVisualStyles.Default.Margin  = new DevComponents.DotNetBar.Charts.Style.Padding(8);
                ChartXy1.Legend.ChartLegendVisualStyles.Default.Padding = new DevComponents.DotNetBar.Charts.Style.Padding(4);
                ChartXy1.Legend.ChartLegendItemVisualStyles.Default.Font      = new Font("Calibri", 14);
                ChartXy1.Legend.Direction = Direction.Vertical;
                ChartXy1.Legend.MaxHorizontalPct = 75D;
                ChartXy1.Legend.Placement = Placement.Outside;
                #endregion
            }

            // Settings that vary per chart are applied on every call, outside the one-time setup
            // block.
            ChartXy1.Legend.Visible = poChart.ShowLegend;

            ChartXy1.Titles[0].Text = poChart.Title;

            #region Clear chart series
            // Removes what the previous call on this thread left behind, disposing each point, the
            // series style and the series itself.
            foreach(ChartSeries loSeries in ChartXy1.ChartSeries)
            {
                foreach(SeriesPoint point in loSeries.SeriesPoints)
                {
                    point.Dispose();
                }
                loSeries.SeriesPoints.Clear();
                loSeries.ChartSeriesVisualStyle.Dispose();
                loSeries.ChartSeriesVisualStyle = null;
                loSeries.ChartLegendItemVisualStyles = null;
                loSeries.DataLabelVisualStyle = null;
                loSeries.LegendText = "";
                loSeries.ChartLegendItemVisualStyles = null;
                loSeries.Dispose();

                // The Y range is reset to 0 inside this loop, so the reset happens only when
                // series from an earlier call exist; on the first call the range still holds
                // whatever the new control started with.
                ChartXy1.AxisY.MinValue = 0m;
                ChartXy1.AxisY.MaxValue = 0m;
            }
            // The collection is cleared after the loop because it cannot be modified while the
            // foreach above is enumerating it.
            ChartXy1.ChartSeries.Clear();
            #endregion

            #region Create DataSeries
            // Each data series becomes one bar series, and its legend entry shows the series text.
            foreach (BaseChartData.Series loChartData in poChart.DataSeries)
            {
                ChartSeries loSeries = new ChartSeries();
                loSeries.BarLabelPosition    = BarLabelPosition.Outside;
                loSeries.CrosshairEnabled    = DevComponents.DotNetBar.Charts.Style.Tbool.False;
                loSeries.CrosshairHighlightPoints = DevComponents.DotNetBar.Charts.Style.Tbool.False;
                loSeries.DataLabelVisualStyle.TextFormat                    = "";
                loSeries.EmptyValues = null;
                loSeries.LegendText          = loChartData.Text;
                loSeries.SeriesType          = DevComponents.DotNetBar.Charts.SeriesType.Bar;

                Int32 liIndex = 0;
                foreach(Decimal ldValue in loChartData.Values)
                {
                    SeriesPoint loSeriesPoint = new SeriesPoint();
                    // Values beyond the available X labels get generated names. With 3 labels and
                    // 5 values, points 4 and 5 are labelled "Datenpunkt 4" and "Datenpunkt 5".
                    if ( liIndex < poChart.DatapointsXAchis.Count )
                    {
                        loSeriesPoint.ValueX = poChart.DatapointsXAchis[liIndex];
                    }
                    else
                    {
                        loSeriesPoint.ValueX = "Datenpunkt " + (liIndex + 1).ToString();
                    }
                    // ValueY takes an array of values, here a single one per point.
                    loSeriesPoint.ValueY = new object[] {ldValue};
                    loSeries.SeriesPoints.Add(loSeriesPoint);

                    // Convert.ToDecimal turns a null axis bound into 0, so the range starts at 0
                    // on either side. For the values -5 and 12, MinValue becomes -5 and MaxValue
                    // becomes 12.
                    if (ldValue < Convert.ToDecimal(ChartXy1.AxisY.MinValue))
                    {
                        ChartXy1.AxisY.MinValue = ldValue;
                    }

                    if (ldValue > Convert.ToDecimal(ChartXy1.AxisY.MaxValue))
                    {
                        ChartXy1.AxisY.MaxValue = ldValue;
                    }

                    ++liIndex;

                }
                ChartXy1.ChartSeries.Add(loSeries);
            }
            #endregion

            // Guarantees that zero lies within the axis range. If every value was positive,
            // MinValue may still be null or positive and is set to 0. A null or negative MaxValue
            // is likewise set to 0, so all-negative data gets a range from its minimum up to 0.
            if (ChartXy1.AxisY.MaxValue == null || Convert.ToInt64(ChartXy1.AxisY.MaxValue) < 0)
            {
                ChartXy1.AxisY.MaxValue = 0m;
            }

            if (ChartXy1.AxisY.MinValue == null || Convert.ToInt64(ChartXy1.AxisY.MinValue) > 0)
            {
                ChartXy1.AxisY.MinValue = 0m;
            }

            // The bitmap has the control's own size, so it needs no scaling and is disposed after
            // saving.
            using (Bitmap tempBitmap = new Bitmap(chartVarsPerUser.Size.Width, chartVarsPerUser.Size.Height))
            {
            try
            {
                // The control is rendered offscreen into the bitmap, without being shown on any
                // form.
                chartVarsPerUser.DrawToBitmap(tempBitmap, new Rectangle(0, 0, chartVarsPerUser.Size.Width, chartVarsPerUser.Size.Height));
            }
            catch (OverflowException e)
            {
                // An overflow while drawing is only logged, and execution continues, so the bitmap
                // is still saved below.
                moLogger.Error(e);
            }

            using (Graphics g = chartVarsPerUser.CreateGraphics())
            {
                // Records the DPI of the control's device context after drawing; these values
                // replace the 96 DPI defaults on this instance.
                SystemDpiX = g.DpiX;
                SystemDpiY = g.DpiY;
                g.Dispose();
            }

            // Writes the rendered bitmap to the requested path, replacing the image from any
            // earlier call that used the same name.
            tempBitmap.Save(psImageFilename);
            }
        }

        /// <summary>
        /// Reports success without releasing anything, so the per-thread control stays alive for
        /// later CreateImage calls.
        /// </summary>
        public override Boolean ClearRenderer()
        {
            return true;
        }

        /// <summary>
        /// Reports success without doing any work, because the chart control is built lazily inside
        /// CreateImage.
        /// </summary>
        public override Boolean PrepareRenderer()
        {
            return true;
        }

        #endregion Methods
    }
}
