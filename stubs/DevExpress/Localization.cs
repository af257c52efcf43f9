// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler.Localization, .Native and namespaces the program
// imports): texts in English and German, time zone and date helpers.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace DevExpress.XtraScheduler.Localization
{
	public enum SchedulerStringId
	{
		Caption_NAppointmentsAreSelected, Msg_InvalidDurationForRecurringAppointment, Msg_InvalidStartForRecurringAppointment,
		Msg_InvalidRangeEnd, Msg_InvalidOccurrencesCount, Msg_NoWeekDays, Msg_DayNumberWarning, Caption_Today,
		Caption_Year, Caption_Quarter, Caption_Month, Caption_Week, Caption_Day, Caption_Hour, Caption_15Minutes,
		Caption_Every, Caption_Days, Caption_EveryWeekday, Caption_RecurEvery, Caption_WeeksOn, Caption_OfEvery, Caption_Months,
		Caption_The, Caption_Years, Caption_On, Caption_Of, Caption_First, Caption_Second, Caption_Third, Caption_Fourth, Caption_Last,
		Caption_AnyDay, Caption_Weekday, Caption_WeekendDay, Caption_Dismiss, Caption_DismissAll, Caption_Snooze, Caption_OpenItem,
		Caption_SnoozeLabel, Caption_Reminder, Caption_StartTime, Caption_MinutesCount, Caption_HoursCount, Caption_DaysCount, Caption_WeeksCount,
	}

	public static class SchedulerLocalizer
	{
		private static readonly Dictionary<SchedulerStringId, string[]> Texts = new Dictionary<SchedulerStringId, string[]>
		{
			{ SchedulerStringId.Caption_NAppointmentsAreSelected, new[] { "{0} appointments are selected", "{0} Termine sind ausgewählt" } },
			{ SchedulerStringId.Msg_InvalidDurationForRecurringAppointment, new[] { "The duration must not be negative.", "Die Dauer darf nicht negativ sein." } },
			{ SchedulerStringId.Msg_InvalidStartForRecurringAppointment, new[] { "This start time does not exist in the time zone.", "Dieser Beginn existiert in der Zeitzone nicht." } },
			{ SchedulerStringId.Msg_InvalidRangeEnd, new[] { "The end must not lie before the start.", "Das Ende darf nicht vor dem Beginn liegen." } },
			{ SchedulerStringId.Msg_InvalidOccurrencesCount, new[] { "'{0}' is not a valid number of occurrences.", "'{0}' ist keine gültige Anzahl von Terminen." } },
			{ SchedulerStringId.Msg_NoWeekDays, new[] { "Choose at least one day of the week.", "Wählen Sie mindestens einen Wochentag." } },
			{ SchedulerStringId.Msg_DayNumberWarning, new[] { "Some months have fewer than {0} days; there the appointment falls on the last day.", "Einige Monate haben weniger als {0} Tage; dort fällt der Termin auf den letzten Tag." } },
			{ SchedulerStringId.Caption_Today, new[] { "Today", "Heute" } },
			{ SchedulerStringId.Caption_Year, new[] { "Year", "Jahr" } },
			{ SchedulerStringId.Caption_Quarter, new[] { "Quarter", "Quartal" } },
			{ SchedulerStringId.Caption_Month, new[] { "Month", "Monat" } },
			{ SchedulerStringId.Caption_Week, new[] { "Week", "Woche" } },
			{ SchedulerStringId.Caption_Day, new[] { "Day", "Tag" } },
			{ SchedulerStringId.Caption_Hour, new[] { "Hour", "Stunde" } },
			{ SchedulerStringId.Caption_15Minutes, new[] { "15 Minutes", "15 Minuten" } },
			{ SchedulerStringId.Caption_Every, new[] { "Every", "Alle" } },
			{ SchedulerStringId.Caption_Days, new[] { "day(s)", "Tag(e)" } },
			{ SchedulerStringId.Caption_EveryWeekday, new[] { "Every weekday", "Jeden Arbeitstag" } },
			{ SchedulerStringId.Caption_RecurEvery, new[] { "Recur every", "Jede(n)" } },
			{ SchedulerStringId.Caption_WeeksOn, new[] { "week(s) on:", "Woche(n) am:" } },
			{ SchedulerStringId.Caption_OfEvery, new[] { "of every", "jedes" } },
			{ SchedulerStringId.Caption_Months, new[] { "month(s)", "Monat(e)" } },
			{ SchedulerStringId.Caption_The, new[] { "The", "Am" } },
			{ SchedulerStringId.Caption_Years, new[] { "year(s)", "Jahr(e)" } },
			{ SchedulerStringId.Caption_On, new[] { "On", "Am" } },
			{ SchedulerStringId.Caption_Of, new[] { "of", "im" } },
			{ SchedulerStringId.Caption_First, new[] { "first", "ersten" } },
			{ SchedulerStringId.Caption_Second, new[] { "second", "zweiten" } },
			{ SchedulerStringId.Caption_Third, new[] { "third", "dritten" } },
			{ SchedulerStringId.Caption_Fourth, new[] { "fourth", "vierten" } },
			{ SchedulerStringId.Caption_Last, new[] { "last", "letzten" } },
			{ SchedulerStringId.Caption_AnyDay, new[] { "day", "Tag" } },
			{ SchedulerStringId.Caption_Weekday, new[] { "weekday", "Arbeitstag" } },
			{ SchedulerStringId.Caption_WeekendDay, new[] { "weekend day", "Wochenendtag" } },
			{ SchedulerStringId.Caption_Dismiss, new[] { "Dismiss", "Schließen" } },
			{ SchedulerStringId.Caption_DismissAll, new[] { "Dismiss all", "Alle schließen" } },
			{ SchedulerStringId.Caption_Snooze, new[] { "Snooze", "Erneut erinnern" } },
			{ SchedulerStringId.Caption_OpenItem, new[] { "Open", "Öffnen" } },
			{ SchedulerStringId.Caption_SnoozeLabel, new[] { "Remind again in:", "Erneut erinnern in:" } },
			{ SchedulerStringId.Caption_Reminder, new[] { "Reminder", "Erinnerung" } },
			{ SchedulerStringId.Caption_StartTime, new[] { "Start: {0}", "Beginn: {0}" } },
			{ SchedulerStringId.Caption_MinutesCount, new[] { "{0} minute(s)", "{0} Minute(n)" } },
			{ SchedulerStringId.Caption_HoursCount, new[] { "{0} hour(s)", "{0} Stunde(n)" } },
			{ SchedulerStringId.Caption_DaysCount, new[] { "{0} day(s)", "{0} Tag(e)" } },
			{ SchedulerStringId.Caption_WeeksCount, new[] { "{0} week(s)", "{0} Woche(n)" } },
		};

		// German under a German user interface culture, English otherwise.
		public static string GetString(SchedulerStringId id)
		{
			return Texts[id][CultureInfo.CurrentUICulture.TwoLetterISOLanguageName == "de" ? 1 : 0];
		}

		internal static string Duration(TimeSpan span)
		{
			if (span.Ticks > 0 && span.Ticks % TimeSpan.TicksPerDay == 0)
				return span.Days % 7 == 0 ? string.Format(GetString(SchedulerStringId.Caption_WeeksCount), span.Days / 7) : string.Format(GetString(SchedulerStringId.Caption_DaysCount), span.Days);
			if (span.Ticks > 0 && span.Ticks % TimeSpan.TicksPerHour == 0) return string.Format(GetString(SchedulerStringId.Caption_HoursCount), (int)span.TotalHours);
			return string.Format(GetString(SchedulerStringId.Caption_MinutesCount), (int)span.TotalMinutes);
		}
	}
}

namespace DevExpress.XtraScheduler.Native
{
	public static class DateTimeHelper
	{
		public static readonly TimeSpan DaySpan = TimeSpan.FromDays(1);
	}

	// Converts between the time the appointments are kept in (this machine's zone) and a client zone.
	public class TimeZoneHelper
	{
		private readonly TimeZoneInfo mClientZone;

		public TimeZoneHelper(string clientTimeZoneId) { mClientZone = Find(clientTimeZoneId); }

		private static TimeZoneInfo Find(string id) => string.IsNullOrEmpty(id) ? TimeZoneInfo.Local : TimeZoneInfo.FindSystemTimeZoneById(id);

		private static DateTime Convert(DateTime d, TimeZoneInfo from, TimeZoneInfo to) =>
			from.Id == to.Id ? d : TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(d, DateTimeKind.Unspecified), from, to);

		public DateTime FromOperationTime(DateTime date, string timeZoneId) => Convert(date, TimeZoneInfo.Local, Find(timeZoneId));
		public DateTime ToOperationTime(DateTime date, string timeZoneId) => Convert(date, Find(timeZoneId), TimeZoneInfo.Local);
		public DateTime FromClientTime(DateTime date) => Convert(date, mClientZone, TimeZoneInfo.Local);
	}
}

namespace DevExpress.XtraScheduler.Services.Implementation
{
	// The program imports this namespace without using a type of it.
	internal static class NamespaceMarker
	{
	}
}

namespace DevExpress.XtraScheduler.Outlook
{
	// The program imports this namespace without using a type of it.
	internal static class NamespaceMarker
	{
	}
}
