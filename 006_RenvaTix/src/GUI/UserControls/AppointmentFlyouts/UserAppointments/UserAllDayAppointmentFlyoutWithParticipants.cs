/*
 * Fills the all-day appointment flyout from scheduler flyout data: the constructor that takes this
 * data sets localized captions, then the participant list, reminder text, subject banner and date
 * range on the designer-created items. InitializeComponent must run first, because every
 * assignment targets items it creates. The parameterless constructor leaves the designer
 * placeholder texts in place.
 */
using System;

namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{

	public partial class UserAllDayAppointmentFlyoutWithParticipants
	{
		public UserAllDayAppointmentFlyoutWithParticipants() : base()
		{
		    InitializeComponent();
		}
	    public UserAllDayAppointmentFlyoutWithParticipants(DevExpress.XtraScheduler.IAppointmentFlyoutData poFD)
        {
		    InitializeComponent();
	
		    slStartLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Start + ":";
		    slEndLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_End + ":";
		    slReminderLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reminder + ":";
		    slParticipantsLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Participants + ":";
		    slEndLabel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_End + ":";
		  
		    string lsHelp = "";
            // The participants custom field is cast to string and split on comma-space, so "A, B"
            // becomes the two lines "- A" and "- B", each ending in a newline.
            foreach (string lsPart in System.Text.RegularExpressions.Regex.Split((string)poFD.Appointment.CustomFields["DBPARTICIPANTS"],", "))
            {
                lsHelp = lsHelp + "- " + lsPart + System.Environment.NewLine;
            }
		    slParticipants.Text = lsHelp;
	
		    if (poFD.Appointment.HasReminder == true)
            {
                // The cast truncates, so a 90-second lead time shows 1 with the singular unit.
                if ((int)poFD.Reminder.TimeBeforeStart.TotalMinutes == 1)
                {
                    slReminder.Text = Convert.ToString((int)poFD.Reminder.TimeBeforeStart.TotalMinutes) + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Minute;
                }
                else
                {
                    slReminder.Text = Convert.ToString((int)poFD.Reminder.TimeBeforeStart.TotalMinutes) + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Minutes;
                }    	          
            }
		    else //             no reminder
            {
		        slReminder.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_NoneFemale;
		    }
	
		    lblSubject.Text = poFD.Subject + string.Format(" ({0})", PritaNex.Handler.LanguageHandler.AllText.Labels.T_AllDayLC);
		    
            lblSubject.AutoSizeInLayoutControl = true;
		    lblSubject.BackColor = poFD.SubjectAppearance.BackColor;
		    lblSubject.ForeColor = AMEngine.Helper.ColorFunctions.ContrastColor(lblSubject.BackColor);
		
		    slStart.Text = poFD.Start.ToString("dd.MM.yyyy");
		    // End is moved back one day, so an appointment ending at the next midnight shows the
		    // same date as its start.
		    slEnd.Text = poFD.End.AddDays(-1).ToString("dd.MM.yyyy");
		}
	}
}
