/*
 * Keeps the main form's ribbon buttons, its cross-container selection and its assessments
 * auto-refresh timer in step with where the user focuses or clicks. Each focus, mouse-up and
 * selection handler stops the refresh timer, updates button states or moActiveContainerView, calls
 * ChangePGStart(200), and restarts the timer in its finally block, so each interaction restarts
 * the refresh countdown. Mouse-up handlers clear the selection in every other grid and tree, so
 * only the clicked container keeps one. Assessment rows can be hidden by record state or by free
 * text, and the calendar control is updated to match. The flag
 * mbSgAssessmentsSupressSelectionChanged is set by HideAssessmentRecordType and consumed by
 * sgAssessments_SelectionChanged.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Security.Principal;
using System.Drawing.Imaging;
using System.Resources;
using RenviVik;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.Controls;
using DevComponents.AdvTree;
using DevComponents.DotNetBar.Rendering;
using DevComponents.DotNetBar.SuperGrid.Style;
using AMEngine;
using CefSharp.WinForms;
using CefSharp;
using AMRecords = auditDAO.Records;

namespace RenvaTix
{
  public
    partial class frmMain : DevComponents.DotNetBar.Office2007RibbonForm
  {
    #region Private Functions

    /// <summary>
    /// Hides every assessment row whose record State equals the given state, then moves the active
    /// and selected row to the first visible row if hiding took the active row away or emptied the
    /// selection, and finally refreshes the calendar. Every row's Tag must be an AssessmentsRecord,
    /// or the casts throw. Rows that are already hidden stay hidden, because this method never sets
    /// Visible to true. With an empty grid nothing happens, not even the calendar refresh.
    /// </summary>
    private void HideAssessmentRecordType(AMRecords.AssessmentsRecord.AssessmentState piAssessmentState)
    {
      Logging.TraceEnterMethods(this, "");

      GridPanel poParentGridPanel = sgAssessments.PrimaryGrid;
      
      if (poParentGridPanel.Rows.Count > 0)
      {
        // Captures whether anything was selected before hiding, so the check after the loop can
        // tell that the selection became empty.
        bool pbPrevActionIsHiding = poParentGridPanel.SelectedRowCount > 0;

        // The Tag of the active row is read just below, so an active row is forced onto the first
        // row when none exists.
        if (poParentGridPanel.ActiveRow == null)
        {
          poParentGridPanel.SetActiveRow(poParentGridPanel.Rows[0] as GridRow);
        }

        // True only when the active row itself is about to be hidden and the assessments grid is
        // the active container. For example, if the active row is in the given state but the
        // subjects tree has focus, the value is false and the selection is left alone.
        bool pbSupressSelectionChanged = (((AMRecords.AssessmentsRecord)(poParentGridPanel.ActiveRow).Tag).State == piAssessmentState) && (moActiveContainerView == dciAssessments);

        // The flag is set to the local value. sgAssessments_SelectionChanged resets the flag on the
        // first event it sees and skips that event's work, so only the case where the active row is
        // hidden swallows the next selection change.
        mbSgAssessmentsSupressSelectionChanged = pbSupressSelectionChanged;

        if (pbSupressSelectionChanged)
        {
          // Clears the selection only in the case where the active row will be hidden, which is
          // also the only case where the flag above is set.
          sgAssessments.PrimaryGrid.ClearSelectedRows();
        }

        foreach (GridRow poGridRow in poParentGridPanel.Rows)
        {
          if (((AMRecords.AssessmentsRecord)(poGridRow.Tag)).State == piAssessmentState)
          {
            poGridRow.Visible = false;
          }
        }

        // Reselects in two cases: the active row was hidden, or a selection existed before and
        // SelectedRowCount now reads zero.
        if (pbSupressSelectionChanged || (pbPrevActionIsHiding && (poParentGridPanel.SelectedRowCount == 0)))
        {
          // Scans from index 0, so the lowest visible row wins. If every row is hidden, the loop
          // ends without selecting anything.
          for (int i = 0; i < poParentGridPanel.Rows.Count; i++)
          {
            GridRow poGridRow = (GridRow)poParentGridPanel.Rows[i];

            if (poGridRow.Visible)
            {
              // Scrolls the row into view, makes it active, and then selects exactly that one row
              // (start i, count 1).
              poGridRow.EnsureVisible();
              poParentGridPanel.SetActiveRow(poParentGridPanel.Rows[i] as GridRow);
              poParentGridPanel.SetSelectedRows(i, 1, true);
              break;
            }
          }
        }

        this.moScheduleAssessmentCtl.RefreshOrReloadCalendarEntries(null, null, false, false);
      }

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Shows only the rows whose combined Name, Description, TemplateName, Subject and
    /// TemplateIdentity contain every space-separated word of psName, ignoring case, and mirrors
    /// each row's visibility onto its calendar appointment. Blank or whitespace-only single-word
    /// input shows all rows again. A null psName throws at Split. Example: "math 2021" keeps a row
    /// only if both "math" and "2021" occur somewhere in its text.
    /// </summary>
    public void FilterAssessmentRecordsByTexts(string psName)
    {
      Logging.TraceEnterMethods(this, "");

      string[] poTextFilters = psName.Split(' ');

      // Set to true as soon as any row is filtered by text. The check boxes below use it. With an
      // empty grid it stays false even if text was given.
      bool pbFiltersOr = false;

      foreach (GridRow poGridRow in sgAssessments.PrimaryGrid.Rows)
      {
        AMRecords.AssessmentsRecord poAssessment = (AMRecords.AssessmentsRecord)poGridRow.Tag;

        // String.Split always returns at least one element, so reading index 0 is safe. The
        // condition does not depend on the row, so every row takes the same branch.
        if((poTextFilters.Length == 1) & string.IsNullOrWhiteSpace(poTextFilters[0]) )
        {
          poGridRow.Visible = true;
          this.moScheduleAssessmentCtl.HideShowAppointmentByFilter(poAssessment,true);
        }

        else
        {
          pbFiltersOr = true;

          // The fields are joined with spaces. Because filter words come from splitting on spaces
          // and never contain one, a word cannot match across two fields.
          string psText = poAssessment.Name + " " + poAssessment.Description + " " + poAssessment.TemplateName + " " + poAssessment.Subject + " " + poAssessment.TemplateIdentity;

          // Starts as a hit and is cleared by the first missing word, so all words must match.
          // Blank entries from repeated spaces are skipped and cannot clear it.
          bool pbFilterHit = true; //and behavior

          foreach (string poTextFilter in poTextFilters)
          {
            if (!(string.IsNullOrWhiteSpace(poTextFilter)))
            {
              // Both sides are lower-cased with the current culture before the substring test,
              // which makes the match case-insensitive.
              if (!(psText.ToLower().Contains(poTextFilter.ToLower())))
              {
                pbFilterHit = false;
                break;
              }
            }
          }

          poGridRow.Visible = pbFilterHit;
          this.moScheduleAssessmentCtl.HideShowAppointmentByFilter(poAssessment,pbFilterHit);
        }

      }

      // Called once, after every row's visibility has been updated.
      moGridAssessmentCtl.SelectGridRow();

      // While text filtering is active, the three state check boxes are disabled and forced on,
      // and the matching Show properties are set to true, so the state filters show every state.
      // When the text is cleared, the boxes are enabled again but keep whatever checked state they
      // have.
      chkShowHideActivatedAssessments.Enabled = !pbFiltersOr;

      if (pbFiltersOr)
      {
        chkShowHideActivatedAssessments.Checked = true;
        this.ShowActivatedAssessments = true;
      }

      chkShowHideDeactivatedAssessments.Enabled = !pbFiltersOr;

      if (pbFiltersOr)
      {
        chkShowHideDeactivatedAssessments.Checked = true;
        this.ShowDeactivatedAssessments = true;
      }

      chkShowHideLockedAssessments.Enabled = !pbFiltersOr; 

      if (pbFiltersOr)
      {
        chkShowHideLockedAssessments.Checked = true;
        this.ShowLockedAssessments = true;
      }

      Logging.TraceLeaveMethods(this, "");
    }

    #endregion


    #region Event Handlers

    /// <summary>
    /// Makes sure the subjects tree has a selected node, falling back to the first node, and sets
    /// the subject buttons from that node's Tag. A null Tag allows creating but not editing or
    /// deleting. A SubjectsRecord Tag enables all four buttons. A Tag of any other type leaves the
    /// buttons unchanged. For an empty tree the buttons are untouched, but the tree still becomes
    /// the active container.
    /// </summary>
    private void advSubjectsTree_GotFocus(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (advSubjectsTree.Nodes.Count > 0)
        {
          if (advSubjectsTree.SelectedNode == null)
          {
            // eTreeAction.Code marks the selection as made by code rather than by the user.
            advSubjectsTree.SelectNode(advSubjectsTree.Nodes[0], eTreeAction.Code);
          }

          if (advSubjectsTree.SelectedNode.Tag == null)
          {
            biCreateSubject.Enabled = true;
            biCreateSubjectsGroup.Enabled = true;
            biEditSubjectOrGroup.Enabled = false;
            biDeleteSubjectOrGroup.Enabled = false;
          }

          else if (advSubjectsTree.SelectedNode.Tag.GetType() == typeof(AMRecords.SubjectsRecord))
          {
            biEditSubjectOrGroup.Enabled = true;
            biCreateSubject.Enabled = true;
            biCreateSubjectsGroup.Enabled = true;
            biDeleteSubjectOrGroup.Enabled = true;
          }
        }

        moActiveContainerView = dciSubjects;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("advSubjectsTree_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Clears the selection in the other two trees and in all grids, because
    /// DeselectInactiveTreeNodes is called with true, and then makes subjects the active container.
    /// Errors are logged and shown only once mbGridsAreInitizialised is true; before that they are
    /// swallowed silently.
    /// </summary>
    private void advSubjectsTree_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        DeselectInactiveTreeNodes((DevComponents.AdvTree.AdvTree)sender, true);

        moActiveContainerView = dciSubjects;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        if (mbGridsAreInitizialised)
        {
          moLogger.Error("advSubjectsTree_MouseUp: {0}", poEx);
          this.HandleException(this, poEx, false);
        }
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Unlike the focus handler, a missing selection disables all four subject buttons, including
    /// both create buttons. For a SubjectsRecord, IsSubjectDeleted decides between allowing only
    /// create and allowing everything. This handler does not change moActiveContainerView.
    /// </summary>
    private void advSubjectsTree_SelectionChanged(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (advSubjectsTree.SelectedNode == null)
        {
          biCreateSubject.Enabled = false;
          biCreateSubjectsGroup.Enabled = false;
          biEditSubjectOrGroup.Enabled = false;
          biDeleteSubjectOrGroup.Enabled = false;
        }

        else if (advSubjectsTree.SelectedNode.Tag == null)
        {
          biCreateSubject.Enabled = true;
          biCreateSubjectsGroup.Enabled = true;
          biEditSubjectOrGroup.Enabled = false;
          biDeleteSubjectOrGroup.Enabled = false;
        }

        else if (advSubjectsTree.SelectedNode.Tag.GetType() == typeof(AMRecords.SubjectsRecord))
        {
          AMRecords.SubjectsRecord poSubjectRecord = (AMRecords.SubjectsRecord)advSubjectsTree.SelectedNode.Tag;

          if (moTreeSubjectCtl.IsSubjectDeleted(poSubjectRecord, true))
          {
            biEditSubjectOrGroup.Enabled = false;
            biDeleteSubjectOrGroup.Enabled = false;
            biCreateSubject.Enabled = true;
            biCreateSubjectsGroup.Enabled = true;
          }
          else
          {
            biEditSubjectOrGroup.Enabled = true;
            biDeleteSubjectOrGroup.Enabled = true;
            biCreateSubject.Enabled = true;
            biCreateSubjectsGroup.Enabled = true;
          }
        }

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("advSubjectsTree_SelectionChanged: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Reselects the grid's active row when focus returns, and makes templates the active
    /// container.
    /// </summary>
    private void sgTemplates_GotFocus(object sender, System.EventArgs e)
    {
      Logging.TraceEnterMethods(this, "");

      try
      {
        SuspendAssessmentsAutoRefresh();

        if (sgTemplates.ActiveRow != null)
        {
          sgTemplates.ActiveRow.IsSelected = true;
        }

        moActiveContainerView = dciTemplates;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgTemplates_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Clears the selection in all other grids and in all three trees, keeping only this grid's
    /// rows selected.
    /// </summary>
    private void sgTemplates_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        DeselectInactiveGridsRows((SuperGridControl)sender);

        moActiveContainerView = dciTemplates;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        if (mbGridsAreInitizialised)
        {
          moLogger.Error("sgTemplates_MouseUp: {0}", poEx);
          this.HandleException(this, poEx, false);
        }
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    private void sgTemplates_SelectionChanged(object sender, GridEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgTemplates_SelectionChanged: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Unlike the other focus handlers, this one does not call ChangePGStart.
    /// </summary>
    private void sgUsers_GotFocus(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (sgUsers.ActiveRow != null)
        {
          sgUsers.ActiveRow.IsSelected = true;
        }

        moActiveContainerView = dciUsers;
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgUsers_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    private void sgUsers_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        DeselectInactiveGridsRows((SuperGridControl)sender);

        // Starts disabled, so an empty selection leaves the button off. It turns on if at least
        // one selected UsersRecord has Active false. For example, if three rows are selected and
        // the second is inactive, the loop stops there with the button enabled.
        biDeleteInactiveUsers.Enabled = false;

        foreach (GridElement element in sgUsers.GetSelectedRows())
        {
          if (!((AMRecords.UsersRecord)(((GridRow)element).Tag)).Active)
          {
            biDeleteInactiveUsers.Enabled = true;
            break;
          }
        }

        moActiveContainerView = dciUsers;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        if (mbGridsAreInitizialised)
        {
          moLogger.Error("sgUsers_MouseUp: {0}", poEx);
          this.HandleException(this, poEx, false);
        }
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    private void sgUsers_SelectionChanged(object sender, GridEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgUsers_SelectionChanged: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Same pattern as the subjects tree. The download button is enabled only when the selected
    /// DatasetsRecord is not a group.
    /// </summary>
    private void advDatasetsTree_GotFocus(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (advDatasetsTree.Nodes.Count > 0)
        {
          if (advDatasetsTree.SelectedNode == null)
          {
            advDatasetsTree.SelectNode(advDatasetsTree.Nodes[0], eTreeAction.Code);
          }

          if (advDatasetsTree.SelectedNode.Tag == null)
          {
            biInstallDatasetFromFile.Enabled = true;
            biInstallDatasetFromBookings.Enabled = true;
            biInstallDatasetFromAssessment.Enabled = true;
            biCreateDatasetsGroup.Enabled = true;
            biEditDatasetOrGroup.Enabled = false;
            biDeleteDatasetOrGroup.Enabled = false;
            biDownloadDataset.Enabled = false;
          }

          else if (advDatasetsTree.SelectedNode.Tag.GetType() == typeof(AMRecords.DatasetsRecord))
          {
            biEditDatasetOrGroup.Enabled = true;
            biDeleteDatasetOrGroup.Enabled = true;
            biDownloadDataset.Enabled = !((AMRecords.DatasetsRecord)advDatasetsTree.SelectedNode.Tag).IsGroup;
            biInstallDatasetFromFile.Enabled = true;
            biInstallDatasetFromBookings.Enabled = true;
            biInstallDatasetFromAssessment.Enabled = true;
            biCreateDatasetsGroup.Enabled = true;
          }
        }

        moActiveContainerView = dciDatasets;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("advDatasetsTree_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// A missing selection disables the install, edit, delete and download buttons. A deleted
    /// dataset, as reported by IsDatasetDeleted, is treated like a node without a Tag. A live
    /// dataset enables everything, with download again limited to records that are not groups.
    /// </summary>
    private void advDatasetsTree_SelectionChanged(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (advDatasetsTree.SelectedNode == null)
        {
          biInstallDatasetFromFile.Enabled = false;
          biInstallDatasetFromBookings.Enabled = false;
          biInstallDatasetFromAssessment.Enabled = false;
          biEditDatasetOrGroup.Enabled = false;
          biDeleteDatasetOrGroup.Enabled = false;
          biDownloadDataset.Enabled = false;
        }

        else if (advDatasetsTree.SelectedNode.Tag == null)
        {
          biInstallDatasetFromFile.Enabled = true;
          biInstallDatasetFromBookings.Enabled = true;
          biInstallDatasetFromAssessment.Enabled = true;
          biCreateDatasetsGroup.Enabled = true;
          biEditDatasetOrGroup.Enabled = false;
          biDeleteDatasetOrGroup.Enabled = false;
          biDownloadDataset.Enabled = false;

        }

        else if (advDatasetsTree.SelectedNode.Tag.GetType() == typeof(AMRecords.DatasetsRecord))
        {
          AMRecords.DatasetsRecord poDatasetRecord = (AMRecords.DatasetsRecord)advDatasetsTree.SelectedNode.Tag;

          if (moTreeDatasetCtl.IsDatasetDeleted(poDatasetRecord, true))
          {
            biInstallDatasetFromFile.Enabled = true;
            biInstallDatasetFromBookings.Enabled = true;
            biInstallDatasetFromAssessment.Enabled = true;
            biCreateDatasetsGroup.Enabled = true;
            biEditDatasetOrGroup.Enabled = false;
            biDeleteDatasetOrGroup.Enabled = false;
            biDownloadDataset.Enabled = false;
          }
          else
          {
            biEditDatasetOrGroup.Enabled = true;
            biDeleteDatasetOrGroup.Enabled = true;
            biDownloadDataset.Enabled = !poDatasetRecord.IsGroup;
            biInstallDatasetFromFile.Enabled = true;
            biInstallDatasetFromBookings.Enabled = true;
            biInstallDatasetFromAssessment.Enabled = true;
            biCreateDatasetsGroup.Enabled = true;
          }
        }

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("advDatasetsTree_SelectionChanged:  {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Reselects the active user-group row on focus and makes user groups the active container.
    /// </summary>
    private void sgUsergroups_GotFocus(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (sgUsergroups.ActiveRow != null)
        {
          sgUsergroups.ActiveRow.IsSelected = true;
        }

        moActiveContainerView = dciUsergroups;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgUsergroups_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        Logging.TraceLeaveMethods(this, "");
        ResumeAssessmentsAutoRefresh();
      }
    }

    private void sgUsergroups_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        DeselectInactiveGridsRows((SuperGridControl)sender);

        moActiveContainerView = dciUsergroups;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        if (mbGridsAreInitizialised)
        {
          moLogger.Error("sgUsergroups_MouseUp: {0}", poEx);
          this.HandleException(this, poEx, false);
        }
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    private void sgUsergroups_SelectionChanged(object sender, GridEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgUsergroups_SelectionChanged: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Clears the selected rows of every grid except poKeepGrid. Passing null clears all four
    /// grids. When bDeselectTreeNodes is set, it also resets the trees by calling
    /// DeselectInactiveTreeNodes with bDeselectGridRows false. That false stops the two methods
    /// from calling each other without end.
    /// </summary>
    private void DeselectInactiveGridsRows(SuperGridControl poKeepGrid, bool bDeselectTreeNodes = true)
    {
      Logging.TraceEnterMethods(this, "");

      if (poKeepGrid != sgTemplates)
      {
        sgTemplates.PrimaryGrid.ClearSelectedRows();
      }

      if (poKeepGrid != sgUsers)
      {
        sgUsers.PrimaryGrid.ClearSelectedRows();
      }

      if (poKeepGrid != sgUsergroups)
      {
        sgUsergroups.PrimaryGrid.ClearSelectedRows();
      }

      if (poKeepGrid != sgAssessments)
      {
        sgAssessments.PrimaryGrid.ClearSelectedRows();
      }

      if (bDeselectTreeNodes)
      { 
        DeselectInactiveTreeNodes(null, false);
      }

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Calls SelectTreeNode on the controller of each tree except poKeepTree; null covers all three
    /// trees. With bDeselectGridRows set, it then clears all grids, passing false back so the
    /// recursion stops after one hop.
    /// </summary>
    private void DeselectInactiveTreeNodes(DevComponents.AdvTree.AdvTree poKeepTree, bool bDeselectGridRows = true)
    {
      Logging.TraceEnterMethods(this, "");

      if (poKeepTree != advSubjectsTree)
      {
        moTreeSubjectCtl.SelectTreeNode();
      }

      if (poKeepTree != advDatasetsTree)
      {
        moTreeDatasetCtl.SelectTreeNode();
      }

      if (poKeepTree != advArchivesTree)
      {
        moTreeArchivesCtl.SelectTreeNode();
      }

      if (bDeselectGridRows)
      {
        DeselectInactiveGridsRows(null, false);
      }

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Reselects the active row on focus. Unlike the other grids, this handler leaves
    /// moActiveContainerView unchanged, and only the mouse-up handler sets it to assessments.
    /// </summary>
    private void sgAssessments_GotFocus(object sender, System.EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        if (sgAssessments.ActiveRow != null)
        {
          sgAssessments.ActiveRow.IsSelected = true;
        }

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgAssessments_GotFocus: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    private void sgAssessments_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        SuspendAssessmentsAutoRefresh();

        DeselectInactiveGridsRows((SuperGridControl)sender);

        moActiveContainerView = dciAssessments;

        ChangePGStart(200);
      }
      catch (Exception poEx)
      {
        if (mbGridsAreInitizialised)
        {
          moLogger.Error("sgAssessments_MouseUp: {0}", poEx);
          this.HandleException(this, poEx, false);
        }
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// If HideAssessmentRecordType has set the flag, the first event only resets the flag and does
    /// nothing else. Otherwise the calendar selects the appointment of the active record when
    /// assessments is the active container, and clears its selection when it is not. The finally
    /// block also runs in the suppressed branch, so the timer is started there even though it was
    /// not stopped.
    /// </summary>
    private void sgAssessments_SelectionChanged(object sender, GridEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this, "");

        if (mbSgAssessmentsSupressSelectionChanged)
        {
          mbSgAssessmentsSupressSelectionChanged = false;
        }

        else
        {
          SuspendAssessmentsAutoRefresh();

          ChangePGStart(200);

          AMRecords.AssessmentsRecord poAssessment = this.moGridAssessmentCtl.GetActiveRecord();

          if (moActiveContainerView == dciAssessments)
          {
            moScheduleAssessmentCtl.SetSelectedAppointmentByRecordID(poAssessment, false);
          }
          else
          {
            moScheduleAssessmentCtl.SetSelectedAppointmentByRecordID(null, false);
          }
        }
      }
      catch (Exception poEx)
      {
        moLogger.Error("sgAssessments_SelectionChanged: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
      finally
      {
        ResumeAssessmentsAutoRefresh();

        Logging.TraceLeaveMethods(this, "");
      }
    }

    /// <summary>
    /// Converts seconds to the timer's milliseconds, for example 30 becomes 30000. Only a newly
    /// created timer is started; an existing one just gets the new Interval and keeps its running
    /// state. Values of 0 or less give an Interval below 1, which the Windows Forms Timer rejects.
    /// Values above 2147483 overflow the multiplication.
    /// </summary>
    public void EnableAssessmentsAutoRefresh(int piInterval)
    {
      Logging.TraceEnterMethods(this, "");

      if (moRefreshTimer == null)
      {
        moRefreshTimer = new System.Windows.Forms.Timer() { Interval = (piInterval * 1000) };
        moRefreshTimer.Start();
      }
      else
      {
        moRefreshTimer.Interval = (piInterval * 1000);
      }

      mbAutoRefreshEnabled = true;

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Stops and disposes the timer and drops the reference, so the next Enable call builds a new
    /// one.
    /// </summary>
    public void DisableAssessmentsAutoRefresh()
    {
      Logging.TraceEnterMethods(this, "");

      if (moRefreshTimer != null)
      {
        moRefreshTimer.Stop();
        moRefreshTimer.Dispose();
        moRefreshTimer = null;
      }

      mbAutoRefreshEnabled = false;

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// mbAutoRefreshEnabled is set together with a non-null timer in Enable and cleared together
    /// with it in Disable, so the guarded Stop and Start calls have a timer to work on. A Stop
    /// followed by a Start restarts the full interval.
    /// </summary>
    public void SuspendAssessmentsAutoRefresh()
    {
      Logging.TraceEnterMethods(this, "");

      if (mbAutoRefreshEnabled)
      {
        moRefreshTimer.Stop();
      }

      Logging.TraceLeaveMethods(this, "");
    }

    public void ResumeAssessmentsAutoRefresh()
    {
      Logging.TraceEnterMethods(this, "");

      if (mbAutoRefreshEnabled)
      {
        moRefreshTimer.Start();
      }

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// The timer is stopped while the grid reloads, so no tick is counted during the reload. The
    /// label's Refresh calls repaint it at once, because the UI thread is busy until the reload
    /// returns. The finally block hides the label, restarts the timer and resets the cursor,
    /// whether or not the reload failed.
    /// </summary>
    private void moRefreshTimer_Tick(object sender, System.EventArgs e)
    {
      try
      {
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

        moRefreshTimer.Stop();

        lblUpdate.Visible = true;
        lblUpdate.Refresh();

        moGridAssessmentCtl.RefreshOrReloadGridRows(null, null, true, true);
      }

      catch (Exception poEx)
      {
        moLogger.Error("moRefreshTimer_Tick: {0}", poEx);
        this.HandleException(this, poEx, false);
      }

      finally
      {
        lblUpdate.Visible = false;
        lblUpdate.Refresh();

        moRefreshTimer.Start();

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
      }
    }

    /// <summary>
    /// Renews the lock on moLockedAssessmentID for RecordLockDuration on each tick. On the first
    /// failure, the lock timer is stopped before the error is reported, so the renewal is not
    /// retried and the error is not shown again on later ticks.
    /// </summary>
    private void moLockTimer_Tick(object sender, System.EventArgs e)
    {
      try
      {
        this.moAMEngine.StartOrRefreshLock(Engine.LockTarget.Assessment, this.moLockedAssessmentID, RecordLockDuration, "");
      }

      catch (Exception poEx)
      {
        moLockTimer.Stop();

        moLogger.Error("moLockTimer_Tick: {0}", poEx);
        this.HandleException(this, poEx, false);
      }
    }
    #endregion
  }
}
