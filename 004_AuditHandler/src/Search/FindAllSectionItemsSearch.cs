/*
 * Matches SectionItem instances by type alone, derived types included, leaving rsFindText
 * untouched; the remaining methods give label, tooltip and icon.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Contents;

namespace AuditHandler.Search
{
    public sealed class FindAllSectionItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // No property of the section is examined; its presence is the hit.
            if (poItemToCheck is SectionItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Seitenausrichtungen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "section";
        }
    }
}
