/*
 * Matches text-valued class elements, both function and variable items, by type test with is, so
 * derived types match too; rsFindText is not written.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Search
{
    public sealed class FindAllStringClassElements : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // Either kind is enough; numeric, boolean and date values are handled by the parallel
            // searches.
            if (poItemToCheck is StringFunctionItem || poItemToCheck is StringVariableItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Textwerte";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "variable";
        }
    }
}
