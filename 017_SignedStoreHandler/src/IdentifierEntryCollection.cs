/*
 * Holds the store's lookup entries and indexes them by the pair of DataBlockType and identifier
 * hash, so the same identifier may appear once per type. Every change made through
 * Collection<IdentifierEntry> passes the overrides below. They validate first, then update list
 * and index together and set or clear the entry's Owner. While Owner is set, the entry's Type,
 * KeyHash, Identifier and DataBlockId setters throw, so an indexed key cannot change underneath
 * the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SignedStoreHandler
{
    /// <summary>
    /// Komplette Lookup-Tabelle des Stores. Die Eindeutigkeit jedes Eintrags (Datentyp + Identifier-Hash)
    /// liegt ausschließlich hier.
    /// </summary>
    public sealed class IdentifierEntryCollection : Collection<IdentifierEntry>
    {
        /// <summary>
        /// Value tuples compare member by member, with the hash string compared ordinally; two
        /// different types carrying the same hash are two distinct keys.
        /// </summary>
        private readonly Dictionary<(DataBlockType Type, String KeyHash), IdentifierEntry> _moIndex
            = new Dictionary<(DataBlockType, string), IdentifierEntry>();

        /// <summary>
        /// Sucht den Eintrag zu einem Typ und einem Identifier-Hash.
        /// </summary>
        internal IdentifierEntry Find(DataBlockType peType, String psKeyHash)
        {
            // TryKeyHash returns null for a blank identifier, which ends up here as not found.
            if (psKeyHash == null)
                return null;

            return _moIndex.TryGetValue((peType, psKeyHash), out IdentifierEntry loEntry) ? loEntry : null;
        }

        /// <summary>
        /// Entfernt den Eintrag zu einem Typ und einem Identifier-Hash.
        /// </summary>
        internal Boolean Remove(DataBlockType peType, String psKeyHash)
        {
            IdentifierEntry loEntry = Find(peType, psKeyHash);
            // Goes through Collection.Remove, which lands in the RemoveItem override, so index and
            // Owner are updated in one place.
            return loEntry != null && Remove(loEntry);
        }

        private static (DataBlockType Type, String KeyHash) IndexKey(IdentifierEntry poEntry)
        {
            return (poEntry.Type, poEntry.KeyHash);
        }

        protected override void InsertItem(Int32 piIndex, IdentifierEntry poEntry)
        {
            Validate(poEntry, null);
            base.InsertItem(piIndex, poEntry);
            _moIndex.Add(IndexKey(poEntry), poEntry);
            poEntry.Owner = this;
        }

        protected override void SetItem(Int32 piIndex, IdentifierEntry poEntry)
        {
            IdentifierEntry loReplaced = this[piIndex];
            // Reassigning the entry already at this index does nothing and skips validation.
            if (ReferenceEquals(loReplaced, poEntry))
                return;

            Validate(poEntry, loReplaced);
            base.SetItem(piIndex, poEntry);
            _moIndex.Remove(IndexKey(loReplaced));
            _moIndex[IndexKey(poEntry)] = poEntry;

            loReplaced.Owner = null;
            poEntry.Owner = this;
        }

        protected override void RemoveItem(Int32 piIndex)
        {
            IdentifierEntry loItem = this[piIndex];
            base.RemoveItem(piIndex);
            // The key is rebuilt from the removed entry; it still matches the stored key because
            // Owner kept its fields from changing.
            _moIndex.Remove(IndexKey(loItem));

            loItem.Owner = null;
        }

        protected override void ClearItems()
        {
            foreach (IdentifierEntry loItem in this)
                loItem.Owner = null;

            base.ClearItems();

            _moIndex.Clear();
        }

        private void Validate(IdentifierEntry poEntry, IdentifierEntry poReplaced)
        {
            if (poEntry == null)
                throw new ArgumentNullException(nameof(poEntry));

            // Without a hash the entry could not form an index key for lookup.
            if (poEntry.KeyHash == null)
                throw new ArgumentException("Ein IdentifierEntry benötigt einen Identifier.", nameof(poEntry));

            if (poEntry.Owner != null)
                throw new InvalidOperationException("Der IdentifierEntry ist bereits einem Store zugeordnet.");

            // On replace, the same type and hash as the outgoing entry is allowed, since that key
            // is removed right after. For example, swapping an entry for a fresh one with equal
            // type and identifier succeeds, while one that matches a different stored entry
            // throws.
            if ((poReplaced == null || !IndexKey(poReplaced).Equals(IndexKey(poEntry))) && _moIndex.ContainsKey(IndexKey(poEntry)))
                throw new ArgumentException("Der Identifier ist für den Typ '" + poEntry.Type.ToString() + "' bereits vorhanden.", nameof(poEntry));
        }
    }
}
