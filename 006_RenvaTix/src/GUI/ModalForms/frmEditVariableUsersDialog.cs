/*
 * Runs the permission-editing dialog for one assessment. ShowDialogEdit is the entry point: it
 * stores the engine, the forms and the assessment record, gets a state and vacation code from the
 * main form, and shows the dialog only if SetupControls succeeds. InitializeVariables loads the
 * permission and predicted-effort series and rebuilds the user and group lookup tables, then
 * passes them to the static ContainerFunctions helpers. SetupControls then localises and fills the
 * controls. ResetDialog later reloads that data and restores the dates captured when the dialog
 * opened. The flag mbContolsAreInitialized decides whether date changes update the counters and
 * mark the form as changed.
 */
using AE = PritaNex;

namespace RenvaTix.GUI.ModalForms
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Linq;
	using System.Runtime.CompilerServices;
	using System.Windows.Forms;
	using RenviVik;
	using AMEngine;
	using AMEngine.Helper;
	using static AMEngine.Helper.Planning;
	using AuditData.Merge;
	using AuditData.Merge.Series;
	using DevComponents.AdvTree;
	using DevComponents.DotNetBar;
	using DevComponents.DotNetBar.Charts;
	using DevComponents.DotNetBar.Controls;
	using DevComponents.DotNetBar.SuperGrid;
	using DevComponents.DotNetBar.SuperGrid.Style;
	using NLog;
	using UsergroupUserRecord = auditDAO.Records.UsergroupUserRecord;
	using RiskSequence = System.Collections.Generic.Dictionary<short, auditDAO.Records.VariableRiskmatrixRecord>;

	public partial class frmEditVariableUsersDialog : Form
	{
		#region "Public Functions and Procedures"

		public void ResetDialog()
		{
			Logging.TraceEnterMethods(this);

			Cursor.Current = Cursors.WaitCursor;

			PritaNex.LanguageHandler.C_AllText msg = PritaNex.Handler.LanguageHandler.AllText;
			// The progress dialog is opened with three steps. InitializeVariables advances it once
			// as its last statement, and the NextProgressStep call further down advances it again
			// before closing.
			PritaNex.Handler.ShowProgress(msg.Labels.T_Reset, msg.Messages.Informations.T_PrepareUC + "...", true, 3, this);

			// This replaces every user, group and effort dictionary with a new one and reloads the
			// series from the container, so any counts built up while the dialog was open are
			// dropped.
			InitializeVariables();

			// While this flag is false, SetAssessmentWorkingDays only copies the dates into the
			// assessment record. It does not update the user counters, set mbFormValuesChanged or
			// enable the Reset button.
			mbContolsAreInitialized = false;

			// mdAssessmentStartDate and mdAssessmentEndDate are the dates taken in ShowDialogEdit
			// before setup, so a reset returns to the dates the dialog opened with.
			dtpStart.Value = mdAssessmentStartDate;
			AssessmentStartDate = mdAssessmentStartDate;

			dtpEnd.Value = mdAssessmentEndDate;
			AssessmentEndDate = mdAssessmentEndDate;

			BuildAdvTreeFromDataset(advPermissionsTree);

			// Force a permission refresh
			lvUsersAndGroups.SelectedItems.Clear();
			// Selecting the first list item and the first child topic node after the rebuild makes
			// the selection handlers reload the permission view. This throws if the list is empty
			// or the tree has no root; as in SetupControls, a child node is only selected when the
			// root has at least one child.
			lvUsersAndGroups.Items[0].Selected = true;
			if (advPermissionsTree.Nodes[0].Nodes.Count > 0)
				advPermissionsTree.SelectedNode = advPermissionsTree.Nodes[0].Nodes[0];
			// The flag is set again only after the tree and list selection have been rebuilt, so
			// later date edits once more refresh the counters.
			this.mbContolsAreInitialized = true;

			PritaNex.Handler.NextProgressStep("");
			// This blocks the UI thread for 500 ms while the progress dialog is still showing.
			System.Threading.Thread.Sleep(500);
			PritaNex.Handler.CloseProgress();

			Cursor.Current = Cursors.Default;

			// After a reset there are no pending changes. The Reset button stays disabled until
			// something enables it again, such as SetAssessmentWorkingDays once the controls are
			// initialized.
			this.mbFormValuesChanged = false;
			this.btnReset.Enabled = false;
			advPermissionsTree.EndUpdate(true);
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Returns Cancel without showing anything if SelectState gives an empty or whitespace
		/// state, or if SetupControls returns false. Otherwise it returns whatever the modal
		/// ShowDialog returns. pbIsCustomerTemplate is only stored in mbIsCustomerTemplate here.
		/// </summary>
		public DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, auditDAO.Records.AssessmentsRecord poAR, frmAssessmentCUDialog poFrmParent, frmMain poFrmMain, bool pbIsCustomerTemplate)
		{
			Logging.TraceEnterMethods(this);

			moAMEngine = poAMEngine;
			moFrmMain = poFrmMain;

			moFrmParent = poFrmParent;

			DialogResult eDResult = DialogResult.Cancel;

			// The selected state is stored on the main form and in msState. The vacation-code
			// parsing below reads msState, so an empty state must return before that parsing is
			// reached.
			moFrmMain.State = SelectState();
			msState = moFrmMain.State;
			if (string.IsNullOrWhiteSpace(msState))
			{
				return eDResult;
			}
			if (moFrmMain.eVacationCode == AMEngine.Helper.Planning.eBL.NONE)
			{
				// The vacation code is taken from the two characters that follow the first "(" in
				// the state text, parsed by name into eBL and cast back through Int32. If the
				// state has no "(", IndexOf returns -1 and parsing starts at index 0. A state with
				// fewer than two characters after that point makes Substring throw, and text that
				// is not an eBL name makes Enum.Parse throw. It only runs while the main form
				// still holds eBL.NONE, so a code chosen earlier is kept.
				moFrmMain.eVacationCode = (AMEngine.Helper.Planning.eBL)System.Convert.ToInt32(Enum.Parse(typeof(AMEngine.Helper.Planning.eBL), msState.Substring(msState.IndexOf("(") + 1).Substring(0, 2)));
			}

			Cursor.Current = Cursors.WaitCursor;

			PritaNex.LanguageHandler.C_AllText msg = PritaNex.Handler.LanguageHandler.AllText;
			// This progress dialog has four steps: one advanced here, one at the end of
			// InitializeVariables, and one after SetupControls succeeds.
			PritaNex.Handler.ShowProgress(msg.Labels.T_EditPermissions, "", true, 4, this);
			PritaNex.Handler.NextProgressStep(msg.Messages.Informations.T_PrepareUC + "...");
			System.Threading.Thread.Sleep(500);

			// These values are captured before InitializeVariables because it reads meVacationCode
			// when it first creates moAssessmentPlan. The two dates are also the snapshot that
			// ResetDialog returns to.
			meVacationCode = moFrmMain.eVacationCode;
			mdAssessmentStartDate = AssessmentStartDate;
			mdAssessmentEndDate = AssessmentEndDate;
			moAR = poAR;
			mbIsCustomerTemplate = pbIsCustomerTemplate;

			moLogger.Debug("ShowDialogEdit: Before InitializeVariables");
			InitializeVariables();

			moLogger.Debug("ShowDialogEdit: Before SetupControls");
			// SetupControls returns false only when the users-and-groups list is empty, after
			// showing an info message. In that case the progress dialog is closed and Cancel is
			// returned without the form ever being shown.
			if (SetupControls())
			{
				PritaNex.Handler.NextProgressStep("");
				System.Threading.Thread.Sleep(500);
				PritaNex.Handler.CloseProgress();

				Cursor.Current = Cursors.Default;

				mbFormValuesChanged = false;
				// Shown modally with the parent assessment dialog as owner. mbFormValuesChanged is
				// cleared just before this, so only edits made while the dialog is open count as
				// changes.
				eDResult = ShowDialog(poFrmParent);


				moLogger.Debug("ShowDialogEdit: After SetupControls");
			}
			else
			{
				PritaNex.Handler.CloseProgress();
				Cursor.Current = Cursors.Default;
			}

			Logging.TraceLeaveMethods(this);
			return eDResult;
		}

		#endregion

		#region "Properties"

		/// <summary>
		/// The setter unhooks lvChangeDelayTimer_Tick from the previous timer before hooking it to
		/// the new one, so replacing the timer never leaves two timers firing the handler.
		/// Assigning null only unhooks. Both accessors are Synchronized, so they lock on this
		/// instance.
		/// </summary>
		private Timer lvChangeDelayTimer
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _lvChangeDelayTimer;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_lvChangeDelayTimer != null)
				{
					_lvChangeDelayTimer.Tick -= lvChangeDelayTimer_Tick;
				}
				_lvChangeDelayTimer = value;
				if (_lvChangeDelayTimer != null)
				{
					_lvChangeDelayTimer.Tick += lvChangeDelayTimer_Tick;
				}
			}
		}

		/// <summary>
		/// InitializeVariables passes this name on to ContainerFunctions.HistoryWriter.Merge, so it
		/// must be set before ShowDialogEdit or ResetDialog runs for the value to be used.
		/// </summary>
		internal string HistoryLogNameInZip = "";

		#endregion

		#region "Methods and Procedures"

		/// <summary>
		/// Field initializers run before this body, so the colour and font fields are already set
		/// when the brushes, chart series and bold tree style are built from them. The brushes and
		/// series exist before InitializeComponent.
		/// </summary>
		public frmEditVariableUsersDialog()
		{
			moBrushCAEfforts = new SolidBrush(moColorCAEffort);
			moBrushOAEfforts = new SolidBrush(moColorOAEffort);
			moBrushAvailability = new SolidBrush(moColorAvailability);

			moChartSeriesAvailabilities = new ChartSeries() { Name = "availability" };
			moChartSeriesEfforts = new ChartSeries() { Name = "effort" };
			moChartSeriesOverlappingEfforts = new ChartSeries() { Name = "overlappingeffort" };

			moTreeNodeStyleBold = new ElementStyle() { Font = this.moFontTahomaBold };

			// Setting up the event handler for a delay
			// https://www.experts-exchange.com/articles/31211/Set-a-Delay-on-the-OnChange-Event-of-a-TextBox-User-Control.html
			this.lvChangeDelayTimer = null;

			InitializeComponent();
		}

		#endregion

		#region "Constants"

		private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Each colour is used twice: for the matching brush in the constructor and for the chart
		/// series in SetupControls. CA effort goes to the effort series, availability to the
		/// availability series, and OA effort to the overlapping-effort series.
		/// </summary>
		private readonly Color moColorCAEffort = Color.FromArgb(239, 204, 167);
		private readonly Color moColorAvailability = Color.FromArgb(184, 220, 111);
		private readonly Color moColorOAEffort = Color.FromArgb(211, 132, 130);
		private readonly SolidBrush moBrushWhite = new SolidBrush(Color.White);

		private readonly Font moFontTahomaBold = new Font("Tahoma", 9, FontStyle.Bold);
		private readonly Font moFontMSssRegular = new Font("Microsoft Sans Serif", 9, FontStyle.Regular);
		#endregion


		#region "History"
		/// <summary>
		/// Holds the state text returned by SelectState. ShowDialogEdit takes the vacation code
		/// from the two characters after its first "(".
		/// </summary>
		private string msState = string.Empty;
		#endregion

		#region "Data"

		#region "Methods and Procedures"

		/// <summary>
		/// Fill all essential variables from the container.
		/// </summary>
		private void InitializeVariables()
		{
			Logging.TraceEnterMethods(this);

			// The series list is expected to hold the permissions series at index 0 and the
			// predicted-effort series at index 1. A different order or type makes these casts
			// throw.
			this.moSeriesList = this.GetPermsAndEffortsFromContainer();
			this.moPermissionSeries = (PermissionsSeries)this.moSeriesList[0];
			this.moPredictedEffortSeries = (PredictedEffortSeries)this.moSeriesList[1];

			//*********************************************************
			// Init the dictionaries
			// Get all users and fill the dic with ID and Username, before checking if they have permissions or not
			this.mDictUsers = new Dictionary<Guid, auditDAO.Records.UsersRecord>();
			this.mDictUserAndGroupsPermissionCounter = new Dictionary<Guid, int>();
			this.mDictUsersTotalEffortCA = new Dictionary<Guid, double>();
			this.moDictUsersTotalEffortOA = new Dictionary<Guid, double>();

			// Every user starts with a zero permission count and zero CA and OA effort totals.
			// Dictionary.Add throws on a duplicate ID. Users and groups share
			// mDictUserAndGroupsPermissionCounter, so a group whose ID equals a user ID would also
			// throw below.
			foreach (auditDAO.Records.UsersRecord oUsersRecord in this.moAMEngine.DAOReadAllUsers())
			{
				this.mDictUsers.Add(oUsersRecord.ID, oUsersRecord);
				// mDictUserAndGroupsPermissionCounter unter 0 will add a blue mark otherwise a red mark
				this.mDictUserAndGroupsPermissionCounter.Add(oUsersRecord.ID, 0);
				this.mDictUsersTotalEffortCA.Add(oUsersRecord.ID, 0d);
				this.moDictUsersTotalEffortOA.Add(oUsersRecord.ID, 0d);
			}

			// Get all user groups and fill the dic with ID and name, before checking if they have permissions or not
			// The usergroup-user dic stores two ID's
			//  1) ID - the usergroup ID
			//  2) UserID - the user ID in the usergroup
			this.mDictUsergroups = new Dictionary<Guid, auditDAO.Records.UsergroupsRecord>();
			this.mDictUsergroupUser = new Dictionary<Guid, List<Guid>>();
			this.mDictUserGroupsTotalEffortCA = new Dictionary<Guid, double>();
			this.moDictUserGroupsOAEffortCounter = new Dictionary<Guid, double>();
			foreach (auditDAO.Records.UsergroupsRecord oGroupRecord in this.moAMEngine.DAOReadAllUsergroups())
			{
				this.mDictUsergroups.Add(oGroupRecord.ID, oGroupRecord);
				// mDictUserAndGroupsPermissionCounter unter 0 will add a blue mark otherwise a red mark
				this.mDictUserAndGroupsPermissionCounter.Add(oGroupRecord.ID, 0);
				this.mDictUserGroupsTotalEffortCA.Add(oGroupRecord.ID, 0d);
				this.moDictUserGroupsOAEffortCounter.Add(oGroupRecord.ID, 0d);

				// Get all users of the usergroup an their assignment as ID
				List<UsergroupUserRecord> oUgUsertRecordList = this.moAMEngine.DAOReadUsergroupUsers(oGroupRecord.ID);
				// Every group gets a member list, even an empty one, so later lookups by group ID
				// find a key. The list holds member user IDs in the order the DAO returns them,
				// and duplicates are kept.
				this.mDictUsergroupUser.Add(oGroupRecord.ID, new List<Guid>());
				foreach (auditDAO.Records.UsergroupUserRecord oRecord in oUgUsertRecordList)
				{
					this.mDictUsergroupUser[oGroupRecord.ID].Add(oRecord.idUser);
				}
			}

			// Construct the helper class for getting assessment working days
			if (this.moAssessmentPlan == null)
			{
				this.moAssessmentPlan = new AssessmentPlan
				{
					eVacationCode = this.meVacationCode
				};
			}

			// The static ContainerFunctions members receive the newly built dictionaries, so code
			// using those helpers works from the same user and group data as this dialog after
			// each initialize or reset.
			ContainerFunctions.DictUsers = this.mDictUsers;
			ContainerFunctions.DictUsergroups = this.mDictUsergroups;
			ContainerFunctions.HistoryWriter.Merge.HistoryLogNameInZip = HistoryLogNameInZip;
			ContainerFunctions.Calculations.DictUsergroupUsers = this.mDictUsergroupUser;
			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PreparingData + "...");
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Store the assessment dates and refresh the user counters.
		/// </summary>
		private void SetAssessmentWorkingDays()
		{
			Logging.TraceEnterMethods(this);

			// The dates are written straight into moAR, the record passed to ShowDialogEdit,
			// whether or not the controls are initialized.
			this.moAR.StartDate = this.AssessmentStartDate;
			this.moAR.EndDate = this.AssessmentEndDate;

			if (this.mbContolsAreInitialized)
			{
				this.UpdateUserCounter(true);
				this.mbFormValuesChanged = true;
				this.btnReset.Enabled = true;
			}

			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Setup the complete UI and fill it with data, if any is available.
		/// </summary>
		private bool SetupControls()
		{
			Logging.TraceEnterMethods(this);
			bool bContinue = true;

			// Saved form settings and tree column widths are restored before the controls are
			// filled.
			this.moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);

			this.RestoreTreeColSizes();

			// 1. Load misc language and icons
			Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");

			this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_EditPermissions;

			lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size32x32);
			this.lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_EditPermissions + " '" + moAR.Name + "'";
			this.lblStart.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Start + ":";
			this.lblEnd.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_End + ":";
			this.btnClose.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;
			//----------------------------------------------------------------
			// Labels at the treeview 
			//----------------------------------------------------------------

			// Add, Remove, Close, Ressource, Adjust and Filter buttons
			this.btnAdd.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_add", PritaNex.IconHandler.ImageSizes.Size24x24);
			//---
			this.btnRemove.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_remove", PritaNex.IconHandler.ImageSizes.Size24x24);
			//---
			this.btnRemoveFromTree.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_permission_delete", PritaNex.IconHandler.ImageSizes.Size16x16);
			this.btnRemoveFromTree.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RemoveAll;
			//---
			this.cmiRemoveFromTree.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RemoveAll;
			this.cmiRemoveFromTree.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_permission_delete", PritaNex.IconHandler.ImageSizes.Size16x16);
			//---
			if (this.moFrmMain.PlanningIsLicensed)
			{// Ressourceplanning is licensed
				this.btnRessourceplanning.Image = moAMEngine.AppHandler.IconHandler.GetImage("ressources", PritaNex.IconHandler.ImageSizes.Size16x16);
				this.btnRessourceplanning.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_Resourceplanning + "...";
				this.btnRessourceplanning.Enabled = true;
				this.btnRessourceplanning.Visible = true;
				this.btnPredictedEffort.Image = moAMEngine.AppHandler.IconHandler.GetImage("time-prediction", PritaNex.IconHandler.ImageSizes.Size16x16);
				this.btnPredictedEffort.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdjustEffort + "...";
				this.btnPredictedEffort.Enabled = true;
				this.btnPredictedEffort.Visible = true;
				//---
				this.cmiPredictedEffort.Image = moAMEngine.AppHandler.IconHandler.GetImage("time-prediction", PritaNex.IconHandler.ImageSizes.Size16x16);
				this.cmiPredictedEffort.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdjustEffort + "...";
				this.cmiPredictedEffort.Enabled = true;
				this.cmiPredictedEffort.Visible = true;
			}
			else
			{// No Ressourceplanning licensed
				this.btnRessourceplanning.Visible = false;
				this.btnPredictedEffort.Visible = false;
				this.cmiPredictedEffort.Visible = false;
				this.CapacityChart.Visible = false;
				this.PanelEx7.Visible = false;

				this.SplitContainer3.Panel2Collapsed = true;

				System.Windows.Forms.ColumnHeader colm0Hide = this.lvUsersAndGroups.Columns[2];
				colm0Hide.AutoResize(ColumnHeaderAutoResizeStyle.None);
				colm0Hide.Width = 0;

				System.Windows.Forms.ColumnHeader colm1Hide = this.lvUsersAndGroups.Columns[3];
				colm1Hide.AutoResize(ColumnHeaderAutoResizeStyle.None);
				colm1Hide.Width = 0;

				System.Windows.Forms.ColumnHeader colm2Hide = this.lvUsersAndGroups.Columns[4];
				colm2Hide.AutoResize(ColumnHeaderAutoResizeStyle.None);
				colm2Hide.Width = 0;
			}
			moLogger.Debug("SetupControls: After PlanningIsLicensed");
			//---
			this.gpTarget.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Target;
			this.gpUserAndGroups.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_UsersAndGroups;
			//---
			this.advPermissionsTree.Columns[0].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Variables;
			this.advPermissionsTree.Columns[1].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_UsersAndGroups;
			this.advPermissionsTree.Columns[2].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Effort;
			this.advPermissionsTree.Columns[3].Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_UserGroupUnassigned;

			// Labels within the ListView Crontol of the treeview
			// Include the icons
			this.ImageList1.Images.Add(moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size16x16));
			// Images are added in a fixed order, and each key name is set by index right after its
			// Add. The indices 0 to 3 are user, group, red user and red group, and this assumes
			// ImageList1 starts empty.
			this.ImageList1.Images.SetKeyName(0, "User.ico");
			this.ImageList1.Images.Add(moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size16x16));
			this.ImageList1.Images.SetKeyName(1, "Usergroup.ico");
			this.ImageList1.Images.Add(moAMEngine.AppHandler.IconHandler.GetImage("user_red", PritaNex.IconHandler.ImageSizes.Size16x16));
			this.ImageList1.Images.SetKeyName(2, "UserRed.ico");
			this.ImageList1.Images.Add(moAMEngine.AppHandler.IconHandler.GetImage("user_group_red", PritaNex.IconHandler.ImageSizes.Size16x16));
			this.ImageList1.Images.SetKeyName(3, "user_group_red.ico");
			this.lvUsersAndGroups.SmallImageList = this.ImageList1;

			//----------------------------------------------------------------
			// Date selectors
			//----------------------------------------------------------------
			pnlStart.Style.BorderSide = DevComponents.DotNetBar.eBorderSide.Top | DevComponents.DotNetBar.eBorderSide.Bottom;
			pnlEnd.Style.BorderSide = DevComponents.DotNetBar.eBorderSide.Top | DevComponents.DotNetBar.eBorderSide.Bottom;

			// Reset Button
			btnReset.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset;

			moLogger.Debug("SetupControls: Before FillUserAndGroupsListviewFromDB");
			// Fill the user listview with data 
			this.FillUserAndGroupsListviewFromDB();

			moLogger.Debug("SetupControls: Before RestoreListViewColSizes");
			this.RestoreListViewColSizes();

			// Build the advTree, expand it and select the first node
			moLogger.Debug("SetupControls: Before BuildAdvTreeFromDataset");
			this.BuildAdvTreeFromDataset(this.advPermissionsTree);
			moLogger.Debug("SetupControls: After BuildAdvTreeFromDataset");

			// The tree's root node is selected here, while ResetDialog selects its first child.
			// Both assume the tree has a root. Add and Remove are enabled only when that root has
			// at least one child.
			if (this.lvUsersAndGroups.Items.Count > 0)
			{
				this.lvUsersAndGroups.Items[0].Selected = true;
				if (this.advPermissionsTree.Nodes[0].Nodes.Count > 0)
				{
					// Enable the quick add/remove buttons on top of the adv tree
					this.advPermissionsTree.SelectedNode = this.advPermissionsTree.Nodes[0];
					this.btnAdd.Enabled = true;
					this.btnRemove.Enabled = true;
				}
			}
			else
			{
				// The message text takes Environment.NewLine as its format argument. Setting
				// bContinue to false does not stop setup: the remaining controls and charts are
				// still configured before returning.
				string sMsg = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_NoLicensedUser4VendorTemplate, Environment.NewLine);
				moFrmMain.InfoMsgDialog(this, sMsg);
				bContinue = false;
			}

			// The end picker is set before the start picker, both from the AssessmentStartDate and
			// AssessmentEndDate properties.
			dtpEnd.Value = AssessmentEndDate;
			dtpStart.Value = AssessmentStartDate;

			// Labels in the Filters Groupbox

			this.lblClassTreeFilter.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClassTreeFilter_;

			this.btnFilterMode.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_User;
			// The filter mode button starts in user-name mode, with the user text and icon
			// matching that tag.
			this.btnFilterMode.Tag = frmEditVariableUsersDialog.FilterMode.UserName;
			this.btnFilterMode.Image = moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size16x16);
			this.btnFilterMode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_ClassTreeFilterMode;

			this.btnRemoveFilter.Image = moAMEngine.AppHandler.IconHandler.GetImage("clear", PritaNex.IconHandler.ImageSizes.Size16x16);
			this.btnRemoveFilter.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_ClassTreeFilterClear;

			this.biUserFilter.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_User;
			this.biUserFilter.Image = moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size16x16);
			this.biGroupFilter.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Topics;
			this.biGroupFilter.Image = moAMEngine.AppHandler.IconHandler.GetImage("data_group", PritaNex.IconHandler.ImageSizes.Size16x16);
			this.biVariableFilter.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Questions;
			this.biVariableFilter.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable", PritaNex.IconHandler.ImageSizes.Size16x16);

			// The flag is set before the charts are initialized. From here on,
			// SetAssessmentWorkingDays refreshes the counters and enables Reset.
			this.mbContolsAreInitialized = true;

			moLogger.Debug("SetupControls: Before InitializeChart");
			this.InitializeChart();

			moLogger.Debug("SetupControls: Before InitializeAvailabilityChartSeries");
			// Each series is initialized with the same colour as its brush: availability in green,
			// CA effort in light orange, and overlapping OA effort in red.
			this.InitializeChartSeries(this.moChartSeriesAvailabilities, this.moColorAvailability);
			moLogger.Debug("SetupControls: Before InitializeCAEffortChartSeries");
			this.InitializeChartSeries(this.moChartSeriesEfforts, this.moColorCAEffort);
			moLogger.Debug("SetupControls: Before InitializeOAEffortChartSeries");
			this.InitializeChartSeries(this.moChartSeriesOverlappingEfforts, this.moColorOAEffort);
			moLogger.Debug("SetupControls: After InitializeOAEffortChartSeries");

			Logging.TraceLeaveMethods(this);
			return bContinue;
		}
		#endregion

		#endregion

	}
}
