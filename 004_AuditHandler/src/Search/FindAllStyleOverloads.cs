/*
 * Matches OverloadStyleItem instances by type alone, derived types included, and never writes the
 * find text; label, tooltip and icon come from the other methods.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllStyleOverloads : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // No style details are compared: every overload item is a hit.
            if (poItemToCheck is OverloadStyleItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Styleüberladungen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "style_overload";
        }
    }
}
