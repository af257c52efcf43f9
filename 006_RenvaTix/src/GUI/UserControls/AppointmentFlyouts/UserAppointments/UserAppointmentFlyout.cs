using DevExpress.XtraScheduler;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
    /// <summary>
    /// Zeigt einen angelegten Termin mit Uhrzeit und ohne Teilnehmer
    /// </summary>
    public class UserAppointmentFlyout : UserAllDayAppointmentFlyout
    {
        /// <summary>
        /// Erstellt eine neue Instanz des <see cref="UserAppointmentFlyout"/>: die Anzeige des
        /// ganztägigen Termins, mit Betreff ohne Zusatz und Beginn und Ende mit Uhrzeit.
        /// </summary>
        public UserAppointmentFlyout(IAppointmentFlyoutData poFD) : base(poFD)
        {
            lblSubject.Text = poFD.Subject;
            // Same pattern as the flyout with participants: 14:30 for half past two.
            slStart.Text = poFD.Start.ToString("dd.MM.yyyy HH:mm");
            slEnd.Text = poFD.End.ToString("dd.MM.yyyy HH:mm");
        }
    }
}
