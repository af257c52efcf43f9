/*
 * Matches footnote items by type alone, derived types included, without writing rsFindText; the
 * other methods provide label, tooltip and icon.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Contents;

namespace AuditHandler.Search
{
    public sealed class FindAllFootnoteItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // No further condition applies, so every footnote in the searched data is a hit.
            if (poItemToCheck is FootnoteItem)
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Fußnoten";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "footnote";
        }
    }
}
