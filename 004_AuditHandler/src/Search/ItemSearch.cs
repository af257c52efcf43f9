/*
 * Matches items whose exact runtime type is in ItemTypes, or any item that has a note when
 * SearchAllComments is set; no find text is written.
 */
using System;
using System.Collections.Generic;
using AuditData.DatastoreItems;

namespace AuditHandler.Search
{
    public sealed class ItemSearch : BaseSearchSettings
    {
        public List<Type> ItemTypes;
        public bool SearchAllComments;

        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // The note shortcut runs first, so a noted item matches even when its type is not in
            // the list.
            if (this.SearchAllComments && poItemToCheck.HasNote()) return true;
            foreach (Type lxComp in ItemTypes)
            {
                // Type equality is exact, so an instance of a subclass of a listed type does not
                // match. ItemTypes must be non-null unless the note shortcut has already returned,
                // because foreach over null throws.
                if (poItemToCheck.GetType().Equals(lxComp)) return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Elementsuche";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "find";
        }
    }
}
