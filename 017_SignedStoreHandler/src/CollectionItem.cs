using System;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace SignedStoreHandler
{
    /// <summary>
    /// Ein Schlüssel-Wert-Paar innerhalb einer Gruppe.
    ///
    /// Der Key liegt als Hash und zusätzlich im Klartext vor, damit der gespeicherte Store lesbar bleibt.
    /// </summary>
    public sealed class CollectionItem
    {
        /// <summary>
        /// Indexed by ItemCollection, so it cannot change while the item belongs to a group.
        /// </summary>
        private String _msKeyHash;   // Eindeutigkeit und manipulationssicher
        private String _msKey;       // Name des Schlüssels im Klartext, so ist es über die Klasse lesbar

        /// <summary>
        /// Verweis auf die Gruppe, der das Item (defensiv) zugeordnet ist.
        /// </summary>
        internal ItemCollection Owner;

        public CollectionItem()
        {
            // XML-Deserialisierung
        }

        public CollectionItem(String psKey, String psValue)
        {
            // Throws for a null or whitespace key; the plain text is stored as given, so hashing
            // is case-sensitive.
            _msKeyHash = HashHelper.KeyHash(psKey);
            _msKey = psKey;
            Value = psValue;
        }

        /// <summary>
        /// Hash des Keys (Groß-/Kleinschreibung relevant).
        /// Wird zur Eindeutigkeit aller Items einer Gruppe verwendet.
        /// </summary>
        [XmlAttribute("Key")]
        public String KeyHash
        {
            get => _msKeyHash;
            [EditorBrowsable(EditorBrowsableState.Never)]
            set
            {
                // The owning group indexes items by this hash; changing it while owned would make
                // the index stale.
                if (Owner != null)
                    throw new InvalidOperationException("Der Key eines Items kann nicht geändert werden, solange es einer Gruppe zugeordnet ist.");

                // Only lowercase 64-character hex is accepted, as produced by HashHelper.
                if (!HashHelper.IsKeyHash(value))
                    throw new InvalidDataException("Ungültiger Item-Key '" + value + "': erwartet wird ein SHA-256-Hash (64 Hex-Zeichen).");

                _msKeyHash = value;
            }
        }

        /// <summary>
        /// Der Schlüssel im Klartext.
        /// </summary>
        [XmlAttribute("KeyText")]
        public String Key
        {
            get => _msKey;
            [EditorBrowsable(EditorBrowsableState.Never)]
            set
            {
                // The plain text is not checked against the hash here; KeyMatchesHash does that
                // separately.
                if (Owner != null)
                    throw new InvalidOperationException("Der Key eines Items kann nicht geändert werden, solange es einer Gruppe zugeordnet ist.");

                _msKey = value;
            }
        }

        /// <summary>
        /// Wert des Schlüssels.
        /// </summary>
        [XmlAttribute("Value")]
        public String Value { get; set; }

        /// <summary>
        /// Ob der KeyText zum Key-Hash passt.
        /// </summary>
        internal Boolean KeyMatchesHash() => !String.IsNullOrWhiteSpace(_msKey) && String.Equals(HashHelper.KeyHash(_msKey), _msKeyHash, StringComparison.Ordinal);

        /// <summary>
        /// Trägt den kanonischen Inhalt des Items ein.
        /// </summary>
        internal void WriteSignedContent(SignedContentWriter poWriter)
        {
            poWriter.Write("KeyText", _msKey);
            poWriter.Write("Value", Value);
        }

        public override String ToString()
        {
            // A hash-only item shows the first 12 hex characters of its hash.
            return (_msKey ?? (_msKeyHash == null ? "(ohne Key)" : _msKeyHash.Substring(0, 12) + "...")) + " = " + Value;
        }
    }
}
