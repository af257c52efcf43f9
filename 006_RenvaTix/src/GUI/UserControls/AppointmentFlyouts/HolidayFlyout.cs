using DevExpress.XtraScheduler;
using RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts
{
    /// <summary>
    /// Zeigt einen Feiertag aus Feiertage.ics: einen ganztägigen Termin ohne Erinnerung.
    /// </summary>
    public class HolidayFlyout : UserAllDayAppointmentFlyout
    {
        public HolidayFlyout(IAppointmentFlyoutData poFD) : base(poFD)
        {
        }
    }
}
