/*
 * Builds the dialog's capacity bar chart, its tree of variables with their edit permissions, and
 * the numbers shown for each entry in the users-and-groups list. InitializeChart and
 * InitializeChartSeries must run before ReBuildPlanAndChart, which takes its title and XY
 * container from the chart's first slots. BuildAdvTreeFromDataset fills
 * mDictUserAndGroupsPermissionCounter, and UpdateUserCounter writes those counts into the list.
 * When planning is licensed, UpdateUserCounter first gathers the selection and calls
 * ReBuildPlanAndChart, which refills moDictUsersTotalEffortOA; it then uses those values with the
 * current-assessment (CA) totals to fill the free, planned and status columns.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using static PritaNex.Handler;
using RenviVik;
using static AMEngine.Helper.Planning;
using AuditData;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Merge.Actions;
using AuditData.Merge.Series;
using AuditData.Permissions;
using auditDAO;
using auditDAO.Records;
using AdvTree = DevComponents.AdvTree;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Charts;
using DevComponents.DotNetBar.Charts.Style;

namespace RenvaTix.GUI.ModalForms
{
	public partial class frmEditVariableUsersDialog : Form
	{
		/// <summary>
		/// Fills three bar series from the assessment plan: free capacity per working day, effort
		/// planned per day, and the part of that effort that comes from other, overlapping
		/// assessments. It also recomputes moDictUsersTotalEffortOA, the per-user effort from those
		/// overlapping assessments, which UpdateUserCounter reads afterwards.
		/// </summary>
		private void ReBuildPlanAndChart(Boolean pbRebuildPlan)
		{
			Logging.TraceEnterMethods(this);
			// Создаём список AssessmentUser, который будет содержать только выбранных пользователей и пользователей выбранных групп
			if (pbRebuildPlan || moAssessmentPlan.CurrentAssessment == null)
			{
				// The plan is rebuilt when the caller asks for it, and also whenever no current
				// assessment exists yet, because everything below reads CurrentAssessment.
				moAssessmentPlan.Rebuild(moAR, moAURL, mDictUsers, moAMEngine, GetAssessmentRecordsFromGrid(moFrmMain.sgAssessments, moAR.ID));
			}
#region Расчёт данных для графика занятости и свободной ёмкости
			// Starts every working day of the current assessment at zero, so overlap effort is
			// only summed for days inside this assessment.
			var loDictDayEffort = new Dictionary<DateTime, Double>();
			foreach (var ldDay in moAssessmentPlan.CurrentAssessment.WorkingDays)
			{
				loDictDayEffort.Add(ldDay, 0);
			}
			// ToList takes a copy of the keys so the loop can write the values; every tracked user
			// starts again at zero overlap effort before the sums below.
			foreach (var loUid in moDictUsersTotalEffortOA.Keys.ToList())
			{
				moDictUsersTotalEffortOA[loUid] = 0;
			}
			// Вычисляет пересечение по датам AssessmentCalculators
			foreach (AssessmentCalculator loAC in moAssessmentPlan.OverlappingAssessments)
			{
				// Element 1 of the returned list is used here as effort per day, the same slot
				// read as loDaysEfforts further down, computed for the selected users and groups
				// against this overlapping calculator.
				var loList = moAssessmentPlan.GetCumulativeDailyUserValues(moAssessmentPlan.CurrentAssessment, moSelectedUsersAndGroups, mDictUsergroupUser, loAC);
				var loDictTempOA = loList[1];
				foreach (var day in loDictTempOA.Keys)
				{
					// Days of the other assessment outside the current assessment's working days
					// are ignored.
					if (loDictDayEffort.ContainsKey(day))
					{
						loDictDayEffort[day] += loDictTempOA[day];
						// Any day that gets overlap effort is recorded once in OverlapWorkingDays;
						// the effort chart below uses this list to pick its branch.
						if (!moAssessmentPlan.CurrentAssessment.OverlapWorkingDays.Contains(day))
						{
							moAssessmentPlan.CurrentAssessment.OverlapWorkingDays.Add(day);
						}
					}
				}
				// For each tracked user with positive predicted effort in the other assessment,
				// that user's daily effort on each of its overlap days is added to the user's
				// overlap total.
				foreach (var loAssessmentUser in loAC.Users)
				{
					if (moDictUsersTotalEffortOA.ContainsKey(loAssessmentUser.UserID))
					{
						if (loAssessmentUser.PredictedEffort > 0)
						{
							foreach (var ldOACalcDate in loAC.OverlapWorkingDays)
							{
								moDictUsersTotalEffortOA[loAssessmentUser.UserID] += loAssessmentUser.DailyPredictedEffort[ldOACalcDate];
							}
						}
					}
				}
			}
			// Passing null instead of a calculator gives the current assessment's own values:
			// element 0 is availability per day and element 1 is effort per day.
			var loPlanList = moAssessmentPlan.GetCumulativeDailyUserValues(moAssessmentPlan.CurrentAssessment, moSelectedUsersAndGroups, mDictUsergroupUser, null);
			// Для каждого рабочего дня Планирования
			// считает общую ёмкость (непересекающуюся с другими планированиями) incl Tage/Zeiträume/Stundenflatrates
			var loDaysAvailability = loPlanList[0];
			// Для каждого рабочего дня Планирования считает общие усилия по планированию по всем пересечениям
			// Для каждого рабочего дня Планирования считает пересекающиеся усилия по сравнению с другими планированиями
			var loDaysEfforts = loPlanList[1];
			// Для построения графика занятости
			moChartSeriesAvailabilities.SeriesPoints.Clear();
			// One free-capacity bar is added per working day that has an availability value,
			// labelled with the formatted date and rounded to two decimals.
			foreach (var ldDay in moAssessmentPlan.CurrentAssessment.WorkingDays)
			{
				if (loDaysAvailability.ContainsKey(ldDay))
				{
					var oDatePoint = new SeriesPoint();
					oDatePoint.ValueX = ldDay.ToString("ddd., dd.MM.yyyy:");
					oDatePoint.ValueY = new Object[] { Math.Round(loDaysAvailability[ldDay], 2) };
					moChartSeriesAvailabilities.SeriesPoints.Add(oDatePoint);
				}
			}
			// Для построения графика загруженности
			moChartSeriesOverlappingEfforts.SeriesPoints.Clear();
			var overlapExists = false;
			moChartSeriesEfforts.SeriesPoints.Clear();
			foreach (var ldDay in moAssessmentPlan.CurrentAssessment.WorkingDays)
			{
				if (loDaysEfforts.ContainsKey(ldDay))
				{
					// On an overlap day the overlap series gets the foreign effort alone and the
					// effort series gets own plus foreign; with own effort 3.5 and overlap 2.25
					// the bars are 5.75 and 2.25, drawn over each other because InitializeChart
					// turns on bar overlay.
					if (moAssessmentPlan.CurrentAssessment.OverlapWorkingDays.Contains(ldDay))
					{
						var oDatePoint = new SeriesPoint();
						oDatePoint.ValueX = ldDay.ToString("ddd., dd.MM.yyyy:");
						oDatePoint.ValueY = new Object[] { Math.Round(loDictDayEffort[ldDay], 2) };
						moChartSeriesOverlappingEfforts.SeriesPoints.Add(oDatePoint);
						overlapExists = true;
						var oDatePoint2 = new SeriesPoint();
						oDatePoint2.ValueX = ldDay.ToString("ddd., dd.MM.yyyy:");
						oDatePoint2.ValueY = new Object[] { Math.Round(loDaysEfforts[ldDay] + loDictDayEffort[ldDay], 2) };
						moChartSeriesEfforts.SeriesPoints.Add(oDatePoint2);
					}
					else
					{
						var oDatePoint2 = new SeriesPoint();
						oDatePoint2.ValueX = ldDay.ToString("ddd., dd.MM.yyyy:");
						oDatePoint2.ValueY = new Object[] { Math.Round(loDaysEfforts[ldDay], 2) };
						moChartSeriesEfforts.SeriesPoints.Add(oDatePoint2);
					}
				}
			}
			// Titles[0] and ChartContainers[0] exist only after InitializeChart has added them.
			CapacityChart.ChartPanel.EmptyText = "Keine Daten";
			CapacityChart.ChartPanel.Titles[0].Text = string.Concat(string.Format(LanguageHandler.AllText.Messages.Informations.T1_CapacityChartTitle, moAR.Workdays.ToString()));
			var oXyChart = (ChartXy) CapacityChart.ChartPanel.ChartContainers[0];
			// The series are cleared and added again on every call, so the chart never holds a
			// series twice; the overlap series is only added when at least one overlap day was
			// found.
			oXyChart.ChartSeries.Clear();
			oXyChart.ChartSeries.Add(moChartSeriesAvailabilities);
			oXyChart.ChartSeries[moChartSeriesAvailabilities.Name].LegendText = LanguageHandler.AllText.Labels.T_Free;
			oXyChart.ChartSeries.Add(moChartSeriesEfforts);
			oXyChart.ChartSeries[moChartSeriesEfforts.Name].LegendText = LanguageHandler.AllText.Labels.T_Assigned;
			if (overlapExists)
			{
				oXyChart.ChartSeries.Add(moChartSeriesOverlappingEfforts);
				oXyChart.ChartSeries[moChartSeriesOverlappingEfforts.Name].LegendText = LanguageHandler.AllText.Labels.T_Occupied;
			}
			oXyChart.AxisY.Visible = true;
			Logging.TraceLeaveMethods(this);
#endregion
		}

		/// <summary>
		/// Sets up a vertical bar series: the X values are treated as categories, so each date
		/// string is its own bar, and Y is numeric; loBGC colours both the bar fill and its border.
		/// </summary>
		private void InitializeChartSeries(ChartSeries poCS, Color loBGC)
		{
			Logging.TraceEnterMethods(this);
			poCS.SeriesType = SeriesType.VerticalBar;
			poCS.ScaleTypeX = ScaleType.Qualitative;
			poCS.ScaleTypeY = ScaleType.Quantitative;
			poCS.BarShadingEnabled = Tbool.False;
			poCS.ShowHiLoBarMedianLines = false;
			poCS.BarLabelPosition = BarLabelPosition.OutsideEnd;
			poCS.ChartSeriesVisualStyle.BarVisualStyle.Background.Color1 = loBGC;
			poCS.ChartSeriesVisualStyle.BarVisualStyle.Border.LineColor = loBGC;
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Creates the capacity chart once: a single XY container with overlaid bars, a legend
		/// below the chart, and crosshair labels on the series. The X axis is hidden, so a bar's
		/// date is shown through the crosshair label. The container and the title become the first
		/// entries that ReBuildPlanAndChart later reads.
		/// </summary>
		private void InitializeChart()
		{
			var oXyChart = new ChartXy
			               	{
			               		Name = "Capacity", Visible = true, BarWidthRatio = 4, BarOverlayEnabled = true
			               	};
			oXyChart.Legend.Alignment = Alignment.BottomCenter;
			oXyChart.Legend.Direction = Direction.Horizontal;
			oXyChart.Legend.Placement = Placement.Outside;
			oXyChart.Legend.ChartLegendItemVisualStyles.Default.TextColor = Color.Black;
			oXyChart.ChartCrosshair.Visible = true;
			oXyChart.ChartCrosshair.ShowCrosshairLabels = true;
			oXyChart.ChartCrosshair.CrosshairLabelMode = CrosshairLabelMode.OnSeries;
			oXyChart.ChartCrosshair.CrosshairVisualStyle.BorderColor = Color.Black;
			oXyChart.ChartCrosshair.CrosshairVisualStyle.Background.Color1 = Color.White;
			oXyChart.ChartCrosshair.CrosshairVisualStyle.TextColor = Color.Black;
			oXyChart.ChartCrosshair.CrosshairVisualStyle.Font = moFontTahomaBold;
			oXyChart.ChartVisualStyle.BorderThickness.All = 0;
			oXyChart.AxisX.Visible = false;
			oXyChart.AxisX.MajorGridLines.Visible = false;
			oXyChart.AxisX.MinorGridLines.Visible = false;
			oXyChart.AxisY.MajorGridLines.Visible = false;
			oXyChart.AxisY.MinorGridLines.Visible = false;
			oXyChart.AxisY.AxisAlignment = AxisAlignment.Near;
			// Configure main chart
			Cursor = Cursors.Default;
			CapacityChart.ChartCursor = Cursors.Default;
			CapacityChart.UseWaitCursor = false;
			// Create chart title
			var loTitle = new ChartTitle();
			loTitle.ChartTitleVisualStyle.Alignment = Alignment.TopLeft;
			loTitle.ChartTitleVisualStyle.TextColor = Color.Black;
			loTitle.ChartTitleVisualStyle.Font = new Font("Tahoma", 12, FontStyle.Regular);
			// Add chart title to chart control
			CapacityChart.ChartPanel.VScrollBarVisible = false;
			CapacityChart.ChartPanel.HScrollBarVisible = false;
			CapacityChart.ChartPanel.EnsureVisible(true);
			CapacityChart.ChartPanel.Titles.Add(loTitle);
			// Add chart to chart panel of ChartControl
			CapacityChart.ChartPanel.ChartContainers.Add(oXyChart);
		}

		/// <summary>
		/// Returns a tree node with three extra styled cells; BuildAdvTreeFromDataset addresses
		/// them as Cells[1] to Cells[3], and the second one, right-aligned without word wrap, holds
		/// the predicted effort at Cells[2].
		/// </summary>
		private AdvTree.Node GetEmptyAdvNode()
		{
			Logging.TraceEnterMethods(this);
			var oNode = new AdvTree.Node();
			var oCell0 = new AdvTree.Cell {StyleNormal = new ElementStyle()};
			oCell0.StyleNormal.WordWrap = true;
			oNode.Cells.Add(oCell0);
			var oCell1 = new AdvTree.Cell {StyleNormal = new ElementStyle()};
			oCell1.StyleNormal.WordWrap = false;
			oCell1.StyleNormal.TextAlignment = eStyleTextAlignment.Far;
			oNode.Cells.Add(oCell1);
			var oCell2 = new AdvTree.Cell {StyleNormal = new ElementStyle()};
			oCell2.StyleNormal.WordWrap = true;
			oNode.Cells.Add(oCell2);
			Logging.TraceLeaveMethods(this);
			return oNode;
		}

		/// <summary>
		/// Rebuilds the permission tree from moPermissionSeries: each action's target path becomes
		/// a chain of container nodes under one root, and the action's variable becomes a leaf
		/// carrying its predicted effort and the users and groups permitted to edit it. Throws
		/// after logging when moPermissionSeries is null. Permission counts are added onto what
		/// mDictUserAndGroupsPermissionCounter already holds.
		/// </summary>
		private void BuildAdvTreeFromDataset(AdvTree.AdvTree poAdvTree)
		{
			Logging.TraceEnterMethods(this);
			if (moPermissionSeries != null)
			{
				poAdvTree.BeginUpdate();
				poAdvTree.Nodes.Clear();
				poAdvTree.ImageList = moAMEngine.AppHandler.IconHandler.get_ImageList();
#region Constructing the tree
				var oRootAdvNode = GetEmptyAdvNode();
				oRootAdvNode.Text = LanguageHandler.AllText.Labels.T_RootElement;
				oRootAdvNode.ImageKey = "root";
				poAdvTree.Nodes.Add(oRootAdvNode);
				// The action index is used to read moPredictedEffortSeries, so both series must
				// list their actions in the same order.
				var loActionIndex = -1;
				foreach (var oCurrAction in moPermissionSeries.Actions)
				{
					AdvTree.Node oCurrAdvNode = null;
					AdvTree.Node oTargetContainer = null;
					var lsPart = "";
					var noParts = 0;
					string lsContainerPath = oCurrAction.ActionTargetPath;
					loActionIndex++;
					// Each segment before a "|" is one container level: "A|B|C" walks or creates
					// root > A > B, and the remaining "C" is handled after the loop as the final
					// container.
					while (lsContainerPath.IndexOf("|") > -1)
					{
						noParts++;
						if (noParts == 1)
						{
							oCurrAdvNode = oRootAdvNode;
						}
						lsPart = lsContainerPath.Substring(0, lsContainerPath.IndexOf("|"));
						lsContainerPath = lsContainerPath.Substring(lsContainerPath.IndexOf("|") + 1);
						// An existing container with the same text is reused, so actions that
						// share a path prefix share nodes; a new container is tagged with the full
						// path of the action that created it.
						oTargetContainer = FindNodeByTextExact(poAdvTree, oCurrAdvNode, lsPart);
						if (oTargetContainer == null)
						{
							oTargetContainer = GetEmptyAdvNode();
							oTargetContainer.Text = lsPart;
							oTargetContainer.Tag = oCurrAction.ActionTargetPath;
							oTargetContainer.ImageKey = "data_group";
							oTargetContainer.Style = moTreeNodeStyleBold;
							oTargetContainer.Cells[1].StyleNormal.Font = moFontMSssRegular;
							oTargetContainer.Cells[2].StyleNormal.Font = moFontMSssRegular;
							oTargetContainer.Cells[3].StyleNormal.Font = moFontMSssRegular;
							oCurrAdvNode.Nodes.Add(oTargetContainer);
							oCurrAdvNode = oTargetContainer;
						}
						else
						{
							oCurrAdvNode = oTargetContainer;
						}
					}
					// A path without "|" puts its container directly under the root.
					if (noParts == 0)
					{
						oCurrAdvNode = oRootAdvNode;
					}
					oTargetContainer = FindNodeByTextExact(poAdvTree, oCurrAdvNode, lsContainerPath);
					if (oTargetContainer == null)
					{
						oTargetContainer = GetEmptyAdvNode();
						oTargetContainer.Text = lsContainerPath;
						oTargetContainer.Style = moTreeNodeStyleBold;
						oTargetContainer.Tag = oCurrAction.ActionTargetPath;
						oTargetContainer.ImageKey = "data_group";
						oTargetContainer.Cells[1].StyleNormal.Font = moFontMSssRegular;
						oTargetContainer.Cells[2].StyleNormal.Font = moFontMSssRegular;
						oTargetContainer.Cells[3].StyleNormal.Font = moFontMSssRegular;
						oCurrAdvNode.Nodes.Add(oTargetContainer);
					}
					// The cast expects the item of the matching effort action to be a
					// BaseClassVariableItem; its predicted hours, rounded to two decimals, are
					// shown in the effort cell.
					var loMCV = (BaseClassVariableItem) moPredictedEffortSeries.Actions[loActionIndex].Item;
					// Then we can add element to data group
					var oAdvVariableElement = GetEmptyAdvNode();
					oAdvVariableElement.Text = oCurrAction.Item.Name;
					oAdvVariableElement.Tag = oCurrAction;
					oAdvVariableElement.ImageKey = "variable";
					var oEffortCell = oAdvVariableElement.Cells[2];
					oEffortCell.Tag = moPredictedEffortSeries.Actions[loActionIndex];
					var ldPredictedEffort = Math.Round(loMCV.PredictedEffortHours, 2);
					oEffortCell.Text = ldPredictedEffort.ToString();
					// Without a planning licence the effort column of advPermissionsTree is
					// hidden.
					if (!moFrmMain.PlanningIsLicensed)
					{
						advPermissionsTree.Columns[2].Visible = false;
					}
					var loUargList = new List<string>();
					var loULinkedList = new List<Guid>();
					// Сначала считаем явные разрешения
					foreach (var loPM in oCurrAction.Item.Permissions.ToList())
					{
						try
						{
							// Explicit user permissions are counted only for IDs already present
							// in the counter; each such user is remembered so group membership
							// cannot count it again for this variable.
							if (loPM is EditVariablePermission loEVPM && loPM.LegitimationType == LegitimationTypes.ByUser
							                                          && mDictUserAndGroupsPermissionCounter.ContainsKey(
								                                          loEVPM.LegitimatedID))
							{
								mDictUserAndGroupsPermissionCounter[loEVPM.LegitimatedID] += 1;
								loULinkedList.Add(loEVPM.LegitimatedID);
								loUargList.Add(mDictUsers[loEVPM.LegitimatedID].Name);
							}
						}
						catch (KeyNotFoundException)
						{
							// A permission whose user or group ID is not found in the lookup
							// dictionaries is removed from the item; the loop runs over a copy, so
							// removal does not disturb it.
							oCurrAction.Item.Permissions.Remove(loPM);
						}
					}
					// Теперь считаем разрешения из групп
					foreach (var loPM in oCurrAction.Item.Permissions.ToList())
					{
						try
						{
							// Group permissions count once for the group itself, if the group is
							// tracked, and once for each of its members not yet counted for this
							// variable.
							if (loPM is EditVariablePermission loEVPM && loPM.LegitimationType == LegitimationTypes.ByUsergroup)
							{
								if (mDictUserAndGroupsPermissionCounter.ContainsKey(loEVPM.LegitimatedID))
								{ // Считаем, не совпадает ли группа с одним из явных разрешений
									mDictUserAndGroupsPermissionCounter[loEVPM.LegitimatedID] += 1;
									loUargList.Add(mDictUsergroups[loEVPM.LegitimatedID].Name);
								}
								// Reading a group ID that is not in mDictUsergroupUser raises
								// KeyNotFoundException, so that permission is removed as well.
								foreach (var loUID in mDictUsergroupUser[loEVPM.LegitimatedID])
								{
									// A user reached both explicitly and through a group, or
									// through two groups, still counts only once per variable.
									if (!loULinkedList.Contains(loUID))
									{ // Считаем только те, которые не совпадают ни с группами, ни с явными разрешениями
										if (mDictUserAndGroupsPermissionCounter.ContainsKey(loUID))
										{
											mDictUserAndGroupsPermissionCounter[loUID] += 1;
											loULinkedList.Add(loUID);
										}
									}
								}
							}
						}
						catch (KeyNotFoundException)
						{
							oCurrAction.Item.Permissions.Remove(loPM);
						}
					}
					oTargetContainer.Nodes.Add(oAdvVariableElement);
					// The collected user and group names are written into the leaf's permission
					// column.
					FillUsersAndGroupsPermissionCol(oAdvVariableElement, loUargList, ePermissionsColSource.INITPERMISSIONS);
				}
				// After all leaves exist, unassigned-variable counts and effort totals are worked
				// out recursively from the root.
				SetVarUnassignedCountRec(oRootAdvNode);
				SetPredictedEffort(oRootAdvNode, true);
				poAdvTree.Nodes[0].Expand();
				// The root is always expanded; when it has only one child container, that child is
				// expanded as well.
				if (poAdvTree.Nodes[0].Nodes.Count == 1)
				{
					poAdvTree.Nodes[0].Nodes[0].Expand();
				}
				poAdvTree.EndUpdate(true);
#endregion
			}
			else
			{
				// A missing permission series is logged and then raised as an exception, so the
				// tree is not built.
				var lsErrMsg = LanguageHandler.AllText.Messages.Informations.T_ErrGetPermissionSet;
				moLogger.Error("BuildAdvTreeFromDataset: {0}", lsErrMsg);
				throw new Exception(string.Format("BuildAdvTreeFromDataset: {0}", lsErrMsg));
			}
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Refreshes the users-and-groups list: the permission count in column 1 and, with a
		/// planning licence, the free capacity in column 2, the planned effort in column 3 and a
		/// status value in the Tag of column 4. The licensed part rebuilds the selection and the
		/// chart first, because the overlap totals used below come from ReBuildPlanAndChart.
		/// </summary>
		private void UpdateUserCounter(Boolean pbRebuildPlan)
		{
			Logging.TraceEnterMethods(this);
			Cursor.Current = Cursors.WaitCursor;
			if (moFrmMain.PlanningIsLicensed)
			{
				moSelectedUsersAndGroups = new List<object>();
				foreach (ListViewItem crt in lvUsersAndGroups.Items)
				{
					object loItemKey = crt.Tag;
					var loUR = loItemKey as UsersRecord;
					if (loUR != null)
					{
						// Each user's assessment record takes its current-assessment effort before
						// the plan is rebuilt.
						var loAR = moAURL.Find(f => f.idUser == loUR.ID);
						if (loAR != null)
						{
							loAR.PredictedEffort = mDictUsersTotalEffortCA[loAR.idUser];
						}
					}
					if (crt.Selected)
					{
						// Selected users are always included; a selected group is included only
						// when effort is assigned to the group itself.
						if ((crt.Tag is UsersRecord) ||
						    (crt.Tag is UsergroupsRecord && mDictUserGroupsTotalEffortCA[((Record) crt.Tag).ID] > 0))
						{
							moSelectedUsersAndGroups.Add(crt.Tag);
						}
					}
				}
				moLogger.Debug("UpdateUsercounter: Before ReBuildPlanAndChart");
				ReBuildPlanAndChart(pbRebuildPlan);
				moLogger.Debug("UpdateUsercounter: After ReBuildPlanAndChart");
			}
			AssessmentUser loAssessUser = null;
			foreach (ListViewItem crt in lvUsersAndGroups.Items)
			{
				// Every list item's Tag must be a Record, because its ID is read without a type
				// check.
				var loLvItemID = ((Record) crt.Tag).ID;
				if (mDictUserAndGroupsPermissionCounter.ContainsKey(loLvItemID))
				{
					crt.SubItems[1].Text = mDictUserAndGroupsPermissionCounter[loLvItemID].ToString();
				}
				if (moFrmMain.PlanningIsLicensed)
				{
					Double ldAssUserAvail, ldUGCA;
					ldAssUserAvail = ldUGCA = (Double) 0.0;
					if (mDictUsergroups.ContainsKey(loLvItemID))
					{
						moDictUserGroupsOAEffortCounter[loLvItemID] = 0;
						if (mDictUsergroups[loLvItemID] != null)
						{
							crt.SubItems[2].Text = 0.ToString();
							// A group's planned effort is its own assigned effort plus the overlap
							// effort of each member; its availability is the sum of its members'
							// availability in the current assessment.
							ldUGCA = mDictUserGroupsTotalEffortCA[loLvItemID];
							foreach (var loURid in mDictUsergroupUser[loLvItemID])
							{
								ldUGCA += moDictUsersTotalEffortOA[loURid];
								moDictUserGroupsOAEffortCounter[loLvItemID] += moDictUsersTotalEffortOA[loURid];
								loAssessUser = moAssessmentPlan.CurrentAssessment.Users.Find(f => f.UserID == loURid);
								if (loAssessUser != null)
								{
									ldAssUserAvail += loAssessUser.TotalAvailability;
								}
								// While a group is selected, any selected list entry for one of
								// its members is deselected.
								if (crt.Selected)
								{
									foreach (ListViewItem loSel in lvUsersAndGroups.SelectedItems)
									{
										if (((Record) loSel.Tag).ID == loURid)
										{
											loSel.Selected = false;
											break;
										}
									}
								}
							}
							crt.SubItems[2].Text = 0.ToString();
							// Column 2 stays 0 without availability; it shows only the total when
							// the group has no effort of its own or the planned effort rounds
							// away, and otherwise shows the free part, e.g. 40 available and 12.5
							// planned gives "27.5 von 40".
							if (ldAssUserAvail > 0)
							{
								if (mDictUserGroupsTotalEffortCA[loLvItemID] == 0) // => keine geplanten Usergroup-Restriktionen
								{
									crt.SubItems[2].Text = Math.Round(ldAssUserAvail, 2).ToString();
								}
								else if (Math.Round(ldAssUserAvail - ldUGCA, 2) == Math.Round(ldAssUserAvail, 2))
								{
									crt.SubItems[2].Text = Math.Round(ldAssUserAvail, 2).ToString();
								}
								else
								{
									crt.SubItems[2].Text = $@"{Math.Round(ldAssUserAvail - ldUGCA, 2)} von {Math.Round(ldAssUserAvail, 2)}";
								}
							}
							if (mDictUserGroupsTotalEffortCA[loLvItemID] > 0)
							{
								crt.SubItems[3].Text = Math.Round(ldUGCA, 2).ToString();
							}
							else
							{
								crt.SubItems[3].Text = 0.ToString();
							}
						}
						// The Tag of column 4 encodes the ratio case: 0/0 gives NaN and stores -2
						// here, since availability is 0.
						if (double.IsNaN(Math.Round(ldUGCA/ldAssUserAvail)))
						{ // keine Ziele in der Verteilung verfügbar => gesamter Aufwand wurde verteilt
							crt.SubItems[4].Tag = ldAssUserAvail > 0 ? 0 : -2;
						}
						else if (double.IsInfinity(Math.Round(ldUGCA/ldAssUserAvail)))
						{
							// Effort with zero availability gives infinity and stores -1; a group
							// without effort of its own stores -2; otherwise the availability
							// itself is stored.
							crt.SubItems[4].Tag = ldUGCA > 0 ? -1 : -2;
						}
						else if (mDictUserGroupsTotalEffortCA[loLvItemID] == 0)
						{
							crt.SubItems[4].Tag = -2;
						}
						else
						{
							crt.SubItems[4].Tag = ldAssUserAvail;
						}
					}
					// An item whose ID matches a user in the current assessment gets user values,
					// with planned effort as current-assessment plus overlap effort.
					loAssessUser = moAssessmentPlan.CurrentAssessment.Users
						.Find(f => f.UserID == loLvItemID);
					if (loAssessUser != null)
					{
						var ldPlannedEffort = mDictUsersTotalEffortCA[loLvItemID] + moDictUsersTotalEffortOA[loLvItemID];
						crt.SubItems[3].Text = Math.Round(ldPlannedEffort, 2).ToString();
						// Zero availability shows 0; otherwise the free part and total are shown
						// as for groups, e.g. 40 and 12.5 gives "27.5 von 40".
						if (loAssessUser.TotalAvailability == 0)
						{
							crt.SubItems[2].Text = 0.ToString();
						}
						else if (Math.Round(loAssessUser.TotalAvailability - ldPlannedEffort, 2) ==
						         Math.Round(loAssessUser.TotalAvailability, 2))
						{
							crt.SubItems[2].Text = Math.Round(loAssessUser.TotalAvailability, 2).ToString();
						}
						else
						{
							crt.SubItems[2].Text =
								$@"{Math.Round(loAssessUser.TotalAvailability - ldPlannedEffort, 2)} von {Math.Round(loAssessUser.TotalAvailability, 2)}";
						}
						// Same status codes as for groups: -2 for 0/0, -1 for effort without
						// availability, and otherwise the user's availability.
						var ldUserCA = mDictUsersTotalEffortCA[loLvItemID] + moDictUsersTotalEffortOA[loLvItemID];
						if (double.IsNaN(Math.Round(ldUserCA/ loAssessUser.TotalAvailability)))
						{ // keine Ziele in der Verteilung verfügbar => gesamter Aufwand wurde verteilt
							crt.SubItems[4].Tag = loAssessUser.TotalAvailability > 0 ? 0 : -2;
						}
						else if (double.IsInfinity(Math.Round(ldUserCA/ loAssessUser.TotalAvailability)))
						{
							crt.SubItems[4].Tag = ldUserCA > 0 ? -1 : -2;
						}
						else
						{
							crt.SubItems[4].Tag = loAssessUser.TotalAvailability;
						}
						// The user's assessment record is updated with the availability and only
						// the current-assessment effort, without the overlap part.
						var loUR = moAURL.Find(f => f.idUser == loLvItemID);
						if (loUR != null)
						{
							loUR.Availability = loAssessUser.TotalAvailability;
							loUR.PredictedEffort = mDictUsersTotalEffortCA[loUR.idUser];
						}
					}
				}
			}
			Cursor.Current = Cursors.Default;
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Returns the first container node whose text equals psText2Find exactly, searching onward
		/// from poStartNode, or null when there is none.
		/// </summary>
		private AdvTree.Node FindNodeByTextExact(AdvTree.AdvTree poAdvTree, AdvTree.Node poStartNode, string psText2Find)
		{
			Logging.TraceEnterMethods(this);
			AdvTree.Node oExactMatchNode = null;
			var oCurrNode = poStartNode;
			do
			{
				// Each search continues from the previous hit; hits are skipped until the text
				// matches exactly, with null treated as empty, and the node's ImageKey is
				// "data_group", so variable and root nodes of the same name are never returned.
				oCurrNode = poAdvTree.FindNodeByText(psText2Find, oCurrNode, false);
				if (oCurrNode == null)
				{
					break;
				}
			} while (((oCurrNode.Text ?? "") != (psText2Find ?? "")) || oCurrNode.ImageKey != "data_group");
			if (oCurrNode != null)
			{
				oExactMatchNode = oCurrNode;
			}
			Logging.TraceLeaveMethods(this);
			return oExactMatchNode;
		}
	}
}
