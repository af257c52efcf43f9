using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml.Linq;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using auditDAO.Records;
using dorlaVik;
using Npgsql;
using Xunit;

/// <summary>
/// The auditService host on a free 127.0.0.1 port with its own database (made by the service's
/// create-db.sh) and its folders in a temp folder; the test data are the users TESTER and OTHER
/// (both licensed for the manager) and the database's customer and vendor binding. Engines start
/// behind the framework's licence check: the test hands the private constructor what a passed
/// InitFramework leaves (the settings, the licences' bindings and Windows user).
/// </summary>
public class EngineFixture : IDisposable
{
    public const string Customer = "Prüfkunde";
    public const string Vendor = "Prüfhersteller";
    // One database per test run (amengine_tests_<process id> here), so that projects linking this file, and
    // runs at the same time, keep apart; it is dropped again at the end.
    private static readonly string csDatabase = typeof(EngineFixture).Assembly.GetName().Name.Replace('.', '_').ToLowerInvariant()
                                                + "_" + Process.GetCurrentProcess().Id;

    public readonly string Folder = Path.Combine(Path.GetTempPath(), "amengine_tests_" + Guid.NewGuid().ToString("N"));
    public readonly string Prefix;
    public readonly string ArchivesFolder;
    private readonly string msConnectionString;
    private readonly auditService.ServiceHost moHost;

    public EngineFixture()
    {
        var loBuilder = new NpgsqlConnectionStringBuilder("Host=127.0.0.1;Username=audit;Password=audit;Database=postgres;Pooling=false");
        Execute(loBuilder.ConnectionString, "DROP DATABASE IF EXISTS " + csDatabase);
        using (Process loCreate = Process.Start(new ProcessStartInfo("bash", "create-db.sh " + csDatabase)
                   { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory }))
        {
            loCreate.WaitForExit();
            Assert.Equal(0, loCreate.ExitCode);
        }
        loBuilder.Database = csDatabase;
        msConnectionString = loBuilder.ConnectionString;

        Insert(new UsersRecord { ID = Guid.NewGuid(), Name = "Tester", Identity = "1|TESTER|M" },
               new UsersRecord { ID = Guid.NewGuid(), Name = "Other", Identity = "1|OTHER|M" });

        var loPort = new TcpListener(IPAddress.Loopback, 0);
        loPort.Start();
        Prefix = string.Format("http://127.0.0.1:{0}/auditServer/", ((IPEndPoint)loPort.LocalEndpoint).Port);
        loPort.Stop();

        Directory.CreateDirectory(Folder);
        string lsConfig = Path.Combine(Folder, "SystemConfig.xml");
        XDocument loConfig = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemConfig.xml"));
        loConfig.Root.Element("ServerListenerPrefix").Value = Prefix;
        loConfig.Root.Element("ConnectionString").Value = msConnectionString;
        loConfig.Save(lsConfig);
        moHost = new auditService.ServiceHost(lsConfig);
        moHost.Start();
        ArchivesFolder = Path.Combine(Folder, loConfig.Root.Element("Folders").Element("ArchivesFolder").Value);

        // The bindings are stored encrypted the way the service reads them (read-only columns for
        // the service's data layer).
        AMEngine.Engine loEngine = NewEngine("TESTER");
        using (var loConnection = new NpgsqlConnection(msConnectionString))
        using (var loCommand = new NpgsqlCommand("INSERT INTO datenbankinfo (id, kundenbindung, herstellerbindung) VALUES (@id, @c, @v)", loConnection))
        {
            loConnection.Open();
            loCommand.Parameters.AddWithValue("id", Guid.NewGuid());
            loCommand.Parameters.AddWithValue("c", loEngine.EncryptTD(Customer));
            loCommand.Parameters.AddWithValue("v", loEngine.EncryptTD(Vendor));
            loCommand.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// An engine of the user psWinUser (a new session) talking to psPrefix (default: this service).
    /// </summary>
    public AMEngine.Engine NewEngine(string psWinUser, string psCustomer = Customer, string psPrefix = null)
    {
        var loHandler = new PritaNex.Handler
        {
            SystemSettings = new PritaNex.SystemSettings
            {
                ServerListenerPrefix = psPrefix ?? Prefix,
                ApplicationTempDir = Path.Combine(Folder, "client", "temp"),
                ApplicationDownloadDir = Path.Combine(Folder, "client", "download")
            },
            BrandingSettings = new PritaNex.BrandingSettings(),
            UserSettings = new PritaNex.UserSettings(),
            DynamicSettings = new PritaNex.DynamicSettings()
        };
        return NewEngine(loHandler, psCustomer, psWinUser);
    }

    /// <summary>
    /// An engine on the settings of poHandler, through its private constructor (what a passed
    /// InitFramework hands it).
    /// </summary>
    public static AMEngine.Engine NewEngine(PritaNex.Handler poHandler, string psCustomer, string psWinUser)
    {
        ConstructorInfo loConstructor = typeof(AMEngine.Engine).GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null,
            new[] { typeof(PritaNex.Handler), typeof(string), typeof(string), typeof(string) }, null);
        return (AMEngine.Engine)loConstructor.Invoke(new object[] { poHandler, psCustomer, Vendor, psWinUser });
    }

    /// <summary>
    /// The application licence as loaded after its checks: version 2, no expiry, bound to the
    /// customer, with these keys.
    /// </summary>
    public static PritaNex.ApplicationLicenseHandler Licence(params LicenseKey[] paKeys)
    {
        LicenseFile loFile = LicenseFile.CreateNew();
        loFile.LicenseKeys.Add(new LicenseKey { Name = "License.Version", Value = 2 });
        loFile.LicenseKeys.AddRange(paKeys);
        loFile.LicenseBindings = new List<LicenseBinding> { new LicenseBinding { Name = "Company", Value = Customer } };
        var loLicence = (PritaNex.ApplicationLicenseHandler)FormatterServices.GetUninitializedObject(typeof(PritaNex.ApplicationLicenseHandler));
        Type loType = typeof(PritaNex.ApplicationLicenseHandler);
        loType.GetField("_moLicense", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loLicence, loFile);
        loType.GetField("_LicenseVersion", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loLicence, 2.0);
        loType.GetField("_ExpiryDate", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loLicence, new DateTime(1900, 1, 1));
        loType.GetField("_Edition", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loLicence, "");
        loType.GetField("_Description", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(loLicence, "");
        return loLicence;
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
    /// The template new assessments are made from: the signed "Vorlage" of SignedTemplateFile,
    /// installed through the engine on first use unless a test installed it before (as the
    /// manager's fixture does through the Templates pane).
    /// </summary>
    public TemplatesRecord Template;

    /// <summary>
    /// A new assessment of a new subject (named like it) through poEngine, from poTemplate (default:
    /// Template).
    /// </summary>
    public AssessmentsRecord NewAssessment(AMEngine.Engine poEngine, string psName, DateTime pdStart, DateTime pdEnd, TemplatesRecord poTemplate = null)
    {
        if (Template == null)
        {
            poEngine.InstallTemplateContainer(SignedTemplateFile(), false, DateTime.Now, Guid.Empty);
            Template = poEngine.DAOReadAllTemplates().Single(t => t.Name == "Vorlage");
        }
        poEngine.DAOCreateSubject("Gegenstand " + psName, "", Guid.Empty, false);
        SubjectsRecord loSubject = poEngine.DAOReadSubject("Gegenstand " + psName);
        return poEngine.CreateAssessment(pdStart, pdEnd, psName, "", (poTemplate ?? Template).ID, loSubject.ID);
    }

    /// <summary>
    /// The template psName as the customer's editor leaves it (its checks passed): class "Firma"
    /// with the numeric variable "Umsatz" (250) and, if given, the numeric variable
    /// psSecondVariable, and chapter "Ergebnis" whose paragraph holds the
    /// text "Umsatz im Bild:" and the column chart "Umsatzentwicklung" (data point "2024", series
    /// "Umsatz" showing the variable). Signed (unless pbSigned is false) with Behind.VendorKey, the
    /// customer's key that the loaded key list names, through the container's own SignAll, and
    /// saved with its installable state checked (compiled). Returns the file.
    /// </summary>
    public string SignedTemplateFile(string psName = "Vorlage", bool pbSigned = true, string psSecondVariable = null)
    {
        Behind.ChecksPassed();
        string lsFile = Path.Combine(Folder, psName + ".aet");
        using (var loC = new AuditHandler.Container())
        {
            T Add<T>(BaseBranchNode poParent, Type poItemType, string psText) where T : BaseNode
            {
                BaseItem loItem = loC.DatastoreHandler.CreateNewItem(poItemType);
                loItem.Name = loItem.Text = psText;
                var loNode = (T)loItem.CreateNewDeclarationNode();
                poParent.AddNode(loNode);
                return loNode;
            }
            loC.CreateContainer("1.0.0");
            loC.TemplateRecord.Name = loC.TemplateRecord.Identity = psName;
            var loCompany = Add<ClassNode>(loC.ClasstreeHandler.RootNode, typeof(ClassItem), "Firma");
            var loRevenue = Add<NumericVariableNode>(loCompany, typeof(NumericVariableItem), "Umsatz");
            if (psSecondVariable != null) Add<NumericVariableNode>(loCompany, typeof(NumericVariableItem), psSecondVariable);
            loRevenue.Item.Assignment = new ClassVariableAssignment { Value = 250m };
            var loParagraph = Add<ParagraphNode>(Add<ChapterNode>(loC.DocumentTreeHandler.RootNode, typeof(ChapterItem), "Ergebnis"), typeof(ParagraphItem), "Absatz");
            Add<TextNode>(loParagraph, typeof(TextItem), "Umsatz im Bild:");
            var loChart = Add<ChartNode>(loParagraph, typeof(ChartItem), "Umsatzentwicklung");
            Add<ChartDatapointNode>(loChart, typeof(ChartDatapointItem), "2024");
            Add<ChartSeriesNode>(loChart, typeof(ChartSeriesItem), "Umsatz").AddNode(loRevenue.Item.CreateNewReferenceNode());
            Behind.VendorKey.Owner = new OwnerKeyInfo { Company = Customer };
            if (pbSigned) loC.SignAll(null, Behind.VendorKey, "1.0.0", 2, false, true);
            loC.SaveContainerAs(false, lsFile, null, true);
        }
        return lsFile;
    }

    public static void Execute(string psConnectionString, string psSql)
    {
        using (var loConnection = new NpgsqlConnection(psConnectionString))
        using (var loCommand = new NpgsqlCommand(psSql, loConnection))
        {
            loConnection.Open();
            loCommand.ExecuteNonQuery();
        }
    }

    public void Dispose()
    {
        moHost.Stop();
        try { Execute("Host=127.0.0.1;Username=audit;Password=audit;Database=postgres;Pooling=false", "DROP DATABASE IF EXISTS " + csDatabase + " WITH (FORCE)"); }
        catch (PostgresException) { }
        // The framework makes its ProgramData folder from a Windows path ("...\\dorvitec\\..."), a name
        // that Mono does not remove again.
        try { Directory.Delete(Folder, true); } catch (IOException) { }
    }
}

[CollectionDefinition("engine", DisableParallelization = true)]
public class EngineCollection : ICollectionFixture<EngineFixture> { }
