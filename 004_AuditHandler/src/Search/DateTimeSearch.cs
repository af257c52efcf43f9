/*
 * Matches an item when any of its modification timestamps falls inside an inclusive date window,
 * and reports each hit as a line with the time and the login stored next to that timestamp. Match
 * checks the variable value, note, external references, adaption flags and paragraph stamps in
 * that fixed order, so the report lines appear in that order. The remaining methods supply the
 * label, tooltip and icon name for the search.
 */
using System;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;

namespace AuditHandler.Search
{
    public sealed class DateTimeSearch : BaseSearchSettings
    {
        public DateTime MinDate = DateTime.MinValue;
        /// <summary>
        /// MaxDate defaults to the clock reading when the instance is created, so anything changed
        /// later falls outside the window until MaxDate is set again.
        /// </summary>
        public DateTime MaxDate = DateTime.Now;

        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            rsFindText = "";
            // Both bounds are inclusive: a stamp exactly equal to MinDate or MaxDate counts as a
            // hit.
            if (poItemToCheck is BaseClassVariableItem varItem && (varItem.ValueModifyDateTime >= this.MinDate && varItem.ValueModifyDateTime <= this.MaxDate))
            {
                rsFindText = rsFindText + "\nWert geändert am " + varItem.ValueModifyDateTime.ToString() + " von " + varItem.ValueModifyWinLogin;
            }
            if (poItemToCheck.NoteModifyDateTime >= this.MinDate && poItemToCheck.NoteModifyDateTime <= this.MaxDate)
            {
                rsFindText = rsFindText + "\nNotiz geändert am " + poItemToCheck.NoteModifyDateTime.ToString() + " von " + poItemToCheck.NoteModifyWinLogin;
            }
            if (poItemToCheck.ExternalReferencesModifyDateTime >= this.MinDate && poItemToCheck.ExternalReferencesModifyDateTime <= this.MaxDate)
            {
                rsFindText = rsFindText + "\nReferenzen geändert am " + poItemToCheck.ExternalReferencesModifyDateTime.ToString() + " von " + poItemToCheck.ExternalReferencesModifyWinLogin;
            }
            if (poItemToCheck.AdaptionFlagsModifyDateTime >= this.MinDate && poItemToCheck.AdaptionFlagsModifyDateTime <= this.MaxDate)
            {
                rsFindText = rsFindText + "\nAusgeblendet geändert am " + poItemToCheck.AdaptionFlagsModifyDateTime.ToString() + " von " + poItemToCheck.AdaptionFlagsModifyWinLogin;
            }
            if (poItemToCheck is AdaptionParagraphItem paraItem && (paraItem.ModifyDate >= this.MinDate && paraItem.ModifyDate <= this.MaxDate))
            {
                rsFindText = rsFindText + "\nAbschnitt geändert am " + paraItem.ModifyDate.ToString() + " von " + paraItem.ModifyWinLogin;
            }
            if (rsFindText != "")
            {
                // Every fragment starts with a newline, so the trim removes only the leading one;
                // a value hit plus a note hit gives "\nWert…\nNotiz…", which becomes
                // "Wert…\nNotiz…".
                rsFindText = rsFindText.Trim(new char[] { '\n' });
                return true;
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            // Only the date part is printed, so a window ending at 18:00 on a day still reads as
            // that whole day.
            return "Geändert zwischen " + this.MinDate.ToString("dd.MM.yyyy") + " - " + this.MaxDate.ToString("dd.MM.yyyy");
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "format_date";
        }
    }
}
