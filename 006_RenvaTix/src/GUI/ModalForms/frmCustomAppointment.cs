/*
 * A modal dialog that creates or edits a calendar entry: it fills its controls from the
 * controller's copy of the appointment, lets the user choose participants and a recurrence through
 * further dialogs, and on OK checks the period and writes every field into the target appointment.
 * ShowDialogCreate or ShowDialogEdit must be called after the constructor, because SetupControls
 * and every handler rely on the engine and main form set there. In edit mode a record lock is
 * taken before the dialog opens, renewed by a timer while it is open, and released once it closes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar;
using DevComponents.Editors;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.UI;
using RenviVik;
using RenvaTix.GUIControllers;
using auditDAO.Records;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// The calendar's own appointment form (the scheduler's built-in one is suppressed): subject,
    /// location, label, period, all day, reminder, participants and description, and the
    /// recurrence of a series. The values are written into the scheduler's appointment on OK; the
    /// controller's storage handlers store them. A new appointment is added to the storage, an
    /// existing one is locked while the form is open.
    /// </summary>
    public partial class frmCustomAppointment : Form
    {
        /// <summary>
        /// 24-hour hours and minutes; the time boxes are filled with this format and parsed with it
        /// exactly, under the invariant culture.
        /// </summary>
        private const string csTimeFormat = "HH:mm";
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private readonly SchedulerControl moScheduler;
        /// <summary>
        /// The appointment passed in is written only on OK, and only when no new series was created
        /// for it.
        /// </summary>
        private readonly Appointment moAppointment;
        private readonly bool mbOpenRecurrenceForm;
        /// <summary>
        /// Holds the copy that SetupControls reads and that the recurrence form edits for an
        /// existing series.
        /// </summary>
        private readonly AppointmentFormControllerBase moFormController;
        private Engine moAMEngine;
        private frmMain moFrmMain;
        /// <summary>
        /// Set only by ShowDialogEdit; decides where the ID comes from, whether a recurrence is
        /// copied back and whether the appointment is added to the storage.
        /// </summary>
        private bool mbEditMode;
        /// <summary>
        /// The series a new appointment becomes when a recurrence was set for it.
        /// </summary>
        private Appointment moNewPattern;
        /// <summary>
        /// Maps each participant's login to the display name; because logins are the keys, a login
        /// listed twice collapses into one entry.
        /// </summary>
        private readonly Dictionary<string, string> moParticipants = new Dictionary<string, string>();
        private System.Windows.Forms.Timer _moLockTimer;

        /// <summary>
        /// The appointment's ID in the database (its custom field "DBID").
        /// </summary>
        public Guid AppointmentID { get; private set; }

        /// <summary>
        /// Moves the Tick handler from the old timer to the new one, so assigning null detaches it
        /// before the timer is dropped.
        /// </summary>
        private System.Windows.Forms.Timer moLockTimer
        {
            get
            {
                return _moLockTimer;
            }
            set
            {
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick -= moLockTimer_Tick;
                }
                _moLockTimer = value;
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick += moLockTimer_Tick;
                }
            }
        }

        /// <summary>
        /// Only stores its arguments; the engine and main form are not known until ShowDialogCreate
        /// or ShowDialogEdit runs.
        /// </summary>
        public frmCustomAppointment(SchedulerControl poScheduler, Appointment poAppointment, bool pbOpenRecurrenceForm, ScheduleAssessmentController poController)
        {
            InitializeComponent();
            moScheduler = poScheduler;
            moAppointment = poAppointment;
            mbOpenRecurrenceForm = pbOpenRecurrenceForm;
            // The form works on a copy; the appointment itself changes only on OK.
            moFormController = new AppointmentFormControllerBase(poScheduler, poAppointment);
        }

        /// <summary>
        /// A fresh ID is generated here and written into DBID only when the form closes with OK.
        /// </summary>
        public DialogResult ShowDialogCreate(Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            AppointmentID = Guid.NewGuid();
            SetupControls(AppHandler.LanguageHandler.AllText.Labels.T_CreateAppointment, "date_add");
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_CreateUC;
            Logging.TraceLeaveMethods(this);
            return ShowDialog(moFrmMain);
        }

        public DialogResult ShowDialogEdit(Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            mbEditMode = true;
            // DBID must hold a Guid in text form; Guid.Parse throws before the form or the lock is
            // set up if it does not.
            AppointmentID = Guid.Parse(moAppointment.CustomFields["DBID"].ToString());
            SetupControls(moAppointment.Type == AppointmentType.Pattern ? AppHandler.LanguageHandler.AllText.Labels.T_EditAppointmentSeries : AppHandler.LanguageHandler.AllText.Labels.T_EditAppointment, "date_serial");
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_Save;

            // The lock is taken before the dialog opens, and the timer renews it at the main
            // form's interval for as long as the dialog stays open.
            moAMEngine.StartOrRefreshLock(Engine.LockTarget.Appointment, AppointmentID, moFrmMain.RecordLockDuration);
            moLockTimer = new System.Windows.Forms.Timer { Interval = moFrmMain.RecordLockTimerInterval };
            moLockTimer.Start();
            try
            {
                Logging.TraceLeaveMethods(this);
                return ShowDialog(moFrmMain);
            }
            finally
            {
                moLockTimer.Stop();
                moLockTimer.Dispose();
                moLockTimer = null;
                moAMEngine.UnLock(Engine.LockTarget.Appointment, AppointmentID, "", true);
            }
        }

        /// <summary>
        /// Captions come from the language labels; values come from the controller's copy, never
        /// from the appointment itself.
        /// </summary>
        private void SetupControls(string psTitle, string psIconName)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = AppHandler.LanguageHandler.AllText.Labels;
            Appointment loApt = moFormController.EditedAppointmentCopy;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + psTitle;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = psTitle;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage(psIconName, PritaNex.IconHandler.ImageSizes.Size24x24);
            lblSubject.Text = loLabels.T_AptSubject + ":";
            lblLocation.Text = loLabels.T_Location + ":";
            lblLabel.Text = loLabels.T_Label + ":";
            lblStart.Text = loLabels.T_Start + ":";
            lblEnd.Text = loLabels.T_End + ":";
            chkAllDay.Text = loLabels.T_AllDayUC;
            chkReminder.Text = loLabels.T_Reminder;
            lblReminderUnit.Text = loLabels.T_Minutes;
            btnParticipants.Text = loLabels.T_Participants + "...";
            btnRecurrence.Text = loLabels.T_EditAppointmentSeries + "...";
            btnCancel.Text = loLabels.T_Cancel;

            txtSubject.Text = loApt.Subject;
            txtLocation.Text = loApt.Location;
            txtDescription.Text = loApt.Description;
            cboLabel.Items.Clear();
            // Only labels marked ShowInListBox are offered, in ListIndex order; if none matches
            // the appointment's LabelKey the combo stays unselected, and OK then leaves the label
            // as it was.
            foreach (AppointmentLabelsRecord loLabel in moAMEngine.DAOReadAllAppointmentLabels().Where(l => l.ShowInListBox).OrderBy(l => l.ListIndex))
            {
                int liIndex = cboLabel.Items.Add(new ComboItem(loLabel.Name) { Tag = loLabel.Labelkey });
                if (Equals(loLabel.Labelkey, Convert.ToInt32(loApt.LabelKey)))
                {
                    cboLabel.SelectedIndex = liIndex;
                }
            }
            chkAllDay.Checked = loApt.AllDay;
            dtiStart.Value = loApt.Start.Date;
            txtStartTime.Text = loApt.Start.ToString(csTimeFormat);
            // An all-day appointment ends at midnight after its last day, which the form shows
            // as the last day itself.
            DateTime ldEnd = loApt.AllDay ? loApt.End.AddDays(-1) : loApt.End;
            dtiEnd.Value = ldEnd.Date;
            // Uses the real end, not ldEnd; for an all-day appointment the time boxes are disabled
            // and ignored by ReadPeriod.
            txtEndTime.Text = loApt.End.ToString(csTimeFormat);
            chkReminder.Checked = loApt.HasReminder;
            // 15 minutes is offered as the default when the appointment has no reminder.
            diReminder.Value = loApt.HasReminder ? loApt.Reminder.TimeBeforeStart.TotalMinutes : 15;
            // The two custom fields are parallel lists joined by ", "; Zip pairs them by position
            // and stops at the shorter one, so logins "a, b" and names "Ann, Bob" give a→Ann and
            // b→Bob.
            foreach (string lsLogin in SplitList(loApt.CustomFields["DBPARTICIPANTLOGINS"]).Zip(SplitList(loApt.CustomFields["DBPARTICIPANTS"]), (l, n) => l + "\t" + n))
            {
                string[] laParts = lsLogin.Split('\t');
                moParticipants[laParts[0]] = laParts[1];
            }
            ShowParticipants();
            // Only a new appointment or a series can be given a recurrence here.
            btnRecurrence.Enabled = !mbEditMode || loApt.Type == AppointmentType.Pattern;
            SetTimeControls();
            Logging.TraceLeaveMethods(this);
        }

        private static IEnumerable<string> SplitList(object poValue)
        {
            // Null, a non-string value or an empty string yields no items.
            return string.IsNullOrEmpty(poValue as string) ? new string[0] : ((string)poValue).Split(new[] { ", " }, StringSplitOptions.None);
        }

        private void ShowParticipants()
        {
            txtParticipants.Text = string.Join(", ", moParticipants.Values);
        }

        /// <summary>
        /// Runs on load and on every checkbox change, so the enabled state always follows the two
        /// checkboxes.
        /// </summary>
        private void SetTimeControls()
        {
            txtStartTime.Enabled = !chkAllDay.Checked;
            txtEndTime.Enabled = !chkAllDay.Checked;
            diReminder.Enabled = chkReminder.Checked;
        }

        private void chkAllDay_CheckedChanged(object sender, EventArgs e)
        {
            SetTimeControls();
        }

        private void chkReminder_CheckedChanged(object sender, EventArgs e)
        {
            SetTimeControls();
        }

        private void btnParticipants_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // The dialog receives only the display names; on OK the whole map is rebuilt from
                // its result, and on cancel it stays unchanged.
                var loDialog = new frmSelectParticipantsDialog { ParticipantsList = moParticipants.Values.ToList() };
                if (loDialog.ShowSelectDialog(moAMEngine, moFrmMain, this) == DialogResult.OK)
                {
                    moParticipants.Clear();
                    foreach (KeyValuePair<string, string> loParticipant in loDialog.DictParticipants)
                    {
                        moParticipants[loParticipant.Key] = loParticipant.Value;
                    }
                    ShowParticipants();
                }
            }
            catch (Exception ex)
            {
                // The error is logged and handed to the main form, and the appointment form stays
                // open.
                moLogger.Error("btnParticipants_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void btnRecurrence_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                EditRecurrence();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnRecurrence_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Opens the recurrence form on the series being edited; a new appointment becomes a new
        /// series for it first.
        /// </summary>
        private void EditRecurrence()
        {
            // An existing series is edited through the controller's copy; otherwise one new series
            // is created on the first click and reused later, so settings accepted earlier are
            // kept.
            Appointment loPattern = moFormController.EditedAppointmentCopy;
            if (loPattern.Type != AppointmentType.Pattern)
            {
                if (moNewPattern == null)
                {
                    moNewPattern = moScheduler.DataStorage.Appointments.CreateAppointment(AppointmentType.Pattern);
                }
                loPattern = moNewPattern;
            }
            // A time box that does not parse stops here, before the series is touched or the
            // recurrence form opens.
            if (!ReadPeriod(out DateTime ldStart, out DateTime ldEnd))
            {
                return;
            }
            loPattern.AllDay = chkAllDay.Checked;
            loPattern.Start = ldStart;
            loPattern.End = ldEnd;
            // Aligns the recurrence start with the period start read from the form.
            loPattern.RecurrenceInfo.Start = ldStart;
            var loRecurrenceForm = new frmCustomAppointmentRecurrence(loPattern, moScheduler.OptionsView.FirstDayOfWeek, moFormController);
            if (loRecurrenceForm.ShowDialog(moAMEngine, moFrmMain, this) == DialogResult.OK)
            {
                // The recurrence form may have moved the period of the series.
                chkAllDay.Checked = loPattern.AllDay;
                dtiStart.Value = loPattern.Start.Date;
                txtStartTime.Text = loPattern.Start.ToString(csTimeFormat);
                dtiEnd.Value = (loPattern.AllDay ? loPattern.End.AddDays(-1) : loPattern.End).Date;
                txtEndTime.Text = loPattern.End.ToString(csTimeFormat);
            }
            else if (loPattern == moNewPattern)
            {
                moNewPattern = null;
            }
        }

        /// <summary>
        /// Start and end from the date and time boxes; false (with a message) when a time is not
        /// of the form HH:mm. All-day appointments end at midnight after their last day.
        /// </summary>
        private bool ReadPeriod(out DateTime pdStart, out DateTime pdEnd)
        {
            // All-day ignores the time boxes: last day 4 May gives an end of 5 May 00:00, and a
            // start of 3 May gives 3 May 00:00.
            pdStart = dtiStart.Value.Date;
            pdEnd = dtiEnd.Value.Date;
            if (chkAllDay.Checked)
            {
                pdEnd = pdEnd.AddDays(1);
                return true;
            }
            if (!DateTime.TryParseExact(txtStartTime.Text.Trim(), csTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime ldTime))
            {
                MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Errors.T_AptStartTimeValidationError, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                txtStartTime.Focus();
                return false;
            }
            // Example: start date 3 May and "09:30" give 3 May 09:30. The start is checked first,
            // so a bad start is reported even when the end is also bad.
            pdStart = pdStart + ldTime.TimeOfDay;
            if (!DateTime.TryParseExact(txtEndTime.Text.Trim(), csTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out ldTime))
            {
                MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Messages.Errors.T_AptEndTimeValidationError, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                txtEndTime.Focus();
                return false;
            }
            pdEnd = pdEnd + ldTime.TimeOfDay;
            return true;
        }

        private void frmCustomAppointment_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Cancel or the close box writes nothing and lets the form close.
                if (DialogResult != DialogResult.OK)
                {
                    return;
                }
                if (!ReadPeriod(out DateTime ldStart, out DateTime ldEnd))
                {
                    e.Cancel = true;
                    return;
                }
                // Equal start and end pass; only an end before the start keeps the form open.
                if (ldEnd < ldStart)
                {
                    MessageBoxEx.Show(this, AppHandler.LanguageHandler.AllText.Labels.T_End + " < " + AppHandler.LanguageHandler.AllText.Labels.T_Start, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    e.Cancel = true;
                    return;
                }
                // When a new series exists it takes all the values and is what gets added to the
                // storage; the appointment passed in is then left as it was.
                Appointment loTarget = moNewPattern ?? moAppointment;
                // BeginUpdate and EndUpdate batch the changes; EndUpdate sits in finally so a
                // failing setter does not leave the appointment in update mode.
                loTarget.BeginUpdate();
                try
                {
                    loTarget.Subject = txtSubject.Text;
                    loTarget.Location = txtLocation.Text;
                    loTarget.Description = txtDescription.Text;
                    if (cboLabel.SelectedItem != null)
                    {
                        loTarget.LabelKey = ((ComboItem)cboLabel.SelectedItem).Tag;
                    }
                    loTarget.AllDay = chkAllDay.Checked;
                    loTarget.Start = ldStart;
                    loTarget.End = ldEnd;
                    loTarget.HasReminder = chkReminder.Checked;
                    // When the reminder is off, the lead time is left unchanged.
                    if (chkReminder.Checked)
                    {
                        loTarget.Reminder.TimeBeforeStart = TimeSpan.FromMinutes(diReminder.Value);
                    }
                    // Values and keys come from the same dictionary in the same order, so both
                    // lists stay aligned position by position for the Zip in SetupControls.
                    loTarget.CustomFields["DBPARTICIPANTS"] = string.Join(", ", moParticipants.Values);
                    loTarget.CustomFields["DBPARTICIPANTLOGINS"] = string.Join(", ", moParticipants.Keys);
                    if (mbEditMode && loTarget.Type == AppointmentType.Pattern)
                    {
                        // For an existing series the recurrence form changed only the controller's
                        // copy, so its recurrence is copied back here; a new series was edited
                        // directly.
                        CopyRecurrence(moFormController.EditedAppointmentCopy.RecurrenceInfo, loTarget.RecurrenceInfo);
                    }
                    if (!mbEditMode)
                    {
                        // Only a new appointment gets its ID here; an edited one keeps its DBID.
                        loTarget.CustomFields["DBID"] = AppointmentID;
                    }
                }
                finally
                {
                    loTarget.EndUpdate();
                }
                if (!mbEditMode)
                {
                    // Adding it makes the storage raise AppointmentsInserted, which stores it.
                    moScheduler.DataStorage.Appointments.Add(loTarget);
                }
            }
            catch (Exception ex)
            {
                // Any failure while writing keeps the form open after the error is shown.
                e.Cancel = true;
                moLogger.Error("frmCustomAppointment_FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            finally
            {
                Logging.TraceLeaveMethods(this);
            }
        }

        /// <summary>
        /// Transfers these eleven recurrence properties one by one from the edited copy onto the
        /// real series.
        /// </summary>
        private static void CopyRecurrence(IRecurrenceInfo poFrom, IRecurrenceInfo poTo)
        {
            poTo.Type = poFrom.Type;
            poTo.Start = poFrom.Start;
            poTo.End = poFrom.End;
            poTo.Range = poFrom.Range;
            poTo.OccurrenceCount = poFrom.OccurrenceCount;
            poTo.AllDay = poFrom.AllDay;
            poTo.Periodicity = poFrom.Periodicity;
            poTo.WeekDays = poFrom.WeekDays;
            poTo.DayNumber = poFrom.DayNumber;
            poTo.WeekOfMonth = poFrom.WeekOfMonth;
            poTo.Month = poFrom.Month;
        }

        /// <summary>
        /// Runs once the form is visible, so the recurrence form opens on top of it; it opens only
        /// when the button is enabled, which means a new appointment or a series.
        /// </summary>
        private void frmCustomAppointment_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                txtSubject.Focus();
                if (mbOpenRecurrenceForm && btnRecurrence.Enabled)
                {
                    EditRecurrence();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmCustomAppointment_Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Each tick renews the lock for another RecordLockDuration; after a failure the timer
        /// stops, so the error is reported once and the lock is no longer renewed.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                moAMEngine.StartOrRefreshLock(Engine.LockTarget.Appointment, AppointmentID, moFrmMain.RecordLockDuration);
            }
            catch (Exception ex)
            {
                moLockTimer.Stop();
                moLogger.Error("moLockTimer_Tick: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
