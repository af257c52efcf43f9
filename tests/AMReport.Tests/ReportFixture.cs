using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using Xunit;

/// <summary>
/// The auditService host of EngineFixture (own port, own database, its folders in a temp folder)
/// and an engine of the user ANNA behind the framework's licence check, with the icons a passed
/// InitFramework loads.
/// </summary>
public class ReportFixture : IDisposable
{
    public readonly EngineFixture Service = new EngineFixture();
    public readonly AMEngine.Engine Engine;

    public ReportFixture()
    {
        // The application's icons (a blank one for unknown file types), as InitFramework loads them.
        string lsIcons = Path.Combine(Service.Folder, "icons");
        Directory.CreateDirectory(lsIcons);
        using (var loBlank = new Bitmap(16, 16))
            loBlank.Save(Path.Combine(lsIcons, "file_unknown.png"), System.Drawing.Imaging.ImageFormat.Png);
        typeof(PritaNex.Handler).GetField("_IconHandler", BindingFlags.NonPublic | BindingFlags.Static)
            .SetValue(null, new PritaNex.IconHandler(lsIcons));
        Engine = Service.NewEngine("ANNA");
        Directory.CreateDirectory(Engine.AppHandler.SystemSettings.ResolvedApplicationTempDir);
    }

    public string ArchivesFolder => Service.ArchivesFolder;

    public void Insert<T>(params T[] paRecords) where T : auditDAO.Records.Record => Service.Insert(paRecords);

    /// <summary>
    /// A new empty folder for one report.
    /// </summary>
    public string NewReportDir()
    {
        string lsDir = Path.Combine(Service.Folder, "reports", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(lsDir);
        return lsDir;
    }

    public void Dispose() => Service.Dispose();
}

[CollectionDefinition("reports", DisableParallelization = true)]
public class ReportCollection : ICollectionFixture<ReportFixture> { }
