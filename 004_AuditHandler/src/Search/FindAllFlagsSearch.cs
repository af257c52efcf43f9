/*
 * Matches items whose adaption flags hide them in the document, and reports the fixed text
 * "Ausgeblendet" as the find text.
 */
using AuditData.DatastoreItems;

namespace AuditHandler.Search
{
    public sealed class FindAllFlagsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // && short-circuits, so AdaptionFlags is read only when HasAdaptionFlags is true; an
            // item that has flags but with the hide flag off does not match.
            if (poItemToCheck.HasAdaptionFlags() && poItemToCheck.AdaptionFlags.HideInDocumentFlag)
            {
                rsFindText = "Ausgeblendet";
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Ausblendungen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "eye-remove";
        }
    }
}
