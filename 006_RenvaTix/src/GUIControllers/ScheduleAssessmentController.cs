/*
 * Shows assessments and user appointments together in one scheduler control and writes the user's
 * calendar edits back through the engine. Assessments are read through the engine and added as
 * unbound appointments that hold their record in an "ASSESSMENT" custom field; label keys and
 * icons follow the assessment's state. User appointments are bound through a list of
 * AppointmentSource rows, and the storage's Inserted, Changed and Deleted events persist edits.
 * Holidays come from an iCalendar file and are tagged "HOLIDAY". RefreshOrReloadCalendarEntries
 * rebuilds the calendar and reselects a record, and UpdateContextMenuStates enables menu items to
 * match the selection. Actions call the engine, then redraw or reload and raise the internal
 * events the list view listens to.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using auditDAO.Records;
using DevExpress.XtraScheduler;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Native;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.iCalendar;
using DevExpress.XtraScheduler.UI;
using DevExpress.XtraScheduler.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using System.Globalization;
using AMEngine.Helper;
using PritaNex;
using RenviVik;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments;
using RenvaTix.GUI.UserControls.AppointmentFlyouts;
using RenvaTix.GUI.UserControls;
using NLog;

namespace RenvaTix.GUIControllers
{
	/// <summary>
	/// Supplies the base controller's logger, entity image and entity name. Everything else is
	/// driven by the events of the scheduler and of its data storage, which the constructor
	/// subscribes to.
	/// </summary>
	public class ScheduleAssessmentController : RenvaTix.GUI.ControlHandler.Controllers.AbstractController
	{
		/// <summary>
		/// Raised after a reload when pbRaiseevent is true, and after a lock or reopen. It carries
		/// the full list last read (not filtered by state) and the record to select, which may be
		/// null.
		/// </summary>
		internal delegate void AssessmentsReloadedEventHandler(List<AssessmentsRecord> poARL, AssessmentsRecord poAR);

		internal event AssessmentsReloadedEventHandler AssessmentsReloaded;

		/// <summary>
		/// Raised only by DeleteAssessment, after the removed assessment's successor has been
		/// selected in the calendar.
		/// </summary>
		internal delegate void AssessmentSelectedEventHandler(AssessmentsRecord poRecord);

		internal event AssessmentSelectedEventHandler AssessmentSelected;

		/// <summary>
		/// Raised after activation or deactivation, after a drag or resize has stored new dates,
		/// and when archiving finds that the stored state differs from the cached one.
		/// </summary>
		internal delegate void AssessmentUpdatedEventHandler(AssessmentsRecord poAR);

		internal event AssessmentUpdatedEventHandler AssessmentUpdated;

		/// <summary>
		/// Raised after the selected assessment's appointment has been removed from storage. This
		/// happens whether or not the engine deleted the record, because only Stopped assessments
		/// are deleted in the engine.
		/// </summary>
		internal delegate void AssessmentDeletedEventHandler(AssessmentsRecord poAR);

		internal event AssessmentDeletedEventHandler AssessmentDeleted;

		/// <summary>
		/// The four view events carry no data. The controller never switches the scheduler's view
		/// itself; subscribers do that when a View submenu item is clicked.
		/// </summary>
		internal delegate void ShowAsMonthViewClickEventHandler();

		internal event ShowAsMonthViewClickEventHandler ShowAsMonthViewClick;

		internal delegate void ShowAsYearViewClickEventHandler();

		internal event ShowAsYearViewClickEventHandler ShowAsYearViewClick;

		internal delegate void ShowAsTimelineViewClickEventHandler();

		internal event ShowAsTimelineViewClickEventHandler ShowAsTimelineViewClick;

		internal delegate void ShowAsListViewClickEventHandler();

		internal event ShowAsListViewClickEventHandler ShowAsListViewClick;

		/// <summary>
		/// Forwards the selected assessment; the report is built by whoever handles the event.
		/// </summary>
		internal delegate void BuildFinalReportEventHandler(AssessmentsRecord poAR);

		internal event BuildFinalReportEventHandler BuildFinalReport;

		/// <summary>
		/// Context menu items. All are created disabled except the report item, and
		/// UpdateContextMenuStates sets their real state each time the selection is evaluated.
		/// </summary>
		private readonly ToolStripMenuItem moCICreate;

		/// <summary>
		/// Unlike most items, this one gets no click handler in its initializer; the constructor
		/// wires moCICreateApt_Click separately, as it does for the edit and delete items.
		/// </summary>
		private readonly ToolStripMenuItem moCICreateApt;

		private readonly ToolStripMenuItem moCICopy;

		private readonly ToolStripMenuItem moCIEdit;

		private readonly ToolStripMenuItem moCITimeEntries;

		private readonly ToolStripMenuItem moCIActivate;

		private readonly ToolStripMenuItem moCIDeactivate;

		private readonly ToolStripMenuItem moCILock;

		private readonly ToolStripMenuItem moCIUnLock;

		private readonly ToolStripMenuItem moCIArchive;

		private readonly ToolStripMenuItem moCIBuildFinalReport;

		private readonly ToolStripMenuItem moCIListView;

		private readonly ToolStripMenuItem moCIMonthView;

		private readonly ToolStripMenuItem moCIYearView;

		private readonly ToolStripMenuItem moCITimelineView;

		private readonly ToolStripMenuItem moCIRefreshList;

		private readonly ToolStripMenuItem moCIDelete;

		private readonly ToolStripMenuItem moCIInstallDataset;

		private readonly ToolStripMenuItem moCIDLHistory;

		private readonly ToolStripMenuItem moCIDLContainer;

		private readonly ToolStripMenuItem moCIRecalcAssessment;

		private readonly ToolStripMenuItem moCIReplaceAssessment;

		/// <summary>
		/// Parent of the submenu built in SetupControl (install dataset, check-out, download
		/// history, recalc, replace, reopen). It is enabled in the Stopped and Completed branches
		/// of UpdateContextMenuStates.
		/// </summary>
		private readonly ToolStripMenuItem moCIMoreMenu;

		/// <summary>
		/// While false, AppointmentsInserted writes nothing to the database.
		/// RefreshOrReloadCalendarEntries clears it so that loading database rows and importing
		/// holidays does not create new appointment records.
		/// </summary>
		private bool mbProcessAptInserts = true;

		/// <summary>
		/// While false, AppointmentsChanged writes nothing; it is cleared and restored together
		/// with mbProcessAptInserts during a reload.
		/// </summary>
		private bool mbProcessAptChanges = true;

		/// <summary>
		/// One-shot gate read by EditAppointmentFormShowing. When it is false, the next form
		/// request is swallowed and the gate reopens. The double-click handler closes it for
		/// assessments and holidays so that no appointment form opens for them.
		/// </summary>
		private bool mbShowEditForm = true;

		private readonly ContextMenuStrip moCM = new ContextMenuStrip();

		/// <summary>
		/// Rebuilt by every LoadAppointmentsFromDB and bound as the storage's appointment data
		/// source. GetSourceObject returns these rows, and the insert and change handlers copy from
		/// them.
		/// </summary>
		private BindingList<AppointmentSource> moAptDataSource = new BindingList<AppointmentSource>();

		private readonly Font moStandardFont = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular);

		/// <summary>
		/// The assessment list from the last reload. GetNextFileNumber4Name reads its names, and
		/// AssessmentsReloaded hands it on. The constructor fills it through SetupControl's first
		/// reload.
		/// </summary>
		private List<AssessmentsRecord> moARL;

		/// <summary>
		/// The assessments the calendar was last loaded with (the list starts from the same).
		/// </summary>
		internal List<AssessmentsRecord> Assessments => moARL;

		/// <summary>
		/// The assessment that the lock timer keeps locked and that UnlockRecordAndKillTimer
		/// releases; ReplaceAssessmentContainerClick sets it.
		/// </summary>
		private Guid moAssessmentID = Guid.Empty;

		/// <summary>
		/// The appointment locked while its in-place editor is open; the timer refreshes its lock
		/// and commit or rollback releases it.
		/// </summary>
		private Guid moAppointmentID = Guid.Empty;

		/// <summary>
		/// Path of the temporary working copy created while a container is replaced.
		/// UnlockRecordAndKillTimer deletes it when the lock type is ASSESSMENT and the path is not
		/// blank.
		/// </summary>
		private string msWorkingCopyFileName = "";

		private frmAssessmentCUDialog _FrmAssessmentCUDialog;

		/// <summary>
		/// Set by a double click on empty space or by CreateAppointment. EditAppointmentFormShowing
		/// then opens the create dialog instead of the edit dialog and clears the flag.
		/// </summary>
		private bool mbCreateAptFlag;

		private LegacyRemindersFormWrapper moLegacyRemindersForm;

		private DevExpress.XtraScheduler.SchedulerDataStorage _SchedulerDataStorage;

		/// <summary>
		/// Only one lock timer exists at a time. Assigning a new Timer through moLockTimer moves
		/// the Tick subscription to it.
		/// </summary>
		private Timer _LockTimer;

		/// <summary>
		/// Number of reminder forms open. It is incremented when a reminder form is built and
		/// decremented in the wrapper's Dispose; while it is above zero
		/// RefreshOrReloadCalendarEntries returns without reloading.
		/// </summary>
		public int miReminderFormsCount;

		private readonly NLog.Logger _Logger = LogManager.GetCurrentClassLogger();

		private SchedulerControl _Scheduler;

		/// <summary>
		/// Selects what the timer refreshes and what unlocking releases. Its default of 0 matches
		/// neither enum member, so until one is set both switches do nothing.
		/// </summary>
		private meLockType meCurrentLockType;

		// Whether the Delete key is down on the scheduler; kept by its KeyDown/KeyUp, since the
		// WPF keyboard state is not there under Mono.
		private bool mbDeleteKeyDown;

		/// <summary>
		/// Any key other than Delete going down also clears the flag, so only a plain press of
		/// Delete counts.
		/// </summary>
		private void moScheduler_KeyDown(object sender, KeyEventArgs e) => mbDeleteKeyDown = e.KeyCode == Keys.Delete;

		/// <summary>
		/// Releasing any other key leaves the flag as it is; only releasing Delete clears it.
		/// </summary>
		private void moScheduler_KeyUp(object sender, KeyEventArgs e) => mbDeleteKeyDown = mbDeleteKeyDown && e.KeyCode != Keys.Delete;

		// A key press deletes once: the delete that follows from it in code passes through.
		private bool ConsumeDeleteKey()
		{
			bool lbResult = mbDeleteKeyDown;
			// Clearing here lets the Delete() that DeleteAppointment issues pass through
			// AppointmentDeleting unchanged, instead of being cancelled and rerouted a second
			// time.
			mbDeleteKeyDown = false;
			return lbResult;
		}

		/// <summary>
		/// The setter detaches UpdateAssessments from the previous dialog and attaches it to the
		/// new one, so only the current create dialog can trigger calendar reloads. Synchronized
		/// locks on the controller instance.
		/// </summary>
		private frmAssessmentCUDialog moFrmAssessmentCUDialog
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _FrmAssessmentCUDialog;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_FrmAssessmentCUDialog != null)
				{
					_FrmAssessmentCUDialog.UpdateAssessments -= moFrmAssessmentCUDialog_UpdateGrid;
				}
				_FrmAssessmentCUDialog = value;
				if (_FrmAssessmentCUDialog != null)
				{
					_FrmAssessmentCUDialog.UpdateAssessments += moFrmAssessmentCUDialog_UpdateGrid;
				}
			}
		}

		/// <summary>
		/// Assigning the scheduler moves every scheduler event subscription from the old control to
		/// the new one. The setter is the only place these handlers are attached, and setting null
		/// detaches them all.
		/// </summary>
		private SchedulerControl moScheduler
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _Scheduler;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_Scheduler != null)
				{
					_Scheduler.DoubleClick -= moScheduler_DoubleClick;
					_Scheduler.PopupMenuShowing -= moScheduler_PopupMenuShowing;
					_Scheduler.MouseUp -= moScheduler_MouseUp;
					_Scheduler.InitAppointmentImages -= moScheduler_InitAppointmentImages;
					_Scheduler.AppointmentViewInfoCustomizing -= moScheduler_AppointmentViewInfoCustomizing;
					_Scheduler.AllowAppointmentResize -= moScheduler_AllowAppointmentResize;
					_Scheduler.AllowInplaceEditor -= moScheduler_AllowInplaceEditor;
					_Scheduler.AllowAppointmentEdit -= moScheduler_AllowAppointmentEdit;
					_Scheduler.AllowAppointmentDelete -= moScheduler_AllowAppointmentDelete;
					_Scheduler.EditAppointmentFormShowing -= moScheduler_EditAppointmentFormShowing;
					_Scheduler.AppointmentResized -= moScheduler_AppointmentResized;
					_Scheduler.AllowAppointmentDrag -= moScheduler_AllowAppointmentDrag;
					_Scheduler.AppointmentDrop -= moScheduler_AppointmentDrop;
					_Scheduler.AppointmentFlyoutShowing -= moScheduler_AppointmentFlyoutShowing;
					_Scheduler.RemindersFormShowing -= moScheduler_RemindersFormShowing;
					_Scheduler.MoreButtonClicked -= moScheduler_MoreButtonClicked;
					_Scheduler.CustomDrawDayHeader -= moScheduler_CustomDrawDayHeader;
					_Scheduler.DeleteRecurrentAppointmentFormShowing -= moScheduler_DeleteRecurrentAppointmentFormShowing;
					_Scheduler.EditRecurrentAppointmentFormShowing -= moScheduler_EditRecurrentAppointmentFormShowing;
					_Scheduler.InplaceEditorShowing -= moScheduler_InplaceEditorShowing;
					_Scheduler.KeyDown -= moScheduler_KeyDown;
					_Scheduler.KeyUp -= moScheduler_KeyUp;
				}
				_Scheduler = value;
				if (_Scheduler != null)
				{
					_Scheduler.DoubleClick += moScheduler_DoubleClick;
					_Scheduler.PopupMenuShowing += moScheduler_PopupMenuShowing;
					_Scheduler.MouseUp += moScheduler_MouseUp;
					_Scheduler.InitAppointmentImages += moScheduler_InitAppointmentImages;
					_Scheduler.AppointmentViewInfoCustomizing += moScheduler_AppointmentViewInfoCustomizing;
					_Scheduler.AllowAppointmentResize += moScheduler_AllowAppointmentResize;
					_Scheduler.AllowInplaceEditor += moScheduler_AllowInplaceEditor;
					_Scheduler.AllowAppointmentEdit += moScheduler_AllowAppointmentEdit;
					_Scheduler.AllowAppointmentDelete += moScheduler_AllowAppointmentDelete;
					_Scheduler.EditAppointmentFormShowing += moScheduler_EditAppointmentFormShowing;
					_Scheduler.AppointmentResized += moScheduler_AppointmentResized;
					_Scheduler.AllowAppointmentDrag += moScheduler_AllowAppointmentDrag;
					_Scheduler.AppointmentDrop += moScheduler_AppointmentDrop;
					_Scheduler.AppointmentFlyoutShowing += moScheduler_AppointmentFlyoutShowing;
					_Scheduler.RemindersFormShowing += moScheduler_RemindersFormShowing;
					_Scheduler.MoreButtonClicked += moScheduler_MoreButtonClicked;
					_Scheduler.CustomDrawDayHeader += moScheduler_CustomDrawDayHeader;
					_Scheduler.DeleteRecurrentAppointmentFormShowing += moScheduler_DeleteRecurrentAppointmentFormShowing;
					_Scheduler.EditRecurrentAppointmentFormShowing += moScheduler_EditRecurrentAppointmentFormShowing;
					_Scheduler.InplaceEditorShowing += moScheduler_InplaceEditorShowing;
					_Scheduler.KeyDown += moScheduler_KeyDown;
					_Scheduler.KeyUp += moScheduler_KeyUp;
				}
			}
		}

		/// <summary>
		/// The same pattern for the storage's insert, delete, change and deleting events. The
		/// constructor takes the storage from the scheduler, so the scheduler must be assigned
		/// first.
		/// </summary>
		private SchedulerDataStorage moSchedulerDataStorage
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _SchedulerDataStorage;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_SchedulerDataStorage != null)
				{
					_SchedulerDataStorage.AppointmentsInserted -= moSchedulerDataStorage_AppointmentsInserted;
					_SchedulerDataStorage.AppointmentsDeleted -= moSchedulerDataStorage_AppointmentsDeleted;
					_SchedulerDataStorage.AppointmentsChanged -= moSchedulerDataStorage_AppointmentsChanged;
					_SchedulerDataStorage.AppointmentDeleting -= moSchedulerDataStorage_AppointmentDeleting;
				}
				_SchedulerDataStorage = value;
				if (_SchedulerDataStorage != null)
				{
					_SchedulerDataStorage.AppointmentsInserted += moSchedulerDataStorage_AppointmentsInserted;
					_SchedulerDataStorage.AppointmentsDeleted += moSchedulerDataStorage_AppointmentsDeleted;
					_SchedulerDataStorage.AppointmentsChanged += moSchedulerDataStorage_AppointmentsChanged;
					_SchedulerDataStorage.AppointmentDeleting += moSchedulerDataStorage_AppointmentDeleting;
				}
			}
		}

		/// <summary>
		/// Assigning null, as UnlockRecordAndKillTimer does, detaches Tick from the old timer. A
		/// replaced timer is only detached here; it is not stopped.
		/// </summary>
		private Timer moLockTimer
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _LockTimer;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_LockTimer != null)
				{
					_LockTimer.Tick -= moLockTimer_Tick;
				}
				_LockTimer = value;
				if (_LockTimer != null)
				{
					_LockTimer.Tick += moLockTimer_Tick;
				}
			}
		}
		protected override NLog.Logger moLogger { get { return _Logger; } }

		/// <summary>
		/// Order matters. Menu items are built first, then the timer, the scheduler and its storage
		/// (which subscribes all handlers), then the menu clicks and the main form, and
		/// SetupControl last because its first reload calls into moFrmMain.
		/// </summary>
		public ScheduleAssessmentController(AMEngine.Engine poAMEngine, SchedulerControl poSC, frmMain poFrmMain)
			: base(poAMEngine)
		{
			Logging.TraceEnterMethods(this, "");
			moCICreate = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_NewAssessment + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_add"), CreateAssessmentClick)
			{
				Enabled = false
			};
			moCICreateApt = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_NewAppointment + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("date_add"))
			{
				Enabled = false
			};
			moCICopy = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Copy, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_copy"), CopyAssessmentClick)
			{
				Enabled = false
			};
			moCIEdit = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_EditUC + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("edit"))
			{
				Enabled = false
			};
			moCITimeEntries = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_TimeEntries + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("time-table"), EditTimeEntriesClick)
			{
				Enabled = false
			};
			moCIActivate = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Activate, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_activated"), ActivateAssessmentClick)
			{
				Enabled = false
			};
			moCIDeactivate = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Deactivate, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_deactivated"), DeactivateAssessmentClick)
			{
				Enabled = false
			};
			moCILock = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Lock, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_locked"), LockAssessmentClick)
			{
				Enabled = false
			};
			moCIUnLock = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ReopenUC + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_unlock"), UnlockAssessmentClick)
			{
				Enabled = false
			};
			moCIArchive = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive, base.moAMEngine.AppHandler.IconHandler.GetImage("archive"), ArchiveAssessmentClick)
			{
				Enabled = false
			};
			moCIBuildFinalReport = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Report + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_BuildLC + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("word_build"), BuildFinalReportClick)
			{
				Enabled = true
			};
			moCIListView = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_List, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_list"), CalListViewClick)
			{
				Enabled = false
			};
			moCIMonthView = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Month, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_month"), CalMonthViewClick)
			{
				Enabled = false
			};
			moCIYearView = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Year, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_year"), CalYearViewClick)
			{
				Enabled = false
			};
			moCITimelineView = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_TimeLine, base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_timeline"), CalTimelineViewClick)
			{
				Enabled = false
			};
			moCIRefreshList = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_RefreshUC, base.moAMEngine.AppHandler.IconHandler.GetImage("refresh"), RefreshAppointmentsClick)
			{
				Enabled = false
			};
			moCIDelete = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete, base.moAMEngine.AppHandler.IconHandler.GetImage("delete"))
			{
				Enabled = false
			};
			moCIInstallDataset = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_export_dataset"), InstallDatasetClick)
			{
				Enabled = false
			};
			moCIDLHistory = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadHistory + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("history"), DLHIstoryClick)
			{
				Enabled = false
			};
			moCIDLContainer = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_CheckOut + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_download"), DLAssessmentClick)
			{
				Enabled = false
			};
			moCIRecalcAssessment = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_RecalcAssessment, base.moAMEngine.AppHandler.IconHandler.GetImage("chart_build"), RecalcAssessmentClick)
			{
				Enabled = false
			};
			moCIReplaceAssessment = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ReplaceAssessment + "...", base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_upload"), ReplaceAssessmentContainerClick)
			{
                Enabled = false
            };
			moCIMoreMenu = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_More + "...")
			{
				Enabled = false
			};
			// The first timer is created but not started; the lock actions replace it with a
			// running one.
			moLockTimer = new Timer();
			moScheduler = poSC;
			// Read from the scheduler assigned on the line above; the storage property then
			// subscribes the persistence handlers.
			moSchedulerDataStorage = moScheduler.DataStorage;
			moCICreateApt.Click += moCICreateApt_Click;
			moCIEdit.Click += moCIEdit_Click;
			moCIDelete.Click += moCIDelete_Click;
			// Must be set before SetupControl, whose reload calls SuspendAssessmentsAutoRefresh
			// and the visibility toggles on the main form.
			moFrmMain = poFrmMain;
			SetupControl();
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The four view clicks only raise their events; see the event declarations.
		/// </summary>
		private void CalListViewClick(object sender, EventArgs e)
		{
			this.ShowAsListViewClick?.Invoke();
		}

		private void CalMonthViewClick(object sender, EventArgs e)
		{
			this.ShowAsMonthViewClick?.Invoke();
		}

		private void CalYearViewClick(object sender, EventArgs e)
		{
			this.ShowAsYearViewClick?.Invoke();
		}

		private void CalTimelineViewClick(object sender, EventArgs e)
		{
			this.ShowAsTimelineViewClick?.Invoke();
		}

		/// <summary>
		/// Both overrides describe the entity this controller handles: the "assessment" icon at the
		/// requested size and the localized assessment label.
		/// </summary>
		public override Image GetEntityImage(PritaNex.IconHandler.ImageSizes Size)
		{
			return base.moAMEngine.AppHandler.IconHandler.GetImage("assessment", Size);
		}

		public override string GetEntityName()
		{
			return PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment;
		}

		/// <summary>
		/// Replaces the selected assessment's container with a file the user picks. The assessment
		/// is locked and the lock is refreshed by the timer while the dialogs are open. After a
		/// second confirmation a working copy is created and the engine replaces the container, and
		/// then the calendar reloads. The finally block releases the lock, deletes the working copy
		/// and disposes the timer, also when the user cancels or something fails.
		/// </summary>
		private void ReplaceAssessmentContainerClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				moAssessmentID = GetActiveRecord().ID;
				// The lock is taken before any dialog opens, so it is held for the whole time the
				// user spends choosing and confirming.
				base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAssessmentID, moFrmMain.RecordLockDuration);
				meCurrentLockType = meLockType.ASSESSMENT;
				// Lock type and ID are set before the timer starts, so each Tick refreshes this
				// assessment's lock using RecordLockDuration.
				moLockTimer = new Timer();
				moLockTimer.Interval = moFrmMain.RecordLockTimerInterval;
				moLockTimer.Start();
				using (OpenFileDialog loOpen = new OpenFileDialog())
				{
					loOpen.InitialDirectory = base.moAMEngine.AppHandler.SystemSettings.ResolvedContainerDir;
					loOpen.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessments + "|*." + base.moAMEngine.AppHandler.BrandingSettings.ApplicationsFileExtension;
					// Short-circuit evaluation means the replacement question appears only after a
					// file was chosen, and both answers must be positive before anything changes.
					if (loOpen.ShowDialog() == DialogResult.OK && DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T3_ReplaceAssessmentContainer, Environment.NewLine, Environment.NewLine, Environment.NewLine + Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Replace, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.Yes)
					{
						Cursor.Current = Cursors.WaitCursor;
						string fileName = loOpen.FileName;
						// Kept in the field rather than a local, so that UnlockRecordAndKillTimer
						// can delete the working copy in the finally block.
						msWorkingCopyFileName = base.moAMEngine.CreateAssessmentWorkingCopy(moAssessmentID);
						// Five steps are announced for the delayed progress display. The
						// half-second Sleep that follows the last step runs before CloseProgress.
						PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ReplaceAssessmentProgress, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...", pbDelayed: true, 5, moFrmMain);
						PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_CollectingInformations + "...");
						PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_UploadAssessment + "...");
						base.moAMEngine.ReplaceAssessmentContainerWC(fileName, moAssessmentID, msWorkingCopyFileName, true);
						PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_UploadAssessment + "...");
						System.Threading.Thread.Sleep(500);
						PritaNex.Handler.CloseProgress();
						Cursor.Current = Cursors.Default;
						// Reloads the calendar from the engine and reselects the active record, so
						// the replaced container's data shows at once.
						RefreshAppointmentsClick(null, null);
						moFrmMain.InfoMsgDialog(moFrmMain, $"{string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentReplacementSuccess, Environment.NewLine + Environment.NewLine)}");
						moLogger.Info("ReplaceAssessmentContainerClick -> CONTAINER REPLACED");
					}
				}
			}
			catch (Exception exception)
			{
				// Exceptions whose message starts with "INF_" (any case) are expected conditions.
				// They are logged at Info with the four-character prefix stripped and shown in an
				// error dialog; all others are logged as errors and passed to HandleException. For
				// example, "INF_abc" logs "abc". The same split recurs in most handlers below.
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("ReplaceAssessmentContainerClick: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error("ReplaceAssessmentContainerClick: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				// Runs on success, cancel and failure alike, so the lock never outlives this
				// method.
				UnlockRecordAndKillTimer();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Refreshes whichever record meCurrentLockType names, each time the interval set by the
		/// starting action passes, so the lock does not expire during a long edit.
		/// </summary>
		private void moLockTimer_Tick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				switch (meCurrentLockType)
				{
				case meLockType.ASSESSMENT:
					base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAssessmentID, moFrmMain.RecordLockDuration);
					break;
				case meLockType.APPOINTMENT:
					base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, moAppointmentID, moFrmMain.RecordLockDuration);
					break;
				}
			}
			catch (Exception exception)
			{
				// The timer is stopped on the first failure, so the error is reported once rather
				// than on every later tick.
				moLockTimer.Stop();
				moLogger.Error("moLockTimer_Tick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Releases the current lock and disposes the timer. Unlocking runs only while a timer
		/// exists, and the finally block always nulls it, so a second call releases nothing.
		/// </summary>
		private void UnlockRecordAndKillTimer()
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moLockTimer != null)
				{
					switch (meCurrentLockType)
					{
					case meLockType.ASSESSMENT:
						// Only an assessment lock has a working copy to remove; for an appointment
						// lock the path is not consulted.
						if (!string.IsNullOrWhiteSpace(msWorkingCopyFileName))
						{
							base.moAMEngine.DeleteTempFile(msWorkingCopyFileName);
						}
						base.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Assessment, moAssessmentID, "", false);
						break;
					case meLockType.APPOINTMENT:
						base.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Appointment, moAppointmentID, "", false);
						break;
					}
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("UnlockRecordAndKillTimer: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				// Stop and Dispose run even when the unlock failed, so no further Tick can refresh
				// a lock that is meant to end.
				if (moLockTimer != null)
				{
					moLockTimer.Stop();
					moLockTimer.Dispose();
				}
				// Assigning through the property also detaches the Tick handler.
				moLockTimer = null;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Configures the scheduler, builds the context menu and maps the storage fields and
		/// labels. The mappings must be in place before the first reload, because
		/// LoadAppointmentsFromDB binds AppointmentSource rows by these property names.
		/// </summary>
		private void SetupControl()
		{
			Logging.TraceEnterMethods(this, "");
			moScheduler.GroupType = SchedulerGroupType.None;
			moScheduler.OptionsFlyout.SubjectAutoHeight = true;
			moScheduler.DateNavigationBar.ShowTodayButton = true;
			moScheduler.DateNavigationBar.ShowViewSelectorButton = false;
			moScheduler.OptionsView.FirstDayOfWeek = FirstDayOfWeek.Monday;
			moScheduler.OptionsView.HighlightTodayDate = DevExpress.Utils.DefaultBoolean.False;
			moScheduler.OptionsView.ToolTipVisibility = ToolTipVisibility.Never;
			moScheduler.OptionsView.ShowOnlyResourceAppointments = false;
			// The options set to Custom leave the decision for each appointment to the matching
			// Allow* handler below; drag between resources and copying are turned off outright.
			moScheduler.OptionsCustomization.AllowAppointmentDragBetweenResources = UsedAppointmentType.None;
			moScheduler.OptionsCustomization.AllowAppointmentDrag = UsedAppointmentType.Custom;
			moScheduler.OptionsCustomization.AllowAppointmentCopy = UsedAppointmentType.None;
			moScheduler.OptionsCustomization.AllowInplaceEditor = UsedAppointmentType.Custom;
			moScheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.All;
			moScheduler.OptionsCustomization.AllowAppointmentDelete = UsedAppointmentType.Custom;
			moScheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.Custom;
			moScheduler.OptionsCustomization.AllowAppointmentMultiSelect = false;
			moScheduler.OptionsCustomization.AllowDisplayAppointmentForm = AllowDisplayAppointmentForm.Always;
			moScheduler.OptionsCustomization.AllowDisplayAppointmentFlyout = true;
			moScheduler.TimelineView.DateTimeScrollbarVisible = true;
			moScheduler.TimelineView.ShowMoreButtons = false;
			moScheduler.TimelineView.ShowNumbersInMoreButtons = true;
			moScheduler.TimelineView.TimelineScrollBarVisible = true;
			moScheduler.TimelineView.WorkTime = new WorkTimeInterval();
			moScheduler.TimelineView.TimeIndicatorDisplayOptions.Visibility = TimeIndicatorVisibility.TodayView;
			// The timeline shows month, week and day scales; CustomDrawDayHeader adds week numbers
			// to a week scale's captions.
			moScheduler.TimelineView.Scales.Clear();
			moScheduler.TimelineView.Scales.Add(new TimeScaleMonth());
			moScheduler.TimelineView.Scales.Add(new TimeScaleWeek());
			moScheduler.TimelineView.Scales.Add(new TimeScaleDay());
			moScheduler.TimelineView.AppointmentDisplayOptions.ShowRecurrence = false;
			moScheduler.TimelineView.AppointmentDisplayOptions.ShowReminder = true;
			moScheduler.TimelineView.AppointmentDisplayOptions.AutoAdjustForeColor = true;
			moScheduler.TimelineView.AppointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.TimelineView.AppointmentDisplayOptions.StartTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.TimelineView.AppointmentDisplayOptions.StatusDisplayType = AppointmentStatusDisplayType.Never;
			moScheduler.MonthView.ShowMoreButtons = true;
			moScheduler.MonthView.ShowNumbersInMoreButtons = true;
			moScheduler.MonthView.AllowScrollAnimation = true;
			moScheduler.MonthView.DateTimeScrollbarVisible = true;
			moScheduler.MonthView.StatusDisplayType = SchedulerViewStatusDisplayType.Never;
			moScheduler.MonthView.AppointmentDisplayOptions.ShowRecurrence = false;
			moScheduler.MonthView.AppointmentDisplayOptions.ShowReminder = true;
			moScheduler.MonthView.AppointmentDisplayOptions.AutoAdjustForeColor = true;
			moScheduler.MonthView.AppointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.MonthView.AppointmentDisplayOptions.StartTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.MonthView.AppointmentDisplayOptions.StatusDisplayType = AppointmentStatusDisplayType.Never;
			moScheduler.YearView.DateTimeScrollbarVisible = true;
			moScheduler.YearView.ShowMoreButtons = true;
			moScheduler.YearView.ShowNumbersInMoreButtons = true;
			// ShowOutOfScopeDays is assigned twice; the later assignment, False, is the one that
			// takes effect.
			moScheduler.YearView.ShowOutOfScopeDays = DevExpress.Utils.DefaultBoolean.True;
			moScheduler.YearView.MonthCount = 12;
			moScheduler.YearView.HighlightWeekends = DevExpress.Utils.DefaultBoolean.True;
			moScheduler.YearView.ShowOutOfScopeDays = DevExpress.Utils.DefaultBoolean.False;
			moScheduler.YearView.AppointmentDisplayOptions.ShowRecurrence = false;
			moScheduler.YearView.AppointmentDisplayOptions.ShowReminder = true;
			moScheduler.YearView.AppointmentDisplayOptions.AutoAdjustForeColor = true;
			moScheduler.YearView.AppointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.YearView.AppointmentDisplayOptions.StartTimeVisibility = AppointmentTimeVisibility.Never;
			moScheduler.YearView.AppointmentDisplayOptions.StatusDisplayType = AppointmentStatusDisplayType.Never;
			// Menu layout: create items, copy, edit and time entries, state changes and delete,
			// report, the View submenu, the "More" submenu, refresh. Separators are added between
			// the groups.
			moCM.Items.Add(moCICreateApt);
			moCM.Items.Add(moCICreate);
			moCM.Items.Add(new ToolStripSeparator());
			moCM.Items.Add(moCICopy);
			moCM.Items.Add(new ToolStripSeparator());
			moCM.Items.Add(moCIEdit);
			moCM.Items.Add(moCITimeEntries);
			moCM.Items.Add(new ToolStripSeparator());
			moCM.Items.Add(moCIActivate);
			moCM.Items.Add(moCIDeactivate);
			moCM.Items.Add(moCILock);
			moCM.Items.Add(moCIArchive);
			moCM.Items.Add(moCIDelete);
			moCM.Items.Add(new ToolStripSeparator());
			moCM.Items.Add(moCIBuildFinalReport);
			moCM.Items.Add(new ToolStripSeparator());
			ToolStripMenuItem loTSViewSubMenue = new ToolStripMenuItem(PritaNex.Handler.LanguageHandler.AllText.Labels.T_View + "...");
			loTSViewSubMenue.DropDownItems.Add(moCIListView);
			loTSViewSubMenue.DropDownItems.Add(moCIMonthView);
			loTSViewSubMenue.DropDownItems.Add(moCIYearView);
			loTSViewSubMenue.DropDownItems.Add(moCITimelineView);
			moCM.Items.Add(loTSViewSubMenue);
			moCM.Items.Add(new ToolStripSeparator());
			moCIMoreMenu.DropDownItems.Add(moCIInstallDataset);
			moCIMoreMenu.DropDownItems.Add(new ToolStripSeparator());
			moCIMoreMenu.DropDownItems.Add(moCIDLContainer);
			moCIMoreMenu.DropDownItems.Add(moCIDLHistory);
			moCIMoreMenu.DropDownItems.Add(new ToolStripSeparator());
			moCIMoreMenu.DropDownItems.Add(moCIRecalcAssessment);
			moCIMoreMenu.DropDownItems.Add(new ToolStripSeparator());
			moCIMoreMenu.DropDownItems.Add(moCIReplaceAssessment);
			moCIMoreMenu.DropDownItems.Add(new ToolStripSeparator());
			moCIMoreMenu.DropDownItems.Add(moCIUnLock);
			moCM.Items.Add(moCIMoreMenu);
			moCM.Items.Add(new ToolStripSeparator());
			moCM.Items.Add(moCIRefreshList);
			// The mapping names are AppointmentSource property names; ResourceId maps to
			// ResourceIds.
			AppointmentMappingInfo mappings = moSchedulerDataStorage.Appointments.Mappings;
			mappings.Start = "Start";
			mappings.End = "End";
			mappings.Subject = "Subject";
			mappings.AllDay = "AllDay";
			mappings.Description = "Description";
			mappings.Label = "Label";
			mappings.Location = "Location";
			mappings.RecurrenceInfo = "RecurrenceInfo";
			mappings.ReminderInfo = "ReminderInfo";
			mappings.ResourceId = "ResourceIds";
			mappings.Status = "Status";
			mappings.Type = "Type";
			// The custom fields expose the row's ID, participants and participant logins as DBID,
			// DBPARTICIPANTS and DBPARTICIPANTLOGINS. Handlers throughout treat a non-null DBID as
			// a user appointment stored in the database.
			moSchedulerDataStorage.Appointments.CustomFieldMappings.Add(new AppointmentCustomFieldMapping("DBID", "ID"));
			moSchedulerDataStorage.Appointments.CustomFieldMappings.Add(new AppointmentCustomFieldMapping("DBPARTICIPANTS", "PARTICIPANTS"));
			moSchedulerDataStorage.Appointments.CustomFieldMappings.Add(new AppointmentCustomFieldMapping("DBPARTICIPANTLOGINS", "PARTICIPANTLOGINS"));
			SetUpDatastoreAppointmentLabels();
			RefreshOrReloadCalendarEntries(null);
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Rebuilds the label storage. It clears the labels, maps them to LabelSource properties,
		/// binds the label records read from the engine, and then adds four fixed labels with keys
		/// 22 to 25. RefreshCalendarAssessment uses keys 22 to 24 and the holiday import uses key
		/// 25.
		/// </summary>
		public void SetUpDatastoreAppointmentLabels()
		{
			Logging.TraceEnterMethods(this, "");
			IAppointmentLabelStorage labels = moSchedulerDataStorage.Appointments.Labels;
			labels.Clear();
			LabelMappingInfo mappings = moSchedulerDataStorage.Labels.Mappings;
			mappings.Id = "labelkey";
			mappings.DisplayName = "Name";
			mappings.Color = "UserColor";
			moSchedulerDataStorage.Labels.CustomFieldMappings.Clear();
			moSchedulerDataStorage.Labels.CustomFieldMappings.Add(new AppointmentLabelCustomFieldMapping("SHOWINLISTBOX", "ShowInListBox"));
			moSchedulerDataStorage.Labels.CustomFieldMappings.Add(new AppointmentLabelCustomFieldMapping("SYSTEMCOLOR", "SystemColor"));
			// Label records are copied field by field into LabelSource rows; the storage reads
			// them through the mappings above.
			BindingList<LabelSource> bindingList = new BindingList<LabelSource>();
			foreach (AppointmentLabelsRecord item in base.moAMEngine.DAOReadAllAppointmentLabels())
			{
				bindingList.Add(new LabelSource
				{
					ID = item.ID,
					ListIndex = item.ListIndex,
					Labelkey = item.Labelkey,
					ShowInListBox = item.ShowInListBox,
					Name = item.Name,
					SystemColor = item.SystemColor,
					UserColor = item.UserColor,
					ModifiedBy = item.ModifiedBy,
					ModifyDate = item.ModifyDate
				});
			}
			moSchedulerDataStorage.Labels.DataSource = bindingList;
			// The fixed labels are flagged with SHOWINLISTBOX false. Key 22 is also the fallback
			// RefreshCalendarAssessment uses for every state other than Completed and Activated.
			IAppointmentLabel appointmentLabel = labels.CreateNewLabel(22, "stopped Assessment");
			appointmentLabel.SetColor(Color.FromArgb(205, 236, 254));
			((AppointmentLabel)appointmentLabel).CustomFields["SHOWINLISTBOX"] = false;
			labels.Add(appointmentLabel);
			appointmentLabel = labels.CreateNewLabel(23, "activated Assessment");
			appointmentLabel.SetColor(Color.FromArgb(205, 254, 236));
			((AppointmentLabel)appointmentLabel).CustomFields["SHOWINLISTBOX"] = false;
			labels.Add(appointmentLabel);
			appointmentLabel = labels.CreateNewLabel(24, "completed Assessment");
			appointmentLabel.SetColor(Color.FromArgb(254, 228, 184));
			((AppointmentLabel)appointmentLabel).CustomFields["SHOWINLISTBOX"] = false;
			labels.Add(appointmentLabel);
			appointmentLabel = labels.CreateNewLabel(25, "Holiday");
			appointmentLabel.SetColor(Color.FromArgb(0xDCDCDC));
			((AppointmentLabel)appointmentLabel).CustomFields["SHOWINLISTBOX"] = false;
			labels.Add(appointmentLabel);
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Imports holidays into the scheduler storage on every reload. The path is relative to the
		/// working directory. If the file is missing, the error is logged and an info message is
		/// shown, once per reload.
		/// </summary>
		private void ReloadHolidays()
		{
			Logging.TraceEnterMethods(this, "");
			string path = ".\\" + base.moAMEngine.AppHandler.SystemSettings.RepositorySubDir + "\\features\\Feiertage.ics";
			if (System.IO.File.Exists(path))
			{
				// Runs inside the reload while insert processing is off, so imported holidays are
				// not written back as user appointments.
				iCalendarImporter iCalendarImporter = new iCalendarImporter(moScheduler.DataStorage);
				iCalendarImporter.AppointmentImported += loICSImporter_AppointmentImported;
				iCalendarImporter.Import(path);
			}
			else
			{
				moLogger.Error("ReloadHolidays: FileNotFound: {0}", path);
				moFrmMain.InfoMsgDialog(moFrmMain, $"{string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Errors.T1_FileNotFound, path)}{Environment.NewLine + Environment.NewLine}{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoHolidaysAvailable}");
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Tags each imported holiday. Only the presence of the "HOLIDAY" field is ever tested,
		/// never its value, and label 25 colors it.
		/// </summary>
		private void loICSImporter_AppointmentImported(object sender, AppointmentImportedEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				e.Appointment.CustomFields.Add(new CustomField("HOLIDAY", "DummyValue"));
				e.Appointment.LabelKey = 25;
			}
			catch (Exception exception)
			{
				moLogger.Error("loICSImporter_AppointmentImported: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Chooses what a double click opens. An assessment suppresses the scheduler's form and
		/// opens the assessment dialog unless the assessment is Completed. A holiday only
		/// suppresses the form, and a user appointment goes to EditAppointment. With no selection,
		/// mbCreateAptFlag is set so that EditAppointmentFormShowing shows the create dialog.
		/// </summary>
		private void moScheduler_DoubleClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				moFrmMain.SuspendAssessmentsAutoRefresh();
				UpdateContextMenuStates();
				if (moScheduler.SelectedAppointments.Count > 0)
				{
					// Reads the selection from the sender, the same control as moScheduler, whose
					// count was just checked.
					Appointment appointment = ((SchedulerControl)sender).SelectedAppointments[0];
					if (appointment != null)
					{
						if (appointment.CustomFields["ASSESSMENT"] != null)
						{
							// Closed before the dialog opens, so the next form request is
							// swallowed even when the assessment is Completed and no dialog opens.
							mbShowEditForm = false;
							if (((AssessmentsRecord)appointment.CustomFields["ASSESSMENT"]).State != AssessmentsRecord.AssessmentState.Completed)
							{
								EditAssessment();
							}
						}
						else if (appointment.CustomFields["HOLIDAY"] != null)
						{
							mbShowEditForm = false;
						}
						else
						{
							EditAppointment();
						}
					}
				}
				else
				{
					mbCreateAptFlag = true;
				}
			}
			catch (Exception exception)
			{
				// On failure the gate is closed too, so no appointment form follows a failed
				// double click.
				mbShowEditForm = false;
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("moSchedulerDoubleClick:  {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error("moScheduler_DoubleClick: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Every item is first reset: the view and refresh items on, everything else off. Items are
		/// then enabled by selection. A deleted assessment keeps only the defaults. Any other
		/// assessment gets the report, and Created gets nothing more. Activated adds edit, time
		/// entries when licensed, and deactivate. Stopped adds edit, time entries, lock, copy,
		/// delete, activate, the More items and replace. Completed adds archive, copy, install,
		/// downloads, reopen and More. A non-holiday appointment enables edit and delete; otherwise
		/// the create items are enabled.
		/// </summary>
		private void UpdateContextMenuStates()
		{
			Logging.TraceEnterMethods(this, "");
			moCICreate.Enabled = false;
			moCICreateApt.Enabled = false;
			moCICopy.Enabled = false;
			moCIListView.Enabled = true;
			moCIMonthView.Enabled = true;
			moCIYearView.Enabled = true;
			moCITimelineView.Enabled = true;
			moCIRefreshList.Enabled = true;
			moCIEdit.Enabled = false;
			moCITimeEntries.Enabled = false;
			moCIDelete.Enabled = false;
			moCIActivate.Enabled = false;
			moCIDeactivate.Enabled = false;
			moCILock.Enabled = false;
			moCIArchive.Enabled = false;
			moCIInstallDataset.Enabled = false;
			moCIUnLock.Enabled = false;
			moCIDLContainer.Enabled = false;
			moCIDLHistory.Enabled = false;
			moCIRecalcAssessment.Enabled = false;
			moCIReplaceAssessment.Enabled = false;
			moCIBuildFinalReport.Enabled = false;
			AssessmentsRecord activeRecord = GetActiveRecord();
			if (activeRecord != null)
			{
				// Checked before any state branch, so a record deleted elsewhere offers only view
				// and refresh.
				if (moFrmMain.AssessmentIsDeleted(activeRecord))
				{
					return;
				}
				moCIBuildFinalReport.Enabled = true;
				if (activeRecord.State == AssessmentsRecord.AssessmentState.Activated)
				{
					moCIEdit.Enabled = true;
					moCITimeEntries.Enabled = moFrmMain.TimeEntriesAreLicensed;
					moCIDeactivate.Enabled = true;
				}
				else if (activeRecord.State == AssessmentsRecord.AssessmentState.Stopped)
				{
					moCIEdit.Enabled = true;
					moCITimeEntries.Enabled = moFrmMain.TimeEntriesAreLicensed;
					moCILock.Enabled = true;
					moCICopy.Enabled = true;
					moCIDelete.Enabled = true;
					moCIActivate.Enabled = true;
					moCIInstallDataset.Enabled = true;
					moCIDLContainer.Enabled = true;
					moCIDLHistory.Enabled = true;
					moCIRecalcAssessment.Enabled = true;
					moCIReplaceAssessment.Enabled = true;
					moCIMoreMenu.Enabled = true;
				}
				else if (activeRecord.State == AssessmentsRecord.AssessmentState.Completed)
				{
					moCIArchive.Enabled = true;
					moCICopy.Enabled = true;
					moCIInstallDataset.Enabled = true;
					moCIDLContainer.Enabled = true;
					moCIDLHistory.Enabled = true;
					moCIUnLock.Enabled = true;
					moCIMoreMenu.Enabled = true;
				}
			}
			else if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["HOLIDAY"] == null)
			{
				moCIEdit.Enabled = true;
				moCIDelete.Enabled = true;
			}
			else
			{
				moCICreate.Enabled = true;
				moCICreateApt.Enabled = true;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Pairs with the SuspendAssessmentsAutoRefresh inside CreateAssessment; the resume runs
		/// here even when the dialog was never shown.
		/// </summary>
		private void CreateAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				CreateAssessment();
			}
			catch (Exception exception)
			{
				moLogger.Error("CreateAssessmentClick: '{0}'", exception.Message);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// At least one subject and one template must exist; subjects are checked first, so with
		/// neither only the subject message appears. The default span is today to three days later.
		/// With a selection, the inclusive end is the exclusive interval end minus one day:
		/// selecting 3 to 5 March gives an interval end of 6 March, so the dialog gets 5 March.
		/// </summary>
		public void CreateAssessment()
		{
			Logging.TraceEnterMethods(this, "");
			List<SubjectsRecord> moSL = base.moAMEngine.DAOReadAllSubjects();
			List<TemplatesRecord> moTL = base.moAMEngine.DAOReadAllTemplates();
			string empty = string.Empty;
			if (moSL == null || moSL.Count == 0)
			{
				empty = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoExistingSubject;
			}
			else if (moTL == null || moTL.Count == 0)
			{
				empty = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoExistingTemplate;
			}
			if (!string.IsNullOrEmpty(empty))
			{
				moFrmMain.InfoMsgDialog(moFrmMain, empty);
				return;
			}
			Cursor.Current = Cursors.WaitCursor;
			moFrmMain.SuspendAssessmentsAutoRefresh();
			DateTime start = DateTime.Today;
			DateTime dateTime = start.AddDays(3.0);
			if (moScheduler.SelectedInterval != null)
			{
				start = moScheduler.SelectedInterval.Start;
				dateTime = moScheduler.SelectedInterval.End.AddDays(-1.0);
			}
			// Assigning through the property subscribes UpdateAssessments, so the dialog can
			// reload the calendar while it is open.
			moFrmAssessmentCUDialog = new frmAssessmentCUDialog
			{
				AssessmentStartDate = start,
				AssessmentEndDate = dateTime,
				StartPosition = FormStartPosition.CenterParent
			};
			// The default name is passed together with the next free number that
			// GetNextFileNumber4Name finds among the loaded assessment names.
			moFrmAssessmentCUDialog.ShowDialogCreate(base.moAMEngine, GetNextFileNumber4Name(PritaNex.Handler.LanguageHandler.AllText.Specials.T_NewAssessmentDefaultName, pbIncludeParentheses: true), moFrmMain);
			// An empty AssessmentID after the dialog means nothing was created. Otherwise the
			// calendar reloads with the new record selected, and the engine's lock on it is
			// released.
			if (!(moFrmAssessmentCUDialog.AssessmentID == Guid.Empty))
			{
				Cursor.Current = Cursors.WaitCursor;
				RefreshOrReloadCalendarEntries(null, moFrmAssessmentCUDialog.moAR);
				base.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Assessment, moFrmAssessmentCUDialog.AssessmentID, "", true);
			}
			Cursor.Current = Cursors.Default;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Handler for the create dialog's UpdateAssessments. It reloads from the engine and
		/// selects the given record, and it reports errors here instead of passing them back to the
		/// dialog.
		/// </summary>
		internal void moFrmAssessmentCUDialog_UpdateGrid(AssessmentsRecord poAR)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				RefreshOrReloadCalendarEntries(null, poAR);
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("moFrmAssessmentCUDialog_UpdateGrid: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					Cursor.Current = Cursors.WaitCursor;
				}
				else
				{
					moLogger.Error("moFrmAssessmentCUDialog_UpdateGrid: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void CopyAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				CopyAssessment();
			}
			catch (Exception exception)
			{
				moLogger.Error("CopyAssessmentClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				PritaNex.Handler.CloseProgress();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Copies the selected assessment under a new name, recalculates the copy's statistics and
		/// reloads with the copy selected. The name is the original plus " - " and the copy label,
		/// plus " (n)" when the numbering helper returns n &gt; 0. With n = 2 the name ends in "
		/// (2)"; with 0 no suffix is added.
		/// </summary>
		public void CopyAssessment()
		{
			Logging.TraceEnterMethods(this, "");
			AssessmentsRecord activeRecord = GetActiveRecord();
			if (activeRecord != null)
			{
				// A record deleted elsewhere is only removed from the calendar, without a
				// question, and no copy is made.
				if (moFrmMain.AssessmentIsDeleted(activeRecord, pbShowMsg: true))
				{
					DeleteAssessment(pbShowDeleteQuestion: false);
					return;
				}
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_CopyingAssessment, "", pbDelayed: true, 3, moFrmMain);
				PritaNex.Handler.NextProgressStep("");
				string copyName = activeRecord.Name + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_IsCopy;
				int nextFileNumber4Name = GetNextFileNumber4Name(copyName, pbIncludeParentheses: true);
				if (nextFileNumber4Name > 0)
				{
					copyName = copyName + " (" + nextFileNumber4Name + ")";
				}
				// The engine returns the new record, which replaces activeRecord, so the
				// statistics and the reselection target the copy, not the original.
				activeRecord = base.moAMEngine.CopyAsNewAssessment(activeRecord.ID, copyName);
				PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_AssessmentStatistics);
				base.moAMEngine.RecalcCopyStatistics(activeRecord.ID);
				PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_AssessmentStatistics);
				RefreshOrReloadCalendarEntries(null, activeRecord);
				System.Threading.Thread.Sleep(500);
				PritaNex.Handler.CloseProgress();
				Cursor.Current = Cursors.Default;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void EditTimeEntriesClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				EditTimeEntries();
			}
			catch (Exception exception)
			{
				moLogger.Error("EditTimeEntriesClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Opens the time entries dialog for the active assessment. The click wrapper resumes the
		/// auto refresh this suspends.
		/// </summary>
		public void EditTimeEntries()
		{
			Logging.TraceEnterMethods(this, "");
			AssessmentsRecord activeRecord = GetActiveRecord();
			if (activeRecord != null)
			{
				if (moFrmMain.AssessmentIsDeleted(activeRecord, pbShowMsg: true))
				{
					DeleteAssessment(pbShowDeleteQuestion: false);
					return;
				}
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				new frmTimeEntriesDialog
				{
					AssessmentRecord = activeRecord
				}.ShowDialog(base.moAMEngine, moFrmMain);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Opens the edit dialog for the active assessment and acts on its result. Retry reselects
		/// the record the dialog returned and opens the dialog again. Cancel and Abort reload the
		/// calendar. OK reloads and then releases the lock in finally, even if the reload fails.
		/// Because the record is passed by ref, the dialog can replace it before any of these
		/// steps.
		/// </summary>
		public void EditAssessment()
		{
			Logging.TraceEnterMethods(this, "");
			AssessmentsRecord activeRecord = GetActiveRecord();
			if (activeRecord != null)
			{
				if (moFrmMain.AssessmentIsDeleted(activeRecord, pbShowMsg: true))
				{
					DeleteAssessment(pbShowDeleteQuestion: false);
					return;
				}
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				DialogResult dialogResult = new frmAssessmentCUDialog
				{
					AssessmentID = activeRecord.ID,
					AssessmentStartDate = activeRecord.StartDate,
					AssessmentEndDate = activeRecord.EndDate,
					AssessmentName = activeRecord.Name,
					AssessmentDescription = activeRecord.Description,
					IdTemplate = activeRecord.IdTemplate,
					IdSubject = activeRecord.IdSubject,
					StartPosition = FormStartPosition.CenterParent
				}.ShowDialogEdit(base.moAMEngine, moFrmMain, ref activeRecord);
				Cursor.Current = Cursors.WaitCursor;
				if (dialogResult == DialogResult.Retry)
				{
					// Reselecting first matters because the recursive EditAssessment reads its
					// record from the current selection.
					SetSelectedAppointmentByRecordID(activeRecord);
					EditAssessment();
				}
				else if (dialogResult == DialogResult.Cancel)
				{
					RefreshOrReloadCalendarEntries(null, activeRecord);
				}
				else if (dialogResult == DialogResult.Abort)
				{
					RefreshOrReloadCalendarEntries(null, activeRecord);
				}
				else if (dialogResult == DialogResult.OK)
				{
					try
					{
						RefreshOrReloadCalendarEntries(null, activeRecord);
					}
					catch (Exception exception)
					{
						if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
						{
							moLogger.Info("EditAssessments: {0}", exception.Message.Substring(4));
							moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
							Cursor.Current = Cursors.WaitCursor;
						}
						else
						{
							moLogger.Error("EditAssessments: {0}", exception);
							// Errors other than "INF_" are rethrown, so the caller's handler
							// reports them; the finally block still unlocks first.
							throw;
						}
					}
					finally
					{
						base.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Assessment, activeRecord.ID, "", true);
					}
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Collects the names of every assessment from the last reload, including those hidden by
		/// the state filters. The numbering is delegated to StringFunctions.GetNextFileNumber.
		/// </summary>
		private int GetNextFileNumber4Name(string psFilename, bool pbIncludeParentheses)
		{
			Logging.TraceEnterMethods(this, "");
			List<string> list = new List<string>();
			foreach (AssessmentsRecord record in moARL)
			{
				list.Add(record.Name);
			}
			Logging.TraceLeaveMethods(this, "");
			return StringFunctions.GetNextFileNumber(list, psFilename, pbIncludeParentheses);
		}

		/// <summary>
		/// Before deleting, it reads the stored record again. If the record is gone, the calendar
		/// entry is removed without a question. If another user changed its state, the entry is
		/// redrawn, a message explains why nothing is deleted, and the method returns. Otherwise,
		/// after confirmation, the engine deletes only a Stopped record. The entry is removed,
		/// AssessmentDeleted is raised, and the first remaining assessment is selected.
		/// </summary>
		public void DeleteAssessment(bool pbShowDeleteQuestion = true)
		{
			Logging.TraceEnterMethods(this, "");
			AssessmentsRecord activeRecord = GetActiveRecord();
			if (activeRecord != null)
			{
				moFrmMain.SuspendAssessmentsAutoRefresh();
				try
				{
					Cursor.Current = Cursors.WaitCursor;
					AssessmentsRecord.AssessmentState aSS = activeRecord.State;
					AssessmentsRecord assessmentsRecord = base.moAMEngine.DAOReadAssessmentById(activeRecord.ID);
					if (assessmentsRecord == null)
					{
						if (pbShowDeleteQuestion)
						{
							moFrmMain.InfoMsgDialog(moFrmMain, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_AssessmentWasDeleted);
						}
						// Forcing the flag to false skips the confirmation below, so a record that
						// is already gone is dropped from the calendar silently.
						pbShowDeleteQuestion = false;
					}
					else if (aSS != assessmentsRecord.State)
					{
						aSS = assessmentsRecord.State;
						RefreshCalendarAssessment(moScheduler.SelectedAppointments[0], assessmentsRecord);
						if (aSS == AssessmentsRecord.AssessmentState.Stopped)
						{
							moFrmMain.InfoMsgDialog(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentUserBlocked + "{1}{2}", assessmentsRecord.Name, Environment.NewLine, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_AssessmentWontBeDeleted2));
							return;
						}
						if (aSS == AssessmentsRecord.AssessmentState.Activated)
						{
							moFrmMain.InfoMsgDialog(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentUserUnblocked + "{1}{2}", assessmentsRecord.Name, Environment.NewLine, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_AssessmentWontBeDeleted1));
							return;
						}
						if (aSS == AssessmentsRecord.AssessmentState.Completed)
						{
							moFrmMain.InfoMsgDialog(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentUserLocked + "{1}{2}", assessmentsRecord.Name, Environment.NewLine, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_AssessmentWontBeDeleted1));
							return;
						}
					}
					if (!pbShowDeleteQuestion || DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T1_DeleteSelectedAssessmentYN, Environment.NewLine + Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.Yes)
					{
						// Assessments in other states are only taken out of the calendar; their
						// records stay in the engine.
						if (activeRecord.State == AssessmentsRecord.AssessmentState.Stopped)
						{
							base.moAMEngine.DeleteAssessment(activeRecord.ID);
						}
						moScheduler.DataStorage.Appointments.Remove(moScheduler.SelectedAppointments[0]);
						this.AssessmentDeleted?.Invoke(activeRecord);
						moScheduler.SelectedAppointments.Clear();
						if (moScheduler.DataStorage.Appointments.Count > 0)
						{
							// Appointments are scanned in storage order, and the first one that
							// carries an assessment becomes the new selection.
							foreach (Appointment value in moScheduler.DataStorage.Appointments.Items)
							{
								if (value.CustomFields["ASSESSMENT"] != null)
								{
									moScheduler.SelectedAppointments.Add(value);
									this.AssessmentSelected?.Invoke((AssessmentsRecord)value.CustomFields["ASSESSMENT"]);
									break;
								}
							}
						}
					}
				}
				catch (Exception exception)
				{
					if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
					{
						moLogger.Info("DeleteAssessment: {0}", exception.Message.Substring(4));
						moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
						Cursor.Current = Cursors.WaitCursor;
					}
					else
					{
						moLogger.Error("DeleteAssessment: {0}", exception);
						throw;
					}
				}
				finally
				{
					// The finally block refreshes the main form's control states and the menu even
					// after an early return, so they match the calendar after it changed.
					moFrmMain.UpdateControlAccessibility();
					UpdateContextMenuStates();
					moFrmMain.ResumeAssessmentsAutoRefresh();
					Cursor.Current = Cursors.Default;
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Three progress steps: assessment statistics, user statistics, then a calendar refresh
		/// that keeps the current selection.
		/// </summary>
		private void RecalcAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				LanguageHandler.C_AllText allText = PritaNex.Handler.LanguageHandler.AllText;
				PritaNex.Handler.ShowProgress(allText.Messages.Informations.T_RecalcAssessment, "", pbDelayed: true, 3, moFrmMain);
				AssessmentsRecord activeRecord = GetActiveRecord();
				PritaNex.Handler.NextProgressStep(allText.Labels.T_AssessmentStatistics);
				base.moAMEngine.RecalcAssessmentStatistics(activeRecord.ID, true);
				PritaNex.Handler.NextProgressStep(allText.Labels.T_UserStatistics);
				base.moAMEngine.RecalcAssessmentUserStatistics(activeRecord.ID, false, false);
				PritaNex.Handler.NextProgressStep(allText.Labels.T_RefreshUC);
				RefreshAppointmentsClick(null, null);
				System.Threading.Thread.Sleep(500);
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("RecalcAssessmentClick: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error("RecalcAssessmentClick: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				PritaNex.Handler.CloseProgress();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Checks out the selected assessment's container to a file the user chooses. The suggested
		/// name is the assessment name with invalid file name characters replaced by '_', plus the
		/// branded extension. The finally block resumes the auto refresh and closes the progress
		/// even when nothing was selected.
		/// </summary>
		private void DLAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			using (SaveFileDialog saveFileDialog = new SaveFileDialog())
			{
				try
				{
					if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
					{
						moFrmMain.SuspendAssessmentsAutoRefresh();
						saveFileDialog.FileName = ((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]).Name.CleanInvalidFilenameChars('_') + "." + base.moAMEngine.AppHandler.BrandingSettings.ApplicationsFileExtension;
						saveFileDialog.InitialDirectory = base.moAMEngine.AppHandler.SystemSettings.ResolvedContainerDir;
						saveFileDialog.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Container + "|*." + base.moAMEngine.AppHandler.BrandingSettings.ApplicationsFileExtension;
						if (saveFileDialog.ShowDialog() == DialogResult.OK)
						{
							Cursor.Current = Cursors.WaitCursor;
							PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingAssessmentContainer, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...", pbDelayed: true, 2, moFrmMain);
							PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
							base.moAMEngine.CheckOutAssessmentContainer(((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]).ID, saveFileDialog.FileName);
							PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
							System.Threading.Thread.Sleep(500);
						}
					}
				}
				catch (Exception exception)
				{
					if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
					{
						moLogger.Info("DLAssessmentClick: {0}", exception.Message.Substring(4));
						moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					}
					else
					{
						moLogger.Error("DLAssessmentClick: {0}", exception);
						moFrmMain.HandleException(moFrmMain, exception);
					}
				}
				finally
				{
					moFrmMain.ResumeAssessmentsAutoRefresh();
					PritaNex.Handler.CloseProgress();
					Cursor.Current = Cursors.Default;
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Same flow as the container download. The history is saved to the application download
		/// directory with a zip filter, and the third engine argument is passed as true.
		/// </summary>
		private void DLHIstoryClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			using (SaveFileDialog saveFileDialog = new SaveFileDialog())
			{
				try
				{
					if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
					{
						moFrmMain.SuspendAssessmentsAutoRefresh();
						saveFileDialog.FileName = ((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]).Name.CleanInvalidFilenameChars('_');
						saveFileDialog.InitialDirectory = base.moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
						saveFileDialog.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive2 + "|*.zip";
						if (saveFileDialog.ShowDialog() == DialogResult.OK)
						{
							Cursor.Current = Cursors.WaitCursor;
							PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingAssessmentHistory, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...", pbDelayed: true, 2, moFrmMain);
							PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
							base.moAMEngine.DownloadAssessmentHistory(((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]).ID, saveFileDialog.FileName, true);
							PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
							System.Threading.Thread.Sleep(500);
						}
					}
				}
				catch (Exception exception)
				{
					if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
					{
						moLogger.Info("DLHIstoryClick: {0}", exception.Message.Substring(4));
						moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					}
					else
					{
						moLogger.Error("DLHIstoryClick: {0}", exception);
						moFrmMain.HandleException(moFrmMain, exception);
					}
				}
				finally
				{
					moFrmMain.ResumeAssessmentsAutoRefresh();
					PritaNex.Handler.CloseProgress();
					Cursor.Current = Cursors.Default;
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The dataset installation itself is done by the main form's dataset tree control; only
		/// the selected assessment is passed on.
		/// </summary>
		private void InstallDatasetClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					moFrmMain.SuspendAssessmentsAutoRefresh();
					moFrmMain.moTreeDatasetCtl.InstallDatasetFromAssessment((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]);
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("InstallDatasetClick: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error("InstallDatasetClick: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Removes the assessment's calendar entry, if it has one, and then sets the scheduler's
		/// selection to the removed appointment object. The assessment list is not changed.
		/// </summary>
		public void DeleteAssessmentFromGrid(AssessmentsRecord poAR)
		{
			Logging.TraceEnterMethods(this, "");
			Appointment loAppointment = AppointmentOf(poAR);
			if (loAppointment != null)
			{
				moScheduler.DataStorage.Appointments.Remove(loAppointment);
				moScheduler.SelectedAppointments.Clear();
				moScheduler.SelectedAppointments.Add(loAppointment);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		// The assessment's entry in the calendar, or null where it has none.
		private Appointment AppointmentOf(AssessmentsRecord poAR)
		{
			// The first appointment whose ASSESSMENT record has the same ID wins; user
			// appointments and holidays are skipped.
			foreach (Appointment item in moScheduler.DataStorage.Appointments.Items)
			{
				if (item.CustomFields["ASSESSMENT"] != null && ((AssessmentsRecord)item.CustomFields["ASSESSMENT"]).ID == poAR.ID)
				{
					return item;
				}
			}
			return null;
		}

		/// <summary>
		/// Maps each state to the main form's display toggle. Any other state value gives false, so
		/// such assessments are never added to the calendar.
		/// </summary>
		private bool GetAppointmentVisibility(AssessmentsRecord.AssessmentState piST)
		{
			Logging.TraceEnterMethods(this, "");
			bool result = false;
			switch (piST)
			{
			case AssessmentsRecord.AssessmentState.Created:
				result = moFrmMain.ShowCreatedAssessments;
				break;
			case AssessmentsRecord.AssessmentState.Activated:
				result = moFrmMain.ShowActivatedAssessments;
				break;
			case AssessmentsRecord.AssessmentState.Stopped:
				result = moFrmMain.ShowDeactivatedAssessments;
				break;
			case AssessmentsRecord.AssessmentState.Completed:
				result = moFrmMain.ShowLockedAssessments;
				break;
			}
			Logging.TraceLeaveMethods(this, "");
			return result;
		}

		/// <summary>
		/// Raises BuildFinalReport only when an assessment is selected; otherwise the click does
		/// nothing.
		/// </summary>
		private void BuildFinalReportClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					this.BuildFinalReport?.Invoke((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("BuildFinalReportClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Both click wrappers resume the auto refresh in finally; DeOrActivateAssessment suspends
		/// and resumes it itself as well.
		/// </summary>
		private void ActivateAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				DeOrActivateAssessment(pbOnOff: true);
			}
			catch (Exception exception)
			{
				moLogger.Error("ActivateAssessmentClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void DeactivateAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				DeOrActivateAssessment(pbOnOff: false);
			}
			catch (Exception exception)
			{
				moLogger.Error("DeactivateAssessmentClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Changes the state only after reading the stored record: true activates a Stopped
		/// assessment, false deactivates an Activated one. Any other combination changes nothing
		/// and raises no event. After a change, the appointment is redrawn from the record object
		/// handed to the engine, the menu is updated and AssessmentUpdated is raised.
		/// </summary>
		public void DeOrActivateAssessment(bool pbOnOff)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					Cursor.Current = Cursors.WaitCursor;
					moFrmMain.SuspendAssessmentsAutoRefresh();
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"];
					bool stateChanged = false;
					if (assessmentsRecord != null)
					{
						if (moFrmMain.AssessmentIsDeleted(assessmentsRecord, pbShowMsg: true))
						{
							// A record deleted elsewhere is removed from the calendar without a
							// question instead of changing state.
							DeleteAssessment(pbShowDeleteQuestion: false);
						}
						else
						{
							AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
							if (storedRecord != null)
							{
								base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, assessmentsRecord.ID, 1);
								// Activation is done only from the deactivated state and
								// deactivation only from the activated state; otherwise nothing
								// changes.
								if (pbOnOff && storedRecord.State == AssessmentsRecord.AssessmentState.Stopped)
								{
									base.moAMEngine.ActivateAssessment(assessmentsRecord);
									stateChanged = true;
								}
								else if (!pbOnOff && storedRecord.State == AssessmentsRecord.AssessmentState.Activated)
								{
									base.moAMEngine.DeactivateAssessment(assessmentsRecord);
									stateChanged = true;
								}
							}
						}
					}
					if (stateChanged)
					{
						RefreshCalendarAssessment(moScheduler.SelectedAppointments[0], assessmentsRecord);
						UpdateContextMenuStates();
						this.AssessmentUpdated?.Invoke(assessmentsRecord);
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("DeOrActivateAssessment: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					Cursor.Current = Cursors.WaitCursor;
				}
				else
				{
					moLogger.Error("DeOrActivateAssessment: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				Cursor.Current = Cursors.Default;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Locks a selected assessment only if its stored state is Stopped and the user confirms.
		/// The engine lock is taken before LockAssessment. After success the appointment is
		/// redrawn, the menu updated and AssessmentsReloaded raised with the unchanged list.
		/// </summary>
		public void LockAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				moFrmMain.SuspendAssessmentsAutoRefresh();
				if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"];
					if (assessmentsRecord != null)
					{
						bool locked = false;
						try
						{
							if (!moFrmMain.AssessmentIsDeleted(assessmentsRecord, pbShowMsg: true))
							{
								AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
								if (storedRecord != null && storedRecord.State == AssessmentsRecord.AssessmentState.Stopped && moFrmMain.YesNoMsg(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_LockAssessmentYN, storedRecord.Name, Environment.NewLine + Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_LockAssessment) == DialogResult.Yes)
								{
									base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, assessmentsRecord.ID, 1);
									Cursor.Current = Cursors.WaitCursor;
									base.moAMEngine.LockAssessment(assessmentsRecord);
									locked = true;
								}
							}
						}
						catch (Exception)
						{
							throw;
						}
						if (locked)
						{
							RefreshCalendarAssessment(moScheduler.SelectedAppointments[0], assessmentsRecord);
							UpdateContextMenuStates();
							this.AssessmentsReloaded?.Invoke(moARL, assessmentsRecord);
						}
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("LockAssessment: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					Cursor.Current = Cursors.WaitCursor;
				}
				else
				{
					moLogger.Error("LockAssessment: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				Cursor.Current = Cursors.Default;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The password dialog must return OK before the selected assessment is reopened; any other
		/// result does nothing.
		/// </summary>
		private void UnlockAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (new frmPassword
				{
					Title = $"{PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment} {PritaNex.Handler.LanguageHandler.AllText.Labels.T_ReopenLC}",
					IconName = "assessment_unlock"
				}.ShowDialog(moFrmMain, moFrmMain, base.moAMEngine, "") == DialogResult.OK)
				{
					UnlockAssessment();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("UnlockSelectedAssessmentClick: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Reopens the selected assessment when its stored state is Completed, using the same
		/// engine call as deactivation. The redraw, the menu update and AssessmentsReloaded follow
		/// only when that call succeeds. Errors other than "INF_" are rethrown to the click
		/// handler.
		/// </summary>
		public void UnlockAssessment()
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"];
					if (assessmentsRecord != null)
					{
						bool reopened = false;
						try
						{
							if (!moFrmMain.AssessmentIsDeleted(assessmentsRecord, pbShowMsg: true))
							{
								AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
								if (storedRecord != null && storedRecord.State == AssessmentsRecord.AssessmentState.Completed)
								{
									base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, assessmentsRecord.ID, 1);
									Cursor.Current = Cursors.WaitCursor;
									base.moAMEngine.DeactivateAssessment(assessmentsRecord);
									reopened = true;
								}
							}
						}
						catch (Exception)
						{
							throw;
						}
						if (reopened)
						{
							RefreshCalendarAssessment(moScheduler.SelectedAppointments[0], assessmentsRecord);
							UpdateContextMenuStates();
							this.AssessmentsReloaded?.Invoke(moARL, assessmentsRecord);
						}
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("UnlockAssessment: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
					Cursor.Current = Cursors.WaitCursor;
				}
				else
				{
					moLogger.Error("UnLockAssessment: {0}", exception);
					throw;
				}
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				Cursor.Current = Cursors.Default;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Acts only when the cached state is Completed. If the stored state has gone back to
		/// Activated or Stopped, only the cached state is updated, the entry redrawn and
		/// AssessmentUpdated raised. Otherwise, after confirmation, the assessment is locked and
		/// archived. The calendar then reloads with no record selected, and the main form's
		/// archives reload.
		/// </summary>
		public void ArchiveAssessmentClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			moFrmMain.SuspendAssessmentsAutoRefresh();
			if (moScheduler.SelectedAppointments.Count > 0 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
			{
				AssessmentsRecord assessmentsRecord = (AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"];
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				if (assessmentsRecord != null)
				{
					try
					{
						// A record deleted elsewhere is removed from the calendar without a
						// question; nothing is archived.
						if (!moFrmMain.AssessmentIsDeleted(assessmentsRecord, pbShowMsg: true))
						{
							AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
							if (assessmentsRecord.State == AssessmentsRecord.AssessmentState.Completed)
							{
								if (storedRecord.State == AssessmentsRecord.AssessmentState.Activated || storedRecord.State == AssessmentsRecord.AssessmentState.Stopped)
								{
									assessmentsRecord.State = storedRecord.State;
									RefreshCalendarAssessment(moScheduler.SelectedAppointments[0], assessmentsRecord);
									this.AssessmentUpdated?.Invoke(assessmentsRecord);
								}
								else if (moFrmMain.YesNoMsg(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T1_ArchiveAssessmentYN, Environment.NewLine + Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_ArchiveAssessment) == DialogResult.Yes)
								{
									Cursor.Current = Cursors.WaitCursor;
									PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ArchivingAssessment, "", pbDelayed: true, 2, moFrmMain);
									PritaNex.Handler.NextProgressStep("");
									base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, assessmentsRecord.ID, 1);
									base.moAMEngine.ArchiveAssessment(assessmentsRecord);
									PritaNex.Handler.NextProgressStep("");
									RefreshOrReloadCalendarEntries(null, null);
									moFrmMain.ReloadArchives();
									System.Threading.Thread.Sleep(500);
									PritaNex.Handler.CloseProgress();
								}
								// Runs whether or not the user confirmed, so the menu matches the
								// state just read.
								UpdateContextMenuStates();
							}
						}
						else
						{
							DeleteAssessment(pbShowDeleteQuestion: false);
						}
					}
					catch (Exception exception)
					{
						if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
						{
							moLogger.Info("ArchiveAssessment: {0}", exception.Message.Substring(4));
							moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
							Cursor.Current = Cursors.WaitCursor;
						}
						else
						{
							moLogger.Error("ArchiveAssessment: {0}", exception);
							moFrmMain.HandleException(moFrmMain, exception);
						}
					}
					finally
					{
						moFrmMain.ResumeAssessmentsAutoRefresh();
						Cursor.Current = Cursors.Default;
					}
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Clears the selection, then selects the first appointment holding a record with the same
		/// ID. Unless this is an auto refresh, the view is scrolled to the record's span: 3 to 5
		/// March goes to the interval 3 March to 6 March. If the shown state differs, the entry is
		/// redrawn from the given record. The menu is updated even when nothing matched.
		/// </summary>
		public void SetSelectedAppointmentByRecordID(AssessmentsRecord poRecord, bool pbIsAutorefresh = false)
		{
			Logging.TraceEnterMethods(this, "");
			moScheduler.SelectedAppointments.Clear();
			if (poRecord != null)
			{
				foreach (Appointment item in moScheduler.DataStorage.Appointments.Items)
				{
					if (item.CustomFields["ASSESSMENT"] == null || ((AssessmentsRecord)item.CustomFields["ASSESSMENT"]).ID != poRecord.ID)
					{
						continue;
					}
					moScheduler.SelectedAppointments.Add(item);
					if (!pbIsAutorefresh)
					{
						moScheduler.ActiveView.GotoTimeInterval(new TimeInterval(poRecord.StartDate, poRecord.EndDate.AddDays(1.0)));
					}
					if (((AssessmentsRecord)item.CustomFields["ASSESSMENT"]).State != poRecord.State)
					{
						RefreshCalendarAssessment(item, poRecord);
					}
					break;
				}
			}
			UpdateContextMenuStates();
			Logging.TraceLeaveMethods(this, "");
		}

		public AssessmentsRecord GetActiveRecord()
		{
			Logging.TraceEnterMethods(this, "");
			// Null when nothing is selected or when the first selected appointment is a user
			// appointment or a holiday; only the first selected item counts.
			AssessmentsRecord result = ((moScheduler.SelectedAppointments != null && moScheduler.SelectedAppointments.Count >= 1 && moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null) ? ((AssessmentsRecord)moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"]) : null);
			Logging.TraceLeaveMethods(this, "");
			return result;
		}

		private void RefreshAppointmentsClick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				moFrmMain.SuspendAssessmentsAutoRefresh();
				// The active record is read before the reload clears the selection, so it stays
				// selected afterwards.
				RefreshOrReloadCalendarEntries(null, GetActiveRecord());
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(moFrmMain, exception, pbLogException: true);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
				Cursor.Current = Cursors.Default;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Rebuilds the whole calendar. A null poARL reads all assessments from the engine;
		/// otherwise the given list is used as it is. poAR names the record to select afterwards.
		/// pbRaiseevent controls AssessmentsReloaded, and pbIsAutorefresh stops the view from
		/// scrolling to the selection.
		/// </summary>
		public void RefreshOrReloadCalendarEntries(List<AssessmentsRecord> poARL, AssessmentsRecord poAR = null, bool pbRaiseevent = true, bool pbIsAutorefresh = false)
		{
			Logging.TraceEnterMethods(this, "");
			// While a reminder form is open the reload is skipped entirely, and moARL keeps its
			// previous list.
			if (miReminderFormsCount > 0)
			{
				return;
			}
			moFrmMain.SuspendAssessmentsAutoRefresh();
			if (poARL == null)
			{
				moARL = base.moAMEngine.DAOReadAllAssessments();
			}
			else
			{
				moARL = poARL;
			}
			// BeginUpdate and BeginInit batch the redraw and the storage changes, so the calendar
			// is not repainted once for every appointment added.
			moScheduler.BeginUpdate();
			try
			{
				moScheduler.SelectedAppointments.Clear();
				moSchedulerDataStorage.BeginInit();
				try
				{
					// Order: clear, stop persistence, rebind database appointments, import
					// holidays, add assessments. All four happen inside BeginInit, with both
					// persistence flags off.
					moScheduler.DataStorage.Appointments.Clear();
					mbProcessAptInserts = false;
					mbProcessAptChanges = false;
					LoadAppointmentsFromDB();
					ReloadHolidays();
					foreach (AssessmentsRecord record in moARL)
					{
						// pbSetActive false keeps the load from selecting or scrolling to each
						// record as it is added.
						AddAssessment(record, pbSetActive: false);
					}
				}
				finally
				{
					moSchedulerDataStorage.EndInit();
				}
				// The selection was cleared above, so callers that want the current record kept
				// pass it as poAR, as RefreshAppointmentsClick does.
				if (poAR == null)
				{
					poAR = GetActiveRecord();
				}
				if (poAR != null)
				{
					SetSelectedAppointmentByRecordID(poAR, pbIsAutorefresh);
				}
			}
			finally
			{
				// Both flags are restored only after EndInit and after reselection, so later edits by
				// the user are persisted again, also when the reload threw.
				mbProcessAptInserts = true;
				mbProcessAptChanges = true;
				moScheduler.EndUpdate();
			}
			if (pbRaiseevent)
			{
				// Raised after EndUpdate with the full list, including assessments hidden by the
				// state filters.
				this.AssessmentsReloaded?.Invoke(moARL, poAR);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Copies every appointment record into a new AppointmentSource row and binds the list as
		/// the storage's data source. Binding makes the storage create the appointments; StartDate
		/// and EndDate become Start and End, and Participants and ParticipantLogins fill the
		/// custom-mapped fields.
		/// </summary>
		private void LoadAppointmentsFromDB()
		{
			Logging.TraceEnterMethods(this, "");
			moAptDataSource = new BindingList<AppointmentSource>();
			foreach (AppointmentsRecord item in base.moAMEngine.DAOReadAllAppointments())
			{
				AppointmentSource value = new AppointmentSource
				{
					AllDay = item.AllDay,
					Description = item.Description,
					End = item.EndDate,
					Label = item.Label,
					Location = item.Location,
					RecurrenceInfo = item.RecurrenceInfo,
					ReminderInfo = item.ReminderInfo,
					ResourceIds = item.ResourceIds,
					Start = item.StartDate,
					Status = item.Status,
					Subject = item.Subject,
					Type = item.Type,
					ID = item.ID,
					PARTICIPANTS = item.Participants,
					PARTICIPANTLOGINS = item.ParticipantLogins
				};
				moAptDataSource.Add(value);
			}
			moSchedulerDataStorage.Appointments.DataSource = moAptDataSource;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Adds only assessments whose state the main form shows. Each one becomes an unbound
		/// Normal appointment holding its record, and is filled by RefreshCalendarAssessment before
		/// it is added to storage.
		/// </summary>
		private void AddAssessment(AssessmentsRecord poAR, bool pbSetActive = true)
		{
			Logging.TraceEnterMethods(this, "");
			if (GetAppointmentVisibility(poAR.State))
			{
				Appointment appointment = moScheduler.DataStorage.Appointments.CreateAppointment(AppointmentType.Normal);
				appointment.CustomFields.Add(new CustomField("ASSESSMENT", poAR));
				RefreshCalendarAssessment(appointment, poAR);
				moSchedulerDataStorage.Appointments.Add(appointment);
				if (pbSetActive)
				{
					SetSelectedAppointmentByRecordID(poAR);
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Copies name, description and dates from the record onto the appointment. End is the
		/// inclusive EndDate plus one day: an assessment from 3 to 5 March becomes Start 3 March
		/// 00:00 and End 6 March 00:00. Label 24 means Completed and 23 Activated; every other
		/// state gets 22. LayoutChanged makes the view redraw, so the state icon updates.
		/// </summary>
		private void RefreshCalendarAssessment(Appointment poAppointment, AssessmentsRecord poAR)
		{
			Logging.TraceEnterMethods(this, "");
			poAppointment.CustomFields["ASSESSMENT"] = poAR;
			poAppointment.Subject = poAR.Name;
			poAppointment.Description = poAR.Description;
			poAppointment.Start = poAR.StartDate;
			poAppointment.End = poAR.EndDate.AddDays(1.0);
			// The span is made of whole days, but AllDay stays false; the dates alone decide the
			// extent.
			poAppointment.AllDay = false;
			if (poAR.State == AssessmentsRecord.AssessmentState.Completed)
			{
				poAppointment.LabelKey = 24;
			}
			else if (poAR.State == AssessmentsRecord.AssessmentState.Activated)
			{
				poAppointment.LabelKey = 23;
			}
			else
			{
				poAppointment.LabelKey = 22;
			}
			moScheduler.ActiveView.LayoutChanged();
			Logging.TraceLeaveMethods(this, "");
		}

		internal void HideShowAppointmentByFilter(AssessmentsRecord poRecord, bool pbShow)
		{
			Logging.TraceEnterMethods(this, "");
			// The assessment's entry follows its row in the list: taken out while the text filter
			// hides the row, put back (if its state is shown) when the row is shown again.
			Appointment loAppointment = AppointmentOf(poRecord);
			if (!pbShow && loAppointment != null)
			{
				moScheduler.DataStorage.Appointments.Remove(loAppointment);
			}
			else if (pbShow && loAppointment == null)
			{
				AddAssessment(poRecord, pbSetActive: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Clears the scheduler's own menu items and shows moCM instead. A selected holiday gets no
		/// menu, since ContextMenuStrip is set to null for it.
		/// </summary>
		private void moScheduler_PopupMenuShowing(object sender, PopupMenuShowingEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				SchedulerControl schedulerControl = (SchedulerControl)sender;
				e.Menu.Items.Clear();
				if (schedulerControl.SelectedAppointments.Count > 0)
				{
					moScheduler.ContextMenuStrip = null;
					if (schedulerControl.SelectedAppointments[0].CustomFields["HOLIDAY"] == null)
					{
						moScheduler.ContextMenuStrip = moCM;
					}
				}
				else
				{
					moScheduler.ContextMenuStrip = moCM;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("PopupMenuShowing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Updates the menu items on every mouse release, so they follow the selection that click
		/// just made.
		/// </summary>
		private void moScheduler_MouseUp(object sender, MouseEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				moFrmMain.SuspendAssessmentsAutoRefresh();
				UpdateContextMenuStates();
			}
			catch (Exception exception)
			{
				moLogger.Error("MouseUp: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				moFrmMain.ResumeAssessmentsAutoRefresh();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Adds one state icon to assessments: the locked icon for Completed, the activated icon
		/// for Activated, and the deactivated icon for every other state. User appointments and
		/// holidays get none.
		/// </summary>
		private void moScheduler_InitAppointmentImages(object sender, AppointmentImagesEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.Appointment.CustomFields["ASSESSMENT"] != null)
				{
					AppointmentImageInfo appointmentImageInfo = new AppointmentImageInfo();
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)e.Appointment.CustomFields["ASSESSMENT"];
					if (assessmentsRecord.State == AssessmentsRecord.AssessmentState.Completed)
					{
						appointmentImageInfo.Image = base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_locked");
						e.ImageInfoList.Add(appointmentImageInfo);
					}
					else if (assessmentsRecord.State == AssessmentsRecord.AssessmentState.Activated)
					{
						appointmentImageInfo.Image = base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_activated");
						e.ImageInfoList.Add(appointmentImageInfo);
					}
					else
					{
						appointmentImageInfo.Image = base.moAMEngine.AppHandler.IconHandler.GetImage("assessment_deactivated");
						e.ImageInfoList.Add(appointmentImageInfo);
					}
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("InitAppointmentImages: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// For user appointments this overrides the view settings that hide recurrence and start
		/// times. The start time is shown only when the appointment is not all-day.
		/// </summary>
		private void moScheduler_AppointmentViewInfoCustomizing(object sender, AppointmentViewInfoCustomizingEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.ViewInfo.Appointment.CustomFields["DBID"] != null)
				{
					e.ViewInfo.ShowRecurrence = true;
					if (!e.ViewInfo.Appointment.AllDay)
					{
						e.ViewInfo.ShowStartTime = true;
					}
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("AppointmentViewInfoCustomizing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Resizing is allowed for user appointments but not holidays, and for assessments only in
		/// the Stopped state.
		/// </summary>
		private void moScheduler_AllowAppointmentResize(object sender, AppointmentOperationEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.Appointment.CustomFields["ASSESSMENT"] == null)
				{
					e.Allow = e.Appointment.CustomFields["HOLIDAY"] == null;
				}
				else
				{
					e.Allow = ((AssessmentsRecord)e.Appointment.CustomFields["ASSESSMENT"]).State == AssessmentsRecord.AssessmentState.Stopped;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("AllowAppointmentResize: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Only user appointments can be edited in place. The lock is refreshed first, so an
		/// exception leaves Allow false. If a custom appointment form for the same ID is already
		/// open, that form is brought forward and in-place editing is refused.
		/// </summary>
		private void moScheduler_AllowInplaceEditor(object sender, AppointmentOperationEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				e.Allow = false;
				if (e.Appointment.CustomFields["DBID"] != null)
				{
					Guid guid = Guid.Parse(e.Appointment.CustomFields["DBID"].ToString());
					base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, guid, moFrmMain.RecordLockDuration, string.Empty);
					e.Allow = !frmCustomAppointmentIsOpen(guid);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_AllowInplaceEditor: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Every appointment may be edited; which form opens is decided in
		/// EditAppointmentFormShowing.
		/// </summary>
		private void moScheduler_AllowAppointmentEdit(object sender, AppointmentOperationEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				e.Allow = true;
				return;
			}
			catch (Exception exception)
			{
				moLogger.Error("AllowAppointmentEdit: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Only user appointments may be deleted through the scheduler; assessments and holidays
		/// are refused.
		/// </summary>
		private void moScheduler_AllowAppointmentDelete(object sender, AppointmentOperationEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				e.Allow = e.Appointment.CustomFields["ASSESSMENT"] == null && e.Appointment.CustomFields["HOLIDAY"] == null;
			}
			catch (Exception exception)
			{
				moLogger.Error("AllowAppointmentDelete: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Handled is always set, so the scheduler's own form never appears. If the gate is closed,
		/// the request is swallowed and the gate reopens. If the create flag is set, the custom
		/// create dialog opens. Otherwise the custom edit dialog opens, unless one is already open
		/// for the same DBID. The create flag is cleared after either path.
		/// </summary>
		private void moScheduler_EditAppointmentFormShowing(object sender, AppointmentFormEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				e.Handled = true;
				if (!mbShowEditForm)
				{
					mbShowEditForm = true;
					return;
				}
				if (mbCreateAptFlag)
				{
					Cursor.Current = Cursors.WaitCursor;
					frmCustomAppointment frmCustomAppointment = new frmCustomAppointment((SchedulerControl)sender, e.Appointment, e.OpenRecurrenceForm, this);
					e.DialogResult = frmCustomAppointment.ShowDialogCreate(base.moAMEngine, moFrmMain);
				}
				else if (!frmCustomAppointmentIsOpen(Guid.Parse(e.Appointment.CustomFields["DBID"].ToString())))
				{
					Cursor.Current = Cursors.WaitCursor;
					frmCustomAppointment frmCustomAppointment2 = new frmCustomAppointment((SchedulerControl)sender, e.Appointment, e.OpenRecurrenceForm, this);
					e.DialogResult = frmCustomAppointment2.ShowDialogEdit(base.moAMEngine, moFrmMain);
				}
				mbCreateAptFlag = false;
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_EditAppointmentFormShowing: '{0}'", exception.Message);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void moScheduler_AppointmentResized(object sender, AppointmentResizeEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				// Only assessment entries are written here. The stored record is read again, so
				// only its dates change and the rest of the record is taken from storage.
				if (e.EditedAppointment.CustomFields["ASSESSMENT"] != null)
				{
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)e.EditedAppointment.CustomFields["ASSESSMENT"];
					AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
					// The resized End is the scheduler's exclusive end, so one day is taken off
					// to store the inclusive EndDate. RefreshCalendarAssessment adds the day
					// back when it displays EndDate.
					storedRecord.StartDate = e.EditedAppointment.Start;
					storedRecord.EndDate = e.EditedAppointment.End.AddDays(-1.0);
					base.moAMEngine.DAOUpdateAssessments(new List<AssessmentsRecord> { storedRecord }, true);
					this.AssessmentUpdated?.Invoke(storedRecord);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_AppointmentResized: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Dragging needs the Alt key held down. A user appointment other than a holiday gets its
		/// lock refreshed, and a Stopped assessment has its assessment locked. Allow is set false
		/// before each lock call, so a failed lock leaves the drag refused. Every other case is
		/// refused.
		/// </summary>
		private void moScheduler_AllowAppointmentDrag(object sender, AppointmentOperationEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if ((Control.ModifierKeys & Keys.Alt) == Keys.Alt)
				{
					if (e.Appointment.CustomFields["ASSESSMENT"] == null)
					{
						if (e.Appointment.CustomFields["HOLIDAY"] == null)
						{
							e.Allow = false;
							Guid iD = Guid.Parse(e.Appointment.CustomFields["DBID"].ToString());
							base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, iD, moFrmMain.RecordLockDuration, string.Empty);
							e.Allow = true;
						}
					}
					else if (((AssessmentsRecord)e.Appointment.CustomFields["ASSESSMENT"]).State == AssessmentsRecord.AssessmentState.Stopped)
					{
						e.Allow = false;
						base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, ((AssessmentsRecord)e.Appointment.CustomFields["ASSESSMENT"]).ID, moFrmMain.RecordLockDuration, string.Empty);
						e.Allow = true;
					}
					else
					{
						e.Allow = false;
					}
				}
				else
				{
					e.Allow = false;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_AllowAppointmentDrag: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Stores a dropped assessment's new dates. The exclusive end loses one day: a drop
		/// spanning 10 March 00:00 to 13 March 00:00 stores 10 to 12 March.
		/// </summary>
		private void moScheduler_AppointmentDrop(object sender, AppointmentDragEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.EditedAppointment.CustomFields["ASSESSMENT"] != null)
				{
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)e.EditedAppointment.CustomFields["ASSESSMENT"];
					AssessmentsRecord storedRecord = base.moAMEngine.DAOReadAssessmentById(assessmentsRecord.ID);
					storedRecord.StartDate = e.EditedAppointment.Start;
					storedRecord.EndDate = e.EditedAppointment.End.AddDays(-1.0);
					base.moAMEngine.DAOUpdateAssessments(new List<AssessmentsRecord> { storedRecord }, true);
					this.AssessmentUpdated?.Invoke(storedRecord);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_AppointmentDrop: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Persists a new user appointment only while inserts are processed and only if it carries
		/// no assessment. Only the first object of the event is handled. The record is filled from
		/// the bound AppointmentSource row, with the current Windows user as creator and modifier.
		/// </summary>
		private void moSchedulerDataStorage_AppointmentsInserted(object sender, PersistentObjectsEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (mbProcessAptInserts)
				{
					Appointment appointment = (Appointment)e.Objects[0];
					if (appointment != null && appointment.CustomFields["ASSESSMENT"] == null)
					{
						AppointmentsRecord appointmentsRecord = new AppointmentsRecord();
						AppointmentSource appointmentSource = (AppointmentSource)appointment.GetSourceObject(moSchedulerDataStorage);
						appointmentsRecord.ID = appointmentSource.ID;
						appointmentsRecord.Type = appointmentSource.Type;
						// A type above 1, beyond normal and pattern in the scheduler's numbering,
						// gets a new ID. The row's previous ID is kept as RecurrenceBaseID, and
						// the row takes the new ID so later changes find the new record.
						if (appointmentSource.Type > 1)
						{
							appointmentsRecord.RecurrenceBaseID = appointmentsRecord.ID;
							appointmentSource.ID = Guid.NewGuid();
							appointmentsRecord.ID = appointmentSource.ID;
						}
						appointmentsRecord.StartDate = appointmentSource.Start;
						appointmentsRecord.EndDate = appointmentSource.End;
						appointmentsRecord.AllDay = appointmentSource.AllDay;
						appointmentsRecord.Subject = appointmentSource.Subject;
						appointmentsRecord.Location = appointmentSource.Location;
						appointmentsRecord.Description = appointmentSource.Description;
						appointmentsRecord.Status = appointmentSource.Status;
						appointmentsRecord.Label = appointmentSource.Label;
						appointmentsRecord.ResourceIds = appointmentSource.ResourceIds;
						appointmentsRecord.ReminderInfo = appointmentSource.ReminderInfo;
						appointmentsRecord.Participants = appointmentSource.PARTICIPANTS;
						appointmentsRecord.ParticipantLogins = appointmentSource.PARTICIPANTLOGINS;
						// The occurrence count is read from the appointment's parsed
						// RecurrenceInfo, not from the row, and is stored only when the row has
						// recurrence data.
						if (appointmentSource.RecurrenceInfo != null)
						{
							appointmentsRecord.OccurrenceCount = appointment.RecurrenceInfo.OccurrenceCount;
							appointmentsRecord.RecurrenceInfo = appointmentSource.RecurrenceInfo;
						}
						appointmentsRecord.CreatedBy = base.moAMEngine.CurrentWinUser;
						appointmentsRecord.ModifiedBy = base.moAMEngine.CurrentWinUser;
						base.moAMEngine.DAOCreateAppointments(new List<AppointmentsRecord> { appointmentsRecord });
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("moSchedulerDataStorage_AppointmentsInserted: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error(exception, "moSchedulerDataStorage_AppointmentsInserted: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Deletes the matching database data whenever an appointment with DBID leaves the storage.
		/// No processing flag is checked here. A normal appointment deletes its record, and an
		/// occurrence removes the series through RemoveAppointmentSeries. A pattern or changed
		/// occurrence deletes the series without creating a new base.
		/// </summary>
		private void moSchedulerDataStorage_AppointmentsDeleted(object sender, PersistentObjectsEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				Appointment appointment = (Appointment)e.Objects[0];
				if (appointment != null && appointment.CustomFields["DBID"] != null)
				{
					if (appointment.Type == AppointmentType.Normal)
					{
						AppointmentsRecord appointmentsRecord = new AppointmentsRecord
						{
							ID = (Guid)appointment.CustomFields["DBID"]
						};
						base.moAMEngine.DAODeleteAppointmentRecords(new List<AppointmentsRecord> { appointmentsRecord });
					}
					else if (appointment.Type == AppointmentType.Occurrence)
					{
						base.moAMEngine.RemoveAppointmentSeries(Guid.Parse(appointment.CustomFields["DBID"].ToString()));
						return;
					}
					else
					{
						base.moAMEngine.DeleteAppointmentSeries(Guid.Parse(appointment.CustomFields["DBID"].ToString()), pbCreateNewBase: false);
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("moSchedulerDataStorage_AppointmentsDeleted: {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error(exception, "moSchedulerDataStorage_AppointmentsDeleted: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Writes a changed user appointment back while changes are processed. Plain occurrences
		/// are skipped. If the stored record no longer exists, the appointment is deleted from the
		/// calendar instead. Otherwise every field is copied from the row and the record is updated
		/// with the current user as modifier.
		/// </summary>
		private void moSchedulerDataStorage_AppointmentsChanged(object sender, PersistentObjectsEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (mbProcessAptChanges)
				{
					Appointment appointment = (Appointment)e.Objects[0];
					if (appointment != null)
					{
						if (appointment.Type == AppointmentType.Occurrence)
						{
							return;
						}
						if (appointment.CustomFields["DBID"] != null)
						{
							AppointmentSource appointmentSource = (AppointmentSource)appointment.GetSourceObject(moSchedulerDataStorage);
							AppointmentsRecord appointmentsRecord = base.moAMEngine.DAOReadAppointment(appointmentSource.ID);
							if (appointmentsRecord == null)
							{
								appointment.Delete();
							}
							else
							{
								appointmentsRecord.Type = appointmentSource.Type;
								appointmentsRecord.ID = appointmentSource.ID;
								appointmentsRecord.StartDate = appointmentSource.Start;
								appointmentsRecord.EndDate = appointmentSource.End;
								appointmentsRecord.AllDay = appointmentSource.AllDay;
								appointmentsRecord.Subject = appointmentSource.Subject;
								appointmentsRecord.Location = appointmentSource.Location;
								appointmentsRecord.Description = appointmentSource.Description;
								appointmentsRecord.Status = appointmentSource.Status;
								appointmentsRecord.Label = appointmentSource.Label;
								appointmentsRecord.ResourceIds = appointmentSource.ResourceIds;
								appointmentsRecord.ReminderInfo = appointmentSource.ReminderInfo;
								// With recurrence data the count and the rule are stored. A Normal
								// (type 0) record that still has a rule has lost its recurrence,
								// so the rule is cleared and the engine removes the series.
								if (appointmentSource.RecurrenceInfo != null)
								{
									appointmentsRecord.OccurrenceCount = appointment.RecurrenceInfo.OccurrenceCount;
									appointmentsRecord.RecurrenceInfo = appointmentSource.RecurrenceInfo;
								}
								else if (appointmentsRecord.Type == 0 && appointmentsRecord.RecurrenceInfo != null)
								{
									appointmentsRecord.OccurrenceCount = 0;
									appointmentsRecord.RecurrenceInfo = null;
									base.moAMEngine.RemoveAppointmentSeries(appointmentsRecord.ID);
								}
								appointmentsRecord.Participants = appointmentSource.PARTICIPANTS;
								appointmentsRecord.ParticipantLogins = appointmentSource.PARTICIPANTLOGINS;
								appointmentsRecord.ModifiedBy = base.moAMEngine.CurrentWinUser;
								base.moAMEngine.DAOUpdateAppointments(new List<AppointmentsRecord> { appointmentsRecord });
								// A deleted occurrence also deletes its base series, and the
								// engine is asked to create a new base.
								if (appointment.Type == AppointmentType.DeletedOccurrence)
								{
									base.moAMEngine.DeleteAppointmentSeries(appointmentsRecord.RecurrenceBaseID, pbCreateNewBase: true);
								}
							}
						}
					}
				}
			}
			catch (Exception exception)
			{
				if (exception.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("moSchedulerDataStorage_AppointmentsChanged:  {0}", exception.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, exception.Message);
				}
				else
				{
					moLogger.Error(exception, "moSchedulerDataStorage_AppointmentsChanged: {0}", exception);
					moFrmMain.HandleException(moFrmMain, exception);
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Restores the splitter position stored under the control's Name, using the current
		/// position as the default when nothing is stored.
		/// </summary>
		internal void RestoreSplitterPosition(SplitContainerControl poSCC)
		{
			Logging.TraceEnterMethods(this, "");
			poSCC.SplitterPosition = (int)base.moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(poSCC.Name, poSCC.SplitterPosition);
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Stores the splitter position under the control's Name, the key RestoreSplitterPosition
		/// reads.
		/// </summary>
		internal void SaveSplitterPosition(SplitContainerControl poSCC)
		{
			Logging.TraceEnterMethods(this, "");
			base.moAMEngine.AppHandler.DynamicSettings.SetNumericValue(poSCC.Name, poSCC.SplitterPosition);
			Logging.TraceLeaveMethods(this, "");
		}

		private void moCICreateApt_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				CreateAppointment();
			}
			catch (Exception exception)
			{
				moLogger.Error("moCICreateApt_Click: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Builds a new appointment over the selected interval with a reminder switched on, and
		/// asks the scheduler for its edit form. Because mbCreateAptFlag is set,
		/// EditAppointmentFormShowing opens the create dialog. A selection from 00:00 to the next
		/// 00:00 is exactly one day, so AllDay stays false.
		/// </summary>
		private void CreateAppointment()
		{
			Logging.TraceEnterMethods(this, "");
			mbCreateAptFlag = true;
			Appointment loApt = moSchedulerDataStorage.Appointments.CreateAppointment(AppointmentType.Normal);
			loApt.Start = moScheduler.SelectedInterval.Start;
			loApt.End = moScheduler.SelectedInterval.End;
			if (moScheduler.SelectedInterval.End > moScheduler.SelectedInterval.Start.AddDays(1.0))
			{
				loApt.End = moScheduler.SelectedInterval.End;
			}
			// A selection longer than one day keeps its end, which is already exclusive, and is
			// marked all-day. For example, selecting 3 to 5 March gives an End of 6 March and AllDay true.
			loApt.AllDay = (loApt.End - loApt.Start).TotalDays > 1.0;
			loApt.CreateNewReminder();
			loApt.HasReminder = true;
			moScheduler.ShowEditAppointmentForm(loApt, openRecurrenceForm: false);
			Logging.TraceLeaveMethods(this, "");
		}

		private void moCIEdit_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				// An item without DBID is taken to be an assessment; holidays never reach here
				// because the menu is hidden for them.
				if (moScheduler.SelectedAppointments[0].CustomFields["DBID"] == null)
				{
					EditAssessment();
				}
				else
				{
					EditAppointment();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moCIEdit_Click: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Reads the appointment's record first. If the record is gone, the user is told, the form
		/// is suppressed and the appointment is deleted without a question. A normal appointment
		/// opens the edit form. A recurring one first asks whether to edit the occurrence (index 0)
		/// or the series pattern. Afterwards the gate is closed, so the next form request that
		/// reaches EditAppointmentFormShowing is swallowed once.
		/// </summary>
		private void EditAppointment()
		{
			Logging.TraceEnterMethods(this, "");
			Appointment appointment = moScheduler.SelectedAppointments[0];
			if (base.moAMEngine.DAOReadAppointment(Guid.Parse(appointment.CustomFields["DBID"].ToString())) == null)
			{
				moFrmMain.InfoMsgDialog(moFrmMain, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AppointmentIsDeleted, appointment.Subject));
				mbShowEditForm = false;
				DeleteAppointment(pbShowDeleteQuestion: false);
				return;
			}
			// Opened before ShowEditAppointmentForm, whose form request is handled by
			// EditAppointmentFormShowing and must not be swallowed.
			mbShowEditForm = true;
			if (appointment.Type == AppointmentType.Normal)
			{
				moScheduler.ShowEditAppointmentForm(appointment, openRecurrenceForm: false);
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;
				frmEditRecurringAppointment frmEditRecurringAppointment = new frmEditRecurringAppointment();
				if (frmEditRecurringAppointment.ShowDialog(base.moAMEngine, moFrmMain, Guid.Parse(appointment.CustomFields["DBID"].ToString())) != DialogResult.Cancel)
				{
					if (frmEditRecurringAppointment.rg.SelectedIndex == 0)
					{
						moScheduler.ShowEditAppointmentForm(appointment, openRecurrenceForm: false);
					}
					else
					{
						moScheduler.ShowEditAppointmentForm(appointment.RecurrencePattern);
					}
				}
			}
			mbShowEditForm = false;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Routes the menu's delete to DeleteAssessment or DeleteAppointment, depending on whether
		/// the first selected item carries an assessment.
		/// </summary>
		private void moCIDelete_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moScheduler.SelectedAppointments[0].CustomFields["ASSESSMENT"] != null)
				{
					DeleteAssessment();
				}
				else
				{
					DeleteAppointment();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moCIDelete_Click: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Refreshes the appointment's lock, then deletes. A normal appointment is deleted after
		/// confirmation, and the storage's delete handler removes its record. For a recurring one
		/// without a question the whole series goes. With the dialog, index 0 deletes only this
		/// occurrence and any other choice deletes the series.
		/// </summary>
		private void DeleteAppointment(bool pbShowDeleteQuestion = true)
		{
			Logging.TraceEnterMethods(this, "");
			Appointment appointment = moScheduler.SelectedAppointments[0];
			base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, Guid.Parse(appointment.CustomFields["DBID"].ToString()), moFrmMain.RecordLockDuration);
			if (appointment.Type == AppointmentType.Normal)
			{
				if (!pbShowDeleteQuestion || DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedAppointmentYN, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.Yes)
				{
					moScheduler.SelectedAppointments[0].Delete();
				}
			}
			else
			{
				bool deleteSeries = false;
				if (!pbShowDeleteQuestion)
				{
					deleteSeries = true;
				}
				else
				{
					Cursor.Current = Cursors.WaitCursor;
					frmDeleteRecurringAppointment frmDeleteRecurringAppointment = new frmDeleteRecurringAppointment();
					if (frmDeleteRecurringAppointment.ShowDialog(base.moAMEngine, moFrmMain, Guid.Parse(appointment.CustomFields["DBID"].ToString())) != DialogResult.Cancel)
					{
						if (frmDeleteRecurringAppointment.rg.SelectedIndex == 0)
						{
							moScheduler.SelectedAppointments[0].Delete();
						}
						else
						{
							deleteSeries = true;
						}
					}
				}
				if (deleteSeries)
				{
					// For an occurrence the series is reached through its pattern; the engine
					// deletes the series by the pattern's DBID and then the pattern leaves the
					// calendar.
					Appointment seriesAppointment = moScheduler.SelectedAppointments[0];
					if (moScheduler.SelectedAppointments[0].IsOccurrence && moScheduler.SelectedAppointments[0].RecurrencePattern != null)
					{
						seriesAppointment = moScheduler.SelectedAppointments[0].RecurrencePattern;
					}
					base.moAMEngine.DeleteAppointmentSeries(Guid.Parse(seriesAppointment.CustomFields["DBID"].ToString()), pbCreateNewBase: false);
					seriesAppointment.Delete();
				}
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Picks a flyout by kind: assessment, holiday, or user appointment. A user appointment
		/// gets an all-day or timed variant, each with or without a participants section depending
		/// on whether DBPARTICIPANTS is blank.
		/// </summary>
		private void moScheduler_AppointmentFlyoutShowing(object sender, AppointmentFlyoutShowingEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.FlyoutData.Appointment.CustomFields["ASSESSMENT"] != null)
				{
					e.Control = new AssessmentFlyout(e.FlyoutData);
				}
				else if (e.FlyoutData.Appointment.CustomFields["HOLIDAY"] != null)
				{
					e.Control = new HolidayFlyout(e.FlyoutData);
				}
				else if (e.FlyoutData.Appointment.CustomFields["DBID"] != null)
				{
					if (e.FlyoutData.Appointment.AllDay)
					{
						if (string.IsNullOrWhiteSpace(e.FlyoutData.Appointment.CustomFields["DBPARTICIPANTS"].ToString()))
						{
							e.Control = new UserAllDayAppointmentFlyout(e.FlyoutData);
						}
						else
						{
							e.Control = new UserAllDayAppointmentFlyoutWithParticipants(e.FlyoutData);
						}
					}
					else if (string.IsNullOrWhiteSpace(e.FlyoutData.Appointment.CustomFields["DBPARTICIPANTS"].ToString()))
					{
						e.Control = new UserAppointmentFlyout(e.FlyoutData);
					}
					else
					{
						e.Control = new UserAppointmentFlyoutWithParticipants(e.FlyoutData);
					}
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_AppointmentFlyoutShowing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Replaces the scheduler's reminder window with the wrapper form. The notifications are
		/// copied; if there are any, the form's inherited controls are found by name, restyled and
		/// moved into header and footer panels, and then shown through OnReminderAlert. Handled is
		/// set in finally, so the built-in window never opens, even with no notifications or after
		/// an error.
		/// </summary>
		private void moScheduler_RemindersFormShowing(object sender, RemindersFormEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				ReminderAlertNotificationCollection reminderAlertNotificationCollection = new ReminderAlertNotificationCollection();
				foreach (ReminderAlertNotification alertNotification in e.AlertNotifications)
				{
					reminderAlertNotificationCollection.Add(alertNotification);
				}
				if (reminderAlertNotificationCollection.Count > 0)
				{
					// Counted before the form exists; the wrapper's Dispose decrements it, which
					// keeps reloads blocked while the form is open.
					miReminderFormsCount++;
					moLegacyRemindersForm = new LegacyRemindersFormWrapper((SchedulerControl)sender, base.moAMEngine, this);
					moLegacyRemindersForm.Appearance.BackColor = Color.White;
					moLegacyRemindersForm.Appearance.Options.UseBackColor = true;
					moLegacyRemindersForm.Font = moStandardFont;
					moLegacyRemindersForm.FormBorderStyle = FormBorderStyle.FixedSingle;
					moLegacyRemindersForm.StartPosition = FormStartPosition.CenterScreen;
					moLegacyRemindersForm.Size = new Size(509, 294);
					moLegacyRemindersForm.Icon = base.moAMEngine.AppHandler.IconHandler.GetIcon("application");
					moLegacyRemindersForm.Text = base.moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_AppointmentReminder;
					moLegacyRemindersForm.MaximizeBox = false;
					// The names "loPClblItem" and "lblItem" are looked up again by the wrapper's
					// UpdateCaptions, so they must not change.
					PanelControl panelControl = new PanelControl
					{
						Name = "loPClblItem",
						Size = new Size(507, 36),
						Dock = DockStyle.Top
					};
					LabelControl labelControl = new LabelControl
					{
						Font = new Font("Microsoft Sans Serif", 11.25f, FontStyle.Regular),
						ImageAlignToText = ImageAlignToText.LeftCenter,
						IndentBetweenImageAndText = 5,
						Location = new Point(3, 0),
						Name = "lblItem",
						Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reminders
					};
					labelControl.ImageOptions.Alignment = ContentAlignment.MiddleLeft;
					labelControl.ImageOptions.Image = base.moAMEngine.AppHandler.IconHandler.GetImage("reminder", PritaNex.IconHandler.ImageSizes.Size24x24);
					panelControl.Controls.Add(labelControl);
					moLegacyRemindersForm.Controls.Add(panelControl);
					moLegacyRemindersForm.Controls["lblSubject"].Location = new Point(11, 42);
					moLegacyRemindersForm.Controls["lblSubject"].Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold);
					moLegacyRemindersForm.Controls["lblStart"].Location = new Point(11, 66);
					moLegacyRemindersForm.Controls["lblStart"].Font = moStandardFont;
					Control control = moLegacyRemindersForm.Controls["lbItems"];
					control.Location = new Point(11, 85);
					control.Font = moStandardFont;
					control.Size = new Size(484, 100);
					moLegacyRemindersForm.Controls["btnOpenItem"].Visible = false;
					moLegacyRemindersForm.Controls["btnOpenItem"].Location = new Point(402, 197);
					moLegacyRemindersForm.Controls["btnOpenItem"].Font = moStandardFont;
					moLegacyRemindersForm.Controls["btnOpenItem"].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_OpenUC;
					moLegacyRemindersForm.Controls["lblSnooze"].Location = new Point(11, 197);
					moLegacyRemindersForm.Controls["lblSnooze"].Font = moStandardFont;
					moLegacyRemindersForm.Controls["lblSnooze"].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SnoozeLabel + ":";
					moLegacyRemindersForm.Controls["cbSnooze"].Location = new Point(11, 215);
					moLegacyRemindersForm.Controls["cbSnooze"].Size = new Size(322, 20);
					moLegacyRemindersForm.Controls["cbSnooze"].Font = moStandardFont;
					moLegacyRemindersForm.Controls["btnSnooze"].Location = new Point(355, 213);
					moLegacyRemindersForm.Controls["btnSnooze"].Size = new Size(140, 23);
					moLegacyRemindersForm.Controls["btnSnooze"].Font = moStandardFont;
					moLegacyRemindersForm.Controls["btnSnooze"].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RemindAgain;
					PanelControl panelControl2 = new PanelControl
					{
						Size = new Size(507, 37),
						Dock = DockStyle.Bottom,
						BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
					};
					PanelControl panelControl3 = new PanelControl
					{
						Dock = DockStyle.Fill,
						BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
						BackColor = Color.White
					};
					panelControl2.Controls.Add(panelControl3);
					// Adding the dismiss buttons to the inner panel moves them out of the form's
					// own controls; they are then docked right inside the footer.
					panelControl3.Controls.Add(moLegacyRemindersForm.Controls["btnDismissAll"]);
					panelControl3.Controls.Add(moLegacyRemindersForm.Controls["btnDismiss"]);
					SimpleButton control2 = (SimpleButton)panelControl3.Controls["btnDismissAll"];
					control2.DialogResult = DialogResult.Cancel;
					control2.Font = moStandardFont;
					control2.Dock = DockStyle.Right;
					control2.Location = new Point(353, 0);
					control2.Size = new Size(75, 33);
					control2.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_CloseAll;
					SimpleButton control3 = (SimpleButton)panelControl3.Controls["btnDismiss"];
					control3.DialogResult = DialogResult.Cancel;
					control3.Font = moStandardFont;
					control3.Dock = DockStyle.Right;
					control3.Location = new Point(428, 0);
					control3.Size = new Size(75, 33);
					control3.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;
					moLegacyRemindersForm.Controls.Add(panelControl2);
					moLegacyRemindersForm.OnReminderAlert(new ReminderEventArgs(reminderAlertNotificationCollection));
				}
			}
			catch (Exception exception)
			{
				moLogger.Error("moScheduler_RemindersFormShowing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			finally
			{
				e.Handled = true;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Outside the year view a year scale is added. The month view's second scale shows full
		/// month names through the "MMMM" format, which assumes at least two scales are present.
		/// </summary>
		private void moScheduler_RangeControlAutoAdjusting(object sender, RangeControlAdjustEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			SchedulerControl schedulerControl = (SchedulerControl)sender;
			if (schedulerControl.ActiveView.Type != SchedulerViewType.Year)
			{
				if (schedulerControl.ActiveView.Type == SchedulerViewType.Month)
				{
					e.Scales[1].DisplayFormat = "MMMM";
				}
				e.Scales.Add(new TimeScaleYear());
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Marking the event handled keeps the scheduler's default navigation from running when a
		/// "more" button is clicked.
		/// </summary>
		private void moScheduler_MoreButtonClicked(object sender, MoreButtonClickedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// Only the scale whose display name equals the literal gets a week number added to its
		/// caption. The invariant calendar counts from the week holding 1 January, with weeks
		/// starting on Sunday, regardless of the Monday first day set for the views. In a year
		/// where 1 January is a Saturday, 2 January is in week 2.
		/// </summary>
		private void moScheduler_CustomDrawDayHeader(object sender, CustomDrawObjectEventArgs e)
		{
			if (e.ObjectInfo is TimeScaleHeader timeScaleHeader && timeScaleHeader.Scale.DisplayName == "Woche")
			{
				int weekOfYear = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(timeScaleHeader.Interval.Start, CalendarWeekRule.FirstDay, DayOfWeek.Sunday);
				timeScaleHeader.Caption = string.Format("{0} {1}", timeScaleHeader.Scale.DisplayName, weekOfYear);
			}
		}

		/// <summary>
		/// A deletion started with the Delete key is cancelled and sent through DeleteAppointment,
		/// which adds the lock, the question and series handling. The Delete() that
		/// DeleteAppointment issues then arrives with the flag consumed and proceeds.
		/// </summary>
		private void moSchedulerDataStorage_AppointmentDeleting(object sender, PersistentObjectCancelEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (ConsumeDeleteKey())
				{
					e.Cancel = true;
					DeleteAppointment();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error(exception, "moSchedulerDataStorage_AppointmentDeleting: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Same routing for recurring appointments: Handled suppresses the scheduler's own series
		/// dialog when the Delete key started the deletion.
		/// </summary>
		private void moScheduler_DeleteRecurrentAppointmentFormShowing(object sender, DeleteRecurrentAppointmentFormEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (ConsumeDeleteKey())
				{
					e.Handled = true;
					DeleteAppointment();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error(exception, "moScheduler_DeleteRecurrentAppointmentFormShowing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void moScheduler_EditRecurrentAppointmentFormShowing(object sender, EditRecurrentAppointmentFormEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Locks the appointment for the lifetime of the in-place editor, with the timer keeping
		/// the lock alive. Commit and rollback both call the same handler, which releases the lock.
		/// AllowInplaceEditor admits only appointments with DBID, so the ID parsed here exists.
		/// </summary>
		private void moScheduler_InplaceEditorShowing(object sender, InplaceEditorEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				moAppointmentID = Guid.Parse(e.Appointment.CustomFields["DBID"].ToString());
				base.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, moAppointmentID, moFrmMain.RecordLockDuration);
				meCurrentLockType = meLockType.APPOINTMENT;
				moLockTimer = new Timer
				{
					Interval = moFrmMain.RecordLockTimerInterval
				};
				moLockTimer.Start();
				e.InplaceEditorEx.CommitChanges += InplaceEditor_CommitChanges;
				e.InplaceEditorEx.RollbackChanges += InplaceEditor_CommitChanges;
			}
			catch (Exception exception)
			{
				moLogger.Error(exception, "moScheduler_InplaceEditorShowing: {0}", exception);
				moFrmMain.HandleException(moFrmMain, exception);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void InplaceEditor_CommitChanges(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			UnlockRecordAndKillTimer();
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Scans all open forms; the first custom appointment form with this ID is brought to the
		/// front before true is returned.
		/// </summary>
		private bool frmCustomAppointmentIsOpen(Guid poAppointmentDBID)
		{
			Logging.TraceEnterMethods(this, "");
			foreach (Form openForm in System.Windows.Forms.Application.OpenForms)
			{
				if (openForm is frmCustomAppointment && ((frmCustomAppointment)openForm).AppointmentID == poAppointmentDBID)
				{
					openForm.Activate();
					return true;
				}
			}
			Logging.TraceLeaveMethods(this, "");
			return false;
		}

		/// <summary>
		/// Row type bound as the label data source; the label mappings in
		/// SetUpDatastoreAppointmentLabels name its properties.
		/// </summary>
		private class LabelSource
		{
			internal Guid ID { get; set; }

			internal int ListIndex { get; set; }

			internal int Labelkey { get; set; }

			internal bool ShowInListBox { get; set; }

			internal string Name { get; set; }

			internal int SystemColor { get; set; }

			internal int UserColor { get; set; }

			internal DateTime ModifyDate { get; set; }

			internal string ModifiedBy { get; set; }
		}

		/// <summary>
		/// Row type behind each user appointment. Its property names are the mapping names set in
		/// SetupControl, with ID, PARTICIPANTS and PARTICIPANTLOGINS reached through the DBID,
		/// DBPARTICIPANTS and DBPARTICIPANTLOGINS custom fields.
		/// </summary>
		private class AppointmentSource
		{
			internal Guid ID { get; set; }

			internal DateTime Start { get; set; }

			internal DateTime End { get; set; }

			internal string Subject { get; set; }

			internal int Status { get; set; }

			internal string Description { get; set; }

			internal int Label { get; set; }

			internal string Location { get; set; }

			internal bool AllDay { get; set; }

			internal int Type { get; set; }

			internal string RecurrenceInfo { get; set; }

			internal string ReminderInfo { get; set; }

			internal string ResourceIds { get; set; }

			internal string PARTICIPANTS { get; set; }

			internal string PARTICIPANTLOGINS { get; set; }
		}

		/// <summary>
		/// Reminder form subclass. It keeps a reference to the controller so that Dispose can
		/// decrement miReminderFormsCount, and it overrides the caption text, the list items and
		/// the border painting.
		/// </summary>
		public class LegacyRemindersFormWrapper : LegacyRemindersForm
		{
			private readonly AMEngine.Engine moAMEngine;

			private readonly ScheduleAssessmentController moScheduleAssessmentController;

			public LegacyRemindersFormWrapper(SchedulerControl poSC, AMEngine.Engine poAMEngine, ScheduleAssessmentController poSAC)
				: base(poSC)
			{
				moAMEngine = poAMEngine;
				moScheduleAssessmentController = poSAC;
				// A single image at index 0; every list item added in InsertRemindersItems uses
				// it.
				ImageList loImageList = new ImageList();
				loImageList.Images.Add(moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_day"));
				lbItems.ImageList = loImageList;
			}

			protected override void Dispose(bool disposing)
			{
				moScheduleAssessmentController.miReminderFormsCount--;
				base.Dispose(disposing);
			}

			/// <summary>
			/// The header shows the item count with the singular or plural label; with three items
			/// it reads "3" followed by the plural label. One selected item shows its subject and
			/// start, using the past or future text depending on whether the start has passed.
			/// Several selected items clear the subject and show the library's localized count
			/// text.
			/// </summary>
			protected override void UpdateCaptions()
			{
				int count = lbItems.Items.Count;
				if (count > 0)
				{
					string itemText = count == 1 ? PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reminder : PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reminders;
					Controls["loPClblItem"].Controls["lblItem"].Text = string.Format("{0} {1}", count, itemText);
				}
				List<ReminderItem> selectedItems = GetSelectedReminderItems();
				count = selectedItems.Count;
				if (count <= 0)
				{
					return;
				}
				if (count == 1)
				{
					ReminderItem reminderItem = selectedItems[0];
					Reminder reminder = reminderItem.Reminder;
					lblSubject.Text = reminder.Subject;
					DateTime start = ToClientTime(reminderItem.ActualAppointment.Start);
					string format = start < DateTime.Now
						? PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_Reminder_BeginPast
						: PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_Reminder_BeginFuture;
					// The weekday name uses the current culture; date and time use fixed
					// dd.MM.yyyy and HH:mm patterns.
					lblStart.Text = string.Format(format, start.ToString("dddd"), start.ToString("dd.MM.yyyy"), start.ToString("HH:mm"));
					return;
				}
				lblSubject.Text = string.Empty;
				lblStart.Text = string.Format(DevExpress.XtraScheduler.Localization.SchedulerLocalizer.GetString(DevExpress.XtraScheduler.Localization.SchedulerStringId.Caption_NAppointmentsAreSelected), count);
			}

			/// <summary>
			/// Builds one list entry for each notification: it marks the notification handled,
			/// subscribes its reminder's events, and writes the time to the start, with one prefix
			/// for a past start and another for a future one. Selection-change events are off while
			/// the items are added and are restored in finally.
			/// </summary>
			protected override void InsertRemindersItems(ReminderAlertNotificationCollection alertNotifications)
			{
				int count = alertNotifications.Count;
				if (count <= 0)
				{
					return;
				}
				UnsubscribeSelectionChanged();
				try
				{
					lbItems.SuspendLayout();
					try
					{
						ImageListBoxItemCollection items = lbItems.Items;
						for (int i = 0; i < count; i++)
						{
							ReminderAlertNotification notification = alertNotifications[i];
							notification.Handled = true;
							Reminder reminder = notification.Reminder;
							SubscribeReminderEvents(reminder);
							TimeSpan timeUntilStart = reminder.Appointment.Start - DateTime.Now;
							string itemText;
							if (timeUntilStart.Ticks < 0L)
							{
								// For a start that has passed, the span is made positive, so the
								// same arithmetic serves both directions.
								timeUntilStart = new TimeSpan(Math.Abs(timeUntilStart.Ticks));
								itemText = ": vor ";
							}
							else
							{
								itemText = ": in ";
							}
							int days = timeUntilStart.Days;
							int hours = timeUntilStart.Hours;
							// The hours beyond whole days, with two decimals in the current
							// culture. For 1 day 5 h 30 min, days is 1 and this gives "5.50" (or
							// "5,50"), so the days-and-hours text is used.
							string totalHours = timeUntilStart.Subtract(new TimeSpan(days, 0, 0, 0)).TotalHours.ToString("0.00");
							int minutes = timeUntilStart.Minutes;
							// The minutes beyond whole days and hours: for 2 h 15 min, hours is 2
							// and this gives "15". Under an hour only the minutes are shown, such
							// as "45" followed by the minutes label.
							string totalMinutes = timeUntilStart.Subtract(new TimeSpan(days, hours, 0, 0)).TotalMinutes.ToString("0");
							if (days > 0)
							{
								itemText += string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T2_Reminder_DaysAndHoursUntilApt, days.ToString(), totalHours);
							}
							else if (hours > 0)
							{
								itemText += string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T2_Reminder_HoursAndMinutesUntilApt, hours.ToString(), totalMinutes);
							}
							else
							{
								itemText = itemText + minutes.ToString() + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Minutes2;
							}
							itemText = "  " + reminder.Appointment.Subject + itemText;
							items.Add(new ImageListBoxItem(CreateReminderItem(reminder, notification.ActualAppointment), itemText, 0));
						}
						// The last item added is selected; count was checked to be above zero, so
						// the list is not empty.
						lbItems.SelectedItem = items[items.Count - 1];
					}
					finally
					{
						lbItems.ResumeLayout();
					}
				}
				finally
				{
					SubscribeSelectionChanged();
				}
			}

			/// <summary>
			/// The custom painter fills the caption area with white, matching the form's white
			/// background.
			/// </summary>
			protected override DevExpress.Skins.XtraForm.FormPainter CreateFormBorderPainter()
			{
				return new MyFormPainter(this, DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel);
			}

			/// <summary>
			/// Calls the protected factory from outside; the painter it creates is not kept.
			/// </summary>
			public void CreateFormBorderPainterWrapper()
			{
				CreateFormBorderPainter();
			}

			private class MyFormPainter : DevExpress.Skins.XtraForm.FormPainter
			{
				public MyFormPainter(Control owner, DevExpress.Skins.ISkinProvider provider)
					: base(owner, provider)
				{
				}

				protected override void DrawBackground(DevExpress.Utils.Drawing.GraphicsCache cache)
				{
					cache.FillRectangle(Color.FromArgb(255, 255, 255), CaptionBounds);
				}
			}
		}

		/// <summary>
		/// Starting at 1 leaves the default 0 for "no lock", which neither switch on
		/// meCurrentLockType handles.
		/// </summary>
		private enum meLockType
		{
			ASSESSMENT = 1,
			APPOINTMENT = 2
		}
	}
}
