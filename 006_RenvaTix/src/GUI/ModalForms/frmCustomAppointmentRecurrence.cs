/*
 * Edits the recurrence of a scheduler pattern appointment in a modal dialog: start and end time,
 * duration, optional time zone, the daily/weekly/monthly/yearly pattern and the series range. The
 * constructor takes the pattern and its IRecurrenceInfo and keeps them as the shared state that
 * every handler reads and writes. It then fills the editors from them, and ShowDialog(Engine,
 * frmMain, Form) localizes the texts before showing the form. Editor events write changes back
 * into the pattern and recurrence info and then refresh the range editors from the info. Almost
 * every such write runs between matching Unsubscribe/Subscribe calls so that setting an editor
 * value does not re-enter the handlers. OK runs validation and warnings before setting
 * DialogResult.OK.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using static PritaNex.Handler;
using RenviVik;
using AMEngine;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Localization;
using DevExpress.XtraScheduler.Native;
using DevExpress.XtraScheduler.UI;
using DevExpress.XtraScheduler.UI.Internal;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmCustomAppointmentRecurrence : Form
    {
        /// <summary>
        /// The steps run in a fixed order. The pattern is checked and stored first, then the
        /// designer controls are built, then a current pattern control is chosen, then all-day is
        /// cleared, and only then are the editors filled. InitializeControls needs both the
        /// controls and the pattern.
        /// </summary>
        public frmCustomAppointmentRecurrence(Appointment poPattern, DevExpress.XtraScheduler.FirstDayOfWeek peFirstDayOfWeek, AppointmentFormControllerBase poController)
        {
            // A null pattern and a pattern whose Type is not AppointmentType.Pattern both go to
            // Exceptions.ThrowArgumentException before any field is set.
            if (poPattern == null)
            {
                Exceptions.ThrowArgumentException("pattern", poPattern);
            }
            if (poPattern.Type != AppointmentType.Pattern)
            {
                Exceptions.ThrowArgumentException("pattern", poPattern);
            }

            _pattern = poPattern;
            _rinfo = poPattern.RecurrenceInfo;
            _controller = poController;
            // With a controller, the controller's time zone wins over the pattern's own zone.
            // Without one, ToClientTime and FromClientTime return dates unchanged, so this zone
            // has no effect on conversion.
            TimeZoneId = ((poController == null) ? poPattern.TimeZoneId : poController.TimeZoneId);
            _validator = CreateRecurrenceValidator();
            // The helper is built with the local machine's zone id. ToClientTime, FromClientTime,
            // ValidateStart and ResetPatternAllDay all go through it.
            moTimeZoneHelper = new TimeZoneHelper(TimeZoneInfo.Local.Id);
            InitializeComponent();
            // A current control must exist before InitializeControls runs.
            // ChangeCurrentRecurrenceControl hides it, and UpdateRecurrenceInfoRange calls the
            // Subscribe and Unsubscribe pattern-control methods, which dereference it.
            CurrentRecurrenceControl = MyDailyRecurrenceControl;
            // Runs before the editors are filled, so the time editors show the converted timed
            // start rather than an all-day one.
            ResetPatternAllDay();
            InitializeControls(peFirstDayOfWeek);
            // Runs last because it may hide the time zone editor after InitializeControls has set
            // its visibility.
            UpdateTimeZoneLayout();
        }

        private string TimeZoneId
        {
            get
            {
                return _timeZoneId;
            }
            set
            {
                _timeZoneId = value;
            }
        }

        /// <summary>
        /// Off by default. When set, OnOkButton asks the user for confirmation before accepting a
        /// changed recurrence.
        /// </summary>
        public bool ShowExceptionsRemoveMsgBox
        {
            get
            {
                return _showExceptionsRemoveMsgBox;
            }
            set
            {
                _showExceptionsRemoveMsgBox = value;
            }
        }

        private Appointment Pattern
        {
            get { return _pattern; }
        }

        private IRecurrenceInfo RecurrenceInfo
        {
            get { return _rinfo; }
        }

        private RecurrenceControlBase CurrentRecurrenceControl
        {
            get
            {
                return _currentRecurrenceControl;
            }
            set
            {
                _currentRecurrenceControl = value;
            }
        }

        /// <summary>
        /// Mirrors the selected type radio. GetRecurrenceType and ChangeCurrentRecurrenceControl
        /// read this field, not the check editors.
        /// </summary>
        private RecurrenceType RecurrenceType
        {
            get
            {
                return _RecurrenceType;
            }
            set
            {
                _RecurrenceType = value;
            }
        }

        /// <summary>
        /// Mirrors the selected end-type radio. SetRangeType and chkEndTypeChanged set it, and
        /// UpdateRecurrenceRangeControls reads it to build the range.
        /// </summary>
        private RecurrenceRange RecurrenceRange
        {
            get
            {
                return _RecurrenceRange;
            }
            set
            {
                _RecurrenceRange = value;
            }
        }

        private SchedulerRecurrenceValidator Validator
        {
            get { return _validator; }
        }

        private AppointmentFormControllerBase Controller
        {
            get { return _controller; }
        }

        /// <summary>
        /// Converts from operation time into the form's TimeZoneId for display. The conversion only
        /// happens when a controller is present; otherwise the date passes through unchanged.
        /// </summary>
        DateTime ToClientTime(DateTime poDate)
        {
            if (Controller != null)
                return moTimeZoneHelper.FromOperationTime(poDate, TimeZoneId);
            return poDate;
        }
        /// <summary>
        /// Reverse of ToClientTime, used before editor values are written to the pattern or
        /// recurrence info. An exception thrown here is what ValidateStart treats as an invalid
        /// start.
        /// </summary>
        DateTime FromClientTime(DateTime poDate)
        {
            if (Controller != null)
                return moTimeZoneHelper.ToOperationTime(poDate, TimeZoneId);
            return poDate;
        }

        #region Validator
        private SchedulerRecurrenceValidator CreateRecurrenceValidator()
        {
            return new SchedulerRecurrenceValidator();
        }
        #endregion

        #region Event subscribing...
        /// <summary>
        /// All four type radios share one handler, which tells them apart by their Tag.
        /// </summary>
        private void SubscribeRecurrenceTypeControlsEvents()
        {
            MyChkWeekly.EditValueChanged += new EventHandler(chkRecurrenceTypeChanged);
            MyChkMonthly.EditValueChanged += new EventHandler(chkRecurrenceTypeChanged);
            MyChkDaily.EditValueChanged += new EventHandler(chkRecurrenceTypeChanged);
            MyChkYearly.EditValueChanged += new EventHandler(chkRecurrenceTypeChanged);
        }
        private void UnsubscribeRecurrenceTypeControlsEvents()
        {
            MyChkWeekly.EditValueChanged -= new EventHandler(chkRecurrenceTypeChanged);
            MyChkMonthly.EditValueChanged -= new EventHandler(chkRecurrenceTypeChanged);
            MyChkDaily.EditValueChanged -= new EventHandler(chkRecurrenceTypeChanged);
            MyChkYearly.EditValueChanged -= new EventHandler(chkRecurrenceTypeChanged);
        }
        /// <summary>
        /// Covers the range editors and the start time editor's Validating/InvalidValue. Every
        /// method that writes those editors in code removes this whole set first.
        /// </summary>
        private void SubscribeRecurrenceRangeControlsEvents()
        {
            MyEdtRangeStart.Validating += new System.ComponentModel.CancelEventHandler(edtRangeStart_Validating);
            MyEdtRangeStart.Validated += new EventHandler(edtRangeStart_Validated);
            MyEdtRangeStart.InvalidValue += new InvalidValueExceptionEventHandler(edtRangeStart_InvalidValue);

            MySpinRangeOccurrencesCount.EditValueChanged += new EventHandler(spinRangeOccurrencesCount_EditValueChanged);
            MySpinRangeOccurrencesCount.Validating += new System.ComponentModel.CancelEventHandler(spinRangeOccurrencesCount_Validating);
            MySpinRangeOccurrencesCount.Validated += new EventHandler(spinRangeOccurrencesCount_Validated);
            MySpinRangeOccurrencesCount.InvalidValue += new InvalidValueExceptionEventHandler(spinRangeOccurrencesCount_InvalidValue);

            MyEdtRangeEnd.EditValueChanged += new EventHandler(edtRangeEnd_EditValueChanged);
            MyEdtRangeEnd.Validating += new System.ComponentModel.CancelEventHandler(edtRangeEnd_Validating);
            MyEdtRangeEnd.Validated += new EventHandler(edtRangeEnd_Validated);
            MyEdtRangeEnd.InvalidValue += new InvalidValueExceptionEventHandler(edtRangeEnd_InvalidValue);

            MyChkNoEndDate.EditValueChanged += new EventHandler(chkEndTypeChanged);
            MyChkEndAfterNumberOfOccurrences.EditValueChanged += new EventHandler(chkEndTypeChanged);
            MyChkEndByDate.EditValueChanged += new EventHandler(chkEndTypeChanged);

            MyEdtStartTime.Validating += new System.ComponentModel.CancelEventHandler(edtStartTime_Validating);
            MyEdtStartTime.InvalidValue += new InvalidValueExceptionEventHandler(edtStartTime_InvalidValue);
        }
        private void UnsubscribeRecurrenceRangeControlsEvents()
        {
            MyEdtRangeStart.Validated -= new EventHandler(edtRangeStart_Validated);
            MyEdtRangeStart.Validating -= new System.ComponentModel.CancelEventHandler(edtRangeStart_Validating);
            MyEdtRangeStart.InvalidValue -= new InvalidValueExceptionEventHandler(edtRangeStart_InvalidValue);

            MySpinRangeOccurrencesCount.EditValueChanged -= new EventHandler(spinRangeOccurrencesCount_EditValueChanged);
            MySpinRangeOccurrencesCount.Validating -= new System.ComponentModel.CancelEventHandler(spinRangeOccurrencesCount_Validating);
            MySpinRangeOccurrencesCount.Validated -= new EventHandler(spinRangeOccurrencesCount_Validated);
            MySpinRangeOccurrencesCount.InvalidValue -= new InvalidValueExceptionEventHandler(spinRangeOccurrencesCount_InvalidValue);

            MyEdtRangeEnd.EditValueChanged -= new EventHandler(edtRangeEnd_EditValueChanged);
            MyEdtRangeEnd.Validating -= new System.ComponentModel.CancelEventHandler(edtRangeEnd_Validating);
            MyEdtRangeEnd.Validated -= new EventHandler(edtRangeEnd_Validated);
            MyEdtRangeEnd.InvalidValue -= new InvalidValueExceptionEventHandler(edtRangeEnd_InvalidValue);

            MyChkNoEndDate.EditValueChanged -= new EventHandler(chkEndTypeChanged);
            MyChkEndAfterNumberOfOccurrences.EditValueChanged -= new EventHandler(chkEndTypeChanged);
            MyChkEndByDate.EditValueChanged -= new EventHandler(chkEndTypeChanged);

            MyEdtStartTime.Validating -= new System.ComponentModel.CancelEventHandler(edtStartTime_Validating);
            MyEdtStartTime.InvalidValue -= new InvalidValueExceptionEventHandler(edtStartTime_InvalidValue);
        }
        /// <summary>
        /// The start time editor's Validated belongs to this set and not to the range set.
        /// OnStartModified removes both sets while it rewrites the start.
        /// </summary>
        private void SubscribeAppointmentTimeControlsEvents()
        {
            MyEdtStartTime.Validated += new EventHandler(edtStartTime_Validated);
            MyEdtEndTime.Validated += new EventHandler(edtEndTime_Validated);

            MyCbDuration.InvalidValue += new InvalidValueExceptionEventHandler(cbDuration_InvalidValue);
            MyCbDuration.Validating += new System.ComponentModel.CancelEventHandler(cbDuration_Validating);
            MyCbDuration.Validated += new EventHandler(cbDuration_Validated);

            MyEdtTimeZone.EditValueChanged += OnEdtTimeZoneEditValueChanged;
        }
        private void UnsubscribeAppointmentTimeControlsEvents()
        {
            MyEdtStartTime.Validated -= new EventHandler(edtStartTime_Validated);
            MyEdtEndTime.Validated -= new EventHandler(edtEndTime_Validated);

            MyCbDuration.InvalidValue -= new InvalidValueExceptionEventHandler(cbDuration_InvalidValue);
            MyCbDuration.Validating -= new System.ComponentModel.CancelEventHandler(cbDuration_Validating);
            MyCbDuration.Validated -= new EventHandler(cbDuration_Validated);

            MyEdtTimeZone.EditValueChanged -= OnEdtTimeZoneEditValueChanged;
        }
        /// <summary>
        /// Only the current pattern control is hooked. The control must be detached before
        /// CurrentRecurrenceControl is swapped, or the handler stays on the old control.
        /// </summary>
        private void SubscribeRecurrencePatternControlEvents()
        {
            CurrentRecurrenceControl.RecurrenceInfoChanged += OnRecurrenceInfoChanged;
        }
        private void UnsubscribeRecurrencePatternControlEvents()
        {
            CurrentRecurrenceControl.RecurrenceInfoChanged -= OnRecurrenceInfoChanged;
        }
        #endregion

        #region InitializeControls
        private void InitializeControls(DevExpress.XtraScheduler.FirstDayOfWeek firstDayOfWeek)
        {
            InitRecurrenceControls(firstDayOfWeek);
            // Stores the type before checking a radio. The radio events are not hooked yet, so
            // checking it does not reset the recurrence info.
            this.RecurrenceType = RecurrenceInfo.Type;
            SetRecurrenceType(RecurrenceInfo.Type);

            // Swaps in the pattern control for the stored type and hands it the shared recurrence
            // info.
            ChangeCurrentRecurrenceControl();
            CurrentRecurrenceControl.RecurrenceInfo = RecurrenceInfo;

            // Writes the info's own values back through UpdateRange with the pattern. This also
            // leaves the pattern control's RecurrenceInfoChanged hooked.
            UpdateRecurrenceInfoRange(RecurrenceInfo.Start, RecurrenceInfo.End, RecurrenceInfo.Range, RecurrenceInfo.OccurrenceCount);

            // Removes that hook again while the time editors are being filled.
            UnsubscribeRecurrencePatternControlEvents();

            MyEdtStartTime.Time = ToClientTime(Pattern.Start);
            MyEdtEndTime.Time = ToClientTime(Pattern.End);
            MyCbDuration.Duration = Pattern.Duration;
            // An empty id is used when there is no controller; the editor then stays hidden on the
            // next line.
            MyEdtTimeZone.TimeZoneId = (Controller == null) ? "" : TimeZoneId;
            MyEdtTimeZone.Visible = ((Controller != null) && Controller.TimeZoneVisible);

            // Fills the range editors from RecurrenceInfo while the range events are unhooked.
            // Setting the end date therefore does not force EndByDate.
            UpdateRecurrenceRangeControlsCore();

            // Hooked last, so none of the values set above fire the time, duration or type
            // handlers.
            SubscribeAppointmentTimeControlsEvents();
            SubscribeRecurrenceTypeControlsEvents();
        }
        /// <summary>
        /// A new zone is written to both the form and the pattern. OnStartModified then recomputes
        /// the pattern start from the unchanged editor values, now read in the new zone.
        /// </summary>
        private void OnEdtTimeZoneEditValueChanged(object sender, EventArgs e)
        {
            TimeZoneId = MyEdtTimeZone.TimeZoneId;
            Pattern.TimeZoneId = TimeZoneId;
            this.OnStartModified();
        }
        void InitRecurrenceControls(DevExpress.XtraScheduler.FirstDayOfWeek firstDayOfWeek)
        {
            MyWeeklyRecurrenceControl.FirstDayOfWeek = firstDayOfWeek;
        }
        #endregion
        #region Recurrence type controls
        private RecurrenceType GetRecurrenceType()
        {
            return RecurrenceType;
        }
        /// <summary>
        /// Only Weekly, Monthly and Yearly get their own radio. Daily and any other type check the
        /// daily radio.
        /// </summary>
        private void SetRecurrenceType(RecurrenceType type)
        {
            switch (type)
            {
                case RecurrenceType.Weekly:
                    MyChkWeekly.Checked = true;
                    break;
                case RecurrenceType.Monthly:
                    MyChkMonthly.Checked = true;
                    break;
                case RecurrenceType.Yearly:
                    MyChkYearly.Checked = true;
                    break;
                default:
                    MyChkDaily.Checked = true;
                    break;
            }
        }
        #endregion
        #region RecurrenceInfo
        /// <summary>
        /// Resets the shared info to the currently stored type. The current control's base info
        /// events are detached meanwhile so it does not react to the intermediate state.
        /// </summary>
        private void ResetRecurrenceInfo()
        {
            UnsubscribeRecurrenceBaseInfoEvents();
            try
            {
                RecurrenceInfo.Reset(GetRecurrenceType());
            }
            finally
            {
                SubscribeRecurrenceBaseInfoEvents();
            }
        }
        /// <summary>
        /// Writes start, end, range type and count through the internal UpdateRange, which also
        /// receives the pattern. The pattern control's RecurrenceInfoChanged is unhooked meanwhile
        /// so the write does not call back into UpdateRecurrenceRangeControls.
        /// </summary>
        void UpdateRecurrenceInfoRange(DateTime start, DateTime end, RecurrenceRange rangeType, int occurrencesCount)
        {
            UnsubscribeRecurrencePatternControlEvents();
            try
            {
                ((DevExpress.XtraScheduler.Internal.IInternalRecurrenceInfo)RecurrenceInfo).UpdateRange(start, end, rangeType, occurrencesCount, Pattern);
            }
            finally
            {
                SubscribeRecurrencePatternControlEvents();
            }
        }
        #endregion  
        #region Recurrence range controls
        /// <summary>
        /// Reads the editors into the recurrence info, then reads the info back into the editors.
        /// The editors therefore show whatever the info kept.
        /// </summary>
        void UpdateRecurrenceRangeControls()
        {
            RecurrenceRange range = GetRangeType();

            // Fallback count. It is used when the range is not OccurrenceCount, and also when the
            // spin value cannot be converted, because the catch leaves the value as it was.
            int occurrencesCount = 10;
            if (range == RecurrenceRange.OccurrenceCount)
            {
                try
                {
                    occurrencesCount = Convert.ToInt32(MySpinRangeOccurrencesCount.EditValue);
                }
                catch
                {
                }
            }
            // Both editor dates go through FromClientTime, so the info holds operation time. The
            // end date is passed even when the range is NoEndDate or OccurrenceCount.
            UpdateRecurrenceInfoRange(FromClientTime(MyEdtRangeStart.DateTime), FromClientTime(MyEdtRangeEnd.DateTime), range, occurrencesCount);
            UpdateRecurrenceRangeControlsCore();
        }
        /// <summary>
        /// Copies RecurrenceInfo into the range editors.
        /// </summary>
        void UpdateRecurrenceRangeControlsCore()
        {
            // Without this, setting the end date would run edtRangeEnd_EditValueChanged and force
            // EndByDate. Setting the count would force OccurrenceCount, and checking a radio would
            // recurse through chkEndTypeChanged.
            UnsubscribeRecurrenceRangeControlsEvents();

            try
            {
                MyEdtRangeStart.DateTime = ToClientTime(RecurrenceInfo.Start);
                // The radio is set from the info's range before the count and the end date are
                // written. Because events are off, it stays the way the info says.
                SetRangeType(RecurrenceInfo.Range);
                MySpinRangeOccurrencesCount.EditValue = RecurrenceInfo.OccurrenceCount;
                MyEdtRangeEnd.DateTime = ToClientTime(RecurrenceInfo.End);
            }
            finally
            {
                SubscribeRecurrenceRangeControlsEvents();
            }
        }
        #endregion
        #region Recurrence followers events
        /// <summary>
        /// Layout is suspended while one pattern control is hidden and another shown.
        /// </summary>
        void OnRecurrenceTypeEditValueChanged()
        {
            SuspendLayout();
            try
            {
                UnsubscribeRecurrencePatternControlEvents();
                try
                {
                    // The outgoing control is detached from the shared info before the swap. After
                    // the swap the new control is attached and the range is pushed again.
                    if (CurrentRecurrenceControl != null)
                        CurrentRecurrenceControl.RecurrenceInfo = null;
                    ChangeCurrentRecurrenceControl();
                    CurrentRecurrenceControl.RecurrenceInfo = RecurrenceInfo;
                    UpdateRecurrenceRangeControls();
                }
                finally
                {
                    SubscribeRecurrencePatternControlEvents();
                }
            }
            finally
            {
                ResumeLayout();
            }
        }
        /// <summary>
        /// Radios in one group also raise this event when they become unchecked. Only the newly
        /// checked one acts.
        /// </summary>
        void chkEndTypeChanged(object sender, System.EventArgs e)
        {
            CheckEdit check = (CheckEdit)sender;
            if (check.Checked)
            {
                // Each end-type radio carries its RecurrenceRange as its Tag, set in the designer.
                RecurrenceRange = (RecurrenceRange)check.Tag;
                UpdateRecurrenceRangeControls();
            }
        }
        /// <summary>
        /// Switching the type resets the recurrence info to defaults for that type and then swaps
        /// the pattern control.
        /// </summary>
        void chkRecurrenceTypeChanged(object sender, System.EventArgs e)
        {
            CheckEdit check = (CheckEdit)sender;
            if (check.Checked)
            {
                // The Tag holds a RecurrenceType value. It is turned into its name and parsed
                // back: a Tag of RecurrenceType.Monthly gives "Monthly" and then Monthly.
                this.RecurrenceType = (RecurrenceType)Enum.Parse(typeof(RecurrenceType), Convert.ToString(check.Tag));
                ResetRecurrenceInfo();
                OnRecurrenceTypeEditValueChanged();
            }
        }
        #endregion

        /// <summary>
        /// Hides the previous control, picks the one for the stored type and shows it. Exactly one
        /// pattern control is visible afterwards.
        /// </summary>
        void ChangeCurrentRecurrenceControl()
        {
            if (CurrentRecurrenceControl != null)
                CurrentRecurrenceControl.Visible = false;
            switch (GetRecurrenceType())
            {
                case RecurrenceType.Daily:
                    this.CurrentRecurrenceControl = MyDailyRecurrenceControl;
                    break;
                case RecurrenceType.Weekly:
                    this.CurrentRecurrenceControl = MyWeeklyRecurrenceControl;
                    break;
                case RecurrenceType.Monthly:
                    this.CurrentRecurrenceControl = MyMonthlyRecurrenceControl;
                    break;
                // Any type other than Daily, Weekly or Monthly shows the yearly control.
                default:
                    this.CurrentRecurrenceControl = MyYearlyRecurrenceControl;
                    break;
            }
            this.CurrentRecurrenceControl.Visible = true;
        }
        /// <summary>
        /// Any change inside the pattern control is pushed through the range editors, so the shown
        /// range follows the pattern.
        /// </summary>
        void OnRecurrenceInfoChanged(object sender, EventArgs e)
        {
            UpdateRecurrenceRangeControls();
        }

        void btnOk_Click(object sender, EventArgs e)
        {
            OnOkButton();
        }

        private DialogResult ShowMessageBox(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return XtraMessageBox.Show(this, text, caption, buttons, icon);
        }

        /// <summary>
        /// A No to the confirmation returns before validation and leaves the form's DialogResult
        /// untouched. The confirmation uses moFrmMain, which only ShowDialog(Engine, frmMain, Form)
        /// assigns, and Controller.
        /// </summary>
        void OnOkButton()
        {
            if (ShowExceptionsRemoveMsgBox && Controller.IsRecurrenceChanged(Pattern.RecurrenceInfo))
            {
                if (moFrmMain.YesNoMsg(this, string.Format(LanguageHandler.AllText.Messages.Questions.T1_AppointmentSeriesChange,
                            Environment.NewLine + Environment.NewLine),
                        LanguageHandler.AllText.Labels.T_EditAppointmentSeriesType) == DialogResult.No)
                {
                    return;
                }
            }
            // A fresh ValidationArgs is used for each stage, so a warning message never mixes with
            // an error message.
            ValidationArgs args = new ValidationArgs();
            ValidateValues(args);
            if (args.Valid)
            {
                args = new ValidationArgs();
                // Warnings come from the current pattern control only, and only after all
                // validation has passed.
                CurrentRecurrenceControl.CheckForWarnings(args);
                if (!args.Valid)
                {
                    // OK accepts the values in spite of the warning. Cancel keeps the dialog open
                    // and focuses the control named by the warning, when it is a Control.
                    if (ShowMessageBox(args.ErrorMessage, Application.ProductName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK)
                        this.DialogResult = DialogResult.OK;
                    else
                    {
                        FocusInvalidControl(args.Control as Control);
                        return;
                    }
                }
                else
                {
                    this.DialogResult = DialogResult.OK;
                }
            }
            else
            {
                // On a validation error nothing is accepted; the message is shown and the
                // offending control is focused.
                ShowMessageBox(args.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                FocusInvalidControl(args.Control as Control);
            }
        }
        void FocusInvalidControl(Control control)
        {
            if (control != null)
                control.Focus();
        }
        /// <summary>
        /// Stops at the first stage that marks the arguments invalid. Only the last stage delegates
        /// to the current pattern control.
        /// </summary>
        void ValidateValues(ValidationArgs args)
        {
            ValidateTimeAndDuration(args);
            if (!args.Valid)
                return;
            ValidateRecurrenceRange(args);
            if (!args.Valid)
                return;
            CurrentRecurrenceControl.ValidateValues(args);
        }
        void ValidateTimeAndDuration(ValidationArgs args)
        {
        }
        void ValidateRecurrenceRange(ValidationArgs args)
        {

        }
        private RecurrenceRange GetRangeType()
        {
            return RecurrenceRange;
        }
        /// <summary>
        /// Stores the range and checks the matching radio. A value outside the three handled cases
        /// changes only the field.
        /// </summary>
        void SetRangeType(RecurrenceRange range)
        {
            RecurrenceRange = range;
            switch (range)
            {
                case RecurrenceRange.NoEndDate:
                    MyChkNoEndDate.Checked = true;
                    break;
                case RecurrenceRange.OccurrenceCount:
                    MyChkEndAfterNumberOfOccurrences.Checked = true;
                    break;
                case RecurrenceRange.EndByDate:
                    MyChkEndByDate.Checked = true;
                    break;
            }
        }
        #region OnStartModified
        /// <summary>
        /// Rebuilds the pattern start from the range start date plus the start time of day. It
        /// keeps the current duration and refreshes the end time, the range dates and the
        /// recurrence info.
        /// </summary>
        void OnStartModified()
        {
            // Three sets of events are removed in nested order and restored in reverse. Each is
            // restored even if a step throws. Without this, setting the start time editor would
            // run edtStartTime_Validated and call this method again.
            UnsubscribeAppointmentTimeControlsEvents();
            try
            {
                UnsubscribeRecurrenceBaseInfoEvents();
                try
                {
                    UnsubscribeRecurrenceRangeControlsEvents();
                    try
                    {
                        // The date comes from the range start editor and the time of day from the
                        // start time editor. With a range start on day D and a start time of
                        // 09:30, the new start is D 09:30. A duration of 1:00 then gives an end of
                        // D 10:30.
                        DateTime newStart = MyEdtRangeStart.DateTime.Date + MyEdtStartTime.Time.TimeOfDay;
                        DateTime newEnd = newStart + Pattern.Duration;
                        MyEdtStartTime.Time = newStart;
                        MyEdtEndTime.Time = newEnd;
                        MyCbDuration.Duration = Pattern.Duration;
                        // The editors hold client time. The pattern and the recurrence start are
                        // stored in operation time.
                        Pattern.Start = FromClientTime(newStart);
                        Pattern.RecurrenceInfo.Start = FromClientTime(newStart);
                        MyEdtRangeStart.DateTime = newStart;
                        // The range end is read back from the info after the start has been
                        // written, and shown in client time.
                        MyEdtRangeEnd.DateTime = ToClientTime(Pattern.RecurrenceInfo.End);
                    }
                    finally
                    {
                        SubscribeRecurrenceRangeControlsEvents();
                    }
                }
                finally
                {
                    SubscribeRecurrenceBaseInfoEvents();
                }
            }
            finally
            {
                SubscribeAppointmentTimeControlsEvents();
            }
            // Called once all handlers are hooked again. As a result, the pattern control's
            // RecurrenceInfoChanged is hooked again as well.
            UpdateRecurrenceRangeControls();
        }
        void edtRangeStart_Validated(object sender, System.EventArgs e)
        {
            OnStartModified();
        }
        void spinRangeOccurrencesCount_Validated(object sender, System.EventArgs e)
        {
            UpdateRecurrenceRangeControls();
        }
        void edtRangeEnd_Validated(object sender, System.EventArgs e)
        {
            UpdateRecurrenceRangeControls();
        }
        #endregion
        #region onRangeEndEditValueChanged
        /// <summary>
        /// Typing an end date selects the "end by date" radio. Range events are unhooked so the
        /// radio change does not run chkEndTypeChanged. The info itself is only updated when the
        /// editor validates.
        /// </summary>
        void edtRangeEnd_EditValueChanged(object sender, System.EventArgs e)
        {
            UnsubscribeRecurrenceRangeControlsEvents();
            try
            {
                SetRangeType(RecurrenceRange.EndByDate);
            }
            finally
            {
                SubscribeRecurrenceRangeControlsEvents();
            }
        }
        #endregion   
        #region onRecurrenceControlValidations
        void edtRangeEnd_InvalidValue(object sender, InvalidValueExceptionEventArgs e)
        {
            e.ErrorText = SchedulerLocalizer.GetString(SchedulerStringId.Msg_InvalidRangeEnd);
        }
        /// <summary>
        /// An end date earlier than the range start is rejected. An equal date is accepted.
        /// </summary>
        void edtRangeEnd_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = MyEdtRangeEnd.DateTime < MyEdtRangeStart.DateTime;
        }

        /// <summary>
        /// Editing the count selects the "end after occurrences" radio in the same way that the end
        /// date selects "end by date".
        /// </summary>
        private void spinRangeOccurrencesCount_EditValueChanged(object sender, EventArgs e)
        {
            UnsubscribeRecurrenceRangeControlsEvents();
            try
            {
                SetRangeType(RecurrenceRange.OccurrenceCount);
            }
            finally
            {
                SubscribeRecurrenceRangeControlsEvents();
            }
        }
        /// <summary>
        /// The check is left to SchedulerRecurrenceValidator.CheckPositiveValue. The designer also
        /// bounds the spinner from 1 to 100000000.
        /// </summary>
        void spinRangeOccurrencesCount_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = !Validator.CheckPositiveValue(MySpinRangeOccurrencesCount.EditValue);
        }
        void spinRangeOccurrencesCount_InvalidValue(object sender, InvalidValueExceptionEventArgs e)
        {
            e.ErrorText = Validator.GetInvalidOccurrencesCountErrorMessage(MySpinRangeOccurrencesCount.EditValue);
        }

        void edtStartTime_Validated(object sender, System.EventArgs e)
        {
            OnStartModified();
        }

        /// <summary>
        /// An end time earlier than the start time is read as falling on the next day. With a start
        /// of 22:00 and an end of 01:00, the end moves forward by DateTimeHelper.DaySpan and the
        /// duration becomes 3:00.
        /// </summary>
        void edtEndTime_Validated(object sender, System.EventArgs e)
        {
            DateTime end = MyEdtEndTime.Time;
            if (end < MyEdtStartTime.Time)
                end += DateTimeHelper.DaySpan;
            TimeSpan newDuration = end - MyEdtStartTime.Time;
            // The end editor is rewritten here, so the time handlers and the base info events are
            // detached to keep this from re-entering.
            UnsubscribeAppointmentTimeControlsEvents();
            try
            {
                UnsubscribeRecurrenceBaseInfoEvents();
                try
                {
                    MyEdtEndTime.Time = end;
                    Pattern.Duration = newDuration;
                    MyCbDuration.Duration = newDuration;
                }
                finally
                {
                    SubscribeRecurrenceBaseInfoEvents();
                }
            }
            finally
            {
                SubscribeAppointmentTimeControlsEvents();
            }
        }

        /// <summary>
        /// TimeSpan.MinValue and negative spans are refused. A zero duration passes.
        /// </summary>
        void cbDuration_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            TimeSpan newDuration = MyCbDuration.Duration;
            e.Cancel = (newDuration == TimeSpan.MinValue || newDuration.Ticks < 0);
        }
        void cbDuration_InvalidValue(object sender, InvalidValueExceptionEventArgs e)
        {
            e.ErrorText = SchedulerLocalizer.GetString(SchedulerStringId.Msg_InvalidDurationForRecurringAppointment);
        }
        /// <summary>
        /// The duration is written to the pattern and the end time is moved to start plus duration,
        /// with handlers detached. The start time and the range are left unchanged.
        /// </summary>
        void cbDuration_Validated(object sender, System.EventArgs e)
        {
            UnsubscribeAppointmentTimeControlsEvents();
            try
            {
                UnsubscribeRecurrenceBaseInfoEvents();
                try
                {
                    TimeSpan newDuration = MyCbDuration.Duration;
                    Pattern.Duration = newDuration;
                    MyEdtEndTime.Time = MyEdtStartTime.Time + newDuration;
                }
                finally
                {
                    SubscribeRecurrenceBaseInfoEvents();
                }
            }
            finally
            {
                SubscribeAppointmentTimeControlsEvents();
            }
        }

        void edtRangeStart_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = !ValidateStart();
        }
        void edtRangeStart_InvalidValue(object sender, InvalidValueExceptionEventArgs e)
        {
            e.ErrorText = SchedulerLocalizer.GetString(SchedulerStringId.Msg_InvalidStartForRecurringAppointment);
        }
        void edtStartTime_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = !ValidateStart();
        }
        void edtStartTime_InvalidValue(object sender, InvalidValueExceptionEventArgs e)
        {
            e.ErrorText = SchedulerLocalizer.GetString(SchedulerStringId.Msg_InvalidStartForRecurringAppointment);
        }
        /// <summary>
        /// The start counts as valid when converting the combined date and time to operation time
        /// does not throw. The converted value itself is discarded.
        /// </summary>
        bool ValidateStart()
        {
            bool res = true;
            // Uses the same combination as OnStartModified, so both start editors are checked
            // against the start that would actually be stored.
            DateTime date = MyEdtRangeStart.DateTime.Date + MyEdtStartTime.Time.TimeOfDay;
            try
            {
                FromClientTime(date);
            }
            catch
            {
                res = false;
            }
            return res;
        }
        #endregion
        #region updateTimeZoneLayout

        /// <summary>
        /// The time zone editor is hidden when there is no controller, time zones are off, the form
        /// is in design mode, the layout flag is set, or the resource lookup below finds nothing.
        /// Otherwise the editor keeps the visibility InitializeControls gave it.
        /// </summary>
        void UpdateTimeZoneLayout()
        {
            if (Controller == null || !Controller.TimeZonesEnabled || DesignMode || RecurrenceFormLayoutItem.DisableTimeZoneLayout)
            {
                MyEdtTimeZone.Visible = false;
                return;
            }
            // Looks up the "timeZoneLayout" resource from the DevExpress recurrence form's
            // resources. A missing or empty string hides the editor.
            string str = new ComponentResourceManager(typeof(LegacyAppointmentRecurrenceForm)).GetObject("timeZoneLayout") as string;
            if (string.IsNullOrEmpty(str))
            {
                MyEdtTimeZone.Visible = false;
                return;
            }
        }
        #endregion
        /// <summary>
        /// Turns an all-day pattern into a timed one so the time editors can show it. Start and
        /// duration are saved first and set again after AllDay is cleared, inside
        /// BeginUpdate/EndUpdate. A pattern that is not all-day is left unchanged.
        /// </summary>
        void ResetPatternAllDay()
        {
            if (!Pattern.AllDay)
                return;
            Pattern.BeginUpdate();
            try
            {
                DateTime oldStart = Pattern.Start;
                TimeSpan oldDuration = Pattern.Duration;
                // With a controller, the saved start is first passed through the helper's
                // FromClientTime. The pattern and the recurrence start both get this converted
                // value.
                if (Pattern.AllDay && Controller != null)
                    oldStart = moTimeZoneHelper.FromClientTime(oldStart);
                Pattern.AllDay = false;
                Pattern.RecurrenceInfo.AllDay = false;
                Pattern.Start = oldStart;
                Pattern.RecurrenceInfo.Start = oldStart;
                Pattern.Duration = oldDuration;
            }
            finally
            {
                Pattern.EndUpdate();
            }
        }

        /// <summary>
        /// Stores the engine and main form, sets the icon, title and localized captions, and then
        /// shows the form modally over the given parent. The OK button is wired to btnOk_Click in
        /// InitializeComponent. The remove button closes the dialog with DialogResult.Abort, which
        /// the caller can check.
        /// </summary>
        public DialogResult ShowDialog(Engine poAMEngine, frmMain poFrmMain, Form poFrmParent)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;

            // Define icons
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size48x48);
            this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + LanguageHandler.AllText.Labels.T_AppointmentSeries;
            this.lblItem.Text = LanguageHandler.AllText.Labels.T_AppointmentSeries;
            this.lblItem.ImageOptions.Image = moAMEngine.AppHandler.IconHandler.GetImage("date_serial", PritaNex.IconHandler.ImageSizes.Size32x32);

            // Define texts
            this.MyBtnOk.Text = LanguageHandler.AllText.Labels.T_OK;
            this.MyBtnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
            this.MyBtnRemoveRecurrence.Text = LanguageHandler.AllText.Labels.T_DeleteAppointmentSeries;

            this.MyGrpAptTime.Text = LanguageHandler.AllText.Labels.T_Appointment;
            this.MyLblStart.Text = LanguageHandler.AllText.Labels.T_Begin + ":";
            this.MyLblEnd.Text = LanguageHandler.AllText.Labels.T_End + ":";
            this.MyLblDuration.Text = LanguageHandler.AllText.Labels.T_Duration + ":";

            this.MyGrpRecurrencePattern.Text = LanguageHandler.AllText.Labels.T_AppointmentRecurrencePattern;
            this.MyChkDaily.Text = LanguageHandler.AllText.Labels.T_Daily;
            // Each pattern wrapper holds its editors inside its first child control. Captions are
            // found by child name; a name that is not present makes the indexer return null, and
            // setting Text on it then fails.
            Control MyDailyRecurrenceControlChildControl = this.MyDailyRecurrenceControl.Controls[0];
            MyDailyRecurrenceControlChildControl.Controls["chkDay"].Text = LanguageHandler.AllText.Labels.T_AllMaleUC;
            MyDailyRecurrenceControlChildControl.Controls["lblDailyDaysCount"].Text = LanguageHandler.AllText.Labels.T_Days;
            MyDailyRecurrenceControlChildControl.Controls["chkEveryWeekDay"].Text = LanguageHandler.AllText.Labels.T_EveryWorkday;

            this.MyChkWeekly.Text = LanguageHandler.AllText.Labels.T_Weekly;
            Control MyWeeklyRecurrenceControlChildControl = this.MyWeeklyRecurrenceControl.Controls[0];
            MyWeeklyRecurrenceControlChildControl.Controls["lblWeeklyRecur"].Text = LanguageHandler.AllText.Labels.T_AllFemale;
            MyWeeklyRecurrenceControlChildControl.Controls["lblWeeklyWeeksOn"].Text = LanguageHandler.AllText.Labels.T_Weeks;
            // The seven day check boxes are captioned by position, so child 0 must be Monday and
            // child 6 Sunday.
            Control weekDaysCheckEdit = MyWeeklyRecurrenceControlChildControl.Controls["weekDaysCheckEdit"];
            weekDaysCheckEdit.Controls[0].Text = LanguageHandler.AllText.Labels.T_Monday;
            weekDaysCheckEdit.Controls[1].Text = LanguageHandler.AllText.Labels.T_Tuesday;
            weekDaysCheckEdit.Controls[2].Text = LanguageHandler.AllText.Labels.T_Wednesday;
            weekDaysCheckEdit.Controls[3].Text = LanguageHandler.AllText.Labels.T_Thursday;
            weekDaysCheckEdit.Controls[4].Text = LanguageHandler.AllText.Labels.T_Friday;
            weekDaysCheckEdit.Controls[5].Text = LanguageHandler.AllText.Labels.T_Saturday;
            weekDaysCheckEdit.Controls[6].Text = LanguageHandler.AllText.Labels.T_Sunday;

            this.MyChkMonthly.Text = LanguageHandler.AllText.Labels.T_Monthly;
            Control MyMonthlyRecurrenceControlChildControl = this.MyMonthlyRecurrenceControl.Controls[0];
            MyMonthlyRecurrenceControlChildControl.Controls["chkDay"].Text = LanguageHandler.AllText.Labels.T_OnDate;
            MyMonthlyRecurrenceControlChildControl.Controls["lblMonthlyOfEvery"].Text = LanguageHandler.AllText.Labels.T_DayOfMonth;
            MyMonthlyRecurrenceControlChildControl.Controls["lblMonthlyMonthCount"].Text = LanguageHandler.AllText.Labels.T_MonthCount;
            MyMonthlyRecurrenceControlChildControl.Controls["chkWeekOfMonth"].Text = LanguageHandler.AllText.Labels.T_OnDate;
            MyMonthlyRecurrenceControlChildControl.Controls["lblOfEveryWeekOfMonth"].Text = LanguageHandler.AllText.Labels.T_AllMaleLC;
            MyMonthlyRecurrenceControlChildControl.Controls["lblMonthlyMonthCount1"].Text = LanguageHandler.AllText.Labels.T_MonthCount1;

            this.MyChkYearly.Text = LanguageHandler.AllText.Labels.T_Yearly;
            // Part of the yearly control is set through wrapper methods, and the rest by child
            // name as with the other controls.
            YearlyRecurrenceControlWrapper myYearlyRecurrenceControlChildControl = this.MyYearlyRecurrenceControl;
            myYearlyRecurrenceControlChildControl.SetSLllblRecurrenceEveryText(LanguageHandler.AllText.Labels.T_AllYear);
            myYearlyRecurrenceControlChildControl.SetSLlblYearText(LanguageHandler.AllText.Labels.T_YearCount);
            myYearlyRecurrenceControlChildControl.SetAutoSizeInLayout();
            Control MyYearlyRecurrenceControlChildControl = myYearlyRecurrenceControlChildControl.Controls[0];
            MyYearlyRecurrenceControlChildControl.Controls["chkDay"].Text = LanguageHandler.AllText.Labels.T_OnDate;
            MyYearlyRecurrenceControlChildControl.Controls["lblYearlyOf"].Text = LanguageHandler.AllText.Labels.T_WithIn;
            MyYearlyRecurrenceControlChildControl.Controls["chkWeekOfMonth"].Text = LanguageHandler.AllText.Labels.T_OnDate;

            this.MyGrpRecurrenceRange.Text = LanguageHandler.AllText.Labels.T_AppointmentRecurrenceRange;
            this.MyLblRangeStart.Text = LanguageHandler.AllText.Labels.T_Begin + ":";
            this.MyChkEndByDate.Text = LanguageHandler.AllText.Labels.T_EndsOnDate + ":";
            this.MyChkEndAfterNumberOfOccurrences.Text = LanguageHandler.AllText.Labels.T_EndsAfterNumberOfOcurrences + ":";
            this.MyChkNoEndDate.Text = LanguageHandler.AllText.Labels.T_NoEndDate;
            this.MyLblRangeOccurrencesCount.Text = LanguageHandler.AllText.Labels.T_RangeOccurrencesCount;

            // Allowing this control to be set to weekly when creating a new regular appointment
            if (Controller.EditedAppointmentCopy.IsRecurring == false)
            {
                // The type radio events are hooked by now, so this runs chkRecurrenceTypeChanged.
                // That resets the info to Weekly and shows the weekly control. If the weekly radio
                // is already checked, the value does not change and nothing is reset.
                this.MyChkWeekly.Checked = true;
            }

            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this, "");
            return base.ShowDialog(poFrmParent);
        }

        #region UnsubscribeRecurrenceBaseInfoEvents
        /// <summary>
        /// Dispatch is on the exact runtime type of the current control, matched against the four
        /// wrapper fields. A control of any other type is left untouched. CurrentRecurrenceControl
        /// must not be null.
        /// </summary>
        void UnsubscribeRecurrenceBaseInfoEvents()
        {
            System.Type controlType = CurrentRecurrenceControl.GetType();
            if (controlType == typeof(DailyRecurrenceControlWrapper))
            {
                MyDailyRecurrenceControl.UnsubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(WeeklyRecurrenceControlWrapper))
            {
                MyWeeklyRecurrenceControl.UnsubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(MonthlyRecurrenceControlWrapper))
            {
                MyMonthlyRecurrenceControl.UnsubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(YearlyRecurrenceControlWrapper))
            {
                MyYearlyRecurrenceControl.UnsubscribeRecurrenceInfoEventsX();
                return;
            }
        }
        #endregion
        #region SubscribeRecurrenceBaseInfoEvents
        /// <summary>
        /// Mirror of UnsubscribeRecurrenceBaseInfoEvents. Every caller pairs the two in a
        /// try/finally on the same current control, so the control that was unhooked is the one
        /// hooked again.
        /// </summary>
        void SubscribeRecurrenceBaseInfoEvents()
        {

            System.Type controlType = CurrentRecurrenceControl.GetType();
            if (controlType == typeof(DailyRecurrenceControlWrapper))
            {
                MyDailyRecurrenceControl.SubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(WeeklyRecurrenceControlWrapper))
            {
                MyWeeklyRecurrenceControl.SubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(MonthlyRecurrenceControlWrapper))
            {
                MyMonthlyRecurrenceControl.SubscribeRecurrenceInfoEventsX();
                return;
            }
            if (controlType == typeof(YearlyRecurrenceControlWrapper))
            {
                MyYearlyRecurrenceControl.SubscribeRecurrenceInfoEventsX();
                return;
            }
        }
        #endregion
    }
}
