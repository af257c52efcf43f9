using dorlaVik;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace SignedStoreHandler
{
    /// <summary>
    /// Der <see cref="ItemStore"/> verwaltet mehrere <see cref="DataBlock"/>-Objekte, von denen jedes eine eigene
    /// <see cref="DataBlockId"/> hat.
    /// </summary>
    /// <remarks>
    /// Wenn keine Datei geladen wird, entspricht der Zustand dem leeren Store ohne DataBlocks.
    /// </remarks>
    [XmlRoot("ItemStore")]
    public class ItemStore
    {
        /// <summary>
        /// One serializer instance is shared by Save, Load and ToXml, because building an
        /// XmlSerializer for a type is costly and the instance can be reused.
        /// </summary>
        private static readonly XmlSerializer _moSerializer = new XmlSerializer(typeof(ItemStore));
        // Ohne xmlns-Attribute.
        private static readonly XmlSerializerNamespaces _moNoNamespaces = CreateNoNamespaces();
        /// <summary>Versions-Nummer des Datenmodells. Dateien mit einer anderen Version als
        /// <see cref="CurrentVersion"/> werden beim Laden abgewiesen.</summary>
        [XmlAttribute("Version")]
        public int Version
        {
            get;
            set;
        } = CurrentVersion;

        /// <summary>
        /// Stored in the Version attribute and written into the signed content, so it cannot be
        /// changed in a file without breaking the signature. Loading accepts only this exact value.
        /// </summary>
        public const int CurrentVersion = 2;

        /// <summary>
        /// Alle DataBlocks des Stores. DataBlockId.None ist für diese Blöcke nicht erlaubt.
        /// </summary>
        [XmlElement("DataBlock")]
        public DataBlockCollection DataBlocks
        {
            get;
        } = new DataBlockCollection();

        /// <summary>
        /// Identifier-Registry; jeder Eintrag verweist auf eine DataBlock-Adresse.
        /// </summary>
        [XmlElement("IdentifierEntry")]
        public IdentifierEntryCollection IdentifierEntries
        {
            get;
        } = new IdentifierEntryCollection();

        /// <summary>
        /// Kodierung der Nutzlast im signierten Umschlag. Beim Öffnen wird sie aus der Datei übernommen.
        /// </summary>
        [XmlIgnore]
        public PayloadEncoding PayloadEncoding
        {
            get;
            set;
        } = PayloadEncoding.Xml;

        /// <summary>
        /// Name des öffentlichen Schlüssels, mit dem die Datei signiert wurde. Beim Speichern wird das Feld
        /// aus dem signierten Umschlag befüllt. Wird kein Schlüssel angegeben, bleibt es leer.
        /// </summary>
        [XmlIgnore]
        public string KeyName
        {
            get;
            private set;
        }

        /// <summary>
        /// Zeitpunkt der Signierung (deutsche Zeitzone). Beim Speichern wird das Feld aus dem signierten Umschlag befüllt.
        /// </summary>
        [XmlIgnore]
        public DateTimeOffset? SignedAt
        {
            get;
            private set;
        }

        // ------------------------------------------------------------------
        // Routing
        // ------------------------------------------------------------------

        /// <summary>
        /// Fügt den verwalteten DataBlocks einen neuen <see cref="DataBlock"/> hinzu.
        /// </summary>
        public DataBlock AddDataBlock(DataBlockId peDataBlockId)
        {
            // This does not check for duplicates. A second block with the same id is stored as it
            // is, and later lookups go through FindById.
            DataBlock loBlock = new DataBlock(peDataBlockId);
            this.DataBlocks.Add(loBlock);

            return loBlock;
        }

        /// <summary>
        /// Liefert die vorhandene DataBlock für die angegebene Id oder ergänzt sie. 
        /// </summary>
        public DataBlock GetOrAddDataBlock(DataBlockId peDataBlockId)
        {
            // The lookup runs first, so an existing block is returned and no second one is created
            // for the same id.
            return (this.GetDataBlock(peDataBlockId) ?? this.AddDataBlock(peDataBlockId));
        }

        /// <summary>
        /// Liefert die DataBlock mit der angegebenen Id (null, wenn sie nicht existiert).
        /// </summary>
        public DataBlock GetDataBlock(DataBlockId peDataBlockId)
        {
            return this.DataBlocks.FindById(peDataBlockId);
        }

        /// <summary>
        /// Entfernt die DataBlock mit der angegebenen Id und alle Registry-Einträge, die auf sie verweisen.
        /// </summary>
        public bool RemoveDataBlock(DataBlockId peDataBlockId)
        {
            DataBlock loBlock = this.GetDataBlock(peDataBlockId);

            if (loBlock == null)
            {
                return false;
            }

            // Die Registry wird nur synchron zu DataBlocks verändert; verwaiste Einträge werden nicht toleriert.
            foreach (IdentifierEntry loEntry in this.IdentifierEntries.Where(poE => poE.DataBlockId == peDataBlockId).ToList())
            {
                this.IdentifierEntries.Remove(loEntry);
            }

            // The entries pointing to the block are removed before the block itself. If that step
            // were skipped, the next load would reject the file, because each IdentifierEntry must
            // point to an existing block.
            return this.DataBlocks.Remove(loBlock);
        }

        /// <summary>
        /// Fügt einen Identifier-Eintrag für den angegebenen Typ hinzu.
        /// Die referenzierte DataBlock muss bereits existieren.
        /// </summary>
        public IdentifierEntry AddIdentifierEntry(DataBlockType peType, string psIdentifier, string psValue, DataBlockId peDataBlockId)
        {
            // This enforces the same rule that loading checks, so the store can never hold an
            // entry whose target block is missing.
            if (this.GetDataBlock(peDataBlockId) == null)
            {
                throw new ArgumentException("Die DataBlock '" + peDataBlockId.ToString() + "' ist nicht vorhanden.", nameof(peDataBlockId));
            }

            IdentifierEntry loEntry = new IdentifierEntry(peType, psIdentifier, psValue, peDataBlockId);
            this.IdentifierEntries.Add(loEntry);

            return loEntry;
        }

        /// <summary>
        /// Liefert den Identifier-Eintrag für den Typ und Identifier oder null.
        /// </summary>
        public IdentifierEntry GetIdentifierEntry(DataBlockType peType, string psIdentifier)
        {
            // Lookups use the hash of the identifier, not the plain text, so they match the
            // KeyHash that the entries store.
            return this.IdentifierEntries.Find(peType, HashHelper.TryKeyHash(psIdentifier));
        }

        /// <summary>
        /// True, wenn der Typ einen passenden Eintrag für den Identifier enthält.
        /// </summary>
        public bool ContainsIdentifier(DataBlockType peType, string psIdentifier)
        {
            return (this.GetIdentifierEntry(peType, psIdentifier) != null);
        }

        /// <summary>
        /// Entfernt den Identifier-Eintrag für den Typ und Identifier.
        /// </summary>
        public bool RemoveIdentifierEntry(DataBlockType peType, string psIdentifier)
        {
            return this.IdentifierEntries.Remove(peType, HashHelper.TryKeyHash(psIdentifier));
        }

        // ------------------------------------------------------------------
        // Modulare Datenladung: Identifier -> Registry -> DataBlockId -> DataBlock -> Item
        // ------------------------------------------------------------------

        /// <summary>
        /// Sucht über Typ und Identifier die DataBlock (null wenn kein passender Eintrag da ist). So lädt
        /// das richtige Modul gezielt seine eigenen Daten.
        /// </summary>
        public DataBlock GetDataBlock(DataBlockType peType, string psIdentifier)
        {
            IdentifierEntry loEntry = this.GetIdentifierEntry(peType, psIdentifier);
            return (loEntry == null) ? null : this.GetDataBlock(loEntry.DataBlockId);
        }

        /// <summary>
        /// Sucht über Typ und Identifier ein Item innerhalb der zugeordneten DataBlock (null, wenn der Eintrag,
        /// die DataBlock oder das Item fehlt).
        /// </summary>
        public CollectionItem GetItem(DataBlockType peType, string psIdentifier, string psItemKey)
        {
            DataBlock loBlock = this.GetDataBlock(peType, psIdentifier);
            return (loBlock == null) ? null : loBlock.GetItem(psItemKey);
        }

        /// <summary>
        /// True, wenn der angegebene ItemKey in der über Typ und Identifier zugeordneten DataBlock vorhanden ist.
        /// </summary>
        public bool ContainsItem(DataBlockType peType, string psIdentifier, string psItemKey)
        {
            return (this.GetItem(peType, psIdentifier, psItemKey) != null);
        }

        /// <summary>
        /// Liefert die ItemKey/Value-Paare (Tuple: Value1=ItemKey, Value2=Value) der angegebenen DataBlock
        /// als IReadOnlyDictionary (Schlüssel = KeyHash). Wenn die DataBlock nicht existiert, ist das
        /// Resultat leer.
        /// </summary>
        public IReadOnlyDictionary<string, Tuple<string, string>> GetItemTuples(DataBlockId peDataBlockId)
        {
            // A duplicate KeyHash inside one block would make Add throw an ArgumentException.
            Dictionary<string, Tuple<string, string>> loDictionary = new Dictionary<string, Tuple<string, string>>(StringComparer.Ordinal); 
            DataBlock loBlock = this.GetDataBlock(peDataBlockId);

            if (loBlock != null)
            {
                foreach (CollectionItem loItem in loBlock.Items)
                {
                    loDictionary.Add(loItem.KeyHash, Tuple.Create(loItem.Key, loItem.Value));
                }
            }                         

            return loDictionary;
        }

        /// <summary>
        /// Liefert die ItemKey/Value-Paare der angegebenen DataBlock als IReadOnlyDictionary
        /// (Schlüssel = ItemKey). Wenn die DataBlock nicht existiert, ist das Resultat leer.
        /// </summary>
        public IReadOnlyDictionary<string, string> GetItemValues(DataBlockId peDataBlockId)
        {
            Dictionary<string, string> loDictionary = new Dictionary<string, string>(StringComparer.Ordinal);
            DataBlock loBlock = this.GetDataBlock(peDataBlockId);

            if (loBlock != null)
            {
                foreach (CollectionItem loItem in loBlock.Items)
                {
                    // Two items with the same plain-text key would make Add throw.
                    loDictionary.Add(loItem.Key, loItem.Value);
                }
            }

            return loDictionary;
        }

        /// <summary>
        /// Liefert die Identifier/Value-Paare aller Registry-Einträge eines Typs als IReadOnlyDictionary
        /// (Schlüssel = KeyHash).
        /// </summary>
        public IReadOnlyDictionary<string, Tuple<string, string>> GetIdentifierTuples(DataBlockType peType)
        {
            var loDictionary = new Dictionary<string, Tuple<string, string>>(StringComparer.Ordinal);

            foreach (IdentifierEntry loEntry in this.IdentifierEntries.Where(poE => poE.Type == peType))
            {
                // Two entries of the same type with the same KeyHash would make Add throw.
                loDictionary.Add(loEntry.KeyHash, Tuple.Create(loEntry.Identifier, loEntry.Value));
            }

            IReadOnlyDictionary<string, Tuple<string, string>> loResult = loDictionary;
            return loResult;
        }

        /// <summary>
        /// Liefert die Identifier/Value-Paare aller Registry-Einträge eines Typs als IReadOnlyDictionary
        /// (Schlüssel = Identifier).
        /// </summary>
        public IReadOnlyDictionary<string, string> GetIdentifierValues(DataBlockType peType)
        {
            var loDictionary = new Dictionary<string, string>(StringComparer.Ordinal);

            foreach (IdentifierEntry loEntry in this.IdentifierEntries.Where(poE => poE.Type == peType))
            {
                loDictionary.Add(loEntry.Identifier, loEntry.Value);
            }

            IReadOnlyDictionary<string, string> loResult = loDictionary;
            return loResult;
        }

        /// <summary>
        /// Speichert den Store. Die signierte XML-Datei wird vollständig im Speicher erstellt, mit dem
        /// angegebenen Vendor-Schlüssel signiert und verschlüsselt zunächst in eine temporäre Datei geschrieben.
        /// Danach wird die temporäre Datei in den endgültigen Dateinamen überführt.
        /// </summary>
        public void SaveEncrypted(string psFilename, VendorKey poVendorKey, string psKeyName = null)
        {
            if (string.IsNullOrWhiteSpace(psFilename))
            {
                throw new ArgumentException("Es wurde kein Dateiname angegeben.", nameof(psFilename));
            }

            // Signing and encryption happen completely in memory before any file is touched. If
            // they fail, the existing file stays unchanged.
            SignedEnvelope loEnvelope = CreateSignedEnvelope(poVendorKey, psKeyName);
            byte[] loEncryptedData = EncryptEnvelope(loEnvelope);
            // The temporary file sits next to the target, so the later Move or Replace stays on
            // the same volume.
            string lsTempFile = psFilename + ".tmp";

            try
            {
                File.WriteAllBytes(lsTempFile, loEncryptedData);
                // The target file is only replaced after the temporary file has been written in
                // full.
                ReplaceFile(lsTempFile, psFilename);
            }
            catch
            {
                // Eine halb geschriebene temporäre Datei wird nicht liegengelassen.
                TryDeleteFile(lsTempFile);
                throw;
            }

            // KeyName and SignedAt are updated only after a successful save, so a failed save
            // leaves the previous signature data in place.
            ApplySignatureInfo(loEnvelope);
        }

        private static byte[] EncryptEnvelope(SignedEnvelope poEnvelope)
        {
            using (MemoryStream loXmlStream = new MemoryStream())
            {
                poEnvelope.Write(loXmlStream);
                // GetBuffer can return more bytes than were written, so only the first Length
                // bytes are encrypted.
                return StoreCipher.Encrypt(loXmlStream.GetBuffer(), 0, (int)loXmlStream.Length);
            }
        }

        private SignedEnvelope CreateSignedEnvelope(VendorKey poVendorKey, string psKeyName)
        {
            if (poVendorKey == null)
            {
                throw new ArgumentNullException(nameof(poVendorKey));
            }

            // The version is reset to the current value before signing, so a file is always
            // written with CurrentVersion.
            Version = CurrentVersion;
            MemoryStream loPayload = SerializePayload();

            // Bei XML-Nutzlast wird der kanonische Item-Inhalt signiert, sonst der Hash der Nutzlast.
            string lsSignedContent = PayloadEncoding == PayloadEncoding.Xml
                ? GetSignedItemContent()
                : SignedEnvelope.GetSignedContent(loPayload);

            // With XML encoding the signature covers the canonical item content, not the XML
            // bytes. Formatting changes in the payload therefore do not break the signature, but
            // any change to content does.
            string lsSignature = poVendorKey.CreateSignature(lsSignedContent);

            if (string.IsNullOrEmpty(lsSignature))
            {
                throw new InvalidOperationException("Es konnte keine Signatur erstellt werden.");
            }

            return new SignedEnvelope
            {
                KeyName = SignedEnvelope.NormalizeKeyName(psKeyName),
                SignedAt = SignedEnvelope.NowGermany(),
                Encoding = PayloadEncoding,
                Payload = loPayload,
                Signature = lsSignature
            };
        }

        private void ApplySignatureInfo(SignedEnvelope poEnvelope)
        {
            KeyName = poEnvelope.KeyName;
            SignedAt = poEnvelope.SignedAt;
        }

        /// <summary>
        /// Serialisiert den Store in einen Speicherstream. Der Stream wird erst nach dem Signieren
        /// für <see cref="SignedEnvelope.Write"/> wiederverwendet.
        /// </summary>
        private MemoryStream SerializePayload()
        {
            // The stream is not disposed here; the SignedEnvelope takes it over as its Payload.
            MemoryStream loStream = new MemoryStream();
            XmlWriterSettings loSettings = new XmlWriterSettings
            {
                Encoding = new UTF8Encoding(false),
                OmitXmlDeclaration = true,
                Indent = false,
                CloseOutput = false // Der Stream wird nach dem Schreiben noch gelesen.
            };

            using (XmlWriter loWriter = XmlWriter.Create(loStream, loSettings))
            {
                _moSerializer.Serialize(loWriter, this, _moNoNamespaces);
            }

            // The position is reset to 0 because the signer and Write read the stream from the
            // beginning.
            loStream.Position = 0;

            return loStream;
        }

        private static void ReplaceFile(string psTempFile, string psFilename)
        {
            // File.Replace requires the target to exist, so a first save uses Move instead.
            if (!File.Exists(psFilename))
            {
                File.Move(psTempFile, psFilename);
                return;
            }

            try
            {
                // Replace tauscht die Datei ohne Backup aus.
                File.Replace(psTempFile, psFilename, null);
            }
            catch (IOException)
            {
                // Wenn das Dateisystem Replace nicht unterstützt, wird kopiert und die temporäre Datei gelöscht.
                File.Copy(psTempFile, psFilename, true);
                // This fallback is not atomic. If a crash happens between Copy and Delete, the
                // target is already new and only the temporary file is left over.
                File.Delete(psTempFile);
            }
        }

        /// <summary>
        /// Entfernt eine temporäre Datei, falls sie existiert. Fehler beim Löschen werden ignoriert.
        /// </summary>
        private static void TryDeleteFile(string psFilename)
        {
            try
            {
                if (File.Exists(psFilename))
                {
                    File.Delete(psFilename);
                }
            }
            catch (Exception)
            {
                // Ein Fehler beim Aufräumen soll den ursprünglichen Fehler nicht verdecken.
            }
        }

        /// <summary>
        /// Lädt einen ItemStore aus einer verschlüsselten, signierten Datei und prüft die Signatur
        /// (per dorlaVik) mit dem angegebenen öffentlichen Schlüssel. Ist die Signatur ungültig oder
        /// fehlt sie, wird eine <see cref="SignatureVerificationException"/> ausgelöst.
        /// </summary>
        public static ItemStore OpenEncrypted(string psFilename, string psPublicKeyXml)
        {
            if (string.IsNullOrWhiteSpace(psFilename))
            {
                throw new ArgumentException("Es wurde kein Dateiname angegeben.", nameof(psFilename));
            }

            if (string.IsNullOrWhiteSpace(psPublicKeyXml))
            {
                throw new ArgumentException("Es wurde kein Public Key zur Signaturprüfung angegeben.", nameof(psPublicKeyXml));
            }

            // Decryption errors and file errors are not caught here and reach the caller
            // unchanged. Only XML errors are turned into InvalidDataException.
            using (MemoryStream loStream = ReadDecrypted(psFilename))
            {
                try
                {
                    return ReadVerified(loStream, psPublicKeyXml);
                }
                catch (XmlException ex)
                {
                    throw CreateDamagedException(ex);
                }
            }
        }

        /// <summary>
        /// Wie <see cref="OpenEncrypted"/>, löst aber keine Exception aus. Bei einem Fehler wird false
        /// geliefert und die Fehlermeldung in <paramref name="psError"/> zurückgegeben.
        /// </summary>
        public static bool TryOpenEncrypted(string psFilename, string psPublicKeyXml, out ItemStore poStore, out string psError)
        {
            poStore = null;
            psError = null;

            try
            {
                poStore = OpenEncrypted(psFilename, psPublicKeyXml);
                return true;
            }
            catch (Exception ex)
            {
                // Every kind of exception ends up as a message only, including argument errors and
                // signature errors.
                psError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Entschlüsselt einen ItemStore und liest nur Schlüsselname und Signaturzeitpunkt aus, ohne
        /// die Signatur zu prüfen oder die Nutzlast zu laden.
        /// </summary>
        public static SignatureInfo PeekEncryptedSignatureInfo(string psFilename)
        {
            if (string.IsNullOrWhiteSpace(psFilename))
            {
                throw new ArgumentException("Es wurde kein Dateiname angegeben.", nameof(psFilename));
            }

            using (MemoryStream loStream = ReadDecrypted(psFilename))
            {
                try
                {
                    // The payload is skipped without being read, and the data is not verified. The
                    // returned values must therefore not be trusted.
                    SignedEnvelope loEnvelope = SignedEnvelope.Read(loStream, false);
                    return new SignatureInfo(loEnvelope.KeyName, loEnvelope.SignedAt);
                }
                catch (XmlException ex)
                {
                    throw CreateDamagedException(ex);
                }
            }
        }

        private static MemoryStream ReadDecrypted(string psFilename)
        {
            byte[] loCipherData = File.ReadAllBytes(psFilename);
            byte[] loPlainData = StoreCipher.Decrypt(loCipherData);
            // The stream is read-only. On this path only reads happen and nothing is written back.
            return new MemoryStream(loPlainData, false);
        }

        private static InvalidDataException CreateDamagedException(XmlException poException)
        {
            return new InvalidDataException("Die Daten sind keine verschlüsselte Store-Datei oder beschädigt.", poException);
        }

        /// <summary>
        /// Liest den signierten Umschlag ein, prüft die Signatur mit dem öffentlichen Schlüssel und liefert
        /// den deserialisierten Store mit den Signaturdaten.
        /// </summary>
        private static ItemStore ReadVerified(Stream poStream, string psPublicKeyXml)
        {
            SignedEnvelope loEnvelope = SignedEnvelope.Read(poStream, true);

            // These checks come before deserialization, so an empty or unsigned file fails with
            // SignatureVerificationException rather than an XML error.
            if (loEnvelope.Payload == null || loEnvelope.Payload.Length == 0)
            {
                throw new SignatureVerificationException("Die Datei enthält keinen Inhalt.");
            }

            if (string.IsNullOrWhiteSpace(loEnvelope.Signature))
            {
                throw new SignatureVerificationException("Die Datei ist nicht signiert.");
            }

            ItemStore loStore = null;
            string lsSignedContent;

            if (loEnvelope.Encoding == PayloadEncoding.Xml)
            {
                // With XML encoding the payload must be deserialized before verification, because
                // the signed content is computed from the deserialized objects. Its structural
                // checks therefore run before the signature check.
                loStore = DeserializePayload(loEnvelope.Payload);
                lsSignedContent = loStore.GetSignedItemContent();
            }
            else
            {
                lsSignedContent = SignedEnvelope.GetSignedContent(loEnvelope.Payload);
            }

            bool lbValid;

            try
            {
                // Trim removes whitespace around the signature, such as the kind that indented XML
                // can add.
                lbValid = new VerifyHandler().VerifySignature(lsSignedContent, loEnvelope.Signature.Trim(), psPublicKeyXml);
            }
            catch (Exception ex)
            {
                // Any exception from the verifier becomes a SignatureVerificationException, so
                // callers only need to handle one exception type for signature problems.
                throw new SignatureVerificationException("Die Signatur konnte nicht geprüft werden: " + ex.Message, ex);
            }

            if (!lbValid)
            {
                throw new SignatureVerificationException("Die Signatur ist ungültig oder passt nicht zum angegebenen Public Key.");
            }

            // Somit ist die Datei signiert und passt zum angegebenen Public Key.
            if (loStore == null)
            {
                // With Base64 the signature covers the raw payload bytes, so deserialization only
                // happens after a successful check.
                loStore = DeserializePayload(loEnvelope.Payload);
            }

            loStore.KeyName = loEnvelope.KeyName;
            loStore.SignedAt = loEnvelope.SignedAt;
            loStore.PayloadEncoding = loEnvelope.Encoding;

            return loStore;
        }

        private static ItemStore DeserializePayload(MemoryStream poPayload)
        {
            ItemStore loStore;

            try
            {
                XmlDeserializationEvents loEvents = new XmlDeserializationEvents
                {
                    // Ein unbekanntes Element würde von XmlSerializer sonst still übergangen und nicht erneut gespeichert.
                    OnUnknownElement = delegate(object poSender, XmlElementEventArgs poArgs)
                    {
                        // This is thrown from the event handler, so XmlSerializer wraps it in an
                        // InvalidOperationException, which the catch below turns into an
                        // InvalidDataException.
                        throw new NotSupportedException("Unbekanntes Element '" + poArgs.Element.Name +
                                                        "' im Store (Zeile " + poArgs.LineNumber + "). " +
                                                        "Die Datei wurde evtl. mit einer neueren Version erstellt.");
                    }
                };

                using (XmlReader loReader = XmlReader.Create(poPayload, SignedEnvelope.CreateSafeReaderSettings()))
                {
                    loStore = (ItemStore)_moSerializer.Deserialize(loReader, null, loEvents);
                }
            }
            catch (InvalidOperationException ex)
            {
                // XmlSerializer schachtelt den eigentlichen Grund gern in InnerException.
                throw new InvalidDataException("Der Inhalt der Datei ist ungültig: " +
                                               (ex.InnerException?.Message ?? ex.Message), ex);
            }

            // Both older and newer versions are rejected, and there is no migration. Only
            // CurrentVersion is accepted.
            if (loStore.Version > CurrentVersion)
            {
                throw new NotSupportedException("Die Version " + loStore.Version + " des Stores wird nicht unterstützt.");
            }

            if (loStore.Version < CurrentVersion)
            {
                throw new NotSupportedException("Die Version " + loStore.Version + " des Stores wird nicht mehr unterstützt. Die Datei muss neu erzeugt werden.");
            }

            // Items ohne Klartext-Key oder mit nicht passendem Hash sowie Registry-Einträge ohne Ziel
            // werden bereits beim Laden abgewiesen.
            foreach (DataBlock loBlock in loStore.DataBlocks)
            {
                foreach (CollectionItem loItem in loBlock.Items)
                {
                    // Each plain-text key must produce its stored hash, because lookups and the
                    // signed content both use the hash.
                    if (!loItem.KeyMatchesHash())
                    {
                        throw new InvalidDataException("Der Inhalt der Datei ist ungültig: Ein Item der DataBlock '" +
                                                       loBlock.Id.ToString() + "' hat keinen oder einen nicht passenden Klartext-Key.");
                    }
                }
            }

            foreach (IdentifierEntry loEntry in loStore.IdentifierEntries)
            {
                if (loStore.GetDataBlock(loEntry.DataBlockId) == null)
                {
                    throw new InvalidDataException("Der Inhalt der Datei ist ungültig: Ein IdentifierEntry verweist auf die nicht vorhandene DataBlock '" +
                                                   loEntry.DataBlockId.ToString() + "'.");
                }

                if (!loEntry.IdentifierMatchesHash())
                {
                    throw new InvalidDataException("Der Inhalt der Datei ist ungültig: Ein IdentifierEntry vom Typ '" +
                                                   loEntry.Type.ToString() + "' hat keinen oder einen nicht passenden Klartext-Identifier.");
                }
            }

            return loStore;
        }

        private string GetSignedItemContent()
        {
            using (MemoryStream loStream = new MemoryStream())
            {
                SignedContentWriter loWriter = new SignedContentWriter(loStream);

                // The format tag is part of the signed content. If the layout of this content
                // changes, the tag must change too, otherwise old signatures would be read against
                // a new meaning.
                loWriter.Write("Format", "SignedStoreHandler.Content/2");
                loWriter.Write("Version", Version);

                // Sorting makes the content independent of the order in the collection. Two stores
                // with the same content give the same bytes and therefore the same hash.
                List<DataBlock> loBlocks = this.DataBlocks
                    .OrderBy(poG => poG.Id.ToString(), StringComparer.Ordinal)
                    .ToList();

                loWriter.WriteCount(loBlocks.Count);

                foreach (DataBlock loBlock in loBlocks)
                {
                    loWriter.Write("DataBlock", loBlock.Id.ToString());

                    // Items are sorted by KeyHash with ordinal comparison, so the order does not
                    // depend on culture.
                    List<CollectionItem> loItems = loBlock.Items.OrderBy (poI => poI.KeyHash, StringComparer.Ordinal).ToList();

                    loWriter.WriteCount(loItems.Count);

                    foreach (CollectionItem loItem in loItems)
                    {
                        loWriter.Write("Key", loItem.KeyHash);
                        loItem.WriteSignedContent(loWriter);
                        loWriter.WriteEnd();
                    }
                }

                List<IdentifierEntry> loEntries = this.IdentifierEntries
                    .OrderBy(poE => poE.Type.ToString(), StringComparer.Ordinal)
                    .ThenBy(poE => poE.KeyHash, StringComparer.Ordinal)
                    .ToList();

                loWriter.WriteCount(loEntries.Count);

                foreach (IdentifierEntry loEntry in loEntries)
                {
                    loWriter.Write("Type", loEntry.Type.ToString());
                    loWriter.Write("Identifier", loEntry.KeyHash);
                    // Both the plain-text identifier and its hash are signed, so neither of them
                    // can be changed on its own.
                    loWriter.Write("IdentifierText", loEntry.Identifier);
                    loWriter.Write("Value", loEntry.Value);
                    loWriter.Write("DataBlock", loEntry.DataBlockId.ToString());
                    loWriter.WriteEnd();
                }

                // Flush must come before the hash; otherwise bytes still buffered in the
                // BinaryWriter would be missing from the content.
                loWriter.Flush();
                return SignedEnvelope.GetSignedItemContent(loStream);
            }
        }

        /// <summary>
        /// Serialisiert den Store als XML-String.
        /// </summary>
        public string ToXml()
        {
            StringBuilder loBuilder = new StringBuilder();
            XmlWriterSettings loSettings = new XmlWriterSettings
            {
                Indent = true,
                OmitXmlDeclaration = true
            };

            using (XmlWriter loWriter = XmlWriter.Create(loBuilder, loSettings))
            {
                _moSerializer.Serialize(loWriter, this, _moNoNamespaces);
            }

            return loBuilder.ToString();
        }

        private static XmlSerializerNamespaces CreateNoNamespaces()
        {
            XmlSerializerNamespaces loNamespaces = new XmlSerializerNamespaces();
            // An empty prefix mapped to an empty namespace stops XmlSerializer from writing the
            // xsi and xsd xmlns attributes.
            loNamespaces.Add(string.Empty, string.Empty);

            return loNamespaces;
        }
    }
}
