/*
 * Loads, holds and saves the application's configuration and start-up state. InitFramework must
 * run first: it stores the start-up and config paths in static fields, reads the branding, system,
 * user and dynamic settings from XML, finds and loads the license, and can show a splash form. It
 * then builds the icon handler, language and feature settings and the wait cursor. Until it has
 * run, the instance settings objects and the path properties are null, and the list getters, Save
 * and UpdateFileAssociations depend on them. Save writes the user and dynamic settings back in
 * place and writes the other settings as ".xml.new" copies in the temp directory. The paths,
 * licenses, language, features, splash and progress form are static, so every instance shares
 * them.
 */
using System;
using System.Collections.Generic;
using RenviVik;
using DevComponents.DotNetBar;
using System.IO;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.ComponentModel;

// ***********************************************************************
// NLog configuration ...
// ***********************************************************************
using NLog;
using System.Diagnostics;
using PritaNex.GUI.Dialogs;

namespace PritaNex
{
        #region "Handler"
        /// <summary>
        /// Each instance keeps its own settings objects, but much of the state is static. Calling
        /// InitFramework on any instance therefore replaces the paths, licenses, language and
        /// feature settings seen by all instances.
        /// </summary>
        [Serializable]
        public class Handler
        {
                /// <summary>
                /// Used only for Debug checkpoints in InitFramework, one before each loading stage.
                /// The last checkpoint in the log shows which stage was running when start-up
                /// failed.
                /// </summary>
                readonly NLog.Logger moApplicationLogger = NLog.LogManager.GetLogger("Application.AppFrame.Handler");

                /// <summary>
                /// Neither InitFramework nor Save reads or writes this object, so each new Handler
                /// starts with a fresh one.
                /// </summary>
                public SessionSettings SessionSettings = new SessionSettings();

                /// <summary>
                /// The constructor does no work. UserSettings, SystemSettings, DynamicSettings and
                /// BrandingSettings stay null until InitFramework assigns them.
                /// </summary>
                public Handler()
                {
                }

                #region " Private Declarations "
                /// <summary>
                /// These are assigned only in InitFramework, and only after the start-up directory
                /// has been found to exist. The public getters below read them, so they return null
                /// before that call.
                /// </summary>
                private static string _ApplicationStartupPath;
                private static string _SystemConfigPath;
                private static string _BrandingConfigPath;

                #endregion

                #region " Private Static Declarations "
                /// <summary>
                /// Static and replaceable as a whole through CmdParameterList. Callers get the list
                /// itself, not a copy, so any change they make is seen everywhere.
                /// </summary>
                static List<string> _CmdParameterList = new List<string>();
                private static readonly AssemblyInfo _AssemblyInfo = new AssemblyInfo();
                #endregion

                #region " Public Declarations "
                /// <summary>
                /// Created in InitFramework only when pbShowSplash is true. CloseSplash disposes it
                /// but leaves the reference in this field.
                /// </summary>
                public static frmSplashScreen SplashForm;
                /// <summary>
                /// A single progress form shared by all callers. ShowProgress creates it on first
                /// use, NextProgressStep updates it, and CloseProgress disposes it and clears the
                /// field.
                /// </summary>
                private static FormProgressInfo _ProgressForm;
                /// <summary>
                /// InitFramework treats these differently. A failure to read the BrandingSettings
                /// or SystemSettings file ends start-up with an exception. For UserSettings and
                /// DynamicSettings, any read failure falls back to a new default object.
                /// </summary>
                public UserSettings UserSettings;
                public SystemSettings SystemSettings;
                public DynamicSettings DynamicSettings;
                public BrandingSettings BrandingSettings;
                public static SystemInfo SystemInfo = new SystemInfo();
                /// <summary>
                /// Starts as a default instance. InitFramework replaces it with the selected
                /// language file, or with a new default instance when that file is missing. Save
                /// writes it out as a ".xml.new" copy.
                /// </summary>
                public static LanguageHandler LanguageHandler = new LanguageHandler();
                public static FeatureSettings FeatureHandler = new FeatureSettings();
                /// <summary>
                /// Both license handlers are assigned by ReloadLicenseFile during InitFramework.
                /// The splash form reads ApplicationLicense, so the license must be loaded before
                /// the splash is shown.
                /// </summary>
                public static ApplicationLicenseHandler ApplicationLicense;
                public static BrandingLicenseHandler BrandingLicense;
                /// <summary>
                /// Built in InitFramework from the icons folder of the repository. InitFramework
                /// throws when that folder is missing, so after a successful start this field is
                /// never null.
                /// </summary>
                private static IconHandler _IconHandler;
                private static SoundHandler _SoundHandler;
                /// <summary>
                /// Created as the last step of InitFramework from the file Wait.ani in the start-up
                /// directory.
                /// </summary>
                public static WaitCursor CursorHandler;
                #endregion

                #region " Public Constants"
                /// <summary>
                /// Folder names below ApplicationStartupDir\SystemSettings.RepositorySubDir. For
                /// example, with start-up path C:\App and RepositorySubDir "repo", language files
                /// are read from C:\App\repo\languages.
                /// </summary>
                public const string RepositoryFeatureDir = "features";
                public const string RepositoryIconDir = "icons";
                public const string RepositorySoundDir = "sounds";
                public const string RepositoryLanguageDir = "languages";
                public const string RepositoryImageDir = "images";
                #endregion

                public static List<string> CmdParameterList
                {
                        get { return _CmdParameterList; }
                        set { _CmdParameterList = value; }
                }

                /// <summary>
                /// Browsable(false) hides these handler objects from a PropertyGrid. The path and
                /// version properties further down instead carry MLCategory, DisplayName and
                /// DefaultValue attributes for such a grid.
                /// </summary>
                [Browsable(false)]
                public static SoundHandler SoundHandler
                {
                        get { return _SoundHandler; }
                }

                /// <summary>
                /// An instance property over a static field, so every instance returns the same
                /// IconHandler.
                /// </summary>
                [Browsable(false)]
                public IconHandler IconHandler
                {
                        get { return _IconHandler; }
                }

                #region " Public Static Properties "
                #region " Assembly properties '0'"
                /// <summary>
                /// Read straight from the shared AssemblyInfo on each access; nothing is cached
                /// here.
                /// </summary>
                [MLCategory("Allgemein")]
                [DefaultValue("")]
                [DisplayName("Erstellungsdatum")]
                public static string BuildDate
                {
                        get { return _AssemblyInfo.BuildDate; }
                }
                #endregion
                #endregion
                #region " non static properties '1'"
                #region " Pathnames '1.0'"
                /// <summary>
                /// None of these properties has a setter, so ReadOnly(false) only affects how a
                /// property grid shows them. The values can change only through InitFramework.
                /// </summary>
                [MLCategory("Pfade")]
                [ReadOnly(false)]
                [DefaultValue("")]
                [DisplayName("Start-Verzeichnis")]
                public static string ApplicationStartupDir
                {
                        get { return _ApplicationStartupPath; }
                }

                [MLCategory("Pfade")]
                [ReadOnly(false)]
                [DefaultValue("")]
                [DisplayName("Konfigurationsdatei")]
                public static string SystemConfigPath
                {
                        get { return _SystemConfigPath; }
                }

                [MLCategory("Pfade")]
                [ReadOnly(false)]
                [DefaultValue("")]
                [DisplayName("branding-Datei")]
                public static string BrandingConfigPath
                {
                        get { return _BrandingConfigPath; }
                }
                #endregion

                #region " Version '1.1'"
                /// <summary>
                /// Like Company below, this passes the AssemblyInfo value through unchanged.
                /// </summary>
                public static string Copyright
                {
                        get { return _AssemblyInfo.Copyright; }
                }

                public static string Company
                {
                        get { return _AssemblyInfo.Company; }
                }

                [MLCategory("Allgemein")]
                [DefaultValue("1.0")]
                [ReadOnly(true)]
                [DisplayName("Version")]
                public static string AppVersion
                {
                        get
                        {
                                string sVersion = _AssemblyInfo.Version;
                                // Cuts at the last dot, so Version must contain at least one dot
                                // for Substring to receive a valid length.
                                sVersion = sVersion.Substring(0, sVersion.LastIndexOf("."));

                                // The three stages are checked in turn. Any other DevelopmentStage
                                // value adds no suffix, which leaves a plain number such as
                                // "2.5.3".
                                if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eAlpha)
                                {
                                        sVersion += " Alpha";
                                }
                                else if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eBeta)
                                {
                                        sVersion += " Beta";
                                }
                                else if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eReleaseCandidate)
                                {
                                        sVersion += " RC";
                                }

                                return sVersion;
                        }
                }

                public static string MajorAppVersion
                {
                        // Returns the first two dot-separated parts of AppVersion. For example,
                        // "2.5.3 Beta" splits into "2", "5" and "3 Beta", giving "2.5". AppVersion
                        // must still hold a dot, so the assembly version needs at least three
                        // parts.
                        get
                        {
                                string[] Tmp = AppVersion.Split('.');
                                return Tmp[0] + "." + Tmp[1];
                        }
                }
                #endregion


                #endregion

                #region " public list getter methods"
                /// <summary>
                /// Lists the names of the language files, without the ".xml" extension. These names
                /// are the values InitFramework accepts in UserSettings.LanguageFile, since it
                /// appends ".xml" when loading. Subfolders are not searched. A missing folder gives
                /// an empty list, and SystemSettings must already be loaded.
                /// </summary>
                public List<string> GetLanguageList()
                {
                        List<string> oRetVal = new List<string>();
                        if (Directory.Exists(Handler.ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryLanguageDir))
                        {
                                foreach (var oFile in Directory.GetFiles(Handler.ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryLanguageDir, "*.xml", SearchOption.TopDirectoryOnly))
                                {
                                        oRetVal.Add(Path.GetFileNameWithoutExtension(oFile));
                                }
                        }
                        return oRetVal;
                }
                //***********************************************************************************
                public List<string> GetStateList()
                {
                        // A fixed list of 17 entries: an empty first entry followed by the 16
                        // German federal states with their codes. Each call builds a new list, so
                        // callers may change it freely.
                        return new List<string>(new string[] { "", "Baden-Württemberg (BW)", "Bayern (BY)", "Berlin (BE)", "Brandenburg (BB)", "Hansestadt Bremen (HB)", "Hansestadt Hamburg (HH)",
                                        "Hessen (HE)","Mecklenburg-Vorpommern (MV)", "Niedersachsen (NI)", "Nordrhein-Westfalen (NW)","Rheinland-Pfalz (RP)", "Saarland (SL)", "Sachsen (SN)",
                                        "Sachsen-Anhalt (ST)", "Schleswig-Holstein (SH)", "Th\u00FCringen (TH)"});
                }
                //***********************************************************************************
                public List<string> GetFeaturesList()
                {
                        // Works like GetLanguageList, but for the features folder. The names it
                        // returns are the values InitFramework accepts in
                        // UserSettings.FeatureFile.
                        List<string> oRetVal = new List<string>();
                        if (Directory.Exists(Handler.ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryFeatureDir))
                        {
                                foreach (var oFile in Directory.GetFiles(Handler.ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryFeatureDir, "*.xml", SearchOption.TopDirectoryOnly))
                                {
                                        oRetVal.Add(Path.GetFileNameWithoutExtension(oFile));
                                }
                        }
                        return oRetVal;
                }
        #endregion

        /// <summary>
        /// Writes DynamicConfig.xml and UserConfig.xml over the files InitFramework reads from
        /// ResolvedUserDir. The system, branding, language and feature settings go to
        /// ResolvedApplicationTempDir as ".xml.new" files; this method does not replace the files
        /// they were loaded from. The writes happen in order and each exception is rethrown, so a
        /// failure leaves the earlier files written. It returns true only when every write
        /// succeeded.
        /// </summary>
        public bool Save()
                {
                        // Sets the current directory of the whole process to the start-up
                        // directory, just as InitFramework does.
                        Directory.SetCurrentDirectory(Handler.ApplicationStartupDir);
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(DynamicSettings));
                                // Passing false overwrites any existing file. UTF-8 matches the
                                // encoding that InitFramework uses to read the file back.
                                StreamWriter O = new StreamWriter(SystemSettings.ResolvedUserDir + @"\DynamicConfig.xml", false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, this.DynamicSettings);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(UserSettings));
                                StreamWriter O = new StreamWriter(SystemSettings.ResolvedUserDir + @"\UserConfig.xml", false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, this.UserSettings);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        // creates a temp-file
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(SystemSettings));
                                // Goes to the temp directory with a ".new" suffix. The file named
                                // by SystemConfigPath, which InitFramework reads, is left
                                // unchanged.
                                StreamWriter O = new StreamWriter(SystemSettings.ResolvedApplicationTempDir + @"\SystemConfig.xml.new", false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, this.SystemSettings);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        // creates a temp-file
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(BrandingSettings));
                                // Same pattern as the system settings: a ".new" copy in the temp
                                // directory, while BrandingConfigPath itself stays unchanged.
                                StreamWriter O = new StreamWriter(SystemSettings.ResolvedApplicationTempDir + @"\BrandingConfig.xml.new", false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, this.BrandingSettings);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        // creates a temp-file
                        Handler.SaveLanguage(Handler.LanguageHandler, SystemSettings.ResolvedApplicationTempDir + @"\" + UserSettings.LanguageFile + ".xml.new");
                        // The file names come from the current UserSettings. For example,
                        // LanguageFile "de" and FeatureFile "standard" give de.xml.new and
                        // standard.xml.new in the temp directory. Exceptions from either call
                        // propagate out of Save.
                        Handler.SaveFeatures(Handler.FeatureHandler, SystemSettings.ResolvedApplicationTempDir + @"\" + UserSettings.FeatureFile + ".xml.new");

                        return true;
                }

                /// <summary>
                /// Runs in three steps: prepare the vendor key registry, find exactly one .amal
                /// license file, then build the license handlers. Every failure becomes an
                /// exception, which aborts InitFramework because that method does not catch it.
                /// </summary>
                private void ReloadLicenseFile()
                {
                        // 1. Initialisiere Registry mit eingebetteter DLL-Liste ---
                        try
                        {
                                // Any failure in Initialize or EnsureLoaded becomes an
                                // AppFrameException that carries only the original message text,
                                // not the original exception.
                                RenviVik.Helper.PublicVendorKeyRegistry.Initialize(DLLCustomPart.AuditSuiteApplicationMasterKey, null);
                                RenviVik.Helper.PublicVendorKeyRegistry.EnsureLoaded();
                        }
                        catch (Exception ex)
                        {
                                throw new AppFrameException("Ungültige Herstellerschlüssel-Liste!", ex.Message);
                        }

                        // 2. Lizenzdatei im Startverzeichnis suchen ---
                        string licenseFile;
                        string[] files;

                        // Suche im ApplicationStartupDir
                        files = Directory.GetFiles(ApplicationStartupDir, "*.amal", SearchOption.TopDirectoryOnly);

                        // More than one .amal file in the start-up directory ends start-up with an
                        // error; only a single license file is accepted.
                        if (files.Length > 1)
                        {
                                throw new AppFrameException(
                                        "Mehr als eine Anwendungslizenz gefunden!",
                                        string.Format("Es darf nur eine Lizenzdatei mit der Dateiendung '.amal' in dem Verzeichnis '{0}' vorhanden sein.",
                                                ApplicationStartupDir));
                        }

                        // A license in the start-up directory takes precedence, and the license
                        // directory is then not searched at all.
                        if (files.Length > 0)
                        {
                                licenseFile = files[0];
                        }
                        else
                        {
                                // Falls keine Datei im Startverzeichnis, auch im AnwendungslizenzDir suchen
                                files = Directory.GetFiles(SystemSettings.ResolvedApplicationLicenseDir, "*.amal", SearchOption.TopDirectoryOnly);

                                // The license directory follows the same rule: more than one match
                                // is an error.
                                if (files.Length > 1)
                                {
                                        throw new AppFrameException(
                                                "Mehr als eine Anwendungslizenz gefunden!",
                                                string.Format("Es darf nur eine Lizenzdatei mit der Dateiendung '.amal' in dem Verzeichnis '{0}' vorhanden sein.",
                                                        SystemSettings.ResolvedApplicationLicenseDir));
                                }

                                if (files.Length > 0)
                                {
                                        licenseFile = files[0];
                                }
                                else
                                {
                                        // No license was found in either directory. The message
                                        // tells the user to copy one into the start-up directory,
                                        // even though the license directory was searched as well.
                                        throw new AppFrameException(
                                                "Keine Anwendungslizenz gefunden!",
                                                string.Format("Bitte kopieren Sie eine gültige Lizenzdatei mit der Dateiendung '.amal' in das Verzeichnis '{0}'.",
                                                        ApplicationStartupDir));
                                }
                        }

                        // 3. Lizenzdateien laden (Anwendung und Branding) ---
                        try
                        {
                                // The handler loads the chosen file.
                                ApplicationLicense = new ApplicationLicenseHandler(licenseFile);
                        }
                        catch (Exception ex)
                        {
                                // The error is rethrown as a plain Exception whose message is the
                                // original text plus the file path on a new line. Callers cannot
                                // tell the original exception type from it.
                                throw new Exception(ex.Message + Environment.NewLine + licenseFile);
                        }

                        // The branding license path is always branding.ambl in the start-up
                        // directory. This method does not check that the file exists before
                        // building the handler.
                        BrandingLicense = new BrandingLicenseHandler(ApplicationStartupDir + @"\branding.ambl");
                }

                /// <summary>
                /// Does nothing unless SystemSettings.RegisterApplicationFileExtension is set. It
                /// describes twelve file types, each with its extension, application name,
                /// localized display name and icon. Those twelve types are handled in two groups
                /// with different rules, shown below. Re-registering a type means Create if it is
                /// not registered yet, otherwise Remove and then Create.
                /// </summary>
                public void UpdateFileAssociations(IWin32Window poOwner, string psApplicationFileSwitch = "-F")
                {
                        if (SystemSettings.RegisterApplicationFileExtension)
                        {
                                var oText = Handler.LanguageHandler.AllText.Labels;

                                // Leading and trailing dots are stripped before one dot is added.
                                // For example, "amc", ".amc" and "..amc." all become ".amc". Each
                                // icon is read from the folder of the executable, which need not
                                // be the ApplicationStartupDir passed to InitFramework.
                                var oContainerFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.ApplicationsFileExtension.Trim(new char[]{'.'}),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Container),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\container.ico"
                                };
                                var oTemplateFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.TemplateFileExtension.Trim(new char[]{'.'}),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Template),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\template.ico"
                                };
                                var oBookingFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.BookingFileExtension.Trim(new char[]{'.'}),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Bookings),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\B.ico"
                                };
                                var oAccountsChartFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.AccountsChartFileExtension.Trim(new char[]{'.'}),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_AccountingCharts),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\K.ico"
                                };
                                var oPositionCalcFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.CalcFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_PositionCalculations),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\P.ico"
                                };
                                var oValueSetFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.ValueSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Dataset),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\valueset.ico"
                                };
                                var oNoteSetFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.NoteSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Notes),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\noteset.ico"
                                };
                                var oAdaptionNodesFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.AdaptionNodeSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_AdaptionNodes),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\adaptionset.ico"
                                };
                                var oAdaptionFlagsFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.AdaptionFlagSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_AdaptionFlags),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\flagset.ico"
                                };
                                var oPermissionsFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.PermissionSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_Permissions),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\permissionset.ico"
                                };
                                var oReferencesFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.ReferenceSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = string.Format("{0} - {1}", BrandingSettings.ApplicationName, oText.T_ExternalReferences),
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\referenceset.ico"
                                };
                                // Unlike the other types, the display name here is fixed German
                                // text rather than a localized label.
                                var oPredictionsFileInfo = new FileAssociationHandler()
                                {
                                        Extension = "." + BrandingSettings.PredictedEffortSetFileExtension.Trim(new char[] { '.' }),
                                        FullName = BrandingSettings.ApplicationName,
                                        ProperName = BrandingSettings.ApplicationName + " - Aufwandsschätzungen",
                                        IconPath = System.Windows.Forms.Application.StartupPath + @"\predictionset.ico"
                                };

                                // First group: booking, accounts chart and position calculation.
                                // If any of the three is not up to date, all three are
                                // re-registered without asking the user.
                                if (!oBookingFileInfo.IsUpToDate() || !oAccountsChartFileInfo.IsUpToDate() || !oPositionCalcFileInfo.IsUpToDate())
                                {
                                        if (!oBookingFileInfo.FileExtensionRegistered())
                                        {
                                                oBookingFileInfo.Create();
                                        }
                                        else
                                        {
                                                oBookingFileInfo.Remove();
                                                oBookingFileInfo.Create();
                                        }
                                        if (!oAccountsChartFileInfo.FileExtensionRegistered())
                                        {
                                                oAccountsChartFileInfo.Create();
                                        }
                                        else
                                        {
                                                oAccountsChartFileInfo.Remove();
                                                oAccountsChartFileInfo.Create();
                                        }
                                        if (!oPositionCalcFileInfo.FileExtensionRegistered())
                                        {
                                                oPositionCalcFileInfo.Create();
                                        }
                                        else
                                        {
                                                oPositionCalcFileInfo.Remove();
                                                oPositionCalcFileInfo.Create();
                                        }
                                }
                                // Second group: the other nine types. Each one is tested with "not
                                // up to date and not registered". One match re-registers all nine,
                                // but a type that is registered and merely outdated does not
                                // trigger this on its own.
                                if (!oContainerFileInfo.IsUpToDate() && !oContainerFileInfo.FileExtensionRegistered() ||
                                        !oTemplateFileInfo.IsUpToDate() && !oTemplateFileInfo.FileExtensionRegistered() ||
                                        !oValueSetFileInfo.IsUpToDate() && !oValueSetFileInfo.FileExtensionRegistered() ||
                                        !oNoteSetFileInfo.IsUpToDate() && !oNoteSetFileInfo.FileExtensionRegistered() ||
                                        !oAdaptionNodesFileInfo.IsUpToDate() && !oAdaptionNodesFileInfo.FileExtensionRegistered() ||
                                        !oAdaptionFlagsFileInfo.IsUpToDate() && !oAdaptionFlagsFileInfo.FileExtensionRegistered() ||
                                        !oPermissionsFileInfo.IsUpToDate() && !oPermissionsFileInfo.FileExtensionRegistered() ||
                                        !oReferencesFileInfo.IsUpToDate() && !oReferencesFileInfo.FileExtensionRegistered() ||
                                        !oPredictionsFileInfo.IsUpToDate() && !oPredictionsFileInfo.FileExtensionRegistered())
                                {
                                        bool bDoIt = true;
                                        // The user is asked only when ShowFileRegistrationQuestion
                                        // is set. Otherwise bDoIt stays true and registration goes
                                        // ahead without asking.
                                        if (SystemSettings.ShowFileRegistrationQuestion)
                                        {
                                                bDoIt = MessageBoxEx.Show(poOwner, "Die Dateiendungen sind nicht für diese Programmversion registriert. Möchten Sie die Dateiendungen jetzt registrieren?",
                                                        "dorvitec auditManager", MessageBoxButtons.YesNo) == DialogResult.Yes;
                                        }
                                        if (bDoIt)
                                        {
                                                // Runs only when the user agreed or was not asked.
                                                // All nine types are re-registered together,
                                                // whatever the state of each one.
                                                if (!oContainerFileInfo.FileExtensionRegistered())
                                                {
                                                        oContainerFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oContainerFileInfo.Remove();
                                                        oContainerFileInfo.Create();
                                                }
                                                if (!oTemplateFileInfo.FileExtensionRegistered())
                                                {
                                                        oTemplateFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oTemplateFileInfo.Remove();
                                                        oTemplateFileInfo.Create();
                                                }
                                                if (!oValueSetFileInfo.FileExtensionRegistered())
                                                {
                                                        oValueSetFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oValueSetFileInfo.Remove();
                                                        oValueSetFileInfo.Create();
                                                }
                                                if (!oNoteSetFileInfo.FileExtensionRegistered())
                                                {
                                                        oNoteSetFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oNoteSetFileInfo.Remove();
                                                        oNoteSetFileInfo.Create();
                                                }
                                                if (!oAdaptionNodesFileInfo.FileExtensionRegistered())
                                                {
                                                        oAdaptionNodesFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oAdaptionNodesFileInfo.Remove();
                                                        oAdaptionNodesFileInfo.Create();
                                                }
                                                if (!oAdaptionFlagsFileInfo.FileExtensionRegistered())
                                                {
                                                        oAdaptionFlagsFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oAdaptionFlagsFileInfo.Remove();
                                                        oAdaptionFlagsFileInfo.Create();
                                                }
                                                if (!oPermissionsFileInfo.FileExtensionRegistered())
                                                {
                                                        oPermissionsFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oPermissionsFileInfo.Remove();
                                                        oPermissionsFileInfo.Create();
                                                }
                                                if (!oReferencesFileInfo.FileExtensionRegistered())
                                                {
                                                        oReferencesFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oReferencesFileInfo.Remove();
                                                        oReferencesFileInfo.Create();
                                                }
                                                if (!oPredictionsFileInfo.FileExtensionRegistered())
                                                {
                                                        oPredictionsFileInfo.Create();
                                                }
                                                else
                                                {
                                                        oPredictionsFileInfo.Remove();
                                                        oPredictionsFileInfo.Create();
                                                }
                                        }
                                }
                        }
                }

                /// <summary>
                /// The order of the steps matters. Branding comes before system settings because
                /// CheckDirectories needs BrandingSettings.ApplicationName. System settings come
                /// before user and dynamic settings, whose files sit in ResolvedUserDir. The
                /// license comes before the splash, which shows its info string. It returns true on
                /// success and throws at the first step that fails.
                /// </summary>
                public bool InitFramework(string psApplicationStartupPath, string psSystemConfigPath, string psBrandingConfigPath, bool pbShowSplash)
                {
                        // check path
                        if (Directory.Exists(psApplicationStartupPath))
                        {
                                // Only the start-up directory is checked here. The two config
                                // paths are stored as given, and a missing file only fails later
                                // when StreamReader opens it.
                                _ApplicationStartupPath = psApplicationStartupPath;
                                _SystemConfigPath = psSystemConfigPath;
                                _BrandingConfigPath = psBrandingConfigPath;
                        }
                        else
                        {
                                throw new AppFrameException("Das Verzeichnis '" + psApplicationStartupPath + @"' konnte nicht gefunden werden!");
                        }
                        // Sets the process-wide current directory before the loading starts.
                        Directory.SetCurrentDirectory(Handler.ApplicationStartupDir);

                        moApplicationLogger.Debug("BeforeLoadBrandingconfig");
                        // load branding settings
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(BrandingSettings));
                                // A missing or unreadable file fails here and its exception passes
                                // out unchanged. Only a failure in Deserialize is rewrapped with
                                // the path appended.
                                StreamReader I = new StreamReader(BrandingConfigPath, System.Text.Encoding.UTF8);
                                try
                                {
                                        this.BrandingSettings = (BrandingSettings)Ser.Deserialize(I);
                                }
                                catch (Exception ex)
                                {
                                        throw new Exception(ex.Message + Environment.NewLine + BrandingConfigPath);
                                }
                                I.Close();
                                I.Dispose();
                                Ser = null;
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        moApplicationLogger.Debug("BeforeLoadSystemConfig");
                        // load system settings
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(SystemSettings));
                                StreamReader I = new StreamReader(SystemConfigPath, System.Text.Encoding.UTF8);
                                try
                                {
                                        this.SystemSettings = (SystemSettings)Ser.Deserialize(I);
                                }
                                catch (Exception ex)
                                {
                                        throw new Exception(ex.Message + Environment.NewLine + SystemConfigPath);
                                }
                                I.Close();
                                I.Dispose();
                                Ser = null;
                                // The first argument is passed as true. A false result stops
                                // start-up and names the system config file, so the user knows
                                // where to fix the path.
                                if (SystemSettings.CheckDirectories(true, BrandingSettings.ApplicationName) == false)
                                        throw new AppFrameException("Ein konfiguriertes Verzeichnis konnte nicht gefunden werden.", "Bitte überprüfen Sie die Datei '" + _SystemConfigPath + "'.");

                                // Graphics are loaded from the images folder of the repository.
                                // This must follow system settings because the folder depends on
                                // RepositorySubDir.
                                BrandingSettings.LoadGraphics(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryImageDir);
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        moApplicationLogger.Debug("BeforeLoadUserConfig");

                        // load user settings (dynamic files dir)
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(UserSettings));
                                // Any exception here falls back to a new UserSettings, whether the
                                // file is missing, unreadable or malformed. So a first start works
                                // without a user file.
                                StreamReader I = new StreamReader(SystemSettings.ResolvedUserDir + @"\UserConfig.xml", System.Text.Encoding.UTF8);
                                UserSettings = (UserSettings)Ser.Deserialize(I);
                                I.Close();
                                I.Dispose();
                                Ser = null;
                        }
                        catch (System.Exception)
                        {
                                UserSettings = new UserSettings();
                        }

                        // An empty file name, whether from defaults or a saved file, is replaced
                        // by the default from SystemSettings. The language and feature loading
                        // below relies on this.
                        if (string.IsNullOrEmpty(UserSettings.LanguageFile))
                        {
                                UserSettings.LanguageFile = SystemSettings.DefaultLanguageFile;
                        }

                        if (string.IsNullOrEmpty(UserSettings.FeatureFile))
                        {
                                UserSettings.FeatureFile = SystemSettings.DefaultFeatureFile;
                        }

                        moApplicationLogger.Debug("BeforeLoadDynamicConfig");

                        // load dynamic settings (dynamic files dir)
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(DynamicSettings));
                                // Same fallback as the user settings: any read failure leaves a
                                // new DynamicSettings.
                                StreamReader I = new StreamReader(SystemSettings.ResolvedUserDir + @"\DynamicConfig.xml", System.Text.Encoding.UTF8);
                                DynamicSettings = (DynamicSettings)Ser.Deserialize(I);
                                I.Close();
                                I.Dispose();
                                Ser = null;
                        }
                        catch (System.Exception)
                        {
                                DynamicSettings = new DynamicSettings();
                        }

                        // License loading must follow the system settings, because its fallback
                        // search uses ResolvedApplicationLicenseDir. It must also precede the
                        // splash, which reads ApplicationLicense.
                        moApplicationLogger.Debug("BeforeReloadLicenseFile");

                        // reload license file
                        ReloadLicenseFile();

                        if (pbShowSplash)
                        {
                                try
                                {
                                        // The splash gets the branding, the version text and the
                                        // license info from ApplicationLicense.
                                        SplashForm = new frmSplashScreen(BrandingSettings, "Version " + AppVersion, ApplicationLicense.GetLicenseInfoString);
                                        SplashForm.Show();
                                        // DoEvents lets the splash paint before the rest of the
                                        // loading keeps the UI thread busy.
                                        System.Windows.Forms.Application.DoEvents();
                                }
                                catch (System.Exception)
                                {
                                        throw;
                                }
                        }

                        moApplicationLogger.Debug("BeforeLoadIcons");

                        // Icons dynamisch nachladen
                        if (Directory.Exists(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryIconDir))
                        {
                                // Unlike language and features, the icons folder is required: a
                                // missing folder aborts start-up.
                                Handler._IconHandler = new IconHandler(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryIconDir);
                        }
                        else
                        {
                                throw new AppFrameException("Das Verzeichnis '" + ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryIconDir + "' konnte nicht gefunden werden!");
                        }

                        moApplicationLogger.Debug("BeforeLoadLanguage");

                        // lade die lokalisierungsvariable
                        if (File.Exists(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryLanguageDir + @"\" + UserSettings.LanguageFile + ".xml"))
                        {
                                // Loads the selected language only if its file exists. If the file
                                // exists but is malformed, LoadLanguage rethrows the error and
                                // start-up aborts.
                                Handler.LanguageHandler = Handler.LoadLanguage(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryLanguageDir + @"\" + UserSettings.LanguageFile + ".xml");
                        }
                        else
                        {
                                Handler.LanguageHandler = new LanguageHandler();
                        }

                        if (File.Exists(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryFeatureDir + @"\" + UserSettings.FeatureFile + ".xml"))
                        {
                                // Same rule as the language: a missing feature file gives default
                                // FeatureSettings, while a malformed file aborts start-up.
                                Handler.FeatureHandler = Handler.LoadFeatures(ApplicationStartupDir + @"\" + SystemSettings.RepositorySubDir + @"\" + RepositoryFeatureDir + @"\" + UserSettings.FeatureFile + ".xml");
                        }
                        else
                        {
                                Handler.FeatureHandler = new FeatureSettings();
                        }

                        CursorHandler = new WaitCursor(ApplicationStartupDir + "\\Wait.ani");

                        return true;
                }

                public string GetVersionInfoString()
                {
                        // Returns three lines, each ending in a newline, for example "Name",
                        // "Version=2.5.3 Beta" and "Build=..." followed by the build date.
                        // BrandingSettings must already be loaded.
                        return BrandingSettings.ApplicationName + Environment.NewLine +
                                "Version=" + AppVersion + Environment.NewLine +
                                "Build=" + BuildDate + Environment.NewLine;
                }

                #region " Static Methods "
                /// <summary>
                /// Writes the language settings to the given file, replacing any existing file, in
                /// UTF-8. It returns true, or passes on any exception; Save uses it for the
                /// ".xml.new" copy.
                /// </summary>
                private static bool SaveLanguage(LanguageHandler poMLHandler, string psFilename)
                {
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(LanguageHandler));
                                StreamWriter O = new StreamWriter(psFilename, false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, poMLHandler);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        return true;
                }

                /// <summary>
                /// Same pattern as SaveLanguage, but for FeatureSettings.
                /// </summary>
                private static bool SaveFeatures(FeatureSettings poFeatureHandler, string psFilename)
                {
                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(FeatureSettings));
                                StreamWriter O = new StreamWriter(psFilename, false, System.Text.Encoding.UTF8);
                                Ser.Serialize(O, poFeatureHandler);
                                O.Close();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        return true;
                }

                /// <summary>
                /// Reads and returns a LanguageHandler from the given file. A missing file or bad
                /// XML is rethrown to the caller; InitFramework checks that the file exists before
                /// calling.
                /// </summary>
                private static LanguageHandler LoadLanguage(string psFilename)
                {
                        LanguageHandler oRetVal;

                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(LanguageHandler));
                                StreamReader I = new StreamReader(psFilename, System.Text.Encoding.UTF8);
                                oRetVal = (LanguageHandler)Ser.Deserialize(I);
                                I.Close();
                                I.Dispose();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        return oRetVal;
                }

                /// <summary>
                /// The counterpart of LoadLanguage for FeatureSettings, with the same error
                /// behaviour.
                /// </summary>
                private static FeatureSettings LoadFeatures(string psFilename)
                {
                        FeatureSettings oRetVal;

                        try
                        {
                                XmlSerializer Ser = new XmlSerializer(typeof(FeatureSettings));
                                StreamReader I = new StreamReader(psFilename, System.Text.Encoding.UTF8);
                                oRetVal = (FeatureSettings)Ser.Deserialize(I);
                                I.Close();
                                I.Dispose();
                        }
                        catch (System.Exception)
                        {
                                throw;
                        }

                        return oRetVal;
                }

                /// <summary>
                /// Does nothing when no splash was created. Any exception during Dispose is
                /// swallowed, so closing the splash never stops the caller.
                /// </summary>
                public static void CloseSplash()
                {
                        try
                        {
                                if (SplashForm != null)
                                {
                                        SplashForm.Dispose();
                                }
                        }
                        catch
                        {
                        }
                }

                /// <summary>
                /// Reuses the shared form: the first call creates it, and later calls only update
                /// its texts and step count before showing it again. A piMaxSteps of 0 is passed on
                /// to the form as is.
                /// </summary>
                public static void ShowProgress(string psTitle, string psDetails, bool pbDelayed, int piMaxSteps = 0, IWin32Window poOwner = null)
                {
                        if (_ProgressForm == null)
                        {
                                _ProgressForm = new FormProgressInfo();
                        }
                        _ProgressForm.ProgressText = psTitle;
                        _ProgressForm.ProgressDetailText = psDetails;
                        _ProgressForm.ProgressSteps = piMaxSteps;
                        _ProgressForm.ShowProgress(poOwner);
                }

                /// <summary>
                /// Does nothing when no progress form is open, so callers may report steps whether
                /// or not ShowProgress ran.
                /// </summary>
                public static void NextProgressStep(string psDetails)
                {
                        if (_ProgressForm != null)
                        {
                                _ProgressForm.ProgressDetailText = psDetails;
                                _ProgressForm.NextProgressStep();
                        }
                }

                /// <summary>
                /// Shows an information message over the given owner, e.g. over the splash while
                /// the main window is not yet visible.
                /// </summary>
                public static void InfoMsgDialog(IWin32Window poOwner, string psMessage)
                {
                        // The caption comes from the localized labels, so LanguageHandler.AllText
                        // must be available when this is called.
                        MessageBoxEx.Show(poOwner, psMessage, LanguageHandler.AllText.Labels.T_Information, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                /// <summary>
                /// Completes the form, disposes it and clears the field, so the next ShowProgress
                /// creates a new form. Exceptions are swallowed, and the field is cleared only when
                /// both calls return normally.
                /// </summary>
                public static void CloseProgress()
                {
                        try
                        {
                                if (_ProgressForm != null)
                                {
                                        _ProgressForm.CompleteProgress();
                                }
                                if (_ProgressForm != null)
                                {
                                        _ProgressForm.Dispose();
                                }
                                _ProgressForm = null;
                        }
                        catch
                        {
                        }
                }
                #endregion
        }
        #endregion
}
