/*
 * Matches adaption paragraph items that are not marked deleted, and reports the display text of
 * the paragraph's declaration node as the find text; the other methods give label, tooltip and
 * icon.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllAdaptionItemsSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is AdaptionParagraphItem && !((AdaptionParagraphItem)poItemToCheck).DeletedState)
            {
                AdaptionParagraphNode paraNode = poItemToCheck.DeclarationNode as AdaptionParagraphNode;
                // rsFindText is written only on a match; on a miss the caller's value is left as
                // it was.
                rsFindText = (paraNode.GetAdaptionDisplayText());
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Abschnitte";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "keyboard";
        }
    }
}
