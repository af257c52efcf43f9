/*
 * Matches both If and Else items by type, derived types included, without writing the find text;
 * label, tooltip and icon come from the other methods.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllSwitchesSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // An If item and an Else item each count as a separate hit.
            if (poItemToCheck is IfItem || poItemToCheck is ElseItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Weichen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "switch";
        }
    }
}
