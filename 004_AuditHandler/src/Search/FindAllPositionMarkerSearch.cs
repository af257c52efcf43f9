/*
 * Matches jump targets: every structure position marker, plus screen items whose PositionLinkKey
 * is a non-empty Guid. In both cases the item's name becomes the find text.
 */
using System;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindAllPositionMarkerSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is StructurePositionMarkerItem)
            {
                // Markers match unconditionally; the screen test below runs only for items that
                // are not markers.
                rsFindText = poItemToCheck.Name;
                return true;
            }
            // A screen whose PositionLinkKey equals Guid.Empty counts as unlinked and does not
            // match.
            if (poItemToCheck is ScreenItem && ((ScreenItem)poItemToCheck).PositionLinkKey != Guid.Empty)
            {
                rsFindText = poItemToCheck.Name;
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Positionsmarken";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "jump_point";
        }
    }
}
