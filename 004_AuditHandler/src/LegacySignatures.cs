using TorroBex;
using ValbeTo.Helper;
using dorlaVik;
using NLog;
using SignedStoreHandler;
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace AuditHandler
{

    /// <summary>
    /// Zentrale, lazy geladene Legacy-Signaturlisten der Vorversions-Schlüssel (Datei *.leg).
    ///
    /// Die Dateien liegen im Programmverzeichnis und werden mit dem Anwendungs-Hauptschlüssel geöffnet.
    /// Enthält eine Liste einen aktiven Herstellerschlüssel, wird sie übersprungen.
    /// Eine Legacy-Signatur wird gegen den in der Liste hinterlegten Public Key geprüft.
    /// </summary>
    public static class LegacySignatures
    {

        private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Dateimuster der Legacy-Signaturlisten im Programmverzeichnis.
        /// </summary>
        public const string FilePattern = "*.leg";

        /// <summary>
        /// Verzeichnis der Legacy-Signaturlisten (Verzeichnis der Assembly).
        /// </summary>
        public static string Directory
        {
            get
            {
                return Path.GetDirectoryName(typeof(LegacySignatures).Assembly.Location);
            }
        }

        /// <summary>
        /// Loaded at most once per process, even across threads. A null result (no usable lists) is
        /// cached as well, so adding files later needs a restart.
        /// </summary>
        private static readonly Lazy<ItemStore> _moStore = new Lazy<ItemStore>(() => LoadStores(Directory), LazyThreadSafetyMode.ExecutionAndPublication);

        /// <summary>
        /// True, wenn Legacy-Signaturlisten geladen wurden.
        /// </summary>
        public static bool IsAvailable
        {
            get
            {
                return _moStore.Value != null;
            }
        }

        /// <summary>
        /// Lädt die Legacy-Signaturlisten explizit vorab.
        /// </summary>
        public static void EnsureLoaded()
        {
            // Grundinitialisierung der Registry erzwingen
            VendorKeyBootstrap.EnsureInitialized();
            // zentrale Lazy-Zuweisung, das Ergebnis dient nur zur Auslösung des Ladevorgangs
            var lnLoaded = _moStore.Value;
        }

        /// <summary>
        /// Lädt alle Legacy-Signaturlisten (*.leg) eines Verzeichnisses in eine gemeinsame ItemStore-Instanz.
        /// Eine fehlerhafte Datei darf das Laden der App nicht abbrechen – sie wird geloggt und übersprungen.
        /// Die Anzahl der geladenen Listen, Gruppen, Keys und Signaturen wird protokolliert.
        /// </summary>
        private static ItemStore LoadStores(string psDirectory)
        {
            // The files are sorted so the merge order is stable. On a conflicting identifier, the
            // file that sorts first wins.
            string[] laFiles = System.IO.Directory.Exists(psDirectory)
                ? System.IO.Directory.GetFiles(psDirectory, FilePattern).OrderBy(psFile => psFile, StringComparer.OrdinalIgnoreCase).ToArray()
                : new string[0];

            if (laFiles.Length == 0)
            {
                moLogger.Info("Keine Legacy-Signaturlisten (*.leg) in '" + psDirectory + "' vorhanden, keine Legacy-Unterstützung.");
                return null;
            }

            // sicherstellen, dass die Registry geladen ist
            VendorKeyBootstrap.EnsureInitialized();
            ItemStore loResult = new ItemStore();
            int liLoaded = 0;

            foreach (string lsFile in laFiles)
            {
                ItemStore loSource = TryLoadStore(lsFile);
                if (loSource != null)
                {
                    MergeInto(loResult, loSource, lsFile);
                    liLoaded += 1;
                }
            }

            moLogger.Info(liLoaded + " von " + laFiles.Length + " Legacy-Signaturlisten aus '" + psDirectory + "' geladen (zusammen " + loResult.DataBlocks.Count + " Gruppen, " + loResult.IdentifierEntries.Count + " Keys, " + loResult.DataBlocks.Sum(poGroup => poGroup.Count) + " Signaturen).");

            // Returns null when every file failed, so IsAvailable stays false instead of exposing
            // an empty store.
            return liLoaded > 0 ? loResult : null;
        }

        /// <summary>
        /// Lädt eine Legacy-Signaturliste mit dem Anwendungs-Hauptschlüssel,
        /// protokolliert bei Erfolg die Anzahl der Gruppen, Schlüssel und Signaturen.
        /// </summary>
        private static ItemStore TryLoadStore(string psFile)
        {
            ItemStore loStore;
            try
            {
                loStore = ItemStore.OpenEncrypted(psFile, TorroBex.DLLCustomPart.AuditSuiteApplicationMasterKey);
            }
            catch (Exception loEx)
            {
                moLogger.Error(loEx, "Ungültige Legacy-Signaturliste '" + psFile + "' wird übersprungen: " + loEx.Message);
                return null;
            }

            // A list that names a key still active in the registry is rejected as a whole. Without
            // this check, such a list would let legacy checking accept signatures made with an
            // active key.
            if (ContainsActiveVendorKey(loStore))
            {
                moLogger.Error("Fehlkonfiguration: Ein aktiver Herstellerschlüssel ist in der Legacy-Signaturliste '" + psFile + "' enthalten, die Liste wird übersprungen.");
                return null;
            }

            moLogger.Info("Legacy-Signaturliste '" + psFile + "' geladen (" + loStore.DataBlocks.Count + " Gruppen, " + loStore.IdentifierEntries.Count + " Keys, " + loStore.DataBlocks.Sum(poGroup => poGroup.Count) + " Signaturen, Schlüssel " + (loStore.KeyName ?? "-") + ", signiert am " + (loStore.SignedAt.HasValue ? loStore.SignedAt.Value.ToString("dd.MM.yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) : "-") + ")");
            return loStore;
        }

        /// <summary>
        /// Fügt eine Legacy-Signaturliste in die Gesamtliste ein. Kollidiert ein Identifier mit einer anderen Belegung
        /// (gleicher Identifier, anderer Key/andere Gruppe), gewinnt der bereits vorhandene Eintrag und die Datei wird gemeldet.
        /// </summary>
        private static void MergeInto(ItemStore poTarget, ItemStore poSource, string psFile)
        {
            // Groups are merged before the identifiers. A signature key already in the target
            // group is kept, and blank keys are dropped.
            foreach (DataBlockId loDataBlockId in poSource.IdentifierEntries.Select(poEntry => poEntry.DataBlockId).Distinct())
            {
                DataBlock loSourceGroup = poSource.GetDataBlock(loDataBlockId);
                if (loSourceGroup == null)
                {
                    continue;
                }

                DataBlock loTargetGroup = poTarget.GetOrAddDataBlock(loDataBlockId);
                foreach (CollectionItem loItem in loSourceGroup.Items.Where(poItem => !string.IsNullOrWhiteSpace(poItem.Key) && !loTargetGroup.ContainsKey(poItem.Key)))
                {
                    loTargetGroup.AddItem(loItem.Key, loItem.Value);
                }
            }

            foreach (IdentifierEntry loEntry in poSource.IdentifierEntries.Where(poEntry => !string.IsNullOrWhiteSpace(poEntry.Identifier)))
            {
                IdentifierEntry loExisting = poTarget.GetIdentifierEntry(loEntry.Type, loEntry.Identifier);
                if (loExisting == null)
                {
                    poTarget.AddIdentifierEntry(loEntry.Type, loEntry.Identifier, loEntry.Value, loEntry.DataBlockId);
                }
                else if (loExisting.DataBlockId != loEntry.DataBlockId || !string.Equals(NormalizeKey(loExisting.Value ?? string.Empty), NormalizeKey(loEntry.Value ?? string.Empty), StringComparison.Ordinal))
                {
                    moLogger.Warn("Legacy-Signaturliste '" + psFile + "': Identifier '" + loEntry.Identifier + "' (" + loEntry.Type.ToString() + ") ist bereits mit einem anderen Key geladen, der Eintrag wird ignoriert.");
                }
            }
        }

        /// <summary>
        /// True, wenn die Store einen Key enthält, der als aktiver Hersteller geführt wird (die Legacy-Liste also fehlkonfiguriert ist).
        /// </summary>
        private static bool ContainsActiveVendorKey(ItemStore poStore)
        {
            return poStore.IdentifierEntries.Any(poEntry => !string.IsNullOrWhiteSpace(poEntry.Value) && PublicVendorKeyRegistry.FindByPublicKey(poEntry.Value) is PublicVendorKeyRegistry.Entry loEntry && !loEntry.IsLegacy);
        }

        /// <summary>
        /// Prüft eine Legacy-Funktionssignatur: der Public Key des Containers wird in der Legacy-Liste nachgeschlagen,
        /// die Signatur muss in der zugeordneten Gruppe enthalten sein und wird gegen den dort hinterlegten Key geprüft.
        /// </summary>
        public static bool VerifyFunctionSignature(DataBlockType peType, string psContainerPublicKey, string psFunctionText, string psSignature)
        {
            // First use triggers the load if EnsureLoaded was not called.
            ItemStore loStore = _moStore.Value;
            if (loStore == null || string.IsNullOrWhiteSpace(psContainerPublicKey) || string.IsNullOrWhiteSpace(psSignature) || psFunctionText == null)
            {
                return false;
            }

            // The lookup key has its whitespace removed. This matches only if the stored
            // identifiers were written the same way.
            IdentifierEntry loEntry = loStore.GetIdentifierEntry(peType, NormalizeKey(psContainerPublicKey));
            // Key nicht enthalten, die Signatur ist ungültig
            if (loEntry is null || string.IsNullOrWhiteSpace(loEntry.Value))
            {
                return false;
            }

            string lsTrimmedSignature = psSignature.Trim();
            CollectionItem loItem = loStore.GetDataBlock(loEntry.DataBlockId)?.GetItem(lsTrimmedSignature);
            // The signature must be listed in the group exactly, compared ordinally, before any
            // cryptographic check runs. A valid signature that is not listed is rejected.
            if (loItem == null || !string.Equals(loItem.Key, lsTrimmedSignature, StringComparison.Ordinal))
            {
                return false;
            }

            // The check uses the public key stored in the list, not the one the container
            // supplies.
            return new VerifyHandler().VerifySignature(psFunctionText, lsTrimmedSignature, loEntry.Value);
        }

        private static string NormalizeKey(string psPublicKey)
        {
            return Regex.Replace(psPublicKey, "\\s+", string.Empty);
        }

    }
}
