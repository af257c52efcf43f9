/*
 * Implements a modal dialog for creating or editing one time entry: a user, a from and to date, an
 * hour count, a description and a charged flag. The caller opens it through ShowDialogEdit or
 * ShowDialogCreate; each stores the engine and main form, fills the controls and then calls
 * SetupControls, which sets labels and icons and finally raises mbDTPickerInitialized. Every
 * change handler does nothing until that flag is set, so values loaded before setup do not count
 * as edits; afterwards each change sets mbRecordChanged and enables OK only while a user is
 * selected. The date handlers keep the end date at or after the start date, and the hour handlers
 * cap hours at 24 per covered day. On close, edit mode copies the control values back into
 * TimeEntry, while create mode only exposes the chosen user through UserName, WinLogin and UserID.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using auditDAO.Records;
using DevComponents.DotNetBar;
using PritaNex;
using AMEngine.Helper;
using DevComponents.AdvTree;
using DevComponents.DotNetBar.Controls;
using DevComponents.Editors;
using NLog;
using RenviVik;
using System.Collections.Generic;

namespace RenvaTix.GUI.ModalForms
{
    using static PritaNex.Handler;
    /// <summary>
    /// Holds its working state in the m-prefixed fields, which the Show methods, SetupControls and
    /// the event handlers read and write in turn.
    /// </summary>
    public class frmTimeEntryCUDialog : Form
    {
        readonly private Logger moLogger = LogManager.GetCurrentClassLogger();

        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal PanelEx PanelEx2;
        internal LabelX lblHours;
        internal PanelEx PanelEx3;
        internal TextBoxX txtWork;
        internal LabelX lblWork;
        internal LabelX lblItem;
        internal LabelX lblUser;
        private PanelEx PanelEx4;
        internal PanelEx PanelEx5;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtStartDate;
        internal LabelX lblBeginDate;
        internal LabelX lblEndDate;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtEndDate;
        internal ComboTree ctTaskUsers;
        internal LabelX lblDummy;
        internal LabelX LabelX1;
        internal CheckBoxX chkCharged;
        internal DoubleInput dblHours;
        /// <summary>
        /// In edit mode, supplies the initial control values and receives the edited values when
        /// the dialog closes with changes.
        /// </summary>
        public TimeEntriesRecord TimeEntry;
        /// <summary>
        /// Checked only for null in create mode: when it is null, no users are loaded and the
        /// dialog is not shown.
        /// </summary>
        public AssessmentsRecord Assessment;
        /// <summary>
        /// UserName, UserID and WinLogin are filled from the selected tree node in
        /// ctTaskUsers_SelectedIndexChanged.
        /// </summary>
        public string UserName;
        public Guid UserID;
        public string WinLogin;

        private AMEngine.Engine moAMEngine;
        private frmMain moFrmMain;
        private string msMsgBoxTitle = "";
        /// <summary>
        /// Set by every change handler once setup is done; it decides both the cancel prompt and
        /// whether edit mode writes back.
        /// </summary>
        private bool mbRecordChanged;
        private bool mbEditMode;
        /// <summary>
        /// Stays false while the Show methods load values and turns true at the end of
        /// SetupControls, which mutes the change handlers during loading.
        /// </summary>
        private bool mbDTPickerInitialized;

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Disposes only the designer container, and only when called from Dispose() rather
                // than from a finalizer.
                if (disposing && components != null)
                    components.Dispose();
            }
            finally
            {
                // Runs in finally so the base form is disposed even if the container's dispose
                // throws.
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.PanelEx1 = new PanelEx();
            this.btnOK = new ButtonX();
            this.btnCancel = new ButtonX();
            this.PanelEx2 = new PanelEx();
            this.chkCharged = new CheckBoxX();
            this.LabelX1 = new LabelX();
            this.dblHours = new DoubleInput();
            this.lblHours = new LabelX();
            this.PanelEx3 = new PanelEx();
            this.txtWork = new TextBoxX();
            this.lblWork = new LabelX();
            this.lblItem = new LabelX();
            this.PanelEx4 = new PanelEx();
            this.ctTaskUsers = new ComboTree();
            this.lblUser = new LabelX();
            this.PanelEx5 = new PanelEx();
            this.dtEndDate = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            this.lblEndDate = new LabelX();
            this.lblDummy = new LabelX();
            this.dtStartDate = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            this.lblBeginDate = new LabelX();
            this.PanelEx1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.dblHours).BeginInit();
            this.PanelEx3.SuspendLayout();
            this.PanelEx4.SuspendLayout();
            this.PanelEx5.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.dtEndDate).BeginInit();
            ((System.ComponentModel.ISupportInitialize)this.dtStartDate).BeginInit();
            this.SuspendLayout();
            // 
            // PanelEx1
            // 
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnOK);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 204);
            this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new System.Drawing.Size(519, 33);
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 0;
            // 
            // btnOK
            // 
            this.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnOK.ColorTable = eButtonColor.BlueOrb;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnOK.Enabled = false;
            this.btnOK.Location = new System.Drawing.Point(369, 0);
            this.btnOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 33);
            this.btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "%Erstellen";
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.ColorTable = eButtonColor.BlueOrb;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnCancel.Location = new System.Drawing.Point(444, 0);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 33);
            this.btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 8;
            this.btnCancel.Text = "%Abbrechen";
            // 
            // PanelEx2
            // 
            this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.chkCharged);
            this.PanelEx2.Controls.Add(this.LabelX1);
            this.PanelEx2.Controls.Add(this.dblHours);
            this.PanelEx2.Controls.Add(this.lblHours);
            this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx2.Location = new System.Drawing.Point(0, 94);
            this.PanelEx2.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx2.Size = new System.Drawing.Size(519, 29);
            this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx2.Style.GradientAngle = 90;
            this.PanelEx2.TabIndex = 3;
            // 
            // chkCharged
            // 
            this.chkCharged.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkCharged.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkCharged.Location = new System.Drawing.Point(350, 4);
            this.chkCharged.Name = "chkCharged";
            this.chkCharged.Size = new System.Drawing.Size(110, 21);
            this.chkCharged.Style = eDotNetBarStyle.StyleManagerControlled;
            this.chkCharged.TabIndex = 5;
            this.chkCharged.Text = "%Abgerechnet";
            this.chkCharged.CheckedChangedEx += new DevComponents.DotNetBar.Controls.CheckBoxXChangeEventHandler(this.chkCharged_CheckedChangedEx);
            // 
            // LabelX1
            // 
            this.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.LabelX1.Dock = System.Windows.Forms.DockStyle.Left;
            this.LabelX1.Location = new System.Drawing.Point(231, 4);
            this.LabelX1.Margin = new System.Windows.Forms.Padding(2);
            this.LabelX1.Name = "LabelX1";
            this.LabelX1.Size = new System.Drawing.Size(119, 21);
            this.LabelX1.TabIndex = 0;
            // 
            // dblHours
            // 
            this.dblHours.BackgroundStyle.Class = "DateTimeInputBackground";
            this.dblHours.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dblHours.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2;
            this.dblHours.Dock = System.Windows.Forms.DockStyle.Left;
            this.dblHours.Increment = 1D;
            this.dblHours.Location = new System.Drawing.Point(79, 4);
            this.dblHours.MinValue = 0D;
            this.dblHours.Name = "dblHours";
            this.dblHours.ShowUpDown = true;
            this.dblHours.Size = new System.Drawing.Size(152, 20);
            this.dblHours.TabIndex = 4;
            // 
            // lblHours
            // 
            this.lblHours.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblHours.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblHours.Location = new System.Drawing.Point(4, 4);
            this.lblHours.Margin = new System.Windows.Forms.Padding(2);
            this.lblHours.Name = "lblHours";
            this.lblHours.Size = new System.Drawing.Size(75, 21);
            this.lblHours.TabIndex = 0;
            this.lblHours.Text = "%Stunden:";
            // 
            // PanelEx3
            // 
            this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx3.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx3.Controls.Add(this.txtWork);
            this.PanelEx3.Controls.Add(this.lblWork);
            this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx3.Location = new System.Drawing.Point(0, 123);
            this.PanelEx3.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx3.Size = new System.Drawing.Size(519, 81);
            this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx3.Style.GradientAngle = 90;
            this.PanelEx3.TabIndex = 4;
            // 
            // txtWork
            // 
            this.txtWork.AcceptsReturn = true;
            this.txtWork.BackColor = System.Drawing.Color.White;
            this.txtWork.Border.Class = "TextBoxBorder";
            this.txtWork.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtWork.DisabledBackColor = System.Drawing.Color.White;
            this.txtWork.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtWork.ForeColor = System.Drawing.Color.Black;
            this.txtWork.Location = new System.Drawing.Point(79, 4);
            this.txtWork.Margin = new System.Windows.Forms.Padding(2);
            this.txtWork.Multiline = true;
            this.txtWork.Name = "txtWork";
            this.txtWork.PreventEnterBeep = true;
            this.txtWork.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtWork.Size = new System.Drawing.Size(436, 73);
            this.txtWork.TabIndex = 6;
            this.txtWork.TextChanged += new System.EventHandler(this.txtWork_TextChanged);
            // 
            // lblWork
            // 
            this.lblWork.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblWork.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblWork.Location = new System.Drawing.Point(4, 4);
            this.lblWork.Margin = new System.Windows.Forms.Padding(2);
            this.lblWork.Name = "lblWork";
            this.lblWork.Size = new System.Drawing.Size(75, 73);
            this.lblWork.TabIndex = 0;
            this.lblWork.Text = "%Tätigkeit:";
            this.lblWork.TextLineAlignment = StringAlignment.Near;
            // 
            // lblItem
            // 
            this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblItem.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.lblItem.Image = global::RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new System.Drawing.Point(0, 0);
            this.lblItem.Margin = new System.Windows.Forms.Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new System.Drawing.Size(519, 36);
            this.lblItem.TabIndex = 0;
            this.lblItem.Text = "%Ist-Zeit bearbeiten";
            // 
            // PanelEx4
            // 
            this.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx4.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx4.Controls.Add(this.ctTaskUsers);
            this.PanelEx4.Controls.Add(this.lblUser);
            this.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx4.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx4.Location = new System.Drawing.Point(0, 36);
            this.PanelEx4.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx4.Name = "PanelEx4";
            this.PanelEx4.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx4.Size = new System.Drawing.Size(519, 29);
            this.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx4.Style.GradientAngle = 90;
            this.PanelEx4.TabIndex = 1;
            // 
            // ctTaskUsers
            // 
            this.ctTaskUsers.BackColor = SystemColors.Window;
            this.ctTaskUsers.BackgroundStyle.Class = "TextBoxBorder";
            this.ctTaskUsers.BackgroundStyle.CornerType = eCornerType.Square;
            this.ctTaskUsers.ButtonDropDown.Visible = true;
            this.ctTaskUsers.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ctTaskUsers.LicenseKey = "YOUR_LICENSE_KEY";
            this.ctTaskUsers.Location = new System.Drawing.Point(79, 4);
            this.ctTaskUsers.Name = "ctTaskUsers";
            this.ctTaskUsers.SelectionBoxStyle = DevComponents.AdvTree.eSelectionStyle.HighlightCells;
            this.ctTaskUsers.Size = new System.Drawing.Size(436, 21);
            this.ctTaskUsers.Style = eDotNetBarStyle.StyleManagerControlled;
            this.ctTaskUsers.TabIndex = 1;
            this.ctTaskUsers.ThemeAware = true;
            this.ctTaskUsers.SelectedIndexChanged += new System.EventHandler(this.ctTaskUsers_SelectedIndexChanged);
            // 
            // lblUser
            // 
            this.lblUser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblUser.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblUser.Location = new System.Drawing.Point(4, 4);
            this.lblUser.Margin = new System.Windows.Forms.Padding(2);
            this.lblUser.Name = "lblUser";
            this.lblUser.Size = new System.Drawing.Size(75, 21);
            this.lblUser.TabIndex = 0;
            this.lblUser.Text = "%Benutzer:";
            // 
            // PanelEx5
            // 
            this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx5.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx5.Controls.Add(this.dtEndDate);
            this.PanelEx5.Controls.Add(this.lblEndDate);
            this.PanelEx5.Controls.Add(this.lblDummy);
            this.PanelEx5.Controls.Add(this.dtStartDate);
            this.PanelEx5.Controls.Add(this.lblBeginDate);
            this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx5.Location = new System.Drawing.Point(0, 65);
            this.PanelEx5.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx5.Name = "PanelEx5";
            this.PanelEx5.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx5.Size = new System.Drawing.Size(519, 29);
            this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx5.Style.GradientAngle = 90;
            this.PanelEx5.TabIndex = 2;
            // 
            // dtEndDate
            // 
            this.dtEndDate.BackgroundStyle.Class = "DateTimeInputBackground";
            this.dtEndDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtEndDate.ButtonDropDown.Shortcut = DevComponents.DotNetBar.eShortcut.AltDown;
            this.dtEndDate.ButtonDropDown.Visible = true;
            this.dtEndDate.Dock = System.Windows.Forms.DockStyle.Left;
            this.dtEndDate.IsPopupCalendarOpen = false;
            this.dtEndDate.Location = new System.Drawing.Point(350, 4);
            this.dtEndDate.MonthCalendar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtEndDate.MonthCalendar.CalendarDimensions = new System.Drawing.Size(1, 1);
            this.dtEndDate.MonthCalendar.ClearButtonVisible = true;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BackColorGradientAngle = 90;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BorderTopColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.BorderTopWidth = 1;
            this.dtEndDate.MonthCalendar.CommandsBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtEndDate.MonthCalendar.DisplayMonth = new System.DateTime(2021, 4, 1, 0, 0, 0, 0);
            this.dtEndDate.MonthCalendar.FirstDayOfWeek = System.DayOfWeek.Monday;
            this.dtEndDate.MonthCalendar.NavigationBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.dtEndDate.MonthCalendar.NavigationBackgroundStyle.BackColorGradientAngle = 90;
            this.dtEndDate.MonthCalendar.NavigationBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.dtEndDate.MonthCalendar.NavigationBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtEndDate.MonthCalendar.TodayButtonVisible = true;
            this.dtEndDate.Name = "dtEndDate";
            this.dtEndDate.Size = new System.Drawing.Size(165, 20);
            this.dtEndDate.Style = eDotNetBarStyle.StyleManagerControlled;
            this.dtEndDate.TabIndex = 3;
            this.dtEndDate.ValueChanged += new System.EventHandler(this.dtEndDate_ValueChanged);
            this.dtEndDate.LostFocus += new System.EventHandler(this.dtEndDate_LostFocus);
            // 
            // lblEndDate
            // 
            this.lblEndDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblEndDate.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblEndDate.Location = new System.Drawing.Point(263, 4);
            this.lblEndDate.Margin = new System.Windows.Forms.Padding(2);
            this.lblEndDate.Name = "lblEndDate";
            this.lblEndDate.Size = new System.Drawing.Size(87, 21);
            this.lblEndDate.TabIndex = 0;
            this.lblEndDate.Text = "%Datum bis:";
            // 
            // lblDummy
            // 
            this.lblDummy.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDummy.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblDummy.Location = new System.Drawing.Point(231, 4);
            this.lblDummy.Margin = new System.Windows.Forms.Padding(2);
            this.lblDummy.Name = "lblDummy";
            this.lblDummy.Size = new System.Drawing.Size(32, 21);
            this.lblDummy.TabIndex = 0;
            // 
            // dtStartDate
            // 
            this.dtStartDate.BackgroundStyle.Class = "DateTimeInputBackground";
            this.dtStartDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtStartDate.ButtonDropDown.Shortcut = DevComponents.DotNetBar.eShortcut.AltDown;
            this.dtStartDate.ButtonDropDown.Visible = true;
            this.dtStartDate.Dock = System.Windows.Forms.DockStyle.Left;
            this.dtStartDate.IsPopupCalendarOpen = false;
            this.dtStartDate.Location = new System.Drawing.Point(79, 4);
            this.dtStartDate.MonthCalendar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtStartDate.MonthCalendar.CalendarDimensions = new System.Drawing.Size(1, 1);
            this.dtStartDate.MonthCalendar.ClearButtonVisible = true;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BackColorGradientAngle = 90;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BorderTopColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.BorderTopWidth = 1;
            this.dtStartDate.MonthCalendar.CommandsBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtStartDate.MonthCalendar.DisplayMonth = new System.DateTime(2021, 4, 1, 0, 0, 0, 0);
            this.dtStartDate.MonthCalendar.FirstDayOfWeek = System.DayOfWeek.Monday;
            this.dtStartDate.MonthCalendar.NavigationBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.dtStartDate.MonthCalendar.NavigationBackgroundStyle.BackColorGradientAngle = 90;
            this.dtStartDate.MonthCalendar.NavigationBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.dtStartDate.MonthCalendar.NavigationBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.dtStartDate.MonthCalendar.TodayButtonVisible = true;
            this.dtStartDate.Name = "dtStartDate";
            this.dtStartDate.Size = new System.Drawing.Size(152, 20);
            this.dtStartDate.Style = eDotNetBarStyle.StyleManagerControlled;
            this.dtStartDate.TabIndex = 2;
            this.dtStartDate.ValueChanged += new System.EventHandler(this.dtBeginDate_ValueChanged);
            this.dtStartDate.LostFocus += new System.EventHandler(this.dtBeginDate_LostFocus);
            // 
            // lblBeginDate
            // 
            this.lblBeginDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblBeginDate.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblBeginDate.Location = new System.Drawing.Point(4, 4);
            this.lblBeginDate.Margin = new System.Windows.Forms.Padding(2);
            this.lblBeginDate.Name = "lblBeginDate";
            this.lblBeginDate.Size = new System.Drawing.Size(75, 21);
            this.lblBeginDate.TabIndex = 0;
            this.lblBeginDate.Text = "%Datum von:";
            // 
            // frmTimeEntryCUDialog
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(519, 237);
            this.Controls.Add(this.PanelEx3);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.PanelEx5);
            this.Controls.Add(this.PanelEx4);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(535, 276);
            this.Name = "frmTimeEntryCUDialog";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "frmTimeEntryCUDialog";
            this.FormClosing += new FormClosingEventHandler(this.frmSubjectCUDialog_FormClosing);
            this.Shown += new System.EventHandler(this.frmTimeEntryCUDialog_Shown);
            this.PanelEx1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.dblHours).EndInit();
            this.PanelEx3.ResumeLayout(false);
            this.PanelEx4.ResumeLayout(false);
            this.PanelEx5.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.dtEndDate).EndInit();
            ((System.ComponentModel.ISupportInitialize)this.dtStartDate).EndInit();
            this.ResumeLayout(false);
        }

        public frmTimeEntryCUDialog()
        {
            InitializeComponent();
        }

        public void SetupControls()
        {
            RenviVik.Logging.TraceEnterMethods(this);
            // Reads msMsgBoxTitle, so each Show method sets that title before calling this method.
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + @" - " + msMsgBoxTitle;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            {
                ref var withBlock = ref lblItem;
                withBlock.Text = msMsgBoxTitle;
                withBlock.Image = moAMEngine.AppHandler.IconHandler.GetImage("time", IconHandler.ImageSizes.Size24x24);
            }

            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;

            lblUser.Text = LanguageHandler.AllText.Labels.T_User + @":";
            lblBeginDate.Text = LanguageHandler.AllText.Labels.T_DateFrom + @":";
            lblEndDate.Text = LanguageHandler.AllText.Labels.T_DateUntil + @":";
            lblHours.Text = LanguageHandler.AllText.Labels.T_Hours + @":";
            lblWork.Text = LanguageHandler.AllText.Labels.T_Work + @":";
            chkCharged.Text = LanguageHandler.AllText.Labels.T_Charged + @":";
            chkCharged.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off", IconHandler.ImageSizes.Size16x16);
            chkCharged.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on", IconHandler.ImageSizes.Size16x16);
            ctTaskUsers.ImageList = moAMEngine.AppHandler.IconHandler.get_ImageList(IconHandler.ImageSizes.Size16x16);
            // Columns
            DevComponents.AdvTree.ColumnHeader loColumn = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_Name);
            loColumn.Width.AutoSize = false;
            // With the designer width of 436 pixels, 436 / 3.5 * 2 = 249.14, rounded to 249 for
            // the name column.
            loColumn.Width.Absolute = (int)Math.Round(ctTaskUsers.Width / 3.5d * 2d);
            ctTaskUsers.Columns.Add(loColumn);
            loColumn = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_WinLogin);
            loColumn.Width.AutoSize = false;
            // Same base width gives 436 / 3 = 145.33, rounded to 145, so the two columns together
            // use 394 of 436 pixels.
            loColumn.Width.Absolute = (int)Math.Round(ctTaskUsers.Width / 3d);
            ctTaskUsers.Columns.Add(loColumn);

            // From here on, control changes count as user edits and mark the record as changed.
            mbDTPickerInitialized = true;
            // Attached here rather than in InitializeComponent, so hours set before setup never
            // reach the capping handler.
            dblHours.ValueChanged += this.dblHours_ValueChanged;
            RenviVik.Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Loads TimeEntry into the controls before SetupControls, so these assignments happen
        /// while the change handlers are still muted.
        /// </summary>
        public DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, Form poFrmParent, frmMain poFrmMain)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            mbEditMode = true;
            btnOK.Text = LanguageHandler.AllText.Labels.T_Save;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Close;
            msMsgBoxTitle = LanguageHandler.AllText.Labels.T_EditTimeEntry;
            // User is not editable
            if (TimeEntry != null)
            {
                // Edit mode shows only the entry's own user as a single node with no Tag and
                // disables the tree, so the user cannot be changed.
                Node loNode = new Node(TimeEntry.UserName);
                loNode.ImageKey = "user";
                {
                    ref var withBlock = ref loNode;
                    withBlock.Cells.Add(new Cell(TimeEntry.WinUser));
                    ctTaskUsers.Nodes.Add(loNode);
                    ctTaskUsers.SelectedIndex = 0;
                    ctTaskUsers.Enabled = false;
                    dtStartDate.Value = TimeEntry.BeginDate;
                    dtEndDate.Value = TimeEntry.EndDate;
                    dblHours.Value = TimeEntry.Hours;
                    // Converts CRLF to LF first and then every LF to the platform newline, so
                    // mixed line endings come out uniform without turning CRLF into a doubled
                    // break.
                    txtWork.Text = TimeEntry.Description.Replace("\r\n", "\n").Replace("\n", Environment.NewLine);
                    chkCharged.Checked = TimeEntry.ChargedFlag;
                }
            }

            SetupControls();
            // Disables OK after setup, so the dialog opens with nothing to save until a handler
            // sees a change.
            btnOK.Enabled = false;
            mbRecordChanged = false;
            RenviVik.Logging.TraceLeaveMethods(this);
            return ShowDialog(poFrmParent);
        }

        /// <summary>
        /// Returns Cancel without showing the form when no user nodes could be loaded.
        /// </summary>
        public DialogResult ShowDialogCreate(AMEngine.Engine poAMEngine, Form poFrmParent, frmMain poFrmMain)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            DialogResult loDialogResult = DialogResult.Cancel;
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            btnOK.Text = LanguageHandler.AllText.Labels.T_CreateUC;
            msMsgBoxTitle = LanguageHandler.AllText.Labels.T_CreateTimeEntry;

            // Both dates start at today's date with no time, so the initial hour cap is (0 + 1) *
            // 24 = 24.
            dtStartDate.Value = DateTime.Now.Date;
            dtEndDate.Value = DateTime.Now.Date;
            dblHours.Value = 0;

            // Runs before the users are added, unlike edit mode, so change events raised while
            // filling the tree are already live.
            SetupControls();

            if (Assessment != null)
            {
                List<UsersRecord> loUserRecords = moAMEngine.DAOReadActiveUsers();
                if (loUserRecords != null)
                {
                    foreach (UsersRecord loUser in loUserRecords)
                    {
                        Node loNode = new Node(loUser.Name);
                        loNode.ImageKey = "user";
                        {
                            ref var withBlock = ref loNode;
                            withBlock.Cells.Add(new Cell(loUser.WinLogin));
                            // Tag keeps the user ID, which the selection handler casts back to
                            // Guid.
                            withBlock.Tag = loUser.ID;
                            ctTaskUsers.Nodes.Add(loNode);
                        }
                    }
                }
            }

            // Zero nodes means Assessment was null, the read returned null, or it returned no
            // active users.
            if (ctTaskUsers.Nodes.Count == 0)
            {
                moFrmMain.InfoMsgDialog(this, LanguageHandler.AllText.Messages.Informations.T_NoActiveUsers);
            }
            else
            {
                mbRecordChanged = false;
                loDialogResult = ShowDialog(poFrmParent);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
            return loDialogResult;
        }

        /// <summary>
        /// Handles three cases: a cancel with changes asks for confirmation, an edit close with
        /// changes writes back, and an edit close without changes becomes a cancel.
        /// </summary>
        private void frmSubjectCUDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // ## Cancel with changes
                if (DialogResult == DialogResult.Cancel && mbRecordChanged)
                {
                    // Answering No sets e.Cancel, which keeps the dialog open with its edits.
                    if (MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    {
                        // cancel FormClose
                        e.Cancel = true;
                        return;
                    }
                }
                // ## Modal close
                else if (mbEditMode)
                {
                    if (mbRecordChanged)
                    {
                        // Writes the control values into the same record object the caller passed
                        // in, stamping the modifier and the modify time.
                        if (TimeEntry != null)
                        {
                            TimeEntry.BeginDate = dtStartDate.Value;
                            TimeEntry.EndDate = dtEndDate.Value;
                            TimeEntry.Hours = dblHours.Value;
                            TimeEntry.Description = txtWork.Text;
                            TimeEntry.ChargedFlag = chkCharged.Checked;
                            TimeEntry.ModifiedBy = moAMEngine.CurrentWinUser;
                            TimeEntry.ModifyDate = DateTime.Now;
                        }
                    }
                    else
                    {
                        // no record change -> Cancel
                        DialogResult = DialogResult.Cancel;
                    }
                }
            }
            // catch all possible errors in formclose sub
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void txtWork_TextChanged(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    // OK stays disabled until a user is selected, since SelectedIndex is -1 when
                    // none is.
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("txtWork_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void frmTimeEntryCUDialog_Shown(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // Edit mode focuses the description because the user box is disabled; create mode
                // starts at the user box.
                if (mbEditMode)
                {
                    GUIFunctions.SetFocus(txtWork, false);
                }
                else
                {
                    GUIFunctions.SetFocus(ctTaskUsers, false);
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void dtBeginDate_ValueChanged(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                    // A start date moved past the end date pulls the end along: start 5th and end
                    // 3rd becomes end 5th.
                    if (dtStartDate.Value > dtEndDate.Value)
                    {
                        dtEndDate.Value = dtStartDate.Value;
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dtBeginDate_ValueChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void dtEndDate_ValueChanged(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                    // An end date set before the start date is reset to the start date, so the
                    // start always wins.
                    if (dtEndDate.Value < dtStartDate.Value)
                    {
                        dtEndDate.Value = dtStartDate.Value;
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dtEndDate_ValueChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void ctTaskUsers_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    // A cleared selection disables OK without marking the record as changed.
                    if (ctTaskUsers.SelectedNode == null)
                    {
                        btnOK.Enabled = false;
                    }
                    else
                    {
                        mbRecordChanged = true;
                        // Cells[0] and Cells[1] hold the name and login added by ShowDialogCreate,
                        // and Tag holds the ID.
                        UserName = ctTaskUsers.SelectedNode.Cells[0].Text;
                        WinLogin = ctTaskUsers.SelectedNode.Cells[1].Text;
                        UserID = ((Guid)ctTaskUsers.SelectedNode.Tag);
                        btnOK.Enabled = true;
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("ctTaskUsers_SelectedIndexChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void chkCharged_CheckedChangedEx(object sender, CheckBoxXChangeEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("chkCharged_CheckedChangedEx: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        private void dblHours_ValueChanged(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                    DoubleInput loInput = (DoubleInput)sender;
                    // Caps hours at the maximum for the date range; if setting Value raises this
                    // event again, the second pass finds the value equal to the cap and changes
                    // nothing.
                    if (loInput.Value > GetMaxHours())
                        loInput.Value = GetMaxHours();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dblHours_ValueChanged: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Counts the covered days, including both ends, and allows 24 hours per day: from the 1st
        /// to the 3rd gives (2 + 1) * 24 = 72, and a single day gives 24.
        /// </summary>
        private long GetMaxHours()
        {
            // TimeSpan.Days keeps only whole days, so time-of-day parts shorter than a day are
            // dropped.
            return ((dtEndDate.Value - dtStartDate.Value).Days + 1L) * 24L;
        }

        /// <summary>
        /// Re-checks the cap when a date box loses focus, since narrowing the range can leave hours
        /// above the new maximum.
        /// </summary>
        private void dtBeginDate_LostFocus(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                    if (GetMaxHours() < dblHours.Value)
                    {
                        // Detaching with a new delegate works because delegates compare by target
                        // and method; the handler is off while the capped value is written, so no
                        // nested change event runs.
                        dblHours.ValueChanged -= new System.EventHandler(dblHours_ValueChanged);
                        dblHours.Value = GetMaxHours();
                        dblHours.ValueChanged += new System.EventHandler(dblHours_ValueChanged);
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dtBeginDate_LostFocus: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Mirrors dtBeginDate_LostFocus for the end date, capping hours when the shorter range no
        /// longer allows them.
        /// </summary>
        private void dtEndDate_LostFocus(object sender, System.EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            try
            {
                // skip the first call initializing the control
                if (mbDTPickerInitialized)
                {
                    mbRecordChanged = true;
                    btnOK.Enabled = ctTaskUsers.SelectedIndex > -1;
                    if (GetMaxHours() < dblHours.Value)
                    {
                        dblHours.ValueChanged -= new System.EventHandler(dblHours_ValueChanged);
                        dblHours.Value = GetMaxHours();
                        dblHours.ValueChanged += new System.EventHandler(dblHours_ValueChanged);
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("dtEndDate_LostFocus: {0}", ex);
                moFrmMain.HandleException(this, ex, false);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }
    }
}
