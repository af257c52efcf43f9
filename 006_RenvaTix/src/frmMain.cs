/*
 * Holds the state of the main ribbon window: the controllers behind its grids, trees and
 * scheduler, the timers it runs, the child forms it listens to, and option flags and version
 * strings that other classes in the assembly read and set through internal fields. Most references
 * sit behind properties whose setters unhook this form's handlers from the old object and hook
 * them onto the new one, so swapping or clearing a controller, timer or child form moves its
 * events without leaving stale or doubled subscriptions. All those accessors are Synchronized and
 * so share one lock, the form instance. The constructor depends on call order: it wires the
 * timers, runs InitializeComponent, and only then reads dciAssessments and stores the engine.
 */
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using PritaNex;
using RenviVik;
using AMEngine;
using AMEngine.Helper;
using MiveDor;
using CefSharp;
using CefSharp.WinForms;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevExpress.XtraScheduler;
using NLog;

namespace RenvaTix
{
    /// <summary>
    /// Zusammenfassung für frmMain.
    /// </summary>
    public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
    {

        /// <summary>
        /// The engine is stored as given, with no null check, and only after the controls exist;
        /// field initializers such as the Office availability checks and the logger have already
        /// run before this body starts.
        /// </summary>
        public frmMain(AMEngine.Engine poEngine)
        {
            // Assigned through the property so the setter attaches moDetailTimer_Tick; a new Forms
            // timer is disabled by default, so no tick fires until it is enabled.
            moDetailTimer = new System.Windows.Forms.Timer();
            // Passing null through the setter finds no old timer to unhook and hooks nothing, so
            // the refresh and lock timers stay absent, and their tick handlers unattached, until a
            // timer object is assigned.
            moRefreshTimer = null;
            moLockTimer = null;

            //
            // Erforderlich für die Windows Form-Designerunterstützung
            //
            this.InitializeComponent();
            // Read only after InitializeComponent, because before that call the field still holds
            // its default null; the assessments container is therefore the view marked active when
            // the form starts.
            moActiveContainerView = dciAssessments;
            moAMEngine = poEngine;

        }

        /// <summary>
        /// Readonly, so only the constructor can set it and the form keeps the same engine
        /// reference for its whole life.
        /// </summary>
        private readonly AMEngine.Engine moAMEngine;

        #region Eigenschaften

        private RenvaTix.GUIControllers.GridUserController _moGridUserCtl;

        /// <summary>
        /// Swapping the controller moves the UserNameChanged subscription: the old controller is
        /// unhooked before the new one is hooked, so only the controller currently held reports
        /// name changes to this form, and assigning the same controller twice still leaves one
        /// subscription.
        /// </summary>
        private RenvaTix.GUIControllers.GridUserController moGridUserCtl
        {
            // Synchronized on an instance accessor locks on the form object itself, so this getter
            // and every other Synchronized accessor in the class exclude one another across
            // threads while one of them runs.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moGridUserCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // The null check lets the first assignment, when no controller is held yet, skip
                // the unhook step.
                if (_moGridUserCtl != null)
                {
                    // Removing with a freshly built delegate works because delegates compare equal
                    // when they point at the same target object and method.
                    _moGridUserCtl.UserNameChanged -= new RenvaTix.GUIControllers.GridUserController.UserNameChangedEventHandler(moGridUserCtl_UserNameChanged);
                }

                _moGridUserCtl = value;
                if (_moGridUserCtl != null)
                {
                    // Hooked only after the backing field holds the new controller, so the handler
                    // runs against the controller now stored.
                    _moGridUserCtl.UserNameChanged += new RenvaTix.GUIControllers.GridUserController.UserNameChangedEventHandler(moGridUserCtl_UserNameChanged);
                }
            }
        }

        private RenvaTix.GUIControllers.GridUserGroupController _moGridUsergroupCtl;

        /// <summary>
        /// Plain store with no event wiring; replacing this controller changes no subscriptions on
        /// the form.
        /// </summary>
        private RenvaTix.GUIControllers.GridUserGroupController moGridUsergroupCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moGridUsergroupCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _moGridUsergroupCtl = value;
            }
        }

        private RenvaTix.GUIControllers.GridTemplateController _moGridTemplateCtl;

        /// <summary>
        /// Public virtual, unlike most of its neighbours, so code outside the assembly can read or
        /// replace it and a subclass can override it; the setter only stores the value.
        /// </summary>
        public virtual RenvaTix.GUIControllers.GridTemplateController moGridTemplateCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moGridTemplateCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _moGridTemplateCtl = value;
            }
        }

        private RenvaTix.GUIControllers.GridAssessmentController _moGridAssessmentCtl;

        /// <summary>
        /// This grid controller and the schedule controller below feed their view-switch events and
        /// BuildFinalReport into the same form handlers, so a list, month, timeline, year or report
        /// request reaches one place whichever assessment view raised it.
        /// </summary>
        private RenvaTix.GUIControllers.GridAssessmentController moGridAssessmentCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moGridAssessmentCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // Seven handlers come off the old controller here and the same seven go onto the
                // new one below; keeping the two blocks matched is what stops a replaced
                // controller from still calling into this form.
                if (_moGridAssessmentCtl != null)
                {
                    _moGridAssessmentCtl.AssessmentsReloaded -= new RenvaTix.GUIControllers.GridAssessmentController.AssessmentsReloadedEventHandler(moGridAssessmentCtl_AssessmentsReloaded);
                    _moGridAssessmentCtl.AssessmentDeleted -= new RenvaTix.GUIControllers.GridAssessmentController.AssessmentDeletedEventHandler(moGridAssessmentCtl_AssessmentDeleted);
                    _moGridAssessmentCtl.ShowAsListViewClick -= new RenvaTix.GUIControllers.GridAssessmentController.ShowAsListViewClickEventHandler(ShowAsListViewClick);
                    _moGridAssessmentCtl.ShowAsMonthViewClick -= new RenvaTix.GUIControllers.GridAssessmentController.ShowAsMonthViewClickEventHandler(ShowAsMonthViewClick);
                    _moGridAssessmentCtl.ShowAsTimelineViewClick -= new RenvaTix.GUIControllers.GridAssessmentController.ShowAsTimelineViewClickEventHandler(ShowAsTimelineViewClick);
                    _moGridAssessmentCtl.ShowAsYearViewClick -= new RenvaTix.GUIControllers.GridAssessmentController.ShowAsYearViewClickEventHandler(ShowAsYearViewClick);
                    _moGridAssessmentCtl.BuildFinalReport -= new RenvaTix.GUIControllers.GridAssessmentController.BuildFinalReportEventHandler(BuildFinalReportEvent);
                }

                _moGridAssessmentCtl = value;
                // Assigning null detaches everything above and attaches nothing, leaving the form
                // with no grid assessment events.
                if (_moGridAssessmentCtl != null)
                {
                    _moGridAssessmentCtl.AssessmentsReloaded += new RenvaTix.GUIControllers.GridAssessmentController.AssessmentsReloadedEventHandler(moGridAssessmentCtl_AssessmentsReloaded);
                    _moGridAssessmentCtl.AssessmentDeleted += new RenvaTix.GUIControllers.GridAssessmentController.AssessmentDeletedEventHandler(moGridAssessmentCtl_AssessmentDeleted);
                    _moGridAssessmentCtl.ShowAsListViewClick += new RenvaTix.GUIControllers.GridAssessmentController.ShowAsListViewClickEventHandler(ShowAsListViewClick);
                    _moGridAssessmentCtl.ShowAsMonthViewClick += new RenvaTix.GUIControllers.GridAssessmentController.ShowAsMonthViewClickEventHandler(ShowAsMonthViewClick);
                    _moGridAssessmentCtl.ShowAsTimelineViewClick += new RenvaTix.GUIControllers.GridAssessmentController.ShowAsTimelineViewClickEventHandler(ShowAsTimelineViewClick);
                    _moGridAssessmentCtl.ShowAsYearViewClick += new RenvaTix.GUIControllers.GridAssessmentController.ShowAsYearViewClickEventHandler(ShowAsYearViewClick);
                    _moGridAssessmentCtl.BuildFinalReport += new RenvaTix.GUIControllers.GridAssessmentController.BuildFinalReportEventHandler(BuildFinalReportEvent);
                }
            }
        }

        private RenvaTix.GUIControllers.ScheduleAssessmentController _moScheduleAssessmentCtl;

        /// <summary>
        /// Carries the grid controller's events plus AssessmentSelected and AssessmentUpdated, nine
        /// in all, each removed from the old controller before the same nine are added to the new
        /// one.
        /// </summary>
        private RenvaTix.GUIControllers.ScheduleAssessmentController moScheduleAssessmentCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moScheduleAssessmentCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // As with the grid controller, the unhook block must list exactly the handlers the
                // hook block adds, or the replaced controller keeps delivering selections and
                // updates here.
                if (_moScheduleAssessmentCtl != null)
                {
                    _moScheduleAssessmentCtl.AssessmentSelected -= new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentSelectedEventHandler(moScheduleAssessmentCtl_AssessmentSelected);
                    _moScheduleAssessmentCtl.AssessmentsReloaded -= new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentsReloadedEventHandler(moScheduleAssessmentCtl_AssessmentsReloaded);
                    _moScheduleAssessmentCtl.AssessmentUpdated -= new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentUpdatedEventHandler(moScheduleAssessmentCtl_AssessmentUpdated);
                    _moScheduleAssessmentCtl.AssessmentDeleted -= new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentDeletedEventHandler(moScheduleAssessmentCtl_AssessmentDeleted);
                    _moScheduleAssessmentCtl.ShowAsListViewClick -= new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsListViewClickEventHandler(ShowAsListViewClick);
                    _moScheduleAssessmentCtl.ShowAsMonthViewClick -= new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsMonthViewClickEventHandler(ShowAsMonthViewClick);
                    _moScheduleAssessmentCtl.ShowAsTimelineViewClick -= new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsTimelineViewClickEventHandler(ShowAsTimelineViewClick);
                    _moScheduleAssessmentCtl.ShowAsYearViewClick -= new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsYearViewClickEventHandler(ShowAsYearViewClick);
                    _moScheduleAssessmentCtl.BuildFinalReport -= new RenvaTix.GUIControllers.ScheduleAssessmentController.BuildFinalReportEventHandler(BuildFinalReportEvent);
                }

                _moScheduleAssessmentCtl = value;
                if (_moScheduleAssessmentCtl != null)
                {
                    _moScheduleAssessmentCtl.AssessmentSelected += new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentSelectedEventHandler(moScheduleAssessmentCtl_AssessmentSelected);
                    _moScheduleAssessmentCtl.AssessmentsReloaded += new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentsReloadedEventHandler(moScheduleAssessmentCtl_AssessmentsReloaded);
                    _moScheduleAssessmentCtl.AssessmentUpdated += new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentUpdatedEventHandler(moScheduleAssessmentCtl_AssessmentUpdated);
                    _moScheduleAssessmentCtl.AssessmentDeleted += new RenvaTix.GUIControllers.ScheduleAssessmentController.AssessmentDeletedEventHandler(moScheduleAssessmentCtl_AssessmentDeleted);
                    _moScheduleAssessmentCtl.ShowAsListViewClick += new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsListViewClickEventHandler(ShowAsListViewClick);
                    _moScheduleAssessmentCtl.ShowAsMonthViewClick += new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsMonthViewClickEventHandler(ShowAsMonthViewClick);
                    _moScheduleAssessmentCtl.ShowAsTimelineViewClick += new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsTimelineViewClickEventHandler(ShowAsTimelineViewClick);
                    _moScheduleAssessmentCtl.ShowAsYearViewClick += new RenvaTix.GUIControllers.ScheduleAssessmentController.ShowAsYearViewClickEventHandler(ShowAsYearViewClick);
                    _moScheduleAssessmentCtl.BuildFinalReport += new RenvaTix.GUIControllers.ScheduleAssessmentController.BuildFinalReportEventHandler(BuildFinalReportEvent);
                }
            }
        }

        private CefSharp.WinForms.ChromiumWebBrowser _moBrowser;

        /// <summary>
        /// Holds a CefSharp ChromiumWebBrowser; the setter neither creates, hosts nor disposes the
        /// control and attaches no browser events.
        /// </summary>
        private CefSharp.WinForms.ChromiumWebBrowser moBrowser
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moBrowser;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _moBrowser = value;
            }
        }

        private RenvaTix.GUIControllers.TreeSubjectController _moTreeSubjectCtl;

        /// <summary>
        /// Public virtual like the template controller; swapping it moves the SubjectEdited
        /// subscription so only the tree controller currently held reports edits.
        /// </summary>
        public virtual RenvaTix.GUIControllers.TreeSubjectController moTreeSubjectCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moTreeSubjectCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moTreeSubjectCtl != null)
                {
                    _moTreeSubjectCtl.SubjectEdited -= new RenvaTix.GUIControllers.TreeSubjectController.SubjectEditedEventHandler(moTreeSubjectCtl_SubjectEdited);
                }

                _moTreeSubjectCtl = value;
                if (_moTreeSubjectCtl != null)
                {
                    _moTreeSubjectCtl.SubjectEdited += new RenvaTix.GUIControllers.TreeSubjectController.SubjectEditedEventHandler(moTreeSubjectCtl_SubjectEdited);
                }
            }
        }

        private RenvaTix.GUIControllers.TreeDatasetController _moTreeDatasetCtl;

        /// <summary>
        /// Public virtual with a plain store, so replacing the dataset tree controller changes no
        /// event wiring on the form.
        /// </summary>
        public virtual RenvaTix.GUIControllers.TreeDatasetController moTreeDatasetCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moTreeDatasetCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _moTreeDatasetCtl = value;
            }
        }

        private RenvaTix.GUIControllers.TreeArchiveController _moTreeArchivesCtl;

        /// <summary>
        /// Private plain store; the archive tree controller raises nothing this form listens to
        /// through the setter.
        /// </summary>
        private RenvaTix.GUIControllers.TreeArchiveController moTreeArchivesCtl
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moTreeArchivesCtl;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _moTreeArchivesCtl = value;
            }
        }

        private System.Windows.Forms.Timer _moDetailTimer;

        /// <summary>
        /// Ticks reach moDetailTimer_Tick only while this property holds the timer; on a swap the
        /// handler moves to the new timer, and the replaced timer is neither stopped nor disposed
        /// by the setter.
        /// </summary>
        private System.Windows.Forms.Timer moDetailTimer
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moDetailTimer;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moDetailTimer != null)
                {
                    _moDetailTimer.Tick -= new EventHandler(moDetailTimer_Tick);
                }
                _moDetailTimer = value;
                if (_moDetailTimer != null)
                {
                    _moDetailTimer.Tick += new EventHandler(moDetailTimer_Tick);
                }
            }
        }
        /// <summary>
        /// Set to dciAssessments in the constructor; unlike the fields around it, it has no
        /// property wrapper, so reads and writes take no lock.
        /// </summary>
        private DevComponents.DotNetBar.DockContainerItem moActiveContainerView;

        private System.Windows.Forms.Timer _moRefreshTimer;

        /// <summary>
        /// Public virtual and null after construction; assigning a timer here is what attaches
        /// moRefreshTimer_Tick, and assigning null again detaches it.
        /// </summary>
        public virtual System.Windows.Forms.Timer moRefreshTimer
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moRefreshTimer;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moRefreshTimer != null)
                {
                    _moRefreshTimer.Tick -= new EventHandler(moRefreshTimer_Tick);
                }
                _moRefreshTimer = value;
                if (_moRefreshTimer != null)
                {
                    _moRefreshTimer.Tick += new EventHandler(moRefreshTimer_Tick);
                }
            }
        }

        /// <summary>
        /// Internal and mutable, so any class in the assembly can change the starting value of 10.
        /// </summary>
        internal int RecordLockDuration = 10;

        /// <summary>
        /// Named as an interval; a System.Windows.Forms.Timer reads Interval in milliseconds, so if
        /// assigned there 5000 would mean five seconds.
        /// </summary>
        internal int RecordLockTimerInterval = 5000;
        private System.Windows.Forms.Timer _moLockTimer;

        /// <summary>
        /// Null after construction, so moLockTimer_Tick runs only once a timer has been assigned
        /// here and enabled.
        /// </summary>
        private System.Windows.Forms.Timer moLockTimer
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moLockTimer;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick -= new EventHandler(moLockTimer_Tick);
                }
                _moLockTimer = value;
                if (_moLockTimer != null)
                {
                    _moLockTimer.Tick += new EventHandler(moLockTimer_Tick);
                }
            }
        }
        /// <summary>
        /// Starts at Guid.Empty, the all-zero Guid, which equals default(Guid).
        /// </summary>
        private System.Guid moLockedAssessmentID = Guid.Empty;
        internal string ApplicationName = "";
        /// <summary>
        /// These four Show flags each start true and are internal, so any class in the assembly can
        /// flip them without going through a lock.
        /// </summary>
        internal bool ShowCreatedAssessments = true;
        internal bool ShowActivatedAssessments = true;

        internal bool ShowDeactivatedAssessments = true;
        internal bool ShowLockedAssessments = true;

        /// <summary>
        /// Evaluated once per form instance during field initialization, before the constructor
        /// body runs; because a field initializer cannot call instance members, ProgIDIsRegistered
        /// has to be static, and the result stays fixed for the form's lifetime.
        /// </summary>
        internal readonly bool ExcelIsAvailable = ProgIDIsRegistered("Excel.Application");
        internal readonly bool WordIsAvailable = ProgIDIsRegistered("Word.Application");

        /// <summary>
        /// The three version strings start empty and are plain internal fields that other classes
        /// fill in.
        /// </summary>
        internal string aEVersionInstalled = "";
        internal string aSVersionInstalled = "";
        internal string aDBMsSQLVersionInstalled = "";
        /// <summary>
        /// A plain string starting at NONE; == on strings compares ordinally and case-sensitively,
        /// so any check against it must use the exact spelling.
        /// </summary>
        internal string State = "NONE";
        /// <summary>
        /// C# allows casting an integer with no named member to an enum, so this starts at the raw
        /// value -1 rather than the enum default of 0.
        /// </summary>
        internal AMEngine.Helper.Planning.eBL eVacationCode = (AMEngine.Helper.Planning.eBL)(-1);
        private frmMaintenance _moFrmMaintanance;

        /// <summary>
        /// Swapping the maintenance form moves its HideUpdateOverlay subscription; it shares the
        /// HideUpDateOverlays handler with the download center form below, so either child form can
        /// hide the overlays.
        /// </summary>
        private frmMaintenance moFrmMaintanance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moFrmMaintanance;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moFrmMaintanance != null)
                {
                    _moFrmMaintanance.HideUpdateOverlay -= new frmMaintenance.HideUpdateOverlayEventHandler(HideUpDateOverlays);
                }

                _moFrmMaintanance = value;
                if (_moFrmMaintanance != null)
                {
                    _moFrmMaintanance.HideUpdateOverlay += new frmMaintenance.HideUpdateOverlayEventHandler(HideUpDateOverlays);
                }
            }
        }

        private frmDownloadCenter _moFrmDownloadCenter;

        /// <summary>
        /// Same pattern as the maintenance form: the old form is unhooked first, so a replaced
        /// download center no longer reaches HideUpDateOverlays.
        /// </summary>
        private frmDownloadCenter moFrmDownloadCenter
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moFrmDownloadCenter;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_moFrmDownloadCenter != null)
                {
                    _moFrmDownloadCenter.HideUpdateOverlay -= new frmDownloadCenter.HideUpdateOverlayEventHandler(HideUpDateOverlays);
                }

                _moFrmDownloadCenter = value;
                if (_moFrmDownloadCenter != null)
                {
                    _moFrmDownloadCenter.HideUpdateOverlay += new frmDownloadCenter.HideUpdateOverlayEventHandler(HideUpDateOverlays);
                }
            }
        }

        /// <summary>
        /// These four flags start false, the default for bool fields, and are read and written
        /// without any property lock.
        /// </summary>
        private bool mbSgAssessmentsSupressSelectionChanged;
        private bool mbTestServiceProxy;
        private bool mbGridsAreInitizialised;
        private bool mbAutoRefreshEnabled;

        #endregion

        #region Logger
        /// <summary>
        /// A named NLog logger; LogManager hands back the same logger for the same name, and what
        /// it writes depends on the configured rules that match Application.FrmMain.
        /// </summary>
        private readonly NLog.Logger moApplicationLogger = NLog.LogManager.GetLogger("Application.FrmMain");
        #endregion Logger

        #region Konstruktoren u Destruktoren

        #endregion

        #region Methoden

        /// <summary>
        /// Like the flags above, these three start false and are internal, so other classes in the
        /// assembly set them.
        /// </summary>
        internal bool ShowUpdateOverlay = false;
        internal bool TimeEntriesAreLicensed = false;
        internal bool PlanningIsLicensed = false;

        /// <summary>
        /// Created during field initialization, before the constructor body, with a 20 millisecond
        /// interval and disabled; it has no property wrapper, so nothing here attaches a Tick
        /// handler to it.
        /// </summary>
        private System.Windows.Forms.Timer _moAutoReopenFileMenu = new System.Windows.Forms.Timer()
        { Interval = 20, Enabled = false };

        #endregion
        #region REST

        /// <summary>
        /// As a const string it is fixed at compile time; it is a relative path with no scheme or
        /// host of its own.
        /// </summary>
        private const string URI_SCRIPT = "scripts/xednipfh.php";

        #endregion

        #region Steuerelemente

        /// <summary>
        /// The control fields below are internal, so any class in the assembly can reach them, and
        /// they stay null until assigned, which is why the constructor reads dciAssessments only
        /// after InitializeComponent.
        /// </summary>
        private System.ComponentModel.IContainer components;
        internal DevComponents.DotNetBar.RibbonControl rcMain;
        internal DevComponents.DotNetBar.RibbonPanel RibbonPanel2;
        internal DevComponents.DotNetBar.Office2007StartButton OfficeDBButton;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer1;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer2;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer3;
        internal DevComponents.DotNetBar.ButtonItem biApplicationSettings;
        internal DevComponents.DotNetBar.RibbonTabItem rtiStart;
        internal DevComponents.DotNetBar.QatCustomizeItem QatCustomizeItem1;
        internal DevComponents.DotNetBar.StyleManager smMain;
        internal DevComponents.DotNetBar.DotNetBarManager DotNetBarManagerMain;
        internal DevComponents.DotNetBar.DockSite DockSite4;
        internal DevComponents.DotNetBar.DockSite DockSite9;
        internal DevComponents.DotNetBar.Bar Bar1;
        internal DevComponents.DotNetBar.DockSite DockSite1;
        internal DevComponents.DotNetBar.DockSite DockSite2;
        internal DevComponents.DotNetBar.DockSite DockSite3;
        internal DevComponents.DotNetBar.DockSite DockSite5;
        internal DevComponents.DotNetBar.DockSite DockSite6;
        internal DevComponents.DotNetBar.DockSite DockSite7;
        internal DevComponents.DotNetBar.DockSite DockSite8;
        internal DevComponents.Editors.ComboItem ComboItem1;
        internal DevComponents.Editors.ComboItem ComboItem2;
        internal DevComponents.Editors.ComboItem ComboItem3;
        internal DevComponents.DotNetBar.PanelDockContainer pdcSubjects;
        internal DevComponents.DotNetBar.DockContainerItem dciSubjects;
        internal DevComponents.DotNetBar.RibbonBar rbSurveyEdit;
        internal DevComponents.DotNetBar.ButtonItem biCreateAssessment;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentCopy;
        internal DevComponents.DotNetBar.ButtonItem biDeleteAssessment;
        internal DevComponents.DotNetBar.PanelDockContainer pdcAssessments;
        /// <summary>
        /// The only container item the constructor reads; it becomes the first
        /// moActiveContainerView.
        /// </summary>
        internal DevComponents.DotNetBar.DockContainerItem dciAssessments;
        internal DevComponents.Editors.ComboItem ComboItem5;
        internal DevComponents.Editors.ComboItem ComboItem6;
        internal DevComponents.Editors.ComboItem ComboItem7;
        internal DevComponents.DotNetBar.ButtonItem biExitApplication;
        internal DevComponents.Editors.ComboItem ComboItem11;
        internal DevComponents.DotNetBar.PanelDockContainer pdcUsers;
        internal DevComponents.DotNetBar.DockContainerItem dciUsers;
        internal DevComponents.DotNetBar.Layout.LayoutGroup LayoutGroup2;
        internal DevComponents.DotNetBar.Layout.LayoutGroup LayoutGroup3;
        internal DevComponents.DotNetBar.PanelDockContainer pdcTemplates;
        internal DevComponents.DotNetBar.DockContainerItem dciTemplates;
        internal DevComponents.DotNetBar.Metro.MetroStatusBar msbStatus;
        internal DevComponents.DotNetBar.LabelItem lblServerStatus;
        internal DevComponents.DotNetBar.SuperGrid.SuperGridControl sgUsers;
        internal DevComponents.DotNetBar.SuperGrid.SuperGridControl sgTemplates;
        internal DevComponents.DotNetBar.PanelEx pnlCalendarControl;
        internal DevComponents.DotNetBar.PanelEx pnlListView;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentActivate;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentDeactivate;
        /// <summary>
        /// Its four items name the same four views (list, timeline, year, month) as the ShowAs
        /// events both assessment controllers raise.
        /// </summary>
        internal DevComponents.DotNetBar.RadialMenu rmAssessmentView;
        internal DevComponents.DotNetBar.PanelDockContainer pdcDetails;
        internal DevComponents.DotNetBar.DockContainerItem dciDetails;
        internal DevComponents.DotNetBar.PanelEx pnlDetailsAll;
        internal DevComponents.DotNetBar.ButtonItem biEditAssessment;
        internal DevComponents.DotNetBar.PanelDockContainer pdcUsergroups;
        internal DevComponents.DotNetBar.SuperGrid.SuperGridControl sgUsergroups;
        internal DevComponents.DotNetBar.DockContainerItem dciUsergroups;
        internal DevComponents.DotNetBar.RadialMenuItem rmiAssessmentListView;
        internal DevComponents.DotNetBar.RadialMenuItem rmiAssessmentTimelineView;
        internal DevComponents.DotNetBar.RadialMenuItem rmiAssessmentYearView;
        internal DevComponents.DotNetBar.RadialMenuItem rmiAssessmentMonthView;
        internal DevComponents.DotNetBar.LabelItem lblSessionID;
        internal DevComponents.DotNetBar.ButtonItem biReconnect;
        internal DevComponents.DotNetBar.Bar BarUsergroups;
        internal DevComponents.DotNetBar.ButtonItem biAddUsergroup;
        internal DevComponents.DotNetBar.ButtonItem biEditUsergroup;
        internal DevComponents.DotNetBar.Bar BarSubjects;
        internal DevComponents.DotNetBar.ButtonItem biCreateSubject;
        internal DevComponents.DotNetBar.ButtonItem biDeleteUsergroup;
        internal DevComponents.DotNetBar.Bar BarTemplates;
        internal DevComponents.DotNetBar.ButtonItem biDeleteSubjectOrGroup;
        internal DevComponents.DotNetBar.Bar BarUsers;
        internal DevComponents.DotNetBar.Bar BarDatasets;
        internal DevComponents.DotNetBar.ButtonItem biEditUser;
        internal DevComponents.DotNetBar.ButtonItem biRefreshDatasets;
        internal DevComponents.DotNetBar.ButtonItem biRefreshSubjects;
        internal DevComponents.DotNetBar.ButtonItem biRefreshUsers;
        internal DevComponents.DotNetBar.ButtonItem biRefreshTemplates;
        internal DevComponents.DotNetBar.ButtonItem biRefreshUsergroups;
        internal DevComponents.DotNetBar.RibbonBar rbWorkspaces;
        internal DevComponents.DotNetBar.ButtonItem biInstallDatasetFromFile;
        internal DevComponents.DotNetBar.ButtonItem biRefreshWS;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentArchive;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer5;
        internal DevComponents.DotNetBar.ButtonItem biResetLayout;
        internal DevComponents.DotNetBar.CheckBoxItem chkFreezeLayout;
        internal DevComponents.DotNetBar.ButtonItem biInstallDatasetFromBookings;
        internal DevComponents.DotNetBar.ButtonItem biViews;
        /// <summary>
        /// These ribbon buttons name the same four assessment views as the radial menu items above.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonItem biListView;
        internal DevComponents.DotNetBar.ButtonItem biMonthView;
        internal DevComponents.DotNetBar.ButtonItem biYearView;
        internal DevComponents.DotNetBar.ButtonItem biTimeLineView;
        internal DevComponents.DotNetBar.ButtonItem biBuildFinalReport;
        internal DevComponents.DotNetBar.ButtonItem biShowMaintanance;
        internal DevComponents.DotNetBar.ButtonItem biDownloadTemplate;
        internal DevComponents.DotNetBar.ButtonItem biDeleteInactiveUsers;
        internal DevComponents.DotNetBar.ButtonItem biInstallTemplate;
        internal DevComponents.DotNetBar.ButtonItem biDeleteTemplate;
        internal DevComponents.DotNetBar.PanelEx pnlAssessmentsFooter;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkShowHideActivatedAssessments;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkShowHideDeactivatedAssessments;
        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkShowInactiveUsers;
        internal DevComponents.DotNetBar.LabelX lblUpdate;
        internal DevComponents.DotNetBar.Bar Bar2;
        internal DevComponents.DotNetBar.ButtonItem biWorkspaces;
        internal DevComponents.DotNetBar.ButtonItem biSaveWorkspaceLayout;
        internal DevComponents.DotNetBar.ButtonItem biLoadWorkspaceLayout;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceAssessments;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceTemplates;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceSubjects;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceUsers;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceUsergroups;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceDatasets;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceDetails;
        internal DevComponents.AdvTree.AdvTree advSubjectsTree;
        internal DevComponents.AdvTree.NodeConnector NodeConnector1;
        internal DevComponents.DotNetBar.ElementStyle ElementStyle1;
        internal DevComponents.DotNetBar.ButtonItem biCreateSubjectsGroup;
        internal DevComponents.DotNetBar.ButtonItem biEditSubjectOrGroup;
        internal DevComponents.AdvTree.AdvTree advDatasetsTree;
        internal DevComponents.AdvTree.NodeConnector NodeConnector2;
        internal DevComponents.DotNetBar.ElementStyle ElementStyle2;
        internal DevComponents.DotNetBar.ButtonItem biCreateDatasetsGroup;
        internal DevComponents.DotNetBar.ButtonItem biEditDatasetOrGroup;
        internal DevComponents.DotNetBar.ButtonItem biDeleteDatasetOrGroup;
        internal DevComponents.DotNetBar.PanelDockContainer pdcArchives;
        internal DevComponents.AdvTree.AdvTree advArchivesTree;
        internal DevComponents.AdvTree.NodeConnector NodeConnector3;
        internal DevComponents.DotNetBar.ElementStyle ElementStyle3;
        internal DevComponents.DotNetBar.DockContainerItem dciArchive;
        internal DevComponents.DotNetBar.Bar BarArchives;
        internal DevComponents.DotNetBar.ButtonItem biEditArchiveOrGroup;
        internal DevComponents.DotNetBar.ButtonItem biRefreshArchives;
        internal DevComponents.DotNetBar.ButtonItem biInstallDatasetFromAssessment;
        internal DevComponents.DotNetBar.ButtonItem biCreateArchivesGroup;
        internal DevComponents.DotNetBar.ButtonItem biDeleteArchivesGroup;
        /// <summary>
        /// Assessments have two hosts on this form: this DotNetBar SuperGrid and the DevExpress
        /// SchedulerControl below, matching the grid and schedule controllers that raise the same
        /// view events.
        /// </summary>
        internal DevComponents.DotNetBar.SuperGrid.SuperGridControl sgAssessments;
        internal DevComponents.DotNetBar.PanelDockContainer pdcDatasets;
        internal DevComponents.DotNetBar.DockContainerItem dciDatasets;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentTimeEntries;
        internal DevComponents.DotNetBar.ButtonItem biDownloadDataset;
        internal DevComponents.DotNetBar.ButtonItem biAssessmentLock;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkShowHideLockedAssessments;
        internal DevComponents.DotNetBar.ButtonItem biRessourceplanning;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtFilter;
        internal DevComponents.DotNetBar.PanelEx pnlFilter;
        internal DevComponents.DotNetBar.LabelX lblFilter;
        internal DevComponents.DotNetBar.ButtonX btnClearFilter;
        /// <summary>
        /// From here the schedule area is built from DevExpress controls, while the rest of the
        /// form uses DotNetBar ones.
        /// </summary>
        internal DevExpress.XtraEditors.PanelControl pnlScheduleControl;
        /// <summary>
        /// The scheduler that the schedule assessment controller's selection, update and delete
        /// events relate to; it is paired with SchedulerDataStorage below.
        /// </summary>
        internal DevExpress.XtraScheduler.SchedulerControl scAssessments;
        internal DevExpress.XtraScheduler.SchedulerDataStorage SchedulerDataStorage;
        internal DevComponents.DotNetBar.ButtonItem biMaintenance;
        internal DevComponents.DotNetBar.ButtonItem ButtonItem1;
        internal DevComponents.DotNetBar.ButtonItem ButtonItem2;
        internal DevComponents.DotNetBar.ButtonItem biShowWorkspaceArchive;
        /// <summary>
        /// Sits with the scheduler inside ScheduleSplitter, another DevExpress control.
        /// </summary>
        internal DevExpress.XtraEditors.RangeControl RangeControl1;
        internal DevExpress.XtraEditors.SplitContainerControl ScheduleSplitter;
        internal DevComponents.DotNetBar.PanelEx pnlUpdateImg;
        internal DevExpress.XtraEditors.PanelControl PanelControl1;
        internal DevComponents.DotNetBar.ButtonX btnUpdateImg;
        internal DevComponents.DotNetBar.ButtonItem btnRessourcePlanningRibbon;

        #endregion
    }
}
