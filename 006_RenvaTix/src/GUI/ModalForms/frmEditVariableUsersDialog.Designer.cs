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
