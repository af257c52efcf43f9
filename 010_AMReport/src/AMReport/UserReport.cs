/*
 * Builds an HTML detail report for one user with three tiles: assigned assessments with optional
 * planning, workload, time-entry and sync rows; the user's groups; and application, add-in and
 * template licenses. When time entries are licensed, the constructor reads the user's time entries
 * once and aggregates them per task ID into three dictionaries. GenerateReport reads those
 * dictionaries while walking the assignments, so construction must finish first. The dictionaries
 * stay empty when the time-entry flag was false, and then no time-entry row is produced.
 */
using auditDAO.Records;
using static auditDAO.Records.UsersRecord;
using static auditDAO.Records.AssessmentsRecord;
using PritaNex;

namespace AMReport
{
	public class UserReport : BaseReport
	{
		private readonly UsersRecord moUR;
		/// <summary>
		/// Total hours per task ID, summed over non-deleted time entries. The three dictionaries
		/// share the same keys because entries are always added to all of them together.
		/// </summary>
		private readonly Dictionary<Guid, double> moTETime = new Dictionary<Guid, double>();
		/// <summary>
		/// Earliest BeginDate per task ID, paired with the latest EndDate in the next field, over
		/// the same entries. Together they give the date range of the time-entry row.
		/// </summary>
		private readonly Dictionary<Guid, DateTime> moTEMinDate = new Dictionary<Guid, DateTime>();
		private readonly Dictionary<Guid, DateTime> moTEMaxDate = new Dictionary<Guid, DateTime>();
		/// <summary>
		/// Caller-supplied flag that decides whether the effort, availability and workload rows are
		/// added for each assignment.
		/// </summary>
		private readonly bool mbPlanningIsLicensed;
		/// <summary>
		/// Shown directly in the licenses table, independently of the per-user license check used
		/// for the time-entry rows.
		/// </summary>
		private readonly bool mbTimeEntriesAreLicensed;

		public UserReport(UsersRecord poUR, AMEngine.Engine poEngine, bool pbTimeEntriesAreLicensed, bool pbPlanningIsLicensed) : base()
		{
			moUR = poUR;
			moAMEngine = poEngine;
			mbTimeEntriesAreLicensed = pbTimeEntriesAreLicensed;
			mbPlanningIsLicensed = pbPlanningIsLicensed;
			// Time entries are read by the user's Windows login, not by the user ID.
			if (pbTimeEntriesAreLicensed)
			{
				List<TimeEntriesRecord> loTEList = moAMEngine.DAOReadTimeEntries(moUR.WinLogin);
				AssessmentsRecord? loAssessmentRecord = null;

				if (loTEList.Count > 0)
				{
					foreach (TimeEntriesRecord loTERec in loTEList)
					{
						if (!loTERec.DeletedFlag)
						{
							// The assessment is looked up only the first time a task ID appears.
							// Later entries for that ID take the accumulation branch below.
							if (!moTETime.ContainsKey(loTERec.TaskID))
							{
								loAssessmentRecord = moAMEngine.DAOReadAssessmentById(loTERec.TaskID);
							}
							// Suppose one task has two non-deleted entries of 2.5 and 1.5 hours.
							// The total becomes 4 hours, the minimum keeps the earlier BeginDate
							// and the maximum keeps the later EndDate.
							if (moTETime.ContainsKey(loTERec.TaskID))
							{
								moTETime[loTERec.TaskID] += loTERec.Hours;
								if (moTEMinDate[loTERec.TaskID] > loTERec.BeginDate)
								{
									moTEMinDate[loTERec.TaskID] = loTERec.BeginDate;
								}
								if (moTEMaxDate[loTERec.TaskID] < loTERec.EndDate)
								{
									moTEMaxDate[loTERec.TaskID] = loTERec.EndDate;
								}
							}
							else if (loAssessmentRecord != null)
							{
								// A task ID is registered only when it resolved to an assessment,
								// so the keys can later be matched against assessment IDs in
								// GenerateReport.
								moTETime.Add(loTERec.TaskID, loTERec.Hours);
								moTEMinDate.Add(loTERec.TaskID, loTERec.BeginDate);
								moTEMaxDate.Add(loTERec.TaskID, loTERec.EndDate);
							}
						}
					}
				}
			}
		}

		public override string GenerateReport(string psPath, int piTargetWidth = 0)
		{

			HTMLReport.Html loHtml = new();
			loHtml.Head.AddElement(new HTMLReport.Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));

			loHtml.Body.AddTitle("<0> " + moUR.Name + " - " + moLabels.T_DetailsReport, 1, new HTMLReport.Image(moLabels.T_User, Path.GetFullPath("./repository/icons/24/user.png"), 24, 24)
				.AddAttribute(new HTMLReport.StyleAttribute("vertical-align: top"))
				.AddAttribute(new HTMLReport.ClassAttribute("headline_icon")));
			// The grid gets three rows up front, one for each tile placed at indices 0, 1 and 2.
			HTMLReport.TileGrid loTileGrid = new HTMLReport.TileGrid()
				.CreateRow()
				.CreateRow()
				.CreateRow();

			HTMLReport.Table loTable = new HTMLReport.Table("user_assessment")
				.AdjustColWidth(["25px", "33%", "33%", "33%"])
				.AddHeader("", moLabels.T_Assessment, moLabels.T_Description, moLabels.T_Template + " / " + moLabels.T_Value);

			// Assignments are read once and matched against every assessment in the nested loop
			// below. Rows therefore follow the order of DAOReadAllAssessments, and an assessment
			// with several matching assignment records appears once per record.
			List<AssessmentUserRecord> loAURList = moAMEngine.DAOReadUserAssignedAssessments(moUR.ID);
			double ldTotalEffortAss = 0;

			// loop over all assignments
			foreach (AssessmentsRecord loAssessment in moAMEngine.DAOReadAllAssessments())
			{
				foreach (AssessmentUserRecord loRec in loAURList)
				{
					if (loAssessment.ID == loRec.idAssessment)
					{
						// The total counts every matched assignment, whether or not planning is
						// licensed. It is shown only in the tile title further down.
						ldTotalEffortAss += loRec.PredictedEffort;
						string lsIcon = "";
						switch (loAssessment.State)
						{
							case AssessmentsRecord.AssessmentState.Stopped:
								lsIcon = Path.GetFullPath("./repository/icons/16/assessment_deactivated.png");
								break;
							case AssessmentsRecord.AssessmentState.Activated:
								lsIcon = Path.GetFullPath("./repository/icons/16/assessment_activated.png");
								break;
							case AssessmentsRecord.AssessmentState.Completed:
								lsIcon = Path.GetFullPath("./repository/icons/16/assessment_locked.png");
								break;
						}
						string lsName = "";
						// Assignments where the user is inactive are marked by wrapping the
						// assessment name in asterisks.
						if (loRec.UserIsActive)
						{
							lsName = loAssessment.Name;
						}
						else
						{
							lsName = "*" + loAssessment.Name + "*";
						}
						loTable.AddRow(
						new HTMLReport.Image("icon", lsIcon, 16, 16),
						lsName,
						String.IsNullOrWhiteSpace(loAssessment.Description) ? "-" : loAssessment.Description,
						String.IsNullOrWhiteSpace(loAssessment.TemplateName) ? "-" : loAssessment.TemplateName
						);
						if (mbPlanningIsLicensed)
						{
							bool lbShow = true;

							HTMLReport.Div loDiv = (HTMLReport.Div)new HTMLReport.Div()
							.AddAttribute(new HTMLReport.StyleAttribute("display:flex"));

							loDiv.AddElement(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/time-prediction.png"), 16, 16)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-right:5px")));
							loDiv.AddElement(
								new HTMLReport.Div(moLabels.T_PredictedEffort)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-top:1px")));

							// An effort or availability of zero or less renders as a dash and
							// clears lbShow, so the workload row appears only when both values are
							// positive.
							if(loRec.PredictedEffort > 0)
							{
								loTable.AddRow(
							"",
							loDiv,
							"-",
							Math.Round(loRec.PredictedEffort, 2).ToString() + " " + moLabels.T_Hours
							);
							}
							else
							{
								loTable.AddRow(
							"",
							loDiv,
							"-",
							 "-"
							);
								lbShow = false;
							}
							
							HTMLReport.Div loDiv2 = (HTMLReport.Div)new HTMLReport.Div()
							.AddAttribute(new HTMLReport.StyleAttribute("display:flex"));

							loDiv2.AddElement(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/time_remaining_availability.png"), 16, 16)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-right:5px")));
							loDiv2.AddElement(
								new HTMLReport.Div(moLabels.T_Availability)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-top:1px")));

							if(loRec.Availability > 0)
							{
							loTable.AddRow(
							"",
							loDiv2,
							"-",
							Math.Round(loRec.Availability, 2).ToString() + " " + moLabels.T_Hours
							);
							}
							else
							{
							loTable.AddRow(
								"",
								loDiv2,
								"-",
								"-"
								);
								lbShow = false;
							}

							if(lbShow)
							{

							HTMLReport.Div loDiv3 = (HTMLReport.Div)new HTMLReport.Div()
							.AddAttribute(new HTMLReport.StyleAttribute("display:flex"));

							loDiv3.AddElement(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/people_worker-delay.png"), 16, 16)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-right:5px")));
							loDiv3.AddElement(
								new HTMLReport.Div(moLabels.T_Workload)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-top:1px")));


							// Both values are positive here, so the division is defined. For 12
							// hours of effort and 8 hours of availability the workload is 150 %,
							// and anything above 100 is colored red.
							double ldPerformance = Math.Round(loRec.PredictedEffort / loRec.Availability * 100, 2);
							HTMLReport.Div loDivPer = new HTMLReport.Div();
							loDivPer.AddElement(new HTMLReport.PlainText(ldPerformance.ToString() + " " + "%"));	
							if (ldPerformance > 100)
								{
									loDivPer.AddAttribute(new HTMLReport.StyleAttribute("color:red"));
								}

							loTable.AddRow(
							"",
							loDiv3,
							"-",
							loDivPer
							);

							}
						}
						// A time-entry row needs two things: a dictionary entry for this
						// assessment, which exists only when the constructor flag was set, and a
						// positive license check for the current Windows user. The date column
						// runs from the earliest begin to the latest end.
						if (moTETime.ContainsKey(loAssessment.ID) && PritaNex.Handler.ApplicationLicense.TimeEntriesAreLicensed(moAMEngine.CurrentWinUser))
						{
							HTMLReport.Div loDiv = (HTMLReport.Div)new HTMLReport.Div()
							.AddAttribute(new HTMLReport.StyleAttribute("display:flex"));
							loDiv.AddElement(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/time-table.png"), 16, 16)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-right:5px")));
							loDiv.AddElement(
								new HTMLReport.Div(moLabels.T_TimeEntries)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-top: 1px")));
							loTable.AddRow(
							"",
							loDiv,
							moTEMinDate[loAssessment.ID].ToString("dd.MM.yyyy") + " bis " + moTEMaxDate[loAssessment.ID].ToString("dd.MM.yyyy"),
							moTETime[loAssessment.ID] + " " + moLabels.T_Hours
							);
						}
						// DateTime.MinValue marks an assignment that was never synchronized, so no
						// sync row is added for it.
						if (loRec.LastSync != DateTime.MinValue)
						{
							HTMLReport.Div loDiv = (HTMLReport.Div)new HTMLReport.Div()
							.AddAttribute(new HTMLReport.StyleAttribute("display:flex"));
							loDiv.AddElement(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/ae_sync.png"), 16, 16)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-right:5px")));
							loDiv.AddElement(
								new HTMLReport.Div(moLabels.T_LastSynchronized)
								.AddAttribute(new HTMLReport.StyleAttribute("padding-top: 1px")));
							loTable.AddRow(
							"",
							loDiv,
							"-",
							loRec.LastSync.ToString("dd.MM.yyyy HH:mm")
							);
						}
					}
				}
			}
			// The tile title depends on the license state. If planning is licensed or resource
			// planning is not hidden, and time entries are licensed, the title carries the rounded
			// total predicted effort. Otherwise, with time entries licensed, it names both
			// sections; without them it names assessments only.
			if (PritaNex.Handler.ApplicationLicense.PlanningIsLicensed(moAMEngine.CurrentWinUser) || !PritaNex.Handler.ApplicationLicense.HideResourcePlanning())
			{
				if(PritaNex.Handler.ApplicationLicense.TimeEntriesAreLicensed(moAMEngine.CurrentWinUser))
				{
				loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Assessments + ", Aufwände und " + moLabels.T_TimeEntries
			+ " [geschätzter Gesamtaufwand: " + Math.Round(ldTotalEffortAss, 2).ToString() + " " + moLabels.T_Hours + "]").AddElement(loTable), 0, 0);
				}
				else
				{
					loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Assessments).AddElement(loTable), 0, 0);
				}
			}
			else
			{
				if(PritaNex.Handler.ApplicationLicense.TimeEntriesAreLicensed(moAMEngine.CurrentWinUser))
				{
				loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Assessments + " und " + moLabels.T_TimeEntries).AddElement(loTable), 0, 0);
				}
				else
				{
					loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Assessments).AddElement(loTable), 0, 0);
				}
			}

			HTMLReport.Table loTable2 = new HTMLReport.Table("user_usergroup");
			loTable2.AdjustColWidth(["25px", "50%", "50%"])
				.AddHeader("", moLabels.T_Usergroup, moLabels.T_Description);
			// Groups are resolved from link records, and links to groups that no longer resolve
			// are skipped.
			foreach (UsergroupUserRecord loRec in moAMEngine.DAOReadUserUserGroups(moUR.ID))
			{
				UsergroupsRecord? loUG = moAMEngine.DAOReadUsergroup(loRec.idUsergroup);
				if (loUG != null)
				{
					loTable2.AddRow(
					new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/user_group.png"), 16, 16),
					loUG.Name,
					loUG.Description
					);
				}
			}
			loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Usergroups).AddElement(loTable2), 1, 0);

			HTMLReport.Table loTable3 = new HTMLReport.Table("user_software_license");
			loTable3.AdjustColWidth(["25px", "135px", "100%"])
				.AddHeader("", moLabels.T_Application, "");

			loTable3.AddRow(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/application.png"), 16, 16),
								"dorvitec auditManager", moUR.LicenseAM ? moLabels.T_Yes : moLabels.T_No
			);
			// Defaults to the No label and is replaced by a level label only when the user holds
			// the editor license. Standard and any unlisted level both map to the reporter label.
			String lsLevelAE = moLabels.T_No;
			if (moUR.LicenseAE)
			{
				switch (moUR.UserLevelAE)
				{
					case UserLevelAE.Manager:
						lsLevelAE = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AE_Manager;
						break;
					case UserLevelAE.Developer:
						lsLevelAE = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AE_Developer;
						break;
					case UserLevelAE.Standard:
					default:
						lsLevelAE = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AE_Reporter;
						break;
				}
			}
			// The DKR and planning add-in rows query the license for the user's Windows login,
			// while the time-entry row uses the flag passed to the constructor.
			loTable3.AddRow(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/K.png"), 16, 16),
								"- AddIn: DKR",
								PritaNex.Handler.ApplicationLicense.DKRisLicensed(moUR.WinLogin) ? moLabels.T_Yes : moLabels.T_No	
			);

			loTable3.AddRow(
				new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/time-table.png"), 16, 16),
				"- AddIn: Istzeiten",
				mbTimeEntriesAreLicensed ? moLabels.T_Yes : moLabels.T_No
			);

			loTable3.AddRow(
				new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/ressources.png"), 16, 16),
				"- AddIn: Planung",
				PritaNex.Handler.ApplicationLicense.PlanningIsLicensed(moUR.WinLogin) ? moLabels.T_Yes : moLabels.T_No
			);

			loTable3.AddRow(
								new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/auditEditor.png"), 16, 16),
								"dorvitec auditEditor",
								lsLevelAE
			);

			HTMLReport.Table loTable4 = new HTMLReport.Table("user_tempate_license");
			loTable4.AdjustColWidth(["25px", "135px", "100%"])
				.AddHeader("", moLabels.T_Template, moLabels.T_Description);
			// Template links are resolved first and unresolved ones are dropped, so the sort and
			// the table see only existing templates.
			List<VendortemplateUserRecord> loVTURList = moAMEngine.DAOReadUserVendortemplates(moUR.ID);
			List<VendortemplatesRecord> loVTRList = new List<VendortemplatesRecord>();
			foreach (VendortemplateUserRecord loRec in loVTURList)
			{
				VendortemplatesRecord? loVT = moAMEngine.DAOReadVendortemplate(loRec.idVendortemplate);
				if (loVT != null)
				{
					loVTRList.Add(loVT);
				}
			}
			if (loVTRList.Count > 0)
			{
				// Templates are ordered by BindingTemplate through its CompareTo.
				loVTRList.Sort(delegate (VendortemplatesRecord x, VendortemplatesRecord y)
				{
					return x.BindingTemplate.CompareTo(y.BindingTemplate);
				});
				foreach (VendortemplatesRecord loRec in loVTRList)
				{
					loTable4.AddRow(
					new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/template.png"), 16, 16),
					loRec.BindingTemplate,
					loRec.Description
					);
				}
			}
			// Both license tables go into the third tile, with application rows above template
			// rows.
			loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_Licenses).AddElement(loTable3).AddElement(loTable4), 2, 0);

			loHtml.Body.AddElement(loTileGrid)
			.AddElement(new HTMLReport.Footer(), false)
			.AddElement(new HTMLReport.Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new HTMLReport.Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));

			return loHtml.CreateHTMLFile(psPath, "userreport");
		}
	}
}
