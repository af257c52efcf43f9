/*
 * Tests the PritaNex framework Handler against a throwaway folder tree. Each test instance makes
 * its own temp root with an "app" startup folder holding repository/images and repository/icons.
 * AppData, ProgramData and UserProfile are pointed under that root, and Dispose removes it. The
 * tests check saving and reloading settings, InitFramework's refusals for the key list and
 * licences, icon lookup, language text defaults and the progress window. The static key registry
 * is set through reflection by SetKeyListLoaded, so tests that change it reset it in finally.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq.Expressions;
using System.Reflection;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Xml.Serialization;
using PritaNex;
using RenviVik.Helper;
using Xunit;

// InitFramework sets the current directory and the registry is one per process: run one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class FrameworkTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance per test, so every test gets a fresh, unique root.
    /// </summary>
    readonly string msRoot = Path.Combine(Path.GetTempPath(), "pritanex_" + Guid.NewGuid().ToString("N"));
    readonly string msStartup;

    public FrameworkTests()
    {
        msStartup = Path.Combine(msRoot, "app");
        // CreateDirectory also creates the missing parents, so msStartup and repository come into
        // being here.
        Directory.CreateDirectory(Path.Combine(msStartup, "repository", "images"));
        Directory.CreateDirectory(Path.Combine(msStartup, "repository", "icons"));
        // %AppData%, %ProgramData% and %UserProfile% come from the environment.
        foreach (string lsVar in new[] { "AppData", "ProgramData", "UserProfile" })
            Environment.SetEnvironmentVariable(lsVar, Path.Combine(msRoot, lsVar));
    }

    public void Dispose()
    {
        // The current directory is moved out of msRoot first, so the process does not stand inside
        // the folder it deletes.
        Directory.SetCurrentDirectory(Path.GetTempPath());
        // Files still held open must not fail the test, so an IOException from the delete is
        // ignored.
        try { Directory.Delete(msRoot, true); } catch (IOException) { }
    }

    // The state a passed key-list check leaves: the registry initialised with the master key and loaded.
    static void SetKeyListLoaded(bool pbLoaded)
    {
        Type loType = typeof(PublicVendorKeyRegistry);
        object loLazy = null;
        if (pbLoaded)
        {
            // KeyList is built through its first non-public instance constructor, with no entries,
            // list version 1 and the default keys file path.
            Type loListType = loType.GetNestedType("KeyList");
            object loList = loListType.GetConstructors(BindingFlags.NonPublic | BindingFlags.Instance)[0]
                .Invoke(new object[] { new PublicVendorKeyRegistry.Entry[0], new PublicVendorKeyRegistry.KeyListInfo { Version = 1 }, PublicVendorKeyRegistry.DefaultKeysFilePath });
            // The type is only known at run time, so a Lazy<KeyList> is created with a compiled
            // factory that returns the constant list.
            Delegate loFactory = Expression.Lambda(typeof(Func<>).MakeGenericType(loListType), Expression.Constant(loList, loListType)).Compile();
            loLazy = Activator.CreateInstance(typeof(Lazy<>).MakeGenericType(loListType), loFactory);
            var loRsa = new RSACryptoServiceProvider();
            // Only the public parameters of the master key are exported, because ExportParameters
            // is called with false.
            loRsa.FromXmlString(DLLCustomPart.AuditSuiteApplicationMasterKey);
            loType.GetField("_moMasterParams", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, loRsa.ExportParameters(false));
            loType.GetField("_msKeysFile", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, Path.GetFullPath(PublicVendorKeyRegistry.DefaultKeysFilePath));
        }
        // With pbLoaded false, the lazy is null, which is the state of a failed or absent key-list
        // check.
        loType.GetField("_moKeyList", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, loLazy);
    }

    static void Serialize<T>(T poObject, string psFile)
    {
        using (var loWriter = new StreamWriter(psFile))
            new XmlSerializer(typeof(T)).Serialize(loWriter, poObject);
    }

    SystemSettings NewSystemSettings()
    {
        return new SystemSettings { UserDir = Path.Combine(msRoot, "user"), ApplicationTempDir = Path.Combine(msRoot, "temp"),
                                    ApplicationLicenseDir = Path.Combine(msRoot, "license") };
    }

    AppFrameException InitFrameworkRefusal(Handler poHandler)
    {
        // Runs InitFramework on the startup folder with both config file names, expects an
        // AppFrameException and returns it so callers can check its message.
        return Assert.Throws<AppFrameException>(() => poHandler.InitFramework(msStartup, "SystemConfig.xml", "BrandingConfig.xml", false));
    }

    [Fact]
    public void Save_WritesAllSettings_AndInitFrameworkLoadsThemBackBeforeTheLicenceCheck()
    {
        var loHandler = new Handler
        {
            SystemSettings = NewSystemSettings(),
            BrandingSettings = new BrandingSettings { ApplicationName = "Prüfer" },
            UserSettings = new UserSettings { LanguageFile = "EN", FeatureFile = "User", RefreshIntervall = 7 },
            DynamicSettings = new DynamicSettings()
        };
        loHandler.DynamicSettings.SetStringValue("LastUsedTrainingParticipant", "anna");
        loHandler.DynamicSettings.SetNumericValue("Splitter", 240);
        // Sets the static startup path directly, without running InitFramework, before Save is
        // called.
        typeof(Handler).GetField("_ApplicationStartupPath", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, msStartup);
        Assert.True(loHandler.SystemSettings.CheckDirectories(true, "Prüfer"));
        // Changes a text on the process-wide LanguageHandler; the finally block puts back a fresh
        // one so later tests see the @ defaults.
        Handler.LanguageHandler.AllText.Labels.T_Error = "Error";
        try
        {
            Assert.True(loHandler.Save());
        }
        finally
        {
            Handler.LanguageHandler = new LanguageHandler();
        }

        // The language file is written with its texts, so a saved language can be loaded again.
        using (var loReader = new StreamReader(Path.Combine(msRoot, "temp", "EN.xml.new")))
        {
            var loLanguage = (LanguageHandler)new XmlSerializer(typeof(LanguageHandler)).Deserialize(loReader);
            Assert.Equal("Error", loLanguage.GetValueByString("Labels.T_Error"));
            // A text that was not changed is written with its @ default.
            Assert.Equal("@Information", loLanguage.GetValueByString("Labels.T_Information"));
        }

        // Save writes its files into the temp directory with a ".new" suffix; they are copied to
        // the names InitFramework reads.
        File.Copy(Path.Combine(msRoot, "temp", "SystemConfig.xml.new"), Path.Combine(msStartup, "SystemConfig.xml"));
        File.Copy(Path.Combine(msRoot, "temp", "BrandingConfig.xml.new"), Path.Combine(msStartup, "BrandingConfig.xml"));
        // With no key list, InitFramework refuses, yet the settings asserted below are loaded
        // before that refusal.
        SetKeyListLoaded(false);
        var loLoaded = new Handler();
        InitFrameworkRefusal(loLoaded);

        Assert.Equal(Path.Combine(msRoot, "user"), loLoaded.SystemSettings.UserDir);
        Assert.Equal("Prüfer", loLoaded.BrandingSettings.ApplicationName);
        Assert.Equal(7, loLoaded.UserSettings.RefreshIntervall);
        Assert.Equal("EN", loLoaded.UserSettings.LanguageFile);
        Assert.Equal("anna", loLoaded.DynamicSettings.RestoreStringValue("LastUsedTrainingParticipant"));
        Assert.Equal(240, loLoaded.DynamicSettings.RestoreNumericValue("Splitter"));
        // The application folder under ProgramData is named after the branding's application name.
        Assert.True(Directory.Exists(Path.Combine(msRoot, "ProgramData", "dorvitec", "auditSuite", "Prüfer")));
    }

    [Fact]
    public void InitFramework_RefusesWithoutKeyList_WithoutLicence_AndWithTwoLicences()
    {
        Serialize(NewSystemSettings(), Path.Combine(msStartup, "SystemConfig.xml"));
        Serialize(new BrandingSettings(), Path.Combine(msStartup, "BrandingConfig.xml"));

        SetKeyListLoaded(false);
        AppFrameException loEx = InitFrameworkRefusal(new Handler());
        Assert.Equal("Ungültige Herstellerschlüssel-Liste!", loEx.Message);
        // A refusal leaves the static ApplicationLicense unset.
        Assert.Null(Handler.ApplicationLicense);

        // Once the key list is loaded, the next check is the licence folder, which is still empty
        // here.
        SetKeyListLoaded(true);
        try
        {
            loEx = InitFrameworkRefusal(new Handler());
            Assert.Equal("Keine Anwendungslizenz gefunden!", loEx.Message);

            // Two empty .amal files count as two licences, and the refusal's SolutionDetails names
            // the licence folder.
            File.WriteAllText(Path.Combine(msRoot, "license", "a.amal"), "");
            File.WriteAllText(Path.Combine(msRoot, "license", "b.amal"), "");
            loEx = InitFrameworkRefusal(new Handler());
            Assert.Equal("Mehr als eine Anwendungslizenz gefunden!", loEx.Message);
            Assert.Contains(Path.Combine(msRoot, "license"), loEx.SolutionDetails);
            Assert.Null(Handler.ApplicationLicense);
        }
        finally
        {
            // The static registry is reset so the loaded state does not leak into other tests.
            SetKeyListLoaded(false);
        }
    }

    [Fact]
    public void IconHandler_FindsIconsByFileName_AndAMissingIconIsNullOrRefused()
    {
        // A blank 16×16 PNG is enough, because icons are keyed by file name without the extension.
        using (var loBlank = new Bitmap(16, 16))
            loBlank.Save(Path.Combine(msStartup, "repository", "icons", "application.png"), System.Drawing.Imaging.ImageFormat.Png);
        // The path as InitFramework joins it.
        var loIcons = new IconHandler(msStartup + @"\repository\icons");

        Assert.NotNull(loIcons.GetIcon("application"));
        Assert.Equal(16, loIcons.GetImage("application").Width);
        Assert.Equal("application", loIcons.ImageList().Images.Keys[0]);
        // A missing name gives null from GetImage, while GetIcon throws.
        Assert.Null(loIcons.GetImage("missing"));
        var loEx = Assert.Throws<AppFrameException>(() => loIcons.GetIcon("missing"));
        Assert.Equal("Icon 'missing' nicht gefunden!", loEx.Message);
        // A folder that does not exist is refused by the constructor.
        Assert.Throws<AppFrameException>(() => new IconHandler(Path.Combine(msStartup, "noicons")));
    }

    [Fact]
    public void LanguageTexts_HaveTheirAtDefaults_AndUnknownKeysShowNoKey()
    {
        var loLanguage = new LanguageHandler();
        Assert.Equal("@Fehler", loLanguage.GetValueByString("Labels.T_Error"));
        // Surrounding spaces in the key are trimmed before lookup.
        Assert.Equal("@Fehler", loLanguage.GetValueByString(" Labels.T_Error "));
        // An unknown text or unknown group returns "NoKey:" followed by the key as given.
        Assert.Equal("NoKey:Labels.T_Nothing", loLanguage.GetValueByString("Labels.T_Nothing"));
        Assert.Equal("NoKey:Nothing.T_Error", loLanguage.GetValueByString("Nothing.T_Error"));
        Assert.Equal("@Fehler", new MLDisplayNameAttribute("Labels.T_Error").DisplayName);
    }

    [Fact]
    public void Progress_StepsUpToTheGivenCount_AndCloseResetsIt()
    {
        // Three steps in total; after two NextProgressStep calls the bar shows 2 of 3, which is
        // 67.
        Handler.ShowProgress("Laden", "Schritt 0", false, 3);
        Handler.NextProgressStep("Schritt 1");
        Handler.NextProgressStep("Schritt 2");
        FieldInfo loField = typeof(Handler).GetField("_ProgressForm", BindingFlags.NonPublic | BindingFlags.Static);
        var loForm = (PritaNex.GUI.Dialogs.FormProgressInfo)loField.GetValue(null);
        Assert.True(loForm.Visible);
        Assert.Equal("Schritt 2", loForm.ProgressDetailText);
        var loBar = (ProgressBar)typeof(PritaNex.GUI.Dialogs.FormProgressInfo).GetField("pgProgress", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(loForm);
        Assert.Equal(67, loBar.Value);
        Handler.CloseProgress();
        // CloseProgress clears the static form field and disposes the form.
        Assert.Null(loField.GetValue(null));
        Assert.True(loForm.IsDisposed);
    }
}
