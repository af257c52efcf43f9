/*
 * Stores a group's items and indexes them by key hash, so each key occurs once per group and
 * lookups need no scan. Insert, replace, remove and clear all pass the overrides below. They
 * validate before touching the list, keep the dictionary in step and set or clear the item's
 * Owner. While Owner is set, the item's KeyHash and Key setters throw, so the index key stays
 * valid.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SignedStoreHandler
{
    /// <summary>
    /// Die Items einer Gruppe. Die Eindeutigkeit der Keys liegt in der Collection selbst,
    /// nicht in den Mutationsmethoden: ein per Indexer eingefügtes Item wird genauso wie
    /// ein per Add eingefügtes defensiv (Key vorhanden + eindeutig) geprüft.
    /// </summary>
    public sealed class ItemCollection : Collection<CollectionItem>
    {
        /// <summary>
        /// Ordinal comparison matches the lowercase hex produced by HashHelper exactly; keys that
        /// differ only in case already hash differently.
        /// </summary>
        private readonly Dictionary<String, CollectionItem> _moIndex = new Dictionary<String, CollectionItem>(StringComparer.Ordinal);

        /// <summary>
        /// Sucht das Item zu einem Key-Hash.
        /// </summary>
        internal CollectionItem FindByHash(String psKeyHash)
        {
            // A blank key passed through TryKeyHash arrives as null and counts as not found.
            if (psKeyHash == null)
                return null;

            return _moIndex.TryGetValue(psKeyHash, out CollectionItem loItem) ? loItem : null;
        }

        /// <summary>
        /// Entfernt das Item zu einem Key-Hash.
        /// </summary>
        internal Boolean RemoveByHash(String psKeyHash)
        {
            CollectionItem loItem = FindByHash(psKeyHash);
            // Remove ends in the RemoveItem override, which drops the index entry and clears
            // Owner.
            return loItem != null && Remove(loItem);
        }

        protected override void InsertItem(Int32 piIndex, CollectionItem poItem)
        {
            Validate(poItem, null);
            base.InsertItem(piIndex, poItem);
            _moIndex.Add(poItem.KeyHash, poItem);
            poItem.Owner = this;
        }

        protected override void SetItem(Int32 piIndex, CollectionItem poItem)
        {
            CollectionItem loReplaced = this[piIndex];
            if (ReferenceEquals(loReplaced, poItem))
                return;

            // Only the replaced hash is needed, because uniqueness is judged on hashes alone.
            Validate(poItem, loReplaced.KeyHash);
            base.SetItem(piIndex, poItem);
            // The old key goes out before the new key goes in, so a replacement with an equal hash
            // ends with exactly one index entry.
            _moIndex.Remove(loReplaced.KeyHash);
            _moIndex[poItem.KeyHash] = poItem;

            loReplaced.Owner = null;
            poItem.Owner = this;
        }

        protected override void RemoveItem(Int32 piIndex)
        {
            CollectionItem loItem = this[piIndex];
            base.RemoveItem(piIndex);
            _moIndex.Remove(loItem.KeyHash);

            loItem.Owner = null;
        }

        protected override void ClearItems()
        {
            // Owners are released while the items are still in the list to walk.
            foreach (CollectionItem loItem in this)
                loItem.Owner = null;

            base.ClearItems();

            _moIndex.Clear();
        }

        private void Validate(CollectionItem poItem, String psReplacedKeyHash)
        {
            if (poItem == null)
                throw new ArgumentNullException(nameof(poItem));

            if (poItem.KeyHash == null)
                throw new ArgumentException("Ein Item benötigt einen Key.", nameof(poItem));

            if (poItem.Owner != null)
                throw new InvalidOperationException("Das Item ist bereits einer Gruppe zugeordnet.");

            // On insert the replaced hash is null, so String.Equals is false and the duplicate
            // check always runs. On replace, a new item with the outgoing item's hash passes,
            // since that entry is removed next.
            if (!String.Equals(poItem.KeyHash, psReplacedKeyHash, StringComparison.Ordinal) && _moIndex.ContainsKey(poItem.KeyHash))
                throw new ArgumentException("Der Key ist in dieser Gruppe bereits vorhanden.", nameof(poItem));
        }
    }
}
