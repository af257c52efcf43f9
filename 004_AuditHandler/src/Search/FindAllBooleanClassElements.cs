/*
 * Matches class elements that hold yes/no values, whether declared as function or variable items,
 * using is so derived types match too; no find text is written.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Search
{
    public sealed class FindAllBooleanClassElements : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // Either type is enough; numeric, string and date values are covered by the
            // neighbouring searches with the same structure.
            if (poItemToCheck is BooleanFunctionItem || poItemToCheck is BooleanVariableItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Ja/Nein-Werte";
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
