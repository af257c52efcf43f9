// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler): the scheduler control. It draws the appointments
// of its storage in a month, year or timeline layout, lets the user select, create, move, resize and delete them, and
// raises the events the program handles.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Localization;

namespace DevExpress.XtraScheduler
{
	/// <summary>
	/// Draws and handles a scheduler in plain WinForms code. Each paint, and each change of start
	/// date or view type, rebuilds the layout: rows of day cells for the month and year views, or
	/// one row of time-scale columns otherwise. Bars for the storage's appointments and pattern
	/// occurrences are then packed into lanes, with more buttons on cells where the lanes run out.
	/// Mouse handlers use these rectangles to select cells or bars, move through dates, and drag or
	/// resize a bar after the pointer moves more than four pixels, consulting the Allow events and
	/// the drop or resize events before changing the appointment. One timer shows a flyout over the
	/// hovered bar. Another raises each reminder once per alert time, opening the legacy reminders
	/// form unless a handler takes the alerts.
	/// </summary>
	public class AppointmentBaseCollection : Collection<Appointment>
	{
		private readonly Control mOwner;
		internal AppointmentBaseCollection(Control owner) { mOwner = owner; }
		protected override void InsertItem(int index, Appointment item) { base.InsertItem(index, item); mOwner.Invalidate(); }
		protected override void ClearItems() { base.ClearItems(); mOwner.Invalidate(); }
	}

	public class SchedulerControl : Control, ISupportInitialize
	{
		private const int NavHeight = 26, HeaderHeight = 18, LaneHeight = 18;
		private enum Mode { None, Pending, PendingResizeStart, PendingResizeEnd, Drag, ResizeStart, ResizeEnd, Select }

		private sealed class Cell { public DateTime Start, End; public Rectangle Bounds; public int Hidden; }

		private sealed class Row
		{
			public Rectangle Bounds;
			public int BarTop;
			public bool Days;
			public readonly List<Cell> Cells = new List<Cell>();
			public DateTime Start => Cells[0].Start;
			public DateTime End => Cells[Cells.Count - 1].End;
		}

		private sealed class Bar { public Appointment Apt; public Rectangle Bounds; public bool StartsHere, EndsHere; }

		private SchedulerDataStorage mStorage;
		private SchedulerViewType mViewType = SchedulerViewType.Month;
		private DateTime mStart = DateTime.Today, mVisibleStart, mVisibleEnd;
		private int mUpdateCount;
		private readonly List<Row> mRows = new List<Row>();
		private readonly List<Bar> mBars = new List<Bar>();
		private readonly List<KeyValuePair<Rectangle, SchedulerHeader>> mHeaders = new List<KeyValuePair<Rectangle, SchedulerHeader>>();
		private readonly List<KeyValuePair<Rectangle, string>> mCaptions = new List<KeyValuePair<Rectangle, string>>();
		private readonly List<Tuple<Rectangle, TimeInterval, string>> mMoreButtons = new List<Tuple<Rectangle, TimeInterval, string>>();
		private Rectangle mPrev, mNext, mToday;
		private Mode mMode;
		private Appointment mPressApt, mHoverApt, mEditorApt;
		private Point mPressPoint;
		private DateTime mPressTime, mAnchorStart, mAnchorEnd, mPreviewStart, mPreviewEnd;
		private readonly Timer mFlyoutTimer = new Timer { Interval = 600 };
		private readonly Timer mReminderTimer = new Timer { Interval = 10000 };
		private readonly HashSet<Tuple<Reminder, DateTime>> mAlerted = new HashSet<Tuple<Reminder, DateTime>>();
		private ToolStripDropDown mFlyout;
		private InplaceEditorEx mEditor;

		public SchedulerControl()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.Selectable, true);
			BackColor = SystemColors.Window;
			Views = new SchedulerViewRepository(this);
			SelectedAppointments = new AppointmentBaseCollection(this);
			SelectedInterval = new TimeInterval(DateTime.Today, DateTime.Today.AddDays(1));
			mFlyoutTimer.Tick += (s, e) => ShowFlyout();
			mReminderTimer.Tick += (s, e) => CheckReminders();
		}

		public event PopupMenuShowingEventHandler PopupMenuShowing;
		public event AppointmentImagesEventHandler InitAppointmentImages;
		public event AppointmentViewInfoCustomizingEventHandler AppointmentViewInfoCustomizing;
		public event AppointmentOperationEventHandler AllowAppointmentResize;
		public event AppointmentOperationEventHandler AllowInplaceEditor;
		public event AppointmentOperationEventHandler AllowAppointmentEdit;
		public event AppointmentOperationEventHandler AllowAppointmentDelete;
		public event AppointmentOperationEventHandler AllowAppointmentDrag;
		public event AppointmentFormEventHandler EditAppointmentFormShowing;
		public event AppointmentResizeEventHandler AppointmentResized;
		public event AppointmentDragEventHandler AppointmentDrop;
		public event AppointmentFlyoutShowingEventHandler AppointmentFlyoutShowing;
		public event RemindersFormEventHandler RemindersFormShowing;
		public event MoreButtonClickedEventHandler MoreButtonClicked;
		public event CustomDrawObjectEventHandler CustomDrawDayHeader;
		public event DeleteRecurrentAppointmentFormEventHandler DeleteRecurrentAppointmentFormShowing;
		public event EditRecurrentAppointmentFormEventHandler EditRecurrentAppointmentFormShowing;
		public event InplaceEditorEventHandler InplaceEditorShowing;
		public event RangeControlAdjustEventHandler RangeControlAutoAdjusting;

		public SchedulerViewRepository Views { get; }
		public MonthView MonthView => Views.MonthView;
		public YearView YearView => Views.YearView;
		public TimelineView TimelineView => Views.TimelineView;
		public SchedulerViewBase ActiveView => Views[mViewType];
		public AppointmentBaseCollection SelectedAppointments { get; }
		public TimeInterval SelectedInterval { get; private set; }
		public SchedulerGroupType GroupType { get; set; }
		public SchedulerOptionsFlyout OptionsFlyout { get; } = new SchedulerOptionsFlyout();
		public DateNavigationBarOptions DateNavigationBar { get; } = new DateNavigationBarOptions();
		public SchedulerOptionsView OptionsView { get; } = new SchedulerOptionsView();
		public SchedulerOptionsCustomization OptionsCustomization { get; } = new SchedulerOptionsCustomization();
		public SchedulerOptionsRangeControl OptionsRangeControl { get; } = new SchedulerOptionsRangeControl();
		public ResourceNavigator ResourceNavigator { get; } = new ResourceNavigator();

		public SchedulerDataStorage DataStorage
		{
			get => mStorage;
			set
			{
				if (mStorage != null) mStorage.LayoutChanged -= OnStorageChanged;
				mStorage = value;
				if (mStorage != null) mStorage.LayoutChanged += OnStorageChanged;
				Invalidate();
			}
		}

		public SchedulerViewType ActiveViewType
		{
			get => mViewType;
			set { mViewType = value; OnVisibleRangeChanged(); }
		}

		public DateTime Start
		{
			get => mStart;
			set { mStart = value; OnVisibleRangeChanged(); }
		}

		public void BeginInit() { BeginUpdate(); }
		public void EndInit() { EndUpdate(); }
		public void BeginUpdate() { mUpdateCount++; }
		public void EndUpdate() { if (mUpdateCount > 0 && --mUpdateCount == 0) Invalidate(); }

		public void ShowEditAppointmentForm(Appointment apt, bool openRecurrenceForm = false)
		{
			EditAppointmentFormShowing?.Invoke(this, new AppointmentFormEventArgs(apt, openRecurrenceForm));
		}

		private void OnStorageChanged(object sender, EventArgs e) { if (mUpdateCount == 0) Invalidate(); }

		private void OnVisibleRangeChanged()
		{
			BuildLayout();
			Invalidate();
			if (RangeControlAutoAdjusting == null) return;
			var scales = new TimeScaleCollection();
			scales.AddRange(OptionsRangeControl.Scales.Where(s => s.Enabled));
			RangeControlAutoAdjusting(this, new RangeControlAdjustEventArgs(scales, mVisibleStart, mVisibleEnd));
		}

		protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); mReminderTimer.Start(); }

		protected override void Dispose(bool disposing)
		{
			if (disposing) { HideFlyout(); mFlyoutTimer.Dispose(); mReminderTimer.Dispose(); DataStorage = null; }
			base.Dispose(disposing);
		}

		#region Layout

		private DayOfWeek FirstDay => OptionsView.FirstDayOfWeek == FirstDayOfWeek.System ? CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek : (DayOfWeek)((int)OptionsView.FirstDayOfWeek - 1);

		private void BuildLayout()
		{
			mRows.Clear();
			mBars.Clear();
			mHeaders.Clear();
			mCaptions.Clear();
			mMoreButtons.Clear();
			var body = new Rectangle(0, NavHeight, Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height - NavHeight));
			// Every view type other than Month and Year is laid out here as a single timeline row,
			// whereas the real control gives its day and week views their own layouts.
			if (mViewType == SchedulerViewType.Month) LayoutMonth(body);
			else if (mViewType == SchedulerViewType.Year) LayoutYear(body);
			else LayoutTimeline(body);
			mVisibleStart = mRows[0].Start;
			mVisibleEnd = mRows[mRows.Count - 1].End;
			if (mStorage != null) LayoutBars();
		}

		private void LayoutMonth(Rectangle body)
		{
			DateTime first = mStart.Date.AddDays(-(((int)mStart.DayOfWeek - (int)FirstDay + 7) % 7));
			int colW = body.Width / 7, rowH = Math.Max(HeaderHeight + LaneHeight, (body.Height - HeaderHeight) / 5);
			for (int d = 0; d < 7; d++)
			{
				mCaptions.Add(new KeyValuePair<Rectangle, string>(new Rectangle(body.X + d * colW, body.Y, colW, HeaderHeight), CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(first.AddDays(d).DayOfWeek)));
			}
			for (int w = 0; w < 5; w++)
			{
				var row = new Row { Days = true, Bounds = new Rectangle(body.X, body.Y + HeaderHeight + w * rowH, colW * 7, rowH) };
				row.BarTop = row.Bounds.Top + HeaderHeight;
				for (int d = 0; d < 7; d++)
				{
					DateTime day = first.AddDays(w * 7 + d);
					var cell = new Cell { Start = day, End = day.AddDays(1), Bounds = new Rectangle(body.X + d * colW, row.Bounds.Top, colW, rowH) };
					row.Cells.Add(cell);
					string caption = day.Day == 1 ? day.ToString("d. MMM") : day.Day.ToString();
					mHeaders.Add(new KeyValuePair<Rectangle, SchedulerHeader>(new Rectangle(cell.Bounds.X, cell.Bounds.Y, colW, HeaderHeight), new SchedulerHeader(new TimeInterval(day, day.AddDays(1)), caption)));
				}
				mRows.Add(row);
			}
		}

		private void LayoutYear(Rectangle body)
		{
			const int labelW = 90;
			int months = Math.Max(1, Math.Min(24, YearView.MonthCount));
			var first = new DateTime(mStart.Year, mStart.Month, 1);
			int colW = Math.Max(1, (body.Width - labelW) / 31), rowH = Math.Max(LaneHeight, (body.Height - HeaderHeight) / months);
			for (int d = 0; d < 31; d++) mCaptions.Add(new KeyValuePair<Rectangle, string>(new Rectangle(body.X + labelW + d * colW, body.Y, colW, HeaderHeight), (d + 1).ToString()));
			for (int m = 0; m < months; m++)
			{
				DateTime month = first.AddMonths(m);
				var row = new Row { Days = true, Bounds = new Rectangle(body.X + labelW, body.Y + HeaderHeight + m * rowH, colW * 31, rowH) };
				row.BarTop = row.Bounds.Top + 1;
				mCaptions.Add(new KeyValuePair<Rectangle, string>(new Rectangle(body.X, row.Bounds.Y, labelW, rowH), month.ToString("MMMM yyyy")));
				for (int d = 0; d < DateTime.DaysInMonth(month.Year, month.Month); d++)
				{
					row.Cells.Add(new Cell { Start = month.AddDays(d), End = month.AddDays(d + 1), Bounds = new Rectangle(row.Bounds.X + d * colW, row.Bounds.Y, colW, rowH) });
				}
				mRows.Add(row);
			}
		}

		// Columns of the finest enabled scale, with one header line per enabled scale above them.
		private void LayoutTimeline(Rectangle body)
		{
			List<TimeScale> scales = mViewType == SchedulerViewType.Timeline || mViewType == SchedulerViewType.Gantt
				? ((TimelineView)ActiveView).Scales.Where(s => s.Enabled).ToList() : new List<TimeScale>();
			if (scales.Count == 0) scales.Add(new TimeScaleDay());
			TimeScale fine = scales[scales.Count - 1];
			const int colW = 40;
			int headersH = scales.Count * HeaderHeight;
			var row = new Row { Days = fine is TimeScaleDay, Bounds = new Rectangle(body.X, body.Y + headersH, body.Width, Math.Max(LaneHeight, body.Height - headersH)) };
			row.BarTop = row.Bounds.Top + 2;
			DateTime t = fine.Floor(mStart);
			for (int x = body.X; x < body.Right || row.Cells.Count == 0; x += colW)
			{
				DateTime next = fine.Next(t);
				row.Cells.Add(new Cell { Start = t, End = next, Bounds = new Rectangle(x, row.Bounds.Y, colW, row.Bounds.Height) });
				t = next;
			}
			mRows.Add(row);
			for (int i = 0; i < scales.Count; i++)
			{
				for (DateTime s = scales[i].Floor(row.Start); s < row.End; s = scales[i].Next(s))
				{
					DateTime e = scales[i].Next(s);
					int x1 = TimeX(row, s < row.Start ? row.Start : s), x2 = TimeX(row, e > row.End ? row.End : e);
					mHeaders.Add(new KeyValuePair<Rectangle, SchedulerHeader>(new Rectangle(x1, body.Y + i * HeaderHeight, x2 - x1, HeaderHeight), new TimeScaleHeader(scales[i], new TimeInterval(s, e), scales[i].Caption(s))));
				}
			}
		}

		private static int TimeX(Row row, DateTime t)
		{
			foreach (Cell c in row.Cells)
			{
				if (t < c.End) return c.Bounds.Left + (int)(c.Bounds.Width * Math.Max(0, (t - c.Start).Ticks) / (double)(c.End - c.Start).Ticks);
			}
			return row.Cells[row.Cells.Count - 1].Bounds.Right;
		}

		// Horizontal extent of [start, end) in a row: whole day cells, or the exact times on a timeline.
		private static bool Span(Row row, DateTime start, DateTime end, out int x1, out int x2)
		{
			DateTime last = (end > start ? end : start).AddTicks(end > start ? -1 : 0);
			x1 = x2 = 0;
			if (start >= row.End || last < row.Start) return false;
			if (row.Days)
			{
				x1 = (row.Cells.FirstOrDefault(c => c.End > start) ?? row.Cells[0]).Bounds.Left;
				x2 = (row.Cells.LastOrDefault(c => c.Start <= last) ?? row.Cells[row.Cells.Count - 1]).Bounds.Right;
			}
			else
			{
				x1 = TimeX(row, start < row.Start ? row.Start : start);
				x2 = Math.Max(x1 + 6, TimeX(row, end > row.End ? row.End : end));
			}
			return true;
		}

		private List<Appointment> VisibleAppointments()
		{
			var list = new List<Appointment>();
			foreach (Appointment a in mStorage.Appointments.Items.ToList())
			{
				if (a.Type == AppointmentType.Pattern) list.AddRange(a.GetOccurrences(mVisibleStart, mVisibleEnd));
				else if (a.Type == AppointmentType.Normal && a.Start < mVisibleEnd && (a.End > mVisibleStart || a.Start >= mVisibleStart)) list.Add(a);
			}
			return list.OrderBy(a => a.Start).ThenByDescending(a => a.Duration).ToList();
		}

		// Bars in lanes per row; what does not fit is counted on the cells for their more buttons.
		private void LayoutBars()
		{
			List<Appointment> apts = VisibleAppointments();
			foreach (Row row in mRows)
			{
				int lanes = Math.Max(0, (row.Bounds.Bottom - row.BarTop) / LaneHeight);
				var laneEnds = new List<int>();
				foreach (Appointment a in apts)
				{
					if (!Span(row, a.Start, a.End, out int x1, out int x2)) continue;
					int lane = laneEnds.FindIndex(end => end <= x1);
					if (lane < 0) { lane = laneEnds.Count; laneEnds.Add(x2); } else laneEnds[lane] = x2;
					if (lane >= lanes)
					{
						foreach (Cell c in row.Cells.Where(c => c.Bounds.Right > x1 && c.Bounds.Left < x2)) c.Hidden++;
						continue;
					}
					mBars.Add(new Bar
					{
						Apt = a,
						Bounds = new Rectangle(x1 + 2, row.BarTop + lane * LaneHeight + 1, x2 - x1 - 4, LaneHeight - 2),
						StartsHere = a.Start >= row.Start,
						EndsHere = a.End <= row.End,
					});
				}
				if (!ActiveView.ShowMoreButtons) continue;
				foreach (Cell c in row.Cells.Where(c => c.Hidden > 0))
				{
					string text = ActiveView.ShowNumbersInMoreButtons ? "+" + c.Hidden : "...";
					Size size = TextRenderer.MeasureText(text, Font);
					var r = new Rectangle(c.Bounds.Right - size.Width - 2, c.Bounds.Bottom - size.Height - 1, size.Width, size.Height);
					mMoreButtons.Add(Tuple.Create(r, new TimeInterval(c.Start, c.End), text));
				}
			}
		}

		#endregion

		#region Painting

		private Color LabelColor(Appointment a)
		{
			IAppointmentLabel label = mStorage?.Labels.Find(a.LabelKey);
			return label == null || label.Color.IsEmpty ? SystemColors.Window : label.Color;
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			BuildLayout();
			Graphics g = e.Graphics;
			g.Clear(BackColor);
			DrawNavigationBar(g);
			bool todayHighlight = OptionsView.HighlightTodayDate != DefaultBoolean.False;
			bool weekends = mViewType == SchedulerViewType.Year && YearView.HighlightWeekends == DefaultBoolean.True;
			foreach (Row row in mRows)
			{
				foreach (Cell c in row.Cells)
				{
					Color? fill = null;
					if (SelectedAppointments.Count == 0 && c.Start < SelectedInterval.End && c.End > SelectedInterval.Start) fill = Color.FromArgb(204, 228, 247);
					else if (todayHighlight && row.Days && c.Start == DateTime.Today) fill = Color.FromArgb(255, 244, 204);
					else if (weekends && (c.Start.DayOfWeek == DayOfWeek.Saturday || c.Start.DayOfWeek == DayOfWeek.Sunday)) fill = SystemColors.Control;
					if (fill.HasValue) using (var b = new SolidBrush(fill.Value)) g.FillRectangle(b, c.Bounds);
					g.DrawRectangle(SystemPens.ControlLight, c.Bounds);
				}
			}
			foreach (KeyValuePair<Rectangle, string> caption in mCaptions)
			{
				TextRenderer.DrawText(g, caption.Value, Font, caption.Key, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
			}
			foreach (KeyValuePair<Rectangle, SchedulerHeader> header in mHeaders)
			{
				var args = new CustomDrawObjectEventArgs(header.Value, g);
				CustomDrawDayHeader?.Invoke(this, args);
				if (args.Handled) continue;
				g.FillRectangle(SystemBrushes.Control, header.Key);
				g.DrawRectangle(SystemPens.ControlDark, header.Key);
				TextRenderer.DrawText(g, header.Value.Caption, Font, header.Key, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
			}
			foreach (Bar bar in mBars) DrawBar(g, bar);
			foreach (Tuple<Rectangle, TimeInterval, string> more in mMoreButtons)
			{
				g.FillRectangle(SystemBrushes.Info, more.Item1);
				TextRenderer.DrawText(g, more.Item3, Font, more.Item1, SystemColors.InfoText);
			}
			if (mViewType == SchedulerViewType.Timeline && TimelineView.TimeIndicatorDisplayOptions.Visibility != TimeIndicatorVisibility.Never
				&& DateTime.Now >= mVisibleStart && DateTime.Now < mVisibleEnd)
			{
				int x = TimeX(mRows[0], DateTime.Now);
				g.DrawLine(Pens.Red, x, mRows[0].Bounds.Top, x, mRows[0].Bounds.Bottom);
			}
			if (mMode >= Mode.Drag && mMode <= Mode.ResizeEnd)
			{
				using (var pen = new Pen(SystemColors.Highlight, 2) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash })
				{
					foreach (Row row in mRows)
					{
						if (Span(row, mPreviewStart, mPreviewEnd, out int x1, out int x2)) g.DrawRectangle(pen, x1 + 1, row.BarTop, x2 - x1 - 2, LaneHeight);
					}
				}
			}
		}

		private void DrawNavigationBar(Graphics g)
		{
			mPrev = new Rectangle(4, 3, 26, NavHeight - 6);
			mNext = new Rectangle(32, 3, 26, NavHeight - 6);
			mToday = DateNavigationBar.ShowTodayButton ? new Rectangle(62, 3, 70, NavHeight - 6) : Rectangle.Empty;
			ButtonRenderer.DrawButton(g, mPrev, "<", Font, false, System.Windows.Forms.VisualStyles.PushButtonState.Normal);
			ButtonRenderer.DrawButton(g, mNext, ">", Font, false, System.Windows.Forms.VisualStyles.PushButtonState.Normal);
			if (!mToday.IsEmpty) ButtonRenderer.DrawButton(g, mToday, SchedulerLocalizer.GetString(SchedulerStringId.Caption_Today), Font, false, System.Windows.Forms.VisualStyles.PushButtonState.Normal);
			string caption = mViewType == SchedulerViewType.Month ? mVisibleStart.AddDays(14).ToString("MMMM yyyy")
				: mVisibleStart.ToString("d") + " - " + mVisibleEnd.AddTicks(-1).ToString("d");
			int left = (mToday.IsEmpty ? mNext.Right : mToday.Right) + 10;
			TextRenderer.DrawText(g, caption, new Font(Font, FontStyle.Bold), new Rectangle(left, 0, Math.Max(0, ClientSize.Width - left), NavHeight), ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
		}

		private void DrawBar(Graphics g, Bar bar)
		{
			Appointment a = bar.Apt;
			AppointmentDisplayOptions options = ActiveView.AppointmentDisplayOptions;
			var viewInfo = new AppointmentViewInfo(a)
			{
				ShowRecurrence = options.ShowRecurrence,
				ShowStartTime = options.StartTimeVisibility != AppointmentTimeVisibility.Never && !a.AllDay,
				ShowReminder = options.ShowReminder,
			};
			AppointmentViewInfoCustomizing?.Invoke(this, new AppointmentViewInfoCustomizingEventArgs(viewInfo));
			var images = new AppointmentImagesEventArgs(a);
			InitAppointmentImages?.Invoke(this, images);
			Rectangle r = bar.Bounds;
			Color back = LabelColor(a);
			using (var b = new SolidBrush(back)) g.FillRectangle(b, r);
			bool selected = SelectedAppointments.Contains(a);
			using (var pen = new Pen(selected ? SystemColors.Highlight : SystemColors.ControlDarkDark, selected ? 2 : 1)) g.DrawRectangle(pen, r);
			int x = r.Left + 2;
			foreach (AppointmentImageInfo image in images.ImageInfoList.Where(i => i.Image != null))
			{
				int size = Math.Max(1, r.Height - 2);
				g.DrawImage(image.Image, x, r.Top + 1, size, size);
				x += size + 2;
			}
			Color fore = options.AutoAdjustForeColor && back.GetBrightness() < 0.45f && back.A > 128 ? Color.White : SystemColors.ControlText;
			using (var pen = new Pen(fore))
			{
				if (viewInfo.ShowRecurrence && a.IsRecurring) { g.DrawArc(pen, x, r.Top + 4, 9, 9, 30, 300); x += 12; }
				if (viewInfo.ShowReminder && a.HasReminder) { g.DrawEllipse(pen, x, r.Top + 4, 8, 8); g.DrawLine(pen, x + 4, r.Top + 8, x + 4, r.Top + 5); x += 11; }
			}
			string text = (viewInfo.ShowStartTime && bar.StartsHere ? a.Start.ToString("t") + " " : "") + a.Subject;
			TextRenderer.DrawText(g, text, Font, new Rectangle(x, r.Top, Math.Max(0, r.Right - x), r.Height), fore, TextFormatFlags.VerticalCenter | TextFormatFlags.Left | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
		}

		#endregion

		#region Mouse and keyboard

		private Bar BarAt(Point p) => mBars.LastOrDefault(b => b.Bounds.Contains(p));

		private Cell CellAt(Point p) => mRows.SelectMany(r => r.Cells).FirstOrDefault(c => c.Bounds.Contains(p));

		private bool Allowed(UsedAppointmentType mode, Appointment apt, AppointmentOperationEventHandler handler)
		{
			if (mode != UsedAppointmentType.Custom) return mode == UsedAppointmentType.All;
			var e = new AppointmentOperationEventArgs(apt);
			handler?.Invoke(this, e);
			return e.Allow;
		}

		private void Select(Appointment apt)
		{
			if (SelectedAppointments.Count == 1 && SelectedAppointments[0] == apt) return;
			SelectedAppointments.Clear();
			SelectedAppointments.Add(apt);
		}

		private void Navigate(int direction)
		{
			switch (mViewType)
			{
				case SchedulerViewType.Month: Start = new DateTime(mVisibleStart.AddDays(14).Year, mVisibleStart.AddDays(14).Month, 1).AddMonths(direction); break;
				case SchedulerViewType.Year: Start = mStart.AddMonths(direction * Math.Max(1, YearView.MonthCount)); break;
				default: Start = mStart + TimeSpan.FromTicks((mVisibleEnd - mVisibleStart).Ticks / 2 * direction); break;
			}
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			Focus();
			HideFlyout();
			CloseEditor(true);
			if (e.Button == MouseButtons.Left)
			{
				TimeInterval more = mMoreButtons.FirstOrDefault(m => m.Item1.Contains(e.Location))?.Item2;
				Bar bar = BarAt(e.Location);
				Cell cell = CellAt(e.Location);
				if (mPrev.Contains(e.Location)) Navigate(-1);
				else if (mNext.Contains(e.Location)) Navigate(1);
				else if (mToday.Contains(e.Location)) Start = DateTime.Today;
				else if (more != null)
				{
					var args = new MoreButtonClickedEventArgs(more);
					MoreButtonClicked?.Invoke(this, args);
					if (!args.Handled) ActiveView.GotoTimeInterval(more);
				}
				else if (bar != null)
				{
					Select(bar.Apt);
					mPressApt = bar.Apt;
					mPressPoint = e.Location;
					mPressTime = cell?.Start ?? bar.Apt.Start;
					mMode = bar.EndsHere && e.X >= bar.Bounds.Right - 4 ? Mode.PendingResizeEnd : bar.StartsHere && e.X <= bar.Bounds.Left + 4 ? Mode.PendingResizeStart : Mode.Pending;
				}
				else if (cell != null)
				{
					SelectedAppointments.Clear();
					mAnchorStart = cell.Start;
					mAnchorEnd = cell.End;
					SelectedInterval = new TimeInterval(cell.Start, cell.End);
					mMode = Mode.Select;
					Invalidate();
				}
			}
			else if (e.Button == MouseButtons.Right)
			{
				Bar bar = BarAt(e.Location);
				Cell cell = CellAt(e.Location);
				if (bar != null) Select(bar.Apt);
				else if (cell != null)
				{
					SelectedAppointments.Clear();
					if (cell.Start < SelectedInterval.Start || cell.End > SelectedInterval.End) SelectedInterval = new TimeInterval(cell.Start, cell.End);
					Invalidate();
				}
				// The control's ContextMenuStrip, which the handlers may set here, opens after the button is released.
				PopupMenuShowing?.Invoke(this, new PopupMenuShowingEventArgs(new DXPopupMenu()));
			}
			base.OnMouseDown(e);
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			if (e.Button == MouseButtons.Left && mPressApt != null)
			{
				if (mMode <= Mode.PendingResizeEnd && mMode != Mode.None && (Math.Abs(e.X - mPressPoint.X) > 4 || Math.Abs(e.Y - mPressPoint.Y) > 4))
				{
					if (mMode == Mode.Pending) mMode = Allowed(OptionsCustomization.AllowAppointmentDrag, mPressApt, AllowAppointmentDrag) ? Mode.Drag : Mode.None;
					else mMode = Allowed(OptionsCustomization.AllowAppointmentResize, mPressApt, AllowAppointmentResize) ? mMode == Mode.PendingResizeStart ? Mode.ResizeStart : Mode.ResizeEnd : Mode.None;
					mPreviewStart = mPressApt.Start;
					mPreviewEnd = mPressApt.End;
				}
				Cell cell = CellAt(e.Location);
				if (cell == null) return;
				if (mMode == Mode.Drag) { TimeSpan delta = cell.Start - mPressTime; mPreviewStart = mPressApt.Start + delta; mPreviewEnd = mPressApt.End + delta; }
				else if (mMode == Mode.ResizeEnd && cell.End > mPressApt.Start) mPreviewEnd = cell.End;
				else if (mMode == Mode.ResizeStart && cell.Start < mPressApt.End) mPreviewStart = cell.Start;
				Invalidate();
			}
			else if (e.Button == MouseButtons.Left && mMode == Mode.Select)
			{
				Cell cell = CellAt(e.Location);
				if (cell == null) return;
				SelectedInterval = cell.Start >= mAnchorStart ? new TimeInterval(mAnchorStart, cell.End) : new TimeInterval(cell.Start, mAnchorEnd);
				Invalidate();
			}
			else if (e.Button == MouseButtons.None)
			{
				Appointment hover = BarAt(e.Location)?.Apt;
				if (hover == mHoverApt) return;
				HideFlyout();
				mHoverApt = hover;
				if (hover != null) mFlyoutTimer.Start();
			}
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			Appointment apt = mPressApt;
			Mode mode = mMode;
			mMode = Mode.None;
			mPressApt = null;
			if (apt != null && mode >= Mode.Drag && mode <= Mode.ResizeEnd && (mPreviewStart != apt.Start || mPreviewEnd != apt.End))
			{
				Appointment edited = apt.Copy();
				edited.Start = mPreviewStart;
				edited.End = mPreviewEnd;
				bool apply;
				if (mode == Mode.Drag)
				{
					var args = new AppointmentDragEventArgs(edited);
					AppointmentDrop?.Invoke(this, args);
					apply = args.Allow && !args.Handled;
				}
				else
				{
					var args = new AppointmentResizeEventArgs(edited);
					AppointmentResized?.Invoke(this, args);
					apply = !args.Handled;
				}
				if (apply)
				{
					apt.BeginUpdate();
					apt.Start = mPreviewStart;
					apt.End = mPreviewEnd;
					apt.EndUpdate();
				}
			}
			Invalidate();
			base.OnMouseUp(e);
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			mHoverApt = null;
			HideFlyout();
		}

		protected override void OnMouseWheel(MouseEventArgs e)
		{
			base.OnMouseWheel(e);
			int step = e.Delta > 0 ? -1 : 1;
			if (mViewType == SchedulerViewType.Month) Start = mVisibleStart.AddDays(7 * step);
			else if (mViewType == SchedulerViewType.Year) Start = mStart.AddMonths(step);
			else
			{
				Row row = mRows[0];
				TimeSpan shift = row.Cells[Math.Min(3, row.Cells.Count - 1)].Start - row.Start;
				Start = row.Start + (step > 0 ? shift : -shift);
			}
		}

		// A double click edits the selected appointment or creates one for the selected interval.
		protected override void OnDoubleClick(EventArgs e)
		{
			base.OnDoubleClick(e);
			if (OptionsCustomization.AllowDisplayAppointmentForm == AllowDisplayAppointmentForm.Never || mStorage == null) return;
			Point p = PointToClient(MousePosition);
			if (SelectedAppointments.Count > 0)
			{
				Appointment apt = SelectedAppointments[0];
				if (!Allowed(OptionsCustomization.AllowAppointmentEdit, apt, AllowAppointmentEdit)) return;
				if (apt.Type == AppointmentType.Occurrence)
				{
					var args = new EditRecurrentAppointmentFormEventArgs(apt);
					EditRecurrentAppointmentFormShowing?.Invoke(this, args);
					if (args.Handled) return;
				}
				ShowEditAppointmentForm(apt);
			}
			else if (CellAt(p) != null)
			{
				Appointment apt = mStorage.Appointments.CreateAppointment(AppointmentType.Normal);
				apt.Start = SelectedInterval.Start;
				apt.End = SelectedInterval.End;
				apt.AllDay = SelectedInterval.Start.TimeOfDay == TimeSpan.Zero && SelectedInterval.End.TimeOfDay == TimeSpan.Zero;
				ShowEditAppointmentForm(apt);
			}
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.Handled) return;
			Appointment apt = SelectedAppointments.Count > 0 ? SelectedAppointments[0] : null;
			switch (e.KeyCode)
			{
				case Keys.Delete when apt != null && Allowed(OptionsCustomization.AllowAppointmentDelete, apt, AllowAppointmentDelete):
					if (apt.Type == AppointmentType.Occurrence)
					{
						var args = new DeleteRecurrentAppointmentFormEventArgs(apt);
						DeleteRecurrentAppointmentFormShowing?.Invoke(this, args);
						if (args.Handled) break;
					}
					apt.Delete();
					if (apt.Type != AppointmentType.Occurrence) SelectedAppointments.Remove(apt);
					break;
				case Keys.F2 when apt != null:
					ShowInplaceEditor(apt);
					break;
				case Keys.PageUp: Navigate(-1); break;
				case Keys.PageDown: Navigate(1); break;
			}
		}

		private void ShowInplaceEditor(Appointment apt)
		{
			Bar bar = mBars.FirstOrDefault(b => b.Apt == apt);
			if (bar == null || !Allowed(OptionsCustomization.AllowInplaceEditor, apt, AllowInplaceEditor)) return;
			mEditorApt = apt;
			mEditor = new InplaceEditorEx { Text = apt.Subject, Bounds = bar.Bounds, Tag = apt.Subject };
			InplaceEditorShowing?.Invoke(this, new InplaceEditorEventArgs(apt, mEditor));
			mEditor.KeyDown += (s, k) => { if (k.KeyCode == Keys.Enter || k.KeyCode == Keys.Escape) { CloseEditor(k.KeyCode == Keys.Enter); k.Handled = true; } };
			mEditor.LostFocus += (s, k) => BeginInvoke(new Action(() => CloseEditor(true)));
			Controls.Add(mEditor);
			mEditor.Focus();
			mEditor.SelectAll();
		}

		// Enter or leaving keeps the typed subject and commits the edit, Escape keeps the old one and rolls it back.
		private void CloseEditor(bool keep)
		{
			InplaceEditorEx editor = mEditor;
			if (editor == null) return;
			mEditor = null;
			mEditorApt.Subject = keep ? editor.Text : (string)editor.Tag;
			if (keep) editor.OnCommitChanges(); else editor.OnRollbackChanges();
			Controls.Remove(editor);
			editor.Dispose();
			Focus();
		}

		#endregion

		#region Flyout and reminders

		private void ShowFlyout()
		{
			mFlyoutTimer.Stop();
			if (mHoverApt == null || !OptionsCustomization.AllowDisplayAppointmentFlyout || mMode != Mode.None || mEditor != null) return;
			var args = new AppointmentFlyoutShowingEventArgs(new AppointmentFlyoutData(mHoverApt, LabelColor(mHoverApt)));
			AppointmentFlyoutShowing?.Invoke(this, args);
			Control content = args.Control ?? new Label
			{
				AutoSize = true,
				Padding = new Padding(6),
				BackColor = SystemColors.Info,
				Text = mHoverApt.Subject + Environment.NewLine + mHoverApt.Start.ToString("g") + " - " + mHoverApt.End.ToString("g"),
			};
			content.Size = content.GetPreferredSize(Size.Empty);
			mFlyout = new ToolStripDropDown { AutoClose = false, Padding = Padding.Empty };
			mFlyout.Items.Add(new ToolStripControlHost(content) { AutoSize = false, Size = content.Size, Margin = Padding.Empty, Padding = Padding.Empty });
			mFlyout.Show(this, PointToClient(MousePosition) + new Size(12, 16));
		}

		private void HideFlyout()
		{
			mFlyoutTimer.Stop();
			if (mFlyout == null) return;
			mFlyout.Close();
			mFlyout.Dispose();
			mFlyout = null;
		}

		// Reminders whose alert time has come are handed to RemindersFormShowing, else to the reminders form.
		private void CheckReminders()
		{
			if (mStorage == null) return;
			var list = new ReminderAlertNotificationCollection();
			DateTime now = DateTime.Now;
			foreach (Appointment a in mStorage.Appointments.Items.Where(a => a.Type == AppointmentType.Normal || a.Type == AppointmentType.Pattern).ToList())
			{
				Reminder r = a.Reminder;
				if (r == null || r.AlertTime > now || !mAlerted.Add(Tuple.Create(r, r.AlertTime))) continue;
				Appointment actual = a.Type == AppointmentType.Pattern ? a.FirstOccurrenceFrom(r.AlertTime + r.TimeBeforeStart) : a;
				if (actual != null) list.Add(new ReminderAlertNotification(r, actual));
			}
			if (list.Count == 0) return;
			var args = new RemindersFormEventArgs(list);
			RemindersFormShowing?.Invoke(this, args);
			if (!args.Handled) new Forms.LegacyRemindersForm(this).OnReminderAlert(args);
		}

		#endregion
	}
}
