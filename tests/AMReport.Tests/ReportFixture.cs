using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Xml.Linq;
using auditDAO.Records;
using Npgsql;
using Xunit;

/// <summary>
/// The auditService host on a free 127.0.0.1 port with its own database (made by the service's
/// create-db.sh) and its folders in a temp folder, and an engine of the user ANNA behind the
/// framework's licence check: the test hands the engine's private constructor what a passed
/// InitFramework leaves (settings, icons, bindings, the licensed Windows user).
/// </summary>
public class ReportFixture : IDisposable
{
    private const string csDatabase = "amreport_tests";

    public readonly string Folder = Path.Combine(Path.GetTempPath(), "amreport_tests_" + Guid.NewGuid().ToString("N"));
    public readonly string ArchivesFolder;
    public readonly AMEngine.Engine Engine;
    private readonly string msConnectionString;
    private readonly auditService.ServiceHost moHost;

    public ReportFixture()
    {
        var loBuilder = new NpgsqlConnectionStringBuilder("Host=127.0.0.1;Username=audit;Password=audit;Database=postgres;Pooling=false");
        using (var loConnection = new NpgsqlConnection(loBuilder.ConnectionString))
        using (var loCommand = new NpgsqlCommand("DROP DATABASE IF EXISTS " + csDatabase, loConnection))
        {
            loConnection.Open();
            loCommand.ExecuteNonQuery();
        }
        using (Process loCreate = Process.Start(new ProcessStartInfo("bash", "create-db.sh " + csDatabase)
                   { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory }))
        {
            loCreate.WaitForExit();
            Assert.Equal(0, loCreate.ExitCode);
        }
        loBuilder.Database = csDatabase;
        msConnectionString = loBuilder.ConnectionString;

        var loPort = new TcpListener(IPAddress.Loopback, 0);
        loPort.Start();
        string lsPrefix = string.Format("http://127.0.0.1:{0}/auditServer/", ((IPEndPoint)loPort.LocalEndpoint).Port);
        loPort.Stop();

        Directory.CreateDirectory(Path.Combine(Folder, "icons"));
        string lsConfig = Path.Combine(Folder, "SystemConfig.xml");
        XDocument loConfig = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemConfig.xml"));
        loConfig.Root.Element("ServerListenerPrefix").Value = lsPrefix;
        loConfig.Root.Element("ConnectionString").Value = msConnectionString;
        loConfig.Save(lsConfig);
        moHost = new auditService.ServiceHost(lsConfig);
        moHost.Start();
        ArchivesFolder = Path.Combine(Folder, loConfig.Root.Element("Folders").Element("ArchivesFolder").Value);

        // The application's icons (a blank one for unknown file types), as InitFramework loads them.
        using (var loBlank = new Bitmap(16, 16))
            loBlank.Save(Path.Combine(Folder, "icons", "file_unknown.png"), System.Drawing.Imaging.ImageFormat.Png);
        typeof(PritaNex.Handler).GetField("_IconHandler", BindingFlags.NonPublic | BindingFlags.Static)
            .SetValue(null, new PritaNex.IconHandler(Path.Combine(Folder, "icons")));
        var loHandler = new PritaNex.Handler
        {
            SystemSettings = new PritaNex.SystemSettings { ServerListenerPrefix = lsPrefix, ApplicationTempDir = Path.Combine(Folder, "temp") },
            BrandingSettings = new PritaNex.BrandingSettings(),
            UserSettings = new PritaNex.UserSettings(),
            DynamicSettings = new PritaNex.DynamicSettings()
        };
        Directory.CreateDirectory(loHandler.SystemSettings.ResolvedApplicationTempDir);
        ConstructorInfo loConstructor = typeof(AMEngine.Engine).GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null,
            new[] { typeof(PritaNex.Handler), typeof(string), typeof(string), typeof(string) }, null);
        Engine = (AMEngine.Engine)loConstructor.Invoke(new object[] { loHandler, "Prüfkunde", "Prüfhersteller", "ANNA" });
    }

    /// <summary>
    /// Writes test records into the service's database (the data layer encrypts what is stored
    /// encrypted).
    /// </summary>
    public void Insert<T>(params T[] paRecords) where T : auditDAO.Records.Record
    {
        var loHandler = new auditDAL.Handlers.MSSQLDataHandler<T>(msConnectionString);
        loHandler.BeginTransaction();
        loHandler.InsertObjects(paRecords);
        loHandler.CommitTransaction();
    }

    /// <summary>
    /// A new empty folder for one report.
    /// </summary>
    public string NewReportDir()
    {
        string lsDir = Path.Combine(Folder, "reports", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(lsDir);
        return lsDir;
    }

    public void Dispose()
    {
        moHost.Stop();
        try { Directory.Delete(Folder, true); } catch (IOException) { }
    }
}

[CollectionDefinition("reports", DisableParallelization = true)]
public class ReportCollection : ICollectionFixture<ReportFixture> { }
