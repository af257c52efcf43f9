/*
 * A modal dialog that lets the user wipe one kind of content from an assessment: captured values,
 * notes, external references, adaption nodes, adaption flags or (on a hidden button) user
 * permissions. The caller fills AssessmentContainer and FQLocalWorkingCopyHistoryFile, then calls
 * the four-argument ShowDialog, which stores the engine, record and main form and localizes the
 * controls. Each button handler follows the same order: check the assessment still exists, ask for
 * confirmation, write the affected records as a CSV log into the working-copy history zip, then
 * clear them in the container. ContentWasCleared and AssessmentIsDeleted report the outcome to the
 * caller after the dialog closes.
 */
#region Using

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using AEZip;
using PritaNex;
using RenviVik;
using AMEngine;
using auditDAO.Records;
using AuditHandler;
using AuditHandler.Archive;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems;
using static AMEngine.Helper.ContainerFunctions;
using AuditData.Merge;
using System.Threading;
using DevComponents.DotNetBar;
using BaseItem = AuditData.DatastoreItems.BaseItem;

#endregion Using

namespace RenvaTix.GUI.ModalForms
{
  public class frmClearAssessmentContent : Form
  {
    #region Fields

    private System.ComponentModel.IContainer components;
    internal DevComponents.DotNetBar.PanelEx PanelEx1;
    internal DevComponents.DotNetBar.ButtonX btnClose;
    internal DevComponents.DotNetBar.LabelX lblItem;
    internal DevComponents.DotNetBar.Controls.GroupPanel gpOptions;
    internal DevComponents.DotNetBar.ButtonX btnClearAdaptionNodes;
    internal DevComponents.DotNetBar.ButtonX btnClearPermissions;
    internal DevComponents.DotNetBar.ButtonX btnClearExternalReferences;
    internal DevComponents.DotNetBar.ButtonX btnClearNotes;
    internal DevComponents.DotNetBar.ButtonX btnClearValues;
    internal DevComponents.DotNetBar.ButtonX btnClearAdaptionFlags;

    /// <summary>
    /// The container whose content is logged and cleared. Nothing in this class assigns it, so the
    /// caller must set it before a button can be clicked, because every handler reads it.
    /// </summary>
    internal AuditHandler.Container AssessmentContainer;

    /// <summary>
    /// Path of the history zip that each handler opens to append a CSV log before clearing. The
    /// permissions handler opens it only when at least one item has permissions.
    /// </summary>
    internal string FQLocalWorkingCopyHistoryFile = string.Empty;
    internal string HistoryLogNameInZip = string.Empty;
    /// <summary>
    /// Set to true by IsAssessmentDeleted when the record can no longer be read. It is never set
    /// back to false here, so it stays true for the dialog's lifetime.
    /// </summary>
    public bool AssessmentIsDeleted;
    /// <summary>
    /// Becomes true after any clear operation that finishes without an exception. It is never
    /// reset, so one successful clear is enough for the caller to see true.
    /// </summary>
    public bool ContentWasCleared;
    private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
    private Engine moAMEngine;
    private frmMain moFrmMain;
    private string msAssessmentname = string.Empty;
    /// <summary>
    /// Record passed to ShowDialog. Its ID is used for the existence check, and its name and ID
    /// appear in the debug log lines.
    /// </summary>
    private AssessmentsRecord moAR;

    #endregion Fields

    #region Designer

    /// <summary>
    /// Standard designer disposal. The finally block makes sure the base form is disposed even if
    /// disposing the component container throws.
    /// </summary>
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

    /// <summary>
    /// Lays out a title label on top, a group panel holding two rows of three 180x62 buttons, and a
    /// bottom panel with the close button. The permissions button starts hidden. All texts set here
    /// are placeholders that SetupControls replaces. btnClose carries DialogResult.Cancel and is
    /// also the form's CancelButton, so Esc closes the dialog with Cancel.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
      PanelEx1 = new DevComponents.DotNetBar.PanelEx();
      btnClose = new DevComponents.DotNetBar.ButtonX();
      lblItem = new DevComponents.DotNetBar.LabelX();
      gpOptions = new DevComponents.DotNetBar.Controls.GroupPanel();
      btnClearAdaptionFlags = new DevComponents.DotNetBar.ButtonX();
      btnClearAdaptionNodes = new DevComponents.DotNetBar.ButtonX();
      btnClearPermissions = new DevComponents.DotNetBar.ButtonX();
      btnClearExternalReferences = new DevComponents.DotNetBar.ButtonX();
      btnClearNotes = new DevComponents.DotNetBar.ButtonX();
      btnClearValues = new DevComponents.DotNetBar.ButtonX();
      PanelEx1.SuspendLayout();
      gpOptions.SuspendLayout();
      SuspendLayout();
      //
      // PanelEx1
      //
      PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
      PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      PanelEx1.Controls.Add(btnClose);
      PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
      PanelEx1.Dock = DockStyle.Bottom;
      PanelEx1.Location = new System.Drawing.Point(0, 203);
      PanelEx1.Margin = new Padding(2);
      PanelEx1.Name = "PanelEx1";
      PanelEx1.Size = new System.Drawing.Size(576, 33);
      PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
      PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      PanelEx1.Style.GradientAngle = 90;
      PanelEx1.TabIndex = 4;
      //
      // btnClose
      //
      btnClose.AccessibleRole = AccessibleRole.PushButton;
      btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClose.DialogResult = DialogResult.Cancel;
      btnClose.Dock = DockStyle.Right;
      btnClose.Location = new System.Drawing.Point(501, 0);
      btnClose.Margin = new Padding(2);
      btnClose.Name = "btnClose";
      btnClose.Size = new System.Drawing.Size(75, 33);
      btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClose.TabIndex = 2;
      btnClose.Text = "%Schließen";
      //
      // lblItem
      //
      lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      lblItem.Dock = DockStyle.Top;
      lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
      lblItem.Image = RenvaTix.Properties.Resources.Application24;
      lblItem.ImageTextSpacing = 5;
      lblItem.Location = new System.Drawing.Point(0, 0);
      lblItem.Margin = new Padding(2);
      lblItem.Name = "lblItem";
      lblItem.Size = new System.Drawing.Size(576, 36);
      lblItem.TabIndex = 22;
      lblItem.Text = "%Inhalte zurücksetzen";
      //
      // gpOptions
      //
      gpOptions.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
      gpOptions.CanvasColor = System.Drawing.SystemColors.Control;
      gpOptions.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
      gpOptions.Controls.Add(btnClearAdaptionFlags);
      gpOptions.Controls.Add(btnClearAdaptionNodes);
      gpOptions.Controls.Add(btnClearPermissions);
      gpOptions.Controls.Add(btnClearExternalReferences);
      gpOptions.Controls.Add(btnClearNotes);
      gpOptions.Controls.Add(btnClearValues);
      gpOptions.DisabledBackColor = System.Drawing.Color.Empty;
      gpOptions.Dock = DockStyle.Fill;
      gpOptions.Location = new System.Drawing.Point(0, 36);
      gpOptions.Name = "gpOptions";
      gpOptions.Padding = new Padding(15);
      gpOptions.Size = new System.Drawing.Size(576, 167);
      gpOptions.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
      gpOptions.Style.BackColorGradientAngle = 90;
      gpOptions.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      gpOptions.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
      gpOptions.Style.BorderBottomWidth = 1;
      gpOptions.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      gpOptions.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
      gpOptions.Style.BorderLeftWidth = 1;
      gpOptions.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
      gpOptions.Style.BorderRightWidth = 1;
      gpOptions.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
      gpOptions.Style.BorderTopWidth = 1;
      gpOptions.Style.CornerDiameter = 4;
      gpOptions.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
      gpOptions.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
      gpOptions.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      gpOptions.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
      gpOptions.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      gpOptions.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      gpOptions.TabIndex = 23;
      gpOptions.Text = "%Optionen";
      //
      // btnClearAdaptionFlags
      //
      btnClearAdaptionFlags.AccessibleRole = AccessibleRole.PushButton;
      btnClearAdaptionFlags.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearAdaptionFlags.Image = RenvaTix.Properties.Resources.Application32;
      btnClearAdaptionFlags.ImageTextSpacing = 5;
      btnClearAdaptionFlags.Location = new System.Drawing.Point(195, 74);
      btnClearAdaptionFlags.Margin = new Padding(2);
      btnClearAdaptionFlags.Name = "btnClearAdaptionFlags";
      btnClearAdaptionFlags.Size = new System.Drawing.Size(180, 62);
      btnClearAdaptionFlags.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearAdaptionFlags.TabIndex = 26;
      btnClearAdaptionFlags.Text = "%Ausblendungen zurücksetzen";
      btnClearAdaptionFlags.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearAdaptionFlags.Click += new EventHandler(btnClearAdaptionFlags_Click);
      //
      // btnClearAdaptionNodes
      //
      btnClearAdaptionNodes.AccessibleRole = AccessibleRole.PushButton;
      btnClearAdaptionNodes.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearAdaptionNodes.Image = RenvaTix.Properties.Resources.Application32;
      btnClearAdaptionNodes.ImageTextSpacing = 5;
      btnClearAdaptionNodes.Location = new System.Drawing.Point(7, 74);
      btnClearAdaptionNodes.Margin = new Padding(2);
      btnClearAdaptionNodes.Name = "btnClearAdaptionNodes";
      btnClearAdaptionNodes.Size = new System.Drawing.Size(180, 62);
      btnClearAdaptionNodes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearAdaptionNodes.TabIndex = 25;
      btnClearAdaptionNodes.Text = "%Abschnitte zurücksetzen";
      btnClearAdaptionNodes.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearAdaptionNodes.Click += new EventHandler(btnClearAdaptionNodes_Click);
      //
      // btnClearPermissions
      //
      btnClearPermissions.AccessibleRole = AccessibleRole.PushButton;
      btnClearPermissions.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearPermissions.Image = RenvaTix.Properties.Resources.Application32;
      btnClearPermissions.ImageTextSpacing = 5;
      btnClearPermissions.Location = new System.Drawing.Point(383, 74);
      btnClearPermissions.Margin = new Padding(2);
      btnClearPermissions.Name = "btnClearPermissions";
      btnClearPermissions.Size = new System.Drawing.Size(180, 62);
      btnClearPermissions.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearPermissions.TabIndex = 24;
      btnClearPermissions.Text = "%Benutzerzuordnungen entfernen";
      btnClearPermissions.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearPermissions.Visible = false;
      btnClearPermissions.Click += new EventHandler(btnClearPermissions_Click);
      //
      // btnClearExternalReferences
      //
      btnClearExternalReferences.AccessibleRole = AccessibleRole.PushButton;
      btnClearExternalReferences.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearExternalReferences.Image = RenvaTix.Properties.Resources.Application32;
      btnClearExternalReferences.ImageTextSpacing = 5;
      btnClearExternalReferences.Location = new System.Drawing.Point(383, 5);
      btnClearExternalReferences.Margin = new Padding(2);
      btnClearExternalReferences.Name = "btnClearExternalReferences";
      btnClearExternalReferences.Size = new System.Drawing.Size(180, 62);
      btnClearExternalReferences.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearExternalReferences.TabIndex = 23;
      btnClearExternalReferences.Text = "%Referenzen zurücksetzen";
      btnClearExternalReferences.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearExternalReferences.Click += new EventHandler(btnClearExternalReferences_Click);
      //
      // btnClearNotes
      //
      btnClearNotes.AccessibleRole = AccessibleRole.PushButton;
      btnClearNotes.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearNotes.Image = RenvaTix.Properties.Resources.Application32;
      btnClearNotes.ImageTextSpacing = 5;
      btnClearNotes.Location = new System.Drawing.Point(195, 5);
      btnClearNotes.Margin = new Padding(2);
      btnClearNotes.Name = "btnClearNotes";
      btnClearNotes.Size = new System.Drawing.Size(180, 62);
      btnClearNotes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearNotes.TabIndex = 22;
      btnClearNotes.Text = "%Notizen zurücksetzen";
      btnClearNotes.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearNotes.Click += new EventHandler(btnClearNotes_Click);
      //
      // btnClearValues
      //
      btnClearValues.AccessibleRole = AccessibleRole.PushButton;
      btnClearValues.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      btnClearValues.Image = RenvaTix.Properties.Resources.Application32;
      btnClearValues.ImageTextSpacing = 5;
      btnClearValues.Location = new System.Drawing.Point(7, 5);
      btnClearValues.Margin = new Padding(2);
      btnClearValues.Name = "btnClearValues";
      btnClearValues.Size = new System.Drawing.Size(180, 62);
      btnClearValues.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      btnClearValues.TabIndex = 21;
      btnClearValues.Text = "%Erfasste Werte zurücksetzen";
      btnClearValues.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
      btnClearValues.Click += new EventHandler(btnClearValues_Click);
      //
      // frmClearAssessmentContent
      //
      AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
      AutoScaleMode = AutoScaleMode.Dpi;
      CancelButton = btnClose;
      ClientSize = new System.Drawing.Size(576, 236);
      Controls.Add(gpOptions);
      Controls.Add(lblItem);
      Controls.Add(PanelEx1);
      DoubleBuffered = true;
      FormBorderStyle = FormBorderStyle.FixedDialog;
      MaximizeBox = false;
      MinimizeBox = false;
      Name = "frmClearAssessmentContent";
      StartPosition = FormStartPosition.CenterScreen;
      Text = "kalender kontextmenü, ";
      PanelEx1.ResumeLayout(false);
      gpOptions.ResumeLayout(false);
      ResumeLayout(false);
    }

    #endregion Designer

    #region Methods

    public frmClearAssessmentContent()
    {
      InitializeComponent();
    }

    /// <summary>
    /// Hides Form.ShowDialog with an overload that first captures its dependencies. SetupControls
    /// needs moAMEngine, so the fields must be set before it runs. The dialog is then shown
    /// modally, owned by the calling form.
    /// </summary>
    public DialogResult ShowDialog(Engine poEngine, AssessmentsRecord poAR, frmAssessmentCUDialog poFrmParent, frmMain poFrmMain)
    {
      Logging.TraceEnterMethods(this);
      moAMEngine = poEngine;
      moFrmMain = poFrmMain;
      moAR = poAR;
      // With a null record the name stays empty, so the title label starts with " - ".
      if (moAR != null)
        msAssessmentname = moAR.Name;
      SetupControls();
      Logging.TraceLeaveMethods(this);
      return ShowDialog(poFrmParent);
    }

    /// <summary>
    /// Restores the saved form settings through the engine's dynamic settings. It then overwrites
    /// every designer text with localized labels and every image with icons looked up by key from
    /// the icon handler.
    /// </summary>
    private void SetupControls()
    {
      Logging.TraceEnterMethods(this);

      moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);

      // The window caption is the branded application name followed by the localized dialog title.
      // This replaces the placeholder caption from InitializeComponent.
      Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentContent;
      Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");

      lblItem.Text = msAssessmentname + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentContent;
      lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment");
      gpOptions.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Options;

      btnClearValues.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentValues;
      btnClearValues.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable");

      btnClearNotes.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentNotes;
      btnClearNotes.Image = moAMEngine.AppHandler.IconHandler.GetImage("note_text");

      btnClearExternalReferences.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentReferences;
      btnClearExternalReferences.Image = moAMEngine.AppHandler.IconHandler.GetImage("external_reference");

      btnClearAdaptionNodes.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAdaptionNodes;
      btnClearAdaptionNodes.Image = moAMEngine.AppHandler.IconHandler.GetImage("keyboard");

      btnClearAdaptionFlags.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAdaptionFlags;
      btnClearAdaptionFlags.Image = moAMEngine.AppHandler.IconHandler.GetImage("eye-remove");

      btnClearPermissions.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentPermissions;
      btnClearPermissions.Image = moAMEngine.AppHandler.IconHandler.GetImage("user");

      btnClose.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Clears all captured values. The existing value archive records are written to the history
    /// zip before ClearAllValues runs, so the log keeps what is removed. If loading or writing the
    /// zip throws, the catch block is reached first and nothing is cleared.
    /// </summary>
    private void btnClearValues_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        // Returning here still runs the finally block, so the 500 ms pause and CloseProgress also
        // happen when no progress window was opened.
        if (IsAssessmentDeleted(moAR)) return;
        // The localized question is a format string that takes a category word and a line break.
        // The same pattern is used by the other handlers with their own words.
        if (MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_ClearAssessmentYN, "Werte", Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          // The progress window is opened with three steps, matching the three NextProgressStep
          // calls: before logging, after logging and after clearing.
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearingAssessmentValues + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          // GetArchiveRecords returns records of every kind. OfType keeps only the value records
          // for this log, so for example 10 records with 4 value records produce a log of 4.
          List<BaseArchiveRecord> ploArchiveRecords = AssessmentContainer.GetArchiveRecords();
          using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
          {
            HistoryWriter.CSV.WriteValuesLog(loWorkingCopyHistoryZipFile, null, ploArchiveRecords.OfType<ArchiveValueRecord>().ToList(), moAMEngine.CurrentWinUser);
          }
          PritaNex.Handler.NextProgressStep("");

          AssessmentContainer.ClearAllValues(moAMEngine.CurrentWinUser, true, false);
          moLogger.Debug("btnClearValues_Click.VALUES CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          // Set only after the clear call returns. An exception in any earlier step leaves the
          // flag unchanged.
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        // Errors are logged and handed to the main form's handler instead of propagating out of
        // the click event, so the dialog stays open.
        moLogger.Error("btnClearValues_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        // The pause keeps the finished progress window visible briefly before it is closed. The
        // cursor is reset here, so every exit path restores it.
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Same sequence as the values handler, applied to external reference archive records and
    /// ClearAllExternalReferences.
    /// </summary>
    private void btnClearExternalReferences_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        if (IsAssessmentDeleted(moAR)) return;
        if (MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_ClearAssessmentYN, "Referenzen", Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearAssessmentReferences + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          List<BaseArchiveRecord> ploArchiveRecords = AssessmentContainer.GetArchiveRecords();
          using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
          {
            HistoryWriter.CSV.WriteExternalReferencesLog(loWorkingCopyHistoryZipFile, null, ploArchiveRecords.OfType<ArchiveExternalReferenceRecord>().ToList(), moAMEngine.CurrentWinUser);
          }
          PritaNex.Handler.NextProgressStep("");

          AssessmentContainer.ClearAllExternalReferences(moAMEngine.CurrentWinUser, true);
          moLogger.Debug("btnClearExternalReferences_Click.EXTERNAL REFERENCES CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearExternalReferences_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Same sequence as the values handler, for note archive records and ClearAllNotes.
    /// </summary>
    private void btnClearNotes_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        if (IsAssessmentDeleted(moAR)) return;
        if (MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_ClearAssessmentYN, "Notizen", Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearingAssessmentNotes + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          List<BaseArchiveRecord> ploArchiveRecords = AssessmentContainer.GetArchiveRecords();
          using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
          {
            HistoryWriter.CSV.WriteNotesLog(loWorkingCopyHistoryZipFile, null, ploArchiveRecords.OfType<ArchiveNoteRecord>().ToList(), moAMEngine.CurrentWinUser);
          }
          PritaNex.Handler.NextProgressStep("");

          AssessmentContainer.ClearAllNotes(moAMEngine.CurrentWinUser, true);
          moLogger.Debug("btnClearNotes_Click.NOTES CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearNotes_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Same sequence for adaption node records. Unlike the other logs, WriteAdaptionNodesLog gets
    /// no user, and the container is emptied with RemoveAllAdaptions, which also takes no user
    /// argument.
    /// </summary>
    private void btnClearAdaptionNodes_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        if (IsAssessmentDeleted(moAR)) return;
        if (MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_ClearAssessmentYN, "Abschnitte", Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearingAdaptionNodes + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          List<BaseArchiveRecord> ploArchiveRecords = AssessmentContainer.GetArchiveRecords();
          using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
          {
            HistoryWriter.CSV.WriteAdaptionNodesLog(loWorkingCopyHistoryZipFile, null, ploArchiveRecords.OfType<ArchiveAdaptionNodeRecord>().ToList());
          }
          PritaNex.Handler.NextProgressStep("");

          AssessmentContainer.RemoveAllAdaptions();
          moLogger.Debug("btnClearAdaptionNodes_Click.ADAPTIONNODES CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearAdaptionNodes_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Removes user permissions. Unlike the other handlers it builds its log input from the
    /// datastore items instead of archive records, and afterwards it also resets the per-user
    /// statistics and the usergroup relations.
    /// </summary>
    private void btnClearPermissions_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        if (IsAssessmentDeleted(moAR)) return;
        // This confirmation uses a fixed question with no format arguments, and its caption is the
        // delete label instead of the reset label.
        if (MessageBoxEx.Show(this, PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ClearAssessmentPermissionsYN, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearingAssessmentPermissions + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          // Collects only items that are class variable items with a non-null Permissions value.
          // For example, five items of which two are variable items carrying permissions yield a
          // list of two.
          List<BaseItem> ploItems = new List<BaseItem>();
          foreach (BaseItem loBItem in AssessmentContainer.DatastoreHandler.GetItems())
          {
            BaseClassVariableItem loBaseClassVariableItem = loBItem as BaseClassVariableItem;
            if (loBaseClassVariableItem != null)
            {
              if (loBaseClassVariableItem.Permissions != null)
              {
                ploItems.Add(loBItem);
              }
            }
          }

          // With an empty list the history zip is not opened and no permissions log is written,
          // but the clear below still runs.
          if (ploItems.Count > 0)
          {
            using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
            {
              HistoryWriter.CSV.WritePermissionsLog(loWorkingCopyHistoryZipFile, null, ploItems);
            }
          }
          PritaNex.Handler.NextProgressStep("");

          // After the permissions are cleared, the counters derived from them are zeroed so that
          // the stored statistics match the now-empty assignments.
          AssessmentContainer.ClearAllPermissions();

          // reset usergroup permissions statistics
          foreach (AssessmentUserRecord loAUR in AssessmentContainer.AssessmentUserRelationRecords)
          {
            loAUR.TotalVarsUserAssigned = 0;
            loAUR.VarsUserReported = 0;
            loAUR.VarsUserAssigned = 0;
            loAUR.VarsUsergroupsAssigned = 0;
            loAUR.UserGroupsAssigned = 0;
            loAUR.ActiveVarsUserAssigned = 0;
          }
          AssessmentContainer.AssessmentRecord.ActiveVariablesUserAssigned = 0;

          // Replaces the usergroup relation list with a new empty list rather than editing the
          // existing one.
          AssessmentContainer.AssessmentUsergroupRelationRecords = new List<AssessmentUsergroupRecord>();

          moLogger.Debug("btnClearPermissions_Click.PERMISSIONS CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearPermissions_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Returns true, and sets AssessmentIsDeleted, when reading the assessment by ID returns null.
    /// In that case an information dialog naming the assessment is shown. Every click handler calls
    /// it first, so no content is logged or cleared for an assessment that is gone.
    /// </summary>
    private bool IsAssessmentDeleted(AssessmentsRecord poAR)
    {
      Logging.TraceEnterMethods(this);
      bool loRetVal = false;
      if (moAMEngine.DAOReadAssessmentById(poAR.ID) == null)
      {
        moFrmMain.InfoMsgDialog(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, poAR.Name));
        loRetVal = true;
        AssessmentIsDeleted = true;
      }
      Logging.TraceLeaveMethods(this);
      return loRetVal;
    }

    /// <summary>
    /// Same sequence as the values handler, for adaption flag archive records and
    /// ClearAllAdaptionFlags.
    /// </summary>
    private void btnClearAdaptionFlags_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        if (IsAssessmentDeleted(moAR)) return;
        if (MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T2_ClearAssessmentYN, "Ausblendungen", Environment.NewLine), PritaNex.Handler.LanguageHandler.AllText.Labels.T_Reset, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          Cursor.Current = Cursors.WaitCursor;
          PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ClearingAdaptionFlags + "...", "", true, 3, this);
          PritaNex.Handler.NextProgressStep("");

          List<BaseArchiveRecord> ploArchiveRecords = AssessmentContainer.GetArchiveRecords();
          using (ICSharpCode.SharpZipLib.Zip.ZipFile loWorkingCopyHistoryZipFile = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile))
          {
            HistoryWriter.CSV.WriteAdaptionFlagsLog(loWorkingCopyHistoryZipFile, null, ploArchiveRecords.OfType<ArchiveAdaptionFlagRecord>().ToList(), moAMEngine.CurrentWinUser);
          }
          PritaNex.Handler.NextProgressStep("");

          AssessmentContainer.ClearAllAdaptionFlags(moAMEngine.CurrentWinUser, true);
          moLogger.Debug("btnClearAdaptionFlags_Click.ADAPTIONFLAGS CLEARED: '{0}' ({1})", moAR.Name, moAR.ID.ToString());

          PritaNex.Handler.NextProgressStep("");
          ContentWasCleared = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearAdaptionFlags_Click: {0}", ex);
        moFrmMain.HandleException(this, ex, false);
      }
      finally
      {
        System.Threading.Thread.Sleep(500);
        PritaNex.Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
      }
      Logging.TraceLeaveMethods(this);
    }

    #endregion Methods
  }
}
