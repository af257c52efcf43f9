/*
 * Matches every item that has a note, and returns the note's text as the find text so the hit
 * carries the note body.
 */
using AuditData.DatastoreItems;

namespace AuditHandler.Search
{
    public sealed class FindAllNotesSearch : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck.HasNote())
            {
                // Note is read only after HasNote succeeds; items without a note return false and
                // leave rsFindText as passed.
                rsFindText = poItemToCheck.Note.Text;
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Alle Notizen";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "note_text";
        }
    }
}
