/*
 * Subclasses the DevExpress daily recurrence control only to expose its inherited
 * SubscribeRecurrenceInfoEvents and UnsubscribeRecurrenceInfoEvents calls as internal methods for
 * this assembly.
 */
using DevExpress.XtraScheduler.UI;
using IContainer = System.ComponentModel.IContainer;

namespace RenvaTix.GUI.ModalForms
{
	internal class DailyRecurrenceControlWrapper : DevExpress.XtraScheduler.UI.DailyRecurrenceControl
	{

		internal void SubscribeRecurrenceInfoEventsX()
		{
			SubscribeRecurrenceInfoEvents();
		}

		internal void UnsubscribeRecurrenceInfoEventsX()
		{
			UnsubscribeRecurrenceInfoEvents();
		}

	} // class DailyRecurrenceControlWrapper
}
