/*
 * Reads and writes the plain XML wrapper inside the encrypted store file: a root element with a
 * format version attribute, optional KeyName and SignedAt elements, one Payload element and a
 * Signature element. ItemStore fills the public fields and calls Write before encryption. After
 * decryption it calls Read, either with the payload for verification or without it to peek at the
 * metadata. The payload is a MemoryStream whose content is embedded either as one nested XML
 * element or as Base64 text, as Encoding selects. The static helpers build the hash strings that
 * get signed, the restricted reader settings and the timestamps.
 */
using System;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace SignedStoreHandler
{
    /// <summary>
    /// Signierte XML-Datei mit Schlüsselname, Signaturzeitpunkt, Nutzlast und Signatur. Die Nutzlast ist
    /// entweder ein innerer XML-Block oder Base64-kodiert.
    /// </summary>
    internal sealed class SignedEnvelope
    {
        /// <summary>
        /// Read rejects every other value with NotSupportedException, so changing this constant
        /// makes files carrying the previous value unreadable.
        /// </summary>
        public const int CurrentFormatVersion = 1;

        private const string _msRootElement = "SignedItemStore";
        private const string _msFormatVersionAttribute = "FormatVersion";
        private const string _msKeyNameElement = "KeyName";
        private const string _msSignedAtElement = "SignedAt";
        private const string _msPayloadElement = "Payload";
        private const string _msEncodingAttribute = "Encoding";
        private const string _msSignatureElement = "Signature";
        /// <summary>
        /// The two prefixes keep a hash over raw payload bytes and a hash over canonical item
        /// content apart, so the two kinds of signed string never coincide, even for equal digests.
        /// </summary>
        private const string _msHashPrefix = "SHA256:";
        private const string _msContentHashPrefix = "CONTENT-SHA256:";
        /// <summary>
        /// Base64 is decoded in 64 KiB chunks instead of being read as one large string.
        /// </summary>
        private const int _miBase64ChunkSize = 64 * 1024;
        /// <summary>
        /// Resolved once, when the type is first used; NowGermany converts into this zone.
        /// </summary>
        private static readonly TimeZoneInfo _moGermanTimeZone = FindGermanTimeZone();

        /// <summary>
        /// Set by ItemStore before Write, or filled by Read; an element missing from the file
        /// leaves its field unset.
        /// </summary>
        public string KeyName;
        public DateTimeOffset? SignedAt;
        public PayloadEncoding Encoding;
        public MemoryStream Payload;
        public string Signature;

        /// <summary>
        /// Liefert den zu signierenden Inhalt einer Nutzlast: den SHA256-Hash der Nutzlast mit Präfix.
        /// </summary>
        public static string GetSignedContent(MemoryStream poPayload)
        {
            // GetBuffer may be longer than the data, so only the first Length bytes are hashed;
            // the stream's Position is neither used nor changed.
            return _msHashPrefix + HashHelper.Sha256Hex(poPayload.GetBuffer(), 0, (int)poPayload.Length);
        }

        /// <summary>
        /// Liefert den zu signierenden Inhalt bei <see cref="PayloadEncoding.Xml"/>: den SHA256-Hash des
        /// kanonischen Item-Inhalts mit eigenem Präfix.
        /// </summary>
        public static string GetSignedItemContent(MemoryStream poContent)
        {
            // Same as GetSignedContent, but over the bytes produced by SignedContentWriter and
            // with the other prefix.
            return _msContentHashPrefix + HashHelper.Sha256Hex(poContent.GetBuffer(), 0, (int)poContent.Length);
        }

        /// <summary>
        /// Einstellungen für die innere XML-Nutzlast: ohne Deklaration und ohne Einrückung.
        /// </summary>
        private static XmlWriterSettings CreatePayloadWriterSettings()
        {
            // Used only when Read copies an XML payload into its own stream; CloseOutput false
            // keeps that stream usable after the writer is disposed.
            return new XmlWriterSettings
            {
                Encoding = new UTF8Encoding(false),
                OmitXmlDeclaration = true,
                Indent = false,
                NewLineHandling = NewLineHandling.Entitize,
                CloseOutput = false
            };
        }

        /// <summary>
        /// With Xml encoding the payload must be one well-formed element, because it is parsed and
        /// re-emitted node by node rather than copied as bytes.
        /// </summary>
        public void Write(Stream poStream)
        {
            XmlWriterSettings loSettings = new XmlWriterSettings
            {
                Encoding = new UTF8Encoding(false),
                Indent = true,
                NewLineHandling = NewLineHandling.Entitize,
                CloseOutput = false // Die im Speicher stehende Datei wird direkt weiter gelesen.
            };

            using (XmlWriter loWriter = XmlWriter.Create(poStream, loSettings))
            {
                loWriter.WriteStartDocument();
                loWriter.WriteStartElement(_msRootElement);
                loWriter.WriteAttributeString(_msFormatVersionAttribute, CurrentFormatVersion.ToString(CultureInfo.InvariantCulture));
                // KeyName and SignedAt are left out when unset, and they then stay null when the
                // file is read.
                if (KeyName != null)
                {
                    loWriter.WriteElementString(_msKeyNameElement, KeyName);
                }

                if (SignedAt.HasValue)
                {
                    // The round-trip format keeps the offset, so ParseTimestamp restores both the
                    // same instant and the same offset.
                    loWriter.WriteElementString(_msSignedAtElement, SignedAt.Value.ToString("o", CultureInfo.InvariantCulture));
                }

                loWriter.WriteStartElement(_msPayloadElement);

                if (Encoding == PayloadEncoding.Base64)
                {
                    loWriter.WriteAttributeString(_msEncodingAttribute, "Base64");
                    // Only the first Length bytes of the buffer are encoded.
                    loWriter.WriteBase64(Payload.GetBuffer(), 0, (int)Payload.Length);
                }
                else
                {
                    loWriter.WriteAttributeString(_msEncodingAttribute, "Xml");
                    // Rewound so parsing starts at the first byte, whatever position the caller
                    // left.
                    Payload.Position = 0;

                    using (XmlReader loReader = XmlReader.Create(Payload, CreateSafeReaderSettings()))
                    {
                        loReader.MoveToContent();
                        // Copies the payload's root element and all its children into Payload,
                        // where the outer writer's indentation applies; with Xml encoding the
                        // signature covers the canonical item content, not these bytes.
                        loWriter.WriteNode(loReader, false);
                    }

                    // Rewound again so a later reader of Payload starts at the beginning.
                    Payload.Position = 0;
                }

                loWriter.WriteEndElement();
                loWriter.WriteElementString(_msSignatureElement, Signature);
                loWriter.WriteEndElement();
                loWriter.WriteEndDocument();
            }
        }

        /// <summary>
        /// Liest Rahmen, Signatur und Nutzlast aus einer zuvor entschlüsselten Datei.
        /// Ist <paramref name="pbReadPayload"/> <see langword="false"/>, werden nur Rahmen und Signatur ausgelesen (Peek).
        /// </summary>
        public static SignedEnvelope Read(Stream poStream, bool pbReadPayload)
        {
            // Fields that are not found stay null; ItemStore.ReadVerified rejects a missing
            // payload or signature.
            SignedEnvelope loResult = new SignedEnvelope();

            using (XmlReader loReader = XmlReader.Create(poStream, CreateSafeReaderSettings()))
            {
                if (loReader.MoveToContent() != XmlNodeType.Element || loReader.LocalName != _msRootElement)
                {
                    throw new InvalidDataException("Die Datei ist keine signierte Store-Datei (Element 'SignedItemStore' fehlt).");
                }

                string lsVersion = loReader.GetAttribute(_msFormatVersionAttribute);
                // A missing attribute gives null, which TryParse rejects, so it ends in the same
                // error as a non-numeric value.
                if (!int.TryParse(lsVersion, NumberStyles.Integer, CultureInfo.InvariantCulture, out int liVersion))
                {
                    throw new InvalidDataException("Die Formatversion der Store-Datei fehlt oder ist ungültig.");
                }

                if (liVersion != CurrentFormatVersion)
                {
                    throw new NotSupportedException("Die Formatversion " + liVersion + " der Store-Datei wird nicht unterstützt.");
                }

                // An empty root element yields an envelope with no fields set.
                if (loReader.IsEmptyElement)
                {
                    return loResult;
                }

                // Consumes the root start tag so the loop sees the root's children.
                loReader.ReadStartElement();

                // The loop stops at the root's end tag or at any non-element content; each case
                // must move the reader past its element, or the loop would see that element again.
                while (loReader.MoveToContent() == XmlNodeType.Element)
                {
                    switch (loReader.LocalName)
                    {
                        case _msKeyNameElement:
                            // If an element appears twice, the later value overwrites the earlier
                            // one.
                            loResult.KeyName = NormalizeKeyName(loReader.ReadElementContentAsString());
                            break;

                        case _msSignedAtElement:
                            loResult.SignedAt = ParseTimestamp(loReader.ReadElementContentAsString());
                            break;

                        case _msPayloadElement:
                            // The attribute is read before any branch advances the reader, because
                            // attributes are only available while the reader sits on the element;
                            // peeks therefore still learn the encoding.
                            loResult.Encoding = ParseEncoding(loReader.GetAttribute(_msEncodingAttribute));
                            if (!pbReadPayload)
                            {
                                // In peek mode the payload content is skipped and Payload stays
                                // null.
                                loReader.Skip();
                            }
                            else if (loResult.Encoding == PayloadEncoding.Xml)
                            {
                                loResult.Payload = ReadXmlElement(loReader);
                            }
                            else
                            {
                                loResult.Payload = ReadBase64Element(loReader);
                            }

                            break;

                        case _msSignatureElement:
                            loResult.Signature = loReader.ReadElementContentAsString();
                            break;

                        default:
                            // Unbekannte Elemente werden übersprungen.
                            loReader.Skip();
                            break;
                    }
                }
            }

            return loResult;
        }

        private static MemoryStream ReadBase64Element(XmlReader poReader)
        {
            MemoryStream loStream = new MemoryStream();

            // An empty Payload element gives an empty stream, which ReadVerified reports as a file
            // without content.
            if (poReader.IsEmptyElement)
            {
                poReader.Skip();
                return loStream;
            }

            byte[] loBuffer = new byte[_miBase64ChunkSize];
            int liRead;

            // Each call decodes at most one buffer; a return of 0 means the content is used up and
            // the reader has moved past the end tag.
            while ((liRead = poReader.ReadElementContentAsBase64(loBuffer, 0, loBuffer.Length)) > 0)
            {
                loStream.Write(loBuffer, 0, liRead);
            }

            // Rewound so hashing and deserialization read from the start.
            loStream.Position = 0;

            return loStream;
        }

        private static MemoryStream ReadXmlElement(XmlReader poReader)
        {
            MemoryStream loStream = new MemoryStream();

            if (poReader.IsEmptyElement)
            {
                poReader.Skip();
                return loStream;
            }

            poReader.ReadStartElement();
            // Without a child element the stream stays empty.
            if (poReader.MoveToContent() == XmlNodeType.Element)
            {
                using (XmlWriter loWriter = XmlWriter.Create(loStream, CreatePayloadWriterSettings()))
                {
                    // Das gesamte Teilelement wird als Nutzlast übernommen.
                    loWriter.WriteNode(poReader, false);
                }
            }

            // After the copied element only Payload's end tag may follow, so a second sibling
            // element or text content throws here.
            if (poReader.MoveToContent() != XmlNodeType.EndElement)
            {
                throw new InvalidDataException("Das Element 'Payload' darf genau ein Element enthalten.");
            }

            poReader.ReadEndElement();
            loStream.Position = 0;

            return loStream;
        }

        private static PayloadEncoding ParseEncoding(string psValue)
        {
            // A missing or empty attribute counts as Base64; the comparison is case-sensitive, so
            // "xml" throws.
            if (string.IsNullOrEmpty(psValue) || psValue == "Base64")
            {
                return PayloadEncoding.Base64;
            }

            if (psValue == "Xml")
            {
                return PayloadEncoding.Xml;
            }

            throw new NotSupportedException("Die Payload-Kodierung '" + psValue + "' wird nicht unterstützt.");
        }

        /// <summary>
        /// Sichere Leseeinstellungen gegen XXE und Entity-Expansion: DTDs sind verboten, kein XmlResolver.
        /// </summary>
        internal static XmlReaderSettings CreateSafeReaderSettings()
        {
            // ItemStore also uses these settings for its payload deserializer; whitespace-only
            // text is dropped, and CloseInput false leaves the caller's stream open for its own
            // using block.
            return new XmlReaderSettings
            {
                DtdProcessing = DtdProcessing.Prohibit,
                XmlResolver = null,
                IgnoreComments = true,
                IgnoreProcessingInstructions = true,
                IgnoreWhitespace = true,
                CloseInput = false
            };
        }

        /// <summary>
        /// Ein leerer oder nicht gesetzter Schlüsselname wird zu null, sonst wird er getrimmt.
        /// </summary>
        internal static string NormalizeKeyName(string psKeyName)
        {
            // Applied both when signing and when reading, so surrounding whitespace never
            // survives: "  main key " becomes "main key", and whitespace alone becomes null.
            if (string.IsNullOrWhiteSpace(psKeyName))
            {
                return null;
            }

            return psKeyName.Trim();
        }

        internal static string FormatUtc(DateTime pdValue)
        {
            // Converting to UTC first makes the same instant format identically on any machine;
            // ToUniversalTime treats a DateTime of kind Unspecified as local time.
            return pdValue.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Ein Datumswert ohne Zeitzone wird als UTC interpretiert. Ungültige Werte ergeben null.
        /// </summary>
        internal static DateTimeOffset? ParseTimestamp(string psValue)
        {
            if (string.IsNullOrWhiteSpace(psValue))
            {
                return null;
            }

            // AssumeUniversal only applies when the text has no offset: a value ending in +01:00
            // keeps that offset, while one without any is read with offset zero. Unparseable text
            // gives null instead of an error, so a bad SignedAt does not stop loading.
            if (!DateTimeOffset.TryParse(psValue.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out DateTimeOffset ldValue))
            {
                return null;
            }

            return ldValue;
        }

        /// <summary>
        /// Sucht die deutsche Zeitzone (Windows- oder IANA-Name); ist keine vorhanden, wird UTC verwendet.
        /// </summary>
        private static TimeZoneInfo FindGermanTimeZone()
        {
            // The Windows ID comes first, then the IANA ID used on other platforms; the first one
            // the system knows is returned.
            string[] lasCandidates = { "W. Europe Standard Time", "Europe/Berlin" };

            foreach (string lsCandidate in lasCandidates)
            {
                try
                {
                    return TimeZoneInfo.FindSystemTimeZoneById(lsCandidate);
                }
                catch (TimeZoneNotFoundException)
                {
                }
                catch (InvalidTimeZoneException)
                {
                }
            }

            // When neither zone is available, signing times are recorded in UTC with offset zero.
            return TimeZoneInfo.Utc;
        }

        internal static DateTimeOffset NowGermany()
        {
            // The result carries the German offset, which Write stores in the round-trip format.
            return TimeZoneInfo.ConvertTime(DateTimeOffset.UtcNow, _moGermanTimeZone);
        }
    }
}
