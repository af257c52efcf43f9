// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler): view settings, time scales and the event
// arguments of the scheduler control.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Localization;

namespace DevExpress.XtraScheduler
{
	public enum SchedulerViewType { Day, Week, Month, Timeline, WorkWeek, FullWeek, Gantt, Agenda, Year }

	public enum FirstDayOfWeek { System, Sunday, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday }

	public enum SchedulerGroupType { None }

	public enum ToolTipVisibility { Standard, Never }

	public enum UsedAppointmentType { None, All, Custom }

	public enum AllowDisplayAppointmentForm { Always, Never }

	public enum RangeControlDataDisplayType { Auto, Thumbnail }

	public enum ResourceDisplayStyle { Default, Compact }

	public enum ResourceNavigatorVisibility { Auto }

	public enum AppointmentTimeVisibility { Auto, Never }

	public enum AppointmentStatusDisplayType { Bounds, Never }

	public enum SchedulerViewStatusDisplayType { Bounds, Never }

	public enum TimeIndicatorVisibility { Never, TodayView }

	public class TimeInterval
	{
		public TimeInterval(DateTime start, DateTime end) { Start = start; End = end < start ? start : end; }
		public DateTime Start { get; }
		public DateTime End { get; }
	}

	public abstract class TimeScale
	{
		public bool Enabled { get; set; } = true;
		public string DisplayFormat { get; set; }
		public string DisplayName => SchedulerLocalizer.GetString(NameId);
		internal abstract SchedulerStringId NameId { get; }
		internal abstract DateTime Floor(DateTime date);
		internal abstract DateTime Next(DateTime date);
		internal abstract string DefaultFormat { get; }
		internal virtual string Caption(DateTime date) => date.ToString(string.IsNullOrEmpty(DisplayFormat) ? DefaultFormat : DisplayFormat);
	}

	public class TimeScaleYear : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Year;
		internal override DateTime Floor(DateTime date) => new DateTime(date.Year, 1, 1);
		internal override DateTime Next(DateTime date) => date.AddYears(1);
		internal override string DefaultFormat => "yyyy";
	}

	public class TimeScaleQuarter : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Quarter;
		internal override DateTime Floor(DateTime date) => new DateTime(date.Year, (date.Month - 1) / 3 * 3 + 1, 1);
		internal override DateTime Next(DateTime date) => date.AddMonths(3);
		internal override string DefaultFormat => "yyyy";
		internal override string Caption(DateTime date) => string.IsNullOrEmpty(DisplayFormat) ? "Q" + ((date.Month - 1) / 3 + 1) + " " + date.Year : base.Caption(date);
	}

	public class TimeScaleMonth : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Month;
		internal override DateTime Floor(DateTime date) => new DateTime(date.Year, date.Month, 1);
		internal override DateTime Next(DateTime date) => date.AddMonths(1);
		internal override string DefaultFormat => "MMMM yyyy";
	}

	public class TimeScaleWeek : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Week;
		internal override DateTime Floor(DateTime date) => date.Date.AddDays(-(((int)date.DayOfWeek - (int)CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek + 7) % 7));
		internal override DateTime Next(DateTime date) => date.AddDays(7);
		internal override string DefaultFormat => "d. MMM";
	}

	public class TimeScaleDay : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Day;
		internal override DateTime Floor(DateTime date) => date.Date;
		internal override DateTime Next(DateTime date) => date.AddDays(1);
		internal override string DefaultFormat => "dd";
	}

	public class TimeScaleHour : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_Hour;
		internal override DateTime Floor(DateTime date) => date.Date.AddHours(date.Hour);
		internal override DateTime Next(DateTime date) => date.AddHours(1);
		internal override string DefaultFormat => "HH:mm";
	}

	public class TimeScale15Minutes : TimeScale
	{
		internal override SchedulerStringId NameId => SchedulerStringId.Caption_15Minutes;
		internal override DateTime Floor(DateTime date) => date.Date.AddMinutes(date.Hour * 60 + date.Minute / 15 * 15);
		internal override DateTime Next(DateTime date) => date.AddMinutes(15);
		internal override string DefaultFormat => "HH:mm";
	}

	public class TimeScaleCollection : List<TimeScale>
	{
	}

	public class TimeRuler
	{
	}

	public class WorkTimeInterval
	{
	}

	public class AppointmentDisplayOptions
	{
		public bool ShowRecurrence { get; set; } = true;
		public bool ShowReminder { get; set; } = true;
		public bool AutoAdjustForeColor { get; set; } = true;
		public AppointmentTimeVisibility EndTimeVisibility { get; set; }
		public AppointmentTimeVisibility StartTimeVisibility { get; set; }
		public AppointmentStatusDisplayType StatusDisplayType { get; set; }
	}

	public abstract class SchedulerViewBase
	{
		private readonly SchedulerControl mControl;

		internal SchedulerViewBase(SchedulerControl control, SchedulerViewType type) { mControl = control; Type = type; }

		public SchedulerViewType Type { get; }
		public bool Enabled { get; set; } = true;
		public bool DateTimeScrollbarVisible { get; set; }
		public bool ShowMoreButtons { get; set; } = true;
		public bool ShowNumbersInMoreButtons { get; set; }
		public AppointmentDisplayOptions AppointmentDisplayOptions { get; } = new AppointmentDisplayOptions();

		/// <summary>
		/// Only the interval's Start is passed to the control, so End is ignored here and the
		/// visible span does not change, unlike the DevExpress view, which navigates to show the
		/// whole interval.
		/// </summary>
		public void GotoTimeInterval(TimeInterval interval) { mControl.Start = interval.Start; }
		/// <summary>
		/// In this stub this only asks the control to repaint, whereas the DevExpress view
		/// recalculates its layout as well.
		/// </summary>
		public void LayoutChanged() { mControl.Invalidate(); }
	}

	public class DayView : SchedulerViewBase
	{
		internal DayView(SchedulerControl c, SchedulerViewType type = SchedulerViewType.Day) : base(c, type) { }
		public List<TimeRuler> TimeRulers { get; } = new List<TimeRuler>();
	}

	public class WorkWeekView : DayView
	{
		internal WorkWeekView(SchedulerControl c, SchedulerViewType type = SchedulerViewType.WorkWeek) : base(c, type) { }
	}

	public class FullWeekView : WorkWeekView
	{
		internal FullWeekView(SchedulerControl c) : base(c, SchedulerViewType.FullWeek) { }
	}

	public class WeekView : SchedulerViewBase
	{
		internal WeekView(SchedulerControl c) : base(c, SchedulerViewType.Week) { }
	}

	public class MonthView : SchedulerViewBase
	{
		internal MonthView(SchedulerControl c) : base(c, SchedulerViewType.Month) { }
		public bool AllowScrollAnimation { get; set; }
		public SchedulerViewStatusDisplayType StatusDisplayType { get; set; }
	}

	public class TimeIndicatorDisplayOptions
	{
		public TimeIndicatorVisibility Visibility { get; set; } = TimeIndicatorVisibility.TodayView;
	}

	public class TimelineView : SchedulerViewBase
	{
		internal TimelineView(SchedulerControl c, SchedulerViewType type = SchedulerViewType.Timeline) : base(c, type)
		{
			// This stub starts the timeline with the day scale alone, unlike the DevExpress
			// TimelineView, whose Scales collection starts filled with several scales.
			Scales.Add(new TimeScaleDay());
		}

		public bool TimelineScrollBarVisible { get; set; }
		public WorkTimeInterval WorkTime { get; set; }
		public TimeIndicatorDisplayOptions TimeIndicatorDisplayOptions { get; } = new TimeIndicatorDisplayOptions();
		public TimeScaleCollection Scales { get; } = new TimeScaleCollection();
	}

	public class GanttView : TimelineView
	{
		internal GanttView(SchedulerControl c) : base(c, SchedulerViewType.Gantt) { }
	}

	public class YearView : SchedulerViewBase
	{
		internal YearView(SchedulerControl c) : base(c, SchedulerViewType.Year) { }
		public DefaultBoolean ShowOutOfScopeDays { get; set; }
		public int MonthCount { get; set; } = 12;
		public DefaultBoolean HighlightWeekends { get; set; }
		public bool UseOptimizedScrolling { get; set; }
	}

	public class AgendaView : SchedulerViewBase
	{
		internal AgendaView(SchedulerControl c) : base(c, SchedulerViewType.Agenda) { }
	}

	public class SchedulerViewRepository
	{
		internal SchedulerViewRepository(SchedulerControl c)
		{
			DayView = new DayView(c);
			WorkWeekView = new WorkWeekView(c);
			FullWeekView = new FullWeekView(c);
			WeekView = new WeekView(c);
			MonthView = new MonthView(c);
			TimelineView = new TimelineView(c);
			GanttView = new GanttView(c);
			YearView = new YearView(c);
			AgendaView = new AgendaView(c);
		}

		public DayView DayView { get; }
		public WorkWeekView WorkWeekView { get; }
		public FullWeekView FullWeekView { get; }
		public WeekView WeekView { get; }
		public MonthView MonthView { get; }
		public TimelineView TimelineView { get; }
		public GanttView GanttView { get; }
		public YearView YearView { get; }
		public AgendaView AgendaView { get; }

		internal SchedulerViewBase this[SchedulerViewType type]
		{
			get
			{
				switch (type)
				{
					case SchedulerViewType.Day: return DayView;
					case SchedulerViewType.WorkWeek: return WorkWeekView;
					case SchedulerViewType.FullWeek: return FullWeekView;
					case SchedulerViewType.Week: return WeekView;
					case SchedulerViewType.Timeline: return TimelineView;
					case SchedulerViewType.Gantt: return GanttView;
					case SchedulerViewType.Year: return YearView;
					case SchedulerViewType.Agenda: return AgendaView;
					default: return MonthView;
				}
			}
		}
	}

	public class SchedulerOptionsFlyout
	{
		public bool SubjectAutoHeight { get; set; }
	}

	public class DateNavigationBarOptions
	{
		public bool ShowTodayButton { get; set; } = true;
		public bool ShowViewSelectorButton { get; set; } = true;
	}

	public class ResourceCategoriesOptions
	{
		public ResourceDisplayStyle ResourceDisplayStyle { get; set; }
	}

	public class SchedulerOptionsView
	{
		public FirstDayOfWeek FirstDayOfWeek { get; set; }
		public DefaultBoolean HighlightTodayDate { get; set; } = DefaultBoolean.Default;
		public ToolTipVisibility ToolTipVisibility { get; set; }
		public bool ShowOnlyResourceAppointments { get; set; }
		public ResourceCategoriesOptions ResourceCategories { get; } = new ResourceCategoriesOptions();
	}

	public class SchedulerOptionsCustomization
	{
		public UsedAppointmentType AllowAppointmentDragBetweenResources { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowAppointmentDrag { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowAppointmentCopy { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowInplaceEditor { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowAppointmentEdit { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowAppointmentDelete { get; set; } = UsedAppointmentType.All;
		public UsedAppointmentType AllowAppointmentResize { get; set; } = UsedAppointmentType.All;
		public bool AllowAppointmentMultiSelect { get; set; } = true;
		public AllowDisplayAppointmentForm AllowDisplayAppointmentForm { get; set; }
		public bool AllowDisplayAppointmentFlyout { get; set; } = true;
	}

	public class SchedulerOptionsRangeControl
	{
		public bool AllowChangeActiveView { get; set; } = true;
		public RangeControlDataDisplayType DataDisplayType { get; set; }
		public TimeScaleCollection Scales { get; } = new TimeScaleCollection();
	}

	public class ResourceNavigator
	{
		public ResourceNavigatorVisibility Visibility { get; set; }
	}

	public class AppointmentOperationEventArgs : EventArgs
	{
		public AppointmentOperationEventArgs(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
		public bool Allow { get; set; } = true;
	}

	public delegate void AppointmentOperationEventHandler(object sender, AppointmentOperationEventArgs e);

	public class AppointmentFormEventArgs : EventArgs
	{
		public AppointmentFormEventArgs(Appointment apt, bool openRecurrenceForm) { Appointment = apt; OpenRecurrenceForm = openRecurrenceForm; }
		public Appointment Appointment { get; }
		public bool OpenRecurrenceForm { get; }
		public bool Handled { get; set; }
		public DialogResult DialogResult { get; set; }
	}

	public delegate void AppointmentFormEventHandler(object sender, AppointmentFormEventArgs e);

	public class AppointmentResizeEventArgs : EventArgs
	{
		public AppointmentResizeEventArgs(Appointment edited) { EditedAppointment = edited; }
		public Appointment EditedAppointment { get; }
		public bool Handled { get; set; }
	}

	public delegate void AppointmentResizeEventHandler(object sender, AppointmentResizeEventArgs e);

	public class AppointmentDragEventArgs : EventArgs
	{
		public AppointmentDragEventArgs(Appointment edited) { EditedAppointment = edited; }
		public Appointment EditedAppointment { get; }
		public bool Allow { get; set; } = true;
		public bool Handled { get; set; }
	}

	public delegate void AppointmentDragEventHandler(object sender, AppointmentDragEventArgs e);

	public interface IAppointmentFlyoutData
	{
		Appointment Appointment { get; }
		string Subject { get; }
		DateTime Start { get; }
		DateTime End { get; }
		Reminder Reminder { get; }
		AppearanceObject SubjectAppearance { get; }
	}

	internal class AppointmentFlyoutData : IAppointmentFlyoutData
	{
		internal AppointmentFlyoutData(Appointment apt, Color color)
		{
			Appointment = apt;
			SubjectAppearance = new AppearanceObject { BackColor = color };
		}

		public Appointment Appointment { get; }
		public string Subject => Appointment.Subject;
		public DateTime Start => Appointment.Start;
		public DateTime End => Appointment.End;
		public Reminder Reminder => Appointment.Reminder;
		public AppearanceObject SubjectAppearance { get; }
	}

	public class AppointmentFlyoutShowingEventArgs : EventArgs
	{
		public AppointmentFlyoutShowingEventArgs(IAppointmentFlyoutData data) { FlyoutData = data; }
		public IAppointmentFlyoutData FlyoutData { get; }
		public Control Control { get; set; }
	}

	public delegate void AppointmentFlyoutShowingEventHandler(object sender, AppointmentFlyoutShowingEventArgs e);

	public class ReminderAlertNotification
	{
		public ReminderAlertNotification(Reminder reminder, Appointment actualAppointment) { Reminder = reminder; ActualAppointment = actualAppointment; }
		public Reminder Reminder { get; }
		public Appointment ActualAppointment { get; }
		public bool Handled { get; set; }
	}

	public class ReminderAlertNotificationCollection : System.Collections.ObjectModel.Collection<ReminderAlertNotification>
	{
	}

	public class ReminderEventArgs : EventArgs
	{
		public ReminderEventArgs(ReminderAlertNotificationCollection alertNotifications) { AlertNotifications = alertNotifications; }
		public ReminderAlertNotificationCollection AlertNotifications { get; }
	}

	public class RemindersFormEventArgs : ReminderEventArgs
	{
		public RemindersFormEventArgs(ReminderAlertNotificationCollection alertNotifications) : base(alertNotifications) { }
		public bool Handled { get; set; }
	}

	public delegate void RemindersFormEventHandler(object sender, RemindersFormEventArgs e);

	public class MoreButtonClickedEventArgs : EventArgs
	{
		public MoreButtonClickedEventArgs(TimeInterval interval) { Interval = interval; }
		public TimeInterval Interval { get; }
		public bool Handled { get; set; }
	}

	public delegate void MoreButtonClickedEventHandler(object sender, MoreButtonClickedEventArgs e);

	public class CustomDrawObjectEventArgs : EventArgs
	{
		public CustomDrawObjectEventArgs(object objectInfo, Graphics graphics) { ObjectInfo = objectInfo; Graphics = graphics; }
		public object ObjectInfo { get; }
		public Graphics Graphics { get; }
		public bool Handled { get; set; }
	}

	public delegate void CustomDrawObjectEventHandler(object sender, CustomDrawObjectEventArgs e);

	public class DeleteRecurrentAppointmentFormEventArgs : EventArgs
	{
		public DeleteRecurrentAppointmentFormEventArgs(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
		public bool Handled { get; set; }
	}

	public delegate void DeleteRecurrentAppointmentFormEventHandler(object sender, DeleteRecurrentAppointmentFormEventArgs e);

	public class EditRecurrentAppointmentFormEventArgs : EventArgs
	{
		public EditRecurrentAppointmentFormEventArgs(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
		public bool Handled { get; set; }
	}

	public delegate void EditRecurrentAppointmentFormEventHandler(object sender, EditRecurrentAppointmentFormEventArgs e);

	// The text box the scheduler shows over an appointment to edit its subject in place.
	public class InplaceEditorEx : TextBox
	{
		public event EventHandler CommitChanges;
		public event EventHandler RollbackChanges;
		internal void OnCommitChanges() { CommitChanges?.Invoke(this, EventArgs.Empty); }
		internal void OnRollbackChanges() { RollbackChanges?.Invoke(this, EventArgs.Empty); }
	}

	public class InplaceEditorEventArgs : EventArgs
	{
		public InplaceEditorEventArgs(Appointment apt, InplaceEditorEx editor) { Appointment = apt; InplaceEditorEx = editor; }
		public Appointment Appointment { get; }
		public InplaceEditorEx InplaceEditorEx { get; }
	}

	public delegate void InplaceEditorEventHandler(object sender, InplaceEditorEventArgs e);

	public class PopupMenuShowingEventArgs : EventArgs
	{
		public PopupMenuShowingEventArgs(DXPopupMenu menu) { Menu = menu; }
		public DXPopupMenu Menu { get; }
	}

	public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);

	public class AppointmentImagesEventArgs : EventArgs
	{
		public AppointmentImagesEventArgs(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
		public List<AppointmentImageInfo> ImageInfoList { get; } = new List<AppointmentImageInfo>();
	}

	public delegate void AppointmentImagesEventHandler(object sender, AppointmentImagesEventArgs e);

	public class AppointmentViewInfoCustomizingEventArgs : EventArgs
	{
		public AppointmentViewInfoCustomizingEventArgs(AppointmentViewInfo viewInfo) { ViewInfo = viewInfo; }
		public AppointmentViewInfo ViewInfo { get; }
	}

	public delegate void AppointmentViewInfoCustomizingEventHandler(object sender, AppointmentViewInfoCustomizingEventArgs e);

	public class RangeControlAdjustEventArgs : EventArgs
	{
		public RangeControlAdjustEventArgs(TimeScaleCollection scales, DateTime minimum, DateTime maximum) { Scales = scales; RangeMinimum = minimum; RangeMaximum = maximum; }
		public TimeScaleCollection Scales { get; }
		public DateTime RangeMinimum { get; set; }
		public DateTime RangeMaximum { get; set; }
	}

	public delegate void RangeControlAdjustEventHandler(object sender, RangeControlAdjustEventArgs e);
}

namespace DevExpress.XtraScheduler.Drawing
{
	public class SchedulerHeader
	{
		internal SchedulerHeader(TimeInterval interval, string caption) { Interval = interval; Caption = caption; }
		public TimeInterval Interval { get; }
		public string Caption { get; set; }
	}

	public class TimeScaleHeader : SchedulerHeader
	{
		internal TimeScaleHeader(TimeScale scale, TimeInterval interval, string caption) : base(interval, caption) { Scale = scale; }
		public TimeScale Scale { get; }
	}

	public class AppointmentViewInfo
	{
		internal AppointmentViewInfo(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
		public bool ShowRecurrence { get; set; }
		public bool ShowStartTime { get; set; }
		internal bool ShowReminder;
	}

	public class AppointmentImageInfo
	{
		public Image Image { get; set; }
	}
}
