// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler.Forms): the form that lists due reminders and
// dismisses, snoozes or opens them.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraScheduler.Localization;

namespace DevExpress.XtraScheduler.Forms
{
	/// <summary>
	/// Builds a small reminders window in code. OnReminderAlert adds one list item per alert
	/// notification, marks each notification handled, refreshes the subject and start labels, and
	/// shows the window over the scheduler's form if it is hidden. The snooze, dismiss and
	/// dismiss-all buttons run through Finish, which acts on each chosen item, removes it from the
	/// list and closes the window once the list is empty. The open button asks the scheduler to
	/// show its edit form for a single selected item. Items whose appointments the storage reports
	/// deleted leave the list the same way, with no other action.
	/// </summary>
	public class ReminderItem
	{
		public ReminderItem(Reminder reminder, Appointment actualAppointment) { Reminder = reminder; ActualAppointment = actualAppointment; }
		public Reminder Reminder { get; }
		public Appointment ActualAppointment { get; }
	}

	public class LegacyRemindersForm : XtraForm
	{
		private static readonly int[] SnoozeMinutes = { 5, 10, 15, 30, 60, 120, 240, 1440, 10080 };
		private readonly SchedulerControl mControl;
		private readonly HashSet<Appointment> mWatched = new HashSet<Appointment>();
		protected readonly LabelControl lblSubject, lblStart;
		protected readonly ImageListBoxControl lbItems;

		public LegacyRemindersForm(SchedulerControl control)
		{
			mControl = control;
			Text = SchedulerLocalizer.GetString(SchedulerStringId.Caption_Reminder);
			ClientSize = new Size(420, 260);
			lblSubject = Add(new LabelControl { AutoSizeMode = LabelAutoSizeMode.None }, "lblSubject", 10, 8, 400);
			lblStart = Add(new LabelControl { AutoSizeMode = LabelAutoSizeMode.None }, "lblStart", 10, 30, 400);
			lbItems = Add(new ImageListBoxControl(), "lbItems", 10, 52, 400);
			lbItems.Height = 100;
			Add(new SimpleButton(), "btnOpenItem", 330, 158, 80, SchedulerStringId.Caption_OpenItem).Click += (s, e) => Open();
			Add(new LabelControl(), "lblSnooze", 10, 186, 300, SchedulerStringId.Caption_SnoozeLabel);
			ComboBox snooze = Add(new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList }, "cbSnooze", 10, 206, 230);
			foreach (int m in SnoozeMinutes) snooze.Items.Add(SchedulerLocalizer.Duration(TimeSpan.FromMinutes(m)));
			snooze.SelectedIndex = 0;
			Add(new SimpleButton(), "btnSnooze", 250, 204, 160, SchedulerStringId.Caption_Snooze).Click += (s, e) => Finish(Selected(), r => r.Reminder.Snooze(TimeSpan.FromMinutes(SnoozeMinutes[Math.Max(0, snooze.SelectedIndex)])));
			Add(new SimpleButton(), "btnDismissAll", 170, 232, 120, SchedulerStringId.Caption_DismissAll).Click += (s, e) => Finish(All(), r => r.Reminder.Dismiss(r.ActualAppointment));
			Add(new SimpleButton(), "btnDismiss", 300, 232, 110, SchedulerStringId.Caption_Dismiss).Click += (s, e) => Finish(Selected(), r => r.Reminder.Dismiss(r.ActualAppointment));
			SubscribeSelectionChanged();
			if (control.DataStorage != null) control.DataStorage.AppointmentsDeleted += OnAppointmentsDeleted;
		}

		private T Add<T>(T control, string name, int x, int y, int width, SchedulerStringId? text = null) where T : Control
		{
			control.Name = name;
			control.SetBounds(x, y, width, control.Height);
			if (text.HasValue) control.Text = SchedulerLocalizer.GetString(text.Value);
			Controls.Add(control);
			return control;
		}

		public void OnReminderAlert(ReminderEventArgs e)
		{
			InsertRemindersItems(e.AlertNotifications);
			UpdateCaptions();
			if (!Visible) Show(mControl.FindForm());
		}

		protected virtual void InsertRemindersItems(ReminderAlertNotificationCollection alertNotifications)
		{
			UnsubscribeSelectionChanged();
			foreach (ReminderAlertNotification n in alertNotifications)
			{
				n.Handled = true;
				SubscribeReminderEvents(n.Reminder);
				lbItems.Items.Add(new ImageListBoxItem(CreateReminderItem(n.Reminder, n.ActualAppointment), n.Reminder.Subject, 0));
			}
			if (lbItems.Items.Count > 0) lbItems.SelectedItem = lbItems.Items[lbItems.Items.Count - 1];
			SubscribeSelectionChanged();
		}

		protected virtual void UpdateCaptions()
		{
			List<ReminderItem> selected = GetSelectedReminderItems();
			lblSubject.Text = selected.Count == 1 ? selected[0].Reminder.Subject : "";
			lblStart.Text = selected.Count == 1 ? string.Format(SchedulerLocalizer.GetString(SchedulerStringId.Caption_StartTime), ToClientTime(selected[0].ActualAppointment.Start).ToString("g"))
				: string.Format(SchedulerLocalizer.GetString(SchedulerStringId.Caption_NAppointmentsAreSelected), selected.Count);
		}

		protected List<ReminderItem> GetSelectedReminderItems() => lbItems.SelectedItems.Cast<ImageListBoxItem>().Select(i => (ReminderItem)i.Value).ToList();

		private List<ReminderItem> Selected() => GetSelectedReminderItems();

		private List<ReminderItem> All() => Enumerable.Range(0, lbItems.Items.Count).Select(i => (ReminderItem)lbItems.Items[i].Value).ToList();

		protected DateTime ToClientTime(DateTime date) => date;

		protected ReminderItem CreateReminderItem(Reminder reminder, Appointment actualAppointment) => new ReminderItem(reminder, actualAppointment);

		protected void SubscribeReminderEvents(Reminder reminder) { mWatched.Add(reminder.Appointment); }

		protected void SubscribeSelectionChanged() { lbItems.SelectedIndexChanged += OnSelectionChanged; }

		protected void UnsubscribeSelectionChanged() { lbItems.SelectedIndexChanged -= OnSelectionChanged; }

		private void OnSelectionChanged(object sender, EventArgs e) { UpdateCaptions(); }

		// Items of appointments deleted elsewhere leave the list.
		private void OnAppointmentsDeleted(object sender, PersistentObjectsEventArgs e)
		{
			foreach (Appointment apt in e.Objects.OfType<Appointment>().Where(mWatched.Contains).ToList())
				Finish(All().Where(r => r.Reminder.Appointment == apt).ToList(), r => { });
		}

		private void Finish(List<ReminderItem> items, Action<ReminderItem> action)
		{
			foreach (ReminderItem item in items)
			{
				action(item);
				for (int i = lbItems.Items.Count - 1; i >= 0; i--) if (lbItems.Items[i].Value == item) lbItems.Items.Remove(lbItems.Items[i]);
			}
			if (lbItems.Items.Count == 0) Close(); else UpdateCaptions();
		}

		private void Open()
		{
			List<ReminderItem> selected = Selected();
			if (selected.Count == 1) mControl.ShowEditAppointmentForm(selected[0].ActualAppointment);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && mControl.DataStorage != null) mControl.DataStorage.AppointmentsDeleted -= OnAppointmentsDeleted;
			base.Dispose(disposing);
		}
	}
}
