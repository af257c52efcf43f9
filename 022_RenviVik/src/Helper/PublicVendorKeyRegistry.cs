/*
 * Loads a list of vendor RSA public keys once per process from a signed, encrypted store, checks
 * it against a master public key, and answers lookups by key, vendor GUID or name. Initialize
 * records the master key and the file path and installs a Lazy that reads the list on first use
 * through Current. Every query goes through Current, so it throws until Initialize has run and
 * rethrows a load failure on each access. ReadKeyList opens the store, turns each item into an
 * Entry with ParseStoreValue and runs ValidateKeys over the whole list before wrapping it in an
 * immutable KeyList. BuildKeyList and ToStoreValue write the same format for the producing side.
 * Keys are compared by their modulus and exponent bytes, never by XML text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using NLog;
using SignedStoreHandler;

namespace RenviVik.Helper
{
    /// <summary>
    /// Verwaltung der Herstellerschlüssel-Liste.
    /// 
    /// Die Herstellerschlüssel werden als Daten in <see cref="KeysFileName"/> neben der Anwendung abgelegt
    /// und mit dem Public Key des App-Herstellers (Registry-Master) geprüft.
    /// </summary>
    public static class PublicVendorKeyRegistry
    {
        /// <summary>Dateiname der Herstellerschlüssel-Liste neben der Anwendung.</summary>
        public const string KeysFileName = "dorvitecNativeCore.dll";

        /// <summary>
        /// Item keys of the info block. BuildKeyList writes them and ReadInfo reads them back, so
        /// both sides depend on these exact names.
        /// </summary>
        public const string InfoCustomerName = "CustomerName";
        public const string InfoCustomerId = "CustomerId";
        public const string InfoVersion = "Version";
        public const string InfoCreatedAt = "CreatedAt";
        public const string InfoCreatedBy = "CreatedBy";

        #region Typen

        /// <summary>
        /// Active keys pass both IsAllowedForSigning and IsAllowedForVerify. Legacy keys pass only
        /// IsAllowedForVerify.
        /// </summary>
        public enum KeyStatus
        {
            Active,
            Legacy,
        }

        /// <summary>
        /// Entries of the first member count as licence keys (IsLicenseKey), and ValidateKeys
        /// requires exactly one of them to be Active.
        /// </summary>
        public enum VendorType
        {
            DORVITEC,
            Customer,
        }

        /// <summary>
        /// Ein Eintrag der Herstellerschlüssel-Liste.
        /// </summary>
        public sealed class Entry
        {
            public string Name { get; }
            public Guid ApplicationVendorGuid { get; }
            /// <summary>
            /// Holds the canonical XML rebuilt from the parsed parameters, not the input text. Two
            /// inputs that differ only in whitespace or formatting therefore end up as the same
            /// string with only Modulus and Exponent.
            /// </summary>
            public string PublicKey { get; }
            public KeyStatus Status { get; }
            public VendorType ApplicationVendorType { get; }
            public string Owner { get; }
            /// <summary>
            /// SHA-256 of modulus plus exponent, written as 16 space-separated groups of four hex
            /// digits.
            /// </summary>
            public string Fingerprint { get; }
            public bool IsLegacy => Status == KeyStatus.Legacy;
            public bool IsLicenseKey => ApplicationVendorType == VendorType.DORVITEC;

            /// <summary>Vorab aufgelöste RSA-Parameter.</summary>
            internal RSAParameters Parameters { get; }

            /// <summary>
            /// Every field is checked here, and any bad value throws InvalidOperationException. An
            /// existing Entry therefore always has a non-blank trimmed name, defined enum values, a
            /// non-empty GUID and a readable key. The name is checked first so that later error
            /// messages can include it.
            /// </summary>
            public Entry(KeyStatus peStatus, VendorType peApplicationVendorType, string psName,
                         string psApplicationVendorGuid, string psPublicKey, string psOwner = null)
            {
                if (string.IsNullOrWhiteSpace(psName))
                    throw new InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry: Name fehlt.");
                Name = psName.Trim();
                // The check is needed because casts such as (KeyStatus)5 compile and would
                // otherwise slip through as undefined values.
                if (!Enum.IsDefined(typeof(KeyStatus), peStatus) ||
                    !Enum.IsDefined(typeof(VendorType), peApplicationVendorType))
                    throw new InvalidOperationException(
                        "Ungültiger Eintrag in PublicVendorKeyRegistry '" + Name
                        + "': Status oder ApplicationVendorType ist ungültig.");
                Status = peStatus;
                ApplicationVendorType = peApplicationVendorType;
                // Guid.Empty is rejected as well. The GUID becomes the item key in the store, and
                // ReadKeyList checks each entry against that key.
                if (string.IsNullOrWhiteSpace(psApplicationVendorGuid) ||
                    !Guid.TryParse(psApplicationVendorGuid.Trim(), out Guid lgGuid) || lgGuid == Guid.Empty)
                    throw new InvalidOperationException(
                        "Ungültiger Eintrag in PublicVendorKeyRegistry '" + Name
                        + "': ApplicationVendorGuid '" + psApplicationVendorGuid + "' ist ungültig.");
                ApplicationVendorGuid = lgGuid;
                if (!TryParse(psPublicKey, out RSAParameters loParams))
                    throw new InvalidOperationException(
                        "Ungültiger Eintrag in PublicVendorKeyRegistry '" + Name + "': Public Key ist nicht lesbar.");
                PublicKey = ToCanonicalXml(loParams);
                Parameters = loParams;
                Fingerprint = GetFingerprint(loParams);
                // A blank owner becomes null, so ToStoreValue leaves out the Owner attribute.
                Owner = string.IsNullOrWhiteSpace(psOwner) ? null : psOwner.Trim();
            }

            public override string ToString()
            {
                return Name + " (" + ApplicationVendorGuid.ToString("D") + ", "
                       + Status + ", " + ApplicationVendorType + ")";
            }
        }

        /// <summary>
        /// Metadaten der Herstellerschlüssel-Liste.
        /// </summary>
        public sealed class KeyListInfo
        {
            /// <summary>
            /// Filled by the caller before BuildKeyList, or by ReadInfo when a list is loaded. Only
            /// Version is required in a stored list.
            /// </summary>
            public string CustomerName { get; set; }
            public string CustomerId { get; set; }
            public int Version { get; set; }
            /// <summary>
            /// Null when the stored value is missing or cannot be parsed.
            /// </summary>
            public DateTime? CreatedAt { get; set; }
            public string CreatedBy { get; set; }

            public override string ToString()
            {
                // With only Version set to 3, the result is "Version 3, Kunde - (-), erstellt am -
                // von -". CreatedAt is shown in local time.
                return "Version " + Version.ToString(CultureInfo.InvariantCulture)
                       + ", Kunde " + (CustomerName ?? "-")
                       + " (" + (CustomerId ?? "-") + "), erstellt am "
                       + (CreatedAt != null
                              ? CreatedAt.Value.ToLocalTime().ToString("dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture)
                              : "-")
                       + " von " + (CreatedBy ?? "-");
            }
        }

        /// <summary>Geladene und geprüfte Herstellerschlüssel-Liste (unveränderliche Momentaufnahme).</summary>
        public sealed class KeyList
        {
            /// <summary>
            /// The constructor is internal, so outside code gets KeyList instances only from
            /// ReadKeyList, after validation.
            /// </summary>
            public IReadOnlyList<Entry> Keys { get; }
            public KeyListInfo Info { get; }
            public string FilePath { get; }

            internal KeyList(Entry[] poKeys, KeyListInfo poInfo, string psFilePath)
            {
                Keys = Array.AsReadOnly(poKeys);
                Info = poInfo;
                FilePath = psFilePath;
            }
        }
        #endregion

        #region Loader

        /// <summary>
        /// Resolves to the directory of the assembly that holds this class, joined with
        /// KeysFileName.
        /// </summary>
        public static string DefaultKeysFilePath
        {
            get
            {
                string msAssemblyDir = Path.GetDirectoryName(typeof(PublicVendorKeyRegistry).Assembly.Location);
                return Path.Combine(msAssemblyDir, KeysFileName);
            }
        }

        /// <summary>
        /// True once Initialize has run, even if the list has not been loaded yet or its load
        /// failed.
        /// </summary>
        public static bool IsInitialized => Volatile.Read(ref _moKeyList) != null;

        /// <summary>
        /// Parsing the master key before taking the lock means a bad key throws ArgumentException
        /// without touching any state. GetFullPath lets relative and absolute spellings of one file
        /// compare equal. A repeated call with the same key and file (path compared
        /// case-insensitively) does nothing, and any other combination throws. Reading the file is
        /// deferred to the first access.
        /// </summary>
        public static void Initialize(string psMasterKey, string psKeysFile = null)
        {
            if (!TryParse(psMasterKey, out RSAParameters loMasterParams))
                throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", "psMasterKey");
            // The canonical master XML is captured by the lambda and handed to ReadKeyList, which
            // parses it again.
            string msMasterKey = ToCanonicalXml(loMasterParams);
            string msFile = Path.GetFullPath(string.IsNullOrWhiteSpace(psKeysFile) ? DefaultKeysFilePath : psKeysFile);
            lock (_moInitLock)
            {
                if (_moKeyList != null)
                {
                    if (!IsSameKey(_moMasterParams, loMasterParams))
                        throw new InvalidOperationException(
                            "PublicVendorKeyRegistry ist bereits mit einem anderen auditSuiteApplicationMaster initialisiert.");
                    if (!string.Equals(_msKeysFile, msFile, StringComparison.OrdinalIgnoreCase))
                        throw new InvalidOperationException(
                            "PublicVendorKeyRegistry ist bereits mit der Herstellerschlüssel-Liste '" + _msKeysFile + "' initialisiert.");
                    return;
                }
                // These fields are set before Volatile.Write publishes the Lazy. A reader that
                // sees a non-null list therefore also finds the master key and path in place.
                _moMasterParams = loMasterParams;
                _msKeysFile = msFile;
                // ExecutionAndPublication lets only one thread run LoadAndLog. A failed load is
                // not retried: _moKeyList stays non-null, so a later Initialize with the same
                // arguments returns early.
                Volatile.Write(ref _moKeyList, new Lazy<KeyList>(
                    () => LoadAndLog(msFile, msMasterKey), LazyThreadSafetyMode.ExecutionAndPublication));
            }
        }

        /// <summary>
        /// Erzwingt das Lesen und Prüfen der Herstellerschlüssel-Liste (Lazy).
        /// Ladefehler werden als Exception weitergegeben.
        /// </summary>
        public static void EnsureLoaded()
        {
            // Reading Current runs the Lazy, or throws if Initialize has not run.
            _ = Current;
        }

        /// <summary>Meta-Daten (Version, Kunde, Erstellung) der geladenen Herstellerschlüssel-Liste.</summary>
        public static KeyListInfo LoadedKeyListInfo => Current.Info;

        /// <summary>Vollständiger Pfad der (einen) zur Laufzeit geladenen Herstellerschlüssel-Liste.</summary>
        public static string LoadedKeysFilePath => Current.FilePath;
        #endregion

        #region Prüfungen

        /// <summary>Der Schlüssel ist in der geladenen Liste zum Prüfen von Signaturen zugelassen (aktiv oder Legacy).</summary>
        public static bool IsAllowedForVerify(string psPublicKey)
        {
            // True for Active and Legacy entries. False for an unparsable key. Throws if the
            // registry is not initialized or the load failed, because FindByPublicKey reads
            // Current first.
            return FindByPublicKey(psPublicKey) != null;
        }

        /// <summary>Der Schlüssel ist in der geladenen Liste zum Signieren zugelassen (nur aktiv, nicht Legacy).</summary>
        public static bool IsAllowedForSigning(string psPublicKey)
        {
            Entry loEntry = FindByPublicKey(psPublicKey);
            return loEntry != null && !loEntry.IsLegacy;
        }

        /// <summary>
        /// A key that is unknown or unparsable gives false, not an exception.
        /// </summary>
        public static bool IsLegacyKey(string psPublicKey)
        {
            Entry loEntry = FindByPublicKey(psPublicKey);
            return loEntry != null && loEntry.IsLegacy;
        }

        /// <summary>
        /// Throws a plain Exception for a Legacy, unknown or unparsable key.
        /// </summary>
        public static void EnsureAllowedForSigning(string psPublicKey)
        {
            if (!IsAllowedForSigning(psPublicKey))
            {
                throw new Exception("Der Herstellerschlüssel ist zum Signieren nicht zugelassen.");
            }
        }

        #endregion
        #region API

        /// <summary>Der Schlüssel ist der des App-Herstellers (Registry-Master, auditSuiteApplicationMaster).</summary>
        public static bool IsMasterKey(string psPublicKey)
        {
            // Unlike the lookups, this returns false before initialization instead of throwing,
            // and it never triggers loading the list.
            if (!IsInitialized || !TryParse(psPublicKey, out RSAParameters loParams))
            {
                return false;
            }
            lock (_moInitLock)
            {
                return IsSameKey(_moMasterParams, loParams);
            }
        }

        /// <summary>Read-Only-Liste aller Schlüssel der geladenen Herstellerschlüssel-Liste.</summary>
        public static IReadOnlyList<Entry> GetAll()
        {
            return Current.Keys;
        }

        /// <summary>Der (einzige) aktive DORVITEC-Key.</summary>
        public static Entry GetActiveDorvitecKey()
        {
            // Single depends on the ValidateKeys rule that exactly one such entry exists in every
            // loaded list.
            return Current.Keys.Single(poKey => poKey.ApplicationVendorType == VendorType.DORVITEC
                                                && poKey.Status == KeyStatus.Active);
        }

        public static Entry FindByPublicKey(string psPublicKey)
        {
            // Current is read before the argument is checked, so an uninitialized or failed
            // registry throws even for null input. FindByVendorGuid and FindByName follow the same
            // order.
            IReadOnlyList<Entry> laKeys = Current.Keys;
            if (!TryParse(psPublicKey, out RSAParameters loParams))
            {
                return null;  // kein gültiger Schlüssel
            }
            // Matching by parameters means two XML spellings of the same key find the same entry.
            return laKeys.FirstOrDefault(poKey => IsSameKey(poKey.Parameters, loParams));
        }

        public static Entry FindLicenseKey(string psApplicationVendorGuid)
        {
            // Null for an unknown, blank or unparsable GUID.
            Entry loEntry = FindByVendorGuid(psApplicationVendorGuid);
            // Only DORVITEC entries are licence keys. A Customer entry with this GUID gives null.
            return loEntry != null && loEntry.IsLicenseKey ? loEntry : null;
        }

        public static Entry FindByVendorGuid(string psApplicationVendorGuid)
        {
            IReadOnlyList<Entry> laKeys = Current.Keys;
            // Guid.Empty parses here but never matches, because the Entry constructor rejects it.
            if (string.IsNullOrWhiteSpace(psApplicationVendorGuid) ||
                !Guid.TryParse(psApplicationVendorGuid.Trim(), out Guid lgGuid))
            {
                return null;
            }
            return laKeys.FirstOrDefault(poKey => poKey.ApplicationVendorGuid == lgGuid);
        }

        /// <summary>
        /// Same lookup for a GUID that is already parsed. It also reads Current first and returns
        /// null when nothing matches.
        /// </summary>
        public static Entry FindByVendorGuid(Guid pgApplicationVendorGuid)
        {
            return Current.Keys.FirstOrDefault(poKey => poKey.ApplicationVendorGuid == pgApplicationVendorGuid);
        }

        public static Entry FindByName(string psName)
        {
            IReadOnlyList<Entry> laKeys = Current.Keys;
            if (string.IsNullOrWhiteSpace(psName))
            {
                return null;
            }
            // Match is on the trimmed input, case-insensitive. For example, " alpha " finds an
            // entry named "Alpha".
            return laKeys.FirstOrDefault(
                poKey => string.Equals(poKey.Name, psName.Trim(), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Works without initialization. Returns null for blank or unparsable input.
        /// </summary>
        public static string GetFingerprint(string psPublicKey)
        {
            if (!TryParse(psPublicKey, out RSAParameters loParams))
            {
                return null;
            }
            return GetFingerprint(loParams);
        }

        #endregion
        #region Herstellerschlüssel-Liste (Lesen, Schreiben, Prüfen)

        /// <summary>
        /// Liest die Herstellerschlüssel-Liste aus einem signierten Store und prüft sie:
        /// Signatur (gegen auditSuiteApplicationMaster) und inhaltliche Konsistenz
        /// (kein doppelter Key/GUID/Name, genau ein aktiver DORVITEC-Key).
        /// Jede Abweichung schlägt mit eindeutiger Fehlermeldung fehl.
        /// </summary>
        public static KeyList ReadKeyList(string psFile, string psMasterKey)
        {
            // There are three stages. A bad master key gives ArgumentException. A missing file or
            // a store that cannot be opened gives InvalidOperationException naming the file.
            // Content errors are wrapped the same way by the filter at the end.
            if (!TryParse(psMasterKey, out RSAParameters loMasterParams))
            {
                throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", "psMasterKey");
            }
            if (!File.Exists(psFile))
            {
                throw new InvalidOperationException("Die Herstellerschlüssel-Liste '" + psFile + "' wurde nicht gefunden.");
            }
            ItemStore loStore;
            try
            {
                // The store is opened with the canonical master XML, so any accepted spelling of
                // the master key opens it the same way.
                loStore = ItemStore.OpenEncrypted(psFile, ToCanonicalXml(loMasterParams));
            }
            catch (Exception poEx)
            {
                // Signatur ungültig / kein signierter Store -> eindeutige Meldung.
                throw new InvalidOperationException(
                    "Ungültige Herstellerschlüssel-Liste '" + psFile + "': " + poEx.Message, poEx);
            }
            try
            {
                // The key block is required. The info block is checked later by ReadInfo, and both
                // missing blocks are reported through the same wrapper.
                DataBlock loVendorKeyBlock = loStore.GetDataBlock(DataBlockId.DORVITEC_PublicVendorKeys);
                if (loVendorKeyBlock == null)
                {
                    throw new InvalidOperationException("Der Block " + DataBlockId.DORVITEC_PublicVendorKeys.ToString() + " fehlt.");
                }
                List<Entry> laKeys = new List<Entry>();
                // Malformed XML throws XmlException from ParseStoreValue, and bad fields throw
                // InvalidOperationException from the Entry constructor. The filter below catches
                // both.
                foreach (CollectionItem loItem in loVendorKeyBlock.Items)
                {
                    Entry loEntry = ParseStoreValue(loItem.Value);
                    // GUID = Schlüssel im Block: ein umgeschriebener Eintrag (GUID paßt nicht) ist ungültig
                    if (!ReferenceEquals(loVendorKeyBlock.GetItem(loEntry.ApplicationVendorGuid.ToString("D")), loItem))
                    {
                        throw new InvalidOperationException("Der Eintrag '" + loEntry.Name + "' steht nicht unter seiner ApplicationVendorGuid.");
                    }
                    laKeys.Add(loEntry);
                }
                // Validation runs on the complete list, because duplicates and the single active
                // DORVITEC key can only be checked across all entries.
                Entry[] laList = laKeys.ToArray();
                ValidateKeys(laList, loMasterParams);

                // The file path is stored in full form. ReadInfo runs only after key validation,
                // so key errors are reported before metadata errors.
                return new KeyList(laList, ReadInfo(loStore), Path.GetFullPath(psFile));
            }
            catch (Exception poEx) when (poEx is InvalidOperationException || poEx is FormatException || poEx is XmlException)
            {
                // Only the three filtered exception types are wrapped. Any other exception type
                // passes through unchanged.
                throw new InvalidOperationException(
                    "Ungültige Herstellerschlüssel-Liste '" + psFile + "': " + poEx.Message, poEx);
            }
        }

        /// <summary>
        /// Baut die Herstellerschlüssel-Liste in einem (noch unsignierten) Store auf.
        /// Das anschließende Signieren und Verschlüsseln übernimmt der Aufrufer.
        /// </summary>
        public static ItemStore BuildKeyList(IEnumerable<Entry> poKeys, KeyListInfo poInfo, string psMasterKey)
        {
            // Runs the same ValidateKeys as ReadKeyList, so a list built here passes the content
            // checks on load.
            if (poKeys == null)
            {
                throw new ArgumentNullException("poKeys");
            }
            if (poInfo == null)
            {
                throw new ArgumentNullException("poInfo");
            }
            if (!TryParse(psMasterKey, out RSAParameters loMasterParams))
            {
                throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", "psMasterKey");
            }
            // The input is materialized once, so a lazy sequence is not enumerated twice.
            Entry[] laKeys = poKeys.ToArray();
            ValidateKeys(laKeys, loMasterParams);

            ItemStore loStore = new ItemStore();
            DataBlock loVendorKeyBlock = loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeys);
            DataBlock loInfoBlock;
            foreach (Entry loEntry in laKeys)
            {
                // The item key is the GUID in "D" format, 36 lowercase characters with hyphens.
                // ReadKeyList looks each entry up under the same format.
                loVendorKeyBlock.AddItem(loEntry.ApplicationVendorGuid.ToString("D"), ToStoreValue(loEntry));
            }
            loInfoBlock = loStore.AddDataBlock(DataBlockId.DORVITEC_PublicVendorKeyInfos);
            // Version is always written. Customer and creator fields are written only when
            // non-blank, and they are trimmed.
            loInfoBlock.AddItem(InfoVersion, poInfo.Version.ToString(CultureInfo.InvariantCulture));
            if (!string.IsNullOrWhiteSpace(poInfo.CustomerName))
            {
                loInfoBlock.AddItem(InfoCustomerName, poInfo.CustomerName.Trim());
            }
            if (!string.IsNullOrWhiteSpace(poInfo.CustomerId))
            {
                loInfoBlock.AddItem(InfoCustomerId, poInfo.CustomerId.Trim());
            }
            // A missing CreatedAt defaults to now. The value is stored as UTC round-trip text
            // ending in "Z", so ReadInfo's RoundtripKind parse gets a Utc DateTime back. An
            // Unspecified value is treated as local time by ToUniversalTime.
            loInfoBlock.AddItem(InfoCreatedAt,
                (poInfo.CreatedAt ?? DateTime.UtcNow).ToUniversalTime().ToString("o", CultureInfo.InvariantCulture));
            if (!string.IsNullOrWhiteSpace(poInfo.CreatedBy))
            {
                loInfoBlock.AddItem(InfoCreatedBy, poInfo.CreatedBy.Trim());
            }
            return loStore;
        }

        /// <summary>
        /// Runs the content checks without building a store. The list must satisfy the same rules
        /// as on load.
        /// </summary>
        public static void ValidateKeyList(IEnumerable<Entry> poKeys, string psMasterKey)
        {
            if (!TryParse(psMasterKey, out RSAParameters loMasterParams))
            {
                throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", "psMasterKey");
            }
            ValidateKeys(poKeys.ToArray(), loMasterParams);
        }
        #endregion

        #region Format

        /// <summary>
        /// Produces one unformatted element, such as &lt;VendorKey Guid=".." Name=".."
        /// Status="Active"
        /// Type="Customer"&gt;&lt;RSAKeyValue&gt;…&lt;/RSAKeyValue&gt;&lt;/VendorKey&gt;. Status
        /// and Type are written as member names, which is what ParseStoreValue requires.
        /// </summary>
        public static string ToStoreValue(Entry poEntry)
        {
            XElement loRoot = new XElement("VendorKey",
                new XAttribute("Guid", poEntry.ApplicationVendorGuid.ToString("D")),
                new XAttribute("Name", poEntry.Name),
                new XAttribute("Status", poEntry.Status.ToString()),
                new XAttribute("Type", poEntry.ApplicationVendorType.ToString()));
            if (poEntry.Owner != null)
            {
                loRoot.Add(new XAttribute("Owner", poEntry.Owner));
            }
            // PublicKey is always the canonical XML built in the Entry constructor, so it parses
            // as an element here.
            loRoot.Add(XElement.Parse(poEntry.PublicKey)); // RSAKeyValue, Modulus/Exponent Base64
            return loRoot.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Checks only the root name and the enum names itself. Name, GUID and key checks are left
        /// to the Entry constructor, so a missing Guid attribute arrives there as null and throws.
        /// XElement.Parse throws XmlException on malformed text.
        /// </summary>
        public static Entry ParseStoreValue(string psValue)
        {
            if (string.IsNullOrWhiteSpace(psValue))
            {
                throw new InvalidOperationException("Leerer Eintrag in der Herstellerschlüssel-Liste.");
            }
            XElement loRoot = XElement.Parse(psValue);
            if (loRoot.Name != "VendorKey")
            {
                throw new InvalidOperationException("Unbekannter Eintrag '" + loRoot.Name + "' in der Herstellerschlüssel-Liste.");
            }
            string msName = (string)loRoot.Attribute("Name");
            string msStatus = (string)loRoot.Attribute("Status");
            string msType = (string)loRoot.Attribute("Type");
            // Enum.IsDefined on a string is case-sensitive and needs the exact member name, for
            // example "Active" or "DORVITEC". Numeric strings are rejected.
            if (msStatus == null || !Enum.IsDefined(typeof(KeyStatus), msStatus)
                || msType == null || !Enum.IsDefined(typeof(VendorType), msType))
            {
                throw new InvalidOperationException(
                    "Ungültiger Status oder Typ beim Eintrag '" + msName + "' in der Herstellerschlüssel-Liste.");
            }
            // Only an RSAKeyValue child without a namespace is found. Its XML text is parsed again
            // by TryParse inside the Entry constructor.
            XElement loKeyValue = loRoot.Element("RSAKeyValue");
            if (loKeyValue == null)
            {
                throw new InvalidOperationException("Public Key fehlt beim Eintrag '" + msName + "' in der Herstellerschlüssel-Liste.");
            }
            return new Entry((KeyStatus)Enum.Parse(typeof(KeyStatus), msStatus),
                             (VendorType)Enum.Parse(typeof(VendorType), msType), msName,
                             (string)loRoot.Attribute("Guid"),
                             loKeyValue.ToString(SaveOptions.DisableFormatting),
                             (string)loRoot.Attribute("Owner"));
        }

        #endregion
        #region interne Hilfsmethoden

        /// <summary>
        /// The one gate for all list access. It throws InvalidOperationException before Initialize,
        /// otherwise it returns the Lazy value.
        /// </summary>
        private static KeyList Current
        {
            get
            {
                Lazy<KeyList> loKeyList = Volatile.Read(ref _moKeyList);
                if (loKeyList == null)
                {
                    throw new InvalidOperationException(
                        "PublicVendorKeyRegistry ist nicht initialisiert (Initialize mit dem auditSuiteApplicationMaster fehlt).");
                }
                return loKeyList.Value; // Ladefehler -> Exception bei jedem Zugriff
            }
        }

        /// <summary>
        /// Wraps ReadKeyList so that a failure is logged once, when the Lazy runs. The bare throw
        /// rethrows the original exception with its stack.
        /// </summary>
        private static KeyList LoadAndLog(string psFile, string psMasterKey)
        {
            try
            {
                KeyList loKeyList = ReadKeyList(psFile, psMasterKey);
                // The log shows counts per status and type, for example "Active/DORVITEC 1,
                // Legacy/Customer 2". It holds no key material.
                moLogger.Info("Herstellerschlüssel-Liste '" + psFile + "' geladen (" + loKeyList.Info + "): "
                              + string.Join(", ", loKeyList.Keys.GroupBy(poKey => poKey.Status + "/" + poKey.ApplicationVendorType)
                                                         .Select(poGroup => poGroup.Key + " " + poGroup.Count())));
                return loKeyList;
            }
            catch (Exception poEx)
            {
                moLogger.Error(poEx, "Herstellerschlüssel-Liste '" + psFile + "' konnte nicht geladen werden.");
                throw;
            }
        }

        /// <summary>Metadaten aus dem Info-Block; Pflichtangabe ist die Version.</summary>
        private static KeyListInfo ReadInfo(ItemStore poStore)
        {
            // The info block must exist, but only Version inside it is required.
            DataBlock loInfoBlock = poStore.GetDataBlock(DataBlockId.DORVITEC_PublicVendorKeyInfos);
            if (loInfoBlock == null)
            {
                throw new InvalidOperationException("Der Block " + DataBlockId.DORVITEC_PublicVendorKeyInfos.ToString() + " fehlt.");
            }
            string msVersion = loInfoBlock.GetItem(InfoVersion)?.Value;
            int lVersion;
            // NumberStyles.None accepts digits only, so "3" passes while "-1", "+3", " 3" and a
            // missing value (null) fail. An overflowing value such as "99999999999" fails too.
            if (!int.TryParse(msVersion, NumberStyles.None, CultureInfo.InvariantCulture, out lVersion))
            {
                throw new InvalidOperationException("Version '" + msVersion + "' ist ungültig.");
            }
            string msCreatedAt = loInfoBlock.GetItem(InfoCreatedAt)?.Value;
            KeyListInfo loInfo = new KeyListInfo { Version = lVersion };
            loInfo.CustomerName = loInfoBlock.GetItem(InfoCustomerName)?.Value;
            loInfo.CustomerId = loInfoBlock.GetItem(InfoCustomerId)?.Value;
            loInfo.CreatedBy = loInfoBlock.GetItem(InfoCreatedBy)?.Value;
            // An unparsable or missing CreatedAt becomes null instead of an error.
            loInfo.CreatedAt = DateTime.TryParse(msCreatedAt, CultureInfo.InvariantCulture,
                                                 DateTimeStyles.RoundtripKind, out DateTime ldCreatedAt)
                ? (DateTime?)ldCreatedAt : null;
            return loInfo;
        }

        /// <summary>
        /// Pairwise checks over all entries, stopping at the first conflict. The master key must
        /// not appear as an entry, and names (case-insensitive), GUIDs and keys must be unique.
        /// </summary>
        private static void ValidateKeys(Entry[] paKeys, RSAParameters poMaster)
        {
            for (int lI = 0; lI < paKeys.Length; lI++)
            {
                if (IsSameKey(paKeys[lI].Parameters, poMaster))
                {
                    throw new InvalidOperationException(
                        "Fehlkonfiguration: Der auditSuiteApplicationMaster ist als Arbeitsschlüssel '" + paKeys[lI].Name + "' eingetragen.");
                }
                for (int lJ = lI + 1; lJ < paKeys.Length; lJ++)
                {
                    // Starting at lI + 1 compares each pair once. The master check above still
                    // covers each entry, including the last one.
                    Entry loFirst = paKeys[lI];
                    Entry loSecond = paKeys[lJ];
                    if (string.Equals(loFirst.Name, loSecond.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        throw new InvalidOperationException(
                            "Name '" + loFirst.Name + "' ist doppelt vorhanden.");
                    }
                    if (loFirst.ApplicationVendorGuid == loSecond.ApplicationVendorGuid)
                    {
                        throw new InvalidOperationException(
                            "ApplicationVendorGuid " + loFirst.ApplicationVendorGuid.ToString("D") + " ist bei '"
                            + loFirst.Name + "' und '" + loSecond.Name + "' eingetragen.");
                    }
                    if (IsSameKey(loFirst.Parameters, loSecond.Parameters))
                    {
                        throw new InvalidOperationException(
                            "Public Key ist bei '" + loFirst.Name + "' und '" + loSecond.Name + "' eingetragen.");
                    }
                }
            }
            // Exactly one Active DORVITEC entry is required. GetActiveDorvitecKey relies on this
            // with Single, which would throw on zero or on two or more. Legacy DORVITEC entries may
            // be present in any number.
            string[] laActiveDorvitec = paKeys.Where(poKey => poKey.ApplicationVendorType == VendorType.DORVITEC
                                                        && poKey.Status == KeyStatus.Active)
                                         .Select(poKey => poKey.Name).ToArray();
            // For example, one Active and two Legacy entries of the licence type pass. Two Active
            // ones fail with both names listed, and none fails with "keiner".
            if (laActiveDorvitec.Length != 1)
            {
                throw new InvalidOperationException(
                    "Es muss genau ein aktiver DORVITEC-Key eingetragen sein, gefunden: "
                    + (laActiveDorvitec.Length == 0 ? "keiner" : string.Join(", ", laActiveDorvitec)) + ".");
            }
        }

        /// <summary>SHA-256 über Modulus + Exponent, hexadezimal in Gruppen zu je zwei Bytes.</summary>
        private static string GetFingerprint(RSAParameters poParams)
        {
            // A 256-byte modulus followed by a 3-byte exponent gives 259 bytes to hash.
            byte[] laData = poParams.Modulus.Concat(poParams.Exponent).ToArray();
            byte[] laHash;
            using (SHA256CryptoServiceProvider loProvider = new SHA256CryptoServiceProvider())
            {
                laHash = loProvider.ComputeHash(laData);
            }
            StringBuilder loFingerprint = new StringBuilder();
            for (int lI = 0; lI < laHash.Length; lI++)
            {
                // A space goes before every even index except 0. The 32 hash bytes become 16
                // groups of four hex digits with 15 spaces, 79 characters in all.
                if (lI > 0 && lI % 2 == 0)
                {
                    loFingerprint.Append(' ');
                }
                loFingerprint.Append(laHash[lI].ToString("X2", CultureInfo.InvariantCulture));
            }
            return loFingerprint.ToString();
        }

        /// <summary>
        /// The same form serves as Entry.PublicKey and as the key text passed to
        /// ItemStore.OpenEncrypted.
        /// </summary>
        private static string ToCanonicalXml(RSAParameters poParams)
        {
            return "<RSAKeyValue><Modulus>" + Convert.ToBase64String(poParams.Modulus)
                   + "</Modulus><Exponent>" + Convert.ToBase64String(poParams.Exponent) + "</Exponent></RSAKeyValue>";
        }

        private static bool IsSameKey(RSAParameters poA, RSAParameters poB)
        {
            // False when either modulus is null, so default parameters, such as _moMasterParams
            // before Initialize, match no key. Exponent is not null-checked here. TryParse only
            // succeeds with a non-null exponent.
            return poA.Modulus != null && poB.Modulus != null
                   && poA.Modulus.SequenceEqual(poB.Modulus) && poA.Exponent.SequenceEqual(poB.Exponent);
        }

        private static bool TryParse(string psPublicKey, out RSAParameters poParams)
        {
            // Callers get default parameters on every false return.
            poParams = default(RSAParameters);
            if (string.IsNullOrWhiteSpace(psPublicKey))
            {
                return false;
            }
            try
            {
                using (RSACryptoServiceProvider loProvider = new RSACryptoServiceProvider())
                {
                    // Keeps the imported key out of a persistent key container. Exporting with
                    // false drops any private parts the input XML may contain.
                    loProvider.PersistKeyInCsp = false;
                    loProvider.FromXmlString(psPublicKey);
                    poParams = loProvider.ExportParameters(false);
                }
                return poParams.Modulus != null && poParams.Exponent != null;
            }
            catch (Exception)
            {
                return false;
            }
        }

        #endregion

        #region Felder
        /// <summary>
        /// Used only by LoadAndLog, for the success summary and the failure entry.
        /// </summary>
        private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Guards the master parameters and the file path during Initialize and IsMasterKey.
        /// </summary>
        private static readonly object _moInitLock = new object();
        /// <summary>
        /// Default (null modulus) until the first Initialize. After that it is never replaced.
        /// </summary>
        private static RSAParameters _moMasterParams;
        private static string _msKeysFile;
        /// <summary>
        /// Null until Initialize, then set once. Written and read through Volatile so that
        /// lock-free readers such as Current see the published instance.
        /// </summary>
        private static Lazy<KeyList> _moKeyList;
        #endregion
    }
}
