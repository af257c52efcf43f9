/*
 * Tests the TorroBex Handler and its helpers: saving and reloading settings, the start-up refusals
 * of InitFramework, icon lookup, image smoothing, language defaults and the NLog extender. Each
 * test gets its own temp root with an app folder as startup path, and AppData and UserProfile
 * point into that root. Dispose leaves the current directory and deletes the root. InitFramework
 * checks the key list first and the application licence after it. SetKeyListLoaded writes the
 * registry's private static fields by reflection to choose the not-loaded or loaded state before a
 * call.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq.Expressions;
using System.Reflection;
using System.Security.Cryptography;
using System.Xml.Serialization;
using NLog;
using NLog.Config;
using TorroBex;
using ValbeTo.Helper;
using Xunit;

// InitFramework sets the current directory and the registry is one per process: run one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class FrameworkTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new instance for each test, so each test has its own folder and no files are
    /// shared.
    /// </summary>
    readonly string msRoot = Path.Combine(Path.GetTempPath(), "torrobex_" + Guid.NewGuid().ToString("N"));
    readonly string msStartup;

    public FrameworkTests()
    {
        msStartup = Path.Combine(msRoot, "app");
        Directory.CreateDirectory(Path.Combine(msStartup, "repository", "images"));
        // %AppData% and %UserProfile% come from the environment.
        foreach (string lsVar in new[] { "AppData", "UserProfile" })
            Environment.SetEnvironmentVariable(lsVar, Path.Combine(msRoot, lsVar));
    }

    public void Dispose()
    {
        // The current directory is moved off the root first, since InitFramework sets it and a
        // folder in use cannot be deleted; an IOException on delete is ignored.
        Directory.SetCurrentDirectory(Path.GetTempPath());
        try { Directory.Delete(msRoot, true); } catch (IOException) { }
    }

    // The state a passed key-list check leaves: the registry initialised with the master key and loaded.
    static void SetKeyListLoaded(bool pbLoaded)
    {
        Type loType = typeof(PublicVendorKeyRegistry);
        object loLazy = null;
        if (pbLoaded)
        {
            // The loaded state is a Lazy whose factory returns a ready KeyList with no entries,
            // version 1 and the default keys file path, so no file is read.
            Type loListType = loType.GetNestedType("KeyList");
            object loList = loListType.GetConstructors(BindingFlags.NonPublic | BindingFlags.Instance)[0]
                .Invoke(new object[] { new PublicVendorKeyRegistry.Entry[0], new PublicVendorKeyRegistry.KeyListInfo { Version = 1 }, PublicVendorKeyRegistry.DefaultKeysFilePath, null });
            // KeyList is known here only as a Type, so the Func that returns the constant list is
            // built as an expression lambda and compiled.
            Delegate loFactory = Expression.Lambda(typeof(Func<>).MakeGenericType(loListType), Expression.Constant(loList, loListType)).Compile();
            loLazy = Activator.CreateInstance(typeof(Lazy<>).MakeGenericType(loListType), loFactory);
            var loRsa = new RSACryptoServiceProvider();
            // The registry's master parameters come from the application's own master key, and its
            // keys-file path is the full form of the default path.
            loRsa.FromXmlString(DLLCustomPart.AuditSuiteApplicationMasterKey);
            loType.GetField("_moMasterParams", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, loRsa.ExportParameters(false));
            loType.GetField("_msKeysFile", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, Path.GetFullPath(PublicVendorKeyRegistry.DefaultKeysFilePath));
        }
        // With pbLoaded false the Lazy field is set to null and the other fields stay as they
        // were; InitFramework then refuses with the key-list message.
        loType.GetField("_moKeyList", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, loLazy);
    }

    SystemSettings NewSystemSettings()
    {
        return new SystemSettings { UserDir = Path.Combine(msRoot, "user"), ApplicationTempDir = Path.Combine(msRoot, "temp"),
                                    ApplicationLicenseDir = Path.Combine(msRoot, "license") };
    }

    AppFrameException InitFrameworkRefusal(Handler poHandler)
    {
        // Every test that calls this expects InitFramework to throw; the temp app folder and the
        // two config file names are passed in.
        return Assert.Throws<AppFrameException>(() => poHandler.InitFramework(msStartup, "SystemConfig.xml", "BrandingConfig.xml", false));
    }

    [Fact]
    public void Save_WritesAllSettings_AndInitFrameworkLoadsThemBackBeforeTheLicenceCheck()
    {
        var loHandler = new Handler
        {
            SystemSettings = NewSystemSettings(),
            BrandingSettings = new BrandingSettings { ApplicationName = "Editor" },
            UserSettings = new UserSettings { LanguageFile = "EN", FeatureFile = "User", ValueChangeUpdateInterval = 750 },
            DynamicSettings = new DynamicSettings()
        };
        // Each part of the handler gets values that differ from a fresh Handler, so each can be
        // checked after reloading.
        loHandler.DynamicSettings.SetStringValue("LastTemplate", "a.aet");
        loHandler.DynamicSettings.RecentFileList.Add("old.aec");
        // The private static startup path is pointed at the temp app folder before
        // CheckDirectories and Save run.
        typeof(Handler).GetField("_ApplicationStartupPath", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, msStartup);
        Assert.True(loHandler.SystemSettings.CheckDirectories(true));
        // Save writes its files as .new copies in ApplicationTempDir, as the EN.xml.new and
        // User.xml.new checks show.
        Assert.True(loHandler.Save());
        Assert.True(File.Exists(Path.Combine(msRoot, "temp", "EN.xml.new")));
        Assert.True(File.Exists(Path.Combine(msRoot, "temp", "User.xml.new")));

        // The system and branding .new files are copied into the app folder under the names
        // InitFramework is given.
        File.Copy(Path.Combine(msRoot, "temp", "SystemConfig.xml.new"), Path.Combine(msStartup, "SystemConfig.xml"));
        File.Copy(Path.Combine(msRoot, "temp", "BrandingConfig.xml.new"), Path.Combine(msStartup, "BrandingConfig.xml"));
        // With the key list not loaded, InitFramework stops at the key-list check, yet the
        // settings asserted below are already loaded by then.
        SetKeyListLoaded(false);
        var loLoaded = new Handler();
        InitFrameworkRefusal(loLoaded);

        Assert.Equal(Path.Combine(msRoot, "license"), loLoaded.SystemSettings.ApplicationLicenseDir);
        // After loading, the black list holds exactly one entry, although the test set none
        // itself.
        Assert.Single(loLoaded.SystemSettings.UserPathReferenceBlackList);
        Assert.Equal("Editor", loLoaded.BrandingSettings.ApplicationName);
        Assert.Equal(750, loLoaded.UserSettings.ValueChangeUpdateInterval);
        Assert.Equal("a.aet", loLoaded.DynamicSettings.RestoreStringValue("LastTemplate"));
        // Old recent-file lists are moved to the V2 list on load.
        Assert.Equal("old.aec", loLoaded.DynamicSettings.RecentFileListV2[0].Filename);
    }

    [Fact]
    public void InitFramework_RefusesWithoutKeyList_WithoutLicence_AndWithTwoLicences()
    {
        // The config files are written directly with XmlSerializer, so this test needs no Save.
        using (var loWriter = new StreamWriter(Path.Combine(msStartup, "SystemConfig.xml")))
            new XmlSerializer(typeof(SystemSettings)).Serialize(loWriter, NewSystemSettings());
        using (var loWriter = new StreamWriter(Path.Combine(msStartup, "BrandingConfig.xml")))
            new XmlSerializer(typeof(BrandingSettings)).Serialize(loWriter, new BrandingSettings());

        SetKeyListLoaded(false);
        AppFrameException loEx = InitFrameworkRefusal(new Handler());
        Assert.Equal("Ungültige Herstellerschlüssel-Liste!", loEx.Message);

        // From here the registry counts as loaded and the refusal moves on to the licence check;
        // the finally puts it back to not loaded for the other tests.
        SetKeyListLoaded(true);
        try
        {
            loEx = InitFrameworkRefusal(new Handler());
            Assert.Equal("Keine Anwendungslizenz gefunden!", loEx.Message);

            // Two .aeal files in the startup path give the 'more than one' refusal even though
            // both are empty, and no ApplicationLicense is set.
            File.WriteAllText(Path.Combine(msStartup, "a.aeal"), "");
            File.WriteAllText(Path.Combine(msStartup, "b.aeal"), "");
            loEx = InitFrameworkRefusal(new Handler());
            Assert.Equal("Mehr als eine Anwendungslizenz gefunden!", loEx.Message);
            Assert.Null(Handler.ApplicationLicense);
        }
        finally
        {
            SetKeyListLoaded(false);
        }
    }

    [Fact]
    public void IconHandler_FindsIconsByFileName_AndAMissingIconIsNullOrRefused()
    {
        Directory.CreateDirectory(Path.Combine(msStartup, "repository", "icons"));
        // A blank 24x24 PNG named container is the only icon in the folder.
        using (var loBlank = new Bitmap(24, 24))
            loBlank.Save(Path.Combine(msStartup, "repository", "icons", "container.png"), System.Drawing.Imaging.ImageFormat.Png);
        // The path as InitFramework joins it.
        var loIcons = new IconHandler(msStartup + @"\repository\icons");

        // The icon is found by file name in the size it was saved in. Asking get_Image for 16x16
        // or an unknown name gives null, while get_Icon throws for an unknown name.
        Assert.NotNull(loIcons.get_Icon("container", IconHandler.ImageSizes.Size24x24));
        Assert.Null(loIcons.get_Image("container", IconHandler.ImageSizes.Size16x16));
        Assert.Null(loIcons.get_Image("missing", IconHandler.ImageSizes.Size24x24));
        var loEx = Assert.Throws<AppFrameException>(() => loIcons.get_Icon("missing", IconHandler.ImageSizes.Size24x24));
        Assert.Equal("Icon 'missing' nicht gefunden!", loEx.Message);
    }

    [Fact]
    public void SmoothImage_FillsTheWholeImage()
    {
        Directory.CreateDirectory(Path.Combine(msStartup, "repository", "icons"));
        var loIcons = new IconHandler(msStartup + @"\repository\icons");
        using (var loSource = new Bitmap(10, 10))
        {
            using (Graphics loGraphics = Graphics.FromImage(loSource))
                loGraphics.Clear(Color.Red);
            // The source is cleared to opaque red, and the corner pixel of the smoothed image must
            // still be fully opaque.
            using (var loSmoothed = (Bitmap)loIcons.SmoothImage(loSource))
                Assert.Equal(255, loSmoothed.GetPixel(9, 9).A);
        }
    }

    [Fact]
    public void LanguageTexts_HaveTheirAtDefaults_AndUnknownKeysShowNoKey()
    {
        var loLanguage = new LanguageHandler();
        // No language file is loaded, so the built-in texts marked with '@' come back; an unknown
        // key gives 'NoKey:' followed by the key.
        Assert.Equal("@Anwendung", loLanguage.GetValueByString("Labels.T_Application"));
        Assert.Equal("@DE", loLanguage.GetValueByString("Specials.T_TemplateLanguage"));
        Assert.Equal("NoKey:Labels.T_Nothing", loLanguage.GetValueByString("Labels.T_Nothing"));
        Assert.Equal("@Anwendung", new MLDisplayNameAttribute("Labels.T_Application").DisplayName);
    }

    [Fact]
    public void NLogExtender_HandsApplicationEventsToTheCallback()
    {
        // A fresh, empty configuration, so no rules from earlier tests remain.
        LogManager.Configuration = new LoggingConfiguration();
        string lsReceived = null;
        new NLogExtender(poEvent => lsReceived = poEvent.FormattedMessage);

        // A plain Debug call leaves lsReceived null; only the ApplicationEventInfo logged next
        // reaches the callback, carrying its formatted message.
        LogManager.GetLogger("Test").Debug("plain");
        Assert.Null(lsReceived);
        LogManager.GetLogger("Test").Log(new NLogExtender.ApplicationEventInfo(LogLevel.Info, "Container gespeichert"));
        Assert.Equal("Container gespeichert", lsReceived);
    }
}
