// Stand-in for the outside DevExpress library (DevExpress.XtraScheduler): appointments, labels, reminders and the data storage
// that binds them to a list through field mappings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace DevExpress.XtraScheduler
{
	public enum AppointmentType { Normal, Pattern, Occurrence, ChangedOccurrence, DeletedOccurrence }

	public class CustomField
	{
		public CustomField(string name, object value) { Name = name; Value = value; }
		public string Name { get; }
		public object Value { get; set; }
	}

	// Values by name; a name that is not there reads as null, and writing it adds it.
	public class CustomFieldCollection : Collection<CustomField>
	{
		internal Action Changed;

		public object this[string name]
		{
			get => this.FirstOrDefault(f => f.Name == name)?.Value;
			set
			{
				CustomField field = this.FirstOrDefault(f => f.Name == name);
				if (field == null) Add(new CustomField(name, value)); else { field.Value = value; Changed?.Invoke(); }
			}
		}

		protected override void InsertItem(int index, CustomField item) { base.InsertItem(index, item); Changed?.Invoke(); }

		internal CustomFieldCollection Clone()
		{
			var copy = new CustomFieldCollection();
			foreach (CustomField f in this) copy.Add(new CustomField(f.Name, f.Value));
			return copy;
		}
	}

	public class Reminder
	{
		private TimeSpan mTimeBeforeStart = TimeSpan.FromMinutes(15);

		internal Reminder(Appointment appointment) { Appointment = appointment; AlertTime = NextStart(DateTime.Now) - mTimeBeforeStart; }

		public Appointment Appointment { get; }
		public string Subject => Appointment.Subject;
		internal DateTime AlertTime;

		public TimeSpan TimeBeforeStart
		{
			get => mTimeBeforeStart;
			set { mTimeBeforeStart = value; AlertTime = NextStart(DateTime.Now) - value; Appointment.OnChanged(); }
		}

		// Start of the appointment, or of the first occurrence of a series after the given time.
		private DateTime NextStart(DateTime after)
		{
			if (Appointment.Type != AppointmentType.Pattern) return Appointment.Start;
			return Appointment.FirstOccurrenceFrom(after.AddTicks(1))?.Start ?? DateTime.MaxValue.AddYears(-1);
		}

		// A single appointment loses its reminder; a series is reminded again before its next occurrence.
		internal void Dismiss(Appointment actualAppointment)
		{
			if (Appointment.Type == AppointmentType.Pattern) { AlertTime = NextStart(actualAppointment.Start) - mTimeBeforeStart; Appointment.OnChanged(); }
			else Appointment.HasReminder = false;
		}

		internal void Snooze(TimeSpan span) { AlertTime = DateTime.Now + span; Appointment.OnChanged(); }

		internal string ToXml() => new XElement("Reminder", new XAttribute("TimeBeforeStart", mTimeBeforeStart.ToString("c")), new XAttribute("AlertTime", AlertTime.ToString("o", CultureInfo.InvariantCulture))).ToString();

		internal void FromXml(string xml)
		{
			XElement e = XElement.Parse(xml);
			mTimeBeforeStart = TimeSpan.ParseExact((string)e.Attribute("TimeBeforeStart"), "c", CultureInfo.InvariantCulture);
			AlertTime = DateTime.Parse((string)e.Attribute("AlertTime"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
		}
	}

	public class Appointment
	{
		private string mSubject = "", mDescription = "", mLocation = "";
		private DateTime mStart = DateTime.Today, mEnd = DateTime.Today.AddMinutes(30);
		private bool mAllDay;
		private object mLabelKey = 0;
		private Reminder mReminder;
		private int mUpdateCount;
		private bool mChangedInUpdate, mNewException;
		private readonly Dictionary<int, Appointment> mOccurrences = new Dictionary<int, Appointment>();
		private CustomFieldCollection mCustomFields = new CustomFieldCollection();

		internal Appointment(AppointmentType type)
		{
			Type = type;
			mCustomFields.Changed = OnChanged;
			if (type == AppointmentType.Pattern) AttachRecurrenceInfo(new RecurrenceInfo { Start = mStart });
		}

		private void AttachRecurrenceInfo(RecurrenceInfo info)
		{
			RecurrenceInfoCore = info;
			info.Changed += (s, e) => { mOccurrences.Clear(); Storage?.OnLayoutChanged(); };
		}

		internal SchedulerDataStorage Storage;
		internal object Source;
		internal object StatusKey = 0;
		internal object ResourceIds;
		internal RecurrenceInfo RecurrenceInfoCore;
		internal int RecurrenceIndex = -1;

		public AppointmentType Type { get; private set; }
		public Appointment RecurrencePattern { get; private set; }
		public bool IsOccurrence => RecurrencePattern != null;
		public bool IsRecurring => Type != AppointmentType.Normal;
		public IRecurrenceInfo RecurrenceInfo => RecurrencePattern?.RecurrenceInfoCore ?? RecurrenceInfoCore;
		public CustomFieldCollection CustomFields => mCustomFields;
		public string TimeZoneId { get; set; }
		public Reminder Reminder => mReminder ?? RecurrencePattern?.mReminder;

		public string Subject { get => mSubject; set => Set(ref mSubject, value ?? ""); }
		public string Description { get => mDescription; set => Set(ref mDescription, value ?? ""); }
		public string Location { get => mLocation; set => Set(ref mLocation, value ?? ""); }
		public object LabelKey { get => mLabelKey; set => Set(ref mLabelKey, value); }

		// Moving the start keeps the duration.
		public DateTime Start
		{
			get => mStart;
			set { TimeSpan d = Duration; BeforeChange(); mStart = value; mEnd = value + d; Normalize(); OnChanged(); }
		}

		public DateTime End { get => mEnd; set { BeforeChange(); mEnd = value < mStart ? mStart : value; Normalize(); OnChanged(); } }
		public TimeSpan Duration { get => mEnd - mStart; set => End = mStart + value; }
		public bool AllDay { get => mAllDay; set { BeforeChange(); mAllDay = value; Normalize(); OnChanged(); } }

		public bool HasReminder
		{
			get => Reminder != null;
			set { if (value == HasReminder) return; BeforeChange(); mReminder = value ? new Reminder(this) : null; OnChanged(); }
		}

		public Reminder CreateNewReminder() { HasReminder = true; return mReminder; }

		public void BeginUpdate() { mUpdateCount++; }

		public void EndUpdate()
		{
			if (mUpdateCount > 0 && --mUpdateCount == 0 && mChangedInUpdate) { mChangedInUpdate = false; OnChanged(); }
		}

		// Deleting one occurrence keeps it as a deleted exception of its series; anything else leaves the storage.
		public void Delete()
		{
			if (Type == AppointmentType.Occurrence) { ToException(AppointmentType.DeletedOccurrence); OnChanged(); return; }
			Storage?.Appointments.Remove(this);
		}

		public object GetSourceObject(SchedulerDataStorage storage) => storage == Storage ? Source : null;

		private void Set<T>(ref T field, T value)
		{
			if (Equals(field, value)) return;
			BeforeChange();
			field = value;
			OnChanged();
		}

		private void Normalize()
		{
			if (!mAllDay) return;
			mStart = mStart.Date;
			mEnd = mEnd > mEnd.Date ? mEnd.Date.AddDays(1) : mEnd.Date;
			if (mEnd <= mStart) mEnd = mStart.AddDays(1);
		}

		// An occurrence that is changed becomes a changed exception of its series, an appointment of its own that joins the
		// storage with its changes (at the end of an update).
		private void BeforeChange()
		{
			if (Type == AppointmentType.Occurrence && RecurrencePattern.Storage != null) ToException(AppointmentType.ChangedOccurrence);
		}

		private void ToException(AppointmentType type)
		{
			Appointment pattern = RecurrencePattern;
			pattern.mOccurrences.Remove(RecurrenceIndex);
			Type = type;
			mCustomFields = pattern.mCustomFields.Clone();
			mCustomFields.Changed = OnChanged;
			mNewException = true;
		}

		internal void OnChanged()
		{
			if (Type == AppointmentType.Pattern) mOccurrences.Clear();
			if (mUpdateCount > 0) { mChangedInUpdate = true; return; }
			if (mNewException) { mNewException = false; RecurrencePattern.Storage.Appointments.Add(this); }
			else Storage?.OnAppointmentChanged(this);
		}

		internal static Appointment CreateOccurrence(Appointment pattern, int index, DateTime start)
		{
			if (pattern.mOccurrences.TryGetValue(index, out Appointment o) && o.Start == start) return o;
			o = new Appointment(AppointmentType.Occurrence) { RecurrencePattern = pattern, RecurrenceIndex = index };
			o.CopyFrom(pattern);
			o.mCustomFields = pattern.mCustomFields;
			o.mStart = start;
			o.mEnd = start + pattern.Duration;
			pattern.mOccurrences[index] = o;
			return o;
		}

		internal void LinkToPattern(Appointment pattern) { RecurrencePattern = pattern; }

		// A detached copy for editing: same values, custom fields and rule, in no storage.
		internal Appointment Copy()
		{
			var c = new Appointment(Type) { RecurrencePattern = RecurrencePattern, RecurrenceIndex = RecurrenceIndex };
			c.CopyFrom(this);
			c.mStart = mStart;
			c.mEnd = mEnd;
			c.mCustomFields = mCustomFields.Clone();
			c.mCustomFields.Changed = c.OnChanged;
			if (RecurrenceInfoCore != null) c.AttachRecurrenceInfo(RecurrenceInfoCore.Copy());
			if (mReminder != null) { c.mReminder = new Reminder(c); c.mReminder.FromXml(mReminder.ToXml()); }
			return c;
		}

		private void CopyFrom(Appointment a)
		{
			mSubject = a.mSubject; mDescription = a.mDescription; mLocation = a.mLocation; mAllDay = a.mAllDay;
			mLabelKey = a.mLabelKey; StatusKey = a.StatusKey; ResourceIds = a.ResourceIds; TimeZoneId = a.TimeZoneId;
		}

		// The occurrences of a series that start before 'to' and whose start passes 'keep', in order, exceptions in place of
		// the occurrences they replace.
		private IEnumerable<Appointment> Series(Func<DateTime, bool> keep, DateTime to)
		{
			if (Type != AppointmentType.Pattern) yield break;
			List<Appointment> exceptions = Storage?.Appointments.Items.Where(a => a.RecurrencePattern == this).ToList() ?? new List<Appointment>();
			foreach (KeyValuePair<int, DateTime> occ in RecurrenceInfoCore.Occurrences(mStart.TimeOfDay, to))
			{
				if (!keep(occ.Value)) continue;
				Appointment ex = exceptions.FirstOrDefault(a => a.RecurrenceIndex == occ.Key);
				if (ex == null) yield return CreateOccurrence(this, occ.Key, occ.Value);
				else if (ex.Type == AppointmentType.ChangedOccurrence) yield return ex;
			}
		}

		// Occurrences that overlap [from, to).
		internal List<Appointment> GetOccurrences(DateTime from, DateTime to) => Series(s => s + Duration > from || s >= from, to).ToList();

		internal Appointment FirstOccurrenceFrom(DateTime from) => Series(s => s >= from, DateTime.MaxValue.AddYears(-1)).FirstOrDefault();

		internal void ReadFrom(object source, AppointmentStorage s)
		{
			AppointmentMappingInfo m = s.Mappings;
			object v;
			if ((v = Mapping.Get(source, m.Type)) != null) Type = (AppointmentType)System.Convert.ToInt32(v);
			if ((v = Mapping.Get(source, m.Start)) != null) mStart = (DateTime)v;
			if ((v = Mapping.Get(source, m.End)) != null) mEnd = (DateTime)v;
			mSubject = Mapping.Get(source, m.Subject) as string ?? "";
			mDescription = Mapping.Get(source, m.Description) as string ?? "";
			mLocation = Mapping.Get(source, m.Location) as string ?? "";
			mAllDay = Mapping.Get(source, m.AllDay) is bool b && b;
			mLabelKey = Mapping.Get(source, m.Label) ?? 0;
			StatusKey = Mapping.Get(source, m.Status) ?? 0;
			ResourceIds = Mapping.Get(source, m.ResourceId);
			string recurrence = Mapping.Get(source, m.RecurrenceInfo) as string;
			if (!string.IsNullOrEmpty(recurrence) && Type != AppointmentType.Normal)
			{
				AttachRecurrenceInfo(DevExpress.XtraScheduler.RecurrenceInfo.FromXml(recurrence, out RecurrenceIndex));
			}
			else if (Type != AppointmentType.Normal) Type = AppointmentType.Normal;
			string reminder = Mapping.Get(source, m.ReminderInfo) as string;
			if (!string.IsNullOrEmpty(reminder)) { mReminder = new Reminder(this); mReminder.FromXml(reminder); }
			foreach (AppointmentCustomFieldMapping cf in s.CustomFieldMappings) mCustomFields[cf.Name] = Mapping.Get(source, cf.Member);
		}

		internal void WriteTo(object source, AppointmentStorage s)
		{
			AppointmentMappingInfo m = s.Mappings;
			Mapping.Set(source, m.Type, (int)Type);
			Mapping.Set(source, m.Start, mStart);
			Mapping.Set(source, m.End, mEnd);
			Mapping.Set(source, m.Subject, mSubject);
			Mapping.Set(source, m.Description, mDescription);
			Mapping.Set(source, m.Location, mLocation);
			Mapping.Set(source, m.AllDay, mAllDay);
			Mapping.Set(source, m.Label, mLabelKey);
			Mapping.Set(source, m.Status, StatusKey);
			Mapping.Set(source, m.ResourceId, ResourceIds);
			Mapping.Set(source, m.RecurrenceInfo, Type == AppointmentType.Normal ? null : (RecurrencePattern?.RecurrenceInfoCore ?? RecurrenceInfoCore)?.ToXml(RecurrenceIndex));
			Mapping.Set(source, m.ReminderInfo, mReminder?.ToXml());
			foreach (AppointmentCustomFieldMapping cf in s.CustomFieldMappings) Mapping.Set(source, cf.Member, mCustomFields[cf.Name]);
		}
	}

	// Reads and writes a named property of a bound list item, public or not, names compared without case.
	internal static class Mapping
	{
		private static PropertyInfo Find(object source, string member) =>
			string.IsNullOrEmpty(member) || source == null ? null : source.GetType().GetProperty(member, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase);

		internal static object Get(object source, string member) => Find(source, member)?.GetValue(source);

		internal static void Set(object source, string member, object value)
		{
			PropertyInfo p = Find(source, member);
			if (p == null || !p.CanWrite) return;
			Type t = Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType;
			if (value != null && !t.IsInstanceOfType(value)) value = t == typeof(Guid) ? Guid.Parse(value.ToString()) : System.Convert.ChangeType(value, t, CultureInfo.InvariantCulture);
			if (value == null && t.IsValueType) return;
			p.SetValue(source, value);
		}

		internal static IList Bind(object dataSource) => dataSource as IList ?? (dataSource as IListSource)?.GetList();

		internal static object NewItem(IList list)
		{
			Type t = list.GetType().GetInterfaces().Where(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IList<>)).Select(i => i.GetGenericArguments()[0]).FirstOrDefault()
				?? (list.Count > 0 ? list[0].GetType() : null);
			return t == null || t == typeof(object) ? null : Activator.CreateInstance(t, true);
		}
	}

	public class AppointmentMappingInfo
	{
		public string Start { get; set; }
		public string End { get; set; }
		public string Subject { get; set; }
		public string AllDay { get; set; }
		public string Description { get; set; }
		public string Label { get; set; }
		public string Location { get; set; }
		public string RecurrenceInfo { get; set; }
		public string ReminderInfo { get; set; }
		public string ResourceId { get; set; }
		public string Status { get; set; }
		public string Type { get; set; }
	}

	public class AppointmentCustomFieldMapping
	{
		public AppointmentCustomFieldMapping(string name, string member) { Name = name; Member = member; }
		public string Name { get; }
		public string Member { get; }
	}

	public class AppointmentLabelCustomFieldMapping : AppointmentCustomFieldMapping
	{
		public AppointmentLabelCustomFieldMapping(string name, string member) : base(name, member) { }
	}

	public class PersistentObjectsEventArgs : EventArgs
	{
		public PersistentObjectsEventArgs(IList objects) { Objects = objects; }
		public IList Objects { get; }
	}

	public class PersistentObjectCancelEventArgs : CancelEventArgs
	{
		public PersistentObjectCancelEventArgs(object obj) { Object = obj; }
		public object Object { get; }
	}

	public delegate void PersistentObjectsEventHandler(object sender, PersistentObjectsEventArgs e);

	public delegate void PersistentObjectCancelEventHandler(object sender, PersistentObjectCancelEventArgs e);

	public class AppointmentCollection : Collection<Appointment>
	{
	}

	public class AppointmentStorage
	{
		private readonly SchedulerDataStorage mOwner;
		private object mDataSource;

		internal AppointmentStorage(SchedulerDataStorage owner) { mOwner = owner; }

		public AppointmentMappingInfo Mappings { get; } = new AppointmentMappingInfo();
		public List<AppointmentCustomFieldMapping> CustomFieldMappings { get; } = new List<AppointmentCustomFieldMapping>();
		public IAppointmentLabelStorage Labels => mOwner.Labels;
		public AppointmentCollection Items { get; } = new AppointmentCollection();
		public int Count => Items.Count;

		// Binding a list loads one appointment per list item; exceptions join their series by the recurrence id.
		public object DataSource
		{
			get => mDataSource;
			set
			{
				mDataSource = value;
				foreach (Appointment a in Items.Where(a => a.Source != null).ToList()) { Items.Remove(a); a.Storage = null; }
				IList list = Mapping.Bind(value);
				if (list != null)
				{
					var loaded = new List<Appointment>();
					foreach (object item in list)
					{
						var a = new Appointment(AppointmentType.Normal) { Source = item };
						a.ReadFrom(item, this);
						loaded.Add(a);
					}
					foreach (Appointment a in loaded)
					{
						if (a.Type == AppointmentType.ChangedOccurrence || a.Type == AppointmentType.DeletedOccurrence)
						{
							Appointment pattern = loaded.FirstOrDefault(p => p.Type == AppointmentType.Pattern && p.RecurrenceInfoCore.Id == a.RecurrenceInfoCore.Id);
							if (pattern == null) continue;
							a.LinkToPattern(pattern);
						}
						a.Storage = mOwner;
						Items.Add(a);
					}
				}
				mOwner.OnLayoutChanged();
			}
		}

		public Appointment CreateAppointment(AppointmentType type) => new Appointment(type);

		public void Clear()
		{
			foreach (Appointment a in Items) a.Storage = null;
			Items.Clear();
			mOwner.OnLayoutChanged();
		}

		/// <summary>
		/// In this stub nothing can cancel an insert: there is no AppointmentInserting event, so
		/// the appointment always joins Items and its list. In DevExpress, an AppointmentInserting
		/// handler can cancel the insert.
		/// </summary>
		public void Add(Appointment apt)
		{
			if (apt.Storage == mOwner) return;
			apt.Storage = mOwner;
			Items.Add(apt);
			IList list = Mapping.Bind(mDataSource);
			if (list != null && apt.Source == null && (apt.Source = Mapping.NewItem(list)) != null)
			{
				apt.WriteTo(apt.Source, this);
				list.Add(apt.Source);
			}
			mOwner.RaiseInserted(apt);
			// The Inserted handlers may give the new row a key of its own: the appointment's mapped fields follow its row.
			if (apt.Source != null)
				foreach (CustomField f in apt.CustomFields)
					foreach (AppointmentCustomFieldMapping m in CustomFieldMappings.Where(m => m.Name == f.Name)) f.Value = Mapping.Get(apt.Source, m.Member);
		}

		// Removes an appointment (a series with its exceptions) unless an AppointmentDeleting handler cancels.
		public void Remove(Appointment apt)
		{
			if (apt.Storage != mOwner || !mOwner.RaiseDeleting(apt)) return;
			foreach (Appointment a in Items.Where(x => x == apt || (x.RecurrencePattern == apt && x.IsOccurrence)).ToList())
			{
				Items.Remove(a);
				a.Storage = null;
				if (a.Source != null) Mapping.Bind(mDataSource)?.Remove(a.Source);
			}
			mOwner.RaiseDeleted(apt);
		}

		internal void WriteBack(Appointment apt)
		{
			if (apt.Source != null) apt.WriteTo(apt.Source, this);
		}
	}

	public interface IAppointmentLabel
	{
		object Id { get; }
		string DisplayName { get; }
		Color Color { get; }
		void SetColor(Color color);
	}

	public class AppointmentLabel : IAppointmentLabel
	{
		internal AppointmentLabel(object id, string displayName, Color color) { Id = id; DisplayName = displayName; Color = color; }
		public object Id { get; }
		public string DisplayName { get; }
		public Color Color { get; private set; }
		public CustomFieldCollection CustomFields { get; } = new CustomFieldCollection();
		public void SetColor(Color color) { Color = color; }
	}

	public interface IAppointmentLabelStorage
	{
		void Clear();
		IAppointmentLabel CreateNewLabel(object id, string displayName);
		IAppointmentLabel CreateNewLabel(object id, string displayName, string menuCaption, Color color);
		void Add(IAppointmentLabel label);
	}

	public class LabelMappingInfo
	{
		public string Id { get; set; }
		public string DisplayName { get; set; }
		public string Color { get; set; }
	}

	public class AppointmentLabelDataStorage : IAppointmentLabelStorage
	{
		internal readonly List<IAppointmentLabel> Items = new List<IAppointmentLabel>();
		private object mDataSource;

		public LabelMappingInfo Mappings { get; } = new LabelMappingInfo();
		public List<AppointmentLabelCustomFieldMapping> CustomFieldMappings { get; } = new List<AppointmentLabelCustomFieldMapping>();

		// Binding a list replaces the labels with one label per list item.
		public object DataSource
		{
			get => mDataSource;
			set
			{
				mDataSource = value;
				Items.Clear();
				IList list = Mapping.Bind(value);
				if (list == null) return;
				foreach (object item in list)
				{
					object color = Mapping.Get(item, Mappings.Color);
					var label = new AppointmentLabel(Mapping.Get(item, Mappings.Id), Mapping.Get(item, Mappings.DisplayName) as string ?? "",
						color is Color c ? c : color == null ? Color.Empty : Color.FromArgb(System.Convert.ToInt32(color)));
					foreach (AppointmentLabelCustomFieldMapping cf in CustomFieldMappings) label.CustomFields[cf.Name] = Mapping.Get(item, cf.Member);
					Items.Add(label);
				}
			}
		}

		public void Clear() { Items.Clear(); }
		public IAppointmentLabel CreateNewLabel(object id, string displayName) => new AppointmentLabel(id, displayName, Color.Empty);
		/// <summary>
		/// The menuCaption argument is ignored in this stub, so the label has no menu caption.
		/// DevExpress labels keep it as their MenuCaption.
		/// </summary>
		public IAppointmentLabel CreateNewLabel(object id, string displayName, string menuCaption, Color color) => new AppointmentLabel(id, displayName, color);
		public void Add(IAppointmentLabel label) { Items.RemoveAll(l => Equals(l.Id, label.Id)); Items.Add(label); }

		internal IAppointmentLabel Find(object id) => Items.FirstOrDefault(l => Equals(l.Id, id) || (l.Id != null && id != null && l.Id.ToString() == id.ToString()));
	}

	public class AppointmentDependencyStorage
	{
		public bool AutoReload { get; set; } = true;
	}

	public class SchedulerDataStorage : Component, ISupportInitialize
	{
		private int mInitCount;

		public SchedulerDataStorage() { Appointments = new AppointmentStorage(this); }
		public SchedulerDataStorage(IContainer container) : this() { container?.Add(this); }

		public AppointmentStorage Appointments { get; }
		public AppointmentLabelDataStorage Labels { get; } = new AppointmentLabelDataStorage();
		public AppointmentDependencyStorage AppointmentDependencies { get; } = new AppointmentDependencyStorage();

		public event PersistentObjectsEventHandler AppointmentsInserted;
		public event PersistentObjectsEventHandler AppointmentsChanged;
		public event PersistentObjectsEventHandler AppointmentsDeleted;
		public event PersistentObjectCancelEventHandler AppointmentDeleting;
		internal event EventHandler LayoutChanged;

		public void BeginInit() { mInitCount++; }
		public void EndInit() { if (mInitCount > 0 && --mInitCount == 0) OnLayoutChanged(); }

		internal void OnLayoutChanged() { if (mInitCount == 0) LayoutChanged?.Invoke(this, EventArgs.Empty); }

		internal void RaiseInserted(Appointment apt)
		{
			AppointmentsInserted?.Invoke(this, new PersistentObjectsEventArgs(new[] { apt }));
			OnLayoutChanged();
		}

		internal void OnAppointmentChanged(Appointment apt)
		{
			Appointments.WriteBack(apt);
			AppointmentsChanged?.Invoke(this, new PersistentObjectsEventArgs(new[] { apt }));
			OnLayoutChanged();
		}

		internal bool RaiseDeleting(Appointment apt)
		{
			var e = new PersistentObjectCancelEventArgs(apt);
			AppointmentDeleting?.Invoke(this, e);
			return !e.Cancel;
		}

		internal void RaiseDeleted(Appointment apt)
		{
			AppointmentsDeleted?.Invoke(this, new PersistentObjectsEventArgs(new[] { apt }));
			OnLayoutChanged();
		}
	}
}
