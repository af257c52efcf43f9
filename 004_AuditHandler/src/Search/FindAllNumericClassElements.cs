/*
 * Matches numeric class elements, as either function or variable items, by type test with is, so
 * subclasses also match; no find text is written.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Search
{
    public sealed class FindAllNumericClassElements : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // Either kind is enough; boolean, string and date values are handled by the parallel
            // searches.
            if (poItemToCheck is NumericFunctionItem || poItemToCheck is NumericVariableItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Zahlenwerte";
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
