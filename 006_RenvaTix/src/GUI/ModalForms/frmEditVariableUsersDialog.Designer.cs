using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Designer partial class for the Variables Users Dialog form.
    /// This file contains the UI component declarations and the form state.
    /// </summary>
    public partial class frmEditVariableUsersDialog : System.Windows.Forms.Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        
        /// <summary>
        /// Gets Panel of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        
        /// <summary>
        /// Gets Close Button of the form.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnClose;
        
        /// <summary>
        /// Gets Label of form.
        /// </summary>
        internal DevComponents.DotNetBar.LabelX lblItem;
        
        /// <summary>
        /// Gets contextmenustrip.
        /// </summary>
        internal System.Windows.Forms.ContextMenuStrip cmPermissionTree;
        
        /// <summary>
        /// Gets Predicted Effort ContextMenu.
        /// </summary>
        internal System.Windows.Forms.ToolStripMenuItem cmiPredictedEffort;
        
        /// <summary>
        /// Gets ImageList for the TreeView.
        /// </summary>
        internal System.Windows.Forms.ImageList ImageList1;
        
        /// <summary>
        /// Gets Layout of the form.
        /// </summary>
        internal System.Windows.Forms.SplitContainer SplitContainer1;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.GroupPanel gpUserAndGroups;
        
        /// <summary>
        /// Gets ListView.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.ListViewEx lvUsersAndGroups;
        
        /// <summary>
        /// Gets Columns of the Listview.
        /// </summary>
        internal System.Windows.Forms.ColumnHeader UsersAndGroups;
        
        /// <summary>
        /// Gets Columns of the Listview.
        /// </summary>
        internal System.Windows.Forms.ColumnHeader Permissions;
        
        /// <summary>
        /// Gets Columns of the Listview.
        /// </summary>
        internal System.Windows.Forms.ColumnHeader Availability;
        
        /// <summary>
        /// Gets Columns of the Listview.
        /// </summary>
        internal System.Windows.Forms.ColumnHeader PredictedEffort;
        
        /// <summary>
        /// Gets Columns of the Listview.
        /// </summary>
        internal System.Windows.Forms.ColumnHeader Workload;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx PanelEx7;
        
        /// <summary>
        /// Gets End Panel of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx pnlEnd;
        
        /// <summary>
        /// Gets End DateTimePicker.
        /// </summary>
        internal System.Windows.Forms.DateTimePicker dtpEnd;
        
        /// <summary>
        /// Gets End Date Label.
        /// </summary>
        internal DevComponents.DotNetBar.LabelX lblEnd;
        
        /// <summary>
        /// Gets Start Panel of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx pnlStart;
        
        /// <summary>
        /// Gets Start DateTimePicker.
        /// </summary>
        internal System.Windows.Forms.DateTimePicker dtpStart;
        
        /// <summary>
        /// Gets Start Date Label.
        /// </summary>
        internal DevComponents.DotNetBar.LabelX lblStart;
        
        /// <summary>
        /// Gets Resource Planning Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnRessourceplanning;
        
        /// <summary>
        /// Gets ChartControl.
        /// </summary>
        internal DevComponents.DotNetBar.Charts.ChartControl CapacityChart;
        
        /// <summary>
        /// Gets Remove User/Group from Dialog Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnRemove;
        
        /// <summary>
        /// Gets Add User/Group to Dialog Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnAdd;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.GroupPanel gpTarget;
        
        /// <summary>
        /// Gets Virtual Tree.
        /// </summary>
        internal DevComponents.AdvTree.AdvTree advPermissionsTree;
        
        /// <summary>
        /// Gets Tree Column Header.
        /// </summary>
        internal DevComponents.AdvTree.ColumnHeader ColumnHeader0;
        
        /// <summary>
        /// Gets Tree Column Header.
        /// </summary>
        internal DevComponents.AdvTree.ColumnHeader ColumnHeader1;
        
        /// <summary>
        /// Gets Tree Column Header.
        /// </summary>
        internal DevComponents.AdvTree.ColumnHeader ColumnHeader2;
        
        /// <summary>
        /// Gets Tree Column Header.
        /// </summary>
        internal DevComponents.AdvTree.ColumnHeader ColumnHeader3;
        
        /// <summary>
        /// Gets NodeConnector2.
        /// </summary>
        internal DevComponents.AdvTree.NodeConnector NodeConnector2;
        
        /// <summary>
        /// Gets ElementStyle2.
        /// </summary>
        internal DevComponents.DotNetBar.ElementStyle ElementStyle2;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx PanelEx2;
        
        /// <summary>
        /// Gets Remove From Tree Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnRemoveFromTree;
        
        /// <summary>
        /// Gets PreditedEffort Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnPredictedEffort;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal System.Windows.Forms.SplitContainer SplitContainer3;
        
        /// <summary>
        /// Gets Panels of the form.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx PanelEx3;
        
        /// <summary>
        /// Gets Reset Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnReset;
        
        /// <summary>
        /// Gets Remove From Tree ContextMenu.
        /// </summary>
        internal System.Windows.Forms.ToolStripMenuItem cmiRemoveFromTree;
        
        /// <summary>
        /// Gets License Status Label.
        /// </summary>
        internal DevComponents.DotNetBar.LabelX lblLicense;
        
        /// <summary>
        /// Gets License Status Panel.
        /// </summary>
        internal DevComponents.DotNetBar.PanelEx pnlLicense;

        private DevComponents.DotNetBar.Controls.TextBoxX txtTreeFilter;
        
        /// <summary>
        /// Gets Filter Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnFilterMode;
        
        private DevComponents.DotNetBar.LabelX lblClassTreeFilter;
        
        /// <summary>
        /// Gets Filter ContextMenu Button.
        /// </summary>
        private DevComponents.DotNetBar.ButtonItem biUserFilter;
        
        private DevComponents.DotNetBar.ButtonItem biGroupFilter;
        
        private DevComponents.DotNetBar.ButtonItem biVariableFilter;
        
        /// <summary>
        /// Gets Reset Filter Button.
        /// </summary>
        internal DevComponents.DotNetBar.ButtonX btnRemoveFilter;
        
        /// <summary>
        /// Gets Assessment Container.
        /// </summary>
        internal AuditHandler.Container AssessmentContainer;
        
        /// <summary>
        /// Gets File Path of the loaded file.
        /// </summary>
        internal string FQLocalHistoryFileWC;
        
        /// <summary>
        /// Gets or sets a value indicating whether the assessment is deleted.
        /// </summary>
        public bool AssessmentDeleted;
        
        /// <summary>
        /// Gets or sets a value indicating whether permissions are applied.
        /// </summary>
        public bool PermissionsApplied;
        
        /// <summary>
        /// Gets or sets assessment start date.
        /// </summary>
        public System.DateTime AssessmentStartDate;

        /// <summary>
        /// Start Date of the Assessment.
        /// </summary>
        private System.DateTime mdAssessmentStartDate;
        
        /// <summary>
        /// Gets or sets assessment end date.
        /// </summary>
        public System.DateTime AssessmentEndDate;

        /// <summary>
        /// End Date of the Assessment.
        /// </summary>
        private System.DateTime mdAssessmentEndDate;

        /// <summary>
        /// Engine instance.
        /// </summary>
        private AMEngine.Engine moAMEngine;

        /// <summary>
        /// Main form.
        /// </summary>
        private frmMain moFrmMain;

        /// <summary>
        /// Parent form.
        /// </summary>
        private System.Windows.Forms.Form moFrmParent;

        /// <summary>
        /// Indicates whether the assessment is a customer template.
        /// </summary>
        private bool mbIsCustomerTemplate;

        /// <summary>
        /// Assessment record.
        /// </summary>
        private auditDAO.Records.AssessmentsRecord moAR;

        /// <summary>
        /// Indicates whether the controls are initialized.
        /// </summary>
        private bool mbContolsAreInitialized;

        /// <summary>
        /// List of series.
        /// </summary>
        private System.Collections.Generic.List<AuditData.Merge.Series.BaseSeries> moSeriesList;

        /// <summary>
        /// Permissions series.
        /// </summary>
        private AuditData.Merge.Series.PermissionsSeries moPermissionSeries;

        /// <summary>
        /// Predicted effort series.
        /// </summary>
        private AuditData.Merge.Series.PredictedEffortSeries moPredictedEffortSeries;

        /// <summary>
        /// Selected users and groups.
        /// </summary>
        private System.Collections.Generic.List<object> moSelectedUsersAndGroups;

        /// <summary>
        /// Users by id.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, auditDAO.Records.UsersRecord> mDictUsers;

        /// <summary>
        /// User groups by id.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, auditDAO.Records.UsergroupsRecord> mDictUsergroups;

        /// <summary>
        /// Users of each user group.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, System.Collections.Generic.List<System.Guid>> mDictUsergroupUser;

        /// <summary>
        /// Permission counter of users and groups.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, int> mDictUserAndGroupsPermissionCounter;

        /// <summary>
        /// Total efforts of users in this assessment.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, double> mDictUsersTotalEffortCA;

        /// <summary>
        /// Total efforts of user groups in this assessment.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, double> mDictUserGroupsTotalEffortCA;

        /// <summary>
        /// Total efforts of users in overlapping assessments.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, double> moDictUsersTotalEffortOA;

        /// <summary>
        /// Efforts of user groups in overlapping assessments.
        /// </summary>
        private System.Collections.Generic.Dictionary<System.Guid, double> moDictUserGroupsOAEffortCounter;

        /// <summary>
        /// Assessment plan.
        /// </summary>
        private AMEngine.Helper.Planning.AssessmentPlan moAssessmentPlan;

        /// <summary>
        /// Indicates whether form values changed.
        /// </summary>
        private bool mbFormValuesChanged;

        /// <summary>
        /// Assessment user records.
        /// </summary>
        private System.Collections.Generic.List<auditDAO.Records.AssessmentUserRecord> moAURL;
        
        /// <summary>
        /// Vacation Code.
        /// </summary>
        private AMEngine.Helper.Planning.eBL meVacationCode;
        
        /// <summary>
        /// Default Bar Color for Customer Assessment Efforts.
        /// </summary>
        private readonly System.Drawing.SolidBrush moBrushCAEfforts;
        
        /// <summary>
        /// Default Bar Color for Overlap Assessment Efforts.
        /// </summary>
        private readonly System.Drawing.SolidBrush moBrushOAEfforts;
        
        /// <summary>
        /// Default Bar Color for Availabilities.
        /// </summary>
        private readonly System.Drawing.SolidBrush moBrushAvailability;
        
        /// <summary>
        /// ChartSeries for Availabilities.
        /// </summary>
        private readonly DevComponents.DotNetBar.Charts.ChartSeries moChartSeriesAvailabilities;
        
        /// <summary>
        /// ChartSeries for Customer Assessment Efforts.
        /// </summary>
        private readonly DevComponents.DotNetBar.Charts.ChartSeries moChartSeriesEfforts;
        
        /// <summary>
        /// ChartSeries for Overlapping Assessment Efforts.
        /// </summary>
        private readonly DevComponents.DotNetBar.Charts.ChartSeries moChartSeriesOverlappingEfforts;
        
        /// <summary>
        /// ElementStyle for Tree Nodes.
        /// </summary>
        private readonly ElementStyle moTreeNodeStyleBold;

        /// <summary>
        /// List view change delay Timer.
        /// </summary>
        private System.Windows.Forms.Timer _lvChangeDelayTimer;

        /// <summary>
        /// The ListViewEx draws its rows itself; with the plain list view the rows and headers are
        /// drawn by default, except the workload bars that lvUsersAndGroups_DrawSubItem paints.
        /// </summary>
        private void lvUsersAndGroups_DrawColumnHeader(object sender, System.Windows.Forms.DrawListViewColumnHeaderEventArgs e)
        {
            e.DrawDefault = true;
        }

        private void lvUsersAndGroups_DrawSubItemDefault(object sender, System.Windows.Forms.DrawListViewSubItemEventArgs e)
        {
            e.DrawDefault = !(e.ColumnIndex == 4 && e.Item.SubItems.Count > 4 && e.Item.SubItems[4].Tag != null);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.btnReset = new DevComponents.DotNetBar.ButtonX();
            this.btnClose = new DevComponents.DotNetBar.ButtonX();
            this.lblItem = new DevComponents.DotNetBar.LabelX();
            this.cmPermissionTree = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.cmiPredictedEffort = new System.Windows.Forms.ToolStripMenuItem();
            this.cmiRemoveFromTree = new System.Windows.Forms.ToolStripMenuItem();
            this.ImageList1 = new System.Windows.Forms.ImageList(this.components);
            this.SplitContainer3 = new System.Windows.Forms.SplitContainer();
            this.SplitContainer1 = new System.Windows.Forms.SplitContainer();
            this.gpUserAndGroups = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.lvUsersAndGroups = new DevComponents.DotNetBar.Controls.ListViewEx();
            this.UsersAndGroups = new System.Windows.Forms.ColumnHeader();
            this.Permissions = new System.Windows.Forms.ColumnHeader();
            this.Availability = new System.Windows.Forms.ColumnHeader();
            this.PredictedEffort = new System.Windows.Forms.ColumnHeader();
            this.Workload = new System.Windows.Forms.ColumnHeader();
            this.pnlLicense = new DevComponents.DotNetBar.PanelEx();
            this.lblLicense = new DevComponents.DotNetBar.LabelX();
            this.gpTarget = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.advPermissionsTree = new DevComponents.AdvTree.AdvTree();
            this.ColumnHeader0 = new DevComponents.AdvTree.ColumnHeader();
            this.ColumnHeader1 = new DevComponents.AdvTree.ColumnHeader();
            this.ColumnHeader2 = new DevComponents.AdvTree.ColumnHeader();
            this.ColumnHeader3 = new DevComponents.AdvTree.ColumnHeader();
            this.NodeConnector2 = new DevComponents.AdvTree.NodeConnector();
            this.ElementStyle2 = new DevComponents.DotNetBar.ElementStyle();
            this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
            this.txtTreeFilter = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblClassTreeFilter = new DevComponents.DotNetBar.LabelX();
            this.btnFilterMode = new DevComponents.DotNetBar.ButtonX();
            this.biUserFilter = new DevComponents.DotNetBar.ButtonItem();
            this.biGroupFilter = new DevComponents.DotNetBar.ButtonItem();
            this.biVariableFilter = new DevComponents.DotNetBar.ButtonItem();
            this.btnRemoveFilter = new DevComponents.DotNetBar.ButtonX();
            this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
            this.btnAdd = new DevComponents.DotNetBar.ButtonX();
            this.btnRemove = new DevComponents.DotNetBar.ButtonX();
            this.btnRemoveFromTree = new DevComponents.DotNetBar.ButtonX();
            this.btnPredictedEffort = new DevComponents.DotNetBar.ButtonX();
            this.CapacityChart = new DevComponents.DotNetBar.Charts.ChartControl();
            this.PanelEx7 = new DevComponents.DotNetBar.PanelEx();
            this.btnRessourceplanning = new DevComponents.DotNetBar.ButtonX();
            this.pnlEnd = new DevComponents.DotNetBar.PanelEx();
            this.dtpEnd = new System.Windows.Forms.DateTimePicker();
            this.lblEnd = new DevComponents.DotNetBar.LabelX();
            this.pnlStart = new DevComponents.DotNetBar.PanelEx();
            this.dtpStart = new System.Windows.Forms.DateTimePicker();
            this.lblStart = new DevComponents.DotNetBar.LabelX();
            this.PanelEx1.SuspendLayout();
            this.cmPermissionTree.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer3)).BeginInit();
            this.SplitContainer3.Panel1.SuspendLayout();
            this.SplitContainer3.Panel2.SuspendLayout();
            this.SplitContainer3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer1)).BeginInit();
            this.SplitContainer1.Panel1.SuspendLayout();
            this.SplitContainer1.Panel2.SuspendLayout();
            this.SplitContainer1.SuspendLayout();
            this.gpUserAndGroups.SuspendLayout();
            this.pnlLicense.SuspendLayout();
            this.gpTarget.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advPermissionsTree)).BeginInit();
            this.PanelEx3.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.PanelEx7.SuspendLayout();
            this.pnlEnd.SuspendLayout();
            this.pnlStart.SuspendLayout();
            this.SuspendLayout();
            //
            // PanelEx1
            //
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnReset);
            this.PanelEx1.Controls.Add(this.btnClose);
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 667);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new System.Drawing.Size(1100, 33);
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.TabIndex = 2;
            //
            // btnReset
            //
            this.btnReset.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnReset.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnReset.Enabled = false;
            this.btnReset.Name = "btnReset";
            this.btnReset.Size = new System.Drawing.Size(100, 33);
            this.btnReset.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnReset.TabIndex = 1;
            this.btnReset.Text = "%Zurücksetzen";
            this.btnReset.Click += new System.EventHandler(this.btnReset_Click);
            //
            // btnClose
            //
            this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnClose.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(100, 33);
            this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnClose.TabIndex = 0;
            this.btnClose.Text = "%Schließen";
            //
            // lblItem
            //
            this.lblItem.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new System.Drawing.Size(1100, 40);
            this.lblItem.TabIndex = 3;
            this.lblItem.Text = "%Berechtigungen bearbeiten";
            //
            // cmPermissionTree
            //
            this.cmPermissionTree.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cmiPredictedEffort,
            this.cmiRemoveFromTree});
            this.cmPermissionTree.Name = "cmPermissionTree";
            this.cmiPredictedEffort.Name = "cmiPredictedEffort";
            this.cmiPredictedEffort.Text = "%Aufwand anpassen...";
            this.cmiPredictedEffort.Click += new System.EventHandler(this.cmiPredictedEffort_Click);
            this.cmiRemoveFromTree.Name = "cmiRemoveFromTree";
            this.cmiRemoveFromTree.Text = "%Alle entfernen";
            this.cmiRemoveFromTree.Click += new System.EventHandler(this.cmiRemoveFromTree_Click);
            //
            // ImageList1
            //
            this.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.ImageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.ImageList1.TransparentColor = System.Drawing.Color.Transparent;
            //
            // SplitContainer3: users and target above, dates and capacity chart below
            //
            this.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer3.Name = "SplitContainer3";
            this.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.SplitContainer3.Panel1.Controls.Add(this.SplitContainer1);
            this.SplitContainer3.Panel2.Controls.Add(this.CapacityChart);
            this.SplitContainer3.Panel2.Controls.Add(this.PanelEx7);
            this.SplitContainer3.Size = new System.Drawing.Size(1100, 627);
            this.SplitContainer3.SplitterDistance = 420;
            this.SplitContainer3.TabIndex = 0;
            //
            // SplitContainer1: users and groups left, target tree right
            //
            this.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer1.Name = "SplitContainer1";
            this.SplitContainer1.Panel1.Controls.Add(this.gpUserAndGroups);
            this.SplitContainer1.Panel2.Controls.Add(this.gpTarget);
            this.SplitContainer1.Size = new System.Drawing.Size(1100, 420);
            this.SplitContainer1.SplitterDistance = 430;
            this.SplitContainer1.TabIndex = 0;
            this.SplitContainer1.SplitterMoved += new System.Windows.Forms.SplitterEventHandler(this.SplitContainer1_SplitterMoved);
            //
            // gpUserAndGroups
            //
            this.gpUserAndGroups.Controls.Add(this.lvUsersAndGroups);
            this.gpUserAndGroups.Controls.Add(this.pnlLicense);
            this.gpUserAndGroups.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gpUserAndGroups.Name = "gpUserAndGroups";
            this.gpUserAndGroups.TabIndex = 0;
            this.gpUserAndGroups.Text = "%Benutzer und Gruppen";
            //
            // lvUsersAndGroups
            //
            this.lvUsersAndGroups.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.UsersAndGroups,
            this.Permissions,
            this.Availability,
            this.PredictedEffort,
            this.Workload});
            this.lvUsersAndGroups.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvUsersAndGroups.FullRowSelect = true;
            this.lvUsersAndGroups.HideSelection = false;
            this.lvUsersAndGroups.Name = "lvUsersAndGroups";
            this.lvUsersAndGroups.OwnerDraw = true;
            this.lvUsersAndGroups.TabIndex = 0;
            this.lvUsersAndGroups.UseCompatibleStateImageBehavior = false;
            this.lvUsersAndGroups.View = System.Windows.Forms.View.Details;
            this.lvUsersAndGroups.DrawColumnHeader += new System.Windows.Forms.DrawListViewColumnHeaderEventHandler(this.lvUsersAndGroups_DrawColumnHeader);
            this.lvUsersAndGroups.DrawSubItem += new System.Windows.Forms.DrawListViewSubItemEventHandler(this.lvUsersAndGroups_DrawSubItemDefault);
            this.lvUsersAndGroups.DrawSubItem += new System.Windows.Forms.DrawListViewSubItemEventHandler(this.lvUsersAndGroups_DrawSubItem);
            this.lvUsersAndGroups.SelectedIndexChanged += new System.EventHandler(this.lvUsersAndGroups_SelectedIndexChanged);
            this.lvUsersAndGroups.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.lvUsersAndGroups_MouseDoubleClick);
            this.UsersAndGroups.Text = "Benutzer / Gruppen";
            this.UsersAndGroups.Width = 160;
            this.Permissions.Text = "Berechtigungen";
            this.Permissions.Width = 80;
            this.Availability.Text = "Verfügbarkeit";
            this.Availability.Width = 60;
            this.PredictedEffort.Text = "Aufwand";
            this.PredictedEffort.Width = 60;
            this.Workload.Text = "Auslastung";
            this.Workload.Width = 60;
            this.lvUsersAndGroups.ColumnWidthChanged += new System.Windows.Forms.ColumnWidthChangedEventHandler(this.lvUsersAndGroups_ColumnWidthChanged);
            this.lvUsersAndGroups.ColumnWidthChanging += new System.Windows.Forms.ColumnWidthChangingEventHandler(this.lvUsersAndGroups_ColumnWidthChanging);
            //
            // pnlLicense
            //
            this.pnlLicense.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlLicense.Controls.Add(this.lblLicense);
            this.pnlLicense.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlLicense.Name = "pnlLicense";
            this.pnlLicense.Size = new System.Drawing.Size(424, 24);
            this.pnlLicense.TabIndex = 1;
            this.pnlLicense.Visible = false;
            this.lblLicense.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblLicense.Name = "lblLicense";
            this.lblLicense.TabIndex = 0;
            //
            // gpTarget
            //
            this.gpTarget.Controls.Add(this.advPermissionsTree);
            this.gpTarget.Controls.Add(this.PanelEx3);
            this.gpTarget.Controls.Add(this.PanelEx2);
            this.gpTarget.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gpTarget.Name = "gpTarget";
            this.gpTarget.TabIndex = 0;
            this.gpTarget.Text = "%Ziel";
            //
            // advPermissionsTree
            //
            this.advPermissionsTree.Columns.Add(this.ColumnHeader0);
            this.advPermissionsTree.Columns.Add(this.ColumnHeader1);
            this.advPermissionsTree.Columns.Add(this.ColumnHeader2);
            this.advPermissionsTree.Columns.Add(this.ColumnHeader3);
            this.advPermissionsTree.ContextMenuStrip = this.cmPermissionTree;
            this.advPermissionsTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.advPermissionsTree.MultiSelect = true;
            this.advPermissionsTree.Name = "advPermissionsTree";
            this.advPermissionsTree.NodesConnector = this.NodeConnector2;
            this.advPermissionsTree.NodeStyle = this.ElementStyle2;
            this.advPermissionsTree.Styles.Add(this.ElementStyle2);
            this.advPermissionsTree.TabIndex = 2;
            this.advPermissionsTree.AfterCollapse += new DevComponents.AdvTree.AdvTreeNodeEventHandler(this.advPermissionsTree_AfterCollapse);
            this.advPermissionsTree.AfterExpand += new DevComponents.AdvTree.AdvTreeNodeEventHandler(this.advPermissionsTree_AfterExpand);
            this.advPermissionsTree.KeyUp += new System.Windows.Forms.KeyEventHandler(this.advPermissionsTree_KeyUp);
            this.ColumnHeader0.Name = "ColumnHeader0";
            this.ColumnHeader0.Text = "%Variablen";
            this.ColumnHeader0.Width.Absolute = 300;
            this.ColumnHeader1.Name = "ColumnHeader1";
            this.ColumnHeader1.Text = "%Benutzer und Gruppen";
            this.ColumnHeader1.Width.Absolute = 200;
            this.ColumnHeader2.Name = "ColumnHeader2";
            this.ColumnHeader2.Text = "%Aufwand";
            this.ColumnHeader2.Width.Absolute = 70;
            this.ColumnHeader3.Name = "ColumnHeader3";
            this.ColumnHeader3.Text = "%Nicht zugeordnet";
            this.ColumnHeader3.Width.Absolute = 80;
            this.NodeConnector2.LineColor = System.Drawing.SystemColors.ControlText;
            this.ElementStyle2.Class = "";
            this.ElementStyle2.Name = "ElementStyle2";
            this.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText;
            //
            // PanelEx3: filter of the class tree
            //
            this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx3.Controls.Add(this.txtTreeFilter);
            this.PanelEx3.Controls.Add(this.lblClassTreeFilter);
            this.PanelEx3.Controls.Add(this.btnFilterMode);
            this.PanelEx3.Controls.Add(this.btnRemoveFilter);
            this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new System.Windows.Forms.Padding(2);
            this.PanelEx3.Size = new System.Drawing.Size(660, 28);
            this.PanelEx3.TabIndex = 1;
            this.txtTreeFilter.Border.Class = "TextBoxBorder";
            this.txtTreeFilter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtTreeFilter.Name = "txtTreeFilter";
            this.txtTreeFilter.PreventEnterBeep = true;
            this.txtTreeFilter.TabIndex = 0;
            this.txtTreeFilter.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtTreeFilter_KeyUp);
            this.lblClassTreeFilter.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblClassTreeFilter.Name = "lblClassTreeFilter";
            this.lblClassTreeFilter.Size = new System.Drawing.Size(90, 24);
            this.lblClassTreeFilter.TabIndex = 3;
            this.lblClassTreeFilter.Text = "%Filter:";
            this.btnFilterMode.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnFilterMode.Name = "btnFilterMode";
            this.btnFilterMode.Size = new System.Drawing.Size(110, 24);
            this.btnFilterMode.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biUserFilter,
            this.biGroupFilter,
            this.biVariableFilter});
            this.btnFilterMode.TabIndex = 1;
            this.btnFilterMode.Text = "%Benutzer";
            this.btnFilterMode.Click += new System.EventHandler(this.btnMode_Click);
            this.biUserFilter.Name = "biUserFilter";
            this.biUserFilter.Text = "%Benutzer";
            this.biUserFilter.Click += new System.EventHandler(this.biUserFilter_Click);
            this.biGroupFilter.Name = "biGroupFilter";
            this.biGroupFilter.Text = "%Themen";
            this.biGroupFilter.Click += new System.EventHandler(this.biGroupFilter_Click);
            this.biVariableFilter.Name = "biVariableFilter";
            this.biVariableFilter.Text = "%Fragen";
            this.biVariableFilter.Click += new System.EventHandler(this.biVariableFilter_Click);
            this.btnRemoveFilter.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnRemoveFilter.Name = "btnRemoveFilter";
            this.btnRemoveFilter.Size = new System.Drawing.Size(28, 24);
            this.btnRemoveFilter.TabIndex = 2;
            this.btnRemoveFilter.Click += new System.EventHandler(this.btnRemoveFilter_Click);
            //
            // PanelEx2: assign and remove
            //
            this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx2.Controls.Add(this.btnPredictedEffort);
            this.PanelEx2.Controls.Add(this.btnRemoveFromTree);
            this.PanelEx2.Controls.Add(this.btnRemove);
            this.PanelEx2.Controls.Add(this.btnAdd);
            this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new System.Windows.Forms.Padding(2);
            this.PanelEx2.Size = new System.Drawing.Size(660, 36);
            this.PanelEx2.TabIndex = 0;
            this.btnAdd.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnAdd.Enabled = false;
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(40, 32);
            this.btnAdd.TabIndex = 0;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            this.btnRemove.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnRemove.Enabled = false;
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(40, 32);
            this.btnRemove.TabIndex = 1;
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            this.btnRemoveFromTree.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnRemoveFromTree.Name = "btnRemoveFromTree";
            this.btnRemoveFromTree.Size = new System.Drawing.Size(40, 32);
            this.btnRemoveFromTree.TabIndex = 2;
            this.btnRemoveFromTree.Click += new System.EventHandler(this.btnRemoveFromTree_Click);
            this.btnPredictedEffort.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnPredictedEffort.Name = "btnPredictedEffort";
            this.btnPredictedEffort.Size = new System.Drawing.Size(40, 32);
            this.btnPredictedEffort.TabIndex = 3;
            this.btnPredictedEffort.Click += new System.EventHandler(this.btnPredictedEffort_Click);
            //
            // CapacityChart
            //
            this.CapacityChart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.CapacityChart.Name = "CapacityChart";
            this.CapacityChart.TabIndex = 1;
            this.CapacityChart.GetCrosshairLabelItem += new System.EventHandler<DevComponents.DotNetBar.Charts.GetCrosshairLabelItemEventArgs>(this.CapacityChart_GetCrosshairLabelItem);
            //
            // PanelEx7: period of the assessment and resource planning
            //
            this.PanelEx7.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx7.Controls.Add(this.btnRessourceplanning);
            this.PanelEx7.Controls.Add(this.pnlEnd);
            this.PanelEx7.Controls.Add(this.pnlStart);
            this.PanelEx7.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx7.Name = "PanelEx7";
            this.PanelEx7.Size = new System.Drawing.Size(1100, 30);
            this.PanelEx7.TabIndex = 0;
            this.btnRessourceplanning.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnRessourceplanning.Name = "btnRessourceplanning";
            this.btnRessourceplanning.Size = new System.Drawing.Size(30, 30);
            this.btnRessourceplanning.TabIndex = 2;
            this.btnRessourceplanning.Click += new System.EventHandler(this.btnRessourceplanning_Click);
            this.pnlEnd.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlEnd.Controls.Add(this.dtpEnd);
            this.pnlEnd.Controls.Add(this.lblEnd);
            this.pnlEnd.Dock = System.Windows.Forms.DockStyle.Left;
            this.pnlEnd.Name = "pnlEnd";
            this.pnlEnd.Padding = new System.Windows.Forms.Padding(3);
            this.pnlEnd.Size = new System.Drawing.Size(200, 30);
            this.pnlEnd.TabIndex = 1;
            this.dtpEnd.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dtpEnd.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpEnd.Name = "dtpEnd";
            this.dtpEnd.TabIndex = 0;
            this.dtpEnd.CloseUp += new System.EventHandler(this.dtpEnd_CloseUp);
            this.dtpEnd.DropDown += new System.EventHandler(this.dtpEnd_DropDown);
            this.dtpEnd.ValueChanged += new System.EventHandler(this.dtpEnd_ValueChanged);
            this.lblEnd.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblEnd.Name = "lblEnd";
            this.lblEnd.Size = new System.Drawing.Size(50, 24);
            this.lblEnd.TabIndex = 1;
            this.lblEnd.Text = "%Ende:";
            this.pnlStart.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlStart.Controls.Add(this.dtpStart);
            this.pnlStart.Controls.Add(this.lblStart);
            this.pnlStart.Dock = System.Windows.Forms.DockStyle.Left;
            this.pnlStart.Name = "pnlStart";
            this.pnlStart.Padding = new System.Windows.Forms.Padding(3);
            this.pnlStart.Size = new System.Drawing.Size(200, 30);
            this.pnlStart.TabIndex = 0;
            this.dtpStart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpStart.Name = "dtpStart";
            this.dtpStart.TabIndex = 0;
            this.dtpStart.CloseUp += new System.EventHandler(this.dtpStart_CloseUp);
            this.dtpStart.DropDown += new System.EventHandler(this.dtpStart_DropDown);
            this.dtpStart.ValueChanged += new System.EventHandler(this.dtpStart_ValueChanged);
            this.lblStart.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblStart.Name = "lblStart";
            this.lblStart.Size = new System.Drawing.Size(50, 24);
            this.lblStart.TabIndex = 1;
            this.lblStart.Text = "%Start:";
            //
            // frmEditVariableUsersDialog
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(1100, 700);
            this.Controls.Add(this.SplitContainer3);
            this.Controls.Add(this.lblItem);
            this.Controls.Add(this.PanelEx1);
            this.DoubleBuffered = true;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(900, 560);
            this.Name = "frmEditVariableUsersDialog";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmEditVariableUsersDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmEditVariableUsersDialog_FormClosing);
            this.PanelEx1.ResumeLayout(false);
            this.cmPermissionTree.ResumeLayout(false);
            this.SplitContainer3.Panel1.ResumeLayout(false);
            this.SplitContainer3.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer3)).EndInit();
            this.SplitContainer3.ResumeLayout(false);
            this.SplitContainer1.Panel1.ResumeLayout(false);
            this.SplitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer1)).EndInit();
            this.SplitContainer1.ResumeLayout(false);
            this.gpUserAndGroups.ResumeLayout(false);
            this.pnlLicense.ResumeLayout(false);
            this.gpTarget.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.advPermissionsTree)).EndInit();
            this.PanelEx3.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.PanelEx7.ResumeLayout(false);
            this.pnlEnd.ResumeLayout(false);
            this.pnlStart.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed.</param>
        [System.Diagnostics.DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
    }
}
