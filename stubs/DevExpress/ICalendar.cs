// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler.iCalendar): imports the VEVENTs of an .ics file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace DevExpress.XtraScheduler.iCalendar
{
	public class AppointmentImportedEventArgs : EventArgs
	{
		public AppointmentImportedEventArgs(Appointment apt) { Appointment = apt; }
		public Appointment Appointment { get; }
	}

	public delegate void AppointmentImportedEventHandler(object sender, AppointmentImportedEventArgs e);

	public class iCalendarImporter
	{
		private readonly SchedulerDataStorage mStorage;

		public iCalendarImporter(SchedulerDataStorage storage) { mStorage = storage; }

		public event AppointmentImportedEventHandler AppointmentImported;

		// Each VEVENT becomes an appointment (a series when it has an RRULE) and is added to the storage after its
		// AppointmentImported handlers have seen it.
		public void Import(string path)
		{
			Dictionary<string, string> ev = null;
			foreach (string line in Unfold(File.ReadAllLines(path, Encoding.UTF8)))
			{
				if (line == "BEGIN:VEVENT") ev = new Dictionary<string, string>();
				else if (line == "END:VEVENT" && ev != null) { Add(ev); ev = null; }
				else if (ev != null)
				{
					int colon = line.IndexOf(':');
					if (colon <= 0) continue;
					string head = line.Substring(0, colon), name = head.Split(';')[0].ToUpperInvariant();
					ev[name] = line.Substring(colon + 1);
					if (head.ToUpperInvariant().Contains("VALUE=DATE") && !head.ToUpperInvariant().Contains("VALUE=DATE-TIME")) ev[name + ";DATE"] = "1";
				}
			}
		}

		private static IEnumerable<string> Unfold(string[] lines)
		{
			var current = new StringBuilder();
			foreach (string raw in lines)
			{
				if ((raw.StartsWith(" ") || raw.StartsWith("\t")) && current.Length > 0) { current.Append(raw.Substring(1)); continue; }
				if (current.Length > 0) yield return current.ToString();
				current.Clear().Append(raw);
			}
			if (current.Length > 0) yield return current.ToString();
		}

		private static string Text(Dictionary<string, string> ev, string name) =>
			ev.TryGetValue(name, out string v) ? v.Replace("\\n", "\n").Replace("\\N", "\n").Replace("\\,", ",").Replace("\\;", ";").Replace("\\\\", "\\") : "";

		private static DateTime ParseDate(string value)
		{
			// A value ending in Z is taken as UTC and converted to this machine's local time. Any
			// other value is kept as it stands, as local time. That includes a value whose TZID
			// parameter was dropped when Import split the property head. This differs from the
			// library, which converts the time from the zone that TZID names.
			bool utc = value.EndsWith("Z");
			string v = value.TrimEnd('Z');
			DateTime d = v.Length == 8 ? DateTime.ParseExact(v, "yyyyMMdd", CultureInfo.InvariantCulture)
				: DateTime.ParseExact(v, "yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture);
			return utc ? DateTime.SpecifyKind(d, DateTimeKind.Utc).ToLocalTime() : d;
		}

		private void Add(Dictionary<string, string> ev)
		{
			if (!ev.TryGetValue("DTSTART", out string startText)) return;
			bool allDay = ev.ContainsKey("DTSTART;DATE");
			DateTime start = ParseDate(startText);
			DateTime end = ev.TryGetValue("DTEND", out string endText) ? ParseDate(endText) : allDay ? start.AddDays(1) : start;
			bool recurring = ev.TryGetValue("RRULE", out string rule);
			Appointment apt = mStorage.Appointments.CreateAppointment(recurring ? AppointmentType.Pattern : AppointmentType.Normal);
			apt.Start = start;
			apt.End = end;
			apt.AllDay = allDay;
			apt.Subject = Text(ev, "SUMMARY");
			apt.Description = Text(ev, "DESCRIPTION");
			apt.Location = Text(ev, "LOCATION");
			if (recurring) ApplyRule(apt.RecurrenceInfo, rule, start);
			AppointmentImported?.Invoke(this, new AppointmentImportedEventArgs(apt));
			mStorage.Appointments.Add(apt);
		}

		// FREQ, INTERVAL, COUNT, UNTIL, BYDAY, BYMONTHDAY and BYMONTH of an RRULE.
		private static void ApplyRule(IRecurrenceInfo info, string rule, DateTime start)
		{
			var parts = new Dictionary<string, string>();
			foreach (string p in rule.Split(';'))
			{
				int eq = p.IndexOf('=');
				if (eq > 0) parts[p.Substring(0, eq).ToUpperInvariant()] = p.Substring(eq + 1);
			}
			parts.TryGetValue("FREQ", out string freq);
			info.Start = start;
			info.Reset(freq == "DAILY" ? RecurrenceType.Daily : freq == "WEEKLY" ? RecurrenceType.Weekly : freq == "MONTHLY" ? RecurrenceType.Monthly : RecurrenceType.Yearly);
			if (parts.TryGetValue("INTERVAL", out string interval)) info.Periodicity = int.Parse(interval, CultureInfo.InvariantCulture);
			if (parts.TryGetValue("BYMONTH", out string month)) info.Month = int.Parse(month.Split(',')[0], CultureInfo.InvariantCulture);
			if (parts.TryGetValue("BYMONTHDAY", out string day)) info.DayNumber = int.Parse(day.Split(',')[0], CultureInfo.InvariantCulture);
			if (parts.TryGetValue("BYDAY", out string byDay))
			{
				WeekDays days = 0;
				int ordinal = 0;
				foreach (string d in byDay.Split(','))
				{
					string code = d.Substring(d.Length - 2).ToUpperInvariant();
					int.TryParse(d.Substring(0, d.Length - 2), out ordinal);
					int index = Array.IndexOf(new[] { "SU", "MO", "TU", "WE", "TH", "FR", "SA" }, code);
					if (index >= 0) days |= (WeekDays)(1 << index);
				}
				info.WeekDays = days;
				if (ordinal != 0 && info.Type != RecurrenceType.Weekly) info.WeekOfMonth = ordinal < 0 ? WeekOfMonth.Last : (WeekOfMonth)Math.Min(4, ordinal);
			}
			if (parts.TryGetValue("COUNT", out string count)) { info.Range = RecurrenceRange.OccurrenceCount; info.OccurrenceCount = int.Parse(count, CultureInfo.InvariantCulture); }
			else if (parts.TryGetValue("UNTIL", out string until)) { info.Range = RecurrenceRange.EndByDate; info.End = ParseDate(until); }
			else info.Range = RecurrenceRange.NoEndDate;
		}
	}
}
