using System;
using System.Xml.Serialization;

namespace SignedStoreHandler
{
    /// <summary>
    /// Eine Gruppe mit ihren Schlüssel-Wert-Paaren.
    /// </summary>
    public class DataBlock
    {
        private DataBlockId _meId;

        /// <summary>
        /// Verweis auf die Collection der Gruppen eines Stores, dem die Gruppe (defensiv) zugeordnet ist.
        /// </summary>
        internal DataBlockCollection Owner;

        /// <summary>
        /// Items exists from construction on, so XmlSerializer adds deserialized items through
        /// ItemCollection and they get validated.
        /// </summary>
        public DataBlock()
        {
            // XML-Deserialisierung
        }

        public DataBlock(DataBlockId peId)
        {
            // Goes through the Id setter, so an undefined enum value throws here.
            Id = peId;
        }

        /// <summary>
        /// Kennung der Gruppe.
        /// </summary>
        [XmlAttribute("Id")]
        public DataBlockId Id
        {
            get => _meId;
            set
            {
                // Id is the DataBlockCollection index key, so it is locked while the group is
                // owned.
                if (Owner != null)
                    throw new InvalidOperationException("Die Id kann nicht geändert werden, solange die Gruppe einem Store zugeordnet ist.");

                if (!Enum.IsDefined(typeof(DataBlockId), value))
                    throw new ArgumentException("Unbekannte DataBlockId '" + value.ToString() + "'.");

                _meId = value;
            }
        }

        /// <summary>
        /// Die Items der Gruppe.
        /// </summary>
        [XmlElement("Item")]
        public ItemCollection Items { get; } = new ItemCollection();

        [XmlIgnore]
        public Int32 Count => Items.Count;

        /// <summary>
        /// Fügt der Gruppe ein Paar hinzu.
        /// </summary>
        public CollectionItem AddItem(String psKey, String psValue)
        {
            // A null or whitespace key throws while the item is constructed; a duplicate key
            // throws in Items.Add.
            CollectionItem loItem = new CollectionItem(psKey, psValue);
            Items.Add(loItem);
            return loItem;
        }

        /// <summary>
        /// Entfernt ein Paar anhand des Keys. Liefert false, wenn der Key nicht vorhanden war.
        /// </summary>
        public Boolean RemoveItem(String psKey)
        {
            // A null or whitespace key becomes a null hash, so the method returns false instead of
            // throwing.
            return Items.RemoveByHash(HashHelper.TryKeyHash(psKey));
        }

        /// <summary>
        /// Gibt an, ob der Key in der Gruppe vorhanden ist.
        /// </summary>
        public Boolean ContainsKey(String psKey)
        {
            return GetItem(psKey) != null;
        }

        /// <summary>
        /// Liefert das Item zum Key oder NULL.
        /// </summary>
        public CollectionItem GetItem(String psKey)
        {
            // A null or whitespace key gives null rather than an exception.
            return Items.FindByHash(HashHelper.TryKeyHash(psKey));
        }

        /// <summary>
        /// Liefert das Item zum Key; false, wenn der Key nicht vorhanden ist.
        /// </summary>
        public Boolean TryGetItem(String psKey, out CollectionItem poItem)
        {
            poItem = GetItem(psKey);
            return poItem != null;
        }

        public override String ToString()
        {
            return _meId.ToString() + " (" + Items.Count.ToString() + " Items)";
        }
    }
}
