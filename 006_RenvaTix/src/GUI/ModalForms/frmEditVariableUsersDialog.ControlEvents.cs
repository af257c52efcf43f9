/*
 * Code-behind for a modal dialog where users and groups are matched to items in a permissions
 * tree, with a capacity chart and an assessment date range. Splitter and column widths are saved
 * to and restored from the engine's DynamicSettings. Each setting key is a control's Name, with
 * "_" and the column index appended for columns. Date pickers keep the end date after the start
 * date, and list selections are batched by a short timer before the user counters are recomputed.
 * Permission and predicted-effort series are merged into the shared AssessmentContainer, and the
 * merge results are written as log entries into a zip history file.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using PritaNex;
using RenviVik;
using AMEngine;
using AMEngine.Helper;
using auditDAO.Records;
using AuditData.Merge;
using AuditData.Merge.Series;
using DevComponents.DotNetBar.Charts;
using DevComponents.DotNetBar.SuperGrid;
using ICSharpCode.SharpZipLib.Zip;
using BaseSeries = AuditData.Merge.Series.BaseSeries;

namespace RenvaTix.GUI.ModalForms
{
	public partial class frmEditVariableUsersDialog : Form
	{
		/// <summary>
		/// Reads the tree width, then each column width, from keys that match those written in
		/// SaveTreeColSizes. For a tree whose Name is X, column 0 is read from "X_0". The index
		/// follows the order in which the columns are enumerated, so reordering the columns would
		/// put stored widths on different columns.
		/// </summary>
		private void RestoreTreeColSizes()
		{
			Logging.TraceEnterMethods(this, "");
			advPermissionsTree.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(advPermissionsTree.Name, advPermissionsTree.Width);
			int liColumnIndex = 0;
			foreach (DevComponents.AdvTree.ColumnHeader column in (CollectionBase)advPermissionsTree.Columns)
			{
				column.Width.Absolute = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(advPermissionsTree.Name + "_" + liColumnIndex, column.Width.Absolute);
				liColumnIndex++;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The value stored under the list view's Name is applied to SplitterDistance, not to the
		/// list's width, and SaveTreeColSizes writes SplitterDistance under that same key. Without
		/// a planning licence, only columns 0 and 1 are restored, and later columns keep the width
		/// they already have.
		/// </summary>
		private void RestoreListViewColSizes()
		{
			Logging.TraceEnterMethods(this, "");
			SplitContainer1.SplitterDistance = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvUsersAndGroups.Name, lvUsersAndGroups.Width);
			int liColumnIndex = 0;
			foreach (System.Windows.Forms.ColumnHeader column in lvUsersAndGroups.Columns)
			{
				if (moFrmMain.PlanningIsLicensed)
				{
					column.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvUsersAndGroups.Name + "_" + liColumnIndex, column.Width);
				}
				else if (liColumnIndex < 2)
				{
					column.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvUsersAndGroups.Name + "_" + liColumnIndex, column.Width);
				}
				liColumnIndex++;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Counterpart to both restore methods: saves the tree, then the splitter and list view
		/// columns, under the same keys they read. Without a planning licence, columns 2 and up are
		/// not written, so widths saved in a licensed session stay stored.
		/// </summary>
		private void SaveTreeColSizes()
		{
			Logging.TraceEnterMethods(this, "");
			moAMEngine.AppHandler.DynamicSettings.SetNumericValue(advPermissionsTree.Name, advPermissionsTree.Width);
			int liColumnIndex = 0;
			foreach (DevComponents.AdvTree.ColumnHeader column in (CollectionBase)advPermissionsTree.Columns)
			{
				moAMEngine.AppHandler.DynamicSettings.SetNumericValue(advPermissionsTree.Name + "_" + liColumnIndex, column.Width.Absolute);
				liColumnIndex++;
			}
			moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvUsersAndGroups.Name, SplitContainer1.SplitterDistance);
			liColumnIndex = 0;
			foreach (System.Windows.Forms.ColumnHeader column2 in lvUsersAndGroups.Columns)
			{
				if (moFrmMain.PlanningIsLicensed)
				{
					moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvUsersAndGroups.Name + "_" + liColumnIndex, column2.Width);
				}
				else if (liColumnIndex < 2)
				{
					moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvUsersAndGroups.Name + "_" + liColumnIndex, column2.Width);
				}
				liColumnIndex++;
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// A double-click assigns the selection and rebuilds the plan. A selection change only
		/// recounts, with pbRebuildPlan false. This is the only handler in this file that passes
		/// pbLogException as true.
		/// </summary>
		private void lvUsersAndGroups_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				AssignUsersAndGroups();
				UpdateUserCounter(pbRebuildPlan: true);
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvUsersAndGroups_MouseDoubleClick: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: true);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Does nothing when no tree node is selected.
		/// </summary>
		private void btnPredictedEffort_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (advPermissionsTree.SelectedNode != null)
				{
					PredictedEffortClicked();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("btnPredictedEffort_Click: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Keeps the end date at least one day after the start date. Example: start moved to the
		/// 10th while end is on the 10th, so end becomes the 11th and MinDate is also set to the
		/// 11th.
		/// </summary>
		private void dtpStart_ValueChanged(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (dtpEnd.Value <= dtpStart.Value)
				{
					// Changing dtpEnd.Value can also raise dtpEnd_ValueChanged while that handler
					// is attached. The explicit AssessmentEndDate assignment covers the time when
					// it is detached during a drop-down.
					dtpEnd.Value = dtpStart.Value.AddDays(1.0);
					AssessmentEndDate = dtpEnd.Value;
				}
				dtpEnd.MinDate = dtpStart.Value.AddDays(1.0);
				AssessmentStartDate = dtpStart.Value;
				SetAssessmentWorkingDays();
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("dtpStart_ValueChanged: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Only copies the new end date and recomputes working days. The ordering check against the
		/// start date is done in dtpStart_ValueChanged.
		/// </summary>
		private void dtpEnd_ValueChanged(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				AssessmentEndDate = dtpEnd.Value;
				SetAssessmentWorkingDays();
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("dtpEnd_ValueChanged: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Opens the resource grid for the current start date. If anything changed there, every
		/// active user is re-read into mDictUsers by ID, so existing entries are replaced and new
		/// ones added. Entries for users no longer returned stay in the dictionary.
		/// </summary>
		private void btnRessourceplanning_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				FrmResourcesGrid frmResourcesGrid = new FrmResourcesGrid();
				frmResourcesGrid.ShowEditDialog(moAMEngine, this, moFrmMain, AssessmentStartDate);
				if (frmResourcesGrid.ValuesChanged)
				{
					foreach (UsersRecord item in moAMEngine.DAOReadActiveUsers())
					{
						mDictUsers[item.ID] = item;
					}
					UpdateUserCounter(pbRebuildPlan: true);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("btnResourceplanning_Click: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Batches selection changes. The first change creates a 200 ms timer, and further changes
		/// while that timer exists do nothing. A burst of changes therefore leads to one recount,
		/// 200 ms after the first change, not after the last.
		/// </summary>
		private void lvUsersAndGroups_SelectedIndexChanged(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				if (lvChangeDelayTimer == null)
				{
					lvChangeDelayTimer = new Timer();
					lvChangeDelayTimer.Tick += lvChangeDelayTimer_Tick;
					lvChangeDelayTimer.Interval = 200;
					lvChangeDelayTimer.Enabled = true;
				}
				Cursor.Current = Cursors.Default;
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvUsersAndGroups_SelectedIndexChanged: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Disposes and nulls the timer, so it fires only once and the next selection change
		/// creates a new one. The recount does not rebuild the plan.
		/// </summary>
		private void lvChangeDelayTimer_Tick(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (lvChangeDelayTimer != null)
				{
					lvChangeDelayTimer.Enabled = false;
					lvChangeDelayTimer.Dispose();
					lvChangeDelayTimer = null;
					UpdateUserCounter(pbRebuildPlan: false);
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvChangeDelayTimer_Tick_Tick: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Detaches ValueChanged while the calendar is open, so browsing dates does not trigger a
		/// recalculation for every change. The handler is attached again only in dtpStart_CloseUp.
		/// </summary>
		private void dtpStart_DropDown(object sender, EventArgs e)
		{
			Logging.TraceLeaveMethods(this, "");
			dtpStart.ValueChanged -= dtpStart_ValueChanged;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Runs the handler once with the final value, then attaches it again.
		/// </summary>
		private void dtpStart_CloseUp(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			dtpStart_ValueChanged(sender, EventArgs.Empty);
			dtpStart.ValueChanged += dtpStart_ValueChanged;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Same pattern as the start picker: ValueChanged stays detached until dtpEnd_CloseUp.
		/// </summary>
		private void dtpEnd_DropDown(object sender, EventArgs e)
		{
			Logging.TraceLeaveMethods(this, "");
			dtpEnd.ValueChanged -= dtpEnd_ValueChanged;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Applies the final end date once, then attaches the handler again.
		/// </summary>
		private void dtpEnd_CloseUp(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			dtpEnd_ValueChanged(sender, EventArgs.Empty);
			dtpEnd.ValueChanged += dtpEnd_ValueChanged;
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Builds the crosshair label text for each series at the crosshair's X value, reading the
		/// first Y value of the point with equal X. If the availability or effort series has no
		/// point at that X, the null result throws and the catch handles it. A label shorter than
		/// the legend text also throws, in Substring.
		/// </summary>
		private void CapacityChart_GetCrosshairLabelItem(object sender, GetCrosshairLabelItemEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				ChartXy chartXy = (ChartXy)((ChartControl)sender).ChartPanel.ChartContainers[0];
				object[] laValues = Enumerable.ElementAtOrDefault(Enumerable.Where(((CustomNamedCollection<ChartSeries>)chartXy.ChartSeries)[moChartSeriesAvailabilities.Name].SeriesPoints, (SeriesPoint f) => f.ValueX.Equals(e.CrosshairPoint.ValueX)), 0).ValueY;
				double ldAvailability = Convert.ToDouble(laValues[0]);
				laValues = Enumerable.ElementAtOrDefault(Enumerable.Where(((CustomNamedCollection<ChartSeries>)chartXy.ChartSeries)[moChartSeriesEfforts.Name].SeriesPoints, (SeriesPoint f) => f.ValueX.Equals(e.CrosshairPoint.ValueX)), 0).ValueY;
				double ldEffort = Convert.ToDouble(laValues[0]);
				double ldOverlappingEffort = 0.0;
				// The overlapping series is optional. When it or its point is missing, the overlap
				// stays 0.
				if (((CustomNamedCollection<ChartSeries>)chartXy.ChartSeries)[moChartSeriesOverlappingEfforts.Name] != null)
				{
					if (Enumerable.ElementAtOrDefault(Enumerable.Where(((CustomNamedCollection<ChartSeries>)chartXy.ChartSeries)[moChartSeriesOverlappingEfforts.Name].SeriesPoints, (SeriesPoint f) => f.ValueX.Equals(e.CrosshairPoint.ValueX)), 0) != null)
					{
						laValues = Enumerable.ElementAtOrDefault(Enumerable.Where(((CustomNamedCollection<ChartSeries>)chartXy.ChartSeries)[moChartSeriesOverlappingEfforts.Name].SeriesPoints, (SeriesPoint f) => f.ValueX.Equals(e.CrosshairPoint.ValueX)), 0).ValueY;
						ldOverlappingEffort = Convert.ToDouble(laValues[0]);
					}
				}
				// The effort series value includes the overlap, so the overlap is removed from it.
				// Example: availability 8, effort 5, overlap 2 gives effort 3.
				ldEffort -= ldOverlappingEffort;
				double ldTotalAvailability = ldAvailability;
				// Free capacity is total minus all booked effort. In the example, 8 - (3 + 2) = 3.
				ldAvailability -= ldEffort + ldOverlappingEffort;
				string lsLegendText = "";
				foreach (ChartSeries loSeries in chartXy.ChartSeries)
				{
					lsLegendText = loSeries.LegendText;
					// Each series' label is recognised by its text starting with that series'
					// legend text. Null names compare as empty strings.
					if ((loSeries.Name ?? "") == (moChartSeriesAvailabilities.Name ?? ""))
					{
						if ((e.Text.Substring(0, lsLegendText.Length) ?? "") != (lsLegendText ?? ""))
						{
							continue;
						}
						lsLegendText += ": ";
						// With nothing booked, only the total is shown. Otherwise the text shows
						// free and total capacity, e.g. "…: 3 von 8".
						if (ldAvailability == ldTotalAvailability)
						{
							e.Text = $"{lsLegendText}{Math.Round(ldAvailability, 2)}";
						}
						else
						{
							e.Text = $"{lsLegendText}{Math.Round(ldAvailability, 2)} von {Math.Round(ldTotalAvailability, 2)}";
						}
						break;
					}
					if ((loSeries.Name ?? "") == (moChartSeriesEfforts.Name ?? ""))
					{
						if ((e.Text.Substring(0, lsLegendText.Length) ?? "") != (lsLegendText ?? ""))
						{
							continue;
						}
						e.Text = $"{lsLegendText}: {Math.Round(ldEffort, 2)}";
						break;
					}
					if ((loSeries.Name ?? "") == (moChartSeriesOverlappingEfforts.Name ?? "") && (e.Text.Substring(0, lsLegendText.Length) ?? "") == (lsLegendText ?? ""))
					{
						e.Text = $"{lsLegendText}: {Math.Round(ldOverlappingEffort, 2)}";
						break;
					}
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("CapacityChart_GetCrosshairLabelItem: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Sizes the last list column to fill the rest of Panel1. The loop sums every column except
		/// the last. Example: panel 500 and other columns 120 and 80 give 500 - 200 - 10 = 290.
		/// </summary>
		private void SplitContainer1_SplitterMoved(object sender, SplitterEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				int liOtherColumnsWidth = 0;
				if (lvUsersAndGroups.Columns.Count > 0)
				{
					for (int i = 0; i <= lvUsersAndGroups.Columns.Count - 2; i++)
					{
						liOtherColumnsWidth += lvUsersAndGroups.Columns[i].Width;
					}
					lvUsersAndGroups.Columns[lvUsersAndGroups.Columns.Count - 1].Width = ((Control)SplitContainer1.Panel1).Width - liOtherColumnsWidth - 10;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("SplitContainer1_SplitterMoved: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Resets the form only after the user confirms with Yes.
		/// </summary>
		private void btnReset_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (moFrmMain.YesNoMsg(this, "Möchten Sie die Formulardaten wirklich zurücksetzen?") == DialogResult.Yes)
				{
					ResetDialog();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("btnReset_Click: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		private void cmiRemoveFromTree_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (advPermissionsTree.SelectedNode != null)
				{
					RemoveFromTreeClicked();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("cmiRemoveFromTree_Click: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Collects the AssessmentsRecord stored in each row's Tag, skipping rows with a null Tag
		/// and the record whose ID equals poID2Exclude. Passing an ID that no row has keeps every
		/// tagged row. A Tag of another type makes the cast throw.
		/// </summary>
		private List<AssessmentsRecord> GetAssessmentRecordsFromGrid(SuperGridControl poSGCtrl, Guid poID2Exclude)
		{
			Logging.TraceEnterMethods(this, "");
			List<AssessmentsRecord> list = new List<AssessmentsRecord>();
			foreach (GridRow row in poSGCtrl.PrimaryGrid.Rows)
			{
				if (row.Tag != null)
				{
					AssessmentsRecord assessmentsRecord = (AssessmentsRecord)row.Tag;
					if (assessmentsRecord.ID != poID2Exclude)
					{
						list.Add(assessmentsRecord);
					}
				}
			}
			Logging.TraceLeaveMethods(this, "");
			return list;
		}

		/// <summary>
		/// Returns the state stored in the database info. When it is null or whitespace, the user
		/// is asked to pick one and the choice is written back. If that dialog is not confirmed, ""
		/// is returned and nothing is written.
		/// </summary>
		private string SelectState()
		{
			Logging.TraceEnterMethods(this, "");
			string state = "";
			DatabaseInfoRecord databaseInfoRecord = moAMEngine.DAOReadDatabaseInfo();
			if (string.IsNullOrWhiteSpace(databaseInfoRecord.State))
			{
				frmSelectState frmSelectState = new frmSelectState
				{
					DBInfoRecord = databaseInfoRecord
				};
				if (frmSelectState.ShowDialog(moFrmParent, moFrmMain, moAMEngine) == DialogResult.OK)
				{
					moAMEngine.DAOUpdateDatabaseinfo(frmSelectState.DBInfoRecord);
					state = frmSelectState.DBInfoRecord.State;
				}
			}
			else
			{
				state = databaseInfoRecord.State;
			}
			Logging.TraceLeaveMethods(this, "");
			return state;
		}

		/// <summary>
		/// Builds two new series from the container's template record and class tree, after
		/// advancing the progress display. The list holds the permissions series first and the
		/// predicted-effort series second.
		/// </summary>
		private List<BaseSeries> GetPermsAndEffortsFromContainer()
		{
			Logging.TraceEnterMethods(this, "");
			PritaNex.Handler.NextProgressStep("Daten werden geladen...");
			PermissionsSeries permissionsSeries = new PermissionsSeries
			{
				Name = "ContainerPermissions"
			};
			permissionsSeries.FillAll(AssessmentContainer.TemplateRecord, AssessmentContainer.ClasstreeHandler);
			moLogger.Debug("GetPermsAndEffortsFromContainer: PermissionSeries.Actions.Count: {0}", permissionsSeries.Actions.Count.ToString());
			PredictedEffortSeries predictedEffortSeries = new PredictedEffortSeries
			{
				Name = "ContainerPredictionEfforts"
			};
			predictedEffortSeries.FillAll(AssessmentContainer.TemplateRecord, AssessmentContainer.ClasstreeHandler);
			moLogger.Info("GetPermsAndEffortsFromContainer: PredictionEffortSeries.Actions.Count: {0}", predictedEffortSeries.Actions.Count.ToString());
			Logging.TraceLeaveMethods(this, "");
			return new List<BaseSeries>
			{
				permissionsSeries,
				predictedEffortSeries
			};
		}

		/// <summary>
		/// Sets the container's assessment record first, so the clean-up, merges and counters below
		/// all work against moAR. IDs that no longer exist are removed before merging. Permission
		/// counters are computed only after both merges.
		/// </summary>
		private void ApplyPermsAndEffortsToContainer()
		{
			Logging.TraceEnterMethods(this, "");
			AssessmentContainer.AssessmentRecord = moAR;
			ContainerFunctions.HistoryWriter.RemoveNonExistingLegitimatedIDs(moPermissionSeries, AssessmentContainer);
			MergeResult permissionMergeResult = moPermissionSeries.Merge(AssessmentContainer.ClasstreeHandler, moAMEngine.CurrentWinUser, 0);
			int psMergeOptions = 2;
			// The predicted efforts are merged with options 2 | 1 = 3, and the permissions with 0.
			MergeResult peMergeResult = moPredictedEffortSeries.Merge(AssessmentContainer.ClasstreeHandler, moAMEngine.CurrentWinUser, psMergeOptions | 1);
			ContainerFunctions.Calculations.PermissionCounters(AssessmentContainer, moPermissionSeries,moAR, moAMEngine, moAURL);
			// The history zip is created only when missing; an existing file is opened, not
			// recreated. For each merge, a merge log entry and a CSV entry are written to it.
			if (!File.Exists(FQLocalHistoryFileWC))
			{
				dorvitec.SharpZip.CreateFile(FQLocalHistoryFileWC, true, "", UseZip64.On);
			}
			using (ZipFile zipFile = dorvitec.SharpZip.LoadFile(FQLocalHistoryFileWC, "", UseZip64.On))
			{
				ContainerFunctions.HistoryWriter.Merge.WritePermissionsLog(zipFile, permissionMergeResult, "auditManager.Berechtigungen anwenden", moAMEngine.CurrentWinUser);
				ContainerFunctions.HistoryWriter.CSV.WritePermissionsLog(zipFile, permissionMergeResult);
				ContainerFunctions.HistoryWriter.Merge.WritePredictedEffortsLog(zipFile, peMergeResult, "auditManager.Berechtigungen anwenden", moAMEngine.CurrentWinUser);
				ContainerFunctions.HistoryWriter.CSV.WritePredictedEffortsLog(zipFile, peMergeResult);
				zipFile.Close();
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Without a planning licence, columns 2 to 4 cannot be resized by dragging. These are
		/// AVAILABILITY, ASSIGNEDEFFORT and WORKLOAD in eListviewColNumbers.
		/// </summary>
		private void lvUsersAndGroups_ColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (!moFrmMain.PlanningIsLicensed && e.ColumnIndex >= 2 && e.ColumnIndex <= 4)
				{
					e.Cancel = true;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvUsersAndGroups_ColumnWidthChanging: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// If one of those columns gets a width some other way, it is forced back to zero to keep
		/// it hidden.
		/// </summary>
		private void lvUsersAndGroups_ColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				// Setting Width raises this event again. The Width > 0 check ends that second pass
				// without another change.
				if (!moFrmMain.PlanningIsLicensed && e.ColumnIndex >= 2 && e.ColumnIndex <= 4 && lvUsersAndGroups.Columns[e.ColumnIndex].Width > 0)
				{
					lvUsersAndGroups.Columns[e.ColumnIndex].Width = 0;
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvUsersAndGroups_ColumnWidthChanging: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The filter is applied when Return is pressed, not on every keystroke.
		/// </summary>
		private void txtTreeFilter_KeyUp(object sender, KeyEventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				if (e.KeyCode == Keys.Return)
				{
					FilterTree();
				}
			}
			catch (Exception exception)
			{
				moLogger.Error<Exception>("lvUsersAndGroups_ApplyTreeFilter: {0}", exception);
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// The selected mode is kept in btnFilterMode.Tag as a FilterMode, together with a matching
		/// label and icon, and the filter is applied again at once.
		/// </summary>
		private void biUserFilter_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				btnFilterMode.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_User;
				btnFilterMode.Tag = FilterMode.UserName;
				btnFilterMode.Image = moAMEngine.AppHandler.IconHandler.GetImage("user");
				FilterTree();
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
			Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// Switches the filter to group names and applies it again.
		/// </summary>
		private void biGroupFilter_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				btnFilterMode.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Topics;
				btnFilterMode.Tag = FilterMode.GroupName;
				btnFilterMode.Image = moAMEngine.AppHandler.IconHandler.GetImage("data_group");
				FilterTree();
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
		}

		/// <summary>
		/// Switches the filter to variable text and applies it again.
		/// </summary>
		private void biVariableFilter_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				btnFilterMode.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Questions;
				btnFilterMode.Tag = FilterMode.VarText;
				btnFilterMode.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable");
				FilterTree();
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
		}

		/// <summary>
		/// Applies the filter again with the current text and mode.
		/// </summary>
		private void btnMode_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				FilterTree();
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
		}

		/// <summary>
		/// Clears the filter text, then applies the filter again with it empty.
		/// </summary>
		private void btnRemoveFilter_Click(object sender, EventArgs e)
		{
			Logging.TraceEnterMethods(this, "");
			try
			{
				txtTreeFilter.Text = "";
				FilterTree();
			}
			catch (Exception exception)
			{
				moFrmMain.HandleException(this, exception, pbLogException: false);
			}
		}

		/// <summary>
		/// Filter modes, stored in btnFilterMode.Tag by the filter menu handlers.
		/// </summary>
		private enum FilterMode
		{
			UserName = 0,
			VarText = 1,
			GroupName = 2
		}

		/// <summary>
		/// List view column indexes. Column 0 has no member, and members 2 to 4 are the columns
		/// hidden without a planning licence.
		/// </summary>
		private enum eListviewColNumbers
		{
			VARIABLECOUNT = 1,
			AVAILABILITY = 2,
			ASSIGNEDEFFORT = 3,
			WORKLOAD = 4,
			ALLOVEREFFORT = 5
		}

		private enum ePermissionsColSource
		{
			INITPERMISSIONS = 1,
			APPLYPERMISSIONS = 2,
			REMOVEPERMISSIONS = 3
		}

		/// <summary>
		/// Tree column indexes, numbered from 1.
		/// </summary>
		private enum eTreeColNumbers
		{
			PERMISSIONUSERSANDGROUPS = 1,
			PREDICTEDEFFORTS = 2,
			UNASSIGNEDPERMISSIONS = 3
		}
	}
}
