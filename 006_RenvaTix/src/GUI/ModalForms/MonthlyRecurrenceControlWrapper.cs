/*
 * Subclasses the DevExpress monthly recurrence control only to expose its inherited
 * recurrence-info subscribe and unsubscribe calls as internal methods.
 */
using DevExpress.XtraScheduler.UI;

namespace RenvaTix.GUI.ModalForms
{
	internal class MonthlyRecurrenceControlWrapper : DevExpress.XtraScheduler.UI.MonthlyRecurrenceControl
	{

		internal void SubscribeRecurrenceInfoEventsX()
		{
			SubscribeRecurrenceInfoEvents();
		}

		internal void UnsubscribeRecurrenceInfoEventsX()
		{
			UnsubscribeRecurrenceInfoEvents();
		}
	} // class MonthlyRecurrenceControlWrapper
}
