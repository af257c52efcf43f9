/*
 * Matches date-valued class elements, both function and variable items, using is so derived types
 * match as well; the find text is never written.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Search
{
    public sealed class FindAllDateTimeClassElements : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // A single type test per kind; boolean, numeric and string values are covered by the
            // parallel searches.
            if (poItemToCheck is DateTimeFunctionItem || poItemToCheck is DateTimeVariableItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Datumswerte";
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
