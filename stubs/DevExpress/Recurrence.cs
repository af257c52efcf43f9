// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler): recurrence rules and the occurrences they give.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.Linq;

namespace DevExpress.XtraScheduler
{
	/// <summary>
	/// Holds a recurrence rule whose setters clamp some values and raise Changed only when a value
	/// really changes, and expands the rule into dated occurrences. Occurrences walks the days that
	/// Days yields for the daily, weekly, monthly or yearly type. It numbers them from zero and
	/// stops at the occurrence count, the end date or the given limit, whichever comes first.
	/// Monthly and yearly days come from DayInMonth, which takes the day number cut to the month's
	/// length, or the n-th or last matching week day. ToXml and FromXml write and read every field,
	/// the Id and an optional index as attributes of one element.
	/// </summary>
	public enum RecurrenceType { Daily, Weekly, Monthly, Yearly }

	public enum RecurrenceRange { NoEndDate, OccurrenceCount, EndByDate }

	[Flags]
	public enum WeekDays { Sunday = 1, Monday = 2, Tuesday = 4, Wednesday = 8, Thursday = 16, Friday = 32, Saturday = 64, WeekendDays = 65, WorkDays = 62, EveryDay = 127 }

	public enum WeekOfMonth { None, First, Second, Third, Fourth, Last }

	public interface IRecurrenceInfo
	{
		RecurrenceType Type { get; set; }
		DateTime Start { get; set; }
		DateTime End { get; set; }
		RecurrenceRange Range { get; set; }
		int OccurrenceCount { get; set; }
		bool AllDay { get; set; }
		int Periodicity { get; set; }
		WeekDays WeekDays { get; set; }
		int DayNumber { get; set; }
		WeekOfMonth WeekOfMonth { get; set; }
		int Month { get; set; }
		void Reset(RecurrenceType type);
	}

	public class RecurrenceInfo : IRecurrenceInfo, Internal.IInternalRecurrenceInfo
	{
		private RecurrenceType mType = RecurrenceType.Weekly;
		private DateTime mStart = DateTime.Today, mEnd = DateTime.Today;
		private RecurrenceRange mRange = RecurrenceRange.NoEndDate;
		private int mCount = 10, mPeriodicity = 1, mDayNumber = 1, mMonth = 1;
		private bool mAllDay;
		private WeekDays mWeekDays = WeekDays.Monday;
		private WeekOfMonth mWeekOfMonth;

		internal Guid Id = Guid.NewGuid();
		internal event EventHandler Changed;

		public RecurrenceType Type { get => mType; set => Set(ref mType, value); }
		public DateTime Start { get => mStart; set => Set(ref mStart, value); }
		public DateTime End { get => mEnd; set => Set(ref mEnd, value); }
		public RecurrenceRange Range { get => mRange; set => Set(ref mRange, value); }
		public int OccurrenceCount { get => mCount; set => Set(ref mCount, value); }
		public bool AllDay { get => mAllDay; set => Set(ref mAllDay, value); }
		public int Periodicity { get => mPeriodicity; set => Set(ref mPeriodicity, Math.Max(1, value)); }
		public WeekDays WeekDays { get => mWeekDays; set => Set(ref mWeekDays, value == 0 ? DayOf(mStart) : value); }
		public int DayNumber { get => mDayNumber; set => Set(ref mDayNumber, Math.Max(1, Math.Min(31, value))); }
		public WeekOfMonth WeekOfMonth { get => mWeekOfMonth; set => Set(ref mWeekOfMonth, value); }
		public int Month { get => mMonth; set => Set(ref mMonth, Math.Max(1, Math.Min(12, value))); }

		private void Set<T>(ref T field, T value)
		{
			if (Equals(field, value)) return;
			field = value;
			Changed?.Invoke(this, EventArgs.Empty);
		}

		internal static WeekDays DayOf(DateTime date) => (WeekDays)(1 << (int)date.DayOfWeek);

		// A new rule of the type that repeats on the start's day, keeping the range.
		public void Reset(RecurrenceType type)
		{
			mType = type;
			mPeriodicity = 1;
			mWeekDays = type == RecurrenceType.Daily ? WeekDays.EveryDay : DayOf(mStart);
			mDayNumber = mStart.Day;
			mMonth = mStart.Month;
			mWeekOfMonth = WeekOfMonth.None;
			Changed?.Invoke(this, EventArgs.Empty);
		}

		void Internal.IInternalRecurrenceInfo.UpdateRange(DateTime start, DateTime end, RecurrenceRange range, int occurrencesCount, Appointment pattern)
		{
			mStart = start.Date + (pattern?.Start ?? start).TimeOfDay;
			mEnd = end < mStart.Date ? mStart.Date : end;
			mRange = range;
			mCount = Math.Max(1, occurrencesCount);
			Changed?.Invoke(this, EventArgs.Empty);
		}

		// Index and start of each occurrence at the given time of day that starts before 'to'.
		internal IEnumerable<KeyValuePair<int, DateTime>> Occurrences(TimeSpan timeOfDay, DateTime to)
		{
			int index = 0;
			foreach (DateTime day in Days())
			{
				if (mRange == RecurrenceRange.OccurrenceCount && index >= mCount) yield break;
				if (mRange == RecurrenceRange.EndByDate && day > mEnd.Date) yield break;
				DateTime start = day + timeOfDay;
				if (start >= to) yield break;
				yield return new KeyValuePair<int, DateTime>(index++, start);
			}
		}

		// The days the rule gives, in order, from the start day on.
		private IEnumerable<DateTime> Days()
		{
			DateTime first = mStart.Date;
			switch (mType)
			{
				case RecurrenceType.Daily:
					for (DateTime d = first; d.Year < 9999; d = d.AddDays(mWeekDays == WeekDays.EveryDay ? mPeriodicity : 1))
						if ((mWeekDays & DayOf(d)) != 0) yield return d;
					break;
				case RecurrenceType.Weekly:
					DayOfWeek firstDay = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
					DateTime week = first.AddDays(-(((int)first.DayOfWeek - (int)firstDay + 7) % 7));
					for (; week.Year < 9999; week = week.AddDays(7 * mPeriodicity))
						for (int i = 0; i < 7; i++)
						{
							DateTime d = week.AddDays(i);
							if (d >= first && (mWeekDays & DayOf(d)) != 0) yield return d;
						}
					break;
				default:
					bool yearly = mType == RecurrenceType.Yearly;
					var month = new DateTime(first.Year, yearly ? mMonth : first.Month, 1);
					if (yearly && month.AddMonths(1) <= first) month = month.AddYears(1);
					for (; month.Year < 9999; month = month.AddMonths(yearly ? 12 * mPeriodicity : mPeriodicity))
					{
						DateTime? d = DayInMonth(month);
						if (d.HasValue && d.Value >= first) yield return d.Value;
					}
					break;
			}
		}

		// The day number, or the n-th (last) of the week days, in the month.
		private DateTime? DayInMonth(DateTime month)
		{
			int days = DateTime.DaysInMonth(month.Year, month.Month);
			if (mWeekOfMonth == WeekOfMonth.None) return month.AddDays(Math.Min(mDayNumber, days) - 1);
			var matches = new List<DateTime>();
			for (int i = 0; i < days; i++) if ((mWeekDays & DayOf(month.AddDays(i))) != 0) matches.Add(month.AddDays(i));
			if (matches.Count == 0) return null;
			return mWeekOfMonth == WeekOfMonth.Last ? matches[matches.Count - 1] : (int)mWeekOfMonth <= matches.Count ? matches[(int)mWeekOfMonth - 1] : null;
		}

		internal RecurrenceInfo Copy()
		{
			var c = (RecurrenceInfo)MemberwiseClone();
			c.Changed = null;
			return c;
		}

		internal string ToXml(int index)
		{
			var e = new XElement("RecurrenceInfo",
				new XAttribute("Id", Id), new XAttribute("Type", mType), new XAttribute("Start", mStart.ToString("o", CultureInfo.InvariantCulture)),
				new XAttribute("End", mEnd.ToString("o", CultureInfo.InvariantCulture)), new XAttribute("Range", mRange), new XAttribute("OccurrenceCount", mCount),
				new XAttribute("Periodicity", mPeriodicity), new XAttribute("WeekDays", (int)mWeekDays), new XAttribute("DayNumber", mDayNumber),
				new XAttribute("WeekOfMonth", mWeekOfMonth), new XAttribute("Month", mMonth), new XAttribute("AllDay", mAllDay));
			if (index >= 0) e.Add(new XAttribute("Index", index));
			return e.ToString(SaveOptions.DisableFormatting);
		}

		internal static RecurrenceInfo FromXml(string xml, out int index)
		{
			XElement e = XElement.Parse(xml);
			index = (int?)e.Attribute("Index") ?? -1;
			return new RecurrenceInfo
			{
				Id = (Guid)e.Attribute("Id"),
				mType = (RecurrenceType)Enum.Parse(typeof(RecurrenceType), (string)e.Attribute("Type")),
				mStart = DateTime.Parse((string)e.Attribute("Start"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind),
				mEnd = DateTime.Parse((string)e.Attribute("End"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind),
				mRange = (RecurrenceRange)Enum.Parse(typeof(RecurrenceRange), (string)e.Attribute("Range")),
				mCount = (int)e.Attribute("OccurrenceCount"),
				mPeriodicity = (int)e.Attribute("Periodicity"),
				mWeekDays = (WeekDays)(int)e.Attribute("WeekDays"),
				mDayNumber = (int)e.Attribute("DayNumber"),
				mWeekOfMonth = (WeekOfMonth)Enum.Parse(typeof(WeekOfMonth), (string)e.Attribute("WeekOfMonth")),
				mMonth = (int)e.Attribute("Month"),
				mAllDay = (bool)e.Attribute("AllDay"),
			};
		}
	}
}

namespace DevExpress.XtraScheduler.Internal
{
	public interface IInternalRecurrenceInfo
	{
		void UpdateRange(DateTime start, DateTime end, RecurrenceRange rangeType, int occurrencesCount, Appointment pattern);
	}
}
