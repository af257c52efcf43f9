/*
 * Fills a flyout for an all-day appointment. The constructor that takes flyout data builds the
 * designer layout first, then writes localized captions, the reminder text, the subject with an
 * all-day suffix and its colors, and the start and end dates into the labels. The parameterless
 * constructor only builds the layout and keeps the designer placeholder texts.
 */
using DevExpress.XtraScheduler;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
    /// <summary>
    /// Zeigt ein angelegtes Ereignis, was den ganzen Tag andauert
    /// </summary>
    public partial class UserAllDayAppointmentFlyout : DevExpress.XtraEditors.XtraUserControl
    {
        /// <summary>
        /// Erstellt eine neue Instanz des <see cref="UserAllDayAppointmentFlyout"/>
        /// </summary>
        public UserAllDayAppointmentFlyout() => this.InitializeComponent();

        /// <summary>
        /// Erstellt eine neue Instanz des <see cref="UserAllDayAppointmentFlyout"/>
        /// </summary>
        public UserAllDayAppointmentFlyout(IAppointmentFlyoutData poFD)
        {
            // This call is required by the designer.
            InitializeComponent();

            //Text belegen
            slStartLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Start + ":";
            slEndLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_End + ":";
            slReminderLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reminder + ":";
            slEndLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_End + ":";

            if (poFD.Appointment.HasReminder)
            {
                // The cast drops fractional minutes, so a lead time of 90 seconds gives 1 and
                // shows the singular unit.
                int reminderMinutes = (int)poFD.Reminder.TimeBeforeStart.TotalMinutes;
                // Only exactly one minute takes the singular word; 0 and every larger value take
                // the plural.
                if (reminderMinutes == 1)
                {
                    slReminder.Text = reminderMinutes.ToString() + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Minute;
                }
                else
                {
                    slReminder.Text = reminderMinutes.ToString() + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Minutes;
                }
            }
            else
            {
                slReminder.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_NoneFemale;
            }

            lblSubject.Text = poFD.Subject + string.Format(" ({0})", PritaNex.Handler.LanguageHandler.AllText.Labels.T_AllDayLC);
            lblSubject.AutoSizeInLayoutControl = true;
            lblSubject.BackColor = poFD.SubjectAppearance.BackColor;
            // The text color is derived from the background by the contrast helper.
            lblSubject.ForeColor = AMEngine.Helper.ColorFunctions.ContrastColor(lblSubject.BackColor);
            slStart.Text = poFD.Start.ToString("dd.MM.yyyy");
            // Shows the day before End, so an End on the 3rd of a month displays the 2nd.
            slEnd.Text = poFD.End.AddDays(-1).ToString("dd.MM.yyyy");
        }
    }
}
