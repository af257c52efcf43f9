/*
 * Subclasses the DevExpress yearly recurrence control so that code in this assembly can call its
 * inherited recurrence-info subscribe and unsubscribe methods, set the texts of two labels, and
 * turn on layout auto-sizing for four of its combo boxes.
 */
using DevExpress.XtraScheduler.UI;

namespace RenvaTix.GUI.ModalForms
{
	internal class YearlyRecurrenceControlWrapper : DevExpress.XtraScheduler.UI.YearlyRecurrenceControl
	{
		internal void SubscribeRecurrenceInfoEventsX()
		{
			SubscribeRecurrenceInfoEvents();
		}

		internal void UnsubscribeRecurrenceInfoEventsX()
		{
			UnsubscribeRecurrenceInfoEvents();
		}

		internal void SetSLlblYearText(string psText)
		{
			lblYear.Text = psText;
		}

		internal void SetSLllblRecurrenceEveryText(string psText)
		{
			lblRecurrenceEvery.Text = psText;
		}

		internal void SetAutoSizeInLayout()
		{
			cbYearlyMonth.AutoSizeInLayoutControl = true;
			this.cbYearlyWeekOfMonth.AutoSizeInLayoutControl = true;
			this.cbYearlyWeekDays.AutoSizeInLayoutControl = true;
			this.cbYearlyMonth1.AutoSizeInLayoutControl = true;
		}
	} // class YearlyRecurrenceControlWrapper
}
