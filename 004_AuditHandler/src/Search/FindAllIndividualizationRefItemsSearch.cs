/*
 * Matches IndividualizationRefItem instances by type alone, derived types included, and never sets
 * the find text; label, tooltip and icon come from the other methods.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Contents;

namespace AuditHandler.Search
{
    public sealed class FindAllIndividualizationRefItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // A pure type test: any property values on the item are ignored.
            if (poItemToCheck is IndividualizationRefItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Abschnitte";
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
