using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar.Controls;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.DXErrorProvider;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Native;
using DevExpress.XtraScheduler.UI;
using DevExpress.XtraScheduler.UI.Internal;

namespace RenvaTix.GUI.ModalForms;

public partial class frmCustomAppointmentRecurrence : Form
{
    private IContainer components;

    internal PanelControl PanelControl1;

    internal LabelControl lblItem;

    internal PanelControl PanelControl2;

    internal GroupPanel MyGrpRecurrencePattern;

    internal GroupPanel MyGrpRecurrenceRange;

    internal CheckEdit MyChkDaily;

    internal CheckEdit MyChkYearly;

    internal CheckEdit MyChkMonthly;

    internal CheckEdit MyChkWeekly;

    internal GroupPanel MyGrpAptTime;

    internal DurationEdit MyCbDuration;

    internal TimeEdit MyEdtEndTime;

    internal TimeEdit MyEdtStartTime;

    internal LabelControl MyLblDuration;

    internal LabelControl MyLblEnd;

    internal LabelControl MyLblStart;

    internal YearlyRecurrenceControlWrapper MyYearlyRecurrenceControl;

    internal DailyRecurrenceControlWrapper MyDailyRecurrenceControl;

    internal MonthlyRecurrenceControlWrapper MyMonthlyRecurrenceControl;

    internal WeeklyRecurrenceControlWrapper MyWeeklyRecurrenceControl;

    internal DateEdit MyEdtRangeStart;

    internal LabelControl MyLblRangeStart;

    internal TimeZoneEdit MyEdtTimeZone;

    internal DateEdit MyEdtRangeEnd;

    internal CheckEdit MyChkNoEndDate;

    internal CheckEdit MyChkEndAfterNumberOfOccurrences;

    internal CheckEdit MyChkEndByDate;

    internal PanelControl PanelControl3;

    internal SimpleButton MyBtnCancel;

    internal SimpleButton MyBtnOk;

    internal SimpleButton MyBtnRemoveRecurrence;

    internal LabelControl MyLblRangeOccurrencesCount;

    internal SpinEdit MySpinRangeOccurrencesCount;

    internal PanelControl PanelControl4;

    private Engine moAMEngine;

    private frmMain moFrmMain;

    private RecurrenceControlBase _currentRecurrenceControl;

    private AppointmentFormControllerBase _controller;

    private Appointment _pattern;

    private IRecurrenceInfo _rinfo;

    private SchedulerRecurrenceValidator _validator;

    private TimeZoneHelper moTimeZoneHelper;

    private string _timeZoneId;

    private bool _showExceptionsRemoveMsgBox;

    private RecurrenceType _RecurrenceType;

    private RecurrenceRange _RecurrenceRange;

    [System.Diagnostics.DebuggerNonUserCode]
    protected override void Dispose(bool disposing)
    {
        try
        {
            if (disposing)
            {
                if (CurrentRecurrenceControl != null)
                {
                    UnsubscribeRecurrencePatternControlEvents();
                    CurrentRecurrenceControl = null;
                }

                if (components != null)
                {
                    components.Dispose();
                }
            }
        }
        finally
        {
            base.Dispose(disposing);
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
        this.MyBtnOk = new DevExpress.XtraEditors.SimpleButton();
        this.MyBtnOk.Click += new System.EventHandler(this.btnOk_Click);
        this.MyBtnCancel = new DevExpress.XtraEditors.SimpleButton();
        this.MyBtnRemoveRecurrence = new DevExpress.XtraEditors.SimpleButton();
        this.MyGrpAptTime = new DevComponents.DotNetBar.Controls.GroupPanel();
        this.MyEdtTimeZone = new DevExpress.XtraScheduler.UI.TimeZoneEdit();
        this.MyCbDuration = new DevExpress.XtraScheduler.UI.DurationEdit();
        this.MyEdtEndTime = new DevExpress.XtraEditors.TimeEdit();
        this.MyEdtStartTime = new DevExpress.XtraEditors.TimeEdit();
        this.MyLblDuration = new DevExpress.XtraEditors.LabelControl();
        this.MyLblEnd = new DevExpress.XtraEditors.LabelControl();
        this.MyLblStart = new DevExpress.XtraEditors.LabelControl();
        this.MyGrpRecurrencePattern = new DevComponents.DotNetBar.Controls.GroupPanel();
        this.PanelControl4 = new DevExpress.XtraEditors.PanelControl();
        this.MyDailyRecurrenceControl = new DailyRecurrenceControlWrapper();
        this.MyMonthlyRecurrenceControl = new MonthlyRecurrenceControlWrapper();
        this.MyWeeklyRecurrenceControl = new WeeklyRecurrenceControlWrapper();
        this.MyYearlyRecurrenceControl = new YearlyRecurrenceControlWrapper();
        this.MyChkYearly = new DevExpress.XtraEditors.CheckEdit();
        this.MyChkMonthly = new DevExpress.XtraEditors.CheckEdit();
        this.MyChkWeekly = new DevExpress.XtraEditors.CheckEdit();
        this.MyChkDaily = new DevExpress.XtraEditors.CheckEdit();
        this.MyGrpRecurrenceRange = new DevComponents.DotNetBar.Controls.GroupPanel();
        this.MyLblRangeOccurrencesCount = new DevExpress.XtraEditors.LabelControl();
        this.MySpinRangeOccurrencesCount = new DevExpress.XtraEditors.SpinEdit();
        this.MyEdtRangeEnd = new DevExpress.XtraEditors.DateEdit();
        this.MyChkNoEndDate = new DevExpress.XtraEditors.CheckEdit();
        this.MyChkEndAfterNumberOfOccurrences = new DevExpress.XtraEditors.CheckEdit();
        this.MyChkEndByDate = new DevExpress.XtraEditors.CheckEdit();
        this.MyEdtRangeStart = new DevExpress.XtraEditors.DateEdit();
        this.MyLblRangeStart = new DevExpress.XtraEditors.LabelControl();
        this.PanelControl1 = new DevExpress.XtraEditors.PanelControl();
        this.PanelControl3 = new DevExpress.XtraEditors.PanelControl();
        this.lblItem = new DevExpress.XtraEditors.LabelControl();
        this.PanelControl2 = new DevExpress.XtraEditors.PanelControl();
        this.MyGrpAptTime.SuspendLayout();
        this.MyEdtTimeZone.Properties.BeginInit();
        this.MyCbDuration.Properties.BeginInit();
        this.MyEdtEndTime.Properties.BeginInit();
        this.MyEdtStartTime.Properties.BeginInit();
        this.MyGrpRecurrencePattern.SuspendLayout();
        this.PanelControl4.BeginInit();
        this.MyChkYearly.Properties.BeginInit();
        this.MyChkMonthly.Properties.BeginInit();
        this.MyChkWeekly.Properties.BeginInit();
        this.MyChkDaily.Properties.BeginInit();
        this.MyGrpRecurrenceRange.SuspendLayout();
        this.MySpinRangeOccurrencesCount.Properties.BeginInit();
        this.MyEdtRangeEnd.Properties.BeginInit();
        this.MyEdtRangeEnd.Properties.CalendarTimeProperties.BeginInit();
        this.MyChkNoEndDate.Properties.BeginInit();
        this.MyChkEndAfterNumberOfOccurrences.Properties.BeginInit();
        this.MyChkEndByDate.Properties.BeginInit();
        this.MyEdtRangeStart.Properties.BeginInit();
        this.MyEdtRangeStart.Properties.CalendarTimeProperties.BeginInit();
        this.PanelControl1.BeginInit();
        this.PanelControl1.SuspendLayout();
        this.PanelControl3.BeginInit();
        this.PanelControl3.SuspendLayout();
        this.PanelControl2.BeginInit();
        this.PanelControl2.SuspendLayout();
        this.SuspendLayout();
        // 
        // MyBtnOk
        // 
        this.MyBtnOk.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyBtnOk.Appearance.Options.UseFont = true;
        this.MyBtnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
        this.MyBtnOk.Dock = System.Windows.Forms.DockStyle.Right;
        this.MyBtnOk.Location = new System.Drawing.Point(382, 0);
        this.MyBtnOk.Name = "MyBtnOk";
        this.MyBtnOk.Size = new System.Drawing.Size(75, 33);
        this.MyBtnOk.TabIndex = 1;
        this.MyBtnOk.Text = "%Ok";
        // 
        // MyBtnCancel
        // 
        this.MyBtnCancel.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyBtnCancel.Appearance.Options.UseFont = true;
        this.MyBtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.MyBtnCancel.Dock = System.Windows.Forms.DockStyle.Right;
        this.MyBtnCancel.Location = new System.Drawing.Point(457, 0);
        this.MyBtnCancel.Name = "MyBtnCancel";
        this.MyBtnCancel.Size = new System.Drawing.Size(75, 33);
        this.MyBtnCancel.TabIndex = 0;
        this.MyBtnCancel.Text = "%Abbrechen";
        // 
        // MyBtnRemoveRecurrence
        // 
        this.MyBtnRemoveRecurrence.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyBtnRemoveRecurrence.Appearance.Options.UseFont = true;
        this.MyBtnRemoveRecurrence.DialogResult = System.Windows.Forms.DialogResult.Abort;
        this.MyBtnRemoveRecurrence.Dock = System.Windows.Forms.DockStyle.Left;
        this.MyBtnRemoveRecurrence.Location = new System.Drawing.Point(0, 0);
        this.MyBtnRemoveRecurrence.Name = "MyBtnRemoveRecurrence";
        this.MyBtnRemoveRecurrence.Size = new System.Drawing.Size(122, 33);
        this.MyBtnRemoveRecurrence.TabIndex = 2;
        this.MyBtnRemoveRecurrence.Text = "%Serie entfernen";
        // 
        // MyGrpAptTime
        // 
        this.MyGrpAptTime.CanvasColor = System.Drawing.SystemColors.Control;
        this.MyGrpAptTime.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
        this.MyGrpAptTime.Controls.Add(this.MyEdtTimeZone);
        this.MyGrpAptTime.Controls.Add(this.MyCbDuration);
        this.MyGrpAptTime.Controls.Add(this.MyEdtEndTime);
        this.MyGrpAptTime.Controls.Add(this.MyEdtStartTime);
        this.MyGrpAptTime.Controls.Add(this.MyLblDuration);
        this.MyGrpAptTime.Controls.Add(this.MyLblEnd);
        this.MyGrpAptTime.Controls.Add(this.MyLblStart);
        this.MyGrpAptTime.DisabledBackColor = System.Drawing.Color.Empty;
        this.MyGrpAptTime.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyGrpAptTime.Location = new System.Drawing.Point(12, 39);
        this.MyGrpAptTime.Name = "MyGrpAptTime";
        this.MyGrpAptTime.Size = new System.Drawing.Size(511, 109);
        this.MyGrpAptTime.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
        this.MyGrpAptTime.Style.BackColorGradientAngle = 90;
        this.MyGrpAptTime.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
        this.MyGrpAptTime.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpAptTime.Style.BorderBottomWidth = 1;
        this.MyGrpAptTime.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
        this.MyGrpAptTime.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpAptTime.Style.BorderLeftWidth = 1;
        this.MyGrpAptTime.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpAptTime.Style.BorderRightWidth = 1;
        this.MyGrpAptTime.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpAptTime.Style.BorderTopWidth = 1;
        this.MyGrpAptTime.Style.CornerDiameter = 4;
        this.MyGrpAptTime.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
        this.MyGrpAptTime.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
        this.MyGrpAptTime.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
        this.MyGrpAptTime.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
        this.MyGrpAptTime.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpAptTime.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpAptTime.TabIndex = 63;
        this.MyGrpAptTime.Text = "%Termin";
        // 
        // MyEdtTimeZone
        // 
        this.MyEdtTimeZone.Location = new System.Drawing.Point(289, 2);
        this.MyEdtTimeZone.Name = "MyEdtTimeZone";
        this.MyEdtTimeZone.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyEdtTimeZone.Properties.Appearance.Options.UseFont = true;
        this.MyEdtTimeZone.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtTimeZone.Size = new System.Drawing.Size(190, 20);
        this.MyEdtTimeZone.TabIndex = 12;
        this.MyEdtTimeZone.Visible = false;
        // 
        // MyCbDuration
        // 
        this.MyCbDuration.Location = new System.Drawing.Point(67, 61);
        this.MyCbDuration.Name = "MyCbDuration";
        this.MyCbDuration.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyCbDuration.Properties.Appearance.Options.UseFont = true;
        this.MyCbDuration.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyCbDuration.Properties.DisabledStateText = null;
        this.MyCbDuration.Properties.ShowEmptyItem = false;
        this.MyCbDuration.Size = new System.Drawing.Size(102, 20);
        this.MyCbDuration.TabIndex = 11;
        // 
        // MyEdtEndTime
        // 
        this.MyEdtEndTime.EditValue = new System.DateTime(2023, 2, 5, 0, 0, 0, 0);
        this.MyEdtEndTime.Location = new System.Drawing.Point(67, 32);
        this.MyEdtEndTime.Name = "MyEdtEndTime";
        this.MyEdtEndTime.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyEdtEndTime.Properties.Appearance.Options.UseFont = true;
        this.MyEdtEndTime.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtEndTime.Properties.MaskSettings.Set("mask", "t");
        this.MyEdtEndTime.Size = new System.Drawing.Size(102, 20);
        this.MyEdtEndTime.TabIndex = 10;
        // 
        // MyEdtStartTime
        // 
        this.MyEdtStartTime.EditValue = new System.DateTime(2023, 2, 5, 0, 0, 0, 0);
        this.MyEdtStartTime.Location = new System.Drawing.Point(67, 2);
        this.MyEdtStartTime.Name = "MyEdtStartTime";
        this.MyEdtStartTime.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyEdtStartTime.Properties.Appearance.Options.UseFont = true;
        this.MyEdtStartTime.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtStartTime.Properties.MaskSettings.Set("mask", "t");
        this.MyEdtStartTime.Size = new System.Drawing.Size(102, 20);
        this.MyEdtStartTime.TabIndex = 9;
        // 
        // MyLblDuration
        // 
        this.MyLblDuration.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyLblDuration.Appearance.Options.UseFont = true;
        this.MyLblDuration.Location = new System.Drawing.Point(3, 64);
        this.MyLblDuration.Name = "MyLblDuration";
        this.MyLblDuration.Size = new System.Drawing.Size(40, 13);
        this.MyLblDuration.TabIndex = 8;
        this.MyLblDuration.Text = "%Dauer:";
        // 
        // MyLblEnd
        // 
        this.MyLblEnd.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyLblEnd.Appearance.Options.UseFont = true;
        this.MyLblEnd.Location = new System.Drawing.Point(3, 35);
        this.MyLblEnd.Name = "MyLblEnd";
        this.MyLblEnd.Size = new System.Drawing.Size(36, 13);
        this.MyLblEnd.TabIndex = 7;
        this.MyLblEnd.Text = "%Ende:";
        // 
        // MyLblStart
        // 
        this.MyLblStart.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyLblStart.Appearance.Options.UseFont = true;
        this.MyLblStart.Location = new System.Drawing.Point(3, 5);
        this.MyLblStart.Name = "MyLblStart";
        this.MyLblStart.Size = new System.Drawing.Size(44, 13);
        this.MyLblStart.TabIndex = 6;
        this.MyLblStart.Text = "%Beginn:";
        // 
        // MyGrpRecurrencePattern
        // 
        this.MyGrpRecurrencePattern.CanvasColor = System.Drawing.SystemColors.Control;
        this.MyGrpRecurrencePattern.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
        this.MyGrpRecurrencePattern.Controls.Add(this.PanelControl4);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyDailyRecurrenceControl);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyMonthlyRecurrenceControl);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyWeeklyRecurrenceControl);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyYearlyRecurrenceControl);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyChkYearly);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyChkMonthly);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyChkWeekly);
        this.MyGrpRecurrencePattern.Controls.Add(this.MyChkDaily);
        this.MyGrpRecurrencePattern.DisabledBackColor = System.Drawing.Color.Empty;
        this.MyGrpRecurrencePattern.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyGrpRecurrencePattern.Location = new System.Drawing.Point(12, 150);
        this.MyGrpRecurrencePattern.Name = "MyGrpRecurrencePattern";
        this.MyGrpRecurrencePattern.Size = new System.Drawing.Size(511, 126);
        this.MyGrpRecurrencePattern.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
        this.MyGrpRecurrencePattern.Style.BackColorGradientAngle = 90;
        this.MyGrpRecurrencePattern.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
        this.MyGrpRecurrencePattern.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrencePattern.Style.BorderBottomWidth = 1;
        this.MyGrpRecurrencePattern.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
        this.MyGrpRecurrencePattern.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrencePattern.Style.BorderLeftWidth = 1;
        this.MyGrpRecurrencePattern.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrencePattern.Style.BorderRightWidth = 1;
        this.MyGrpRecurrencePattern.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrencePattern.Style.BorderTopWidth = 1;
        this.MyGrpRecurrencePattern.Style.CornerDiameter = 4;
        this.MyGrpRecurrencePattern.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
        this.MyGrpRecurrencePattern.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
        this.MyGrpRecurrencePattern.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
        this.MyGrpRecurrencePattern.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
        this.MyGrpRecurrencePattern.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpRecurrencePattern.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpRecurrencePattern.TabIndex = 61;
        this.MyGrpRecurrencePattern.Text = "%Serienmuster";
        // 
        // PanelControl4
        // 
        this.PanelControl4.Location = new System.Drawing.Point(103, 3);
        this.PanelControl4.Name = "PanelControl4";
        this.PanelControl4.Size = new System.Drawing.Size(1, 97);
        this.PanelControl4.TabIndex = 5;
        // 
        // MyDailyRecurrenceControl
        // 
        this.MyDailyRecurrenceControl.Appearance.BackColor = System.Drawing.Color.Transparent;
        this.MyDailyRecurrenceControl.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyDailyRecurrenceControl.Appearance.Options.UseBackColor = true;
        this.MyDailyRecurrenceControl.Appearance.Options.UseFont = true;
        this.MyDailyRecurrenceControl.Location = new System.Drawing.Point(120, 3);
        this.MyDailyRecurrenceControl.Margin = new System.Windows.Forms.Padding(0);
        this.MyDailyRecurrenceControl.Name = "MyDailyRecurrenceControl";
        this.MyDailyRecurrenceControl.Size = new System.Drawing.Size(359, 82);
        this.MyDailyRecurrenceControl.TabIndex = 0;
        // 
        // MyMonthlyRecurrenceControl
        // 
        this.MyMonthlyRecurrenceControl.Appearance.BackColor = System.Drawing.Color.Transparent;
        this.MyMonthlyRecurrenceControl.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyMonthlyRecurrenceControl.Appearance.Options.UseBackColor = true;
        this.MyMonthlyRecurrenceControl.Appearance.Options.UseFont = true;
        this.MyMonthlyRecurrenceControl.Location = new System.Drawing.Point(120, 3);
        this.MyMonthlyRecurrenceControl.Name = "MyMonthlyRecurrenceControl";
        this.MyMonthlyRecurrenceControl.Size = new System.Drawing.Size(388, 94);
        this.MyMonthlyRecurrenceControl.TabIndex = 0;
        this.MyMonthlyRecurrenceControl.Visible = false;
        // 
        // MyWeeklyRecurrenceControl
        // 
        this.MyWeeklyRecurrenceControl.Appearance.BackColor = System.Drawing.Color.Transparent;
        this.MyWeeklyRecurrenceControl.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyWeeklyRecurrenceControl.Appearance.Options.UseBackColor = true;
        this.MyWeeklyRecurrenceControl.Appearance.Options.UseFont = true;
        this.MyWeeklyRecurrenceControl.Location = new System.Drawing.Point(120, 3);
        this.MyWeeklyRecurrenceControl.Name = "MyWeeklyRecurrenceControl";
        this.MyWeeklyRecurrenceControl.Size = new System.Drawing.Size(311, 94);
        this.MyWeeklyRecurrenceControl.TabIndex = 0;
        this.MyWeeklyRecurrenceControl.Visible = false;
        // 
        // MyYearlyRecurrenceControl
        // 
        this.MyYearlyRecurrenceControl.Appearance.BackColor = System.Drawing.Color.Transparent;
        this.MyYearlyRecurrenceControl.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyYearlyRecurrenceControl.Appearance.Options.UseBackColor = true;
        this.MyYearlyRecurrenceControl.Appearance.Options.UseFont = true;
        this.MyYearlyRecurrenceControl.Location = new System.Drawing.Point(120, 3);
        this.MyYearlyRecurrenceControl.Name = "MyYearlyRecurrenceControl";
        this.MyYearlyRecurrenceControl.Size = new System.Drawing.Size(311, 94);
        this.MyYearlyRecurrenceControl.TabIndex = 4;
        this.MyYearlyRecurrenceControl.Visible = false;
        // 
        // MyChkYearly
        // 
        this.MyChkYearly.Location = new System.Drawing.Point(3, 80);
        this.MyChkYearly.Name = "MyChkYearly";
        this.MyChkYearly.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkYearly.Properties.Appearance.Options.UseFont = true;
        this.MyChkYearly.Properties.Caption = "%Jährlich";
        this.MyChkYearly.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkYearly.Properties.RadioGroupIndex = 1;
        this.MyChkYearly.Size = new System.Drawing.Size(94, 20);
        this.MyChkYearly.TabIndex = 3;
        this.MyChkYearly.TabStop = false;
        this.MyChkYearly.Tag = DevExpress.XtraScheduler.RecurrenceType.Yearly;
        // 
        // MyChkMonthly
        // 
        this.MyChkMonthly.Location = new System.Drawing.Point(3, 54);
        this.MyChkMonthly.Name = "MyChkMonthly";
        this.MyChkMonthly.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkMonthly.Properties.Appearance.Options.UseFont = true;
        this.MyChkMonthly.Properties.Caption = "%Monatlich";
        this.MyChkMonthly.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkMonthly.Properties.RadioGroupIndex = 1;
        this.MyChkMonthly.Size = new System.Drawing.Size(94, 20);
        this.MyChkMonthly.TabIndex = 2;
        this.MyChkMonthly.TabStop = false;
        this.MyChkMonthly.Tag = DevExpress.XtraScheduler.RecurrenceType.Monthly;
        // 
        // MyChkWeekly
        // 
        this.MyChkWeekly.EditValue = true;
        this.MyChkWeekly.Location = new System.Drawing.Point(3, 29);
        this.MyChkWeekly.Name = "MyChkWeekly";
        this.MyChkWeekly.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkWeekly.Properties.Appearance.Options.UseFont = true;
        this.MyChkWeekly.Properties.Caption = "%Wöchentlich";
        this.MyChkWeekly.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkWeekly.Properties.RadioGroupIndex = 1;
        this.MyChkWeekly.Size = new System.Drawing.Size(94, 20);
        this.MyChkWeekly.TabIndex = 1;
        this.MyChkWeekly.Tag = DevExpress.XtraScheduler.RecurrenceType.Weekly;
        // 
        // MyChkDaily
        // 
        this.MyChkDaily.Location = new System.Drawing.Point(3, 5);
        this.MyChkDaily.Name = "MyChkDaily";
        this.MyChkDaily.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkDaily.Properties.Appearance.Options.UseFont = true;
        this.MyChkDaily.Properties.Caption = "%Täglich";
        this.MyChkDaily.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkDaily.Properties.RadioGroupIndex = 1;
        this.MyChkDaily.Size = new System.Drawing.Size(94, 20);
        this.MyChkDaily.TabIndex = 0;
        this.MyChkDaily.TabStop = false;
        this.MyChkDaily.Tag = DevExpress.XtraScheduler.RecurrenceType.Daily;
        // 
        // MyGrpRecurrenceRange
        // 
        this.MyGrpRecurrenceRange.CanvasColor = System.Drawing.SystemColors.Control;
        this.MyGrpRecurrenceRange.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
        this.MyGrpRecurrenceRange.Controls.Add(this.MyLblRangeOccurrencesCount);
        this.MyGrpRecurrenceRange.Controls.Add(this.MySpinRangeOccurrencesCount);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyEdtRangeEnd);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyChkNoEndDate);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyChkEndAfterNumberOfOccurrences);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyChkEndByDate);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyEdtRangeStart);
        this.MyGrpRecurrenceRange.Controls.Add(this.MyLblRangeStart);
        this.MyGrpRecurrenceRange.DisabledBackColor = System.Drawing.Color.Empty;
        this.MyGrpRecurrenceRange.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyGrpRecurrenceRange.Location = new System.Drawing.Point(12, 278);
        this.MyGrpRecurrenceRange.Name = "MyGrpRecurrenceRange";
        this.MyGrpRecurrenceRange.Size = new System.Drawing.Size(511, 100);
        this.MyGrpRecurrenceRange.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
        this.MyGrpRecurrenceRange.Style.BackColorGradientAngle = 90;
        this.MyGrpRecurrenceRange.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
        this.MyGrpRecurrenceRange.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrenceRange.Style.BorderBottomWidth = 1;
        this.MyGrpRecurrenceRange.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
        this.MyGrpRecurrenceRange.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrenceRange.Style.BorderLeftWidth = 1;
        this.MyGrpRecurrenceRange.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrenceRange.Style.BorderRightWidth = 1;
        this.MyGrpRecurrenceRange.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
        this.MyGrpRecurrenceRange.Style.BorderTopWidth = 1;
        this.MyGrpRecurrenceRange.Style.CornerDiameter = 4;
        this.MyGrpRecurrenceRange.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
        this.MyGrpRecurrenceRange.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
        this.MyGrpRecurrenceRange.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
        this.MyGrpRecurrenceRange.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
        this.MyGrpRecurrenceRange.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpRecurrenceRange.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.MyGrpRecurrenceRange.TabIndex = 62;
        this.MyGrpRecurrenceRange.Text = "%Seriendauer";
        // 
        // MyLblRangeOccurrencesCount
        // 
        this.MyLblRangeOccurrencesCount.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyLblRangeOccurrencesCount.Appearance.Options.UseFont = true;
        this.MyLblRangeOccurrencesCount.Location = new System.Drawing.Point(382, 31);
        this.MyLblRangeOccurrencesCount.Name = "MyLblRangeOccurrencesCount";
        this.MyLblRangeOccurrencesCount.Size = new System.Drawing.Size(52, 13);
        this.MyLblRangeOccurrencesCount.TabIndex = 16;
        this.MyLblRangeOccurrencesCount.Text = "%Terminen";
        // 
        // MySpinRangeOccurrencesCount
        // 
        this.MySpinRangeOccurrencesCount.EditValue = new decimal(new int[] { 1, 0, 0, 0 });
        this.MySpinRangeOccurrencesCount.Location = new System.Drawing.Point(313, 28);
        this.MySpinRangeOccurrencesCount.Name = "MySpinRangeOccurrencesCount";
        this.MySpinRangeOccurrencesCount.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MySpinRangeOccurrencesCount.Properties.Appearance.Options.UseFont = true;
        this.MySpinRangeOccurrencesCount.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MySpinRangeOccurrencesCount.Properties.MaskSettings.Set("mask", "N00");
        this.MySpinRangeOccurrencesCount.Properties.MaxValue = new decimal(new int[] { 100000000, 0, 0, 0 });
        this.MySpinRangeOccurrencesCount.Properties.MinValue = new decimal(new int[] { 1, 0, 0, 0 });
        this.MySpinRangeOccurrencesCount.Size = new System.Drawing.Size(55, 20);
        this.MySpinRangeOccurrencesCount.TabIndex = 15;
        // 
        // MyEdtRangeEnd
        // 
        this.MyEdtRangeEnd.EditValue = null;
        this.MyEdtRangeEnd.Location = new System.Drawing.Point(313, 2);
        this.MyEdtRangeEnd.Name = "MyEdtRangeEnd";
        this.MyEdtRangeEnd.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyEdtRangeEnd.Properties.Appearance.Options.UseFont = true;
        this.MyEdtRangeEnd.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtRangeEnd.Properties.CalendarTimeProperties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtRangeEnd.Size = new System.Drawing.Size(102, 20);
        this.MyEdtRangeEnd.TabIndex = 14;
        // 
        // MyChkNoEndDate
        // 
        this.MyChkNoEndDate.Location = new System.Drawing.Point(196, 54);
        this.MyChkNoEndDate.Name = "MyChkNoEndDate";
        this.MyChkNoEndDate.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkNoEndDate.Properties.Appearance.Options.UseFont = true;
        this.MyChkNoEndDate.Properties.Caption = "%Kein Endedatum";
        this.MyChkNoEndDate.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkNoEndDate.Properties.RadioGroupIndex = 2;
        this.MyChkNoEndDate.Size = new System.Drawing.Size(131, 20);
        this.MyChkNoEndDate.TabIndex = 13;
        this.MyChkNoEndDate.TabStop = false;
        this.MyChkNoEndDate.Tag = DevExpress.XtraScheduler.RecurrenceRange.NoEndDate;
        // 
        // MyChkEndAfterNumberOfOccurrences
        // 
        this.MyChkEndAfterNumberOfOccurrences.Location = new System.Drawing.Point(196, 28);
        this.MyChkEndAfterNumberOfOccurrences.Name = "MyChkEndAfterNumberOfOccurrences";
        this.MyChkEndAfterNumberOfOccurrences.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkEndAfterNumberOfOccurrences.Properties.Appearance.Options.UseFont = true;
        this.MyChkEndAfterNumberOfOccurrences.Properties.Caption = "%Endet nach:";
        this.MyChkEndAfterNumberOfOccurrences.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkEndAfterNumberOfOccurrences.Properties.RadioGroupIndex = 2;
        this.MyChkEndAfterNumberOfOccurrences.Size = new System.Drawing.Size(94, 20);
        this.MyChkEndAfterNumberOfOccurrences.TabIndex = 12;
        this.MyChkEndAfterNumberOfOccurrences.TabStop = false;
        this.MyChkEndAfterNumberOfOccurrences.Tag = DevExpress.XtraScheduler.RecurrenceRange.OccurrenceCount;
        // 
        // MyChkEndByDate
        // 
        this.MyChkEndByDate.EditValue = true;
        this.MyChkEndByDate.Location = new System.Drawing.Point(196, 2);
        this.MyChkEndByDate.Name = "MyChkEndByDate";
        this.MyChkEndByDate.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyChkEndByDate.Properties.Appearance.Options.UseFont = true;
        this.MyChkEndByDate.Properties.Caption = "%Endet am:";
        this.MyChkEndByDate.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio;
        this.MyChkEndByDate.Properties.RadioGroupIndex = 2;
        this.MyChkEndByDate.Size = new System.Drawing.Size(94, 20);
        this.MyChkEndByDate.TabIndex = 11;
        this.MyChkEndByDate.Tag = DevExpress.XtraScheduler.RecurrenceRange.EndByDate;
        // 
        // MyEdtRangeStart
        // 
        this.MyEdtRangeStart.EditValue = null;
        this.MyEdtRangeStart.Location = new System.Drawing.Point(67, 2);
        this.MyEdtRangeStart.Name = "MyEdtRangeStart";
        this.MyEdtRangeStart.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyEdtRangeStart.Properties.Appearance.Options.UseFont = true;
        this.MyEdtRangeStart.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtRangeStart.Properties.CalendarTimeProperties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
        this.MyEdtRangeStart.Size = new System.Drawing.Size(102, 20);
        this.MyEdtRangeStart.TabIndex = 10;
        // 
        // MyLblRangeStart
        // 
        this.MyLblRangeStart.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
        this.MyLblRangeStart.Appearance.Options.UseFont = true;
        this.MyLblRangeStart.Location = new System.Drawing.Point(3, 5);
        this.MyLblRangeStart.Name = "MyLblRangeStart";
        this.MyLblRangeStart.Size = new System.Drawing.Size(33, 13);
        this.MyLblRangeStart.TabIndex = 9;
        this.MyLblRangeStart.Text = "%Start:";
        // 
        // PanelControl1
        // 
        this.PanelControl1.Appearance.BackColor = System.Drawing.Color.White;
        this.PanelControl1.Appearance.BorderColor = System.Drawing.Color.Black;
        this.PanelControl1.Appearance.Options.UseBackColor = true;
        this.PanelControl1.Appearance.Options.UseBorderColor = true;
        this.PanelControl1.Appearance.Options.UseForeColor = true;
        this.PanelControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
        this.PanelControl1.Controls.Add(this.PanelControl3);
        this.PanelControl1.Dock = System.Windows.Forms.DockStyle.Bottom;
        this.PanelControl1.Location = new System.Drawing.Point(0, 384);
        this.PanelControl1.Name = "PanelControl1";
        this.PanelControl1.Size = new System.Drawing.Size(536, 37);
        this.PanelControl1.TabIndex = 49;
        // 
        // PanelControl3
        // 
        this.PanelControl3.Appearance.BackColor = System.Drawing.Color.White;
        this.PanelControl3.Appearance.Options.UseBackColor = true;
        this.PanelControl3.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
        this.PanelControl3.Controls.Add(this.MyBtnRemoveRecurrence);
        this.PanelControl3.Controls.Add(this.MyBtnOk);
        this.PanelControl3.Controls.Add(this.MyBtnCancel);
        this.PanelControl3.Dock = System.Windows.Forms.DockStyle.Fill;
        this.PanelControl3.Location = new System.Drawing.Point(2, 2);
        this.PanelControl3.Name = "PanelControl3";
        this.PanelControl3.Size = new System.Drawing.Size(532, 33);
        this.PanelControl3.TabIndex = 0;
        // 
        // lblItem
        // 
        this.lblItem.Appearance.BackColor = System.Drawing.SystemColors.Control;
        this.lblItem.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f);
        this.lblItem.Appearance.Options.UseBackColor = true;
        this.lblItem.Appearance.Options.UseFont = true;
        this.lblItem.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
        this.lblItem.Dock = System.Windows.Forms.DockStyle.Fill;
        this.lblItem.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter;
        this.lblItem.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft;
        this.lblItem.ImageOptions.Image = global::RenvaTix.Properties.Resources.Application32;
        this.lblItem.IndentBetweenImageAndText = 5;
        this.lblItem.Location = new System.Drawing.Point(3, 0);
        this.lblItem.Name = "lblItem";
        this.lblItem.Size = new System.Drawing.Size(533, 36);
        this.lblItem.TabIndex = 54;
        this.lblItem.Text = "%Serientermin";
        // 
        // PanelControl2
        // 
        this.PanelControl2.Appearance.BackColor = System.Drawing.SystemColors.Control;
        this.PanelControl2.Appearance.Options.UseBackColor = true;
        this.PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
        this.PanelControl2.Controls.Add(this.lblItem);
        this.PanelControl2.Dock = System.Windows.Forms.DockStyle.Top;
        this.PanelControl2.Location = new System.Drawing.Point(0, 0);
        this.PanelControl2.Name = "PanelControl2";
        this.PanelControl2.Padding = new System.Windows.Forms.Padding(3, 0, 0, 0);
        this.PanelControl2.Size = new System.Drawing.Size(536, 36);
        this.PanelControl2.TabIndex = 59;
        // 
        // frmCustomAppointmentRecurrence
        // 
        this.AcceptButton = this.MyBtnOk;
        this.AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        this.BackColor = System.Drawing.Color.White;
        this.CancelButton = this.MyBtnCancel;
        this.ClientSize = new System.Drawing.Size(536, 421);
        this.Controls.Add(this.MyGrpAptTime);
        this.Controls.Add(this.MyGrpRecurrenceRange);
        this.Controls.Add(this.MyGrpRecurrencePattern);
        this.Controls.Add(this.PanelControl2);
        this.Controls.Add(this.PanelControl1);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "frmCustomAppointmentRecurrence";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        this.Text = "frmCustomAppointmentRecurrence";
        this.MyGrpAptTime.ResumeLayout(false);
        this.MyGrpAptTime.PerformLayout();
        this.MyEdtTimeZone.Properties.EndInit();
        this.MyCbDuration.Properties.EndInit();
        this.MyEdtEndTime.Properties.EndInit();
        this.MyEdtStartTime.Properties.EndInit();
        this.MyGrpRecurrencePattern.ResumeLayout(false);
        this.PanelControl4.EndInit();
        this.MyChkYearly.Properties.EndInit();
        this.MyChkMonthly.Properties.EndInit();
        this.MyChkWeekly.Properties.EndInit();
        this.MyChkDaily.Properties.EndInit();
        this.MyGrpRecurrenceRange.ResumeLayout(false);
        this.MyGrpRecurrenceRange.PerformLayout();
        this.MySpinRangeOccurrencesCount.Properties.EndInit();
        this.MyEdtRangeEnd.Properties.CalendarTimeProperties.EndInit();
        this.MyEdtRangeEnd.Properties.EndInit();
        this.MyChkNoEndDate.Properties.EndInit();
        this.MyChkEndAfterNumberOfOccurrences.Properties.EndInit();
        this.MyChkEndByDate.Properties.EndInit();
        this.MyEdtRangeStart.Properties.CalendarTimeProperties.EndInit();
        this.MyEdtRangeStart.Properties.EndInit();
        this.PanelControl1.EndInit();
        this.PanelControl1.ResumeLayout(false);
        this.PanelControl3.EndInit();
        this.PanelControl3.ResumeLayout(false);
        this.PanelControl2.EndInit();
        this.PanelControl2.ResumeLayout(false);
        this.ResumeLayout(false);
    }
}
