using SignedStoreHandler;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace ValbeTo.Helper
{
	/// <summary>
	/// Registry of all public keys trusted for signing and verification that are loaded from the
	/// signed key list <c>dorvitecNativeCore.dll</c>. The list is encrypted with
	/// the public part of auditSuiteApplicationMaster, so it can only be read but not modified in the field.
	/// </summary>
	public static class PublicVendorKeyRegistry
	{
		/// <summary>
		/// Name of the ItemStore that mimics a DLL and is shipped next to the executable.
		/// </summary>
		public const string KeysFileName = "dorvitecNativeCore.dll";

		public const string InfoCustomerName = "CustomerName";
		public const string InfoCustomerId = "CustomerId";
		public const string InfoVersion = "Version";
		public const string InfoCreatedAt = "CreatedAt";
		public const string InfoCreatedBy = "CreatedBy";

		public const string LegacyKeyWarning = "Sie haben einen alten Schlüssel ausgewählt. Dieser Schlüssel wird nur aus Kompatibilitätsgründen für ältere Container verwendet. Sind Sie sicher, dass Sie diesen Schlüssel verwenden möchten?";

		private static readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
		private static readonly object _moInitLock = new object();
		private static RSAParameters _moMasterParams;
		private static string _msKeysFile;
		private static Lazy<KeyList> _moKeyList;


		/// <summary>
		/// Allowed status values of a key in the key list.
		/// </summary>
		public enum KeyStatus
		{
			Active, //< the only working DORVITEC key
			Legacy  //< key of a bought product; usable only with verify; signing needs the legacy password
		}

		/// <summary>
		/// Allowed issuer types of a key in the key list.
		/// </summary>
		public enum VendorType
		{
			DORVITEC,     //< keys of DORVITEC itself
			Customer //< keys of an end customer
		}


		/// <summary>
		/// Default path of the key list file; next to the executable.
		/// </summary>
		public static string DefaultKeysFilePath
		{
			get { return Path.Combine(Path.GetDirectoryName(typeof(PublicVendorKeyRegistry).Assembly.Location), KeysFileName); }
		}

		public static bool IsInitialized
		{
			get { return Volatile.Read(ref _moKeyList) != null; }
		}

		/// <summary>
		/// Initializes the registry and decrypts the key list file.
		/// Must be called once before any other access. Repeated calls are only allowed with the same key and file path.
		/// </summary>
		/// <param name="psMasterKey">Public part of auditSuiteApplicationMaster in XML format.</param>
		/// <param name="psKeysFile">
		/// Key list file; absolute path, or file name relative to the directory of psMasterKey;
		/// null for <see cref="DefaultKeysFilePath"/>.
		/// </param>
		public static void Initialize(string psMasterKey, string psKeysFile = null)
		{
			if(!TryParse(psMasterKey, out var loMasterParams))
				throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", nameof(psMasterKey));
			// The canonical form is passed to the loader so that the same key in another XML
			// serialization opens the store the same way.
			string lsMasterKey = ToCanonicalXml(loMasterParams);
			// A relative path is resolved against the current directory by GetFullPath, so "a.dll"
			// becomes e.g. C:\Work\a.dll when C:\Work is current.
			string lsFile = Path.GetFullPath(string.IsNullOrWhiteSpace(psKeysFile)
			                                     ? DefaultKeysFilePath
			                                     : psKeysFile);

			lock(_moInitLock) {
				// A repeated call is accepted only with an equal master key (modulus and exponent)
				// and the same full path, compared case-insensitively; otherwise the registry
				// would silently keep the first configuration.
				if(_moKeyList != null) {
					if(!IsSameKey(_moMasterParams, loMasterParams))
						throw new InvalidOperationException("PublicVendorKeyRegistry ist bereits mit einem anderen auditSuiteApplicationMaster initialisiert.");
					if(!string.Equals(_msKeysFile, lsFile, StringComparison.OrdinalIgnoreCase))
						throw new InvalidOperationException($"PublicVendorKeyRegistry ist bereits mit der Herstellerschlüssel-Liste '{_msKeysFile}' initialisiert.");
					return;
				}
				_moMasterParams = loMasterParams;
				_msKeysFile = lsFile;
				// The list is not read here but on first access through Current;
				// ExecutionAndPublication makes concurrent first readers share one load, and a
				// failed load is cached by Lazy and rethrown on every later access.
				Volatile.Write(ref _moKeyList, new Lazy<KeyList>(() => LoadAndLog(lsFile, lsMasterKey),
				                                                 LazyThreadSafetyMode.ExecutionAndPublication));
			}
		}


		#region Zugriff auf die geladene Liste

		/// <summary>
		/// Forces loading <c>dorvitecNativeCore.dll</c> to see errors and the log output at startup already.
		/// </summary>
		public static void EnsureLoaded()
		{
			// Triggers the lazy load; errors are thrown here rather than at first use.
			_ = Current;
		}


		/// <summary>
		/// Metadata of the key list that is currently loaded.
		/// </summary>
		public static KeyListInfo LoadedKeyListInfo
		{
			get { return Current.Info; }
		}

		/// <summary>
		/// Absolute path of the key list that is currently loaded.
		/// </summary>
		public static string LoadedKeysFilePath
		{
			get { return Current.FilePath; }
		}

		/// <summary>
		/// <c>true</c>, if the key is allowed for verification (all entries of the key list, including Legacy).
		/// </summary>
		public static bool IsAllowedForVerify(string psPublicKey)
		{
			return FindByPublicKey(psPublicKey) != null;
		}

		/// <summary>
		/// <c>true</c>, if the key may sign normally: in the key list and not legacy.
		/// An existing legacy password is NOT considered; unlocked legacy signing is reported as not allowed.
		/// </summary>
		public static bool IsAllowedForSigning(string psPublicKey)
		{
			var loKey = FindByPublicKey(psPublicKey);
			return loKey != null && !loKey.IsLegacy;
		}

		/// <summary>
		/// <c>true</c>, if the key is an entry of type Legacy, regardless of whether it could currently be unlocked.
		/// Used to raise the hint warning before the user opens the password dialog.
		/// </summary>
		public static bool IsLegacyKey(string psPublicKey)
		{
			var loKey = FindByPublicKey(psPublicKey);
			return loKey != null && loKey.IsLegacy;
		}

		/// <summary>
		/// <c>true</c>, if the key may sign. Legacy keys are signable only when that session unlocked legacy signing
		/// with <see cref="TryUnlockLegacySigning"/> and the caller wants legacy signing.
		/// </summary>
		/// <param name="pbAllowLegacy">The caller wants legacy signing (legacy certificate or unlock dialog open).</param>
		public static bool IsAllowedForSigning(string psPublicKey, bool pbAllowLegacy)
		{
			var loKey = FindByPublicKey(psPublicKey);
			if(loKey == null)
				return false;
			// A legacy key signs only when the caller asks for it and this session was unlocked;
			// both conditions are required.
			return !loKey.IsLegacy || (pbAllowLegacy && IsLegacySigningUnlocked);
		}

		/// <summary>
		/// Checks that the key may sign, otherwise throws an exception.
		/// </summary>
		/// <param name="pbAllowLegacy">The caller wants legacy signing (legacy certificate or unlock dialog open).</param>
		public static void EnsureAllowedForSigning(string psPublicKey, bool pbAllowLegacy = false)
		{
			if(IsAllowedForSigning(psPublicKey, pbAllowLegacy))
				return;
			// Distinguishes a locked legacy key from an unknown key so the message tells the user
			// what is missing.
			if(pbAllowLegacy && IsLegacyKey(psPublicKey))
				throw new Exception("Der Legacy-Herstellerschlüssel ist in dieser Sitzung nicht freigeschaltet.");
			throw new Exception("Der Herstellerschlüssel ist zum Signieren nicht zugelassen.");
		}

		/// <summary>
		/// <c>true</c>, if legacy signing was unlocked in this session with <see cref="TryUnlockLegacySigning"/>.
		/// </summary>
		public static bool IsLegacySigningUnlocked
		{
			get { return _mbLegacySigningUnlocked; }
		}

		/// <summary>
		/// <c>true</c>, if the currently loaded key list has a legacy password that could unlock legacy signing.
		/// </summary>
		public static bool HasLegacyPassword
		{
			get { return Current.HasLegacyPassword; }
		}

		/// <summary>
		/// Unlocks legacy signing for this session with the password that is stored encrypted in the key list.
		/// </summary>
		public static bool TryUnlockLegacySigning(string psPassword)
		{
			// Once unlocked, the state lasts for the whole process; there is no way to lock it
			// again here, and the password is not checked a second time.
			if(_mbLegacySigningUnlocked)
				return true;
			bool lbOk;
			try {
				// Current may throw if the registry is not initialized or the list failed to load;
				// those exceptions are not caught here.
				lbOk = VerifyLegacyPassword(Current.LegacyPasswordHash, psPassword);
			}
			catch(Exception loEx) when(loEx is FileNotFoundException || loEx is FileLoadException
			                           || loEx is TypeLoadException || loEx is MissingMethodException) {
				moLogger.Error(loEx, "Legacy-Passwort: dorvitecAEContentCreator.dll fehlt oder ist zu alt, Legacy-Herstellerschlüssel bleiben gesperrt.");
				return false;
			}
			if(!lbOk) {
				moLogger.Warn("Legacy-Passwort: falsche Eingabe, Legacy-Herstellerschlüssel bleiben gesperrt.");
				return false;
			}
			_mbLegacySigningUnlocked = true;
			moLogger.Info("Legacy-Passwort: Legacy-Herstellerschlüssel für diese Sitzung freigeschaltet.");
			return true;
		}


		/// <summary>
		/// Kept out of line so that a missing or outdated dorvitecAEContentCreator assembly fails
		/// when this method is compiled, inside the caller's try block, instead of when the caller
		/// itself is compiled; the caller can then catch the load exceptions.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool VerifyLegacyPassword(string psHash, string psPassword)
		{
			return dorvitecAEContentCreator.LstCreator.VerifyPassword(psHash, psPassword);
		}

		/// <summary>
		/// Not inlined for the same reason as VerifyLegacyPassword: the assembly load error must
		/// surface inside TryReadLegacyPasswordHash's try block.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string ReadLegacyPasswordHash(ItemStore poStore)
		{
			return dorvitecAEContentCreator.LstCreator.ReadLegacyPasswordHash(poStore);
		}

		/// <summary>
		/// Returns null when the assembly is missing or too old, so the list still loads and
		/// HasLegacyPassword is false; only the load exceptions are caught, and any other error
		/// propagates to ReadKeyList.
		/// </summary>
		private static string TryReadLegacyPasswordHash(ItemStore poStore, string psFile)
		{
			try {
				return ReadLegacyPasswordHash(poStore);
			}
			catch(Exception loEx) when(loEx is FileNotFoundException || loEx is FileLoadException
			                           || loEx is TypeLoadException || loEx is MissingMethodException) {
				moLogger.Error(loEx, $"Legacy-Passwort der Herstellerschlüssel-Liste '{psFile}' nicht lesbar (dorvitecAEContentCreator.dll fehlt oder ist zu alt). Legacy-Herstellerschlüssel bleiben gesperrt.");
				return null;
			}
		}

		/// <summary>
		/// <c>true</c>, if the key is the auditSuiteApplicationMaster itself.
		/// </summary>
		public static bool IsMasterKey(string psPublicKey)
		{
			// Returns false instead of throwing when the registry is not initialized; the lock
			// pairs with Initialize, which writes the master parameters.
			if(!IsInitialized || !TryParse(psPublicKey, out var loParams))
				return false;
			lock(_moInitLock) {
				return IsSameKey(_moMasterParams, loParams);
			}
		}

		public static IReadOnlyList<Entry> GetAll()
		{
			return Current.Keys;
		}

		/// <summary>
		/// The only active DORVITEC key of the key list.
		/// </summary>
		public static Entry GetActiveDorvitecKey()
		{
			return Current.Keys.Single(poKey => poKey.ApplicationVendorType == VendorType.DORVITEC
			                                    && poKey.Status == KeyStatus.Active);
		}

		public static Entry FindByPublicKey(string psPublicKey)
		{
			// Current is read first so an uninitialized registry throws even when the key text is
			// invalid.
			var loKeys = Current.Keys;
			if(!TryParse(psPublicKey, out var loParams))
				return null;
			// Keys are matched by modulus and exponent, so differently formatted XML of the same
			// key is found.
			return loKeys.FirstOrDefault(poKey => IsSameKey(poKey.Parameters, loParams));
		}

		/// <summary>
		/// Key of a license issuer: the entry with the ApplicationVendorGuid, if it is a DORVITEC key.
		/// </summary>
		public static Entry FindLicenseKey(string psApplicationVendorGuid)
		{
			var loEntry = FindByVendorGuid(psApplicationVendorGuid);
			return loEntry != null && loEntry.IsLicenseKey ? loEntry : null;
		}

		public static Entry FindByVendorGuid(string psApplicationVendorGuid)
		{
			// Also accesses Current before checking the argument, so a missing Initialize is
			// reported instead of a null result.
			var loKeys = Current.Keys;
			if(string.IsNullOrWhiteSpace(psApplicationVendorGuid)
			   || !Guid.TryParse(psApplicationVendorGuid.Trim(), out Guid lgGuid))
				return null;
			return loKeys.FirstOrDefault(poKey => poKey.ApplicationVendorGuid == lgGuid);
		}

		public static Entry FindByVendorGuid(Guid pgApplicationVendorGuid)
		{
			var loKeys = Current.Keys;
			return loKeys.FirstOrDefault(poKey => poKey.ApplicationVendorGuid == pgApplicationVendorGuid);
		}

		public static Entry FindByName(string psName)
		{
			var loKeys = Current.Keys;
			if(string.IsNullOrWhiteSpace(psName))
				return null;
			// Names are compared trimmed and case-insensitively, consistent with the duplicate
			// check in ValidateKeys.
			return loKeys.FirstOrDefault(poKey => string.Equals(poKey.Name, psName.Trim(),
			                                                   StringComparison.OrdinalIgnoreCase));
		}

		#endregion
		#region Fingerprint

		/// <returns>Fingerprint of the key, e.g. for displaying it in the UI.</returns>
		public static string GetFingerprint(string psPublicKey)
		{
			if(!TryParse(psPublicKey, out var loParams))
				return null;
			return GetFingerprint(loParams);
		}

		#endregion
		#region Lesen und Parsen des Key-Store-Dokuments

		/// <summary>
		/// Reads the key list <paramref name="psFile"/> and decrypts it with psMasterKey. The file must exist.
		/// </summary>
		/// <exception cref="ArgumentException">psMasterKey is no valid public key.</exception>
		/// <exception cref="InvalidOperationException">
		/// The file is missing, corrupt (wrong key or manipulated), or its content is inconsistent.
		/// </exception>
		public static KeyList ReadKeyList(string psFile, string psMasterKey)
		{
			if(!TryParse(psMasterKey, out var loMasterParams))
				throw new ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", nameof(psMasterKey));
			if(!File.Exists(psFile))
				throw new InvalidOperationException($"Die Herstellerschlüssel-Liste '{psFile}' wurde nicht gefunden.");
			ItemStore loStore;
			try {
				loStore = ItemStore.OpenEncrypted(psFile, ToCanonicalXml(loMasterParams));
			}
			catch(Exception loEx) {
				throw new InvalidOperationException($"Ungültige Herstellerschlüssel-Liste '{psFile}': {loEx.Message}", loEx);
			}
			try {
				var loBlock = loStore.GetDataBlock(DataBlockId.DORVITEC_PublicVendorKeys)
				              ?? throw new InvalidOperationException($"Der Block {DataBlockId.DORVITEC_PublicVendorKeys} fehlt.");
				var loKeys = new List<Entry>();
				foreach(var loItem in loBlock.Items) {
					var loEntry = ParseStoreValue(loItem.Value);
					// Each item must be stored under the D-format of its own
					// ApplicationVendorGuid, e.g. "3f2504e0-4f89-11d3-9a0c-0305e82c3301"; an entry
					// filed under another GUID is rejected as inconsistent.
					if(!ReferenceEquals(loBlock.GetItem(loEntry.ApplicationVendorGuid.ToString("D")), loItem))
						throw new InvalidOperationException($"Der Eintrag '{loEntry.Name}' steht nicht unter seiner ApplicationVendorGuid.");
					loKeys.Add(loEntry);
				}
				var laKeys = loKeys.ToArray();
				// Runs before the KeyList is built, so a list with duplicates or without exactly
				// one active DORVITEC key never becomes Current.
				ValidateKeys(laKeys, loMasterParams);
				return new KeyList(laKeys, ReadInfo(loStore), Path.GetFullPath(psFile), TryReadLegacyPasswordHash(loStore, psFile));
			}
			catch(Exception loEx) when(loEx is InvalidOperationException || loEx is FormatException || loEx is XmlException) {
				throw new InvalidOperationException($"Ungültige Herstellerschlüssel-Liste '{psFile}': {loEx.Message}", loEx);
			}
		}

		/// <summary>
		/// Parses an entry of the key list, e.g.
		/// <c>&lt;VendorKey Status="Active" Type="DORVITEC" Guid="..." Name="..."&gt;&lt;RSAKeyValue&gt;...&lt;/VendorKey&gt;</c>
		/// </summary>
		public static Entry ParseStoreValue(string psValue)
		{
			if(string.IsNullOrWhiteSpace(psValue))
				throw new InvalidOperationException("Leerer Eintrag in der Herstellerschlüssel-Liste.");
			var element = XElement.Parse(psValue);
			// Only VendorKey elements are accepted; the Owner attribute is optional and may be
			// absent.
			if(element.Name != "VendorKey")
				throw new InvalidOperationException($"Unbekannter Eintrag '{element.Name}' in der Herstellerschlüssel-Liste.");
			string lsName = (string) element.Attribute("Name");
			string lsStatus = (string) element.Attribute("Status");
			string lsType = (string) element.Attribute("Type");
			// Enum.IsDefined with a string is case-sensitive, so "active" is rejected where
			// "Active" is accepted.
			if(lsStatus == null || !Enum.IsDefined(typeof(KeyStatus), lsStatus)
			   || lsType == null || !Enum.IsDefined(typeof(VendorType), lsType))
				throw new InvalidOperationException($"Ungültiger Status oder Typ beim Eintrag '{lsName}' in der Herstellerschlüssel-Liste.");
			var loKeyElement = element.Element("RSAKeyValue");
			if(loKeyElement == null)
				throw new InvalidOperationException($"Public Key fehlt beim Eintrag '{lsName}' in der Herstellerschlüssel-Liste.");
			return new Entry(
				(KeyStatus) Enum.Parse(typeof(KeyStatus), lsStatus),
				(VendorType) Enum.Parse(typeof(VendorType), lsType),
				lsName,
				(string) element.Attribute("Guid"),
				loKeyElement.ToString(SaveOptions.DisableFormatting),
				(string) element.Attribute("Owner")
			);
		}

		#endregion
		#region Interna

		private static KeyList Current
		{
			get {
				var loLazy = Volatile.Read(ref _moKeyList);
				if(loLazy == null)
					throw new InvalidOperationException("PublicVendorKeyRegistry ist nicht initialisiert (Initialize mit dem auditSuiteApplicationMaster fehlt).");
				return loLazy.Value;
			}
		}

		#region Legacy-Entsperrung

		/// <summary>
		/// Volatile so an unlock on one thread is seen by readers on other threads.
		/// </summary>
		private static volatile bool _mbLegacySigningUnlocked;

		#endregion

		private static KeyList LoadAndLog(string psFile, string psMasterKey)
		{
			try {
				var loList = ReadKeyList(psFile, psMasterKey);
				// Logs counts per status and type, e.g. "Active/DORVITEC 1, Legacy/Customer 2".
				moLogger.Info($"Herstellerschlüssel-Liste '{psFile}' geladen ({loList.Info}): "
				              + string.Join(", ",
				                            loList.Keys.GroupBy(poKey => $"{poKey.Status}/{poKey.ApplicationVendorType}")
				                                  .Select(poGroup => $"{poGroup.Key} {poGroup.Count()}")));
				return loList;
			}
			catch(Exception loEx) {
				moLogger.Error(loEx, $"Herstellerschlüssel-Liste '{psFile}' konnte nicht geladen werden.");
				throw;
			}
		}

		private static KeyListInfo ReadInfo(ItemStore poStore)
		{
			var loBlock = poStore.GetDataBlock(DataBlockId.DORVITEC_PublicVendorKeyInfos)
			              ?? throw new InvalidOperationException($"Der Block {DataBlockId.DORVITEC_PublicVendorKeyInfos} fehlt.");
			string lsVersion = loBlock.GetItem(InfoVersion)?.Value;
			// NumberStyles.None accepts only digits: " 3", "+3" or "-1" are rejected and a missing
			// item throws.
			if(!int.TryParse(lsVersion, NumberStyles.None, CultureInfo.InvariantCulture, out int lnVersion))
				throw new InvalidOperationException($"Version '{lsVersion}' ist ungültig.");
			string lsCreatedAt = loBlock.GetItem(InfoCreatedAt)?.Value;
			return new KeyListInfo {
				CustomerName = loBlock.GetItem(InfoCustomerName)?.Value,
				CustomerId = loBlock.GetItem(InfoCustomerId)?.Value,
				Version = lnVersion,
				CreatedAt = DateTime.TryParse(lsCreatedAt, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out DateTime ldCreatedAt)
					            ? ldCreatedAt
					            : (DateTime?) null,
				CreatedBy = loBlock.GetItem(InfoCreatedBy)?.Value,
			};
		}

		/// <summary>
		/// Validates that the registry can be initialized with the loaded list: no duplicate names or keys,
		/// the master key may not be an entry, and exactly one active DORVITEC key is needed.
		/// </summary>
		private static void ValidateKeys(Entry[] paKeys, RSAParameters poMaster)
		{
			// Pairwise check, O(n²) comparisons: for 10 entries that is 45 pairs.
			for(int i = 0; i < paKeys.Length; i++) {
				if(IsSameKey(paKeys[i].Parameters, poMaster))
					throw new InvalidOperationException($"Fehlkonfiguration: Der auditSuiteApplicationMaster ist als Arbeitsschlüssel '{paKeys[i].Name}' eingetragen.");
				for(int j = i + 1; j < paKeys.Length; j++) {
					var loA = paKeys[i];
					var loB = paKeys[j];
					if(string.Equals(loA.Name, loB.Name, StringComparison.OrdinalIgnoreCase))
						throw new InvalidOperationException($"Name '{loA.Name}' ist doppelt vorhanden.");
					if(loA.ApplicationVendorGuid == loB.ApplicationVendorGuid)
						throw new InvalidOperationException($"ApplicationVendorGuid {loA.ApplicationVendorGuid:D} ist bei '{loA.Name}' und '{loB.Name}' eingetragen.");
					if(IsSameKey(loA.Parameters, loB.Parameters))
						throw new InvalidOperationException($"Public Key ist bei '{loA.Name}' und '{loB.Name}' eingetragen.");
				}
			}
			string[] laActiveDorvitec = paKeys.Where(poKey => poKey.ApplicationVendorType == VendorType.DORVITEC
		                                        && poKey.Status == KeyStatus.Active)
				.Select(poKey => poKey.Name).ToArray();
			// GetActiveDorvitecKey relies on this rule; Single would throw if zero or several
			// entries matched.
			if(laActiveDorvitec.Length != 1)
				throw new InvalidOperationException($"Es muss genau ein aktiver DORVITEC-Key eingetragen sein, gefunden: "
				                                    + (laActiveDorvitec.Length == 0 ? "keiner" : string.Join(", ", laActiveDorvitec)) + ".");
		}

		/// <summary>
		/// SHA256 fingerprint of modulus and exponent, for comparing keys visually.
		/// </summary>
		private static string GetFingerprint(RSAParameters poParams)
		{
			// Hashes the modulus bytes followed by the exponent bytes, so the fingerprint does not
			// depend on the XML form.
			byte[] laData = poParams.Modulus.Concat(poParams.Exponent).ToArray();
			byte[] laHash;
			using(var loSha = new SHA256CryptoServiceProvider()) {
				laHash = loSha.ComputeHash(laData);
			}
			var loBuilder = new StringBuilder();
			for(int i = 0; i < laHash.Length; i++) {
				// Groups the 32 hash bytes in pairs, e.g. "A1B2 C3D4 ...", giving 16 groups of
				// four hex digits.
				if(i > 0 && i % 2 == 0)
					loBuilder.Append(' ');
				loBuilder.Append(laHash[i].ToString("X2", CultureInfo.InvariantCulture));
			}
			return loBuilder.ToString();
		}

		/// <summary>
		/// Canonical XML form of the public part, independent of the CSP serialization.
		/// Two public keys are equal if they are equal in modulus and exponent.
		/// </summary>
		private static string ToCanonicalXml(RSAParameters poParams)
		{
			// Both values come from ExportParameters, so equal keys always yield the same string;
			// this is the form stored in Entry.PublicKey.
			return $"<RSAKeyValue><Modulus>{Convert.ToBase64String(poParams.Modulus)}</Modulus><Exponent>{Convert.ToBase64String(poParams.Exponent)}</Exponent></RSAKeyValue>";
		}

		private static bool IsSameKey(RSAParameters poA, RSAParameters poB)
		{
			// Parameters without a modulus never count as equal, so a default RSAParameters
			// matches no key.
			return poA.Modulus != null && poB.Modulus != null
			       && poA.Modulus.SequenceEqual(poB.Modulus)
			       && poA.Exponent.SequenceEqual(poB.Exponent);
		}

		/// <summary>
		/// Interprets a public key in XML format as created by <c>ToXmlString(false)</c>.
		/// </summary>
		private static bool TryParse(string psPublicKey, out RSAParameters poParams)
		{
			poParams = default(RSAParameters);
			if(string.IsNullOrWhiteSpace(psPublicKey))
				return false;
			try {
				using(var loCsp = new RSACryptoServiceProvider()) {
					// The imported key must not be persisted in the machine's key container.
					loCsp.PersistKeyInCsp = false;
					loCsp.FromXmlString(psPublicKey);
					poParams = loCsp.ExportParameters(false);
				}
				// Only a public part is required; private parameters in the XML are dropped
				// because ExportParameters(false) exports the public part only.
				return poParams.Modulus != null && poParams.Exponent != null;
			}
			catch(Exception) {
				return false;
			}
		}
		#endregion
		#region Typen
		
		/// <summary>
		/// Single entry of the key list.
		/// </summary>
		public sealed class Entry
		{
			public string Name { get; }
			public Guid ApplicationVendorGuid { get; }
			public string PublicKey { get; }
			public KeyStatus Status { get; }
			public VendorType ApplicationVendorType { get; }
			public string Owner { get; }
			public string Fingerprint { get; }

			/// <summary>
			/// <c>true</c>, if the key belongs to a product purchasing license and can only be used for signing with the legacy password.
			/// </summary>
			public bool IsLegacy
			{
				get { return Status == KeyStatus.Legacy; }
			}

			/// <summary>
			/// <c>true</c>, if the key issues licenses for a package or sign tool: a DORVITEC key.
			/// </summary>
			public bool IsLicenseKey
			{
				get { return ApplicationVendorType == VendorType.DORVITEC; }
			}

			internal RSAParameters Parameters { get; }

			public Entry(KeyStatus peStatus, VendorType peApplicationVendorType, string psName, string psApplicationVendorGuid, string psPublicKey, string psOwner = null)
			{
				if(string.IsNullOrWhiteSpace(psName))
					throw new InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry: Name fehlt.");
				Name = psName.Trim();
				if(!Enum.IsDefined(typeof(KeyStatus), peStatus) || !Enum.IsDefined(typeof(VendorType), peApplicationVendorType))
					throw new InvalidOperationException($"Ungültiger Eintrag in PublicVendorKeyRegistry '{Name}': Status oder ApplicationVendorType ist ungültig.");
				Status = peStatus;
				ApplicationVendorType = peApplicationVendorType;
				// Guid.Empty is rejected so every entry has a distinct non-empty lookup key.
				if(string.IsNullOrWhiteSpace(psApplicationVendorGuid)
				   || !Guid.TryParse(psApplicationVendorGuid.Trim(), out Guid lgApplicationVendorGuid)
				   || lgApplicationVendorGuid == Guid.Empty)
					throw new InvalidOperationException($"Ungültiger Eintrag in PublicVendorKeyRegistry '{Name}': ApplicationVendorGuid '{psApplicationVendorGuid}' ist ungültig.");
				ApplicationVendorGuid = lgApplicationVendorGuid;
				if(!PublicVendorKeyRegistry.TryParse(psPublicKey, out var loParams))
					throw new InvalidOperationException($"Ungültiger Eintrag in PublicVendorKeyRegistry '{Name}': Public Key ist nicht lesbar.");
				PublicKey = PublicVendorKeyRegistry.ToCanonicalXml(loParams);
				Parameters = loParams;
				Fingerprint = PublicVendorKeyRegistry.GetFingerprint(loParams);
				// Blank owner values are normalized to null.
				Owner = string.IsNullOrWhiteSpace(psOwner) ? null : psOwner.Trim();
			}

			public override string ToString()
			{
				return $"{Name} ({ApplicationVendorGuid:D}, {Status}, {ApplicationVendorType})";
			}
		}


		/// <summary>
		/// Metadata of the key list.
		/// </summary>
		public sealed class KeyListInfo
		{
			public string CustomerName { get; set; }
			public string CustomerId { get; set; }
			public int Version { get; set; }
			public DateTime? CreatedAt { get; set; }
			public string CreatedBy { get; set; }

			public override string ToString()
			{
				// The creation time is shown in local time; missing fields appear as "-".
				return $"Version {Version.ToString(CultureInfo.InvariantCulture)}, Kunde {CustomerName ?? "-"} ({CustomerId ?? "-"}), erstellt am {CreatedAt?.ToLocalTime().ToString("dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture) ?? "-"} von {CreatedBy ?? "-"}";
			}
		}


		/// <summary>
		/// All entries and the metadata of the loaded <c>dorvitecNativeCore.dll</c>.
		/// </summary>
		public sealed class KeyList
		{
			public IReadOnlyList<Entry> Keys { get; }
			public KeyListInfo Info { get; }
			public string FilePath { get; }

			/// <summary>
			/// <c>true</c>, if the key list carries a legacy password that could unlock legacy signing.
			/// </summary>
			public bool HasLegacyPassword
			{
				// Null means either that the list has no legacy password or that it could not be
				// read.
				get { return LegacyPasswordHash != null; }
			}

			internal string LegacyPasswordHash { get; }

			internal KeyList(Entry[] poKeys, KeyListInfo poInfo, string psFilePath, string psLegacyPasswordHash)
			{
				// Wrapping the array keeps callers of GetAll from changing the loaded list.
				Keys = Array.AsReadOnly(poKeys);
				Info = poInfo;
				FilePath = psFilePath;
				LegacyPasswordHash = psLegacyPasswordHash;
			}
		}
		#endregion
	}
}
