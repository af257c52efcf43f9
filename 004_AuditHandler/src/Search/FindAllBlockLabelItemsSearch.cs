/*
 * Matches every BlockLabelItem by type alone, derived types included because the is operator is
 * used, and never writes rsFindText, so no detail text is reported.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllBlockLabelItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is BlockLabelItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Beschriftungen";
        }

        public override string GetTooltipInfo()
        {
            // The tooltip is the short label followed by whatever the base class's
            // GetTootipTimeExtension returns.
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "section";
        }
    }
}
