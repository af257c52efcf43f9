using System;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace SignedStoreHandler
{
    /// <summary>
    /// Eintrag der Lookup-Tabelle.
    /// Ordnet einem Identifier eines Datentyps eine Gruppe zu.
    /// Der Identifier liegt gehasht und im Klartext vor.
    /// </summary>
    public class IdentifierEntry
    {
        private String _msKeyHash;        // Hash des Identifiers (Eindeutigkeit und manipulationssicher)
        private String _msIdentifier;     // Klartext-Identifier, über den Eintrag angezeigt und bearbeitet werden kann
        private DataBlockType _meType;    // Eindeutige Zugehörigkeit zu einem Datentyp
        private DataBlockId _meDataBlockId;   // Zugeordnete Gruppe

        /// <summary>
        /// Verweis auf den Store, dem der Entry (defensiv) zugeordnet ist.
        /// </summary>
        internal IdentifierEntryCollection Owner;

        /// <summary>
        /// Leaves every field at its default until the serializer sets the properties; the entry
        /// has no key hash until then.
        /// </summary>
        public IdentifierEntry()
        {
            // XML-Deserialisierung
        }

        /// <summary>
        /// Type and DataBlockId go through their setters and throw on undefined enum values; Owner
        /// is still null, so the setters do not block.
        /// </summary>
        public IdentifierEntry(DataBlockType peType, String psIdentifier, String psValue, DataBlockId peDataBlockId)
        {
            Type = peType;
            // Throws for a null or whitespace identifier before any plain-text field is set.
            _msKeyHash = HashHelper.KeyHash(psIdentifier);
            _msIdentifier = psIdentifier;
            Value = psValue;
            DataBlockId = peDataBlockId;
        }

        /// <summary>
        /// Hash des Identifiers (Groß-/Kleinschreibung relevant).
        /// Wird zur Eindeutigkeit innerhalb eines Datentyps verwendet.
        /// </summary>
        [XmlAttribute("Key")]
        public String KeyHash
        {
            get => _msKeyHash;
            [EditorBrowsable(EditorBrowsableState.Never)]
            set
            {
                // The owning collection indexes the entry by (Type, KeyHash); changing it while
                // owned would make the index stale.
                if (Owner != null)
                    throw new InvalidOperationException("Der Identifier kann nicht geändert werden, solange der Entry einem Store zugeordnet ist.");

                // A serialized value is accepted only as 64 lowercase hex characters; whether it
                // matches KeyText is checked separately by IdentifierMatchesHash.
                if (!HashHelper.IsKeyHash(value))
                    throw new InvalidDataException("Ungültiger Identifier '" + value + "': erwartet wird ein SHA-256-Hash (64 Hex-Zeichen).");

                _msKeyHash = value;
            }
        }

        /// <summary>
        /// Der Identifier im Klartext.
        /// </summary>
        [XmlAttribute("KeyText")]
        public String Identifier
        {
            get => _msIdentifier;
            [EditorBrowsable(EditorBrowsableState.Never)]
            set
            {
                // The plain text is not validated against the hash here, because XML
                // deserialization may set it before or after KeyHash.
                if (Owner != null)
                    throw new InvalidOperationException("Der Identifier kann nicht geändert werden, solange der Entry einem Store zugeordnet ist.");

                _msIdentifier = value;
            }
        }

        /// <summary>
        /// Wert des Identifiers.
        /// </summary>
        [XmlAttribute("Value")]
        public String Value { get; set; }

        /// <summary>
        /// Ob der KeyText zum Key-Hash passt.
        /// </summary>
        internal Boolean IdentifierMatchesHash() => !String.IsNullOrWhiteSpace(_msIdentifier) && String.Equals(HashHelper.KeyHash(_msIdentifier), _msKeyHash, StringComparison.Ordinal);

        /// <summary>
        /// Eindeutige Zugehörigkeit des Eintrags zu einem Datentyp.
        /// Innerhalb eines Datentyps muss der Identifier eindeutig sein (zweiter Schlüssel).
        /// </summary>
        [XmlAttribute("Type")]
        public DataBlockType Type
        {
            get => _meType;
            set
            {
                // Type is part of the collection's index key, so it is locked while owned.
                if (Owner != null)
                    throw new InvalidOperationException("Der Typ kann nicht geändert werden, solange der Entry einem Store zugeordnet ist.");

                // Casts of undefined numbers into the enum are rejected, including during
                // deserialization.
                if (!Enum.IsDefined(typeof(DataBlockType), value))
                    throw new ArgumentException("Unbekannter DataBlockType '" + value.ToString() + "'.");

                _meType = value;
            }
        }

        /// <summary>
        /// Die Gruppe, die dieser Eintrag auswählt.
        /// </summary>
        [XmlAttribute("DataBlock")]
        public DataBlockId DataBlockId
        {
            get => _meDataBlockId;
            set
            {
                // Locked while owned, like the index fields, even though the collection index does
                // not use it.
                if (Owner != null)
                    throw new InvalidOperationException("Die Gruppe kann nicht geändert werden, solange der Entry einem Store zugeordnet ist.");

                if (!Enum.IsDefined(typeof(DataBlockId), value))
                    throw new ArgumentException("Unbekannte DataBlockId '" + value.ToString() + "'.");

                _meDataBlockId = value;
            }
        }

        public override string ToString()
        {
            // Falls back to Value and then to the hash when no plain-text identifier is set.
            return _meType.ToString() + ": " + (_msIdentifier ?? Value ?? _msKeyHash) + " -> " + _meDataBlockId.ToString();
        }
    }
}
