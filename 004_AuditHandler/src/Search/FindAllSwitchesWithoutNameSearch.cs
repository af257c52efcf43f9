/*
 * Matches If items whose name is empty or equals one of four fixed names, compared after trimming
 * and lower-casing. Else items and every other type never match, and no find text is written.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllSwitchesWithoutNameSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is IfItem)
            {
                if (poItemToCheck.Name == null || string.IsNullOrEmpty(poItemToCheck.Name)) return true;
                // Trimming and lower-casing make "  Wenn " and "WENN" equal "wenn". The whole name
                // must equal one of the four strings, so "wenn x" does not match.
                if (poItemToCheck.Name.Trim().ToLower() == "wenn" || poItemToCheck.Name.Trim().ToLower() == "bedingung" || poItemToCheck.Name.Trim().ToLower() == "erfassungsweiche" || poItemToCheck.Name.Trim().ToLower() == "kapitelweiche then") return true;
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
