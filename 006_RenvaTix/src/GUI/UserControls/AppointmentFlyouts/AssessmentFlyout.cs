using auditDAO.Records;
using DevExpress.XtraScheduler;
using RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts
{
    /// <summary>
    /// Zeigt eine Prüfung im Kalender: Name, Zeitraum und Status.
    /// </summary>
    public class AssessmentFlyout : UserAllDayAppointmentFlyout
    {
        /// <summary>
        /// The layout of the all-day flyout; its last row shows the state of the assessment in
        /// place of a reminder.
        /// </summary>
        public AssessmentFlyout(IAppointmentFlyoutData poFD) : base(poFD)
        {
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;
            AssessmentsRecord loAR = (AssessmentsRecord)poFD.Appointment.CustomFields["ASSESSMENT"];
            lblSubject.Text = loAR.Name;
            slReminderLabel.Text = loLabels.T_Status + ":";
            slReminder.Text = GUIStaticMethods.AssessmentStateText(loAR.State);
        }
    }
}
