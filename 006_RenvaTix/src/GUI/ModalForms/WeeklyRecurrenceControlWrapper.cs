/*
 * Subclasses the DevExpress weekly recurrence control only to expose its inherited recurrence-info
 * subscribe and unsubscribe calls as internal methods.
 */
using DevExpress.XtraScheduler.UI;

namespace RenvaTix.GUI.ModalForms
{
	internal class WeeklyRecurrenceControlWrapper : DevExpress.XtraScheduler.UI.WeeklyRecurrenceControl
	{

		internal void SubscribeRecurrenceInfoEventsX()
		{
			SubscribeRecurrenceInfoEvents();
		}

		internal void UnsubscribeRecurrenceInfoEventsX()
		{
			UnsubscribeRecurrenceInfoEvents();
		}

	} // class WeeklyRecurrenceControlWrapper
}
