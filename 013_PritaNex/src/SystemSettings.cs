/*
 * Holds configured folder paths, web addresses and feature switches, and resolves each folder
 * setting to a real path. A leading "%startupdir%" is replaced by the application startup folder;
 * otherwise environment variables are expanded. CheckDirectories first sets the program-data
 * folder from the application name, then checks each resolved folder and can create the missing
 * ones.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using NLog;

namespace PritaNex
{

    [Serializable]
    public class SystemSettings
    {

        /// <summary>
        /// NLog logger for this class, used to trace each directory creation.
        /// </summary>
        readonly Logger moLogger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Only expands environment variables; unlike most Resolved properties, it does not replace
        /// a "%startupdir%" prefix.
        /// </summary>
        public string ResolvedApplicationReportDir => Environment.ExpandEnvironmentVariables(ApplicationReportDir);
        /// <summary>
        /// The prefix test lowercases the value, so both "%StartupDir%" and "%startupdir%" match,
        /// and the rest of the string is appended unchanged. Example: "%startupdir%\tool.exe" with
        /// startup folder C:\App gives "C:\App\tool.exe". The value must be longer than 12
        /// characters, so a bare "%startupdir%" goes to ExpandEnvironmentVariables instead.
        /// </summary>
        public string ResolvedRemoteSupport
        {
            get
            {
                if (RemoteSupport.Length > 12 && RemoteSupport.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + RemoteSupport.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(RemoteSupport);
                }
            }
        }

        /// <summary>
        /// Uses the same resolution as ResolvedRemoteSupport, applied to ApplicationTempDir; the
        /// folder properties below follow the same pattern.
        /// </summary>
        public string ResolvedApplicationTempDir
        {
            get
            {
                if (ApplicationTempDir.Length > 12 && ApplicationTempDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ApplicationTempDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ApplicationTempDir);
                }
            }
        }

        /// <summary>
        /// The default ApplicationTemplateDir begins with "%StartupDir%", so it resolves to
        /// repository\templates under the startup folder.
        /// </summary>
        public string ResolvedApplicationTemplatesDir
        {
            get
            {
                if (ApplicationTemplateDir.Length > 12 && ApplicationTemplateDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ApplicationTemplateDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ApplicationTemplateDir);
                }
            }
        }

        public string ResolvedCustomTemplatesDir
        {
            get
            {
                if (CustomTemplatesDir.Length > 12 && CustomTemplatesDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + CustomTemplatesDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(CustomTemplatesDir);
                }
            }
        }

        public string ResolvedApplicationDownloadDir
        {
            get
            {
                if (ApplicationDownloadDir.Length > 12 && ApplicationDownloadDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ApplicationDownloadDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ApplicationDownloadDir);
                }
            }
        }


        public string ResolvedApplicationLicenseDir
        {
            get
            {
                if (ApplicationLicenseDir.Length > 12 && ApplicationLicenseDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ApplicationLicenseDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ApplicationLicenseDir);
                }
            }
        }
        public string ResolvedApplicationLayoutDir
        {
            get
            {
                if (ApplicationLayoutDir.Length > 12 && ApplicationLayoutDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ApplicationLayoutDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ApplicationLayoutDir);
                }
            }
        }

        public string ResolvedUserDir
        {
            get
            {
                if (UserDir.Length > 12 && UserDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + UserDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(UserDir);
                }
            }
        }

        public string ResolvedContainerDir
        {
            get
            {
                if (ContainerDir.Length > 12 && ContainerDir.ToLower().Substring(0, 12) == "%startupdir%")
                {
                    return _StartupDir + ContainerDir.Substring(12);
                }
                else
                {
                    return Environment.ExpandEnvironmentVariables(ContainerDir);
                }
            }
        }
        /// <summary>
        /// Depends on _ProgramDataDir, which CheckDirectories rewrites from the application name;
        /// before that call, the field's default is used.
        /// </summary>
        public string ResolvedProgramDataDir => Environment.ExpandEnvironmentVariables(_ProgramDataDir);

        /// <summary>
        /// These folder settings are stored unresolved; the matching Resolved property turns each
        /// one into a usable path every time it is read.
        /// </summary>
        public string UserDir = @"%AppData%\dorvitec\Noname";
        public string ContainerDir = @"%UserProfile%\dorvitec\auditManager";
        public string ApplicationLicenseDir = @"%AppData%\dorvitec\Noname\License\Application";
        public string ApplicationTempDir = @"%AppData%\dorvitec\Noname\Temp";
        public string ApplicationDownloadDir = @"%AppData%\dorvitec\Noname\Downloads";
        public string ApplicationLayoutDir = @"%AppData%\dorvitec\auditManager\Layout";
        public string ApplicationTemplateDir = @"%StartupDir%\repository\templates";
        public string CustomTemplatesDir = @"%AppData%\dorvitec\auditManager\CustomTemplates";
        public string ApplicationScope = "dorvitec auditManager";
        public string ApplicationReportDir = @"%AppData%\dorvitec\auditManager\Reports";
        public string RepositorySubDir = "repository";
        public string UpdateBaseURL = "https://swupd.vendor.example/public/photon";
        public string SupportForumUrl = "https://support.product.example";
        public string GetProductURL = "https://www.vendor.example/public-management/product";
        public string DefaultLanguageFile = @"DE";
        public string DefaultFeatureFile = "User";
        public string DefaultLayoutFile = "Standard";
        public string ServerListenerPrefix = @"http://localhost:7771/auditServer/";
        public string RemoteSupport = @"%startupdir%\dorvitecTeamViewerQS.exe";
        public ushort RequestTimeout = 90; // Sek;
        public bool EnableWebfeatures = true;
        public int UseZipImplementation = 1;
        public bool UseSystemProxy = true;

        public bool ShowFileRegistrationQuestion = true;
        public bool RegisterApplicationFileExtension = false;
        public bool DetectTLS = true;
        /// <summary>
        /// Read once, at construction, from Application.StartupPath; every "%startupdir%"
        /// replacement uses this value.
        /// </summary>
        readonly string _StartupDir = Application.StartupPath;
        string _ProgramDataDir = @"%ProgramData%\dorvitec\auditSuite\auditManager";

        /// <summary>
        /// Returns true when every folder exists or has been created. Returns false when some
        /// folders are missing and pbCreateIfMissing is false, and in that case nothing is created.
        /// </summary>
        public bool CheckDirectories(bool pbCreateIfMissing, string psApplicationName)
        {
            var MissingDirs = new List<string>();
            // Set before any check, so ResolvedProgramDataDir reflects the new name from here on,
            // even when false is returned. Example: psApplicationName "Demo" makes Demo the last
            // folder of the path.
            _ProgramDataDir = @"%ProgramData%\dorvitec\auditSuite\" + psApplicationName;
            if (!Directory.Exists(ResolvedProgramDataDir))
                MissingDirs.Add(ResolvedProgramDataDir);
            if (!Directory.Exists(ResolvedUserDir))
                MissingDirs.Add(ResolvedUserDir);
            if (!Directory.Exists(ResolvedApplicationLayoutDir))
                MissingDirs.Add(ResolvedApplicationLayoutDir);
            if (!Directory.Exists(ResolvedApplicationLicenseDir))
                MissingDirs.Add(ResolvedApplicationLicenseDir);
            if (!Directory.Exists(ResolvedApplicationTempDir))
                MissingDirs.Add(ResolvedApplicationTempDir);
            if (!Directory.Exists(ResolvedApplicationDownloadDir))
                MissingDirs.Add(ResolvedApplicationDownloadDir);
            if (!Directory.Exists(ResolvedApplicationTemplatesDir))
                MissingDirs.Add(ResolvedApplicationTemplatesDir);
            if (!Directory.Exists(ResolvedCustomTemplatesDir))
                MissingDirs.Add(ResolvedCustomTemplatesDir);
            if (!Directory.Exists(ResolvedContainerDir))
                MissingDirs.Add(ResolvedContainerDir);
            if (!Directory.Exists(ResolvedApplicationReportDir))
                MissingDirs.Add(ResolvedApplicationReportDir);


            if (MissingDirs.Count > 0)
            {
                if (!pbCreateIfMissing)
                { 
                  return false;
                }
                else
                {
                    // Directory.CreateDirectory also creates missing parent folders and does
                    // nothing for an existing one. A folder listed twice, or already created as
                    // the parent of an earlier entry, therefore causes no error. An IO or
                    // permission failure propagates to the caller and leaves later folders
                    // uncreated.
                    foreach (string dir in MissingDirs)
                    {
                        moLogger.Trace("CreateDirectory :" + dir);
                        Directory.CreateDirectory(dir);
                    }

                }
            }

            return true;
        }
    }
}
