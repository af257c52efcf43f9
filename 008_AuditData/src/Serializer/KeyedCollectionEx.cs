/*
 * KeyedCollection whose item key comes from a delegate given at construction, so no subclass is
 * needed per item type.
 */
using System;
using System.Collections.ObjectModel;

namespace AuditData.Serializer
{
  [Serializable]
  public class KeyedCollectionEx<TKey, TItem> : KeyedCollection<TKey, TItem>
  {
    private Func<TItem, TKey> _getKeyForItemDelegate;

    public KeyedCollectionEx(Func<TItem, TKey> getKeyForItemDelegate)
    {
      // A null delegate is refused up front, since every Add would otherwise fail in
      // GetKeyForItem.
      if (getKeyForItemDelegate == null)
      {
        throw new ArgumentNullException("Delegate passed can't be null!");
      }
      _getKeyForItemDelegate = getKeyForItemDelegate;
    }
    protected override TKey GetKeyForItem(TItem item)
    {
      return _getKeyForItemDelegate(item);
    }
  }
}
