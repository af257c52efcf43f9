/*
 * Matches table items by type alone, derived types included, without writing rsFindText; label,
 * tooltip and icon come from the other methods.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllTableItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // Table contents are not examined; every table is a hit.
            if (poItemToCheck is TableItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Tabellen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "table";
        }
    }
}
