/*
 * Fills a scheduler appointment flyout. The parameterless constructor builds the layout, and the
 * data constructor chains to it and then writes texts from the flyout data. The captions come from
 * the language handler, the participants come from a custom field split into lines, and the
 * reminder comes from the lead time before the start. The subject label is coloured from the
 * appointment's appearance.
 */
using System;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using static PritaNex.Handler;
using AMEngine.Helper;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraScheduler;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
    public partial class UserAppointmentFlyoutWithParticipants : XtraUserControl
    {
        public UserAppointmentFlyoutWithParticipants() : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Chaining to this() runs InitializeComponent first, so every label item exists before its
        /// text is assigned.
        /// </summary>
        public UserAppointmentFlyoutWithParticipants(IAppointmentFlyoutData poFD) : this()
        {
            slStartLabel.Text = LanguageHandler.AllText.Labels.T_Start + ":";
            slEndLabel.Text = LanguageHandler.AllText.Labels.T_End + ":";
            slReminderLabel.Text = LanguageHandler.AllText.Labels.T_Reminder + ":";
            slParticipantsLabel.Text = LanguageHandler.AllText.Labels.T_Participants + ":";
            slEndLabel.Text = LanguageHandler.AllText.Labels.T_End + ":";
            string strParticipants = "";
            // The field is split on ", ", so "A, B" becomes "- A" and "- B", each ending with a
            // newline.
            var ParticipantsList = Regex.Split((string)poFD.Appointment.CustomFields["DBPARTICIPANTS"], ", ");
            foreach (var Participant in ParticipantsList)
            {
                 strParticipants += "- " + Participant + Environment.NewLine;
            }
            slParticipants.Text = strParticipants;

            if (poFD.Appointment.HasReminder)
            {
                // The cast drops fractional minutes: a 90-second lead gives 1, which selects the
                // singular unit text.
                int reminderMinutes = (int)poFD.Reminder.TimeBeforeStart.TotalMinutes;
                if (reminderMinutes == 1)
                {
                    slReminder.Text = reminderMinutes.ToString() + " " + LanguageHandler.AllText.Labels.T_Minute;
                }
                else
                {
                    slReminder.Text = reminderMinutes.ToString() + " " + LanguageHandler.AllText.Labels.T_Minutes;
                }
            }
            else
            {
                slReminder.Text = LanguageHandler.AllText.Labels.T_NoneFemale;
            }

            lblSubject.Text = poFD.Subject;
            lblSubject.AutoSizeInLayoutControl = true;
            lblSubject.BackColor = poFD.SubjectAppearance.BackColor;
            // The text colour is derived from the subject's back colour, which comes from the
            // appointment appearance.
            lblSubject.ForeColor = ColorFunctions.ContrastColor(lblSubject.BackColor);
            // Start and end use a fixed day.month.year and 24-hour pattern.
            slStart.Text = poFD.Start.ToString("dd.MM.yyyy HH:mm");
            slEnd.Text = poFD.End.ToString("dd.MM.yyyy HH:mm");
        }
    }
}
