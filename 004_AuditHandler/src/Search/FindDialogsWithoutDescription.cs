/*
 * Matches screen items whose description is null, empty or only whitespace; every other item, and
 * every screen with a real description, returns false.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
    public sealed class FindDialogsWithoutDescription : BaseSearchSettings
    {
        /// <summary>
        /// rsFindText is never written, so a hit carries whatever text the caller passed in.
        /// </summary>
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            // A null description is treated as empty before trimming.
            if (poItemToCheck is ScreenItem && string.IsNullOrEmpty((poItemToCheck.Description ?? string.Empty).Trim()))
            {
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            // The label names the condition found rather than a type group.
            return "Dialog ohne Beschreibung";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "screen";
        }
    }
}
