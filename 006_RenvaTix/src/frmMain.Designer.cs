namespace RenvaTix
{
    public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
    {
        #region Vom Windows Form-Designer generierter Code

        /// <summary> 
        /// Erforderliche Methode für die Designerunterstützung. 
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraScheduler.TimeScaleYear timeScaleYear1 = new DevExpress.XtraScheduler.TimeScaleYear();
            DevExpress.XtraScheduler.TimeScaleQuarter timeScaleQuarter1 = new DevExpress.XtraScheduler.TimeScaleQuarter();
            DevExpress.XtraScheduler.TimeScaleMonth timeScaleMonth1 = new DevExpress.XtraScheduler.TimeScaleMonth();
            DevExpress.XtraScheduler.TimeScaleWeek timeScaleWeek1 = new DevExpress.XtraScheduler.TimeScaleWeek();
            DevExpress.XtraScheduler.TimeScaleDay timeScaleDay1 = new DevExpress.XtraScheduler.TimeScaleDay();
            DevExpress.XtraScheduler.TimeScaleHour timeScaleHour1 = new DevExpress.XtraScheduler.TimeScaleHour();
            DevExpress.XtraScheduler.TimeScale15Minutes timeScale15Minutes1 = new DevExpress.XtraScheduler.TimeScale15Minutes();
            DevExpress.XtraScheduler.TimeRuler timeRuler1 = new DevExpress.XtraScheduler.TimeRuler();
            DevExpress.XtraScheduler.TimeRuler timeRuler2 = new DevExpress.XtraScheduler.TimeRuler();
            DevExpress.XtraScheduler.TimeScaleYear timeScaleYear2 = new DevExpress.XtraScheduler.TimeScaleYear();
            DevExpress.XtraScheduler.TimeScaleQuarter timeScaleQuarter2 = new DevExpress.XtraScheduler.TimeScaleQuarter();
            DevExpress.XtraScheduler.TimeScaleMonth timeScaleMonth2 = new DevExpress.XtraScheduler.TimeScaleMonth();
            DevExpress.XtraScheduler.TimeScaleWeek timeScaleWeek2 = new DevExpress.XtraScheduler.TimeScaleWeek();
            DevExpress.XtraScheduler.TimeScaleDay timeScaleDay2 = new DevExpress.XtraScheduler.TimeScaleDay();
            DevExpress.XtraScheduler.TimeScaleHour timeScaleHour2 = new DevExpress.XtraScheduler.TimeScaleHour();
            DevExpress.XtraScheduler.TimeScale15Minutes timeScale15Minutes2 = new DevExpress.XtraScheduler.TimeScale15Minutes();
            DevExpress.XtraScheduler.TimeRuler timeRuler3 = new DevExpress.XtraScheduler.TimeRuler();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.RangeControl1 = new DevExpress.XtraEditors.RangeControl();
            this.scAssessments = new DevExpress.XtraScheduler.SchedulerControl();
            this.SchedulerDataStorage = new DevExpress.XtraScheduler.SchedulerDataStorage(this.components);
            this.rcMain = new DevComponents.DotNetBar.RibbonControl();
            this.RibbonPanel2 = new DevComponents.DotNetBar.RibbonPanel();
            this.pnlUpdateImg = new DevComponents.DotNetBar.PanelEx();
            this.PanelControl1 = new DevExpress.XtraEditors.PanelControl();
            this.btnUpdateImg = new DevComponents.DotNetBar.ButtonX();
            this.lblUpdate = new DevComponents.DotNetBar.LabelX();
            this.rbWorkspaces = new DevComponents.DotNetBar.RibbonBar();
            this.biRefreshWS = new DevComponents.DotNetBar.ButtonItem();
            this.biWorkspaces = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceAssessments = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceTemplates = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceSubjects = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceUsers = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceUsergroups = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceDatasets = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceArchive = new DevComponents.DotNetBar.ButtonItem();
            this.biShowWorkspaceDetails = new DevComponents.DotNetBar.ButtonItem();
            this.biSaveWorkspaceLayout = new DevComponents.DotNetBar.ButtonItem();
            this.biLoadWorkspaceLayout = new DevComponents.DotNetBar.ButtonItem();
            this.ItemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            this.biResetLayout = new DevComponents.DotNetBar.ButtonItem();
            this.chkFreezeLayout = new DevComponents.DotNetBar.CheckBoxItem();
            this.rbSurveyEdit = new DevComponents.DotNetBar.RibbonBar();
            this.biCreateAssessment = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentCopy = new DevComponents.DotNetBar.ButtonItem();
            this.biEditAssessment = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentTimeEntries = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentActivate = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentDeactivate = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentLock = new DevComponents.DotNetBar.ButtonItem();
            this.biAssessmentArchive = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteAssessment = new DevComponents.DotNetBar.ButtonItem();
            this.biShowMaintanance = new DevComponents.DotNetBar.ButtonItem();
            this.btnRessourcePlanningRibbon = new DevComponents.DotNetBar.ButtonItem();
            this.biBuildFinalReport = new DevComponents.DotNetBar.ButtonItem();
            this.biViews = new DevComponents.DotNetBar.ButtonItem();
            this.biListView = new DevComponents.DotNetBar.ButtonItem();
            this.biMonthView = new DevComponents.DotNetBar.ButtonItem();
            this.biYearView = new DevComponents.DotNetBar.ButtonItem();
            this.biTimeLineView = new DevComponents.DotNetBar.ButtonItem();
            this.OfficeDBButton = new DevComponents.DotNetBar.Office2007StartButton();
            this.ItemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.biReconnect = new DevComponents.DotNetBar.ButtonItem();
            this.biMaintenance = new DevComponents.DotNetBar.ButtonItem();
            this.biApplicationSettings = new DevComponents.DotNetBar.ButtonItem();
            this.biExitApplication = new DevComponents.DotNetBar.ButtonItem();
            this.rtiStart = new DevComponents.DotNetBar.RibbonTabItem();
            this.QatCustomizeItem1 = new DevComponents.DotNetBar.QatCustomizeItem();
            this.ComboItem5 = new DevComponents.Editors.ComboItem();
            this.ComboItem6 = new DevComponents.Editors.ComboItem();
            this.ComboItem7 = new DevComponents.Editors.ComboItem();
            this.ComboItem11 = new DevComponents.Editors.ComboItem();
            this.smMain = new DevComponents.DotNetBar.StyleManager(this.components);
            this.DotNetBarManagerMain = new DevComponents.DotNetBar.DotNetBarManager(this.components);
            this.DockSite4 = new DevComponents.DotNetBar.DockSite();
            this.DockSite9 = new DevComponents.DotNetBar.DockSite();
            this.Bar1 = new DevComponents.DotNetBar.Bar();
            this.pdcUsers = new DevComponents.DotNetBar.PanelDockContainer();
            this.sgUsers = new DevComponents.DotNetBar.SuperGrid.SuperGridControl();
            this.BarUsers = new DevComponents.DotNetBar.Bar();
            this.biEditUser = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteInactiveUsers = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshUsers = new DevComponents.DotNetBar.ButtonItem();
            this.biRessourceplanning = new DevComponents.DotNetBar.ButtonItem();
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.chkShowInactiveUsers = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.pdcSubjects = new DevComponents.DotNetBar.PanelDockContainer();
            this.advSubjectsTree = new DevComponents.AdvTree.AdvTree();
            this.NodeConnector1 = new DevComponents.AdvTree.NodeConnector();
            this.ElementStyle1 = new DevComponents.DotNetBar.ElementStyle();
            this.BarSubjects = new DevComponents.DotNetBar.Bar();
            this.biCreateSubject = new DevComponents.DotNetBar.ButtonItem();
            this.biCreateSubjectsGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biEditSubjectOrGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteSubjectOrGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshSubjects = new DevComponents.DotNetBar.ButtonItem();
            this.pdcAssessments = new DevComponents.DotNetBar.PanelDockContainer();
            this.pnlScheduleControl = new DevExpress.XtraEditors.PanelControl();
            this.ScheduleSplitter = new DevExpress.XtraEditors.SplitContainerControl();
            this.pnlListView = new DevComponents.DotNetBar.PanelEx();
            this.sgAssessments = new DevComponents.DotNetBar.SuperGrid.SuperGridControl();
            this.pnlCalendarControl = new DevComponents.DotNetBar.PanelEx();
            this.pnlFilter = new DevComponents.DotNetBar.PanelEx();
            this.txtFilter = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.btnClearFilter = new DevComponents.DotNetBar.ButtonX();
            this.lblFilter = new DevComponents.DotNetBar.LabelX();
            this.rmAssessmentView = new DevComponents.DotNetBar.RadialMenu();
            this.rmiAssessmentMonthView = new DevComponents.DotNetBar.RadialMenuItem();
            this.rmiAssessmentYearView = new DevComponents.DotNetBar.RadialMenuItem();
            this.rmiAssessmentTimelineView = new DevComponents.DotNetBar.RadialMenuItem();
            this.rmiAssessmentListView = new DevComponents.DotNetBar.RadialMenuItem();
            this.pnlAssessmentsFooter = new DevComponents.DotNetBar.PanelEx();
            this.chkShowHideActivatedAssessments = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkShowHideDeactivatedAssessments = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkShowHideLockedAssessments = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.pdcTemplates = new DevComponents.DotNetBar.PanelDockContainer();
            this.sgTemplates = new DevComponents.DotNetBar.SuperGrid.SuperGridControl();
            this.BarTemplates = new DevComponents.DotNetBar.Bar();
            this.biInstallTemplate = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteTemplate = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshTemplates = new DevComponents.DotNetBar.ButtonItem();
            this.biDownloadTemplate = new DevComponents.DotNetBar.ButtonItem();
            this.pdcDetails = new DevComponents.DotNetBar.PanelDockContainer();
            this.pnlDetailsAll = new DevComponents.DotNetBar.PanelEx();
            this.pdcUsergroups = new DevComponents.DotNetBar.PanelDockContainer();
            this.sgUsergroups = new DevComponents.DotNetBar.SuperGrid.SuperGridControl();
            this.BarUsergroups = new DevComponents.DotNetBar.Bar();
            this.Bar2 = new DevComponents.DotNetBar.Bar();
            this.biAddUsergroup = new DevComponents.DotNetBar.ButtonItem();
            this.biEditUsergroup = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteUsergroup = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshUsergroups = new DevComponents.DotNetBar.ButtonItem();
            this.pdcArchives = new DevComponents.DotNetBar.PanelDockContainer();
            this.advArchivesTree = new DevComponents.AdvTree.AdvTree();
            this.NodeConnector3 = new DevComponents.AdvTree.NodeConnector();
            this.ElementStyle3 = new DevComponents.DotNetBar.ElementStyle();
            this.BarArchives = new DevComponents.DotNetBar.Bar();
            this.biCreateArchivesGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biEditArchiveOrGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteArchivesGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshArchives = new DevComponents.DotNetBar.ButtonItem();
            this.pdcDatasets = new DevComponents.DotNetBar.PanelDockContainer();
            this.advDatasetsTree = new DevComponents.AdvTree.AdvTree();
            this.NodeConnector2 = new DevComponents.AdvTree.NodeConnector();
            this.ElementStyle2 = new DevComponents.DotNetBar.ElementStyle();
            this.BarDatasets = new DevComponents.DotNetBar.Bar();
            this.biInstallDatasetFromFile = new DevComponents.DotNetBar.ButtonItem();
            this.biInstallDatasetFromBookings = new DevComponents.DotNetBar.ButtonItem();
            this.biInstallDatasetFromAssessment = new DevComponents.DotNetBar.ButtonItem();
            this.biCreateDatasetsGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biEditDatasetOrGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteDatasetOrGroup = new DevComponents.DotNetBar.ButtonItem();
            this.biRefreshDatasets = new DevComponents.DotNetBar.ButtonItem();
            this.biDownloadDataset = new DevComponents.DotNetBar.ButtonItem();
            this.dciSubjects = new DevComponents.DotNetBar.DockContainerItem();
            this.dciAssessments = new DevComponents.DotNetBar.DockContainerItem();
            this.dciUsers = new DevComponents.DotNetBar.DockContainerItem();
            this.dciTemplates = new DevComponents.DotNetBar.DockContainerItem();
            this.dciDetails = new DevComponents.DotNetBar.DockContainerItem();
            this.dciUsergroups = new DevComponents.DotNetBar.DockContainerItem();
            this.dciDatasets = new DevComponents.DotNetBar.DockContainerItem();
            this.dciArchive = new DevComponents.DotNetBar.DockContainerItem();
            this.DockSite1 = new DevComponents.DotNetBar.DockSite();
            this.DockSite2 = new DevComponents.DotNetBar.DockSite();
            this.DockSite8 = new DevComponents.DotNetBar.DockSite();
            this.DockSite5 = new DevComponents.DotNetBar.DockSite();
            this.DockSite6 = new DevComponents.DotNetBar.DockSite();
            this.DockSite7 = new DevComponents.DotNetBar.DockSite();
            this.DockSite3 = new DevComponents.DotNetBar.DockSite();
            this.ComboItem1 = new DevComponents.Editors.ComboItem();
            this.ComboItem2 = new DevComponents.Editors.ComboItem();
            this.ComboItem3 = new DevComponents.Editors.ComboItem();
            this.LayoutGroup2 = new DevComponents.DotNetBar.Layout.LayoutGroup();
            this.LayoutGroup3 = new DevComponents.DotNetBar.Layout.LayoutGroup();
            this.msbStatus = new DevComponents.DotNetBar.Metro.MetroStatusBar();
            this.lblServerStatus = new DevComponents.DotNetBar.LabelItem();
            this.lblSessionID = new DevComponents.DotNetBar.LabelItem();
            this.ButtonItem1 = new DevComponents.DotNetBar.ButtonItem();
            this.ButtonItem2 = new DevComponents.DotNetBar.ButtonItem();
            ((System.ComponentModel.ISupportInitialize)(this.RangeControl1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.scAssessments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.SchedulerDataStorage)).BeginInit();
            this.rcMain.SuspendLayout();
            this.RibbonPanel2.SuspendLayout();
            this.pnlUpdateImg.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.PanelControl1)).BeginInit();
            this.PanelControl1.SuspendLayout();
            this.DockSite9.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.Bar1)).BeginInit();
            this.Bar1.SuspendLayout();
            this.pdcUsers.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.BarUsers)).BeginInit();
            this.PanelEx1.SuspendLayout();
            this.pdcSubjects.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advSubjectsTree)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarSubjects)).BeginInit();
            this.pdcAssessments.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pnlScheduleControl)).BeginInit();
            this.pnlScheduleControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter.Panel1)).BeginInit();
            this.ScheduleSplitter.Panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter.Panel2)).BeginInit();
            this.ScheduleSplitter.Panel2.SuspendLayout();
            this.ScheduleSplitter.SuspendLayout();
            this.pnlListView.SuspendLayout();
            this.pnlCalendarControl.SuspendLayout();
            this.pnlFilter.SuspendLayout();
            this.pnlAssessmentsFooter.SuspendLayout();
            this.pdcTemplates.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.BarTemplates)).BeginInit();
            this.pdcDetails.SuspendLayout();
            this.pdcUsergroups.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.BarUsergroups)).BeginInit();
            this.BarUsergroups.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.Bar2)).BeginInit();
            this.pdcArchives.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advArchivesTree)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarArchives)).BeginInit();
            this.pdcDatasets.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advDatasetsTree)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarDatasets)).BeginInit();
            this.SuspendLayout();
            // 
            // RangeControl1
            // 
            this.RangeControl1.AnimateOnDataChange = true;
            this.RangeControl1.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.RangeControl1.Appearance.Options.UseFont = true;
            this.RangeControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RangeControl1.FadeUnselectedArea = false;
            this.RangeControl1.Location = new System.Drawing.Point(0, 0);
            this.RangeControl1.Name = "RangeControl1";
            this.RangeControl1.ShowZoomScrollBar = false;
            this.RangeControl1.Size = new System.Drawing.Size(0, 0);
            this.RangeControl1.TabIndex = 1;
            this.RangeControl1.Text = "RangeControl1";
            this.RangeControl1.VisibleRangeMaximumScaleFactor = double.PositiveInfinity;
            this.RangeControl1.VisibleRangeScaleFactor = 3.4974093264248705D;
            this.RangeControl1.RangeChanged += new DevExpress.XtraEditors.RangeChangedEventHandler(this.RangeControl1_RangeChanged);
            // 
            // scAssessments
            // 
            this.scAssessments.ActiveViewType = DevExpress.XtraScheduler.SchedulerViewType.Month;
            this.scAssessments.DataStorage = this.SchedulerDataStorage;
            this.scAssessments.DateNavigationBar.ShowTodayButton = true;
            this.scAssessments.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scAssessments.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.scAssessments.Location = new System.Drawing.Point(0, 0);
            this.scAssessments.Name = "scAssessments";
            this.scAssessments.OptionsCustomization.AllowInplaceEditor = DevExpress.XtraScheduler.UsedAppointmentType.None;
            this.scAssessments.OptionsFlyout.SubjectAutoHeight = true;
            this.scAssessments.OptionsRangeControl.AllowChangeActiveView = false;
            this.scAssessments.OptionsRangeControl.DataDisplayType = DevExpress.XtraScheduler.RangeControlDataDisplayType.Thumbnail;
            timeScaleQuarter1.Enabled = false;
            timeScaleMonth1.DisplayFormat = "MMMM yyyy";
            timeScaleMonth1.Enabled = false;
            timeScaleWeek1.DisplayFormat = "dddd, dd. MMM.";
            timeScaleDay1.DisplayFormat = "dd";
            timeScaleHour1.Enabled = false;
            timeScale15Minutes1.Enabled = false;
            this.scAssessments.OptionsRangeControl.Scales.AddRange(new DevExpress.XtraScheduler.TimeScale[] {
            timeScaleYear1,
            timeScaleQuarter1,
            timeScaleMonth1,
            timeScaleWeek1,
            timeScaleDay1,
            timeScaleHour1,
            timeScale15Minutes1});
            this.scAssessments.OptionsView.ResourceCategories.ResourceDisplayStyle = DevExpress.XtraScheduler.ResourceDisplayStyle.Compact;
            this.scAssessments.ResourceNavigator.Visibility = DevExpress.XtraScheduler.ResourceNavigatorVisibility.Auto;
            this.scAssessments.Size = new System.Drawing.Size(772, 266);
            this.scAssessments.Start = new System.DateTime(2023, 5, 8, 0, 0, 0, 0);
            this.scAssessments.TabIndex = 0;
            this.scAssessments.Text = "scAssessments";
            this.scAssessments.Views.AgendaView.Enabled = false;
            this.scAssessments.Views.DayView.Enabled = false;
            this.scAssessments.Views.DayView.TimeRulers.Add(timeRuler1);
            this.scAssessments.Views.FullWeekView.TimeRulers.Add(timeRuler2);
            this.scAssessments.Views.GanttView.Enabled = false;
            timeScaleYear2.Enabled = false;
            timeScaleQuarter2.Enabled = false;
            timeScaleMonth2.Enabled = false;
            timeScaleWeek2.Enabled = false;
            timeScaleHour2.Enabled = false;
            timeScale15Minutes2.Enabled = false;
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleYear2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleQuarter2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleMonth2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleWeek2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleDay2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScaleHour2);
            this.scAssessments.Views.TimelineView.Scales.Add(timeScale15Minutes2);
            this.scAssessments.Views.WeekView.Enabled = false;
            this.scAssessments.Views.WorkWeekView.Enabled = false;
            this.scAssessments.Views.WorkWeekView.TimeRulers.Add(timeRuler3);
            this.scAssessments.Views.YearView.UseOptimizedScrolling = false;
            this.scAssessments.RangeControlAutoAdjusting += new DevExpress.XtraScheduler.RangeControlAdjustEventHandler(this.scAssessments_RangeControlAutoAdjusting);
            this.scAssessments.MouseUp += this.scAssessments_MouseUp;
            // 
            // SchedulerDataStorage
            // 
            this.SchedulerDataStorage.AppointmentDependencies.AutoReload = false;
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(0, "None", "&None", System.Drawing.SystemColors.Window);
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(1, "Important", "&Important", System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(194)))), ((int)(((byte)(190))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(2, "Business", "&Business", System.Drawing.Color.FromArgb(((int)(((byte)(168)))), ((int)(((byte)(213)))), ((int)(((byte)(255))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(3, "Personal", "&Personal", System.Drawing.Color.FromArgb(((int)(((byte)(193)))), ((int)(((byte)(244)))), ((int)(((byte)(156))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(4, "Vacation", "&Vacation", System.Drawing.Color.FromArgb(((int)(((byte)(243)))), ((int)(((byte)(228)))), ((int)(((byte)(199))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(5, "Must Attend", "Must &Attend", System.Drawing.Color.FromArgb(((int)(((byte)(244)))), ((int)(((byte)(206)))), ((int)(((byte)(147))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(6, "Travel Required", "&Travel Required", System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(244)))), ((int)(((byte)(255))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(7, "Needs Preparation", "&Needs Preparation", System.Drawing.Color.FromArgb(((int)(((byte)(207)))), ((int)(((byte)(219)))), ((int)(((byte)(152))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(8, "Birthday", "&Birthday", System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(207)))), ((int)(((byte)(233))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(9, "Anniversary", "&Anniversary", System.Drawing.Color.FromArgb(((int)(((byte)(141)))), ((int)(((byte)(233)))), ((int)(((byte)(223))))));
            this.SchedulerDataStorage.Appointments.Labels.CreateNewLabel(10, "Phone Call", "Phone &Call", System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(247)))), ((int)(((byte)(165))))));
            // 
            // rcMain
            // 
            this.rcMain.AutoExpand = false;
            this.rcMain.AutoKeyboardExpand = false;
            this.rcMain.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            // 
            // 
            // 
            this.rcMain.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rcMain.CaptionVisible = true;
            this.rcMain.Controls.Add(this.RibbonPanel2);
            this.rcMain.Dock = System.Windows.Forms.DockStyle.Top;
            this.rcMain.ForeColor = System.Drawing.Color.White;
            this.rcMain.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.OfficeDBButton,
            this.rtiStart});
            this.rcMain.KeyTipsFont = new System.Drawing.Font("Tahoma", 7F);
            this.rcMain.Location = new System.Drawing.Point(5, 1);
            this.rcMain.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.rcMain.Name = "rcMain";
            this.rcMain.QuickToolbarItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.QatCustomizeItem1});
            this.rcMain.Size = new System.Drawing.Size(1323, 163);
            this.rcMain.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.rcMain.SystemText.MaximizeRibbonText = "&Maximize the Ribbon";
            this.rcMain.SystemText.MinimizeRibbonText = "Mi&nimize the Ribbon";
            this.rcMain.SystemText.QatAddItemText = "&Add to Quick Access Toolbar";
            this.rcMain.SystemText.QatCustomizeMenuLabel = "<b>Customize Quick Access Toolbar</b>";
            this.rcMain.SystemText.QatCustomizeText = "&Customize Quick Access Toolbar...";
            this.rcMain.SystemText.QatDialogAddButton = "&Add >>";
            this.rcMain.SystemText.QatDialogCancelButton = "Cancel";
            this.rcMain.SystemText.QatDialogCaption = "Customize Quick Access Toolbar";
            this.rcMain.SystemText.QatDialogCategoriesLabel = "&Choose commands from:";
            this.rcMain.SystemText.QatDialogOkButton = "OK";
            this.rcMain.SystemText.QatDialogPlacementCheckbox = "&Place Quick Access Toolbar below the Ribbon";
            this.rcMain.SystemText.QatDialogRemoveButton = "&Remove";
            this.rcMain.SystemText.QatPlaceAboveRibbonText = "&Place Quick Access Toolbar above the Ribbon";
            this.rcMain.SystemText.QatPlaceBelowRibbonText = "&Place Quick Access Toolbar below the Ribbon";
            this.rcMain.SystemText.QatRemoveItemText = "&Remove from Quick Access Toolbar";
            this.rcMain.TabGroupHeight = 14;
            this.rcMain.TabIndex = 0;
            this.rcMain.Text = "RibbonControl1";
            this.rcMain.UseCustomizeDialog = false;
            this.rcMain.UseExternalCustomization = true;
            // 
            // RibbonPanel2
            // 
            // 
            // 
            // 
            this.RibbonPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.RibbonPanel2.Controls.Add(this.pnlUpdateImg);
            this.RibbonPanel2.Controls.Add(this.rbWorkspaces);
            this.RibbonPanel2.Controls.Add(this.rbSurveyEdit);
            // 
            // 
            // 
            this.RibbonPanel2.Style.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonPanel2.Style.UseMnemonic = true;
            this.RibbonPanel2.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonPanel2.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RibbonPanel2.Location = new System.Drawing.Point(0, 56);
            this.RibbonPanel2.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.RibbonPanel2.Name = "RibbonPanel2";
            this.RibbonPanel2.Padding = new System.Windows.Forms.Padding(3, 0, 3, 2);
            this.RibbonPanel2.Size = new System.Drawing.Size(1323, 107);
            this.RibbonPanel2.TabIndex = 2;
            this.RibbonPanel2.Resize += new System.EventHandler(this.RibbonPanel2_Resize);
            // 
            // pnlUpdateImg
            // 
            this.pnlUpdateImg.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlUpdateImg.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlUpdateImg.Controls.Add(this.PanelControl1);
            this.pnlUpdateImg.Controls.Add(this.lblUpdate);
            this.pnlUpdateImg.Dock = System.Windows.Forms.DockStyle.Right;
            this.pnlUpdateImg.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlUpdateImg.Location = new System.Drawing.Point(1142, 0);
            this.pnlUpdateImg.Name = "pnlUpdateImg";
            this.pnlUpdateImg.Padding = new System.Windows.Forms.Padding(0, 0, 50, 0);
            this.pnlUpdateImg.Size = new System.Drawing.Size(178, 105);
            this.pnlUpdateImg.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlUpdateImg.Style.BackColor1.Color = System.Drawing.SystemColors.Control;
            this.pnlUpdateImg.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlUpdateImg.Style.BorderWidth = 0;
            this.pnlUpdateImg.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlUpdateImg.Style.GradientAngle = 90;
            this.pnlUpdateImg.TabIndex = 18;
            // 
            // PanelControl1
            // 
            this.PanelControl1.Appearance.BackColor = System.Drawing.SystemColors.Control;
            this.PanelControl1.Appearance.Options.UseBackColor = true;
            this.PanelControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.PanelControl1.Controls.Add(this.btnUpdateImg);
            this.PanelControl1.Dock = System.Windows.Forms.DockStyle.Left;
            this.PanelControl1.Location = new System.Drawing.Point(0, 0);
            this.PanelControl1.Name = "PanelControl1";
            this.PanelControl1.Padding = new System.Windows.Forms.Padding(0, 32, 0, 32);
            this.PanelControl1.Size = new System.Drawing.Size(52, 105);
            this.PanelControl1.TabIndex = 14;
            // 
            // btnUpdateImg
            // 
            this.btnUpdateImg.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnUpdateImg.BackColor = System.Drawing.SystemColors.Control;
            this.btnUpdateImg.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            this.btnUpdateImg.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnUpdateImg.FadeEffect = false;
            this.btnUpdateImg.FocusCuesEnabled = false;
            this.btnUpdateImg.HotTrackingStyle = DevComponents.DotNetBar.eHotTrackingStyle.Image;
            this.btnUpdateImg.Image = global::RenvaTix.Properties.Resources.Application32;
            this.btnUpdateImg.Location = new System.Drawing.Point(0, 32);
            this.btnUpdateImg.Name = "btnUpdateImg";
            this.btnUpdateImg.Size = new System.Drawing.Size(38, 41);
            this.btnUpdateImg.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnUpdateImg.TabIndex = 13;
            this.btnUpdateImg.TabStop = false;
            this.btnUpdateImg.Visible = false;
            this.btnUpdateImg.Click += new System.EventHandler(this.btnUpdateImg_Click);
            // 
            // lblUpdate
            // 
            // 
            // 
            // 
            this.lblUpdate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblUpdate.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblUpdate.FontBold = true;
            this.lblUpdate.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.lblUpdate.Location = new System.Drawing.Point(29, 0);
            this.lblUpdate.Name = "lblUpdate";
            this.lblUpdate.Size = new System.Drawing.Size(99, 105);
            this.lblUpdate.TabIndex = 11;
            this.lblUpdate.Text = "Die Prüfungen werden aktualisiert";
            this.lblUpdate.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lblUpdate.Visible = false;
            this.lblUpdate.WordWrap = true;
            // 
            // rbWorkspaces
            // 
            this.rbWorkspaces.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.rbWorkspaces.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.rbWorkspaces.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rbWorkspaces.ContainerControlProcessDialogKey = true;
            this.rbWorkspaces.Dock = System.Windows.Forms.DockStyle.Left;
            this.rbWorkspaces.DragDropSupport = true;
            this.rbWorkspaces.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biRefreshWS,
            this.biWorkspaces,
            this.ItemContainer5});
            this.rbWorkspaces.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.rbWorkspaces.Location = new System.Drawing.Point(876, 0);
            this.rbWorkspaces.Name = "rbWorkspaces";
            this.rbWorkspaces.ResizeOrderIndex = 1;
            this.rbWorkspaces.Size = new System.Drawing.Size(246, 105);
            this.rbWorkspaces.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.rbWorkspaces.TabIndex = 9;
            this.rbWorkspaces.Text = "%Bereiche";
            // 
            // 
            // 
            this.rbWorkspaces.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.rbWorkspaces.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // biRefreshWS
            // 
            this.biRefreshWS.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biRefreshWS.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biRefreshWS.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biRefreshWS.Name = "biRefreshWS";
            this.biRefreshWS.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F5);
            this.biRefreshWS.SubItemsExpandWidth = 14;
            this.biRefreshWS.Text = "%Alle aktualisieren";
            this.biRefreshWS.Click += new System.EventHandler(this.biRefreshWS_Click);
            // 
            // biWorkspaces
            // 
            this.biWorkspaces.AutoExpandOnClick = true;
            this.biWorkspaces.BeginGroup = true;
            this.biWorkspaces.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biWorkspaces.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biWorkspaces.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biWorkspaces.Name = "biWorkspaces";
            this.biWorkspaces.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biShowWorkspaceAssessments,
            this.biShowWorkspaceTemplates,
            this.biShowWorkspaceSubjects,
            this.biShowWorkspaceUsers,
            this.biShowWorkspaceUsergroups,
            this.biShowWorkspaceDatasets,
            this.biShowWorkspaceArchive,
            this.biShowWorkspaceDetails,
            this.biSaveWorkspaceLayout,
            this.biLoadWorkspaceLayout});
            this.biWorkspaces.Text = "%Arbeitsbereiche";
            // 
            // biShowWorkspaceAssessments
            // 
            this.biShowWorkspaceAssessments.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceAssessments.Name = "biShowWorkspaceAssessments";
            this.biShowWorkspaceAssessments.Text = "%Püfungen";
            this.biShowWorkspaceAssessments.Click += new System.EventHandler(this.biShowWorkspaceAssessments_Click);
            // 
            // biShowWorkspaceTemplates
            // 
            this.biShowWorkspaceTemplates.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceTemplates.Name = "biShowWorkspaceTemplates";
            this.biShowWorkspaceTemplates.Text = "%Vorlagen";
            this.biShowWorkspaceTemplates.Click += new System.EventHandler(this.biShowWorkspaceTemplates_Click);
            // 
            // biShowWorkspaceSubjects
            // 
            this.biShowWorkspaceSubjects.BeginGroup = true;
            this.biShowWorkspaceSubjects.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceSubjects.Name = "biShowWorkspaceSubjects";
            this.biShowWorkspaceSubjects.Text = "%Gegenstände";
            this.biShowWorkspaceSubjects.Click += new System.EventHandler(this.biShowWorkspaceSubjects_Click);
            // 
            // biShowWorkspaceUsers
            // 
            this.biShowWorkspaceUsers.BeginGroup = true;
            this.biShowWorkspaceUsers.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceUsers.Name = "biShowWorkspaceUsers";
            this.biShowWorkspaceUsers.Text = "%Benutzer";
            this.biShowWorkspaceUsers.Click += new System.EventHandler(this.biShowWorkspaceUsers_Click);
            // 
            // biShowWorkspaceUsergroups
            // 
            this.biShowWorkspaceUsergroups.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceUsergroups.Name = "biShowWorkspaceUsergroups";
            this.biShowWorkspaceUsergroups.Text = "%Benutzergruppen";
            this.biShowWorkspaceUsergroups.Click += new System.EventHandler(this.biShowWorkspaceUsergroups_Click);
            // 
            // biShowWorkspaceDatasets
            // 
            this.biShowWorkspaceDatasets.BeginGroup = true;
            this.biShowWorkspaceDatasets.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceDatasets.Name = "biShowWorkspaceDatasets";
            this.biShowWorkspaceDatasets.Text = "%Datensets";
            this.biShowWorkspaceDatasets.Click += new System.EventHandler(this.biShowWorkspaceDatasets_Click);
            // 
            // biShowWorkspaceArchive
            // 
            this.biShowWorkspaceArchive.BeginGroup = true;
            this.biShowWorkspaceArchive.Name = "biShowWorkspaceArchive";
            this.biShowWorkspaceArchive.Text = "%Archiv";
            this.biShowWorkspaceArchive.Click += new System.EventHandler(this.biShowWorkspaceArchive_Click);
            // 
            // biShowWorkspaceDetails
            // 
            this.biShowWorkspaceDetails.BeginGroup = true;
            this.biShowWorkspaceDetails.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowWorkspaceDetails.Name = "biShowWorkspaceDetails";
            this.biShowWorkspaceDetails.Text = "%Details";
            this.biShowWorkspaceDetails.Click += new System.EventHandler(this.biShowWorkspaceDetails_Click);
            // 
            // biSaveWorkspaceLayout
            // 
            this.biSaveWorkspaceLayout.BeginGroup = true;
            this.biSaveWorkspaceLayout.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biSaveWorkspaceLayout.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biSaveWorkspaceLayout.Name = "biSaveWorkspaceLayout";
            this.biSaveWorkspaceLayout.Text = "%Anordnung sichern...";
            this.biSaveWorkspaceLayout.Click += new System.EventHandler(this.biSaveWorkspaceLayout_Click);
            // 
            // biLoadWorkspaceLayout
            // 
            this.biLoadWorkspaceLayout.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biLoadWorkspaceLayout.Name = "biLoadWorkspaceLayout";
            this.biLoadWorkspaceLayout.Text = "%Anordnung laden...";
            this.biLoadWorkspaceLayout.Click += new System.EventHandler(this.biLoadWorkspaceLayout_Click);
            // 
            // ItemContainer5
            // 
            // 
            // 
            // 
            this.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer5.BeginGroup = true;
            this.ItemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer5.Name = "ItemContainer5";
            this.ItemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biResetLayout,
            this.chkFreezeLayout});
            // 
            // 
            // 
            this.ItemContainer5.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // biResetLayout
            // 
            this.biResetLayout.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biResetLayout.Image = ((System.Drawing.Image)(resources.GetObject("biResetLayout.Image")));
            this.biResetLayout.ImagePaddingHorizontal = 4;
            this.biResetLayout.Name = "biResetLayout";
            this.biResetLayout.Text = "%Layout zurücksetzen";
            this.biResetLayout.Click += new System.EventHandler(this.biResetLayout_Click);
            // 
            // chkFreezeLayout
            // 
            this.chkFreezeLayout.Name = "chkFreezeLayout";
            this.chkFreezeLayout.Text = "%Layout änderung zulassen";
            this.chkFreezeLayout.Click += new System.EventHandler(this.chkFreezeLayout_Click);
            // 
            // rbSurveyEdit
            // 
            this.rbSurveyEdit.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.rbSurveyEdit.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.rbSurveyEdit.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rbSurveyEdit.ContainerControlProcessDialogKey = true;
            this.rbSurveyEdit.Dock = System.Windows.Forms.DockStyle.Left;
            this.rbSurveyEdit.DragDropSupport = true;
            this.rbSurveyEdit.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biCreateAssessment,
            this.biAssessmentCopy,
            this.biEditAssessment,
            this.biAssessmentTimeEntries,
            this.biAssessmentActivate,
            this.biAssessmentDeactivate,
            this.biAssessmentLock,
            this.biAssessmentArchive,
            this.biDeleteAssessment,
            this.biShowMaintanance,
            this.btnRessourcePlanningRibbon,
            this.biBuildFinalReport,
            this.biViews});
            this.rbSurveyEdit.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.rbSurveyEdit.Location = new System.Drawing.Point(3, 0);
            this.rbSurveyEdit.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.rbSurveyEdit.Name = "rbSurveyEdit";
            this.rbSurveyEdit.Size = new System.Drawing.Size(873, 105);
            this.rbSurveyEdit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.rbSurveyEdit.TabIndex = 4;
            this.rbSurveyEdit.Text = "%Prüfung";
            // 
            // 
            // 
            this.rbSurveyEdit.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.rbSurveyEdit.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // biCreateAssessment
            // 
            this.biCreateAssessment.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biCreateAssessment.EnableMarkup = false;
            this.biCreateAssessment.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biCreateAssessment.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biCreateAssessment.Name = "biCreateAssessment";
            this.biCreateAssessment.SubItemsExpandWidth = 14;
            this.biCreateAssessment.Text = "%Neu...";
            this.biCreateAssessment.Click += new System.EventHandler(this.biAssessmentCreate_Click);
            // 
            // biAssessmentCopy
            // 
            this.biAssessmentCopy.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biAssessmentCopy.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentCopy.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentCopy.Name = "biAssessmentCopy";
            this.biAssessmentCopy.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F8);
            this.biAssessmentCopy.SubItemsExpandWidth = 14;
            this.biAssessmentCopy.Text = "%Kopieren";
            this.biAssessmentCopy.Click += new System.EventHandler(this.biAssessmentCopy_Click);
            // 
            // biEditAssessment
            // 
            this.biEditAssessment.BeginGroup = true;
            this.biEditAssessment.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biEditAssessment.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biEditAssessment.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biEditAssessment.Name = "biEditAssessment";
            this.biEditAssessment.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F4);
            this.biEditAssessment.SubItemsExpandWidth = 14;
            this.biEditAssessment.Text = "%Bearbeiten...";
            this.biEditAssessment.Click += new System.EventHandler(this.biEditAssessment_Click);
            // 
            // biAssessmentTimeEntries
            // 
            this.biAssessmentTimeEntries.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biAssessmentTimeEntries.Enabled = false;
            this.biAssessmentTimeEntries.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentTimeEntries.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentTimeEntries.Name = "biAssessmentTimeEntries";
            this.biAssessmentTimeEntries.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F6);
            this.biAssessmentTimeEntries.SubItemsExpandWidth = 14;
            this.biAssessmentTimeEntries.Text = "%Ist-Zeiten...";
            this.biAssessmentTimeEntries.Click += new System.EventHandler(this.biAssessmentTimeEntries_Click);
            // 
            // biAssessmentActivate
            // 
            this.biAssessmentActivate.BeginGroup = true;
            this.biAssessmentActivate.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biAssessmentActivate.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentActivate.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentActivate.Name = "biAssessmentActivate";
            this.biAssessmentActivate.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F7);
            this.biAssessmentActivate.SubItemsExpandWidth = 14;
            this.biAssessmentActivate.Text = "%Freigeben";
            this.biAssessmentActivate.Click += new System.EventHandler(this.biAssessmentActivate_Click);
            // 
            // biAssessmentDeactivate
            // 
            this.biAssessmentDeactivate.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biAssessmentDeactivate.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentDeactivate.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentDeactivate.Name = "biAssessmentDeactivate";
            this.biAssessmentDeactivate.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F9);
            this.biAssessmentDeactivate.SubItemsExpandWidth = 14;
            this.biAssessmentDeactivate.Text = "%Sperren";
            this.biAssessmentDeactivate.Click += new System.EventHandler(this.biAssessmentDeactivate_Click);
            // 
            // biAssessmentLock
            // 
            this.biAssessmentLock.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biAssessmentLock.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentLock.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentLock.Name = "biAssessmentLock";
            this.biAssessmentLock.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F10);
            this.biAssessmentLock.SubItemsExpandWidth = 14;
            this.biAssessmentLock.Text = "%Abschließen";
            this.biAssessmentLock.Click += new System.EventHandler(this.biAssessmentLock_Click);
            // 
            // biAssessmentArchive
            // 
            this.biAssessmentArchive.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biAssessmentArchive.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biAssessmentArchive.Name = "biAssessmentArchive";
            this.biAssessmentArchive.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F12);
            this.biAssessmentArchive.SubItemsExpandWidth = 14;
            this.biAssessmentArchive.Text = "%Archivieren";
            this.biAssessmentArchive.Click += new System.EventHandler(this.biAssessmentArchive_Click);
            // 
            // biDeleteAssessment
            // 
            this.biDeleteAssessment.BeginGroup = true;
            this.biDeleteAssessment.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biDeleteAssessment.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biDeleteAssessment.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biDeleteAssessment.Name = "biDeleteAssessment";
            this.biDeleteAssessment.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.Del);
            this.biDeleteAssessment.SubItemsExpandWidth = 14;
            this.biDeleteAssessment.Text = "%Löschen";
            this.biDeleteAssessment.Click += new System.EventHandler(this.biAssessmentDelete_Click);
            // 
            // biShowMaintanance
            // 
            this.biShowMaintanance.BeginGroup = true;
            this.biShowMaintanance.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biShowMaintanance.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biShowMaintanance.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biShowMaintanance.Name = "biShowMaintanance";
            this.biShowMaintanance.SubItemsExpandWidth = 14;
            this.biShowMaintanance.Text = "%Wartung";
            this.biShowMaintanance.Visible = false;
            this.biShowMaintanance.Click += new System.EventHandler(this.biShowMaintanance_Click);
            // 
            // btnRessourcePlanningRibbon
            // 
            this.btnRessourcePlanningRibbon.BeginGroup = true;
            this.btnRessourcePlanningRibbon.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.btnRessourcePlanningRibbon.Image = global::RenvaTix.Properties.Resources.Application32;
            this.btnRessourcePlanningRibbon.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btnRessourcePlanningRibbon.Name = "btnRessourcePlanningRibbon";
            this.btnRessourcePlanningRibbon.SubItemsExpandWidth = 14;
            this.btnRessourcePlanningRibbon.Text = "%Ressourcen planen...";
            this.btnRessourcePlanningRibbon.Click += new System.EventHandler(this.btnRessourcePlanningRibbon_Click);
            // 
            // biBuildFinalReport
            // 
            this.biBuildFinalReport.BeginGroup = true;
            this.biBuildFinalReport.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biBuildFinalReport.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biBuildFinalReport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biBuildFinalReport.Name = "biBuildFinalReport";
            this.biBuildFinalReport.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F11);
            this.biBuildFinalReport.SubItemsExpandWidth = 14;
            this.biBuildFinalReport.Text = "%Wordbericht erzeugen";
            this.biBuildFinalReport.Click += new System.EventHandler(this.biBuildFinalReport_Click);
            // 
            // biViews
            // 
            this.biViews.AutoExpandOnClick = true;
            this.biViews.BeginGroup = true;
            this.biViews.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biViews.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.biViews.Name = "biViews";
            this.biViews.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biListView,
            this.biMonthView,
            this.biYearView,
            this.biTimeLineView});
            this.biViews.Text = "Ansicht";
            // 
            // biListView
            // 
            this.biListView.Name = "biListView";
            this.biListView.Text = "%Listenansicht";
            this.biListView.Click += new System.EventHandler(this.biListView_Click);
            // 
            // biMonthView
            // 
            this.biMonthView.Name = "biMonthView";
            this.biMonthView.Text = "%Monatsansicht";
            this.biMonthView.Click += new System.EventHandler(this.biMonthView_Click);
            // 
            // biYearView
            // 
            this.biYearView.Name = "biYearView";
            this.biYearView.Text = "%Jahresansicht";
            this.biYearView.Click += new System.EventHandler(this.biYearView_Click);
            // 
            // biTimeLineView
            // 
            this.biTimeLineView.Name = "biTimeLineView";
            this.biTimeLineView.Text = "%Zeitlinie";
            this.biTimeLineView.Click += new System.EventHandler(this.biTimelineView_Click);
            // 
            // OfficeDBButton
            // 
            // 
            // 
            // 
            this.OfficeDBButton.AutoExpandOnClick = true;
            this.OfficeDBButton.CanCustomize = false;
            this.OfficeDBButton.HotTrackingStyle = DevComponents.DotNetBar.eHotTrackingStyle.ImageAndBackground;
            this.OfficeDBButton.ImageFixedSize = new System.Drawing.Size(16, 16);
            this.OfficeDBButton.ImagePaddingHorizontal = 0;
            this.OfficeDBButton.ImagePaddingVertical = 1;
            this.OfficeDBButton.Name = "OfficeDBButton";
            this.OfficeDBButton.Shape = new DevComponents.DotNetBar.EllipticalShapeDescriptor();
            this.OfficeDBButton.ShowSubItems = false;
            this.OfficeDBButton.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer1});
            this.OfficeDBButton.Text = "%Datei";
            this.OfficeDBButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.OfficeDBButton_MouseUp);
            // 
            // ItemContainer1
            // 
            // 
            // 
            // 
            this.ItemContainer1.BackgroundStyle.Class = "RibbonFileMenuContainer";
            this.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer1.Name = "ItemContainer1";
            this.ItemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer2});
            // 
            // 
            // 
            this.ItemContainer1.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer2
            // 
            // 
            // 
            // 
            this.ItemContainer2.BackgroundStyle.Class = "RibbonFileMenuTwoColumnContainer";
            this.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer2.ItemSpacing = 0;
            this.ItemContainer2.Name = "ItemContainer2";
            this.ItemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer3});
            // 
            // 
            // 
            this.ItemContainer2.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer3
            // 
            // 
            // 
            // 
            this.ItemContainer3.BackgroundStyle.Class = "RibbonFileMenuColumnOneContainer";
            this.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer3.MinimumSize = new System.Drawing.Size(120, 0);
            this.ItemContainer3.Name = "ItemContainer3";
            this.ItemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biReconnect,
            this.biMaintenance,
            this.biApplicationSettings,
            this.biExitApplication});
            // 
            // 
            // 
            this.ItemContainer3.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // biReconnect
            // 
            this.biReconnect.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biReconnect.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biReconnect.Name = "biReconnect";
            this.biReconnect.Text = "%Reconnect";
            this.biReconnect.Click += new System.EventHandler(this.biReconnect_Click);
            // 
            // biMaintenance
            // 
            this.biMaintenance.BeginGroup = true;
            this.biMaintenance.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biMaintenance.Image = global::RenvaTix.Properties.Resources.Application32;
            this.biMaintenance.Name = "biMaintenance";
            this.biMaintenance.Text = "%Wartung";
            this.biMaintenance.Click += new System.EventHandler(this.biMaintenance_Click);
            // 
            // biApplicationSettings
            // 
            this.biApplicationSettings.BeginGroup = true;
            this.biApplicationSettings.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.TextOnlyAlways;
            this.biApplicationSettings.Name = "biApplicationSettings";
            this.biApplicationSettings.SubItemsExpandWidth = 24;
            this.biApplicationSettings.Text = "%Einstellungen...";
            this.biApplicationSettings.Click += new System.EventHandler(this.biApplicationSettings_Click);
            // 
            // biExitApplication
            // 
            this.biExitApplication.BeginGroup = true;
            this.biExitApplication.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.biExitApplication.Name = "biExitApplication";
            this.biExitApplication.SubItemsExpandWidth = 24;
            this.biExitApplication.Text = "%Beenden";
            this.biExitApplication.Click += new System.EventHandler(this.biExitApplication_Click);
            // 
            // rtiStart
            // 
            this.rtiStart.Checked = true;
            this.rtiStart.Name = "rtiStart";
            this.rtiStart.Panel = this.RibbonPanel2;
            this.rtiStart.Text = "%Start";
            // 
            // QatCustomizeItem1
            // 
            this.QatCustomizeItem1.Name = "QatCustomizeItem1";
            // 
            // ComboItem5
            // 
            this.ComboItem5.Text = "Erfassen";
            // 
            // ComboItem6
            // 
            this.ComboItem6.Text = "Customizing";
            // 
            // ComboItem7
            // 
            this.ComboItem7.Text = "Test View 1";
            // 
            // ComboItem11
            // 
            this.ComboItem11.Text = "6. Ordnungsmäßigkeit des Jahresabschlusses, des Anhangs und der Anlagen";
            // 
            // smMain
            // 
            this.smMain.ManagerColorTint = System.Drawing.Color.FromArgb(((int)(((byte)(130)))), ((int)(((byte)(29)))), ((int)(((byte)(29)))));
            this.smMain.ManagerStyle = DevComponents.DotNetBar.eStyle.OfficeMobile2014;
            this.smMain.MetroColorParameters = new DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255))))), System.Drawing.Color.FromArgb(((int)(((byte)(130)))), ((int)(((byte)(29)))), ((int)(((byte)(29))))));
            // 
            // DotNetBarManagerMain
            // 
            this.DotNetBarManagerMain.AllowUserBarCustomize = false;
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.F1);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlC);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlA);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlV);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlX);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlZ);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlY);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Del);
            this.DotNetBarManagerMain.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Ins);
            this.DotNetBarManagerMain.BottomDockSite = this.DockSite4;
            this.DotNetBarManagerMain.DockSplitterSize = 5;
            this.DotNetBarManagerMain.EnableFullSizeDock = false;
            this.DotNetBarManagerMain.FillDockSite = this.DockSite9;
            this.DotNetBarManagerMain.LeftDockSite = this.DockSite1;
            this.DotNetBarManagerMain.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.DotNetBarManagerMain.ParentForm = this;
            this.DotNetBarManagerMain.RightDockSite = this.DockSite2;
            this.DotNetBarManagerMain.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.DotNetBarManagerMain.ToolbarBottomDockSite = this.DockSite8;
            this.DotNetBarManagerMain.ToolbarLeftDockSite = this.DockSite5;
            this.DotNetBarManagerMain.ToolbarRightDockSite = this.DockSite6;
            this.DotNetBarManagerMain.ToolbarTopDockSite = this.DockSite7;
            this.DotNetBarManagerMain.TopDockSite = this.DockSite3;
            // 
            // DockSite4
            // 
            this.DockSite4.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite4.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.DockSite4.DocumentDockContainer = new DevComponents.DotNetBar.DocumentDockContainer();
            this.DockSite4.Location = new System.Drawing.Point(5, 589);
            this.DockSite4.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite4.Name = "DockSite4";
            this.DockSite4.Size = new System.Drawing.Size(1323, 0);
            this.DockSite4.TabIndex = 4;
            this.DockSite4.TabStop = false;
            // 
            // DockSite9
            // 
            this.DockSite9.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite9.Controls.Add(this.Bar1);
            this.DockSite9.Dock = System.Windows.Forms.DockStyle.Fill;
            this.DockSite9.DocumentDockContainer = new DevComponents.DotNetBar.DocumentDockContainer(new DevComponents.DotNetBar.DocumentBaseContainer[] {
            new DevComponents.DotNetBar.DocumentBarContainer(this.Bar1, 1323, 425)}, DevComponents.DotNetBar.eOrientation.Horizontal);
            this.DockSite9.Location = new System.Drawing.Point(5, 164);
            this.DockSite9.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite9.Name = "DockSite9";
            this.DockSite9.Size = new System.Drawing.Size(1323, 425);
            this.DockSite9.TabIndex = 9;
            this.DockSite9.TabStop = false;
            // 
            // Bar1
            // 
            // 
            // 
            // 
            this.Bar1.AccessibleDescription = "DotNetBar Bar (Bar1)";
            this.Bar1.AccessibleName = "DotNetBar Bar";
            this.Bar1.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping;
            this.Bar1.AlwaysDisplayDockTab = true;
            this.Bar1.CanCustomize = false;
            this.Bar1.CanDockDocument = true;
            this.Bar1.CanHide = true;
            this.Bar1.CanUndock = false;
            this.Bar1.Controls.Add(this.pdcUsers);
            this.Bar1.Controls.Add(this.pdcSubjects);
            this.Bar1.Controls.Add(this.pdcAssessments);
            this.Bar1.Controls.Add(this.pdcTemplates);
            this.Bar1.Controls.Add(this.pdcDetails);
            this.Bar1.Controls.Add(this.pdcUsergroups);
            this.Bar1.Controls.Add(this.pdcDatasets);
            this.Bar1.Controls.Add(this.pdcArchives);
            this.Bar1.DockTabAlignment = DevComponents.DotNetBar.eTabStripAlignment.Bottom;
            this.Bar1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Bar1.IsMaximized = false;
            this.Bar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.dciSubjects,
            this.dciAssessments,
            this.dciUsers,
            this.dciTemplates,
            this.dciDetails,
            this.dciUsergroups,
            this.dciDatasets,
            this.dciArchive});
            this.Bar1.LayoutType = DevComponents.DotNetBar.eLayoutType.DockContainer;
            this.Bar1.Location = new System.Drawing.Point(0, 0);
            this.Bar1.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.Bar1.Name = "Bar1";
            this.Bar1.SelectedDockTab = 2;
            this.Bar1.Size = new System.Drawing.Size(1323, 425);
            this.Bar1.Stretch = true;
            this.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.Bar1.TabIndex = 0;
            this.Bar1.TabNavigation = true;
            this.Bar1.TabStop = false;
            this.Bar1.DockTabChange += new DevComponents.DotNetBar.DotNetBarManager.DockTabChangeEventHandler(this.Bar1_DockTabChange);
            // 
            // pdcUsers
            // 
            this.pdcUsers.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcUsers.Controls.Add(this.sgUsers);
            this.pdcUsers.Controls.Add(this.BarUsers);
            this.pdcUsers.Controls.Add(this.PanelEx1);
            this.pdcUsers.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcUsers.Location = new System.Drawing.Point(3, 28);
            this.pdcUsers.Name = "pdcUsers";
            this.pdcUsers.Size = new System.Drawing.Size(1317, 394);
            this.pdcUsers.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcUsers.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcUsers.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcUsers.Style.GradientAngle = 90;
            this.pdcUsers.TabIndex = 38;
            // 
            // sgUsers
            // 
            this.sgUsers.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.sgUsers.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sgUsers.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed;
            this.sgUsers.ForeColor = System.Drawing.Color.Black;
            this.sgUsers.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.sgUsers.Location = new System.Drawing.Point(0, 27);
            this.sgUsers.Name = "sgUsers";
            this.sgUsers.Size = new System.Drawing.Size(1317, 342);
            this.sgUsers.TabIndex = 0;
            this.sgUsers.Text = "SuperGridControl1";
            this.sgUsers.SelectionChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEventArgs>(this.sgUsers_SelectionChanged);
            this.sgUsers.GotFocus += new System.EventHandler(this.sgUsers_GotFocus);
            this.sgUsers.MouseUp += new System.Windows.Forms.MouseEventHandler(this.sgUsers_MouseUp);
            // 
            // BarUsers
            // 
            this.BarUsers.AntiAlias = true;
            // 
            // 
            // 
            this.BarUsers.BackColor = System.Drawing.SystemColors.Control;
            this.BarUsers.CanHide = true;
            this.BarUsers.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarUsers.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarUsers.IsMaximized = false;
            this.BarUsers.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biEditUser,
            this.biDeleteInactiveUsers,
            this.biRefreshUsers,
            this.biRessourceplanning});
            this.BarUsers.Location = new System.Drawing.Point(0, 0);
            this.BarUsers.Name = "BarUsers";
            this.BarUsers.Size = new System.Drawing.Size(1317, 27);
            this.BarUsers.Stretch = true;
            this.BarUsers.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarUsers.TabIndex = 7;
            this.BarUsers.TabStop = false;
            this.BarUsers.Text = "Bar3";
            // 
            // biEditUser
            // 
            this.biEditUser.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biEditUser.Name = "biEditUser";
            this.biEditUser.Text = "%Delete";
            this.biEditUser.Click += new System.EventHandler(this.biEditUser_Click);
            // 
            // biDeleteInactiveUsers
            // 
            this.biDeleteInactiveUsers.BeginGroup = true;
            this.biDeleteInactiveUsers.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteInactiveUsers.Name = "biDeleteInactiveUsers";
            this.biDeleteInactiveUsers.Text = "%Delete";
            this.biDeleteInactiveUsers.Click += new System.EventHandler(this.biDeleteInactiveUsers_Click);
            // 
            // biRefreshUsers
            // 
            this.biRefreshUsers.BeginGroup = true;
            this.biRefreshUsers.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshUsers.Name = "biRefreshUsers";
            this.biRefreshUsers.Text = "%Delete";
            this.biRefreshUsers.Click += new System.EventHandler(this.biRefreshUsers_Click);
            // 
            // biRessourceplanning
            // 
            this.biRessourceplanning.BeginGroup = true;
            this.biRessourceplanning.Enabled = false;
            this.biRessourceplanning.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRessourceplanning.Name = "biRessourceplanning";
            this.biRessourceplanning.Text = "%Delete";
            this.biRessourceplanning.Click += new System.EventHandler(this.biRessourceplanning_Click);
            // 
            // PanelEx1
            // 
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.chkShowInactiveUsers);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 369);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Padding = new System.Windows.Forms.Padding(0, 4, 0, 0);
            this.PanelEx1.Size = new System.Drawing.Size(1317, 25);
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 35;
            // 
            // chkShowInactiveUsers
            // 
            // 
            // 
            // 
            this.chkShowInactiveUsers.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowInactiveUsers.Checked = true;
            this.chkShowInactiveUsers.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkShowInactiveUsers.CheckValue = "Y";
            this.chkShowInactiveUsers.Dock = System.Windows.Forms.DockStyle.Right;
            this.chkShowInactiveUsers.Location = new System.Drawing.Point(1198, 4);
            this.chkShowInactiveUsers.Name = "chkShowInactiveUsers";
            this.chkShowInactiveUsers.Size = new System.Drawing.Size(119, 21);
            this.chkShowInactiveUsers.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkShowInactiveUsers.TabIndex = 0;
            this.chkShowInactiveUsers.Text = "%inaktive Benutzer";
            this.chkShowInactiveUsers.Click += new System.EventHandler(this.chkShowInactiveUsers_Click);
            // 
            // pdcSubjects
            // 
            this.pdcSubjects.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcSubjects.Controls.Add(this.advSubjectsTree);
            this.pdcSubjects.Controls.Add(this.BarSubjects);
            this.pdcSubjects.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcSubjects.Location = new System.Drawing.Point(3, 28);
            this.pdcSubjects.Name = "pdcSubjects";
            this.pdcSubjects.Size = new System.Drawing.Size(1317, 394);
            this.pdcSubjects.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcSubjects.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcSubjects.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcSubjects.Style.GradientAngle = 90;
            this.pdcSubjects.TabIndex = 13;
            // 
            // advSubjectsTree
            // 
            this.advSubjectsTree.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advSubjectsTree.AllowExternalDrop = false;
            this.advSubjectsTree.BackColor = System.Drawing.SystemColors.Window;
            // 
            // 
            // 
            this.advSubjectsTree.BackgroundStyle.Class = "TreeBorderKey";
            this.advSubjectsTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.advSubjectsTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.advSubjectsTree.DoubleClickTogglesNode = false;
            this.advSubjectsTree.DragDropNodeCopyEnabled = false;
            this.advSubjectsTree.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.advSubjectsTree.Location = new System.Drawing.Point(0, 27);
            this.advSubjectsTree.MultiSelect = true;
            this.advSubjectsTree.Name = "advSubjectsTree";
            this.advSubjectsTree.NodesConnector = this.NodeConnector1;
            this.advSubjectsTree.NodeStyle = this.ElementStyle1;
            this.advSubjectsTree.PathSeparator = ";";
            this.advSubjectsTree.Size = new System.Drawing.Size(1317, 367);
            this.advSubjectsTree.Styles.Add(this.ElementStyle1);
            this.advSubjectsTree.TabIndex = 6;
            this.advSubjectsTree.Text = "AdvTree1";
            this.advSubjectsTree.SelectionChanged += new System.EventHandler(this.advSubjectsTree_SelectionChanged);
            this.advSubjectsTree.GotFocus += new System.EventHandler(this.advSubjectsTree_GotFocus);
            this.advSubjectsTree.KeyDown += new System.Windows.Forms.KeyEventHandler(this.advSubjectsTree_KeyDown);
            this.advSubjectsTree.MouseUp += new System.Windows.Forms.MouseEventHandler(this.advSubjectsTree_MouseUp);
            // 
            // NodeConnector1
            // 
            this.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText;
            // 
            // ElementStyle1
            // 
            this.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ElementStyle1.Name = "ElementStyle1";
            this.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText;
            // 
            // BarSubjects
            // 
            this.BarSubjects.AntiAlias = true;
            // 
            // 
            // 
            this.BarSubjects.BackColor = System.Drawing.SystemColors.Control;
            this.BarSubjects.CanHide = true;
            this.BarSubjects.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarSubjects.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarSubjects.IsMaximized = false;
            this.BarSubjects.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biCreateSubject,
            this.biCreateSubjectsGroup,
            this.biEditSubjectOrGroup,
            this.biDeleteSubjectOrGroup,
            this.biRefreshSubjects});
            this.BarSubjects.Location = new System.Drawing.Point(0, 0);
            this.BarSubjects.Name = "BarSubjects";
            this.BarSubjects.Size = new System.Drawing.Size(1317, 27);
            this.BarSubjects.Stretch = true;
            this.BarSubjects.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarSubjects.TabIndex = 5;
            this.BarSubjects.TabStop = false;
            this.BarSubjects.Text = "Bar3";
            // 
            // biCreateSubject
            // 
            this.biCreateSubject.Enabled = false;
            this.biCreateSubject.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biCreateSubject.KeyTips = "ALT-E";
            this.biCreateSubject.Name = "biCreateSubject";
            this.biCreateSubject.Text = "%AddSubject";
            this.biCreateSubject.Click += new System.EventHandler(this.biCreateSubject_Click);
            // 
            // biCreateSubjectsGroup
            // 
            this.biCreateSubjectsGroup.Enabled = false;
            this.biCreateSubjectsGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biCreateSubjectsGroup.Name = "biCreateSubjectsGroup";
            this.biCreateSubjectsGroup.Text = "%AddSubjectsGroup";
            this.biCreateSubjectsGroup.Click += new System.EventHandler(this.biCreateSubjectsGroup_Click);
            // 
            // biEditSubjectOrGroup
            // 
            this.biEditSubjectOrGroup.BeginGroup = true;
            this.biEditSubjectOrGroup.Enabled = false;
            this.biEditSubjectOrGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biEditSubjectOrGroup.Name = "biEditSubjectOrGroup";
            this.biEditSubjectOrGroup.Text = "%Edit";
            this.biEditSubjectOrGroup.Click += new System.EventHandler(this.biEditSubjectOrGroup_Click);
            // 
            // biDeleteSubjectOrGroup
            // 
            this.biDeleteSubjectOrGroup.BeginGroup = true;
            this.biDeleteSubjectOrGroup.Enabled = false;
            this.biDeleteSubjectOrGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteSubjectOrGroup.Name = "biDeleteSubjectOrGroup";
            this.biDeleteSubjectOrGroup.Text = "%Delete";
            this.biDeleteSubjectOrGroup.Click += new System.EventHandler(this.biDeleteSubjectOrGroup_Click);
            // 
            // biRefreshSubjects
            // 
            this.biRefreshSubjects.BeginGroup = true;
            this.biRefreshSubjects.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshSubjects.Name = "biRefreshSubjects";
            this.biRefreshSubjects.Text = "%Refresh";
            this.biRefreshSubjects.Click += new System.EventHandler(this.biRefreshSubjects_Click);
            // 
            // pdcAssessments
            // 
            this.pdcAssessments.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcAssessments.Controls.Add(this.pnlScheduleControl);
            this.pdcAssessments.Controls.Add(this.pnlListView);
            this.pdcAssessments.Controls.Add(this.pnlCalendarControl);
            this.pdcAssessments.Controls.Add(this.pnlAssessmentsFooter);
            this.pdcAssessments.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcAssessments.Location = new System.Drawing.Point(3, 28);
            this.pdcAssessments.Name = "pdcAssessments";
            this.pdcAssessments.Padding = new System.Windows.Forms.Padding(0, 1, 0, 0);
            this.pdcAssessments.Size = new System.Drawing.Size(1317, 394);
            this.pdcAssessments.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcAssessments.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcAssessments.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcAssessments.Style.GradientAngle = 90;
            this.pdcAssessments.TabIndex = 21;
            // 
            // pnlScheduleControl
            // 
            this.pnlScheduleControl.Controls.Add(this.ScheduleSplitter);
            this.pnlScheduleControl.Location = new System.Drawing.Point(320, 42);
            this.pnlScheduleControl.Name = "pnlScheduleControl";
            this.pnlScheduleControl.Size = new System.Drawing.Size(776, 280);
            this.pnlScheduleControl.TabIndex = 35;
            this.pnlScheduleControl.Visible = false;
            // 
            // ScheduleSplitter
            // 
            this.ScheduleSplitter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ScheduleSplitter.Horizontal = false;
            this.ScheduleSplitter.IsSplitterFixed = true;
            this.ScheduleSplitter.Location = new System.Drawing.Point(2, 2);
            this.ScheduleSplitter.Name = "ScheduleSplitter";
            // 
            // ScheduleSplitter.Panel1
            // 
            this.ScheduleSplitter.Panel1.Controls.Add(this.scAssessments);
            this.ScheduleSplitter.Panel1.Text = "Panel1";
            // 
            // ScheduleSplitter.Panel2
            // 
            this.ScheduleSplitter.Panel2.Controls.Add(this.RangeControl1);
            this.ScheduleSplitter.Panel2.Text = "Panel2";
            this.ScheduleSplitter.Size = new System.Drawing.Size(772, 276);
            this.ScheduleSplitter.SplitterPosition = 266;
            this.ScheduleSplitter.TabIndex = 2;
            // 
            // pnlListView
            // 
            this.pnlListView.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlListView.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlListView.Controls.Add(this.sgAssessments);
            this.pnlListView.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlListView.Location = new System.Drawing.Point(54, 53);
            this.pnlListView.Name = "pnlListView";
            this.pnlListView.Size = new System.Drawing.Size(172, 202);
            this.pnlListView.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlListView.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.pnlListView.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.pnlListView.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlListView.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlListView.Style.GradientAngle = 90;
            this.pnlListView.TabIndex = 18;
            this.pnlListView.Text = "PanelEx2";
            // 
            // sgAssessments
            // 
            this.sgAssessments.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.sgAssessments.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sgAssessments.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed;
            this.sgAssessments.ForeColor = System.Drawing.Color.Black;
            this.sgAssessments.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.sgAssessments.Location = new System.Drawing.Point(0, 0);
            this.sgAssessments.Name = "sgAssessments";
            this.sgAssessments.Size = new System.Drawing.Size(172, 202);
            this.sgAssessments.TabIndex = 1;
            this.sgAssessments.Text = "SuperGridControl1";
            this.sgAssessments.SelectionChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEventArgs>(this.sgAssessments_SelectionChanged);
            this.sgAssessments.GotFocus += new System.EventHandler(this.sgAssessments_GotFocus);
            this.sgAssessments.MouseUp += new System.Windows.Forms.MouseEventHandler(this.sgAssessments_MouseUp);
            // 
            // pnlCalendarControl
            // 
            this.pnlCalendarControl.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlCalendarControl.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlCalendarControl.Controls.Add(this.pnlFilter);
            this.pnlCalendarControl.Controls.Add(this.rmAssessmentView);
            this.pnlCalendarControl.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlCalendarControl.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlCalendarControl.Location = new System.Drawing.Point(0, 1);
            this.pnlCalendarControl.Name = "pnlCalendarControl";
            this.pnlCalendarControl.Padding = new System.Windows.Forms.Padding(5, 4, 5, 4);
            this.pnlCalendarControl.Size = new System.Drawing.Size(1317, 32);
            this.pnlCalendarControl.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlCalendarControl.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.pnlCalendarControl.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlCalendarControl.Style.BorderSide = DevComponents.DotNetBar.eBorderSide.Bottom;
            this.pnlCalendarControl.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlCalendarControl.Style.GradientAngle = 90;
            this.pnlCalendarControl.TabIndex = 6;
            // 
            // pnlFilter
            // 
            this.pnlFilter.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlFilter.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlFilter.Controls.Add(this.txtFilter);
            this.pnlFilter.Controls.Add(this.btnClearFilter);
            this.pnlFilter.Controls.Add(this.lblFilter);
            this.pnlFilter.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlFilter.Dock = System.Windows.Forms.DockStyle.Right;
            this.pnlFilter.Location = new System.Drawing.Point(1003, 4);
            this.pnlFilter.Name = "pnlFilter";
            this.pnlFilter.Padding = new System.Windows.Forms.Padding(0, 3, 4, 0);
            this.pnlFilter.Size = new System.Drawing.Size(285, 24);
            this.pnlFilter.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlFilter.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.pnlFilter.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlFilter.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlFilter.Style.GradientAngle = 90;
            this.pnlFilter.TabIndex = 18;
            // 
            // txtFilter
            // 
            this.txtFilter.BackColor = System.Drawing.Color.White;
            // 
            // 
            // 
            this.txtFilter.Border.Class = "TextBoxBorder";
            this.txtFilter.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtFilter.DisabledBackColor = System.Drawing.Color.White;
            this.txtFilter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtFilter.ForeColor = System.Drawing.Color.Black;
            this.txtFilter.Location = new System.Drawing.Point(35, 3);
            this.txtFilter.Name = "txtFilter";
            this.txtFilter.PreventEnterBeep = true;
            this.txtFilter.Size = new System.Drawing.Size(220, 20);
            this.txtFilter.TabIndex = 4;
            this.txtFilter.TextChanged += new System.EventHandler(this.TextFilter_TextChanged);
            // 
            // btnClearFilter
            // 
            this.btnClearFilter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnClearFilter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnClearFilter.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnClearFilter.Image = global::RenvaTix.Properties.Resources.Application16;
            this.btnClearFilter.Location = new System.Drawing.Point(255, 3);
            this.btnClearFilter.Name = "btnClearFilter";
            this.btnClearFilter.Size = new System.Drawing.Size(26, 21);
            this.btnClearFilter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnClearFilter.TabIndex = 6;
            this.btnClearFilter.Visible = false;
            this.btnClearFilter.Click += new System.EventHandler(this.btnClearFilter_Click);
            // 
            // lblFilter
            // 
            // 
            // 
            // 
            this.lblFilter.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblFilter.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblFilter.Location = new System.Drawing.Point(0, 3);
            this.lblFilter.Name = "lblFilter";
            this.lblFilter.Size = new System.Drawing.Size(35, 21);
            this.lblFilter.TabIndex = 5;
            this.lblFilter.Text = "Filter:";
            // 
            // rmAssessmentView
            // 
            this.rmAssessmentView.Colors.RadialMenuItemDisabledForeground = System.Drawing.Color.Empty;
            this.rmAssessmentView.Diameter = 200;
            this.rmAssessmentView.Dock = System.Windows.Forms.DockStyle.Right;
            this.rmAssessmentView.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.rmiAssessmentMonthView,
            this.rmiAssessmentYearView,
            this.rmiAssessmentTimelineView,
            this.rmiAssessmentListView});
            this.rmAssessmentView.Location = new System.Drawing.Point(1288, 4);
            this.rmAssessmentView.Name = "rmAssessmentView";
            this.rmAssessmentView.Size = new System.Drawing.Size(24, 24);
            this.rmAssessmentView.Symbol = "\uF073";
            this.rmAssessmentView.SymbolSize = 8F;
            this.rmAssessmentView.TabIndex = 2;
            this.rmAssessmentView.Text = "%Ansicht";
            this.rmAssessmentView.Click += new System.EventHandler(this.rmAssessmentView_Click);
            // 
            // rmiAssessmentMonthView
            // 
            this.rmiAssessmentMonthView.Name = "rmiAssessmentMonthView";
            this.rmiAssessmentMonthView.Text = "%Monat";
            this.rmiAssessmentMonthView.Click += new System.EventHandler(this.rmiAssessmentMonthView_Click);
            // 
            // rmiAssessmentYearView
            // 
            this.rmiAssessmentYearView.Name = "rmiAssessmentYearView";
            this.rmiAssessmentYearView.Text = "%Jahr";
            this.rmiAssessmentYearView.Click += new System.EventHandler(this.rmiAssessmentYearView_Click);
            // 
            // rmiAssessmentTimelineView
            // 
            this.rmiAssessmentTimelineView.Name = "rmiAssessmentTimelineView";
            this.rmiAssessmentTimelineView.Text = "%Zeitlinie";
            this.rmiAssessmentTimelineView.Click += new System.EventHandler(this.rmiAssessmentTimelineView_Click);
            // 
            // rmiAssessmentListView
            // 
            this.rmiAssessmentListView.Name = "rmiAssessmentListView";
            this.rmiAssessmentListView.Text = "%Liste";
            this.rmiAssessmentListView.Click += new System.EventHandler(this.rmiAssessmentListView_Click);
            // 
            // pnlAssessmentsFooter
            // 
            this.pnlAssessmentsFooter.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlAssessmentsFooter.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlAssessmentsFooter.Controls.Add(this.chkShowHideActivatedAssessments);
            this.pnlAssessmentsFooter.Controls.Add(this.chkShowHideDeactivatedAssessments);
            this.pnlAssessmentsFooter.Controls.Add(this.chkShowHideLockedAssessments);
            this.pnlAssessmentsFooter.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlAssessmentsFooter.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlAssessmentsFooter.Location = new System.Drawing.Point(0, 369);
            this.pnlAssessmentsFooter.Name = "pnlAssessmentsFooter";
            this.pnlAssessmentsFooter.Padding = new System.Windows.Forms.Padding(3, 4, 0, 0);
            this.pnlAssessmentsFooter.Size = new System.Drawing.Size(1317, 25);
            this.pnlAssessmentsFooter.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlAssessmentsFooter.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.pnlAssessmentsFooter.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.pnlAssessmentsFooter.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlAssessmentsFooter.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlAssessmentsFooter.Style.GradientAngle = 90;
            this.pnlAssessmentsFooter.TabIndex = 31;
            // 
            // chkShowHideActivatedAssessments
            // 
            // 
            // 
            // 
            this.chkShowHideActivatedAssessments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowHideActivatedAssessments.Checked = true;
            this.chkShowHideActivatedAssessments.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkShowHideActivatedAssessments.CheckValue = "Y";
            this.chkShowHideActivatedAssessments.Dock = System.Windows.Forms.DockStyle.Right;
            this.chkShowHideActivatedAssessments.Location = new System.Drawing.Point(1047, 4);
            this.chkShowHideActivatedAssessments.Name = "chkShowHideActivatedAssessments";
            this.chkShowHideActivatedAssessments.Size = new System.Drawing.Size(88, 21);
            this.chkShowHideActivatedAssessments.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkShowHideActivatedAssessments.TabIndex = 2;
            this.chkShowHideActivatedAssessments.Text = "%Freigegeben";
            this.chkShowHideActivatedAssessments.Click += new System.EventHandler(this.chkShowHideActivatedAssessments_Click);
            // 
            // chkShowHideDeactivatedAssessments
            // 
            // 
            // 
            // 
            this.chkShowHideDeactivatedAssessments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowHideDeactivatedAssessments.Checked = true;
            this.chkShowHideDeactivatedAssessments.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkShowHideDeactivatedAssessments.CheckValue = "Y";
            this.chkShowHideDeactivatedAssessments.Dock = System.Windows.Forms.DockStyle.Right;
            this.chkShowHideDeactivatedAssessments.Location = new System.Drawing.Point(1135, 4);
            this.chkShowHideDeactivatedAssessments.Name = "chkShowHideDeactivatedAssessments";
            this.chkShowHideDeactivatedAssessments.Size = new System.Drawing.Size(72, 21);
            this.chkShowHideDeactivatedAssessments.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkShowHideDeactivatedAssessments.TabIndex = 1;
            this.chkShowHideDeactivatedAssessments.Text = "%Gesperrt";
            this.chkShowHideDeactivatedAssessments.Click += new System.EventHandler(this.chkShowHideDeactivatedAssessments_Click);
            // 
            // chkShowHideLockedAssessments
            // 
            // 
            // 
            // 
            this.chkShowHideLockedAssessments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowHideLockedAssessments.Checked = true;
            this.chkShowHideLockedAssessments.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkShowHideLockedAssessments.CheckValue = "Y";
            this.chkShowHideLockedAssessments.Dock = System.Windows.Forms.DockStyle.Right;
            this.chkShowHideLockedAssessments.Location = new System.Drawing.Point(1207, 4);
            this.chkShowHideLockedAssessments.Name = "chkShowHideLockedAssessments";
            this.chkShowHideLockedAssessments.Size = new System.Drawing.Size(110, 21);
            this.chkShowHideLockedAssessments.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkShowHideLockedAssessments.TabIndex = 0;
            this.chkShowHideLockedAssessments.Text = "%Abgeschlossen";
            this.chkShowHideLockedAssessments.Click += new System.EventHandler(this.chkShowHideLockedAssessments_Click);
            // 
            // pdcTemplates
            // 
            this.pdcTemplates.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcTemplates.Controls.Add(this.sgTemplates);
            this.pdcTemplates.Controls.Add(this.BarTemplates);
            this.pdcTemplates.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcTemplates.Location = new System.Drawing.Point(3, 28);
            this.pdcTemplates.Name = "pdcTemplates";
            this.pdcTemplates.Size = new System.Drawing.Size(1317, 394);
            this.pdcTemplates.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcTemplates.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcTemplates.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcTemplates.Style.GradientAngle = 90;
            this.pdcTemplates.TabIndex = 43;
            // 
            // sgTemplates
            // 
            this.sgTemplates.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.sgTemplates.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sgTemplates.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed;
            this.sgTemplates.ForeColor = System.Drawing.Color.Black;
            this.sgTemplates.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.sgTemplates.Location = new System.Drawing.Point(0, 27);
            this.sgTemplates.Name = "sgTemplates";
            this.sgTemplates.PrimaryGrid.ColumnHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.ColumnHeaderClickBehavior.Select;
            this.sgTemplates.Size = new System.Drawing.Size(1317, 367);
            this.sgTemplates.TabIndex = 2;
            this.sgTemplates.Text = "SuperGridControl1";
            this.sgTemplates.SelectionChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEventArgs>(this.sgTemplates_SelectionChanged);
            this.sgTemplates.GotFocus += new System.EventHandler(this.sgTemplates_GotFocus);
            this.sgTemplates.KeyDown += new System.Windows.Forms.KeyEventHandler(this.sgTemplates_KeyDown);
            this.sgTemplates.MouseUp += new System.Windows.Forms.MouseEventHandler(this.sgTemplates_MouseUp);
            // 
            // BarTemplates
            // 
            this.BarTemplates.AntiAlias = true;
            // 
            // 
            // 
            this.BarTemplates.BackColor = System.Drawing.SystemColors.Control;
            this.BarTemplates.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarTemplates.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarTemplates.IsMaximized = false;
            this.BarTemplates.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biInstallTemplate,
            this.biDeleteTemplate,
            this.biRefreshTemplates,
            this.biDownloadTemplate});
            this.BarTemplates.Location = new System.Drawing.Point(0, 0);
            this.BarTemplates.Name = "BarTemplates";
            this.BarTemplates.Size = new System.Drawing.Size(1317, 27);
            this.BarTemplates.Stretch = true;
            this.BarTemplates.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarTemplates.TabIndex = 6;
            this.BarTemplates.TabStop = false;
            this.BarTemplates.Text = "Bar3";
            // 
            // biInstallTemplate
            // 
            this.biInstallTemplate.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biInstallTemplate.Name = "biInstallTemplate";
            this.biInstallTemplate.Text = "%Add";
            this.biInstallTemplate.Click += new System.EventHandler(this.biInstallTemplate_Click);
            // 
            // biDeleteTemplate
            // 
            this.biDeleteTemplate.BeginGroup = true;
            this.biDeleteTemplate.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteTemplate.Name = "biDeleteTemplate";
            this.biDeleteTemplate.Text = "%Delete";
            this.biDeleteTemplate.Click += new System.EventHandler(this.biDeleteTemplate_Click);
            // 
            // biRefreshTemplates
            // 
            this.biRefreshTemplates.BeginGroup = true;
            this.biRefreshTemplates.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshTemplates.Name = "biRefreshTemplates";
            this.biRefreshTemplates.Text = "%Delete";
            this.biRefreshTemplates.Click += new System.EventHandler(this.biRefreshTemplates_Click);
            // 
            // biDownloadTemplate
            // 
            this.biDownloadTemplate.BeginGroup = true;
            this.biDownloadTemplate.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDownloadTemplate.Name = "biDownloadTemplate";
            this.biDownloadTemplate.Text = "%Download";
            this.biDownloadTemplate.Click += new System.EventHandler(this.biDownloadTemplate_Click);
            // 
            // pdcDetails
            // 
            this.pdcDetails.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcDetails.Controls.Add(this.pnlDetailsAll);
            this.pdcDetails.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcDetails.Location = new System.Drawing.Point(3, 28);
            this.pdcDetails.Name = "pdcDetails";
            this.pdcDetails.Size = new System.Drawing.Size(1317, 394);
            this.pdcDetails.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcDetails.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcDetails.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcDetails.Style.GradientAngle = 90;
            this.pdcDetails.TabIndex = 51;
            this.pdcDetails.Resize += new System.EventHandler(this.pdcDetails_Resize);
            // 
            // pnlDetailsAll
            // 
            this.pnlDetailsAll.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.pnlDetailsAll.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlDetailsAll.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pnlDetailsAll.DisabledBackColor = System.Drawing.Color.Empty;
            this.pnlDetailsAll.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlDetailsAll.Location = new System.Drawing.Point(0, 0);
            this.pnlDetailsAll.Name = "pnlDetailsAll";
            this.pnlDetailsAll.Size = new System.Drawing.Size(1317, 394);
            this.pnlDetailsAll.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlDetailsAll.Style.BackColor1.Color = System.Drawing.Color.FromArgb(((int)(((byte)(241)))), ((int)(((byte)(241)))), ((int)(((byte)(241)))));
            this.pnlDetailsAll.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.pnlDetailsAll.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlDetailsAll.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlDetailsAll.Style.GradientAngle = 90;
            this.pnlDetailsAll.TabIndex = 4;
            // 
            // pdcUsergroups
            // 
            this.pdcUsergroups.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcUsergroups.Controls.Add(this.sgUsergroups);
            this.pdcUsergroups.Controls.Add(this.BarUsergroups);
            this.pdcUsergroups.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcUsergroups.Location = new System.Drawing.Point(3, 28);
            this.pdcUsergroups.Name = "pdcUsergroups";
            this.pdcUsergroups.Size = new System.Drawing.Size(1317, 394);
            this.pdcUsergroups.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcUsergroups.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcUsergroups.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcUsergroups.Style.GradientAngle = 90;
            this.pdcUsergroups.TabIndex = 67;
            // 
            // sgUsergroups
            // 
            this.sgUsergroups.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.sgUsergroups.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sgUsergroups.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed;
            this.sgUsergroups.ForeColor = System.Drawing.Color.Black;
            this.sgUsergroups.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.sgUsergroups.Location = new System.Drawing.Point(0, 27);
            this.sgUsergroups.Name = "sgUsergroups";
            this.sgUsergroups.Size = new System.Drawing.Size(1317, 367);
            this.sgUsergroups.TabIndex = 0;
            this.sgUsergroups.Text = "SuperGridControl1";
            this.sgUsergroups.SelectionChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEventArgs>(this.sgUsergroups_SelectionChanged);
            this.sgUsergroups.GotFocus += new System.EventHandler(this.sgUsergroups_GotFocus);
            this.sgUsergroups.KeyDown += new System.Windows.Forms.KeyEventHandler(this.sgUsergroups_KeyDown);
            this.sgUsergroups.MouseUp += new System.Windows.Forms.MouseEventHandler(this.sgUsergroups_MouseUp);
            // 
            // BarUsergroups
            // 
            this.BarUsergroups.AntiAlias = true;
            // 
            // 
            // 
            this.BarUsergroups.BackColor = System.Drawing.SystemColors.Control;
            this.BarUsergroups.CanHide = true;
            this.BarUsergroups.Controls.Add(this.Bar2);
            this.BarUsergroups.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarUsergroups.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarUsergroups.IsMaximized = false;
            this.BarUsergroups.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biAddUsergroup,
            this.biEditUsergroup,
            this.biDeleteUsergroup,
            this.biRefreshUsergroups});
            this.BarUsergroups.Location = new System.Drawing.Point(0, 0);
            this.BarUsergroups.Name = "BarUsergroups";
            this.BarUsergroups.Size = new System.Drawing.Size(1317, 27);
            this.BarUsergroups.Stretch = true;
            this.BarUsergroups.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarUsergroups.TabIndex = 4;
            this.BarUsergroups.TabStop = false;
            this.BarUsergroups.Text = "Bar2";
            // 
            // Bar2
            // 
            this.Bar2.AntiAlias = true;
            this.Bar2.DockSide = DevComponents.DotNetBar.eDockSide.Top;
            this.Bar2.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.Bar2.IsMaximized = false;
            this.Bar2.Location = new System.Drawing.Point(151, 12);
            this.Bar2.Name = "Bar2";
            this.Bar2.Size = new System.Drawing.Size(75, 25);
            this.Bar2.Stretch = true;
            this.Bar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.Bar2.TabIndex = 0;
            this.Bar2.TabStop = false;
            this.Bar2.Text = "Bar2";
            // 
            // biAddUsergroup
            // 
            this.biAddUsergroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biAddUsergroup.Name = "biAddUsergroup";
            this.biAddUsergroup.Text = "%Add";
            this.biAddUsergroup.Click += new System.EventHandler(this.biAddUsergroup_Click);
            // 
            // biEditUsergroup
            // 
            this.biEditUsergroup.BeginGroup = true;
            this.biEditUsergroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biEditUsergroup.Name = "biEditUsergroup";
            this.biEditUsergroup.Text = "%Edit";
            this.biEditUsergroup.Click += new System.EventHandler(this.biEditUsergroup_Click);
            // 
            // biDeleteUsergroup
            // 
            this.biDeleteUsergroup.BeginGroup = true;
            this.biDeleteUsergroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteUsergroup.Name = "biDeleteUsergroup";
            this.biDeleteUsergroup.Text = "%Delete";
            this.biDeleteUsergroup.Click += new System.EventHandler(this.biDeleteUsergroup_Click);
            // 
            // biRefreshUsergroups
            // 
            this.biRefreshUsergroups.BeginGroup = true;
            this.biRefreshUsergroups.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshUsergroups.Name = "biRefreshUsergroups";
            this.biRefreshUsergroups.Text = "%Edit";
            this.biRefreshUsergroups.Click += new System.EventHandler(this.biRefreshUsergroups_Click);
            // 
            // pdcArchives
            // 
            this.pdcArchives.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcArchives.Controls.Add(this.advArchivesTree);
            this.pdcArchives.Controls.Add(this.BarArchives);
            this.pdcArchives.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcArchives.Location = new System.Drawing.Point(3, 28);
            this.pdcArchives.Name = "pdcArchives";
            this.pdcArchives.Size = new System.Drawing.Size(1317, 394);
            this.pdcArchives.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcArchives.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcArchives.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcArchives.Style.GradientAngle = 90;
            this.pdcArchives.TabIndex = 82;
            // 
            // advArchivesTree
            // 
            this.advArchivesTree.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advArchivesTree.AllowExternalDrop = false;
            this.advArchivesTree.BackColor = System.Drawing.SystemColors.Window;
            // 
            // 
            // 
            this.advArchivesTree.BackgroundStyle.Class = "TreeBorderKey";
            this.advArchivesTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.advArchivesTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.advArchivesTree.DoubleClickTogglesNode = false;
            this.advArchivesTree.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.advArchivesTree.Location = new System.Drawing.Point(0, 27);
            this.advArchivesTree.Name = "advArchivesTree";
            this.advArchivesTree.NodesConnector = this.NodeConnector3;
            this.advArchivesTree.NodeStyle = this.ElementStyle3;
            this.advArchivesTree.PathSeparator = ";";
            this.advArchivesTree.Size = new System.Drawing.Size(1317, 367);
            this.advArchivesTree.Styles.Add(this.ElementStyle3);
            this.advArchivesTree.TabIndex = 0;
            this.advArchivesTree.Text = "AdvTree1";
            this.advArchivesTree.SelectionChanged += new System.EventHandler(this.advArchivesTree_SelectionChanged);
            this.advArchivesTree.GotFocus += new System.EventHandler(this.advArchivesTree_GotFocus);
            this.advArchivesTree.MouseUp += new System.Windows.Forms.MouseEventHandler(this.advArchivesTree_MouseUp);
            // 
            // NodeConnector3
            // 
            this.NodeConnector3.LineColor = System.Drawing.SystemColors.ControlText;
            // 
            // ElementStyle3
            // 
            this.ElementStyle3.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ElementStyle3.Name = "ElementStyle3";
            this.ElementStyle3.TextColor = System.Drawing.SystemColors.ControlText;
            // 
            // BarArchives
            // 
            this.BarArchives.AntiAlias = true;
            // 
            // 
            // 
            this.BarArchives.BackColor = System.Drawing.SystemColors.Control;
            this.BarArchives.CanHide = true;
            this.BarArchives.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarArchives.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarArchives.IsMaximized = false;
            this.BarArchives.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biCreateArchivesGroup,
            this.biEditArchiveOrGroup,
            this.biDeleteArchivesGroup,
            this.biRefreshArchives});
            this.BarArchives.Location = new System.Drawing.Point(0, 0);
            this.BarArchives.Name = "BarArchives";
            this.BarArchives.Size = new System.Drawing.Size(1317, 27);
            this.BarArchives.Stretch = true;
            this.BarArchives.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarArchives.TabIndex = 7;
            this.BarArchives.TabStop = false;
            this.BarArchives.Text = "Bar3";
            // 
            // biCreateArchivesGroup
            // 
            this.biCreateArchivesGroup.BeginGroup = true;
            this.biCreateArchivesGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biCreateArchivesGroup.Name = "biCreateArchivesGroup";
            this.biCreateArchivesGroup.Text = "%AddSubjectsGroup";
            this.biCreateArchivesGroup.Click += new System.EventHandler(this.biCreateArchivesGroup_Click);
            // 
            // biEditArchiveOrGroup
            // 
            this.biEditArchiveOrGroup.Enabled = false;
            this.biEditArchiveOrGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biEditArchiveOrGroup.Name = "biEditArchiveOrGroup";
            this.biEditArchiveOrGroup.Text = "%AddSubject";
            this.biEditArchiveOrGroup.Click += new System.EventHandler(this.biEditArchive_Click);
            // 
            // biDeleteArchivesGroup
            // 
            this.biDeleteArchivesGroup.BeginGroup = true;
            this.biDeleteArchivesGroup.Enabled = false;
            this.biDeleteArchivesGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteArchivesGroup.Name = "biDeleteArchivesGroup";
            this.biDeleteArchivesGroup.Text = "%Delete";
            this.biDeleteArchivesGroup.Click += new System.EventHandler(this.biDeleteArchivesGroup_Click);
            // 
            // biRefreshArchives
            // 
            this.biRefreshArchives.BeginGroup = true;
            this.biRefreshArchives.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshArchives.Name = "biRefreshArchives";
            this.biRefreshArchives.Text = "%Edit";
            this.biRefreshArchives.Click += new System.EventHandler(this.biRefreshArchives_Click);
            // 
            // pdcDatasets
            // 
            this.pdcDatasets.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pdcDatasets.Controls.Add(this.advDatasetsTree);
            this.pdcDatasets.Controls.Add(this.BarDatasets);
            this.pdcDatasets.DisabledBackColor = System.Drawing.Color.Empty;
            this.pdcDatasets.Location = new System.Drawing.Point(3, 28);
            this.pdcDatasets.Name = "pdcDatasets";
            this.pdcDatasets.Size = new System.Drawing.Size(1317, 394);
            this.pdcDatasets.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pdcDatasets.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.pdcDatasets.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.pdcDatasets.Style.GradientAngle = 90;
            this.pdcDatasets.TabIndex = 59;
            // 
            // advDatasetsTree
            // 
            this.advDatasetsTree.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advDatasetsTree.AllowExternalDrop = false;
            this.advDatasetsTree.BackColor = System.Drawing.SystemColors.Window;
            // 
            // 
            // 
            this.advDatasetsTree.BackgroundStyle.Class = "TreeBorderKey";
            this.advDatasetsTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.advDatasetsTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.advDatasetsTree.DoubleClickTogglesNode = false;
            this.advDatasetsTree.DragDropNodeCopyEnabled = false;
            this.advDatasetsTree.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.advDatasetsTree.Location = new System.Drawing.Point(0, 27);
            this.advDatasetsTree.MultiSelect = true;
            this.advDatasetsTree.Name = "advDatasetsTree";
            this.advDatasetsTree.NodesConnector = this.NodeConnector2;
            this.advDatasetsTree.NodeStyle = this.ElementStyle2;
            this.advDatasetsTree.PathSeparator = ";";
            this.advDatasetsTree.Size = new System.Drawing.Size(1317, 367);
            this.advDatasetsTree.Styles.Add(this.ElementStyle2);
            this.advDatasetsTree.TabIndex = 9;
            this.advDatasetsTree.Text = "AdvTree1";
            this.advDatasetsTree.SelectionChanged += new System.EventHandler(this.advDatasetsTree_SelectionChanged);
            this.advDatasetsTree.GotFocus += new System.EventHandler(this.advDatasetsTree_GotFocus);
            this.advDatasetsTree.KeyDown += new System.Windows.Forms.KeyEventHandler(this.advDatasetsTree_KeyDown);
            this.advDatasetsTree.MouseUp += new System.Windows.Forms.MouseEventHandler(this.advDatasetsTree_MouseUp);
            // 
            // NodeConnector2
            // 
            this.NodeConnector2.LineColor = System.Drawing.SystemColors.ControlText;
            // 
            // ElementStyle2
            // 
            this.ElementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ElementStyle2.Name = "ElementStyle2";
            this.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText;
            // 
            // BarDatasets
            // 
            this.BarDatasets.AntiAlias = true;
            // 
            // 
            // 
            this.BarDatasets.BackColor = System.Drawing.SystemColors.Control;
            this.BarDatasets.CanHide = true;
            this.BarDatasets.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarDatasets.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarDatasets.IsMaximized = false;
            this.BarDatasets.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biInstallDatasetFromFile,
            this.biInstallDatasetFromBookings,
            this.biInstallDatasetFromAssessment,
            this.biCreateDatasetsGroup,
            this.biEditDatasetOrGroup,
            this.biDeleteDatasetOrGroup,
            this.biRefreshDatasets,
            this.biDownloadDataset});
            this.BarDatasets.Location = new System.Drawing.Point(0, 0);
            this.BarDatasets.Name = "BarDatasets";
            this.BarDatasets.Size = new System.Drawing.Size(1317, 27);
            this.BarDatasets.Stretch = true;
            this.BarDatasets.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarDatasets.TabIndex = 8;
            this.BarDatasets.TabStop = false;
            this.BarDatasets.Text = "Bar3";
            // 
            // biInstallDatasetFromFile
            // 
            this.biInstallDatasetFromFile.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biInstallDatasetFromFile.Name = "biInstallDatasetFromFile";
            this.biInstallDatasetFromFile.Text = "%Installieren";
            this.biInstallDatasetFromFile.Click += new System.EventHandler(this.biInstallDatasetFromFile_Click);
            // 
            // biInstallDatasetFromBookings
            // 
            this.biInstallDatasetFromBookings.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biInstallDatasetFromBookings.Name = "biInstallDatasetFromBookings";
            this.biInstallDatasetFromBookings.Text = "%Installieren";
            this.biInstallDatasetFromBookings.Click += new System.EventHandler(this.biInstallDatasetFromBookings_Click);
            // 
            // biInstallDatasetFromAssessment
            // 
            this.biInstallDatasetFromAssessment.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biInstallDatasetFromAssessment.Name = "biInstallDatasetFromAssessment";
            this.biInstallDatasetFromAssessment.Text = "%Installieren";
            this.biInstallDatasetFromAssessment.Click += new System.EventHandler(this.biInstallDatasetFromAssessment_Click);
            // 
            // biCreateDatasetsGroup
            // 
            this.biCreateDatasetsGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biCreateDatasetsGroup.Name = "biCreateDatasetsGroup";
            this.biCreateDatasetsGroup.Text = "%Installieren";
            this.biCreateDatasetsGroup.Click += new System.EventHandler(this.biCreateDatasetsGroup_Click);
            // 
            // biEditDatasetOrGroup
            // 
            this.biEditDatasetOrGroup.BeginGroup = true;
            this.biEditDatasetOrGroup.Enabled = false;
            this.biEditDatasetOrGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biEditDatasetOrGroup.Name = "biEditDatasetOrGroup";
            this.biEditDatasetOrGroup.Text = "%Bearbeiten";
            this.biEditDatasetOrGroup.Click += new System.EventHandler(this.biEditDatasetOrGroup_Click);
            // 
            // biDeleteDatasetOrGroup
            // 
            this.biDeleteDatasetOrGroup.BeginGroup = true;
            this.biDeleteDatasetOrGroup.Enabled = false;
            this.biDeleteDatasetOrGroup.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDeleteDatasetOrGroup.Name = "biDeleteDatasetOrGroup";
            this.biDeleteDatasetOrGroup.Text = "%Delete";
            this.biDeleteDatasetOrGroup.Click += new System.EventHandler(this.biDeleteDatasetOrGroup_Click);
            // 
            // biRefreshDatasets
            // 
            this.biRefreshDatasets.BeginGroup = true;
            this.biRefreshDatasets.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biRefreshDatasets.Name = "biRefreshDatasets";
            this.biRefreshDatasets.Text = "%Delete";
            this.biRefreshDatasets.Click += new System.EventHandler(this.biRefreshDatasets_Click);
            // 
            // biDownloadDataset
            // 
            this.biDownloadDataset.BeginGroup = true;
            this.biDownloadDataset.Image = global::RenvaTix.Properties.Resources.Application16;
            this.biDownloadDataset.Name = "biDownloadDataset";
            this.biDownloadDataset.Text = "%Download";
            this.biDownloadDataset.Click += new System.EventHandler(this.biDownloadDataset_Click);
            // 
            // dciSubjects
            // 
            this.dciSubjects.Control = this.pdcSubjects;
            this.dciSubjects.Image = ((System.Drawing.Image)(resources.GetObject("dciSubjects.Image")));
            this.dciSubjects.Name = "dciSubjects";
            this.dciSubjects.Text = "%Gegenstände";
            this.dciSubjects.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciSubjects_MouseUp);
            // 
            // dciAssessments
            // 
            this.dciAssessments.Control = this.pdcAssessments;
            this.dciAssessments.Image = ((System.Drawing.Image)(resources.GetObject("dciAssessments.Image")));
            this.dciAssessments.Name = "dciAssessments";
            this.dciAssessments.Text = "%Prüfungen";
            this.dciAssessments.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciAssessments_MouseUp);
            // 
            // dciUsers
            // 
            this.dciUsers.Control = this.pdcUsers;
            this.dciUsers.Image = ((System.Drawing.Image)(resources.GetObject("dciUsers.Image")));
            this.dciUsers.Name = "dciUsers";
            this.dciUsers.Text = "%Benutzer";
            this.dciUsers.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciUsers_MouseUp);
            // 
            // dciTemplates
            // 
            this.dciTemplates.Control = this.pdcTemplates;
            this.dciTemplates.Image = ((System.Drawing.Image)(resources.GetObject("dciTemplates.Image")));
            this.dciTemplates.Name = "dciTemplates";
            this.dciTemplates.Text = "%Vorlagen";
            this.dciTemplates.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciTemplates_MouseUp);
            // 
            // dciDetails
            // 
            this.dciDetails.Control = this.pdcDetails;
            this.dciDetails.Image = ((System.Drawing.Image)(resources.GetObject("dciDetails.Image")));
            this.dciDetails.Name = "dciDetails";
            this.dciDetails.Text = "%Details";
            // 
            // dciUsergroups
            // 
            this.dciUsergroups.Control = this.pdcUsergroups;
            this.dciUsergroups.Image = ((System.Drawing.Image)(resources.GetObject("dciUsergroups.Image")));
            this.dciUsergroups.Name = "dciUsergroups";
            this.dciUsergroups.Text = "%Benutzergruppen";
            this.dciUsergroups.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciUsergroups_MouseUp);
            // 
            // dciDatasets
            // 
            this.dciDatasets.Control = this.pdcDatasets;
            this.dciDatasets.Image = global::RenvaTix.Properties.Resources.Application16;
            this.dciDatasets.Name = "dciDatasets";
            this.dciDatasets.Text = "%Datensets";
            this.dciDatasets.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciDatasets_MouseUp);
            // 
            // dciArchive
            // 
            this.dciArchive.Control = this.pdcArchives;
            this.dciArchive.Name = "dciArchive";
            this.dciArchive.Text = "%Archiv";
            this.dciArchive.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dciArchives_MouseUp);
            // 
            // DockSite1
            // 
            this.DockSite1.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite1.Dock = System.Windows.Forms.DockStyle.Left;
            this.DockSite1.DocumentDockContainer = new DevComponents.DotNetBar.DocumentDockContainer();
            this.DockSite1.Location = new System.Drawing.Point(5, 164);
            this.DockSite1.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite1.Name = "DockSite1";
            this.DockSite1.Size = new System.Drawing.Size(0, 425);
            this.DockSite1.TabIndex = 1;
            this.DockSite1.TabStop = false;
            // 
            // DockSite2
            // 
            this.DockSite2.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite2.Dock = System.Windows.Forms.DockStyle.Right;
            this.DockSite2.DocumentDockContainer = new DevComponents.DotNetBar.DocumentDockContainer();
            this.DockSite2.Location = new System.Drawing.Point(1328, 164);
            this.DockSite2.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite2.Name = "DockSite2";
            this.DockSite2.Size = new System.Drawing.Size(0, 425);
            this.DockSite2.TabIndex = 2;
            this.DockSite2.TabStop = false;
            // 
            // DockSite8
            // 
            this.DockSite8.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite8.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.DockSite8.Location = new System.Drawing.Point(5, 589);
            this.DockSite8.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite8.Name = "DockSite8";
            this.DockSite8.Size = new System.Drawing.Size(1323, 0);
            this.DockSite8.TabIndex = 8;
            this.DockSite8.TabStop = false;
            // 
            // DockSite5
            // 
            this.DockSite5.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite5.Dock = System.Windows.Forms.DockStyle.Left;
            this.DockSite5.Location = new System.Drawing.Point(5, 1);
            this.DockSite5.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite5.Name = "DockSite5";
            this.DockSite5.Size = new System.Drawing.Size(0, 588);
            this.DockSite5.TabIndex = 5;
            this.DockSite5.TabStop = false;
            // 
            // DockSite6
            // 
            this.DockSite6.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite6.Dock = System.Windows.Forms.DockStyle.Right;
            this.DockSite6.Location = new System.Drawing.Point(1328, 1);
            this.DockSite6.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite6.Name = "DockSite6";
            this.DockSite6.Size = new System.Drawing.Size(0, 588);
            this.DockSite6.TabIndex = 6;
            this.DockSite6.TabStop = false;
            // 
            // DockSite7
            // 
            this.DockSite7.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite7.Dock = System.Windows.Forms.DockStyle.Top;
            this.DockSite7.Location = new System.Drawing.Point(5, 1);
            this.DockSite7.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite7.Name = "DockSite7";
            this.DockSite7.Size = new System.Drawing.Size(1323, 0);
            this.DockSite7.TabIndex = 7;
            this.DockSite7.TabStop = false;
            // 
            // DockSite3
            // 
            this.DockSite3.AccessibleRole = System.Windows.Forms.AccessibleRole.Window;
            this.DockSite3.Dock = System.Windows.Forms.DockStyle.Top;
            this.DockSite3.DocumentDockContainer = new DevComponents.DotNetBar.DocumentDockContainer();
            this.DockSite3.Location = new System.Drawing.Point(5, 1);
            this.DockSite3.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.DockSite3.Name = "DockSite3";
            this.DockSite3.Size = new System.Drawing.Size(1323, 0);
            this.DockSite3.TabIndex = 3;
            this.DockSite3.TabStop = false;
            // 
            // ComboItem1
            // 
            this.ComboItem1.Text = "Gegenstand, Art und Umfang der Prüfung";
            // 
            // ComboItem2
            // 
            this.ComboItem2.Text = "Alles";
            // 
            // ComboItem3
            // 
            this.ComboItem3.FontSize = 20F;
            this.ComboItem3.Text = "Gegenstand, Art und Umfang der Prüfung";
            // 
            // LayoutGroup2
            // 
            this.LayoutGroup2.Height = 100;
            this.LayoutGroup2.MinSize = new System.Drawing.Size(120, 32);
            this.LayoutGroup2.Name = "LayoutGroup2";
            this.LayoutGroup2.TextPosition = DevComponents.DotNetBar.Layout.eLayoutPosition.Top;
            this.LayoutGroup2.Width = 200;
            this.LayoutGroup2.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Pixel;
            // 
            // LayoutGroup3
            // 
            this.LayoutGroup3.Height = 100;
            this.LayoutGroup3.MinSize = new System.Drawing.Size(120, 32);
            this.LayoutGroup3.Name = "LayoutGroup3";
            this.LayoutGroup3.TextPosition = DevComponents.DotNetBar.Layout.eLayoutPosition.Top;
            this.LayoutGroup3.Width = 200;
            this.LayoutGroup3.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Pixel;
            // 
            // msbStatus
            // 
            // 
            // 
            // 
            this.msbStatus.BackgroundStyle.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.msbStatus.BackgroundStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.msbStatus.BackgroundStyle.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.msbStatus.BackgroundStyle.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.msbStatus.BackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.msbStatus.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.msbStatus.ContainerControlProcessDialogKey = true;
            this.msbStatus.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.msbStatus.DragDropSupport = true;
            this.msbStatus.Font = new System.Drawing.Font("Segoe UI", 10.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.msbStatus.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lblServerStatus,
            this.lblSessionID});
            this.msbStatus.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.msbStatus.Location = new System.Drawing.Point(5, 589);
            this.msbStatus.Name = "msbStatus";
            this.msbStatus.Size = new System.Drawing.Size(1323, 22);
            this.msbStatus.TabIndex = 11;
            this.msbStatus.Text = "MetroStatusBar1";
            // 
            // lblServerStatus
            // 
            this.lblServerStatus.ForeColor = System.Drawing.Color.Gray;
            this.lblServerStatus.Name = "lblServerStatus";
            // 
            // lblSessionID
            // 
            this.lblSessionID.ForeColor = System.Drawing.Color.Gray;
            this.lblSessionID.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far;
            this.lblSessionID.Name = "lblSessionID";
            this.lblSessionID.TextAlignment = System.Drawing.StringAlignment.Far;
            // 
            // ButtonItem1
            // 
            this.ButtonItem1.BeginGroup = true;
            this.ButtonItem1.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.ButtonItem1.Image = global::RenvaTix.Properties.Resources.Application32;
            this.ButtonItem1.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.ButtonItem1.Name = "ButtonItem1";
            this.ButtonItem1.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F11);
            this.ButtonItem1.SubItemsExpandWidth = 14;
            this.ButtonItem1.Text = "%Wordbericht erzeugen";
            // 
            // ButtonItem2
            // 
            this.ButtonItem2.BeginGroup = true;
            this.ButtonItem2.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.ButtonItem2.Image = global::RenvaTix.Properties.Resources.Application32;
            this.ButtonItem2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.ButtonItem2.Name = "ButtonItem2";
            this.ButtonItem2.Shortcuts.Add(DevComponents.DotNetBar.eShortcut.F11);
            this.ButtonItem2.SubItemsExpandWidth = 14;
            this.ButtonItem2.Text = "%Wordbericht erzeugen";
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96,96);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(1333, 613);
            this.Controls.Add(this.DockSite9);
            this.Controls.Add(this.DockSite2);
            this.Controls.Add(this.DockSite1);
            this.Controls.Add(this.rcMain);
            this.Controls.Add(this.DockSite3);
            this.Controls.Add(this.DockSite4);
            this.Controls.Add(this.DockSite5);
            this.Controls.Add(this.DockSite6);
            this.Controls.Add(this.DockSite7);
            this.Controls.Add(this.DockSite8);
            this.Controls.Add(this.msbStatus);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.IsMdiContainer = true;
            this.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.Name = "frmMain";
            this.Tag = "MainForm";
            this.Text = "dorvitec auditManager";
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMain_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmMain_FormClosed);
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmMain_KeyDown);
            ((System.ComponentModel.ISupportInitialize)(this.RangeControl1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.scAssessments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.SchedulerDataStorage)).EndInit();
            this.rcMain.ResumeLayout(false);
            this.rcMain.PerformLayout();
            this.RibbonPanel2.ResumeLayout(false);
            this.pnlUpdateImg.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.PanelControl1)).EndInit();
            this.PanelControl1.ResumeLayout(false);
            this.DockSite9.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.Bar1)).EndInit();
            this.Bar1.ResumeLayout(false);
            this.pdcUsers.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.BarUsers)).EndInit();
            this.PanelEx1.ResumeLayout(false);
            this.pdcSubjects.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.advSubjectsTree)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarSubjects)).EndInit();
            this.pdcAssessments.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pnlScheduleControl)).EndInit();
            this.pnlScheduleControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter.Panel1)).EndInit();
            this.ScheduleSplitter.Panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter.Panel2)).EndInit();
            this.ScheduleSplitter.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ScheduleSplitter)).EndInit();
            this.ScheduleSplitter.ResumeLayout(false);
            this.pnlListView.ResumeLayout(false);
            this.pnlCalendarControl.ResumeLayout(false);
            this.pnlFilter.ResumeLayout(false);
            this.pnlAssessmentsFooter.ResumeLayout(false);
            this.pdcTemplates.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.BarTemplates)).EndInit();
            this.pdcDetails.ResumeLayout(false);
            this.pdcUsergroups.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.BarUsergroups)).EndInit();
            this.BarUsergroups.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.Bar2)).EndInit();
            this.pdcArchives.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.advArchivesTree)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarArchives)).EndInit();
            this.pdcDatasets.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.advDatasetsTree)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.BarDatasets)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
