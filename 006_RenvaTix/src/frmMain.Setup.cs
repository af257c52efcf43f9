/*
 * Prepares the main ribbon window and refreshes its data views. SetupForm runs the startup
 * sequence in a fixed order: colors, license flags, one-time browser engine setup, icons and
 * localized texts for the ribbon and menu items, and then it restores the docking layout from the
 * last used layout file or a default path. The reload methods hand work to the grid and tree
 * controls. ReloadGrids reloads every view in turn behind an eight-step progress display.
 * EnsureVisibleBar makes a given dock container visible again in whichever bar holds it.
 */
using System;
using System.IO;
using CefSharp;
using RenviVik;
using System.Drawing;
using NLog.Targets;
using CefSharp.WinForms;
using ServiceInterchanger;
using System.Windows.Forms;
using System.Data.SqlClient;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Services.Implementation;
using ServiceInterchanger.Interchangers.Net.Complex;
using DevExpress.XtraScheduler.Outlook;

namespace RenvaTix {
	///<summary>
	///Main window with Menu
	///</summary>
	public partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm {
		#region activation

		///<summary>
		///SetupForm: setup the form components
		///</summary>
		private void SetupForm() {
			// Every method here is wrapped in a pair of enter and leave trace calls with an empty
			// message.
			RenviVik.Logging.TraceEnterMethods(this, "");

			//styling
			ColorSettings();

			// setp the caption of the form
			ApplicationName = moAMEngine.AppHandler.BrandingSettings.ApplicationName;
			//watermadck some stuff
			if (PritaNex.Handler.ApplicationLicense.TimeEntriesAreLicensed(moAMEngine.CurrentWinUser)) {
				// The button and the flag are changed only in the licensed branch; when the user
				// has no license they keep the values they already had.
				biAssessmentTimeEntries.Enabled = true;
				// The localized format string is given one line break as its argument, so the
				// resource text decides where the tooltip wraps.
				biAssessmentTimeEntries.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_TimeEntriesEdit, Environment.NewLine);
				TimeEntriesAreLicensed = true;
			} else {
				// Without a license the tooltip is filled with the current Windows user name
				// instead of a line break, so the message can name the user who lacks the license.
				biAssessmentTimeEntries.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_NoTimeEntryLicense, moAMEngine.CurrentWinUser);
			}
			// The planning license is only stored here, in a property that other members can read;
			// this method makes no further use of it.
			PlanningIsLicensed = PritaNex.Handler.ApplicationLicense.PlanningIsLicensed(moAMEngine.CurrentWinUser);

			// MouseDockingEnabled is a static setting on DotNetBarManager, so it affects every
			// manager in the process; it stays on until the layout load below has finished.
			DevComponents.DotNetBar.DotNetBarManager.MouseDockingEnabled = true;
			// Each call to SetupForm adds one more subscription to this static event.
			DevComponents.DotNetBar.LocalizationKeys.LocalizeString += DevComponentsLocalizeString;

			// CefSharp requires the high-DPI call to come before Cef.Initialize.
			Cef.EnableHighDPISupport();

			// The settings must be complete before Cef.Initialize, because CefSharp reads them
			// only there and can be initialized only once per process; this means SetupForm must
			// not run twice.
			var settings = new CefSettings();
			// GetFullPath with "./" resolves against the current working directory, which may not
			// be the executable's folder, so the subprocess file must be found there.
			settings.BrowserSubprocessPath = Path.GetFullPath("./CefSharp.BrowserSubprocess.exe");
			// This switch turns GPU acceleration off for the browser processes.
			settings.CefCommandLineArgs.Add("disable-gpu", "1");
			// Disabling log severity stops CEF from writing its own log output.
			settings.LogSeverity = LogSeverity.Disable;
			// Cef.Initialize must come before the first ChromiumWebBrowser is created.
			Cef.Initialize(settings);

			// The browser starts with an empty address; pages are loaded into it later.
			moBrowser = new ChromiumWebBrowser("");
			// The request handler receives the resolved report directory and this form, so it can
			// work with both when the browser makes requests.
			moBrowser.RequestHandler = new CustomRequestHandler(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationReportDir, this);
			moBrowser.MenuHandler = new CustomMenuHandler();
			// AllowDrop is false and a separate drag handler is attached, so both the WinForms and
			// the CEF drag paths are covered.
			moBrowser.AllowDrop = false;
			moBrowser.DragHandler = new AEFramework.ChromiumDragDropHandler();

			//set timelineview visible as default
			pnlListView.Visible = false;
			// The schedule panel fills the client area while the list panel stays hidden, which
			// makes the calendar-style view the starting view.
			pnlScheduleControl.Dock = DockStyle.Fill;
			pnlScheduleControl.Visible = true;

            //sets the icons
            var poIconHandler = moAMEngine.AppHandler.IconHandler;

            //Menu Icons
            biResetLayout.Image = poIconHandler.GetImage("resetlayout");
            // Menu icons are requested without a size argument and so use the icon handler's
            // default size.
            dciSubjects.Image = poIconHandler.GetImage("subject");
			dciAssessments.Image = poIconHandler.GetImage("assessment");
			dciUsers.Image = poIconHandler.GetImage("user");
			dciTemplates.Image = poIconHandler.GetImage("template");
			dciDetails.Image = poIconHandler.GetImage("details");
			dciDatasets.Image = poIconHandler.GetImage("data_structure");
			dciUsergroups.Image = poIconHandler.GetImage("user_group");
			dciArchive.Image = poIconHandler.GetImage("archive");
			//Ribbon Icons
			biReconnect.Image = poIconHandler.GetImage("network_server_ok", PritaNex.IconHandler.ImageSizes.Size32x32);

			// Large ribbon buttons all request 32x32 images by key.
			biCreateAssessment.Image = poIconHandler.GetImage("assessment_add", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentCopy.Image = poIconHandler.GetImage("assessment_copy", PritaNex.IconHandler.ImageSizes.Size32x32);
			biEditAssessment.Image = poIconHandler.GetImage("assessment_edit", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentTimeEntries.Image = poIconHandler.GetImage("time-table", PritaNex.IconHandler.ImageSizes.Size32x32);
			biDeleteAssessment.Image = poIconHandler.GetImage("assessment_delete", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentActivate.Image = poIconHandler.GetImage("assessment_activate", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentDeactivate.Image = poIconHandler.GetImage("assessment_deactivate", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentLock.Image = poIconHandler.GetImage("assessment_lock", PritaNex.IconHandler.ImageSizes.Size32x32);
			biAssessmentArchive.Image = poIconHandler.GetImage("assessment_archive", PritaNex.IconHandler.ImageSizes.Size32x32);

			btnRessourcePlanningRibbon.Image = poIconHandler.GetImage("ressources", PritaNex.IconHandler.ImageSizes.Size32x32);

			// The view-switch buttons use 24x24 images, while the matching view menu items below
			// use 32x32 images with the same keys.
			biTimeLineView.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_timeline", PritaNex.IconHandler.ImageSizes.Size24x24);
			biYearView.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_year", PritaNex.IconHandler.ImageSizes.Size24x24);
			biMonthView.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_month", PritaNex.IconHandler.ImageSizes.Size24x24);
			biListView.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_list", PritaNex.IconHandler.ImageSizes.Size24x24);
			biBuildFinalReport.Image = poIconHandler.GetImage("word_build", PritaNex.IconHandler.ImageSizes.Size32x32);
			biViews.Image = poIconHandler.GetImage("assessment_view_month", PritaNex.IconHandler.ImageSizes.Size32x32);

			biShowMaintanance.Image = poIconHandler.GetImage("assessment_tools", PritaNex.IconHandler.ImageSizes.Size32x32);

			//Workspaces
			biWorkspaces.Image = moAMEngine.AppHandler.IconHandler.GetImage("layout_window_show", PritaNex.IconHandler.ImageSizes.Size32x32);
			biRefreshWS.Image = moAMEngine.AppHandler.IconHandler.GetImage("refresh", PritaNex.IconHandler.ImageSizes.Size32x32);

			// The menu's own image and its month item share the "assessment_view_month" key.
			rmAssessmentView.Image = poIconHandler.GetImage("assessment_view_month", PritaNex.IconHandler.ImageSizes.Size32x32);
			rmiAssessmentMonthView.Image = poIconHandler.GetImage("assessment_view_month", PritaNex.IconHandler.ImageSizes.Size32x32);
			rmiAssessmentYearView.Image = poIconHandler.GetImage("assessment_view_year", PritaNex.IconHandler.ImageSizes.Size32x32);
			rmiAssessmentTimelineView.Image = poIconHandler.GetImage("assessment_view_timeline", PritaNex.IconHandler.ImageSizes.Size32x32);
			rmiAssessmentListView.Image = poIconHandler.GetImage("assessment_view_list", PritaNex.IconHandler.ImageSizes.Size32x32);
            
			// The workspace show buttons reuse the same image keys as the menu items at 24x24.
			biShowWorkspaceTemplates.Image = moAMEngine.AppHandler.IconHandler.GetImage("template", PritaNex.IconHandler.ImageSizes.Size24x24);
            biShowWorkspaceSubjects.Image = moAMEngine.AppHandler.IconHandler.GetImage("subject", PritaNex.IconHandler.ImageSizes.Size24x24);
            biShowWorkspaceAssessments.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment", PritaNex.IconHandler.ImageSizes.Size24x24);
			biShowWorkspaceDetails.Image = moAMEngine.AppHandler.IconHandler.GetImage("details", PritaNex.IconHandler.ImageSizes.Size24x24);
            biShowWorkspaceDatasets.Image = moAMEngine.AppHandler.IconHandler.GetImage("data_structure", PritaNex.IconHandler.ImageSizes.Size24x24);
            biShowWorkspaceUsers.Image = moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size24x24);
            biShowWorkspaceUsergroups.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size24x24);
			biShowWorkspaceArchive.Image = moAMEngine.AppHandler.IconHandler.GetImage("archive", PritaNex.IconHandler.ImageSizes.Size24x24);

			biLoadWorkspaceLayout.Image = poIconHandler.GetImage("layout_load", PritaNex.IconHandler.ImageSizes.Size32x32);
			biSaveWorkspaceLayout.Image = poIconHandler.GetImage("layout_save", PritaNex.IconHandler.ImageSizes.Size32x32);

			// The clear-filter button uses the default size, like the menu icons.
			btnClearFilter.Image = poIconHandler.GetImage("clear");

			//set all texts
			var allText = PritaNex.Handler.LanguageHandler.AllText;

			// ol is a short local alias for the label collection, used by most of the text
			// assignments below.
			PritaNex.LanguageHandler.C_AllText.C_AllLabels ol = PritaNex.Handler.LanguageHandler.AllText.Labels;

			// The file button's text comes from TS_File.
			OfficeDBButton.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.TS_File;

			rtiStart.Text = ol.T_Assessments;
			rtiStart.Text = ol.T_Start;

			// Where " ..." is appended, only the caption shown on the item changes; the stored
			// label text stays the same.
			biReconnect.Text = ol.T_Reconnect;
			biApplicationSettings.Text = ol.T_Settings + "...";
			biMaintenance.Text = ol.T_Maintenance + "...";
			biWorkspaces.Text = ol.T_Workspaces;
			biExitApplication.Text = ol.T_Exit;

			// The ribbon bar captions reuse the same labels as the related buttons.
			rbSurveyEdit.Text = ol.T_Assessment;
			rbWorkspaces.Text = ol.T_Workspaces;

			biResetLayout.Text = ol.T_ResetLayout;
			// The reset layout tooltip follows the same pattern as the others: one line break is
			// passed to the format string.
			biResetLayout.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_ResetLayout, Environment.NewLine);

			chkFreezeLayout.Text = ol.T_FreezeLayout;
			chkFreezeLayout.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_FreezeLayout;

			dciSubjects.Text = ol.T_Subjects;
			dciAssessments.Text = ol.T_Assessments;
			dciUsers.Text = ol.T_Users;
			dciUsergroups.Text = ol.T_Usergroups;
			dciArchive.Text = ol.T_Archive;
			dciTemplates.Text = ol.T_Templates;
			dciDetails.Text = ol.T_Details;
			dciDatasets.Text = ol.T_Datasets;
			dciArchive.Text = ol.T_Archive2;

			biCreateAssessment.Text = ol.T_New + "...";
			biCreateAssessment.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_AssessmentNew;

			biAssessmentCopy.Text = ol.T_Copy;
			biAssessmentCopy.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_AssessmentCopy, Environment.NewLine);

			biEditAssessment.Text = ol.T_EditUC + "...";
			biEditAssessment.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_AssessmentEdit;

			// This button gets no tooltip here, because the license branch at the top of the
			// method has already set one.
			biAssessmentTimeEntries.Text = ol.T_TimeEntries + "...";

			biDeleteAssessment.Text = ol.T_Delete;
			biDeleteAssessment.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_AssessmentDelete, Environment.NewLine);

			biAssessmentActivate.Text = ol.T_Activate;
			biAssessmentActivate.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_AssessmentActivate, Environment.NewLine);

			biAssessmentDeactivate.Text = ol.T_Deactivate;
			// This format string takes two arguments, so the same line break is passed twice.
			biAssessmentDeactivate.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T2_AssessmentDeactivate, Environment.NewLine, Environment.NewLine);

			biAssessmentLock.Text = ol.T_Lock;
			biAssessmentLock.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_AssessmentLock;

			biAssessmentArchive.Text = ol.T_Archive;
			biAssessmentArchive.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_AssessmentArchive, Environment.NewLine);

			// The caption joins two labels with a space, for example "Report" and "build" give
			// "Report build...".
			biBuildFinalReport.Text = ol.T_Report + " " + ol.T_BuildLC + "...";
			biBuildFinalReport.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_BuildFinalReport, Environment.NewLine);

			btnRessourcePlanningRibbon.Text = ol.T_Resources + "...";
			// Here the ellipsis is added to the tooltip as well as to the caption.
			btnRessourcePlanningRibbon.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_Resourceplanning + "...";

			biViews.Text = ol.T_View + "...";
			biViews.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_AssessmentViews, Environment.NewLine);

			biMonthView.Text = ol.T_Month;
			biYearView.Text = ol.T_Year;
			biTimeLineView.Text = ol.T_TimeLine;
			biListView.Text = ol.T_List;

			biShowMaintanance.Text = ol.T_Maintenance + "...";
			biShowMaintanance.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_ShowMaintanance, Environment.NewLine);
			// The maintenance menu item gets the same tooltip text as biShowMaintanance but a
			// different icon key, "tools".
			biMaintenance.Image = moAMEngine.AppHandler.IconHandler.GetImage("tools", PritaNex.IconHandler.ImageSizes.Size32x32);
			biMaintenance.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_ShowMaintanance, Environment.NewLine);

			// The update button gets only an image and a tooltip; no text is set for it here.
			btnUpdateImg.Image = moAMEngine.AppHandler.IconHandler.GetImage("update_info", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnUpdateImg.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_UpdatesAvailable, Environment.NewLine);

			// Two labels joined by Environment.NewLine give a caption that spans two lines.
			biRefreshWS.Text = ol.T_RefreshAll + Environment.NewLine + ol.T_RefreshLC;
			biRefreshWS.Tooltip = string.Format(allText.ToolTips.T1_ReloadAllData, Environment.NewLine);

			chkShowInactiveUsers.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ShowInactiveUsers;

			rmiAssessmentMonthView.Text = ol.T_Month;
			rmiAssessmentYearView.Text = ol.T_Year;
			rmiAssessmentTimelineView.Text = ol.T_TimeLine;
			rmiAssessmentListView.Text = ol.T_List;

			biRefreshWS.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RefreshAll + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Labels.T_RefreshLC;

			biShowWorkspaceTemplates.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Templates;
			biShowWorkspaceSubjects.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Subjects;
			biShowWorkspaceAssessments.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessments;
			biShowWorkspaceDetails.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Details;
			biShowWorkspaceDatasets.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Datasets;
			biShowWorkspaceUsers.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Users;
			biShowWorkspaceUsergroups.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Usergroups;
			biShowWorkspaceArchive.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive2;
            // The default layout path is the configured file name plus the branding extension,
            // resolved against the working directory; for example "Default" and "lay" become the
            // full path of "./Default.lay".
            string layoutFileDefault = Path.GetFullPath(String.Format(@"./{0}.{1}",
                moAMEngine.AppHandler.SystemSettings.DefaultLayoutFile,
                moAMEngine.AppHandler.BrandingSettings.LayoutFileExtension));

			biSaveWorkspaceLayout.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SaveLayout;
            biLoadWorkspaceLayout.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_LoadLayout;

            //  Load last used layout
            string layoutFileLastUsed = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("LastUsedLayout", layoutFileDefault);
			// A stored path that no longer exists falls back to the default path; the default file
			// itself is not checked, so it may still be missing.
			if (!File.Exists(layoutFileLastUsed)) {
				layoutFileLastUsed = layoutFileDefault;
			}
			
			// A missing or unreadable layout file makes LoadLayout throw. The exception goes to
			// HandleException, and setup then continues with the layout the designer defined.
			try {
				moLogger.Info("Loading last used layout: " + layoutFileLastUsed);
				DotNetBarManagerMain.LoadLayout(layoutFileLastUsed);
			} catch (Exception ex) {
				HandleException(this, ex, true);
			}
			// Mouse docking is turned off again once the layout has been loaded.
			DevComponents.DotNetBar.DotNetBarManager.MouseDockingEnabled = false;

            // Each custom check box gets the same pair of on and off images by key.
            chkFreezeLayout.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off");
			chkFreezeLayout.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on");
			chkFreezeLayout.Checked = false;

			chkShowHideActivatedAssessments.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off");
			chkShowHideActivatedAssessments.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on");
			chkShowHideActivatedAssessments.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Activated;
			// The three assessment-state filters (activated, deactivated, locked) start checked.
			chkShowHideActivatedAssessments.Checked = true;
			
			chkShowHideDeactivatedAssessments.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off");
			chkShowHideDeactivatedAssessments.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on");
			chkShowHideDeactivatedAssessments.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Deactivated;
			chkShowHideDeactivatedAssessments.Checked = true;
			
			chkShowHideLockedAssessments.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off");
			chkShowHideLockedAssessments.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on");
			chkShowHideLockedAssessments.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Locked;
			chkShowHideLockedAssessments.Checked = true;

			chkShowInactiveUsers.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off");
			chkShowInactiveUsers.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on");
			// Inactive users and the freeze-layout option both start unchecked.
			chkShowInactiveUsers.Checked = false;

			// Selecting the start tab last makes sure it is the active tab, whatever the loaded
			// layout selected.
			rcMain.SelectedRibbonTabItem = rtiStart;
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}



		///<summary>
		///ReloadAssessments: reloads the rows of the assessment grid, keeping the active record
		///</summary>
		public void ReloadAssessments() {
			RenviVik.Logging.TraceEnterMethods(this, "");
			// The active record is read before the refresh and passed in as the second argument,
			// so the grid can use it once its rows have been reloaded.
			moGridAssessmentCtl.RefreshOrReloadGridRows(null, moGridAssessmentCtl.GetActiveRecord(), true, false);
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}


		/// <summary>
		/// Forwards the node text, parent id and content type to the dataset tree; ReloadGrids
		/// calls the parameterless reload on the same control instead.
		/// </summary>
		public void ReloadDatasets(string psNodeText, Guid poParentGuid, BaseInterchangerComplex.DatasetContentType peDStype) {
			RenviVik.Logging.TraceEnterMethods(this, "");
			moTreeDatasetCtl.ReloadDatasetsData(psNodeText, poParentGuid, peDStype);
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Forwards the call to the archive tree control.
		/// </summary>
		internal void ReloadArchives() {
			RenviVik.Logging.TraceEnterMethods(this, "");
			moTreeArchivesCtl.ReloadArchivesData();
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Reloads all views one after another on the calling thread, updating the progress display
		/// between steps.
		/// </summary>
		private void ReloadGrids() {
			RenviVik.Logging.TraceEnterMethods(this, "");
			// The automatic assessment refresh is suspended before any reload starts.
			SuspendAssessmentsAutoRefresh();
			// The total of 8 matches the NextProgressStep calls below: seven named data steps plus
			// one final empty step.
			PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_RefreshAll + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_RefreshLC, "", true, 8, this);

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_User + "...");
			moGridUserCtl.ReloadUsersData();

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Usergroups + "...");
			moGridUsergroupCtl.ReloadUserGroupsData();

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Subjects + "...");
			moTreeSubjectCtl.ReloadSubjectsData();

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Templates + "...");
			moGridTemplateCtl.ReloadTemplatesData();

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Datasets + "...");
			moTreeDatasetCtl.ReloadDatasetsData();

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessments + "...");
			// Only the assessment view that is currently visible is reloaded, first the schedule
			// and otherwise the grid; if neither is visible no assessment reload happens, but the
			// step still counts toward the 8.
			if (scAssessments.Visible) {
				// Both view paths pass nulls and the same two flags, so no record is carried over
				// for reselection, unlike in ReloadAssessments.
				moScheduleAssessmentCtl.RefreshOrReloadCalendarEntries(null, null, true, false);
			} else if (sgAssessments.Visible) {
				moGridAssessmentCtl.RefreshOrReloadGridRows(null, null, true, false);
			}

			PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive + "...");
			moTreeArchivesCtl.ReloadArchivesData();

			// The empty final step brings the progress display to 8 of 8 before it closes.
			PritaNex.Handler.NextProgressStep("");
			// Blocks the calling thread for 500 milliseconds between the last step and closing the
			// progress display.
			System.Threading.Thread.Sleep(500);

			PritaNex.Handler.CloseProgress();
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Searches every bar of the main manager for the given container, using Equals. The inner
		/// loop casts each item of a bar to DockContainerItem.
		/// </summary>
		private void EnsureVisibleBar(DevComponents.DotNetBar.DockContainerItem poDockContainer) {
			RenviVik.Logging.TraceEnterMethods(this, "");
			foreach (DevComponents.DotNetBar.Bar oBar in DotNetBarManagerMain.Bars) {
				foreach (DevComponents.DotNetBar.DockContainerItem oContainer in oBar.Items) {
					// The search does not stop at the first match; all bars are scanned.
					if (oContainer.Equals(poDockContainer)) {
						oContainer.Visible = true;
						// The bar is shown only if it counts at least one visible item once the
						// container has been made visible. If no bar holds the container, nothing
						// changes.
						if (oBar.VisibleItemCount > 0) {
							oBar.Visible = true;
						}
					}
				}
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}
		#endregion
	}
}
