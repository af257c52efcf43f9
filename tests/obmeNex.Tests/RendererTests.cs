/*
 * Renders charts through the renderers and checks the results. DevCompRenderer must write a drawn
 * 1024×768 image, and it must give the same bytes for a chart whether or not its per-thread
 * control drew another chart first. NullRenderer must write nothing, and chart data of the wrong
 * kind must be refused. Renderers are driven in the order PrepareRenderer, CreateImage,
 * ClearRenderer, with ClearRenderer run even when drawing throws.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;
using obmeNex.Charts;
using obmeNex.Renderers;
using Xunit;

public class RendererTests
{
    /// <summary>
    /// Series are named "Reihe 0", "Reihe 1" and so on, one per value array, and all share the same
    /// labels.
    /// </summary>
    static DevCompChartData Chart(string psTitle, string[] psLabels, params decimal[][] pValues)
    {
        var loChart = new DevCompChartData { Title = psTitle };
        loChart.DatapointsXAchis.AddRange(psLabels);
        for (int i = 0; i < pValues.Length; i++)
            loChart.DataSeries.Add(new BaseChartData.Series { Text = "Reihe " + i, Values = new List<decimal>(pValues[i]) });
        return loChart;
    }

    /// <summary>
    /// GUID names keep the image files of different tests apart.
    /// </summary>
    static string TempImage() => Path.Combine(Path.GetTempPath(), "obmeNex-" + Guid.NewGuid() + ".bmp");

    static void Render(BaseChartData poChart, string psFile)
    {
        var loRenderer = new DevCompRenderer();
        Assert.True(loRenderer.PrepareRenderer());
        try { loRenderer.CreateImage(poChart, psFile, poChart.Title); }
        finally { loRenderer.ClearRenderer(); }
    }

    [Fact]
    public void DevCompRenderer_DrawsTheChartIntoAnImageFile()
    {
        string lsFile = TempImage();
        Render(Chart("Umsatz", new[] { "Q1", "Q2", "Q3" }, new[] { 10m, 20m, 30m }, new[] { 15m, -5m, 25m }), lsFile);

        using (var loImage = new Bitmap(lsFile))
        {
            Assert.Equal(new Size(1024, 768), loImage.Size);
            int liInk = 0;
            // Every fourth pixel in each direction is sampled, giving 256 × 192 = 49152 points.
            // More than 1000 points darker than brightness 0.9 show that a chart was drawn.
            for (int x = 0; x < loImage.Width; x += 4)
                for (int y = 0; y < loImage.Height; y += 4)
                    if (loImage.GetPixel(x, y).GetBrightness() < 0.9f) liInk++;
            Assert.True(liInk > 1000, "the chart image is blank");
        }
        File.Delete(lsFile);
    }

    [Fact]
    public void DevCompRenderer_ReusedControl_DrawsOnlyTheNewChart()
    {
        // The control is kept per thread: a chart drawn after another must look as if drawn first.
        string lsBefore = TempImage(), lsAfter = TempImage(), lsFresh = TempImage();
        // Both charts are drawn on one new thread, so the second chart reuses the control left
        // behind by the first.
        RunOnNewThread(() =>
        {
            Render(Chart("Alt", new[] { "A", "B", "C", "D" }, new[] { -40m, 90m, 5m, 60m }, new[] { 7m, 8m, 9m, 10m }), lsBefore);
            Render(Chart("Neu", new[] { "X", "Y" }, new[] { 3m, 4m }), lsAfter);
        });
        // A separate thread gets its own control, which gives the reference image of the second
        // chart drawn on its own.
        RunOnNewThread(() => Render(Chart("Neu", new[] { "X", "Y" }, new[] { 3m, 4m }), lsFresh));

        // Byte equality shows that nothing from the earlier chart survives into the later one.
        Assert.Equal(File.ReadAllBytes(lsFresh), File.ReadAllBytes(lsAfter));
        Assert.NotEqual(File.ReadAllBytes(lsBefore), File.ReadAllBytes(lsAfter));
        foreach (string lsFile in new[] { lsBefore, lsAfter, lsFresh }) File.Delete(lsFile);
    }

    [Fact]
    public void ExcelChartData_ScaleAll_LeavesPlotAreaAndLegendWithoutTheirScales()
    {
        var loChart = new Microsoft.Office.Interop.Excel.ApplicationClass.ChartClass { HasLegend = true };
        loChart.PlotArea.Width = 300;
        loChart.PlotArea.Height = 200;
        loChart.Legend.Width = 80;
        loChart.Legend.Height = 40;

        // The four sizes set above must come back unchanged after ScaleAll.
        new ExcelChartData("Column-Chart.xlsx", "Daten.xlsx").ScaleAll(loChart);

        Assert.Equal(new[] { 300.0, 200.0, 80.0, 40.0 }, new[] { loChart.PlotArea.Width, loChart.PlotArea.Height, loChart.Legend.Width, loChart.Legend.Height });
    }

    static void RunOnNewThread(Action poAction)
    {
        Exception loError = null;
        // The exception is caught on the worker thread and rethrown after Join on the test thread.
        // This way xUnit reports it instead of it going unhandled on the worker thread.
        var loThread = new Thread(() => { try { poAction(); } catch (Exception e) { loError = e; } });
        loThread.Start();
        loThread.Join();
        if (loError != null) throw loError;
    }

    [Fact]
    public void NullRenderer_WritesNoImage()
    {
        string lsFile = TempImage();
        var loRenderer = new NullRenderer();
        Assert.True(loRenderer.PrepareRenderer());
        loRenderer.CreateImage(Chart("T", new[] { "A" }, new[] { 1m }), lsFile, "T");
        Assert.True(loRenderer.ClearRenderer());
        // NullRenderer reports success for every step but creates no file.
        Assert.False(File.Exists(lsFile));
    }

    [Fact]
    public void WrongChartData_OrAMissingChartTemplate_IsRefused()
    {
        string lsFile = TempImage();
        var loExcelChart = new ExcelChartData("Column-Chart.xlsx", lsFile + ".xlsx");
        loExcelChart.DatapointsXAchis.Add("A");
        loExcelChart.DataSeries.Add(new BaseChartData.Series { Text = "S", Values = { 1m } });

        // DevCompRenderer throws a plain Exception when given Excel chart data.
        Assert.Throws<Exception>(() => new DevCompRenderer().CreateImage(loExcelChart, lsFile, "T"));

        // Excel starts (here its stand-in beside the program, made by its ProgID); the chart template is not there.
        var loRenderer = new ExcelRenderer();
        Assert.True(loRenderer.PrepareRenderer());
        // The Excel renderer rejects DevComp chart data with a plain Exception.
        Assert.Throws<Exception>(() => loRenderer.CreateImage(new DevCompChartData(), lsFile, "T"));
        // ThrowsAny is used because the failure to reach the chart template may surface as any
        // exception type.
        Assert.ThrowsAny<Exception>(() => loRenderer.CreateImage(loExcelChart, lsFile, "T"));
        Assert.True(loRenderer.ClearRenderer());
        // Neither refusal leaves an image file behind.
        Assert.False(File.Exists(lsFile));
    }
}
