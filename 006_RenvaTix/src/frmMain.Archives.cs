/*
 * Event handlers of the main ribbon form for the archive, dataset and subject trees, the template
 * and user-group grids, assessment locking, dataset download, the assessment text filter and
 * ribbon layout. Most handlers follow one pattern: trace entry, suspend the assessments
 * auto-refresh, hand the work to a controller field (moTreeArchivesCtl, moTreeDatasetCtl,
 * moGridTemplateCtl and others), then resume the refresh and trace exit in a finally block so the
 * suspend and resume calls stay paired. Exceptions whose message starts with "INF_" in any letter
 * case are logged at info level and shown in a message dialog; other exceptions are logged as
 * errors and passed to HandleException. The handlers share the controllers, moActiveContainerView
 * and the _moAutoReopenFileMenu timer.
 */
using RenviVik;
using AMEngine;
using RenvaTix.GUI;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUIControllers;
using auditDAO;
using auditDAO.Records;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraScheduler;
using NLog;
using ServiceInterchanger.Interchangers.Net.Complex;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace RenvaTix
{
  public partial class frmMain : Office2007RibbonForm
  {
    /// <summary>
    /// Sets which archive ribbon buttons are enabled from the selected node. With no node selected,
    /// all three are disabled. A node with a null Tag allows only creating a group. An
    /// ArchivesRecord node allows create and edit, and allows delete only for a group whose whole
    /// subtree passes AllowArchiveDeletion. A Tag of any other type leaves the three buttons as
    /// they were. ChangePGStart then runs in every case that does not throw.
    /// </summary>
    private void advArchivesTree_SelectionChanged(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        SuspendAssessmentsAutoRefresh();
        if (this.advArchivesTree.SelectedNode == null)
        {
          this.biCreateArchivesGroup.Enabled = false;
          this.biEditArchiveOrGroup.Enabled = false;
          this.biDeleteArchivesGroup.Enabled = false;
        }
        else if (this.advArchivesTree.SelectedNode.Tag == null)
        {
          this.biCreateArchivesGroup.Enabled = true;
          this.biEditArchiveOrGroup.Enabled = false;
          this.biDeleteArchivesGroup.Enabled = false;
        }
        else if (this.advArchivesTree.SelectedNode.Tag.GetType() == typeof (ArchivesRecord))
        {
          ArchivesRecord tag = (ArchivesRecord) this.advArchivesTree.SelectedNode.Tag;
          // A group that the archive controller reports as deleted can still receive a new group,
          // but it cannot be edited or deleted again.
          if (tag.IsGroup && this.moTreeArchivesCtl.IsArchivesGroupDeleted(tag))
          {
            this.biCreateArchivesGroup.Enabled = true;
            this.biEditArchiveOrGroup.Enabled = false;
            this.biDeleteArchivesGroup.Enabled = false;
          }
          else
          {
            this.biCreateArchivesGroup.Enabled = true;
            this.biEditArchiveOrGroup.Enabled = true;
            // Example: a group holding only empty subgroups gets delete enabled. A group with an
            // archive anywhere below it gets delete disabled. A selected archive that is not a
            // group never gets delete enabled.
            this.biDeleteArchivesGroup.Enabled = tag.IsGroup && this.AllowArchiveDeletion(tag);
          }
        }
        this.ChangePGStart();
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("advArchivesTree_SelectionChanged: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Walks the subtree below poArR depth first, issuing one DAOReadArchiveNodeChilds read per
    /// visited group. Returns true only if every descendant is a group, so a node with no children
    /// returns true. The walk stops at the first non-group it finds. Example: A holds group B and B
    /// holds archive C; the call on B hits C and returns false, and A breaks on that result and
    /// returns false.
    /// </summary>
    private bool AllowArchiveDeletion(ArchivesRecord poArR)
    {
      Logging.TraceEnterMethods(this);
      bool lbAllowed = true;
      List<ArchivesRecord> records = this.moAMEngine.DAOReadArchiveNodeChilds(poArR.ID);
      if (records.Count > 0)
      {
        foreach (ArchivesRecord archivesRecord in records)
        {
          if (!archivesRecord.IsGroup)
          {
            lbAllowed = false;
            break;
          }
          // Overwriting the flag is safe because the loop breaks as soon as any subtree returns
          // false, so a later true can never hide an earlier false.
          lbAllowed = this.AllowArchiveDeletion(archivesRecord);
          if (!lbAllowed)
            break;
        }
      }
      Logging.TraceLeaveMethods(this);
      return lbAllowed;
    }

    /// <summary>
    /// Starts a dataset install through the dataset tree controller and applies the shared
    /// INF_/error handling.
    /// </summary>
    private void biInstallDatasetFromAssessment_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        this.moTreeDatasetCtl.InstallDatasetFromAssessment(null);
      }
      catch (Exception ex)
      {
        // The prefix is compared case-insensitively. Only the logged text has the four-character
        // prefix removed; the dialog shows the full message.
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("biInstallDatasetFromAssessment_Click: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("biInstallDatasetFromAssessment_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Deselects nodes in the other trees through DeselectInactiveTreeNodes with this tree as the
    /// sender. It then marks the datasets container as the active view, which later handlers read,
    /// and refreshes the details panel through ChangePGStart.
    /// </summary>
    private void advDatasetsTree_MouseUp(object sender, MouseEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        this.DeselectInactiveTreeNodes((DevComponents.AdvTree.AdvTree) sender);
        this.moActiveContainerView = this.dciDatasets;
        this.ChangePGStart();
      }
      catch (Exception ex)
      {
        // Before the grids are initialised, an exception here is dropped without logging or a
        // dialog; the finally block still resumes the refresh.
        if (!this.mbGridsAreInitizialised)
          return;
        frmMain.moLogger.Error<Exception>("advDatasetsTree_MouseUp: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Creates an archive group only while the archive tree is shown. The early return still passes
    /// through finally, so the refresh is resumed either way.
    /// </summary>
    private void biCreateArchivesGroup_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (!this.advArchivesTree.Visible)
          return;
        this.moTreeArchivesCtl.CreateArchivesGroup();
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("biCreateArchivesGroup_Click: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("biCreateArchivesGroup_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Deletes the selected archive group through the controller. The finally block also resets
    /// Cursor.Current to the default, whatever cursor the delete left behind.
    /// </summary>
    private void biDeleteArchivesGroup_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        this.moTreeArchivesCtl.DeleteSelectedGroup();
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("biDeleteArchivesGroup_Click: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("biDeleteArchivesGroup_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Saves the dataset active in the tree to a file the user picks. The record Type chooses the
    /// file extension from the branding settings and the label used in the dialog filter. The file
    /// name comes from the record name, and the download runs under a three-step progress display.
    /// If no record is active, nothing happens.
    /// </summary>
    private void biDownloadDataset_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        DatasetsRecord recordById = this.moTreeDatasetCtl.GetActiveRecord();
        if (recordById != null)
        {
          string filterInfo = string.Empty;
          string lsExtension = "";
          // When the Type matches no case, both strings stay empty. The suggested name then ends
          // in a bare dot, and the filter shows "-" plus the dataset label with the pattern "*.".
          switch (recordById.Type)
          {
            case (int)BaseInterchangerComplex.DatasetContentType.Values:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Values;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.Notes:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.AdaptionNodes:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.ExternalReferences:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ExternalReferences;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.Permissions:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.AdaptionFlags:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags;
              break;
            // Repetition-answer datasets reuse the value-set extension but get their own filter
            // label, so they share the same file type as full value sets.
            case (int)BaseInterchangerComplex.DatasetContentType.RepetitionAnswersOnly:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepetitionAnswers;
              break;
            case (int)BaseInterchangerComplex.DatasetContentType.PredictedEfforts:
              lsExtension = this.moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension;
              filterInfo = PritaNex.Handler.LanguageHandler.AllText.Labels.T_PredictionEfforts;
              break;
          }
          // Characters that cannot appear in a file name are replaced with '_'. Example: the name
          // "Q1/Report" with extension "xv" becomes "Q1_Report.xv".
          string path = AMEngine.Helper.StringExtensions.CleanInvalidFilenameChars(recordById.Name, '_') + "." + lsExtension;
          SaveFileDialog saveFileDialog = new SaveFileDialog();
          saveFileDialog.InitialDirectory = this.moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
          saveFileDialog.FileName = path;
          // WinForms filters take the form "description|pattern", so this yields one entry that
          // shows only files with the dataset's extension.
          saveFileDialog.Filter = filterInfo + "-" + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Dataset + "|*." + lsExtension;
          if (saveFileDialog.ShowDialog(this) == DialogResult.OK)
          {
            string fileName1 = saveFileDialog.FileName;
            try
            {
              this.Cursor = Cursors.WaitCursor;
              // The progress display is opened with three steps and the two NextProgressStep calls
              // advance it. The 500 ms sleep holds the final step on screen before CloseProgress
              // runs.
              PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadDataset, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...", true, 3, this);
              PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
              this.moAMEngine.DownloadDatasetFile(recordById.ID, fileName1);
              PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile + "...");
              Thread.Sleep(500);
            }
            finally
            {
              // Runs even when the download throws, so the progress display closes and the cursor
              // is reset before the outer catch handles the error.
              PritaNex.Handler.CloseProgress();
              this.Cursor = Cursors.Default;
            }
          }
        }
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("biDownloadDataset_Click: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("biDownloadDataset_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Locks assessments through whichever view is visible, checking the scheduler before the grid.
    /// If neither view is visible, nothing is locked, but UpdateControlAccessibility still runs so
    /// the ribbon state is refreshed.
    /// </summary>
    private void biAssessmentLock_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (this.scAssessments.Visible)
          this.moScheduleAssessmentCtl.LockAssessmentClick(null, null);
        else if (this.sgAssessments.Visible)
          this.moGridAssessmentCtl.LockSelectedAssessments();
        this.UpdateControlAccessibility();
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("biAssessmentLock_Click: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("biAssessmentLock_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Opens the resource-planning dialog with the current time as its date argument. The error log
    /// records only the message text, not the exception.
    /// </summary>
    private void biRessourceplanning_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        new FrmResourcesGrid().ShowEditDialog(this.moAMEngine, this, this, DateTime.Now);
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error("biResourceplanning_Click: {0}", (object) ex.Message);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Reapplies the text filter to the assessment records under a wait cursor. The clear button is
    /// shown only while the filter holds a character that is not whitespace.
    /// </summary>
    private void TextFilter_TextChanged(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        Cursor.Current = Cursors.WaitCursor;
        this.FilterAssessmentRecordsByTexts(this.txtFilter.Text);
        this.btnClearFilter.Visible = !string.IsNullOrWhiteSpace(this.txtFilter.Text);
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("TextFilter_TextChanged: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    private void btnClearFilter_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        // Empties the filter box; any filtering or button change then depends on what handles the
        // box's text change.
        this.txtFilter.Text = "";
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("btnClearFilter_Click: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Opens maintenance through ShowMaintanance with the shared error logging.
    /// </summary>
    private void biMaintenance_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.ShowMaintanance();
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("biMaintenance_Click: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Recomputes the details panel layout through ChangePGStart whenever the panel changes size.
    /// </summary>
    private void pdcDetails_Resize(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.ChangePGStart();
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("pdcDetails_Resize: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// The bar is made visible before it becomes the active container view and is selected, so the
    /// selection applies to a shown item.
    /// </summary>
    private void biShowWorkspaceArchive_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.EnsureVisibleBar(this.dciArchive);
        this.moActiveContainerView = this.dciArchive;
        this.dciArchive.Selected = true;
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("biShowWorkspaceArchive_Click: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    private void RangeControl1_RangeChanged(
      object sender,
      DevExpress.XtraEditors.RangeControlRangeEventArgs range)
    {
      try
      {
        // Only casts the sender. If the sender is not a RangeControl, the cast throws, and the
        // exception is logged and handled.
        DevExpress.XtraEditors.RangeControl rangeControl = (DevExpress.XtraEditors.RangeControl) sender;
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error(ex, "RangeControl1_RangeChanged: {0}", new object[1]
        {
          ex.Message
        });
        this.HandleException(this, ex);
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Sets the range-control span for the assessments scheduler. In any view except Agenda, the
    /// span runs from 24 months before the selected interval's start to 24 months after its end.
    /// Example: for an interval in March, the minimum falls in March two years earlier. The Agenda
    /// view keeps the control's own range.
    /// </summary>
    private void scAssessments_RangeControlAutoAdjusting(
      object sender,
      RangeControlAdjustEventArgs e)
    {
      Logging.TraceEnterMethods(this);
      DevExpress.XtraScheduler.SchedulerControl schedulerControl = (DevExpress.XtraScheduler.SchedulerControl) sender;
      if (schedulerControl.ActiveView.Type != SchedulerViewType.Agenda)
      {
        if (schedulerControl.ActiveView.Type == SchedulerViewType.Month)
          e.Scales[1].DisplayFormat = "MMMM";
        e.RangeMinimum = schedulerControl.SelectedInterval.Start.AddMonths(-24);
        e.RangeMaximum = schedulerControl.SelectedInterval.End.AddMonths(24);
      }
    }

    /// <summary>
    /// Uninstalls the selected templates when Delete is pressed with at least one row selected. The
    /// grid is then reloaded so the removed rows disappear.
    /// </summary>
    private void sgTemplates_KeyDown(object sender, KeyEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (e.KeyCode == Keys.Delete && ((SuperGridControl) sender).PrimaryGrid.SelectedRowCount > 0)
        {
          this.moGridTemplateCtl.UninstallSelectedTemplates();
          this.moGridTemplateCtl.ReloadTemplatesData();
        }
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("sgTemplates_KeyDown: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("sgTemplates_KeyDown: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Deleting on the Delete key applies when several nodes are selected, whatever their tags, or
    /// when exactly one node is selected and it carries a DatasetsRecord. A single node with
    /// another tag, such as a folder, is ignored.
    /// </summary>
    private void advDatasetsTree_KeyDown(object sender, KeyEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (e.KeyCode == Keys.Delete)
        {
          DevComponents.AdvTree.AdvTree advTree = (DevComponents.AdvTree.AdvTree) sender;
          if (advTree.SelectedNodes.Count > 1 || advTree.SelectedNodes.Count == 1 && advTree.SelectedNodes[0].Tag is DatasetsRecord)
            this.moTreeDatasetCtl.DeleteSelectedDatasetRecords();
        }
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("advDatasetsTree_KeyDown: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("advDatasetsTree_KeyDown: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Uses the same selection rule as the datasets tree, but a lone node must carry a
    /// SubjectsRecord.
    /// </summary>
    private void advSubjectsTree_KeyDown(object sender, KeyEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (e.KeyCode == Keys.Delete)
        {
          DevComponents.AdvTree.AdvTree advTree = (DevComponents.AdvTree.AdvTree) sender;
          if (advTree.SelectedNodes.Count > 1 || advTree.SelectedNodes.Count == 1 && advTree.SelectedNodes[0].Tag is SubjectsRecord)
            this.moTreeSubjectCtl.DeleteSelectedSubjectRecords();
        }
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("advSubjectsTree_KeyDown: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("advSubjectsTree_KeyDown: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Deletes the selected user groups on Delete and then reloads the grid so it matches the
    /// stored data.
    /// </summary>
    private void sgUsergroups_KeyDown(object sender, KeyEventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.SuspendAssessmentsAutoRefresh();
        if (e.KeyCode == Keys.Delete && ((SuperGridControl) sender).PrimaryGrid.SelectedRowCount > 0)
        {
          this.moGridUsergroupCtl.DeleteSelectedUserGroups();
          this.moGridUsergroupCtl.ReloadUserGroupsData();
        }
      }
      catch (Exception ex)
      {
        if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          frmMain.moLogger.Info("sgUsergroups_KeyDown: {0}", (object) ex.Message.Substring(4));
          this.ErrorMsgDialog(this, ex.Message);
        }
        else
        {
          frmMain.moLogger.Error<Exception>("sgUsergroups_KeyDown: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        this.ResumeAssessmentsAutoRefresh();
        Cursor.Current = Cursors.Default;
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Sizes the update panel to the space in RibbonPanel2 that the two ribbon bars, the panel
    /// padding and the bars' margins leave free, and aligns it to the right edge. Example: panel
    /// width 1000, bars 300 and 200, padding 2 and 2, and four margins of 3 give a width of 484 and
    /// Left = 516. Sending the panel to the back keeps the ribbon bars drawn above it. The null
    /// check covers calls made before the panel exists.
    /// </summary>
    private void PositionUpdatePanel()
    {
      if (this.pnlUpdateImg == null)
        return;
      this.pnlUpdateImg.Width = this.RibbonPanel2.Width - this.rbSurveyEdit.Width - this.rbWorkspaces.Width - this.RibbonPanel2.Padding.Left - this.RibbonPanel2.Padding.Right - this.rbSurveyEdit.Margin.Left - this.rbSurveyEdit.Margin.Right - this.rbWorkspaces.Margin.Left - this.rbWorkspaces.Margin.Right;
      this.pnlUpdateImg.SendToBack();
      this.pnlUpdateImg.Left = this.RibbonPanel2.Width - this.pnlUpdateImg.Width;
    }

    /// <summary>
    /// Keeps the update panel placed whenever the ribbon panel is resized.
    /// </summary>
    private void RibbonPanel2_Resize(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.PositionUpdatePanel();
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("RibbonPanel2_Resize: {0}", ex);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Opens a new download center, stored in moFrmDownloadCenter. An error whose message contains
    /// "407" is replaced by an exception with the message "407 UPDATENOTIFIER" before it reaches
    /// HandleException; all other errors are passed on as they are.
    /// </summary>
    private void btnUpdateImg_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        this.moFrmDownloadCenter = new frmDownloadCenter(this.moAMEngine, this, this);
        this.moFrmDownloadCenter.ShowDownloadCenter();
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error<Exception>("btnUpdateImg_Click: {0}", ex);
        if (ex.Message.IndexOf("407") > -1)
          this.HandleException(this, new Exception("407 UPDATENOTIFIER"));
        else
        {
          frmMain.moLogger.Error<Exception>("btnUpdateImg_Click: {0}", ex);
          this.HandleException(this, ex);
        }
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// Always stops the timer and detaches its handler first, so the handler is attached at most
    /// once. If the mouse is released inside the button's bounds, the handler is attached again and
    /// the timer restarted, so the file menu reopens on the next tick.
    /// </summary>
    private void OfficeDBButton_MouseUp(object sender, MouseEventArgs e)
    {
      this._moAutoReopenFileMenu.Stop();
      this._moAutoReopenFileMenu.Tick -= new EventHandler(this._moAutoReopenFileMenu_Tick);
      if (!this.OfficeDBButton.Bounds.Contains(new Point(e.X, e.Y)))
        return;
      this._moAutoReopenFileMenu.Tick += new EventHandler(this._moAutoReopenFileMenu_Tick);
      this._moAutoReopenFileMenu.Start();
    }

    /// <summary>
    /// Acts as a one-shot: it stops the timer and detaches itself, then expands the file menu only
    /// if it is not already expanded.
    /// </summary>
    private void _moAutoReopenFileMenu_Tick(object sender, EventArgs e)
    {
      this._moAutoReopenFileMenu.Stop();
      this._moAutoReopenFileMenu.Tick -= new EventHandler(this._moAutoReopenFileMenu_Tick);
      if (this.OfficeDBButton.Expanded)
        return;
      this.OfficeDBButton.Expanded = true;
    }

    private void btnRessourcePlanningRibbon_Click(object sender, EventArgs e)
    {
      try
      {
        Logging.TraceEnterMethods(this);
        new FrmResourcesGrid().ShowEditDialog(this.moAMEngine, this, this, DateTime.Now);
      }
      catch (Exception ex)
      {
        frmMain.moLogger.Error("btnRessourcePlanningRibbon_Click: {0}", (object) ex.Message);
        this.HandleException(this, ex);
      }
      finally
      {
        Logging.TraceLeaveMethods(this);
      }
    }

    /// <summary>
    /// The designer's components are disposed only when disposing is true. base.Dispose runs in
    /// finally, so it still runs if disposing the components throws.
    /// </summary>
    [DebuggerNonUserCode]
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing && this.components != null)
          this.components.Dispose();
      }
      finally
      {
        base.Dispose(disposing);
      }
    }
  }
}
