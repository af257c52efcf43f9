/*
 * Holds the application's settings as public fields with defaults, in a shape XmlSerializer can
 * read and write. Directory fields keep environment-variable placeholders. The Resolved…
 * properties expand them on every read, and CheckDirectories tests those expanded paths and can
 * create the missing ones. FormatNameList becomes two case-insensitive lookup dictionaries, ID to
 * name and name to ID. They are built lazily by the first TryGetFormatDisplayName or
 * TryGetFormatID call and are never rebuilt afterwards, so later changes to the list are not seen
 * by lookups.
 */
using System.Xml.Serialization;
using System;
using System.Collections.Generic;
using ValbeTo;
using System.Windows.Forms;
using System.IO;
using System.Xml;

namespace TorroBex
{
    [Serializable()]
    public class SystemSettings
    {
        #region "Core settings"
        public bool EnableAlphaFeatures = false;
        public bool UseMethodTrace = false;
        /// <summary>
        /// These lists have no initializer, so they are null on a new instance and stay null after
        /// reading XML that lacks them.
        /// </summary>
        public List<string> UserURIReferenceWhiteList;
        public List<string> UserPathReferenceWhiteList;
        public List<string> UserURIReferenceBlackList;
        public List<string> UserPathReferenceBlackList;
        public List<string> UserURIReferenceBlackExceptionList;
        public List<string> UserPathReferenceBlackExceptionList;
        public List<CommandDefinition> UserCMDDefinitionList;           // for methodSuite

        /// <summary>
        /// Each list entry is written as a FormatName element inside the FormatNameList element,
        /// with its ID and Name as attributes.
        /// </summary>
        [XmlArrayItem("FormatName")]
        public List<FormatNameDefinition> FormatNameList;

        // Ein asynchroner Cache - die BuildFormatNameCache kann also nebenläufig laufen (aber wird nur von Thread 1 aufgerufen), alle anderen lesen also wenn bereits gefüllt. 
        private Dictionary<string, string> _FormatIdToName;
        /// <summary>
        /// Both caches are private, so XmlSerializer leaves them out; they come from FormatNameList
        /// alone.
        /// </summary>
        private Dictionary<string, string> _FormatNameToId;

        /// <summary>
        /// Bestückt Cache (2 Dictionaries). CASE-INSENSITIVE und falls ID- oder Anzeigename nicht vollständig befüllt sind (wie im Original-System in einigen Fällen, KEIN FEHLER)
        /// werden Ersetzungen durch andere Werte generiert (werden aus dem Cache ausgelesen, nicht aus der Settings-Liste [AddPlainFormats, AddPlainTemplates für Projekt-Format im ProjectManager]
        /// </summary>
        private void BuildFormatNameCache() {
            // Both dictionaries are created before the null check. With no list, lookups therefore
            // run against empty caches and return false instead of rebuilding on every call.
            _FormatIdToName = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            _FormatNameToId = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (FormatNameList == null) {
                return;
            }
            foreach (var item in FormatNameList) {
                // An entry with a blank ID or a blank Name is skipped entirely, so an entry with
                // only an ID cannot be found in either direction.
                if (item != null && !string.IsNullOrWhiteSpace(item.ID) && !string.IsNullOrWhiteSpace(item.Name)) {
                    // Keys and values are trimmed here and lookups trim their input, so " X1 " and
                    // "x1" hit the same entry.
                    string sTrimedID = item.ID.Trim();
                    string sTrimedName = item.Name.Trim();
                    // ID → erster gewinnt (case-insensitive)
                    if (!_FormatIdToName.ContainsKey(sTrimedID)) {
                        // For duplicates ignoring case, the first entry wins in each dictionary on
                        // its own. E.g. (A, Alpha) then (a, Other) maps A to Alpha, while Other
                        // still maps back to a.
                        _FormatIdToName.Add(sTrimedID, sTrimedName);
                    }
                    // DisplayName → erster gewinnt (case-insensitive)
                    if (!_FormatNameToId.ContainsKey(sTrimedName)) {
                        _FormatNameToId.Add(sTrimedName, sTrimedID);
                    }
                }
            }
        }

        /// <summary>
        /// Liefert den DisplayNamen zu einer ID - aus der Liste in den Settings, also der definierten Menge der Editor-Version
        /// </summary>
        public bool TryGetFormatDisplayName(string psFormatID, out string psName) {
            // psName is null whenever false is returned, including blank input, which returns
            // before any cache is built.
            psName = null;
            if (string.IsNullOrWhiteSpace(psFormatID)) {
                return false;
            }
            // The check is on this dictionary only, but BuildFormatNameCache replaces both
            // dictionaries.
            if (_FormatIdToName is null) {
                BuildFormatNameCache();
            }
            return _FormatIdToName.TryGetValue(psFormatID.Trim(), out psName);
        }

        /// <summary>
        /// Liefert die ID zu einem DisplayNamen - aus der Liste in den Settings, also der definierten Menge der Editor-Version
        /// </summary>
        /// <param name="psDisplayName"></param>
        /// <param name="psID"></param>
        public bool TryGetFormatID(string psDisplayName, out string psID) {
            // Mirrors TryGetFormatDisplayName: blank input returns false with psID null, and the
            // name is trimmed and matched ignoring case.
            psID = null;
            if (string.IsNullOrWhiteSpace(psDisplayName)) {
                return false;
            }
            if (_FormatNameToId is null) {
                BuildFormatNameCache();
            }
            return _FormatNameToId.TryGetValue(psDisplayName.Trim(), out psID);
        }

        public string ApplicationScope = "dorvitec auditEditor";

        /// <summary>
        /// A leading %startupdir%, in any letter case, is replaced by the startup folder and the
        /// rest is appended unexpanded. Any other value has its environment variables expanded
        /// instead. The length check of 12 is the length of %startupdir%, so Substring cannot go
        /// out of range.
        /// </summary>
        public string ResolvedRemoteSupport {
            get {
                if (RemoteSupport.Length >= 12 && RemoteSupport.ToLower().Substring(0, 12) == "%startupdir%") {
                    return System.Windows.Forms.Application.StartupPath + RemoteSupport.Substring(12);
                } else {
                    return Environment.ExpandEnvironmentVariables(RemoteSupport);
                }
            }
        }

        /// <summary>
        /// Each Resolved… property expands its path on every read, so a changed field or variable
        /// takes effect at once. An unknown %name% is left as written.
        /// </summary>
        public string ResolvedApplicationTempDir {
            get {
                return Environment.ExpandEnvironmentVariables(ApplicationTempDir);
            }
        }

        public string ResolvedApplicationDownloadDir {
            get {
                return Environment.ExpandEnvironmentVariables(ApplicationDownloadDir);
            }
        }

        public string ResolvedApplicationReportsDir {
            get {
                return Environment.ExpandEnvironmentVariables(ApplicationReportsDir);
            }
        }

        public string ResolvedApplicationLicenseDir {
            get {
                return Environment.ExpandEnvironmentVariables(ApplicationLicenseDir);
            }
        }

        public string ResolvedCustomTemplateDir {
            get {
                return Environment.ExpandEnvironmentVariables(CustomTemplatesDir);
            }
        }

        public string ResolvedVendorLicenseDir {
            get {
                return Environment.ExpandEnvironmentVariables(VendorLicenseDir);
            }
        }

        public string ResolvedUserDir {
            get {
                return Environment.ExpandEnvironmentVariables(UserDir);
            }
        }

        public string ResolvedGroupDir {
            get {
                return Environment.ExpandEnvironmentVariables(GroupDir);
            }
        }

        public string ResolvedContainerDir {
            get {
                return Environment.ExpandEnvironmentVariables(ContainerDir);
            }
        }

        public string UserDir = @"%AppData%\dorvitec\AEFramework";         // p:Zum Speichern der Benutzereinstellungen

        public string GroupDir = @"%UserProfile%\dorvitec\AEFramework";      // p:gemeinsamer Pfad für Softwaregruppen (z.B. für Anbieter-Lizenzen)

        /// <summary>
        /// This has the same default as GroupDir, so both resolve to one folder unless one of them
        /// is changed.
        /// </summary>
        public string ContainerDir = @"%UserProfile%\dorvitec\AEFramework";      // p:gemeinsamer Pfad für Softwaregruppen (z.B. für Anbieter-Lizenzen)

        public string VendorLicenseDir = @"%AppData%\dorvitec\AEFramework\License\Vendor";       // Lizenzen von Softwareanbieter

        public string ApplicationLicenseDir = @"%AppData%\dorvitec\AEFramework\License\Application";        // AuditSuiteLizenzen

        public string ApplicationTempDir = @"%AppData%\dorvitec\AEFramework\Temp";

        public string ApplicationDownloadDir = @"%AppData%\dorvitec\AEFramework\Downloads";

        public string ApplicationReportsDir = @"%AppData%\dorvitec\AuditEditor\Reports";        // Für geladene Meldungen

        public string CustomTemplatesDir = @"%AppData%\dorvitec\AuditEditor\CustomTemplates";
        public bool RegisterApplicationFileExtension = true;        // true bedeutet einmalig nach Freigabe fragen wenn nicht gesetzt wird auf Toggles abgefragt

        /// <summary>
        /// Checks nine expanded paths. It returns false only when some are missing and creation was
        /// not asked for. With creation, each missing folder is created, parents included, and true
        /// is returned; an exception from CreateDirectory leaves the method and skips the remaining
        /// folders. With the defaults, Container and Group are the same path and can be listed
        /// twice; creating an existing folder again does nothing.
        /// </summary>
        public bool CheckDirectories(bool pbCreateIfMissing)
        {
            bool oReturn;
            List<string> oMissingDirs;
            oReturn = true;
            oMissingDirs = new List<string>();
            if (Directory.Exists(ResolvedContainerDir) == false) {
                oMissingDirs.Add(ResolvedContainerDir);
            }
            if (Directory.Exists(ResolvedUserDir) == false) {
                oMissingDirs.Add(ResolvedUserDir);
            }
            if (Directory.Exists(ResolvedGroupDir) == false) {
                oMissingDirs.Add(ResolvedGroupDir);
            }
            if (Directory.Exists(ResolvedVendorLicenseDir) == false) {
                oMissingDirs.Add(ResolvedVendorLicenseDir);
            }
            if (Directory.Exists(ResolvedApplicationLicenseDir) == false) {
                oMissingDirs.Add(ResolvedApplicationLicenseDir);
            }
            if (Directory.Exists(ResolvedApplicationTempDir) == false) {
                oMissingDirs.Add(ResolvedApplicationTempDir);
            }
            if (Directory.Exists(ResolvedApplicationDownloadDir) == false) {
                oMissingDirs.Add(ResolvedApplicationDownloadDir);
            }
            if (Directory.Exists(ResolvedApplicationReportsDir) == false) {
                oMissingDirs.Add(ResolvedApplicationReportsDir);
            }
            if (Directory.Exists(ResolvedCustomTemplateDir) == false)
            {
                oMissingDirs.Add(ResolvedCustomTemplateDir);
            }

            if (oMissingDirs.Count > 0) {
                if (pbCreateIfMissing) {
                    string _settingsModifyExceptionInformation = "";
                    foreach (var item in oMissingDirs) {
                        _settingsModifyExceptionInformation += "'" + item + "'\n";
                    }

                    foreach (var item in oMissingDirs) {
                        Directory.CreateDirectory(item);
                    }
                } else {
                    oReturn = false;
                }
            }
            return oReturn;
        }

        public string RepositorySubDir = "repository";

        #endregion

        #region "Web & Support"
        public string UpdateBaseURL = @"https://updates.example/public/photon";
        public string SupportForumURL = @"https://support-forum.example/";
        public bool EnableWebFeatures = true;
        // 0 = Dotnet-Framework | 1 = Dotnet-Framework reflection | 2 = custom zip implementation (prefered)
        public int UseZipImplementation = 1;
        public bool UseSystemProxy = true;
        public bool ShowFileRegistrationQuestion = true;
        /// <summary>
        /// Read through ResolvedRemoteSupport, which also understands the %startupdir% prefix.
        /// </summary>
        public string RemoteSupport = @"%startupdir%\dorvitecTeamViewerQS.exe";       // Programm für Fernzugriff

        #endregion

        #region "FileConvert"
        public bool DetectTLS = true;
        #endregion

        #region "GUI-Features"
        public int DocumentMousewheelScrollDelta = 20;
        public string DefaultLanguageFile = "DE";
        public string DefaultFeatureFile = "User";
        #endregion

        #region "Communication-Setting"

        //Makro:
        //"CommandServer"
        public string ServerListenerPrefix = "http://localhost:8080/";

        #endregion
    }

    /// <summary>
    /// ID and Name are read from attributes. If either is blank or missing, BuildFormatNameCache
    /// ignores the entry.
    /// </summary>
    [Serializable]
    public class FormatNameDefinition
    {
        [XmlAttribute]
        public string ID;
        [XmlAttribute]
        public string Name;
    }
}
