/*
 * Loads, holds and saves the application's configuration, and wires up licensing, icons, language,
 * features, the wait cursor and the splash and progress windows. InitFramework must run first: it
 * reads the system and branding XML files, which are required, then the user and dynamic XML
 * files, which fall back to new objects. It then loads licenses and repository resources and ends
 * by calling Save. Most later members read the SystemSettings and BrandingSettings it fills in,
 * and the rest read the static handlers it replaces. CleanupFramework removes per-instance temp
 * directories. The static style translators map between Word style names and display names, first
 * through the active system settings and then through the loaded language lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.IO;
using System.Windows.Forms;
using System.Drawing.Printing;
using System.ComponentModel;
using System.Resources;
using DevComponents.DotNetBar;
using TorroBex.GUI.Dialogs;
using NLog;


namespace TorroBex
{
    /// <summary>
    /// Central settings holder. The settings objects are instance fields, while the language,
    /// feature, license, icon, default-value, cursor, splash and progress objects live in static
    /// fields, so every Handler instance shares them.
    /// </summary>
    [Serializable]
    public class Handler
    {
        public enum EventScriptType
        {
            DataAccess,
            Empty
        }
        
        #region constants

        /// <summary>
        /// Names of subfolders below ApplicationStartupDir\SystemSettings.RepositorySubDir, where
        /// the language and feature XML files, the icons and the branding images are looked up.
        /// </summary>
        public const string RepositoryFeatureDir = "features";
        public const string RepositoryIconDir = "icons";
        public const string RepositorySoundDir = "sounds";
        public const string RepositoryLanguageDir = "languages";
        public const string RepositoryImageDir = "images";

        #endregion
        #region member variables

        private static string _ApplicationStartupPath = "";
        private static string _SystemConfigPath = "";
        private static string _ServerConfigPath = "";
        private static string _BrandingConfigPath = "";
        /// <summary>
        /// Shared by every Handler; the setter replaces the whole list rather than copying items
        /// into it.
        /// </summary>
        private static List<string> _CmdParameterList = new List<string>();
        private static AssemblyInfo _AssemblyInfo = new AssemblyInfo();

        NLog.Logger moLogger = LogManager.GetCurrentClassLogger();
        NLog.Logger moLoggerFregency = LogManager.GetLogger("Application.Frequency");
        #endregion


        #region public members

        public UserSettings            UserSettings = null;
        public SystemSettings          SystemSettings = null;
        /// <summary>
        /// Static copy of the SystemSettings read in InitFramework, so that the static style
        /// translators can reach it. It stays null until InitFramework has deserialized the system
        /// configuration, and the translators check for that null.
        /// </summary>
        private static SystemSettings _ActiveSystemSettings = null;
        public DynamicSettings         DynamicSettings = null;
        public SessionSettings         SessionSettings = new SessionSettings();
        public BrandingSettings        BrandingSettings = null;
        /// <summary>
        /// Starts as an empty handler and is replaced in InitFramework by the deserialized language
        /// file when one exists, so anything read before initialization sees the empty instance.
        /// </summary>
        public static LanguageHandler  LanguageHandler = new LanguageHandler();
        public static FeatureSettings  FeatureHandler = new FeatureSettings();
        /// <summary>
        /// Assigned by ReloadLicenseFiles; the splash screen in InitFramework reads its license
        /// info, so it must be set before the splash is created.
        /// </summary>
        public static ApplicationLicenseHandler ApplicationLicense = null;
        public static BrandingLicenseHandler BrandingLicense = null;

        private static IconHandler _IconHandler = null;
        private static DefaultValueHandler _DefaultValueHandler = null;
        public static WaitCursor       CursorHandler = null;

        private static frmSplashScreen _SpashForm = null;

        /// <summary>
        /// Each thread has its own copy, which starts as Guid.Empty on every thread, so each thread
        /// lazily gets its own ID in GetInstanceID.
        /// </summary>
        [ThreadStatic]
        private static Guid _InstanceID = Guid.Empty;

        /// <summary>
        /// Creates the calling thread's GUID on first use and returns that same value afterwards.
        /// Together with GetInstanceTempDir this gives one temp folder per thread and process.
        /// </summary>
        public static Guid GetInstanceID()
        {
            if(_InstanceID == Guid.Empty)
            {
                _InstanceID = Guid.NewGuid();
            }
            return _InstanceID;
        }

        /// <summary>
        /// Builds ResolvedApplicationTempDir + "\AE_" + the instance GUID in its default hyphenated
        /// form, for example "C:\Tmp\AE_1b4e28ba-2fa1-11d2-883f-0016d3cca427". The directory is
        /// created only when CreateOnMissing is true and it does not yet exist. It needs
        /// SystemSettings, so it can only be used after InitFramework.
        /// </summary>
        public string GetInstanceTempDir(bool CreateOnMissing = true)
        {
            string lRet = SystemSettings.ResolvedApplicationTempDir + "\\AE_" + GetInstanceID().ToString();
            if(CreateOnMissing && !Directory.Exists(lRet))
            {
                Directory.CreateDirectory(lRet);
            }
            return lRet;
        }

        public static List<string> CmdParameterList
        {
            get { return Handler._CmdParameterList; }
            set { Handler._CmdParameterList = value; }
        }
        /// <summary>
        /// Browsable(false) hides this from property grids; the value is the static handler set up
        /// in InitFramework, so it is null before then.
        /// </summary>
        [Browsable(false)]
        public DefaultValueHandler DefaultValueHandler
        {
            get {return Handler._DefaultValueHandler;}
        }

        [Browsable(false)]
        public IconHandler IconHandler
        {
            get {return Handler._IconHandler;}
        }

        #endregion

        #region properties
        //--- begin -- Properies --------

        // assembly infos


        [MLCategory("Allgemein")]
        [DefaultValue("")]
        [DisplayName("Erstellungsdatum")]
        public static string BuildDate
        {
            get
            {
                return _AssemblyInfo.BuildDate;
            }
        }

        // path settings

        [MLCategory("Pfade")]
        [ReadOnly(false)]
        [DefaultValue("")]
        [DisplayName("Start-Verzeichnis")]
        public static string ApplicationStartupDir
        {
            get
            {
                return _ApplicationStartupPath;
            }
        }

        [MLCategory("Pfade")]
        [ReadOnly(false)]
        [DefaultValue("")]
        [DisplayName("Konfigurationsdatei")]
        public static string SystemConfigPath
        {
            get
            {
                return _SystemConfigPath;
            }
        }
        [MLCategory("Pfade")]
        [ReadOnly(false)]
        [DefaultValue("")]
        [DisplayName("Serverkonfiguration")]
        public static string ServerConfigPath
        {
            get
            {
                return _ServerConfigPath;
            }
        }

        [MLCategory("Pfade")]
        [ReadOnly(false)]
        [DefaultValue("")]
        [DisplayName("branding-Datei")]
        public static string BrandingConfigPath
        {
            get
            {
                return _BrandingConfigPath;
            }
        }


        public static string Copyright
        {
            get
            {
                return _AssemblyInfo.Copyright;
            }
        }

        public static string Company
        {
            get
            {
                return _AssemblyInfo.Company;
            }
        }

        public static string AppVersionNumber
        {
            get
            {
                return _AssemblyInfo.Version;
            }
        }

        [MLCategory("Allgemein")]
        [DefaultValue("1.0")]
        [ReadOnly(true)]
        [DisplayName("Version")]
        public static string AppVersion
        {
            get
            {
                string version = _AssemblyInfo.Version;
                version = version.Substring(0, version.LastIndexOf("."));

                if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eAlpha)
                    version += " Alpha";
                else if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eBeta)
                    version += " Beta";
                else if (DLLCustomPart.DevelopmentStage == DLLCustomPart.DevelopmentStages.eReleaseCandidate)
                    version += " RC";

                return version;
            }
        }

        /// <summary>
        /// Splits the AppVersion text, stage suffix included, and keeps the first two parts. For
        /// example, "2.3.1 Beta" splits into "2", "3" and "1 Beta" and gives "2.3". This needs at
        /// least two parts after the trim done by AppVersion.
        /// </summary>
        public static string MajorAppVersion
        {
            get
            {
                string[] versions = AppVersion.Split('.');
                return versions[0] + "." + versions[1];
            }
        }

        /// <summary>
        /// Lists the language XML files in the repository language folder by file name without
        /// extension, for example "de.xml" gives "de". These are the values
        /// UserSettings.LanguageFile holds, and InitFramework appends ".xml" to them again. A
        /// missing folder gives an empty list, not null.
        /// </summary>
        public List<string> GetLanguageList()
        {
            List<string> oRet = null;
            oRet = new List<string>();

            if (Directory.Exists(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" + RepositoryLanguageDir))
            {
                foreach (string File in Directory.GetFiles(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" 
                                    + RepositoryLanguageDir, "*.xml", SearchOption.TopDirectoryOnly))
                {
                    oRet.Add(System.IO.Path.GetFileNameWithoutExtension(File));
                }
            }

            return oRet;
        }

        /// <summary>
        /// Same scheme as GetLanguageList for the features folder; the names match
        /// UserSettings.FeatureFile.
        /// </summary>
        public List<string> GetFeaturesList()
        {
            List<string> oRet = null;
            oRet = new List<string>();

            if (Directory.Exists(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" + RepositoryFeatureDir))
            {
                foreach (string File in Directory.GetFiles(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" 
                                    + RepositoryFeatureDir, "*.xml", SearchOption.TopDirectoryOnly))
                {
                    oRet.Add(System.IO.Path.GetFileNameWithoutExtension(File));
                }
            }

            return oRet;
        }


        /// <summary>
        /// Reads the named template from the repository's scripting folder as UTF-8 and replaces
        /// every "#FNAME#" marker with psFNAME. For example, a template containing "function
        /// #FNAME#()" and psFNAME "OnLoad" gives "function OnLoad()". A missing file raises an
        /// AppFrameException instead of returning null.
        /// </summary>
        public string GetEventFunctionTemplate(string psFNAME, string psEventFunctioinTemplateName)
        {
            string oRet = null;
            string lsPath = Handler.ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\scripting\\"
                        + psEventFunctioinTemplateName;

            if (File.Exists(lsPath))
            {
                oRet = File.ReadAllText(lsPath, System.Text.Encoding.UTF8);
                oRet = oRet.Replace("#FNAME#", psFNAME);
            }
            else
            {
                throw new AppFrameException("Datei '" + lsPath + "' konnte nicht gefunden werden.");
            }

            return oRet;
        }

        /// <summary>
        /// Writes all settings as UTF-8 XML. Dynamic and user settings overwrite DynamicConfig.xml
        /// and UserConfig.xml in the user directory. System, branding, language and feature
        /// settings go to ".xml.new" files in the application temp directory, so the files they
        /// were read from are left untouched here. A failure in any serialization step is rethrown,
        /// and later files are then not written.
        /// </summary>
        public bool Save()
        {
            string lsTempPath;
            // Makes relative paths resolve against the startup directory, as InitFramework does.
            Directory.SetCurrentDirectory(ApplicationStartupDir);

            #region save dynamic settings

            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(DynamicSettings));
                // Overwrites the file, since append is false. This is also how a user without a
                // DynamicConfig.xml gets one after the first InitFramework.
                StreamWriter dynSettingswriter = new StreamWriter(SystemSettings.ResolvedUserDir + "\\DynamicConfig.xml", false, System.Text.Encoding.UTF8);
                serializer.Serialize(dynSettingswriter, DynamicSettings);
                dynSettingswriter.Close();
            }
            catch (Exception e)
            {
                moLogger.Error(e);
                throw;
            }

            #endregion


            #region save user settings

            try
            {
                XmlSerializer serializerUserSettings = new XmlSerializer(typeof(UserSettings));
                StreamWriter userSettingsWriter = new StreamWriter(SystemSettings.ResolvedUserDir + "\\UserConfig.xml", false, System.Text.Encoding.UTF8);
                serializerUserSettings.Serialize(userSettingsWriter, UserSettings);
                userSettingsWriter.Close();
            }
            catch (Exception)
            {
                throw;
            }

            #endregion


            #region system settings

            try
            {
                XmlSerializer serializerSysSettings = new XmlSerializer(typeof(SystemSettings));
                // Written next to the temp folder with a ".new" suffix rather than back to
                // SystemConfigPath.
                StreamWriter sysSettingsWriter = new StreamWriter(SystemSettings.ResolvedApplicationTempDir + "\\SystemConfig.xml.new", false, System.Text.Encoding.UTF8);
                serializerSysSettings.Serialize(sysSettingsWriter, SystemSettings);
                sysSettingsWriter.Close();
            }
            catch (Exception)
            {
                throw;
            }

            #endregion


            #region branding settings

            try
            {
                XmlSerializer serializerBrSettings = new XmlSerializer(typeof(BrandingSettings));
                StreamWriter brSettingsWriter = new StreamWriter(SystemSettings.ResolvedApplicationTempDir + "\\BrandingConfig.xml.new", false, System.Text.Encoding.UTF8);
                serializerBrSettings.Serialize(brSettingsWriter, this.BrandingSettings);
                brSettingsWriter.Close();
            }
            catch (Exception)
            {
                throw;
            }

            #endregion

            // language file
            lsTempPath = SystemSettings.ResolvedApplicationTempDir + "\\" + UserSettings.LanguageFile + ".xml.new";
            // The temp file is named after the user's selected language and feature files, for
            // example "de.xml.new"; both helpers rethrow on failure.
            SaveLanguage(LanguageHandler, lsTempPath);

            // features file
            lsTempPath = SystemSettings.ResolvedApplicationTempDir + "\\" + UserSettings.FeatureFile + ".xml.new";
            SaveFeatures(FeatureHandler, lsTempPath);


            // Unlike the steps above, a failure here is only logged, so Save still reaches its
            // return of true. The history is written only when the user has enabled it and
            // InitFramework created the handler, with 4000 passed as the second argument.
            try
            {
                if(UserSettings.UseDefaultValueHistory && _DefaultValueHandler != null)
                {
                    // Default-Value History
                    _DefaultValueHandler.SaveToFile(SystemSettings.ResolvedApplicationTempDir + "\\defaults.txt", 4000);
                }
            }
            catch(Exception e)
            {
                moLogger.Error(e);
            }

            return true;
        }

        /// <summary>
        /// Initializes the vendor key registry, then picks exactly one application license file and
        /// builds ApplicationLicense and BrandingLicense from the files. A registry failure becomes
        /// an AppFrameException carrying the original message.
        /// </summary>
        private void ReloadLicenseFiles()
        {
            try
            {
                ValbeTo.Helper.PublicVendorKeyRegistry.Initialize(DLLCustomPart.AuditSuiteApplicationMasterKey, null);
                ValbeTo.Helper.PublicVendorKeyRegistry.EnsureLoaded();
            }
            catch(Exception ex)
            {
                throw new AppFrameException("Ungültige Herstellerschlüssel-Liste!", ex.Message);
            }

            string lsLicFilePath = "";
            string[] lsFileList;
            
#region load application license files
            // Lookup order: the startup directory first and, only if it has no .aeal file, the
            // configured license directory. More than one match in whichever folder is searched is
            // an error, and so is finding none in both.
            lsFileList = Directory.GetFiles(ApplicationStartupDir, "*.aeal", SearchOption.TopDirectoryOnly);

            if(lsFileList.Length > 1)
            {
                throw new AppFrameException("Mehr als eine Anwendungslizenz gefunden!",
                        "Es darf nur eine Lizenzdatei mit der Dateiendung '.aeal' in dem Verzeichnis '" 
                        + ApplicationStartupDir + "' vorhanden sein.");
            }
            else if(lsFileList.Length > 0)
            {
                lsLicFilePath = lsFileList[0];
            }
            else
            {
                lsFileList = Directory.GetFiles(SystemSettings.ResolvedApplicationLicenseDir, "*.aeal", SearchOption.TopDirectoryOnly);

                if(lsFileList.Length > 1)
                {
                    throw new AppFrameException("Mehr als eine Anwendungslizenz gefunden!",
                            "Es darf nur eine Lizenzdatei mit der Dateiendung '.aeal' in dem Verzeichnis '" 
                            + SystemSettings.ApplicationLicenseDir + "' vorhanden sein.");
                }
                else if(lsFileList.Length > 0)
                {
                    lsLicFilePath = lsFileList[0];
                }
                else
                {
                    throw new AppFrameException("Keine Anwendungslizenz gefunden!",
                            "Bitte kopieren Sie eine gültige Lizenzdatei mit der Dateiendung '.aeal' in das Verzeichnis '" 
                            + ApplicationStartupDir + "'.");                    
                }
            }

            try
            {
                // The constructor's failures are translated: a BindingException becomes a message
                // naming the current Windows user and the file, and anything else is rewrapped as
                // an AppFrameException with its message.
                Handler.ApplicationLicense = new ApplicationLicenseHandler(lsLicFilePath);
            }
            catch(BindingException)
            {
                
                // Thrown as a plain Exception, not an AppFrameException, so callers that catch
                // only AppFrameException will not handle this case.
                throw new Exception("Der Benutzername '" + Environment.UserName + "' konnte in der Lizenzdatei '" + lsLicFilePath + "' nicht gefunden werden");
            }
            catch(Exception ex)
            {
                throw new AppFrameException(ex.Message);
            }
#endregion


            // Always read from branding.aebl in the startup directory, with no fallback folder or
            // count check; any failure in the constructor propagates to InitFramework.
            Handler.BrandingLicense = new BrandingLicenseHandler(ApplicationStartupDir + "\\" + "branding.aebl");
        }


        /// <summary>
        /// Registers the nine file types named in BrandingSettings with the shell. It runs only
        /// when SystemSettings enables registration, and only when at least one type is not up to
        /// date. The parent form owns the optional confirmation box, and psApplicationFileSwitch is
        /// placed before the file path in the open command.
        /// </summary>
        public void UpdateFileAssociation(Form poParentForm, string psApplicationFileSwitch = "-F")
        {
            if(SystemSettings.RegisterApplicationFileExtension)
            {
                FileAssociationHandler containerHandler = new FileAssociationHandler();
                // Normalizes the configured extension so that both "aec" and ".aec" become ".aec".
                containerHandler.Extension  = "." + BrandingSettings.ApplicationsFileExtension.Trim('.');
                containerHandler.FullName   = BrandingSettings.ApplicationName;
                containerHandler.ProperName = BrandingSettings.ApplicationName + " - Container";
                containerHandler.IconPath   = Application.StartupPath + "\\container.ico";
                // The open command quotes both the executable path and the "%1" placeholder, for
                // example "C:\App\app.exe" -F "%1", so paths with spaces survive. Only the
                // container and template types get such a command here.
                containerHandler.AddCommand("open", "\"" + Application.ExecutablePath + "\" " + psApplicationFileSwitch + " \"%1\"");


                FileAssociationHandler templateHandler = new FileAssociationHandler();
                templateHandler.Extension  = "." + BrandingSettings.TemplateFileExtension.Trim('.');
                templateHandler.FullName   = BrandingSettings.ApplicationName;
                templateHandler.ProperName = BrandingSettings.ApplicationName + " - Vorlage";
                templateHandler.IconPath   = Application.StartupPath + "\\template.ico";
                templateHandler.AddCommand("open", "\"" + Application.ExecutablePath + "\" " + psApplicationFileSwitch +" \"%1\"");


                // The remaining seven types are set up with a name and icon but without an
                // AddCommand call.
                FileAssociationHandler valueSetHandler = new FileAssociationHandler();
                valueSetHandler.Extension  = "." + BrandingSettings.ValueSetFileExtension.Trim('.');
                valueSetHandler.FullName   = BrandingSettings.ApplicationName;
                valueSetHandler.ProperName = BrandingSettings.ApplicationName + " - Datenset";
                valueSetHandler.IconPath   = Application.StartupPath + "\\valueset.ico";
                
                
                FileAssociationHandler noteSetHandler = new FileAssociationHandler();
                noteSetHandler.Extension  = "." + BrandingSettings.NoteSetFileExtension.Trim('.');
                noteSetHandler.FullName   = BrandingSettings.ApplicationName;
                noteSetHandler.ProperName = BrandingSettings.ApplicationName + " - Notizen";
                noteSetHandler.IconPath   = Application.StartupPath + "\\noteset.ico";
                
                
                FileAssociationHandler nodeSetHandler = new FileAssociationHandler();
                nodeSetHandler.Extension  = "." + BrandingSettings.AdaptionNodeSetFileExtension.Trim('.');
                nodeSetHandler.FullName   = BrandingSettings.ApplicationName;
                nodeSetHandler.ProperName = BrandingSettings.ApplicationName + " - Abschnitte";
                nodeSetHandler.IconPath   = Application.StartupPath + "\\adaptionset.ico";
                
                
                FileAssociationHandler flagSetHandler = new FileAssociationHandler();
                flagSetHandler.Extension  = "." + BrandingSettings.AdaptionFlagSetFileExtension.Trim('.');
                flagSetHandler.FullName   = BrandingSettings.ApplicationName;
                flagSetHandler.ProperName = BrandingSettings.ApplicationName + " - Flags";
                flagSetHandler.IconPath   = Application.StartupPath + "\\flagset.ico";
                

                FileAssociationHandler refSetHandler = new FileAssociationHandler();
                refSetHandler.Extension  = "." + BrandingSettings.ReferenceSetFileExtension.Trim('.');
                refSetHandler.FullName   = BrandingSettings.ApplicationName;
                refSetHandler.ProperName = BrandingSettings.ApplicationName + " - Referenzen";
                refSetHandler.IconPath   = Application.StartupPath + "\\referenceset.ico";
                

                FileAssociationHandler prdSetHandler = new FileAssociationHandler();
                prdSetHandler.Extension  = "." + BrandingSettings.PredictionEffortSetFileExtension.Trim('.');
                prdSetHandler.FullName   = BrandingSettings.ApplicationName;
                prdSetHandler.ProperName = BrandingSettings.ApplicationName + " - Aufwandsschätzungen";
                prdSetHandler.IconPath   = Application.StartupPath + "\\predictionset.ico";
                

                FileAssociationHandler permSetHandler = new FileAssociationHandler();
                permSetHandler.Extension  = "." + BrandingSettings.PermissionSetFileExtension.Trim('.');
                permSetHandler.FullName   = BrandingSettings.ApplicationName;
                permSetHandler.ProperName = BrandingSettings.ApplicationName + " - Berechtigungen";
                permSetHandler.IconPath   = Application.StartupPath + "\\permissionset.ico";


                // The single | operator does not short-circuit, so IsUpToDate runs on all nine
                // handlers even after one has already returned false.
                if (!containerHandler.IsUpToDate() 
                        | !templateHandler.IsUpToDate() 
                        | !valueSetHandler.IsUpToDate()
                        | !noteSetHandler.IsUpToDate()
                        | !nodeSetHandler.IsUpToDate()
                        | !flagSetHandler.IsUpToDate()
                        | !refSetHandler.IsUpToDate()
                        | !permSetHandler.IsUpToDate()
                        | !prdSetHandler.IsUpToDate())
                {
                    bool lbRegisterFileExts = true;

                    // Without the question, registration proceeds silently; with it, only a Yes
                    // answer continues.
                    if(SystemSettings.ShowFileRegistrationQuestion)
                    {
                        lbRegisterFileExts = (MessageBoxEx.Show(poParentForm, "Die Dateiendungen für diese Anwendung sind nicht auf diese Programmversion registriert oder nicht mehr aktuell. Möchten Sie die Registrierung jetzt anpassen?", "dorvitec auditEditor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes);
                    }


                    if(lbRegisterFileExts)
                    {
                        #region update file containerHandler
                        // Every type is re-registered once the check above fails, including types
                        // that were already current. An existing registration is removed before
                        // Create, and an unregistered one is simply created.
                        if (!containerHandler.FileExtensionRegistered())
                        {
                            containerHandler.Create();
                        }
                        else
                        {
                            containerHandler.Remove();
                            containerHandler.Create();
                        }
                        #endregion
                        
                        #region update file templateHandler
                        if (!templateHandler.FileExtensionRegistered())
                        {
                            templateHandler.Create();
                        }
                        else
                        {
                            templateHandler.Remove();
                            templateHandler.Create();
                        }
                        #endregion


                        #region update file valueSetHandler
                        if (!valueSetHandler.FileExtensionRegistered())
                        {
                            valueSetHandler.Create();
                        }
                        else
                        {
                            valueSetHandler.Remove();
                            valueSetHandler.Create();
                        }
                        #endregion

                        #region update file noteSetHandler
                        if (!noteSetHandler.FileExtensionRegistered())
                        {
                            noteSetHandler.Create();
                        }
                        else
                        {
                            noteSetHandler.Remove();
                            noteSetHandler.Create();
                        }
                        #endregion

                        #region update file refSetHandler
                        if (!refSetHandler.FileExtensionRegistered())
                        {
                            refSetHandler.Create();
                        }
                        else
                        {
                            refSetHandler.Remove();
                            refSetHandler.Create();
                        }
                        #endregion


                        #region update file prdSetHandler
                        if (!prdSetHandler.FileExtensionRegistered())
                        {
                            prdSetHandler.Create();
                        }
                        else
                        {
                            prdSetHandler.Remove();
                            prdSetHandler.Create();
                        }
                        #endregion

                        #region update file nodeSetHandler
                        if (!nodeSetHandler.FileExtensionRegistered())
                        {
                            nodeSetHandler.Create();
                        }
                        else
                        {
                            nodeSetHandler.Remove();
                            nodeSetHandler.Create();
                        }
                        #endregion

                        #region update file flagSetHandler
                        if (!flagSetHandler.FileExtensionRegistered())
                        {
                            flagSetHandler.Create();
                        }
                        else
                        {
                            flagSetHandler.Remove();
                            flagSetHandler.Create();
                        }
                        #endregion
                        

                        #region update file permSetHandler
                        if (!permSetHandler.FileExtensionRegistered())
                        {
                            permSetHandler.Create();
                        }
                        else
                        {
                            permSetHandler.Remove();
                            permSetHandler.Create();
                        }
                        #endregion
                    }
                }
            }
        }

        /// <summary>
        /// Best-effort cleanup that swallows every exception. It deletes this thread's instance
        /// folder, then sweeps all AE_* folders in the application temp directory. The sweep first
        /// renames each folder to "..._remove" and then deletes every AE_*_remove folder, so a
        /// folder whose rename fails stays in place. Requires SystemSettings from InitFramework.
        /// </summary>
        public void CleanupFramework()
        {
            #region delete instance temp dir
            try
            {
                // Passes false so that computing the path does not recreate the folder that is
                // about to be deleted.
                if(Directory.Exists(GetInstanceTempDir(false)))
                    Directory.Delete(GetInstanceTempDir(false), true);
            }
            catch
            {
            }
            #endregion

            #region cleanup auditEditor temp-dir
            try
            {
                // The pattern also matches folders already ending in "_remove" from an earlier
                // run; renaming such a folder gives "..._remove_remove", which still matches the
                // delete pattern below.
                string[] lsTempDirs = Directory.GetDirectories(SystemSettings.ResolvedApplicationTempDir, "AE_*");
                
                foreach(string lsTempDir in lsTempDirs)
                {
                    try
                    {
                        if(Directory.Exists(lsTempDir))
                            Directory.Move(lsTempDir, lsTempDir + "_remove");
                    }
                    catch
                    {
                    }
                }

                // Only renamed folders are collected here, so a folder another process still
                // holds, whose rename threw, is skipped rather than deleted.
                lsTempDirs = Directory.GetDirectories(SystemSettings.ResolvedApplicationTempDir, "AE_*_remove");
                
                foreach(string lsTempDir in lsTempDirs)
                {
                    try
                    {
                        if(Directory.Exists(lsTempDir))
                            Directory.Delete(lsTempDir, true);
                    }
                    catch
                    {
                    }
                }

            }
            catch
            {
            }
            #endregion
        }

        /// <summary>
        /// Order matters: paths, then system settings, which most later steps read, then branding,
        /// user settings, dynamic settings and licenses. The splash, which needs the license, comes
        /// after these, followed by default values, icons, language, features and the cursor, and
        /// finally Save. System settings, branding, licenses and icons are mandatory and throw on
        /// failure. User and dynamic settings fall back to new objects, and language and features
        /// to empty handlers.
        /// </summary>
        public bool InitFramework(string psApplicationStartupPath, string psSystemConfigPath, string psBrandingConfigPath, bool pbShowSplash)
        {
            #region init application paths
            // The three paths are stored only when the startup folder exists; the two config paths
            // are not checked here, and a missing file surfaces when its StreamReader is opened
            // below.
            if(Directory.Exists(psApplicationStartupPath))
            {
                _ApplicationStartupPath = psApplicationStartupPath;
                _SystemConfigPath = psSystemConfigPath;
                _BrandingConfigPath = psBrandingConfigPath;
            }
            else
            {
                throw new AppFrameException("Verzeichnis '" + psApplicationStartupPath + "' konnte nicht gefunden werden!");
            }

            //Set the current directory to Application StartUp directory
            Directory.SetCurrentDirectory(ApplicationStartupDir);

            #endregion

            #region Get and init system configuration object
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(SystemSettings));
                StreamReader reader = new StreamReader(SystemConfigPath, Encoding.UTF8);
                try
                {
                    // create SettingsHandler
                    SystemSettings = (SystemSettings)serializer.Deserialize(reader);
                    // Keeps the static copy used by the style translators in step with the
                    // instance field.
                    _ActiveSystemSettings = SystemSettings;
                }
                finally
                {
                    // close StreamReader
                    reader.Close();
                    reader.Dispose();
                    serializer = null;
                }

                // CheckDirectories(true) must succeed or initialization stops with an error that
                // points at the system config file.
                if(!SystemSettings.CheckDirectories(true))
                {
                    throw new AppFrameException("Ein konfiguriertes Verzeichnis konnte nicht gefunden werden.", "Bitte überprüfen Sie die Datei '" + SystemConfigPath + "'.");
                }

                // initialise path reference blacklist 
                if(SystemSettings.UserPathReferenceBlackList == null || SystemSettings.UserPathReferenceBlackList.Count == 0)
                {
                    // Supplies a default only when the list is missing or empty. The default regex
                    // matches a dot, one of the listed executable, script, web or config
                    // extensions, and then whitespace, a line break or the end of the text.
                    SystemSettings.UserPathReferenceBlackList = new List<string>();
                    SystemSettings.UserPathReferenceBlackList.Add(@"\.(exe|com|bat|cmd|vbs|jar|js|dll|reg|htm|html|css|msc|hta|pif|sfc|scr|ini|config|manifest)([\n\r\s]|$)");
                }
            }
            catch(Exception)
            {
                throw;
            }
            #endregion

            #region Get and init branding configuration object
            try
            {
                XmlSerializer serializerBrSettings = new XmlSerializer(typeof(BrandingSettings));
                StreamReader readerBrSettings = new StreamReader(BrandingConfigPath, Encoding.UTF8);
                try
                {
                    // create SettingsHandler
                    BrandingSettings = (BrandingSettings)serializerBrSettings.Deserialize(readerBrSettings);
                }
                finally
                {
                    // close StreamReader
                    readerBrSettings.Close();
                    readerBrSettings.Dispose();
                    serializerBrSettings = null;
                }
                #region load graphic resources

                    // Branding images come from the repository images folder, so this step depends
                    // on SystemSettings.RepositorySubDir having been loaded first.
                    this.BrandingSettings.LoadGraphics(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" + RepositoryImageDir);

                #endregion
            }
            catch(Exception)
            {
                throw;
            }
            #endregion

            #region Get user settings
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(UserSettings));
                StreamReader reader = new StreamReader(SystemSettings.ResolvedUserDir + "\\UserConfig.xml", Encoding.UTF8);
                try
                {
                    // create SettingsHandler
                    UserSettings = (UserSettings)serializer.Deserialize(reader);
                }
                finally
                {
                    // close StreamReader
                    reader.Close();
                    reader.Dispose();

                }
                serializer = null;
            }
            catch (Exception)
            {
                // Any failure to read UserConfig.xml, including a missing file, silently yields
                // default user settings; Save later writes them back.
                UserSettings = new UserSettings();
            }


            // Empty or null language and feature selections fall back to the system defaults.
            // These names are later used without extension to build the ".xml" paths below.
            if(string.IsNullOrEmpty(UserSettings.LanguageFile))
            {
                UserSettings.LanguageFile = SystemSettings.DefaultLanguageFile;
            }

            if(string.IsNullOrEmpty(UserSettings.FeatureFile))
            {
                UserSettings.FeatureFile = SystemSettings.DefaultFeatureFile;
            }

            #endregion


            #region Get dynamic settings
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(DynamicSettings));
                StreamReader reader = new StreamReader(SystemSettings.ResolvedUserDir + "\\DynamicConfig.xml", Encoding.UTF8);
                try
                {
                    // create SettingsHandler
                    DynamicSettings = (DynamicSettings)serializer.Deserialize(reader);

                    // Runs right after deserialization, so every loaded DynamicSettings passes
                    // through the conversion; a failure here also falls into the catch and
                    // replaces the loaded object with a new one.
                    DynamicSettings.ConvertRecentFileListToV2();
                }
                finally
                {
                    // close StreamReader
                    reader.Close();
                    reader.Dispose();

                }
                serializer = null;

                
            }
            catch (Exception)
            {
                // A missing or unreadable DynamicConfig.xml gives a fresh DynamicSettings object;
                // the error is not logged.
                DynamicSettings = new DynamicSettings();
            }



            #endregion

            // Anwendungslizenz laden
            ReloadLicenseFiles();


            // The splash needs ApplicationLicense, which is why it is created only after
            // ReloadLicenseFiles.
            if (pbShowSplash)
            {
                try
                {
                    _SpashForm = new frmSplashScreen(BrandingSettings, "Version " + AppVersion, Handler.ApplicationLicense.GetLicenseInfoString);
                    _SpashForm.Show();
                    // Processes pending window messages so the splash paints before the remaining,
                    // possibly slow, steps continue on this thread.
                    Application.DoEvents();
                }
                catch (Exception)
                {
                    throw;
                }
            }

            #region Init Default-Value-Handler

            try
            {
                // The handler is always created, so IconHandler-style null checks are not needed
                // for it later. The history file is loaded only when the user enabled it, and load
                // failures are only logged.
                Handler._DefaultValueHandler = new DefaultValueHandler();

                if(UserSettings.UseDefaultValueHistory && File.Exists(SystemSettings.ResolvedApplicationTempDir + "\\defaults.txt"))
                {
                    _DefaultValueHandler.LoadFromFile(SystemSettings.ResolvedApplicationTempDir + "\\defaults.txt");
                }
            }
            catch(Exception ex)
            {
                moLogger.Error(ex);
            }
            #endregion


            #region Get icons
            // Icons are mandatory: a missing icon folder aborts initialization with an
            // AppFrameException.
            if (Directory.Exists(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" + RepositoryIconDir))
            {
                _IconHandler = new IconHandler(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" + RepositoryIconDir);
            }
            else
            {
                throw new AppFrameException("Das Verzeichnis '" + ApplicationStartupDir + "\\" 
                        + SystemSettings.RepositorySubDir + "\\" + RepositoryIconDir + "' konnte nicht gefunden werden!");
            }
            #endregion

            #region Init language handling

                #region Get used language
                // A missing language file does not fail initialization; an empty LanguageHandler
                // is used instead, and the style translators then fall back to returning their
                // input.
                if (File.Exists(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" 
                        + RepositoryLanguageDir + "\\" + UserSettings.LanguageFile + ".xml"))
                {
                    LanguageHandler = Handler.LoadLanguage(ApplicationStartupDir 
                        + "\\" + SystemSettings.RepositorySubDir + "\\" 
                        + RepositoryLanguageDir + "\\" + UserSettings.LanguageFile + ".xml");
                }
                else
                {
                    LanguageHandler = new LanguageHandler();
                }
                #endregion
            #endregion


            #region Init fearutre handling

                #region Get Features
                // Same rule for features: a missing file gives an empty FeatureSettings, but a
                // file that exists and fails to deserialize throws.
                if (File.Exists(ApplicationStartupDir + "\\" + SystemSettings.RepositorySubDir + "\\" 
                        + RepositoryFeatureDir + "\\" + UserSettings.FeatureFile + ".xml"))
                {
                    FeatureHandler = Handler.LoadFeatures(ApplicationStartupDir 
                            + "\\" + SystemSettings.RepositorySubDir + "\\" 
                            + RepositoryFeatureDir + "\\" + UserSettings.FeatureFile + ".xml");
                }
                else
                {
                    FeatureHandler = new FeatureSettings();
                }
                #endregion
            #endregion


            #region Init cursor handling

            // The animated cursor file is expected directly in the startup folder.
            CursorHandler  = new WaitCursor(ApplicationStartupDir + "\\Wait.ani");

            #endregion
            
            
            // save some initial stuff
            Save();

            // set initial container directory
            this.SessionSettings.OpenAndSaveContainerInitialDirectory = SystemSettings.ResolvedContainerDir;

            // Reached only if no step threw. By then Save has written the current settings, and
            // the session's container dialog starts in the configured container folder.
            return true;
        }

        /// <summary>
        /// Builds three newline-terminated lines, for example "MyApp\nVersion=2.3.1
        /// Beta\nBuild=..." ; needs BrandingSettings, so it is valid only after InitFramework.
        /// </summary>
        public string GetVersionInfoString()
        {
            string version = "";

            version = "";
            version = version + BrandingSettings.ApplicationName + "\n";

            version = version + "Version=" + AppVersion + "\n";
            version = version + "Build=" + BuildDate + "\n";
            
            return version;

        }

        #endregion


        #region private methods

        /// <summary>
        /// Serializes the language handler as UTF-8 XML, overwriting psFilename. It returns true on
        /// success and otherwise rethrows, so it never returns false.
        /// </summary>
        private static bool SaveLanguage(LanguageHandler poMLHandler, string psFilename)
        {
            bool lbRet = false;
            lbRet = false;
            
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(LanguageHandler));
                StreamWriter languagesWriter = new StreamWriter(psFilename, false, System.Text.Encoding.UTF8);
                serializer.Serialize(languagesWriter, poMLHandler);
                languagesWriter.Close();
                lbRet = true;
            }
            catch (Exception)
            {
                throw;
            }
            
            return lbRet;
        }

        /// <summary>
        /// Same pattern as SaveLanguage for feature settings.
        /// </summary>
        private static bool SaveFeatures(FeatureSettings poFeatureHandler, string psFilename)
        {
            bool lbRet = false;
            lbRet = false;
            
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(FeatureSettings));
                StreamWriter featuresWriter = new StreamWriter(psFilename, false, System.Text.Encoding.UTF8);
                serializer.Serialize(featuresWriter, poFeatureHandler);
                featuresWriter.Close();
                lbRet = true;
            }
            catch (Exception)
            {
                throw;
            }
            
            return lbRet;
        }

        /// <summary>
        /// Deserializes a language file as UTF-8. Errors, including a missing file, propagate to
        /// the caller; InitFramework checks File.Exists before calling.
        /// </summary>
        private static LanguageHandler LoadLanguage(string psFilename)
        {
            LanguageHandler oRet = null;
            oRet = null;

            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(LanguageHandler));
                StreamReader reader = new StreamReader(psFilename, Encoding.UTF8);
                oRet = (LanguageHandler)serializer.Deserialize(reader);
                reader.Close();
                reader.Dispose();
            }
            catch (Exception)
            {
                throw;
            }
            
            return oRet;
        }

        /// <summary>
        /// Same pattern as LoadLanguage for feature settings.
        /// </summary>
        private static FeatureSettings LoadFeatures(string psFilename)
        {
            FeatureSettings oRet = null;
            oRet = null;

            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(FeatureSettings));
                StreamReader reader = new StreamReader(psFilename, Encoding.UTF8);
                oRet = (FeatureSettings)serializer.Deserialize(reader);
                reader.Close();
                reader.Dispose();
            }
            catch (Exception)
            {
                throw;
            }
            
            return oRet;
        }


        #endregion
        
        
        #region static public members

        /// <summary>
        /// Disposes the splash created by InitFramework, if any; errors are ignored, and the field
        /// keeps its reference.
        /// </summary>
        public static void CloseSplash()
        {
            try
            {
                if(_SpashForm != null)
                    _SpashForm.Dispose();
            }
            catch
            {
            }
        }


        /// <summary>
        /// One progress window is shared by all callers; it is created on demand and dropped again
        /// in CloseProgress.
        /// </summary>
        private static FormProgressInfo _ProgressForm = null;

        /// <summary>
        /// Reuses an existing progress window, so poOwner takes effect only when the window is
        /// first created. Title, details and step count are overwritten on each call, and 0 is
        /// passed as the step count when no maximum is given.
        /// </summary>
        public static void ShowProgress(Form poOwner, string psTitle, string psDetails, bool pbDelayed, int piMaxSteps = 0)
        {
            if(_ProgressForm == null)
                _ProgressForm = new FormProgressInfo(poOwner);

            _ProgressForm.ProgressText = psTitle;
            _ProgressForm.ProgressDetailText = psDetails;
            _ProgressForm.ProgressSteps = piMaxSteps;
            _ProgressForm.ShowProgress();
        }

        /// <summary>
        /// Does nothing when no progress window is open, so it is harmless to call after
        /// CloseProgress.
        /// </summary>
        public static void NextProgressStep(string psDetails)
        {
            if(_ProgressForm != null)
            {
                _ProgressForm.ProgressDetailText = psDetails;
                _ProgressForm.NextProgressStep();
            }
        }

        /// <summary>
        /// Completes and disposes the window, then clears the field so the next ShowProgress builds
        /// a new one; all errors are swallowed.
        /// </summary>
        public static void CloseProgress()
        {
            try
            {
                if(_ProgressForm != null)
                {
                    _ProgressForm.CompleteProgress();
                    
                }
                if(_ProgressForm != null)
                    _ProgressForm.Dispose();

                _ProgressForm = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Finds an NLog target by name, ignoring case, and returns its fixed file name text. It
        /// returns an empty string when no target has that name. The name must refer to a file
        /// target, because the match is cast to FileTarget and its FileName to SimpleLayout.
        /// </summary>
        public static string GetNLogFilename(string psTargetName)
        {
            string lsRet = null;
            
            lsRet = "";


            NLog.Targets.FileTarget lTarget = 
                    (NLog.Targets.FileTarget)LogManager.Configuration.AllTargets.Where(name => name.Name.ToUpper() == psTargetName.ToUpper()).FirstOrDefault();

            if(lTarget != null)
                lsRet = ((NLog.Layouts.SimpleLayout)lTarget.FileName).FixedText;

            return lsRet;
        }

        
        /// <summary>
        /// Maps a Word paragraph style name to its display name. A null name gives null. Otherwise
        /// a display name from the active system settings takes precedence, and only then are the
        /// language file's parallel lists searched, returning the input unchanged if no entry
        /// matches.
        /// </summary>
        public static string WordToDisplayStyleTranslator(string psWordStyleName)
        {
            if(psWordStyleName == null)
                return null;

            string resolvedPath = null;
            // Before InitFramework has loaded the system settings, this lookup is skipped and only
            // the language lists apply.
            if(_ActiveSystemSettings != null
               && _ActiveSystemSettings.TryGetFormatDisplayName(psWordStyleName, out resolvedPath))
            {
                return resolvedPath;
            }

            // Searches the Word-name list and returns the display name at the same index.
            return TranslateByLists(
                    psWordStyleName,
                    LanguageHandler.AllText.WordStyleTranslation.T_WordStyleNames,
                    LanguageHandler.AllText.WordStyleTranslation.T_DisplayStyleNames);
        }

        /// <summary>
        /// translate a given display to a word template style
        /// returns the given input if there is no translation
        /// </summary>
        /// <param name="psDisplayStyleName">contains the display style name</param>
        /// <returns>contains the resolved word template name</returns>
        public static  string DisplayToWordStyleTranslator(string psDisplayStyleName)
        {
            if(psDisplayStyleName == null)
                return null;

            string resolvedPath = null;
            if(_ActiveSystemSettings != null
               && _ActiveSystemSettings.TryGetFormatID(psDisplayStyleName, out resolvedPath))
            {
                return resolvedPath;
            }

            return TranslateByLists(
                    psDisplayStyleName,
                    LanguageHandler.AllText.WordStyleTranslation.T_DisplayStyleNames,
                    LanguageHandler.AllText.WordStyleTranslation.T_WordStyleNames);
        }

        /// <summary>
        /// translate a given word character template style to a display word style
        /// returns the given input if there is no translation
        /// </summary>
        /// <param name="psWordStyleName">contains the WordStyle name</param>
        /// <returns>contains the resolved display style</returns>
        public static string CharWordToDisplayStyleTranslator(string psWordStyleName)
        {
            if(psWordStyleName == null)
                return null;

            // Uses the same system-settings lookup as the paragraph variant; only the fallback
            // lists differ, here the character style lists.
            string resolvedPath = null;
            if(_ActiveSystemSettings != null
               && _ActiveSystemSettings.TryGetFormatDisplayName(psWordStyleName, out resolvedPath))
            {
                return resolvedPath;
            }

            return TranslateByLists(
                    psWordStyleName,
                    LanguageHandler.AllText.CharWordStyleTranslation.T_CharWordStyleNames,
                    LanguageHandler.AllText.CharWordStyleTranslation.T_CharDisplayStyleNames);
        }

        /// <summary>
        /// Mirror of CharWordToDisplayStyleTranslator: a format ID from the system settings wins,
        /// and otherwise the character display-name list is searched and the Word name at the same
        /// index is returned.
        /// </summary>
        public static  string CharDisplayToWordStyleTranslator(string psDisplayStyleName)
        {
            if(psDisplayStyleName == null)
                return null;

            string resolvedPath = null;
            if(_ActiveSystemSettings != null
               && _ActiveSystemSettings.TryGetFormatID(psDisplayStyleName, out resolvedPath))
            {
                return resolvedPath;
            }

            return TranslateByLists(
                    psDisplayStyleName,
                    LanguageHandler.AllText.CharWordStyleTranslation.T_CharDisplayStyleNames,
                    LanguageHandler.AllText.CharWordStyleTranslation.T_CharWordStyleNames);
        }

        /// <summary>
        /// Looks up psInput in poFrom and returns the entry at the same index in poTo. For example,
        /// with poFrom ["Normal", "Title"], poTo ["Body", "Headline"] and input " title ", the
        /// trimmed lower-case "title" matches index 1 and gives "Headline". Null lists or no match
        /// return the input unchanged. psInput must not be null; the public callers check that.
        /// </summary>
        private static string TranslateByLists(string psInput, List<string> poFrom, List<string> poTo)
        {
            if(poFrom == null || poTo == null)
                return psInput;

            // Both sides are trimmed and lower-cased, so the comparison ignores case and
            // surrounding spaces, while the returned value keeps the spelling from poTo.
            string lsINPUT = psInput.Trim().ToLower();
            // Only indexes present in both lists are checked, so extra entries in the longer list
            // are never matched, and the first match wins when a name occurs twice.
            for(int i = 0; i < poFrom.Count && i < poTo.Count; i++)
            {
                if(poFrom[i] != null && poFrom[i].Trim().ToLower().Equals(lsINPUT))
                    return poTo[i];
            }

            return psInput;
        }

        #endregion
    }
}
