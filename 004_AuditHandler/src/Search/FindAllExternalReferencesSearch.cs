/*
 * Matches any item that has external references and reports how many as a plain number string, for
 * example "3", in the find text.
 */
using AuditData.DatastoreItems;

namespace AuditHandler.Search
{
    public sealed class FindAllExternalReferencesSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck.HasExternalReferences())
            {
                // The count is read only after HasExternalReferences succeeds; an item without
                // references returns false and keeps the caller's find text.
                rsFindText = poItemToCheck.GetExternalReferencesCount().ToString();
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Referenzen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "external_reference";
        }
    }
}
