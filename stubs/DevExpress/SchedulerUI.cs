// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler.UI): the editors of a recurrence rule, duration and
// time zone editors, and the controller and validator of the appointment forms.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraScheduler.Localization;

namespace DevExpress.XtraEditors
{
	public class ComboBoxEdit : ComboBox
	{
		private bool mAutoSize;

		public ComboBoxEdit() { DropDownStyle = ComboBoxStyle.DropDownList; }

		// In a layout the box is as wide as its longest item.
		public bool AutoSizeInLayoutControl
		{
			get => mAutoSize;
			set
			{
				mAutoSize = value;
				if (value && Items.Count > 0) Width = Items.Cast<object>().Max(i => TextRenderer.MeasureText(GetItemText(i), Font).Width) + SystemInformation.VerticalScrollBarWidth + 8;
			}
		}
	}
}

namespace DevExpress.XtraScheduler.UI
{
	public class ValidationArgs
	{
		public bool Valid { get; private set; } = true;
		public string ErrorMessage { get; private set; }
		public object Control { get; private set; }

		internal void SetError(object control, string message) { Valid = false; Control = control; ErrorMessage = message; }
	}

	public class SchedulerRecurrenceValidator
	{
		public bool CheckPositiveValue(object value)
		{
			try { return System.Convert.ToDecimal(value, CultureInfo.CurrentCulture) > 0; }
			catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException) { return false; }
		}

		public string GetInvalidOccurrencesCountErrorMessage(object value) => string.Format(SchedulerLocalizer.GetString(SchedulerStringId.Msg_InvalidOccurrencesCount), value);
	}

	// Works on a copy of the edited appointment; this stand-in keeps every time in the machine's own time zone.
	public class AppointmentFormControllerBase
	{
		private readonly Appointment mSource;

		public AppointmentFormControllerBase(SchedulerControl control, Appointment apt)
		{
			mSource = apt;
			EditedAppointmentCopy = apt.Copy();
		}

		public Appointment EditedAppointmentCopy { get; }
		public string TimeZoneId => EditedAppointmentCopy.TimeZoneId ?? TimeZoneInfo.Local.Id;
		/// <summary>
		/// This stub always reports false and never reads the SchedulerControl passed to the
		/// constructor, whereas the DevExpress controller takes this from the scheduler's settings;
		/// so TimeZoneVisible is also always false here.
		/// </summary>
		public bool TimeZonesEnabled => false;
		public bool TimeZoneVisible => TimeZonesEnabled;

		// True when the series has exceptions and the given rule differs from its stored one.
		public bool IsRecurrenceChanged(IRecurrenceInfo info)
		{
			Appointment pattern = mSource.Type == AppointmentType.Pattern ? mSource : mSource.RecurrencePattern;
			if (pattern?.RecurrenceInfoCore == null || pattern.Storage == null || !(info is RecurrenceInfo changed)) return false;
			bool hasExceptions = pattern.Storage.Appointments.Items.Any(a => a.RecurrencePattern == pattern);
			return hasExceptions && changed.ToXml(-1) != pattern.RecurrenceInfoCore.ToXml(-1);
		}
	}

	public class LegacyAppointmentRecurrenceForm : XtraForm
	{
	}

	public class RepositoryItemDurationEdit : RepositoryItem
	{
		internal RepositoryItemDurationEdit(Control owner) : base(owner) { }
		public string DisabledStateText { get; set; }
		public bool ShowEmptyItem { get; set; }
	}

	// A combo box of usual durations that also takes a typed duration such as 1:30.
	public class DurationEdit : ComboBox
	{
		private static readonly int[] Minutes = { 0, 5, 10, 15, 30, 60, 120, 180, 240, 480, 1440, 2880, 4320, 10080, 20160 };

		public DurationEdit()
		{
			Properties = new RepositoryItemDurationEdit(this);
			foreach (int m in Minutes) Items.Add(SchedulerLocalizer.Duration(TimeSpan.FromMinutes(m)));
		}

		public RepositoryItemDurationEdit Properties { get; }
		public event InvalidValueExceptionEventHandler InvalidValue;

		// TimeSpan.MinValue when the text is no duration.
		public TimeSpan Duration
		{
			get
			{
				int index = Items.IndexOf(Text);
				if (index >= 0) return TimeSpan.FromMinutes(Minutes[index]);
				return TimeSpan.TryParse(Text, CultureInfo.CurrentCulture, out TimeSpan span) ? span : TimeSpan.MinValue;
			}
			set
			{
				int index = Array.IndexOf(Minutes, (int)value.TotalMinutes);
				if (index >= 0 && value.Ticks % TimeSpan.TicksPerMinute == 0) SelectedIndex = index;
				else Text = value.ToString(value.Days > 0 ? @"d\.hh\:mm" : @"h\:mm");
			}
		}

		protected override void OnValidating(CancelEventArgs e) { base.OnValidating(e); EditValidation.Validate(this, e, InvalidValue); }
	}

	public class RepositoryItemTimeZoneEdit : RepositoryItem
	{
		internal RepositoryItemTimeZoneEdit(Control owner) : base(owner) { }
	}

	public class TimeZoneEdit : ComboBox
	{
		private readonly List<TimeZoneInfo> mZones = TimeZoneInfo.GetSystemTimeZones().ToList();

		public TimeZoneEdit()
		{
			DropDownStyle = ComboBoxStyle.DropDownList;
			Properties = new RepositoryItemTimeZoneEdit(this);
			foreach (TimeZoneInfo z in mZones) Items.Add(z.DisplayName);
		}

		public RepositoryItemTimeZoneEdit Properties { get; }
		public event EventHandler EditValueChanged;

		public string TimeZoneId
		{
			get => SelectedIndex >= 0 ? mZones[SelectedIndex].Id : "";
			set => SelectedIndex = mZones.FindIndex(z => z.Id == value);
		}

		protected override void OnSelectedIndexChanged(EventArgs e) { base.OnSelectedIndexChanged(e); EditValueChanged?.Invoke(this, e); }
	}

	// Base of the editors of one kind of rule. The editors sit on one inner panel (Controls[0]); edits are written to
	// RecurrenceInfo and reported by RecurrenceInfoChanged, changes of the rule from elsewhere are shown while subscribed.
	public abstract class RecurrenceControlBase : XtraUserControl
	{
		private IRecurrenceInfo mInfo;
		private bool mSubscribed, mUpdating;
		protected readonly Panel Inner = new Panel { Dock = DockStyle.Fill };

		protected RecurrenceControlBase()
		{
			Appearance = new AppearanceObject(() => Appearance?.ApplyTo(this));
			Controls.Add(Inner);
		}

		public event EventHandler RecurrenceInfoChanged;
		public AppearanceObject Appearance { get; }

		public IRecurrenceInfo RecurrenceInfo
		{
			get => mInfo;
			set
			{
				bool subscribed = mSubscribed;
				UnsubscribeRecurrenceInfoEvents();
				mInfo = value;
				if (subscribed || mInfo != null) SubscribeRecurrenceInfoEvents();
				ShowInfo();
			}
		}

		protected void SubscribeRecurrenceInfoEvents()
		{
			if (mSubscribed || !(mInfo is RecurrenceInfo info)) return;
			info.Changed += OnInfoChanged;
			mSubscribed = true;
		}

		protected void UnsubscribeRecurrenceInfoEvents()
		{
			if (mSubscribed && mInfo is RecurrenceInfo info) info.Changed -= OnInfoChanged;
			mSubscribed = false;
		}

		private void OnInfoChanged(object sender, EventArgs e) { if (!mUpdating) ShowInfo(); }

		private void ShowInfo()
		{
			if (mInfo == null) return;
			mUpdating = true;
			try { ReadInfo(mInfo); } finally { mUpdating = false; }
		}

		protected void OnEditorChanged(object sender, EventArgs e)
		{
			if (mUpdating || mInfo == null) return;
			mUpdating = true;
			try { WriteInfo(mInfo); } finally { mUpdating = false; }
			RecurrenceInfoChanged?.Invoke(this, EventArgs.Empty);
		}

		protected abstract void ReadInfo(IRecurrenceInfo info);
		protected abstract void WriteInfo(IRecurrenceInfo info);
		public virtual void ValidateValues(ValidationArgs args) { }
		public virtual void CheckForWarnings(ValidationArgs args) { }

		protected T Add<T>(T control, string name, int x, int y, int width, string text = null) where T : Control
		{
			control.Name = name;
			control.SetBounds(x, y, width, 20);
			if (text != null) control.Text = text;
			if (control is CheckEdit check) { check.Properties.RadioGroupIndex = 0; check.EditValueChanged += OnEditorChanged; }
			else if (control is SpinEdit spin) { spin.Properties.MinValue = 1; spin.Properties.MaxValue = 999; spin.EditValueChanged += OnEditorChanged; }
			else if (control is ComboBox combo) combo.SelectedIndexChanged += OnEditorChanged;
			else if (control is LabelControl label) label.AutoSizeMode = LabelAutoSizeMode.None;
			Inner.Controls.Add(control);
			return control;
		}

		protected static string Caption(SchedulerStringId id) => SchedulerLocalizer.GetString(id);

		protected static ComboBoxEdit WeekOfMonthBox()
		{
			var box = new ComboBoxEdit();
			foreach (SchedulerStringId id in new[] { SchedulerStringId.Caption_First, SchedulerStringId.Caption_Second, SchedulerStringId.Caption_Third, SchedulerStringId.Caption_Fourth, SchedulerStringId.Caption_Last })
				box.Items.Add(Caption(id));
			return box;
		}

		private static readonly WeekDays[] DayKinds = { WeekDays.EveryDay, WeekDays.WorkDays, WeekDays.WeekendDays };

		// Day, weekday, weekend day, then Sunday to Saturday.
		protected static ComboBoxEdit WeekDaysBox()
		{
			var box = new ComboBoxEdit();
			box.Items.AddRange(new object[] { Caption(SchedulerStringId.Caption_AnyDay), Caption(SchedulerStringId.Caption_Weekday), Caption(SchedulerStringId.Caption_WeekendDay) });
			box.Items.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.DayNames);
			return box;
		}

		protected static WeekDays WeekDaysOf(ComboBox box) => box.SelectedIndex < 3 ? DayKinds[Math.Max(0, box.SelectedIndex)] : (WeekDays)(1 << (box.SelectedIndex - 3));

		protected static int IndexOf(WeekDays days)
		{
			int kind = Array.IndexOf(DayKinds, days);
			return kind >= 0 ? kind : 3 + Enumerable.Range(0, 7).FirstOrDefault(i => ((int)days & (1 << i)) != 0);
		}

		protected static ComboBoxEdit MonthBox()
		{
			var box = new ComboBoxEdit();
			box.Items.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.MonthNames.Take(12).ToArray<object>());
			return box;
		}

		protected static int WeekOfMonthIndex(WeekOfMonth week) => week == WeekOfMonth.None ? 0 : (int)week - 1;
	}

	public class DailyRecurrenceControl : RecurrenceControlBase
	{
		private readonly CheckEdit mEveryDays, mEveryWeekDay;
		private readonly SpinEdit mDays;

		public DailyRecurrenceControl()
		{
			mEveryDays = Add(new CheckEdit(), "chkDay", 3, 3, 60, Caption(SchedulerStringId.Caption_Every));
			mDays = Add(new SpinEdit(), "spinDailyDaysCount", 66, 3, 50);
			Add(new LabelControl(), "lblDailyDaysCount", 120, 6, 100, Caption(SchedulerStringId.Caption_Days));
			mEveryWeekDay = Add(new CheckEdit(), "chkEveryWeekDay", 3, 30, 200, Caption(SchedulerStringId.Caption_EveryWeekday));
		}

		protected override void ReadInfo(IRecurrenceInfo info)
		{
			bool weekDays = info.WeekDays == WeekDays.WorkDays;
			mEveryWeekDay.Checked = weekDays;
			mEveryDays.Checked = !weekDays;
			mDays.EditValue = info.Periodicity;
		}

		protected override void WriteInfo(IRecurrenceInfo info)
		{
			info.WeekDays = mEveryWeekDay.Checked ? WeekDays.WorkDays : WeekDays.EveryDay;
			info.Periodicity = mEveryWeekDay.Checked ? 1 : (int)mDays.Value;
		}
	}

	public class WeeklyRecurrenceControl : RecurrenceControlBase
	{
		private readonly SpinEdit mWeeks;
		private readonly Panel mDays;
		private FirstDayOfWeek mFirstDayOfWeek;

		public WeeklyRecurrenceControl()
		{
			Add(new LabelControl(), "lblWeeklyRecur", 3, 6, 80, Caption(SchedulerStringId.Caption_RecurEvery));
			mWeeks = Add(new SpinEdit(), "spinWeeklyWeeksCount", 86, 3, 50);
			Add(new LabelControl(), "lblWeeklyWeeksOn", 140, 6, 120, Caption(SchedulerStringId.Caption_WeeksOn));
			mDays = Add(new FlowLayoutPanel(), "weekDaysCheckEdit", 3, 30, 305);
			mDays.Height = 64;
			for (int i = 0; i < 7; i++)
			{
				var day = new CheckEdit { AutoSize = true, Tag = (DayOfWeek)i, Text = CultureInfo.CurrentCulture.DateTimeFormat.DayNames[i] };
				day.EditValueChanged += OnEditorChanged;
				mDays.Controls.Add(day);
			}
			FirstDayOfWeek = FirstDayOfWeek.System;
		}

		// The day boxes stand in week order, beginning with this day.
		public FirstDayOfWeek FirstDayOfWeek
		{
			get => mFirstDayOfWeek;
			set
			{
				mFirstDayOfWeek = value;
				int first = value == FirstDayOfWeek.System ? (int)CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek : (int)value - 1;
				foreach (CheckEdit day in mDays.Controls.Cast<CheckEdit>().ToList()) mDays.Controls.SetChildIndex(day, ((int)(DayOfWeek)day.Tag - first + 7) % 7);
			}
		}

		protected override void ReadInfo(IRecurrenceInfo info)
		{
			mWeeks.EditValue = info.Periodicity;
			foreach (CheckEdit day in mDays.Controls) day.Checked = (info.WeekDays & (WeekDays)(1 << (int)(DayOfWeek)day.Tag)) != 0;
		}

		protected override void WriteInfo(IRecurrenceInfo info)
		{
			info.Periodicity = (int)mWeeks.Value;
			WeekDays days = 0;
			foreach (CheckEdit day in mDays.Controls) if (day.Checked) days |= (WeekDays)(1 << (int)(DayOfWeek)day.Tag);
			if (days != 0) info.WeekDays = days;
		}

		public override void ValidateValues(ValidationArgs args)
		{
			if (!mDays.Controls.Cast<CheckEdit>().Any(d => d.Checked)) args.SetError(mDays, Caption(SchedulerStringId.Msg_NoWeekDays));
		}
	}

	public class MonthlyRecurrenceControl : RecurrenceControlBase
	{
		private readonly CheckEdit mByDay, mByWeek;
		private readonly SpinEdit mDay, mMonths, mMonths1;
		private readonly ComboBoxEdit mWeekOfMonth, mWeekDays;

		public MonthlyRecurrenceControl()
		{
			mByDay = Add(new CheckEdit(), "chkDay", 3, 3, 60, Caption(SchedulerStringId.Caption_Day));
			mDay = Add(new SpinEdit(), "spinMonthlyDay", 66, 3, 45);
			Add(new LabelControl(), "lblMonthlyOfEvery", 115, 6, 60, Caption(SchedulerStringId.Caption_OfEvery));
			mMonths = Add(new SpinEdit(), "spinMonthlyMonthCount", 178, 3, 45);
			Add(new LabelControl(), "lblMonthlyMonthCount", 227, 6, 100, Caption(SchedulerStringId.Caption_Months));
			mByWeek = Add(new CheckEdit(), "chkWeekOfMonth", 3, 30, 60, Caption(SchedulerStringId.Caption_The));
			mWeekOfMonth = Add(WeekOfMonthBox(), "cbWeekOfMonth", 66, 30, 80);
			mWeekDays = Add(WeekDaysBox(), "cbWeekDays", 150, 30, 100);
			Add(new LabelControl(), "lblOfEveryWeekOfMonth", 254, 33, 60, Caption(SchedulerStringId.Caption_OfEvery));
			mMonths1 = Add(new SpinEdit(), "spinMonthlyMonthCount1", 66, 57, 45);
			Add(new LabelControl(), "lblMonthlyMonthCount1", 115, 60, 100, Caption(SchedulerStringId.Caption_Months));
			mDay.Properties.MaxValue = 31;
		}

		protected override void ReadInfo(IRecurrenceInfo info)
		{
			bool byWeek = info.WeekOfMonth != WeekOfMonth.None;
			mByWeek.Checked = byWeek;
			mByDay.Checked = !byWeek;
			mDay.EditValue = info.DayNumber;
			mMonths.EditValue = info.Periodicity;
			mMonths1.EditValue = info.Periodicity;
			mWeekOfMonth.SelectedIndex = WeekOfMonthIndex(info.WeekOfMonth);
			mWeekDays.SelectedIndex = IndexOf(info.WeekDays);
		}

		protected override void WriteInfo(IRecurrenceInfo info)
		{
			if (mByDay.Checked)
			{
				info.WeekOfMonth = WeekOfMonth.None;
				info.DayNumber = (int)mDay.Value;
				info.Periodicity = (int)mMonths.Value;
			}
			else
			{
				info.WeekOfMonth = (WeekOfMonth)(Math.Max(0, mWeekOfMonth.SelectedIndex) + 1);
				info.WeekDays = WeekDaysOf(mWeekDays);
				info.Periodicity = (int)mMonths1.Value;
			}
		}

		public override void CheckForWarnings(ValidationArgs args)
		{
			if (mByDay.Checked && mDay.Value > 28) args.SetError(mDay, string.Format(Caption(SchedulerStringId.Msg_DayNumberWarning), mDay.Value));
		}
	}

	public class YearlyRecurrenceControl : RecurrenceControlBase
	{
		protected readonly LabelControl lblRecurrenceEvery, lblYear;
		protected readonly ComboBoxEdit cbYearlyMonth, cbYearlyWeekOfMonth, cbYearlyWeekDays, cbYearlyMonth1;
		private readonly SpinEdit mYears, mDay;
		private readonly CheckEdit mByDay, mByWeek;

		public YearlyRecurrenceControl()
		{
			lblRecurrenceEvery = Add(new LabelControl(), "lblRecurrenceEvery", 3, 6, 80, Caption(SchedulerStringId.Caption_RecurEvery));
			mYears = Add(new SpinEdit(), "spinYearlyYearCount", 86, 3, 45);
			lblYear = Add(new LabelControl(), "lblYear", 135, 6, 100, Caption(SchedulerStringId.Caption_Years));
			mByDay = Add(new CheckEdit(), "chkDay", 3, 30, 60, Caption(SchedulerStringId.Caption_On));
			cbYearlyMonth = Add(MonthBox(), "cbYearlyMonth", 66, 30, 100);
			mDay = Add(new SpinEdit(), "spinYearlyDay", 170, 30, 45);
			mByWeek = Add(new CheckEdit(), "chkWeekOfMonth", 3, 57, 60, Caption(SchedulerStringId.Caption_The));
			cbYearlyWeekOfMonth = Add(WeekOfMonthBox(), "cbYearlyWeekOfMonth", 66, 57, 70);
			cbYearlyWeekDays = Add(WeekDaysBox(), "cbYearlyWeekDays", 140, 57, 90);
			Add(new LabelControl(), "lblYearlyOf", 234, 60, 20, Caption(SchedulerStringId.Caption_Of));
			cbYearlyMonth1 = Add(MonthBox(), "cbYearlyMonth1", 256, 57, 90);
			mDay.Properties.MaxValue = 31;
		}

		protected override void ReadInfo(IRecurrenceInfo info)
		{
			bool byWeek = info.WeekOfMonth != WeekOfMonth.None;
			mByWeek.Checked = byWeek;
			mByDay.Checked = !byWeek;
			mYears.EditValue = info.Periodicity;
			mDay.EditValue = info.DayNumber;
			cbYearlyMonth.SelectedIndex = cbYearlyMonth1.SelectedIndex = info.Month - 1;
			cbYearlyWeekOfMonth.SelectedIndex = WeekOfMonthIndex(info.WeekOfMonth);
			cbYearlyWeekDays.SelectedIndex = IndexOf(info.WeekDays);
		}

		protected override void WriteInfo(IRecurrenceInfo info)
		{
			info.Periodicity = (int)mYears.Value;
			if (mByDay.Checked)
			{
				info.WeekOfMonth = WeekOfMonth.None;
				info.Month = Math.Max(0, cbYearlyMonth.SelectedIndex) + 1;
				info.DayNumber = (int)mDay.Value;
			}
			else
			{
				info.WeekOfMonth = (WeekOfMonth)(Math.Max(0, cbYearlyWeekOfMonth.SelectedIndex) + 1);
				info.WeekDays = WeekDaysOf(cbYearlyWeekDays);
				info.Month = Math.Max(0, cbYearlyMonth1.SelectedIndex) + 1;
			}
		}

		public override void ValidateValues(ValidationArgs args)
		{
			int month = Math.Max(0, cbYearlyMonth.SelectedIndex) + 1;
			if (mByDay.Checked && mDay.Value > DateTime.DaysInMonth(2000, month)) args.SetError(mDay, string.Format(Caption(SchedulerStringId.Msg_DayNumberWarning), mDay.Value));
		}
	}
}

namespace DevExpress.XtraScheduler.UI.Internal
{
	public static class RecurrenceFormLayoutItem
	{
		public static bool DisableTimeZoneLayout { get; set; }
	}
}
