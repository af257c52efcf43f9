/*
 * Shows and maintains the time entries recorded for one assessment in a modal dialog, backed by
 * the engine held in moAMEngine. The caller sets AssessmentRecord and calls the ShowDialog(engine,
 * main form) overload; that overload checks that the assessment still exists, restores settings,
 * fills the list and takes an edit lock before showing the form. A timer keeps refreshing that
 * lock while the dialog is open, and FormClosing saves column layout and form settings, stops the
 * timer and releases the lock. Each toolbar action (create, edit, charge flags, delete, CSV
 * export) writes changed records through TimeEntriesWrite and then rebuilds the list with
 * FillListview. Every list subitem carries its column's display index in its Tag, which column
 * reordering keeps in step and which the CSV export uses to write columns in on-screen order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

using static PritaNex.Handler;
using RenviVik;
using AMEngine.Helper;
using auditDAO.Records;

using NLog;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Modal form that lists, edits and exports time entries of the assessment in AssessmentRecord;
    /// it must be opened through the engine-taking ShowDialog overload, because the engine and main
    /// form fields are only set there.
    /// </summary>
    public class frmTimeEntriesDialog : Form
    {
        /// <summary>
        /// Designer container for components; it is disposed in Dispose when present.
        /// </summary>
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnCancel;
        internal PanelEx PanelEx2;
        internal GroupPanel gpTimeEntries;
        internal LabelX lblItem;
        internal Bar BarDotx;
        internal ButtonItem biDeleteTimeEntries;
        internal ButtonItem biCreateTimeEntry;
        internal ButtonItem biEditTimeEntry;
        internal ListViewEx lvTimeEntries;
        internal ColumnHeader User;
        internal ColumnHeader Hours;
        internal ButtonItem biSaveAs;
        internal ColumnHeader Work;
        internal ColumnHeader DateFrom;
        internal ColumnHeader ModifiedBy;
        internal ColumnHeader DateUntil;
        internal ButtonX btnDownloadfolder;
        internal ColumnHeader Img;
        internal ColumnHeader Charged;
        internal ButtonItem biSetChargedState;
        internal ButtonItem biRemoveChargedState;
        internal ButtonItem biRefreshTimeEntries;

        /// <summary>
        /// The assessment whose entries are shown; SetupControls, FillListview and the lock code
        /// all read it, so it is set before ShowDialog is called.
        /// </summary>
        public AssessmentsRecord AssessmentRecord;
        /// <summary>
        /// Set to true by IsAssessmentDeleted when the assessment can no longer be read, so the
        /// caller can react after ShowDialog returns Cancel.
        /// </summary>
        public bool AssessmentDeleted;

        /// <summary>
        /// Engine used for all reads, writes and locking; assigned in ShowDialog, so handlers
        /// assume that method has run.
        /// </summary>
        private AMEngine.Engine moAMEngine;
        /// <summary>
        /// Main form used as message owner, for exception handling and for the lock duration and
        /// timer interval.
        /// </summary>
        private frmMain moFrmMain;

        /// <summary>
        /// Backing field for moLockTimer; only the property should assign it, so the Tick handler
        /// stays attached to exactly one timer.
        /// </summary>
        private Timer _moLockTimer;
        private Timer moLockTimer
        {
            // Synchronized locks on this instance, so getting and swapping the timer cannot
            // interleave across threads.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moLockTimer;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // Unhooks the previous timer first, so a replaced or disposed timer no longer
                // calls moLockTimer_Tick.
                if (_moLockTimer != null)
                    _moLockTimer.Tick -= moLockTimer_Tick;
                _moLockTimer = value;
                // Assigning null leaves no handler attached, which FormClosing relies on when it
                // clears the timer.
                if (_moLockTimer != null)
                    _moLockTimer.Tick += moLockTimer_Tick;
            }
        }

        /// <summary>
        /// Folder offered as the initial directory for CSV export and opened by the download folder
        /// button; filled in ShowDialog and replaced by the folder of each saved file.
        /// </summary>
        private string msDownloadFolder = string.Empty;

        // NLog: setup the logger first
        private readonly NLog.Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Only builds the controls; nothing data-related happens until the ShowDialog overload
        /// supplies the engine.
        /// </summary>
        public frmTimeEntriesDialog()
        {
            moLockTimer = null;
            InitializeComponent();
        }

        /// <summary>
        /// Disposes designer components on explicit disposal and always lets the base form finish
        /// its own disposal in the finally block.
        /// </summary>
        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                    components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Builds the layout: a header label on top, the toolbar and list view in a group panel in
        /// the middle, and the download and close buttons at the bottom. Texts starting with '%'
        /// are replaced by localized labels in SetupControls. Column 0 (Img) has no caption and
        /// only holds the row icon. btnCancel is the CancelButton, so Escape closes the dialog with
        /// Cancel.
        /// </summary>
        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.PanelEx1 = new PanelEx();
            this.btnDownloadfolder = new ButtonX();
            this.btnCancel = new ButtonX();
            this.PanelEx2 = new PanelEx();
            this.gpTimeEntries = new GroupPanel();
            this.lvTimeEntries = new ListViewEx();
            this.Img = new ColumnHeader();
            this.User = new ColumnHeader();
            this.DateFrom = new ColumnHeader();
            this.DateUntil = new ColumnHeader();
            this.Hours = new ColumnHeader();
            this.Work = new ColumnHeader();
            this.Charged = new ColumnHeader();
            this.ModifiedBy = new ColumnHeader();
            this.BarDotx = new Bar();
            this.biCreateTimeEntry = new ButtonItem();
            this.biEditTimeEntry = new ButtonItem();
            this.biSetChargedState = new ButtonItem();
            this.biRemoveChargedState = new ButtonItem();
            this.biSaveAs = new ButtonItem();
            this.biDeleteTimeEntries = new ButtonItem();
            this.biRefreshTimeEntries = new ButtonItem();
            this.lblItem = new LabelX();
            this.PanelEx1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.gpTimeEntries.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.BarDotx).BeginInit();
            this.SuspendLayout();
            //
            // PanelEx1
            //
            this.PanelEx1.CanvasColor = SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnDownloadfolder);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = Color.Empty;
            this.PanelEx1.Dock = DockStyle.Bottom;
            this.PanelEx1.Location = new Point(0, 293);
            this.PanelEx1.Margin = new Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new Size(644, 33);
            this.PanelEx1.Style.Alignment = StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 12;
            //
            // btnDownloadfolder
            //
            this.btnDownloadfolder.AccessibleRole = AccessibleRole.PushButton;
            this.btnDownloadfolder.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnDownloadfolder.Dock = DockStyle.Left;
            this.btnDownloadfolder.Location = new Point(0, 0);
            this.btnDownloadfolder.Margin = new Padding(2);
            this.btnDownloadfolder.Name = "btnDownloadfolder";
            this.btnDownloadfolder.Size = new Size(110, 33);
            this.btnDownloadfolder.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnDownloadfolder.TabIndex = 1;
            this.btnDownloadfolder.Text = "%Downloadordner...";
            this.btnDownloadfolder.Click += new EventHandler(this.btnDownloadfolder_Click);
            //
            // btnCancel
            //
            this.btnCancel.AccessibleRole = AccessibleRole.PushButton;
            this.btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Dock = DockStyle.Right;
            this.btnCancel.Location = new Point(569, 0);
            this.btnCancel.Margin = new Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 33);
            this.btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "%Abbrechen";
            //
            // PanelEx2
            //
            this.PanelEx2.CanvasColor = SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.gpTimeEntries);
            this.PanelEx2.DisabledBackColor = Color.Empty;
            this.PanelEx2.Dock = DockStyle.Fill;
            this.PanelEx2.Location = new Point(0, 36);
            this.PanelEx2.Margin = new Padding(2);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new Padding(4);
            this.PanelEx2.Size = new Size(644, 257);
            this.PanelEx2.Style.Alignment = StringAlignment.Center;
            this.PanelEx2.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            this.PanelEx2.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            this.PanelEx2.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            this.PanelEx2.Style.GradientAngle = 90;
            this.PanelEx2.TabIndex = 16;
            //
            // gpTimeEntries
            //
            this.gpTimeEntries.BackColor = Color.FromArgb(255, 255, 255);
            this.gpTimeEntries.CanvasColor = SystemColors.Control;
            this.gpTimeEntries.ColorSchemeStyle = eDotNetBarStyle.Office2007;
            this.gpTimeEntries.Controls.Add(this.lvTimeEntries);
            this.gpTimeEntries.Controls.Add(this.BarDotx);
            this.gpTimeEntries.DisabledBackColor = Color.Empty;
            this.gpTimeEntries.Dock = DockStyle.Fill;
            this.gpTimeEntries.Location = new Point(4, 4);
            this.gpTimeEntries.Name = "gpTimeEntries";
            this.gpTimeEntries.Size = new Size(636, 249);
            this.gpTimeEntries.Style.BackColor2SchemePart = eColorSchemePart.PanelBackground2;
            this.gpTimeEntries.Style.BackColorGradientAngle = 90;
            this.gpTimeEntries.Style.BackColorSchemePart = eColorSchemePart.PanelBackground;
            this.gpTimeEntries.Style.BorderBottom = eStyleBorderType.Solid;
            this.gpTimeEntries.Style.BorderBottomWidth = 1;
            this.gpTimeEntries.Style.BorderColorSchemePart = eColorSchemePart.PanelBorder;
            this.gpTimeEntries.Style.BorderLeft = eStyleBorderType.Solid;
            this.gpTimeEntries.Style.BorderLeftWidth = 1;
            this.gpTimeEntries.Style.BorderRight = eStyleBorderType.Solid;
            this.gpTimeEntries.Style.BorderRightWidth = 1;
            this.gpTimeEntries.Style.BorderTop = eStyleBorderType.Solid;
            this.gpTimeEntries.Style.BorderTopWidth = 1;
            this.gpTimeEntries.Style.CornerDiameter = 4;
            this.gpTimeEntries.Style.CornerType = eCornerType.Rounded;
            this.gpTimeEntries.Style.TextAlignment = eStyleTextAlignment.Center;
            this.gpTimeEntries.Style.TextColorSchemePart = eColorSchemePart.PanelText;
            this.gpTimeEntries.Style.TextLineAlignment = eStyleTextAlignment.Near;
            this.gpTimeEntries.StyleMouseDown.CornerType = eCornerType.Square;
            this.gpTimeEntries.StyleMouseOver.CornerType = eCornerType.Square;
            this.gpTimeEntries.TabIndex = 2;
            this.gpTimeEntries.Text = "%Istzeiten";
            //
            // lvTimeEntries
            //
            this.lvTimeEntries.AllowColumnReorder = true;
            this.lvTimeEntries.BackColor = Color.White;
            this.lvTimeEntries.Border.Class = "ListViewBorder";
            this.lvTimeEntries.Border.CornerType = eCornerType.Square;
            this.lvTimeEntries.Columns.AddRange(new ColumnHeader[] { this.Img, this.User, this.DateFrom, this.DateUntil, this.Hours, this.Work, this.Charged, this.ModifiedBy });
            this.lvTimeEntries.DisabledBackColor = Color.Empty;
            this.lvTimeEntries.Dock = DockStyle.Fill;
            this.lvTimeEntries.ForeColor = Color.Black;
            this.lvTimeEntries.FullRowSelect = true;
            this.lvTimeEntries.GridLines = true;
            this.lvTimeEntries.HideSelection = false;
            this.lvTimeEntries.Location = new Point(0, 27);
            this.lvTimeEntries.Margin = new Padding(5);
            this.lvTimeEntries.Name = "lvTimeEntries";
            this.lvTimeEntries.Size = new Size(630, 201);
            this.lvTimeEntries.TabIndex = 0;
            this.lvTimeEntries.UseCompatibleStateImageBehavior = false;
            this.lvTimeEntries.View = View.Details;
            this.lvTimeEntries.SelectedIndexChanged += new EventHandler(this.lvTimeEntries_SelectedIndexChanged);
            this.lvTimeEntries.DoubleClick += new EventHandler(this.lvTimeEntries_DoubleClick);
            this.lvTimeEntries.ColumnReordered += new ColumnReorderedEventHandler(this.lvTimeEntries_ColumnReordered);
            //
            // Img
            //
            this.Img.Text = "";
            this.Img.Width = 22;
            //
            // User
            //
            this.User.Text = "Benutzer";
            this.User.Width = 120;
            //
            // DateFrom
            //
            this.DateFrom.Text = "Datum von";
            this.DateFrom.Width = 75;
            //
            // DateUntil
            //
            this.DateUntil.Text = "Datum bis";
            this.DateUntil.Width = 75;
            //
            // Hours
            //
            this.Hours.Text = "Stunden";
            this.Hours.TextAlign = HorizontalAlignment.Right;
            //
            // Work
            //
            this.Work.Text = "Tätigkeit";
            this.Work.Width = 98;
            //
            // Charged
            //
            this.Charged.Text = "Abgerechnet";
            this.Charged.Width = 80;
            //
            // ModifiedBy
            //
            this.ModifiedBy.Text = "Geändert von";
            this.ModifiedBy.Width = 100;
            //
            // BarDotx
            //
            this.BarDotx.AntiAlias = true;
            this.BarDotx.BackColor = SystemColors.Control;
            this.BarDotx.Dock = DockStyle.Top;
            this.BarDotx.DockSide = eDockSide.Document;
            this.BarDotx.Font = new Font("Segoe UI", 9f);
            this.BarDotx.IsMaximized = false;
            this.BarDotx.Items.AddRange(new BaseItem[] { this.biCreateTimeEntry, this.biEditTimeEntry, this.biSetChargedState, this.biRemoveChargedState, this.biSaveAs, this.biDeleteTimeEntries, this.biRefreshTimeEntries });
            this.BarDotx.Location = new Point(0, 0);
            this.BarDotx.Name = "BarDotx";
            this.BarDotx.RoundCorners = false;
            this.BarDotx.SingleLineColor = Color.Maroon;
            this.BarDotx.Size = new Size(630, 27);
            this.BarDotx.Stretch = true;
            this.BarDotx.Style = eDotNetBarStyle.StyleManagerControlled;
            this.BarDotx.TabIndex = 24;
            this.BarDotx.TabStop = false;
            //
            // biCreateTimeEntry
            //
            this.biCreateTimeEntry.Image = RenvaTix.Properties.Resources.Application16;
            this.biCreateTimeEntry.Name = "biCreateTimeEntry";
            this.biCreateTimeEntry.Shortcuts.Add(eShortcut.F2);
            this.biCreateTimeEntry.Text = "%Add";
            this.biCreateTimeEntry.Click += new EventHandler(this.biCreateTimeEntry_Click);
            //
            // biEditTimeEntry
            //
            this.biEditTimeEntry.BeginGroup = true;
            this.biEditTimeEntry.Image = RenvaTix.Properties.Resources.Application16;
            this.biEditTimeEntry.Name = "biEditTimeEntry";
            this.biEditTimeEntry.Shortcuts.Add(eShortcut.F4);
            this.biEditTimeEntry.Text = "%Delete";
            this.biEditTimeEntry.Click += new EventHandler(this.biEditTimeEntry_Click);
            //
            // biSetChargedState
            //
            this.biSetChargedState.BeginGroup = true;
            this.biSetChargedState.Image = RenvaTix.Properties.Resources.Application16;
            this.biSetChargedState.Name = "biSetChargedState";
            this.biSetChargedState.Text = "%Delete";
            this.biSetChargedState.Click += new EventHandler(this.biSetChargedState_Click);
            //
            // biRemoveChargedState
            //
            this.biRemoveChargedState.Image = RenvaTix.Properties.Resources.Application16;
            this.biRemoveChargedState.Name = "biRemoveChargedState";
            this.biRemoveChargedState.Text = "%Delete";
            this.biRemoveChargedState.Click += new EventHandler(this.biRemoveChargedState_Click);
            //
            // biSaveAs
            //
            this.biSaveAs.BeginGroup = true;
            this.biSaveAs.Image = RenvaTix.Properties.Resources.Application16;
            this.biSaveAs.Name = "biSaveAs";
            this.biSaveAs.Text = "%Delete";
            this.biSaveAs.Click += new EventHandler(this.biSaveAs_Click);
            //
            // biDeleteTimeEntries
            //
            this.biDeleteTimeEntries.BeginGroup = true;
            this.biDeleteTimeEntries.Image = RenvaTix.Properties.Resources.Application16;
            this.biDeleteTimeEntries.Name = "biDeleteTimeEntries";
            this.biDeleteTimeEntries.Shortcuts.Add(eShortcut.Del);
            this.biDeleteTimeEntries.Text = "%Delete";
            this.biDeleteTimeEntries.Click += new EventHandler(this.biDeleteTimeEntries_Click);
            //
            // biRefreshTimeEntries
            //
            this.biRefreshTimeEntries.BeginGroup = true;
            this.biRefreshTimeEntries.Image = RenvaTix.Properties.Resources.Application16;
            this.biRefreshTimeEntries.Name = "biRefreshTimeEntries";
            this.biRefreshTimeEntries.Text = "%Delete";
            this.biRefreshTimeEntries.Visible = false;
            this.biRefreshTimeEntries.Click += new EventHandler(this.biRefreshTimeEntries_Click);
            //
            // lblItem
            //
            this.lblItem.BackgroundStyle.BorderBottomColor = Color.White;
            this.lblItem.BackgroundStyle.BorderBottomWidth = 1;
            this.lblItem.BackgroundStyle.CornerType = eCornerType.Square;
            this.lblItem.Dock = DockStyle.Top;
            this.lblItem.Font = new Font("Microsoft Sans Serif", 11.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.lblItem.Image = RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new Point(0, 0);
            this.lblItem.Margin = new Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new Size(644, 36);
            this.lblItem.TabIndex = 23;
            this.lblItem.Text = "%Istzeiten für Prüfung";
            //
            // frmTimeEntriesDialog
            //
            this.AutoScaleDimensions = new SizeF(96f, 96f);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(644, 326);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.Margin = new Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new Size(660, 365);
            this.Name = "frmTimeEntriesDialog";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "frmTimeEntriesDialog";
            this.FormClosing += new FormClosingEventHandler(this.frmTimeEntriesDialog_FormClosing);
            this.PanelEx1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.gpTimeEntries.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.BarDotx).EndInit();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Localizes captions, icons and tooltips, then restores column order and widths and fills
        /// the list. Column 0 keeps its empty caption because it is the icon column.
        /// </summary>
        public void SetupControls()
        {
            Logging.TraceEnterMethods(this);
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + LanguageHandler.AllText.Labels.T_TimeEntries;
            gpTimeEntries.Text = LanguageHandler.AllText.Labels.T_KeyedInTimes;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Close;

            // Itemheader
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("time-table");
            // The header names the assessment so the user sees which assessment's entries are
            // listed.
            lblItem.Text = LanguageHandler.AllText.Labels.T_TimeEntries + " (" + AssessmentRecord.Name + ")";

            // Listview
            lvTimeEntries.SmallImageList = moAMEngine.AppHandler.IconHandler.ImageList();

            // Toolbar
            biCreateTimeEntry.Image = moAMEngine.AppHandler.IconHandler.GetImage("add");
            biCreateTimeEntry.Tooltip = LanguageHandler.AllText.Labels.T_CreateTimeEntry + "...";
            biEditTimeEntry.Image = moAMEngine.AppHandler.IconHandler.GetImage("edit");
            biEditTimeEntry.Tooltip = LanguageHandler.AllText.Labels.T_EditTimeEntry + "...";
            biSetChargedState.Image = moAMEngine.AppHandler.IconHandler.GetImage("coin_euro-ok2");
            biSetChargedState.Tooltip = LanguageHandler.AllText.Labels.T_SetChargedStates;
            biRemoveChargedState.Image = moAMEngine.AppHandler.IconHandler.GetImage("coin_euro-delay");
            biRemoveChargedState.Tooltip = LanguageHandler.AllText.Labels.T_RemoveChargedStates;
            biSaveAs.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download");
            biSaveAs.Tooltip = LanguageHandler.AllText.Labels.T_Download + "...";
            biDeleteTimeEntries.Image = moAMEngine.AppHandler.IconHandler.GetImage("delete");
            biDeleteTimeEntries.Tooltip = LanguageHandler.AllText.Labels.T_DeleteTimeEntries;
            biRefreshTimeEntries.Image = moAMEngine.AppHandler.IconHandler.GetImage("refresh");
            biRefreshTimeEntries.Tooltip = LanguageHandler.AllText.Labels.T_RefreshUC;

            // Columnheaders
            lvTimeEntries.Columns[1].Text = LanguageHandler.AllText.Labels.T_User;
            // Indexes here follow the column collection order set in InitializeComponent, not the
            // user's display order, so they stay valid after columns are reordered.
            lvTimeEntries.Columns[2].Text = LanguageHandler.AllText.Labels.T_DateFrom;
            lvTimeEntries.Columns[3].Text = LanguageHandler.AllText.Labels.T_DateUntil;
            lvTimeEntries.Columns[4].Text = LanguageHandler.AllText.Labels.T_Hours;
            lvTimeEntries.Columns[5].Text = LanguageHandler.AllText.Labels.T_Work;
            lvTimeEntries.Columns[6].Text = LanguageHandler.AllText.Labels.T_Charged;
            lvTimeEntries.Columns[7].Text = LanguageHandler.AllText.Labels.T_ModifiedBy;

            // Order must be restored before FillListview runs, because each subitem's Tag is
            // copied from its column's DisplayIndex when the row is built.
            RestoreColOrder();
            RestoreColSizes();

            // Fill liste
            FillListview(false);

            // Button
            btnDownloadfolder.Text = LanguageHandler.AllText.Labels.T_DownloadFolder;

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Rebuilds all rows from the stored entries of the assessment. With pbKeepSelectedItems
        /// true the currently selected entry IDs are reselected; otherwise a non-empty poID selects
        /// that entry. Ends by setting toolbar availability from the row count and the assessment
        /// state.
        /// </summary>
        private void FillListview(bool pbKeepSelectedItems, Guid poID = new Guid())
        {
            Logging.TraceEnterMethods(this);

            // IDs are captured before Items.Clear, because the selected ListViewItems and their
            // Tags are gone afterwards.
            List<Guid> sSelectedRows = new List<Guid>();
            if (pbKeepSelectedItems)
            {
                foreach (ListViewItem oLI in lvTimeEntries.SelectedItems)
                {
                    sSelectedRows.Add(((TimeEntriesRecord)oLI.Tag).ID);
                }
            }
            else if (poID != Guid.Empty)
                sSelectedRows.Add(poID);

            lvTimeEntries.Items.Clear();

            // Each rebuild reads entries again through the engine, so edits made elsewhere show up
            // here.
            List<TimeEntriesRecord> moTimeEntries = moAMEngine.TimeEntriesRead(AssessmentRecord.ID);
            foreach (TimeEntriesRecord oRecTE in moTimeEntries)
            {
                // The user is re-read for every entry to compare the stored user name with the
                // master data.
                UsersRecord oUser = moAMEngine.DAOReadUser(oRecTE.UserID);
                if (oUser != null)
                {
                    // hat sich der Benutzername in den Stammdaten geändert ?
                    if ((oUser.Name ?? "") != (oRecTE.UserName ?? ""))
                    {
                        // When the master name differs, the entry is updated and written back at
                        // once, one write per changed entry, so the list and the store show the
                        // current name.
                        oRecTE.UserName = oUser.Name;
                        moAMEngine.TimeEntriesWrite(new List<TimeEntriesRecord> { oRecTE });
                    }
                }

                // The record object itself is the row Tag; edit, delete and charge actions change
                // this instance and pass it to TimeEntriesWrite.
                ListViewItem oLVI = new ListViewItem() { Tag = oRecTE };

                // Runs over columns 1 to Count-1 (1 to 7 with eight columns), adding seven
                // subitems after the item's own subitem 0, so each row has one subitem per column.
                for (int i = 1; i <= lvTimeEntries.Columns.Count - 1; i++)
                {
                    string s = string.Empty;
                    // The switch keys on the column's position in the collection, so text lands
                    // under the right header whatever the display order is.
                    switch (i)
                    {
                        case 1:
                            s = oRecTE.UserName;
                            break;
                        case 2:
                            // "d" formats dates with the current culture's short date pattern.
                            s = oRecTE.BeginDate.ToString("d");
                            break;
                        case 3:
                            s = oRecTE.EndDate.ToString("d");
                            break;
                        case 4:
                            s = oRecTE.Hours.ToString();
                            break;
                        case 5:
                            s = oRecTE.Description;
                            break;
                        case 6:
                            // The charged flag is shown as the localized yes or no text, and the
                            // CSV export writes that text.
                            s = oRecTE.ChargedFlag ? LanguageHandler.AllText.Labels.T_Yes : LanguageHandler.AllText.Labels.T_No;
                            break;
                        case 7:
                            s = oRecTE.ModifiedBy;
                            break;
                    }
                    // Icon and the tag of subitem 0 are set once per row, on the first pass of the
                    // loop.
                    if (i == 1) // Image + DisplayIndex
                    {
                        oLVI.ImageKey = "time";
                        // Display index 0 marks the image subitem, and CSV export skips keys equal
                        // to 0. For this reason ColumnReordered cancels any move from or to
                        // display index 0.
                        oLVI.SubItems[0].Tag = 0;
                    }
                    // Tag holds the column's current display index; lvTimeEntries_ColumnReordered
                    // shifts these values and biSaveAs_Click sorts by them.
                    ListViewItem.ListViewSubItem oSI = new ListViewItem.ListViewSubItem()
                    {
                        Text = s,
                        Tag = lvTimeEntries.Columns[i].DisplayIndex
                    };
                    oLVI.SubItems.Add(oSI);
                }
                lvTimeEntries.Items.Add(oLVI);
                // zu bewahrende Selektierung oder letzten Datensatz selektieren (sortiert nach Datum absteigend)
                if (sSelectedRows.Contains(((TimeEntriesRecord)oLVI.Tag).ID))
                    oLVI.Selected = true;
            }

            // A stopped assessment accepts no new entries.
            biCreateTimeEntry.Enabled = AssessmentRecord.State != AssessmentsRecord.AssessmentState.Stopped;
            if (lvTimeEntries.Items.Count > 0)
            {
                // For a stopped assessment the whole list is disabled, so nothing can be selected
                // or double-clicked for editing.
                lvTimeEntries.Enabled = AssessmentRecord.State != AssessmentsRecord.AssessmentState.Stopped;
                if (AssessmentRecord.State == AssessmentsRecord.AssessmentState.Stopped)
                {
                    // Clears the selection of the first row so a stopped assessment does not start
                    // with row 0 highlighted.
                    lvTimeEntries.Items[0].Selected = false;
                }
                else if (poID != Guid.Empty)
                {
                    // With a requested ID, row 0 stays selected only if it is that entry; the
                    // matching row was already selected in the loop above.
                    lvTimeEntries.Items[0].Selected = ((TimeEntriesRecord)lvTimeEntries.Items[0].Tag).ID == poID;
                }
                else
                {
                    // With no kept selection and no requested ID, the first row becomes selected;
                    // with kept rows, row 0 is selected only when its record was kept.
                    lvTimeEntries.Items[0].Selected = !pbKeepSelectedItems || sSelectedRows.Contains(((TimeEntriesRecord)lvTimeEntries.Items[0].Tag).ID);
                }

                // Runs after the selection changes above have raised SelectedIndexChanged, so edit
                // and delete availability ends up set from the assessment state alone.
                biEditTimeEntry.Enabled = AssessmentRecord.State != AssessmentsRecord.AssessmentState.Stopped;
                biDeleteTimeEntries.Enabled = AssessmentRecord.State != AssessmentsRecord.AssessmentState.Stopped;
                biSaveAs.Enabled = true;
            }
            else
            {
                // With no rows, only creating stays possible; edit, delete, export and both charge
                // actions are turned off.
                biEditTimeEntry.Enabled = false;
                biDeleteTimeEntries.Enabled = false;
                biSaveAs.Enabled = false;
                biSetChargedState.Enabled = false;
                biRemoveChargedState.Enabled = false;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves column order, widths and form settings, then releases the lock. The lock cleanup
        /// sits outside the try block, so it still runs when saving the settings fails.
        /// </summary>
        private void frmTimeEntriesDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                SaveColOrder();
                SaveColSizes();

                moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
            }
            catch (Exception exc)
            {
                // Messages starting with "INF_" (any letter case) count as information: they are
                // logged without the prefix and shown to the user in full instead of going to the
                // general exception handler.
                if (exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("FormClosing: {0}", exc.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, exc.Message);
                }
                else
                {
                    moLogger.Error<Exception>("FormClosing: {0}", exc);
                    moFrmMain.HandleException(this, exc);
                }
            }

            // The timer is stopped before the lock is released, so no later tick can refresh the
            // lock again.
            if (moLockTimer != null)
            {
                moLockTimer.Stop();
                moLockTimer.Dispose();
            }
            // Going through the property detaches the Tick handler from the disposed timer.
            moLockTimer = null;
            // Releases the edit lock on the assessment that setAssessmentLock took.
            moAMEngine.UnLock(AMEngine.Engine.LockTarget.Assessment, AssessmentRecord.ID);

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Entry point for callers: stores engine and main form, returns Cancel without showing
        /// anything if the assessment is gone, otherwise prepares the form, locks the assessment
        /// and shows it modally with the main form as owner.
        /// </summary>
        public DialogResult ShowDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain)
        {
            Logging.TraceEnterMethods(this);

            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;

            // Prüfung archivierte oder gelöschte Messung
            if (AssessmentRecord != null)
            {
                AssessmentsRecord oAR = new AssessmentsRecord();
                // The ref argument receives the freshly read record; only the return value decides
                // whether the dialog opens.
                if (IsAssessmentDeleted(ref oAR, AssessmentRecord))
                {
                    Logging.TraceLeaveMethods(this);
                    return DialogResult.Cancel;
                }
            }

            // Settings
            moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this, null);

            // Verzeichnise
            msDownloadFolder = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;

            // Controls anpassen
            SetupControls();

            setAssessmentLock();

            Logging.TraceLeaveMethods(this);

            // Calls the base ShowDialog(owner), which blocks until the dialog closes; FormClosing
            // has already released the lock by the time it returns.
            return ShowDialog(moFrmMain);
        }

        /// <summary>
        /// Starts or renews the lock on the assessment for RecordLockDuration and starts a timer
        /// that renews it every RecordLockTimerInterval. The interval needs to be shorter than the
        /// duration, or the lock can expire between ticks.
        /// </summary>
        private void setAssessmentLock()
        {
            Logging.TraceEnterMethods(this);

            // Reparatur abgelaufener timeouts
            moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, AssessmentRecord.ID, moFrmMain.RecordLockDuration);

            // Timer ans Laufen bringen
            moLockTimer = new Timer() { Interval = moFrmMain.RecordLockTimerInterval };
            // Assigning through the property attached moLockTimer_Tick, so each tick renews the
            // lock.
            moLockTimer.Start();

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Renews the assessment lock on each timer tick while the dialog is open.
        /// </summary>
        private void moLockTimer_Tick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                // Uses the same duration as setAssessmentLock, so each tick pushes expiry forward
                // by a full lock period.
                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, AssessmentRecord.ID, moFrmMain.RecordLockDuration);
            }
            catch (Exception exc1)
            {
                // The timer is stopped on the first failure, so a lasting error is reported once
                // instead of on every tick; the lock is not renewed after that.
                moLockTimer.Stop();
                moLogger.Error<Exception>("moLockTimer_Tick: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Re-reads the assessment by ID; a null result means it was archived or deleted. In that
        /// case the user is told by name, AssessmentDeleted is set and true is returned.
        /// </summary>
        private bool IsAssessmentDeleted(ref AssessmentsRecord poARByRef, AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            bool bRetVal = false;

            poARByRef = moAMEngine.DAOReadAssessmentById(poAR.ID);
            if (poARByRef == null)
            {
                string sMessage = string.Format(LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, poAR.Name);
                moFrmMain.InfoMsgDialog(this, sMessage);
                bRetVal = true;
                AssessmentDeleted = true;
            }

            Logging.TraceLeaveMethods(this);
            return bRetVal;
        }

        /// <summary>
        /// After a yes/no confirmation, soft-deletes every selected entry by setting DeletedFlag
        /// with a fresh modify stamp, writes them in one call and rebuilds the list without the old
        /// selection.
        /// </summary>
        private void biDeleteTimeEntries_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (MessageBoxEx.Show(moFrmMain,
                                    LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedTimeEntriesYN,
                                    LanguageHandler.AllText.Labels.T_Delete,
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    Cursor.Current = Cursors.WaitCursor;

                    List<TimeEntriesRecord> oTERs = new List<TimeEntriesRecord>();
                    // With no rows selected, an empty list is written and the list is simply
                    // rebuilt.
                    foreach (ListViewItem oLI in lvTimeEntries.SelectedItems)
                    {
                        ((TimeEntriesRecord)oLI.Tag).DeletedFlag = true;
                        ((TimeEntriesRecord)oLI.Tag).ModifyDate = DateTime.Now;
                        ((TimeEntriesRecord)oLI.Tag).ModifiedBy = moAMEngine.CurrentWinUser;
                        // The records are changed in place through the row Tags, so the same
                        // instances go to TimeEntriesWrite.
                        oTERs.Add((TimeEntriesRecord)oLI.Tag);
                    }

                    moAMEngine.TimeEntriesWrite(oTERs);
                    // Passing false means no kept selection and no ID, so the first remaining row
                    // is selected.
                    FillListview(false);
                }
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biDeleteTimeEntries: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            // The cursor is reset outside the try block, so it is restored after success, a "No"
            // answer and an exception alike.
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Exports all rows, not only selected ones, as a semicolon-separated CSV in code page 1252
        /// with every field in double quotes, then opens the file in Excel or the default
        /// application.
        /// </summary>
        private void biSaveAs_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            using (SaveFileDialog oSFD = new SaveFileDialog())
            {
                try
                {
                    // Default name is the assessment name with invalid file name characters
                    // replaced by '_', then "_", the localized time entries label and ".csv".
                    oSFD.FileName = AssessmentRecord.Name.CleanInvalidFilenameChars('_')
                        + "_" + LanguageHandler.AllText.Labels.T_TimeEntries + ".csv";
                    oSFD.InitialDirectory = msDownloadFolder;
                    oSFD.Filter = LanguageHandler.AllText.Labels.T_CSVFile + "|*.csv";
                    oSFD.OverwritePrompt = true;

                    if (oSFD.ShowDialog() == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;

                        // Remembers the chosen folder for later exports and for the download
                        // folder button.
                        msDownloadFolder = Path.GetDirectoryName(oSFD.FileName);

                        StringBuilder sbCSVData = new StringBuilder();
                        // Keys are display indexes, so iterating the sorted dictionary yields
                        // columns in on-screen order. Example: if Hours was dragged to display
                        // index 2, the header reads User;Hours;DateFrom;DateUntil;...
                        SortedDictionary<int, string> dicCols = new SortedDictionary<int, string>();

                        // Column Headers
                        foreach (ColumnHeader oCH in lvTimeEntries.Columns)
                        {
                            dicCols.Add(oCH.DisplayIndex, oCH.Text);
                        }
                        var csvformat = '\"';
                        string csvrow = "";
                        bool First = true;
                        foreach (KeyValuePair<int, string> oCol in dicCols)
                        {
                            // Key 0 is the icon column, which is left out of the export.
                            if (oCol.Key > 0)   // ohne Image
                            {
                                if (!First)
                                    csvrow += ';';
                                else
                                    First = false;
                                // Embedded double quotes are turned into single quotes, so a field
                                // can never end its own quoting.
                                csvrow += csvformat + oCol.Value.Replace("\"", "'") + csvformat;
                            }
                        }
                        sbCSVData.AppendLine(csvrow);

                        // Rows
                        foreach (ListViewItem oLVI in lvTimeEntries.Items)
                        {
                            // The dictionary is reused per row, keyed by each subitem's Tag, which
                            // matches the header order as long as the Tags track the column
                            // display indexes.
                            dicCols.Clear();
                            foreach (ListViewItem.ListViewSubItem oSI in oLVI.SubItems)
                            {
                                // Two subitems with the same Tag would throw here on the duplicate
                                // key, so lvTimeEntries_ColumnReordered must keep the Tags
                                // distinct.
                                dicCols.Add(Convert.ToInt32(oSI.Tag), oSI.Text);
                            }

                            csvrow = "";
                            First = true;
                            foreach (KeyValuePair<int, string> oCol in dicCols)
                            {
                                if (oCol.Key > 0)   // ohne Image
                                {
                                    if (!First)
                                        csvrow += ';';
                                    else
                                        First = false;
                                    csvrow += csvformat + oCol.Value.Replace("\"", "'") + csvformat;
                                }
                            }
                            sbCSVData.AppendLine(csvrow);
                        }

                        // Code page 1252 is used instead of UTF-8; characters outside it cannot be
                        // written as they are.
                        using (var streamWriter = new StreamWriter(oSFD.FileName, false, Encoding.GetEncoding(1252)))
                        {
                            streamWriter.Write(sbCSVData.ToString());
                            streamWriter.Close();
                        }

                        bool bIsCSVOpen = false;
                        // Excel is tried only when the main form reports it available; otherwise
                        // the user gets a notice and the file opens in the default application.
                        if (moFrmMain.ExcelIsAvailable)
                        {
                            Process processChart = new Process();
                            processChart.StartInfo.UseShellExecute = true;
                            processChart.StartInfo.RedirectStandardOutput = false;
                            // The bare name "Excel" is resolved by the shell because
                            // UseShellExecute is true; the file path is quoted so paths with
                            // spaces arrive as one argument.
                            processChart.StartInfo.FileName = "Excel";
                            processChart.StartInfo.Arguments = '\"' + oSFD.FileName + '\"';
                            try
                            {
                                processChart.Start();
                                processChart.Dispose();
                                bIsCSVOpen = true;
                            }
                            catch (Exception)
                            {
                                // open with default app
                            }
                        }
                        else
                        {
                            string sCaption = LanguageHandler.AllText.Labels.T_OpenCSV;
                            moFrmMain.ExclamationMsg(this, LanguageHandler.AllText.Messages.Informations.T_ExcelIsNotInstalled + Environment.NewLine +
                                                            Environment.NewLine + LanguageHandler.AllText.Messages.Informations.T_OpenWithExcelFailure, sCaption);
                        }

                        // Reached when Excel is missing or its start threw; the shell opens the
                        // CSV with whatever application is associated with .csv.
                        if (!bIsCSVOpen)
                        {
                            // Open CSV with default Application
                            Process proc = new System.Diagnostics.Process();
                            proc.StartInfo.UseShellExecute = true;
                            proc.StartInfo.FileName = oSFD.FileName;
                            proc.StartInfo.RedirectStandardOutput = false;
                            proc.Start();
                            proc.Dispose();
                        }
                    }
                }
                catch (Exception exc1)
                {
                    moLogger.Error<Exception>("biSaveAs_Click: {0}", exc1);
                    moFrmMain.HandleException(this, exc1);
                }
                // Runs after success, a cancelled file dialog or a handled exception, always
                // inside the using block.
                Cursor.Current = Cursors.Default;
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Opens the entry dialog in create mode; on OK builds a new record from its controls,
        /// writes it and rebuilds the list with the new entry selected.
        /// </summary>
        private void biCreateTimeEntry_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                frmTimeEntryCUDialog TimeEntryCUDialog = new frmTimeEntryCUDialog
                {
                    Assessment = AssessmentRecord
                };

                if (TimeEntryCUDialog.ShowDialogCreate(moAMEngine, this, moFrmMain) == DialogResult.OK)
                {

                    // A new Guid is created here, not by the dialog; TaskID links the entry to the
                    // assessment, so TimeEntriesRead returns it on the next fill.
                    TimeEntriesRecord oTER = new TimeEntriesRecord()
                    {
                        ID = Guid.NewGuid(),
                        TaskID = AssessmentRecord.ID,
                        UserName = TimeEntryCUDialog.UserName,
                        UserID = TimeEntryCUDialog.UserID,
                        WinUser = TimeEntryCUDialog.WinLogin,
                        BeginDate = TimeEntryCUDialog.dtStartDate.Value,
                        EndDate = TimeEntryCUDialog.dtEndDate.Value,
                        Hours = TimeEntryCUDialog.dblHours.Value,
                        Description = TimeEntryCUDialog.txtWork.Text,
                        ModifyDate = DateTime.Now,
                        ModifiedBy = moAMEngine.CurrentWinUser,
                        ChargedFlag = TimeEntryCUDialog.chkCharged.Checked
                    };

                    moAMEngine.TimeEntriesWrite(new List<TimeEntriesRecord> { oTER });
                    // Passing the new ID makes FillListview select the created row instead of the
                    // first one.
                    FillListview(false, oTER.ID);
                }
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biCreateTimeEntry_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Opens the entry dialog in edit mode for the first selected row and, on OK, writes the
        /// dialog's TimeEntry and rebuilds the list keeping the selection. Double-click also lands
        /// here.
        /// </summary>
        private void biEditTimeEntry_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                frmTimeEntryCUDialog TimeEntryCUDialog = new frmTimeEntryCUDialog();
                // Indexing SelectedItems[0] assumes at least one selected row; an exception goes
                // to the catch below.
                if (lvTimeEntries.SelectedItems[0].Tag != null)
                {
                    // The dialog receives the same record instance that the row holds.
                    TimeEntryCUDialog.TimeEntry = (TimeEntriesRecord)lvTimeEntries.SelectedItems[0].Tag;
                    // Editiere TimeEntry
                    if (TimeEntryCUDialog.ShowDialogEdit(moAMEngine, this, moFrmMain) == DialogResult.OK)
                    {
                        moAMEngine.TimeEntriesWrite(new List<TimeEntriesRecord> { TimeEntryCUDialog.TimeEntry });
                        // Keeping the selection reselects the edited entry after the rebuild.
                        FillListview(true);
                    }
                }
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biEditTimeEntry_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }

            Logging.TraceLeaveMethods(this);
        }

        #region Listview Events

        // <--- Listview Events ---

        private void lvTimeEntries_SelectedIndexChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Edit needs exactly one selected row, while delete and both charge actions work
                // on any number of rows.
                if (lvTimeEntries.SelectedItems.Count > 0)
                {
                    biEditTimeEntry.Enabled = lvTimeEntries.SelectedItems.Count == 1;
                    biDeleteTimeEntries.Enabled = true;
                    biSaveAs.Enabled = true;
                    biSetChargedState.Enabled = true;
                    biRemoveChargedState.Enabled = true;
                }
                else
                {
                    biEditTimeEntry.Enabled = false;
                    biDeleteTimeEntries.Enabled = false;
                    biSetChargedState.Enabled = false;
                    biRemoveChargedState.Enabled = false;
                    // Export covers all rows, so it stays available without a selection as long as
                    // the list has rows.
                    biSaveAs.Enabled = lvTimeEntries.Items.Count > 0;
                }
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("lvTimeEntries_SelectedIndexChanged: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void lvTimeEntries_DoubleClick(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                // Double-click reuses the edit handler, including its single-row assumption and
                // error handling.
                biEditTimeEntry_Click(sender, e);
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("lvTimeEntries_DoubleClick: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }

            Logging.TraceLeaveMethods(this);
        }
        #endregion

        /// <summary>
        /// Opens Windows Explorer at the current download folder.
        /// </summary>
        private void btnDownloadfolder_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                System.Diagnostics.Process.Start("explorer.exe", msDownloadFolder);
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("btnDownloadfolder_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }

            Logging.TraceLeaveMethods(this);
        }

        #region Listview-Dimensionen
        /// <summary>
        /// Stores each column's width under "lvTimeEntries.CS_&lt;n&gt;", where n is the column's
        /// position in the collection, not its display index.
        /// </summary>
        private void SaveColSizes()
        {
            Logging.TraceEnterMethods(this);

            int idx = 0;
            foreach (ColumnHeader oCH in lvTimeEntries.Columns)
            {
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvTimeEntries.Name + ".CS_" + idx.ToString(), oCH.Width);
                idx += 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Reads widths back under the same keys as SaveColSizes, using the designer width as
        /// default when nothing is stored.
        /// </summary>
        private void RestoreColSizes()
        {
            Logging.TraceEnterMethods(this);

            int idx = 0;
            foreach (ColumnHeader oCH in lvTimeEntries.Columns)
            {
                oCH.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvTimeEntries.Name + ".CS_" + idx.ToString(), oCH.Width);
                idx += 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Reads display indexes back under "lvTimeEntries.CO_&lt;n&gt;", using the current index
        /// as default; SetupControls runs it before FillListview so the subitem Tags see the
        /// restored order.
        /// </summary>
        private void RestoreColOrder()
        {
            Logging.TraceEnterMethods(this);

            int idx = 0;
            foreach (ColumnHeader oCH in lvTimeEntries.Columns)
            {
                oCH.DisplayIndex = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvTimeEntries.Name + ".CO_" + idx.ToString(), oCH.DisplayIndex);
                idx += 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves each column's display index under the key of its collection position, the
        /// counterpart of RestoreColOrder.
        /// </summary>
        private void SaveColOrder()
        {
            Logging.TraceEnterMethods(this);

            int idx = 0;
            foreach (ColumnHeader oCH in lvTimeEntries.Columns)
            {
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvTimeEntries.Name + ".CO_" + idx.ToString(), oCH.DisplayIndex);
                idx += 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Keeps every subitem's Tag equal to its column's display index while the user drags
        /// columns, so the CSV export follows the screen. Moves involving display index 0 are
        /// cancelled, so the icon column stays first.
        /// </summary>
        private void lvTimeEntries_ColumnReordered(object sender, ColumnReorderedEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (e.OldDisplayIndex == 0 || e.NewDisplayIndex == 0)
                {
                    e.Cancel = true;
                }
                else
                {
                    // The shift is applied to every row, because each row carries its own copy of
                    // the display indexes.
                    foreach (ListViewItem oLVI in lvTimeEntries.Items)
                    {
                        foreach (ListViewItem.ListViewSubItem oLVISI in oLVI.SubItems)
                        {
                            // Moving right, the moved column takes the new index and those in
                            // between shift left. Example: a move from 2 to 4 turns Tag 2 into 4,
                            // Tag 3 into 2 and Tag 4 into 3.
                            if (e.NewDisplayIndex > e.OldDisplayIndex)
                            {
                                if (Convert.ToInt32(oLVISI.Tag) == e.OldDisplayIndex)
                                    oLVISI.Tag = e.NewDisplayIndex;
                                else if (Convert.ToInt32(oLVISI.Tag) > e.OldDisplayIndex && Convert.ToInt32(oLVISI.Tag) <= e.NewDisplayIndex)
                                    oLVISI.Tag = Convert.ToInt32(oLVISI.Tag) - 1;
                            }
                            else
                            {
                                // Moving left, the moved column takes the new index and those in
                                // between shift right. Example: a move from 4 to 2 turns Tag 4
                                // into 2, Tag 2 into 3 and Tag 3 into 4.
                                if (Convert.ToInt32(oLVISI.Tag) == e.OldDisplayIndex)
                                    oLVISI.Tag = e.NewDisplayIndex;
                                else if (Convert.ToInt32(oLVISI.Tag) < e.OldDisplayIndex && Convert.ToInt32(oLVISI.Tag) >= e.NewDisplayIndex)
                                    oLVISI.Tag = Convert.ToInt32(oLVISI.Tag) + 1;
                            }
                        }
                    }
                }
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("lvTimeEntries_ColumnReordered: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            Logging.TraceLeaveMethods(this);
        }

        #endregion Listview-Dimensionen

        /// <summary>
        /// Clears the charged flag on all selected entries with a fresh modify stamp, writes them
        /// in one call and rebuilds the list keeping the selection.
        /// </summary>
        private void biRemoveChargedState_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                List<TimeEntriesRecord> oTERs = new List<TimeEntriesRecord>();
                foreach (ListViewItem oLI in lvTimeEntries.SelectedItems)
                {
                    ((TimeEntriesRecord)oLI.Tag).ChargedFlag = false;
                    ((TimeEntriesRecord)oLI.Tag).ModifyDate = DateTime.Now;
                    ((TimeEntriesRecord)oLI.Tag).ModifiedBy = moAMEngine.CurrentWinUser;
                    oTERs.Add((TimeEntriesRecord)oLI.Tag);
                }

                // All selected records go to the store in a single write.
                moAMEngine.TimeEntriesWrite(oTERs);
                // Keeping the selection lets the user change the same rows again right away.
                FillListview(true);
                // Both charge actions are turned on again after the rebuild, whatever the rebuild
                // set for them.
                biSetChargedState.Enabled = true;
                biRemoveChargedState.Enabled = true;
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biRemoveChargedState_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Sets the charged flag on all selected entries, mirroring biRemoveChargedState_Click:
        /// modify stamp, one write, rebuild keeping the selection, both charge buttons on.
        /// </summary>
        private void biSetChargedState_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                List<TimeEntriesRecord> oTERs = new List<TimeEntriesRecord>();
                foreach (ListViewItem oLI in lvTimeEntries.SelectedItems)
                {
                    ((TimeEntriesRecord)oLI.Tag).ChargedFlag = true;
                    ((TimeEntriesRecord)oLI.Tag).ModifyDate = DateTime.Now;
                    ((TimeEntriesRecord)oLI.Tag).ModifiedBy = moAMEngine.CurrentWinUser;
                    oTERs.Add((TimeEntriesRecord)oLI.Tag);
                }

                // Stamped records are written together, so one call covers the whole selection.
                moAMEngine.TimeEntriesWrite(oTERs);
                FillListview(true);
                biSetChargedState.Enabled = true;
                biRemoveChargedState.Enabled = true;
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biSetChargedState_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Reloads the entries from the store without keeping the selection, so the first row
        /// becomes selected.
        /// </summary>
        private void biRefreshTimeEntries_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                FillListview(false);
            }
            catch (Exception exc1)
            {
                moLogger.Error<Exception>("biRefreshTimeEntries_Click: {0}", exc1);
                moFrmMain.HandleException(this, exc1);
            }
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this);
        }
    }
}
