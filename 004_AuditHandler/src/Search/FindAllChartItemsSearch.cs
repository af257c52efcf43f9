/*
 * Matches chart items by type alone and leaves rsFindText untouched, so hits carry no detail text;
 * label, tooltip and icon come from the other three methods.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllChartItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // The is test also accepts any type derived from ChartItem.
            if (poItemToCheck is ChartItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Diagramme";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "chart";
        }
    }
}
