/*
 * Maps old Guid keys to replacement keys. GetOrCreateReplaceKey adds a fresh Guid for a key it has
 * not seen, and later lookups return that same mapping.
 */
using System;

namespace AEFramework.BranchMerge
{
    public class RebaseCatalog
    {

        #region Funktionen
        public Guid GetOrCreateReplaceKey(Guid poOldKey) {
            Guid loKey = Guid.Empty;

            if (!KeyReplaceList.TryGetValue(poOldKey, out loKey))
            {
                loKey = Guid.NewGuid();
                KeyReplaceList.Add(poOldKey, loKey);
            }

            return loKey;
        }

        public Guid GetReplaceKey(Guid poOldKey)
        {
            Guid loKey = Guid.Empty;

            // For an unknown old key, a key that is itself a replacement is returned unchanged;
            // otherwise loKey stays Guid.Empty from TryGetValue.
            if (!KeyReplaceList.TryGetValue(poOldKey, out loKey))
            {
                if (KeyReplaceList.ContainsValue(poOldKey))
                    return poOldKey;
            }

            return loKey;
        }
        #endregion

        #region Properties

        public TorroBex.SerializableDictionary<Guid, Guid> KeyReplaceList = new TorroBex.SerializableDictionary<Guid, Guid>();
        #endregion
    }
}
