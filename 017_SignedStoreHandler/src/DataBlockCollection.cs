/*
 * Keeps a store's groups in list order and mirrors them in a dictionary keyed by DataBlockId. Add,
 * Insert, the indexer, Remove and Clear of Collection<DataBlock> all run through the overrides
 * below, so list and index stay in step. Validate runs before any change, so a rejected group
 * leaves both untouched. The Owner field marks membership: it is set on entry and cleared on exit,
 * and while it is set the group's Id setter throws, which keeps its index key stable.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SignedStoreHandler
{
    /// <summary>
    /// Haelt die Gruppen eines Stores eindeutig und gibt sie ueber die Id heraus.
    /// Jede Gruppe gehoert nur diesem einen Store.
    /// </summary>
    public sealed class DataBlockCollection : Collection<DataBlock>
    {
        private readonly Dictionary<DataBlockId, DataBlock> _moIndex
            = new Dictionary<DataBlockId, DataBlock>();

        /// <summary>
        /// Sucht die Gruppe.
        /// </summary>
        internal DataBlock FindById(DataBlockId peId)
        {
            // An Id with no group yields null rather than an exception.
            return _moIndex.TryGetValue(peId, out DataBlock loGroup) ? loGroup : null;
        }

        protected override void InsertItem(Int32 piIndex, DataBlock poGroup)
        {
            Validate(poGroup, null);
            base.InsertItem(piIndex, poGroup);
            _moIndex.Add(poGroup.Id, poGroup);
            poGroup.Owner = this;
        }

        protected override void SetItem(Int32 piIndex, DataBlock poGroup)
        {
            DataBlock loReplaced = this[piIndex];
            // Writing the same instance back does nothing; otherwise Validate would reject it,
            // because its Owner is already this collection.
            if (ReferenceEquals(loReplaced, poGroup))
                return;

            Validate(poGroup, loReplaced);
            base.SetItem(piIndex, poGroup);
            _moIndex.Remove(loReplaced.Id);
            _moIndex[poGroup.Id] = poGroup;

            loReplaced.Owner = null;
            poGroup.Owner = this;
        }

        protected override void RemoveItem(Int32 piIndex)
        {
            DataBlock loGroup = this[piIndex];
            base.RemoveItem(piIndex);
            _moIndex.Remove(loGroup.Id);

            loGroup.Owner = null;
        }

        protected override void ClearItems()
        {
            // Owners are released before base.ClearItems empties the list, since afterwards there
            // is nothing left to walk.
            foreach (DataBlock loGroup in this)
                loGroup.Owner = null;

            base.ClearItems();

            _moIndex.Clear();
        }

        private void Validate(DataBlock poGroup, DataBlock poReplaced)
        {
            if (poGroup == null)
                throw new ArgumentNullException(nameof(poGroup));

            // Checked here as well because a group made with the parameterless constructor never
            // passed through the Id setter.
            if (!Enum.IsDefined(typeof(DataBlockId), poGroup.Id))
                throw new ArgumentException("Unbekannte DataBlockId '" + poGroup.Id.ToString() + "'.", nameof(poGroup));

            if (poGroup.Owner != null)
                throw new InvalidOperationException("Die DataBlock '" + poGroup.Id.ToString() + "' ist bereits einem Store zugeordnet.");

            // A replacement may reuse the Id of the group it replaces, because that index entry is
            // removed in SetItem. Any other Id that is already indexed is a duplicate.
            if ((poReplaced == null || poReplaced.Id != poGroup.Id) && _moIndex.ContainsKey(poGroup.Id))
                throw new ArgumentException("Die DataBlock '" + poGroup.Id.ToString() + "' ist bereits vorhanden.", nameof(poGroup));
        }
    }
}
