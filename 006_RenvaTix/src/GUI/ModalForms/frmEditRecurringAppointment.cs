/*
 * Asks whether to edit a single appointment or its whole series, and returns the choice through
 * the radio group rg and the dialog result of the OK or Cancel button. Callers use the
 * three-argument ShowDialog, which stores the engine and main form, locks the appointment, then
 * calls SetupControls before showing the form owned by the main form. SetupControls reads
 * moAMEngine, so it only works after ShowDialog has assigned it.
 */
using static PritaNex.Handler;
using RenviVik;
using System;
using System.Windows.Forms;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmEditRecurringAppointment : Form
    {
        private AMEngine.Engine moAMEngine;
        private frmMain moFrmMain;

        /// <summary>
        /// Creates a new form instance.
        /// </summary>
        public frmEditRecurringAppointment()
        {
            InitializeComponent();
            // The button properties point at the designer fields, and the controls are renamed to
            // match the property names.
            btnOk = _btnOk;
            btnCancel = _btnCancel;
            _btnOk.Name = "btnOk";
            _btnCancel.Name = "btnCancel";
        }


        private void SetupControls()
        {
            RenviVik.Logging.TraceEnterMethods(this);

            lblItem.Text = LanguageHandler.AllText.Labels.T_EditAppointmentSeriesDialog;
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size32x32);
            this.Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + lblItem.Text;

            // Serie value
            rg.SelectedIndex = 0;
            lblItem.ImageOptions.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_day", PritaNex.IconHandler.ImageSizes.Size48x48);
            lblQuestion.Text = LanguageHandler.AllText.Messages.Questions.T_EditAptSeries;
            btnOk.Text = LanguageHandler.AllText.Labels.T_Next;
            btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;

            RenviVik.Logging.TraceLeaveMethods(this);
        }


        /// <summary>
        /// Calling an inherited ShowDialog instead skips the lock and SetupControls, which leaves
        /// moAMEngine null.
        /// </summary>
        public new System.Windows.Forms.DialogResult ShowDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain, Guid poID)
        {
            RenviVik.Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            this.moFrmMain = poFrmMain;
            // Locks the appointment record for the main form's lock duration before the dialog opens.
            moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, poID, moFrmMain.RecordLockDuration, "");
            SetupControls();
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this);
            return base.ShowDialog(moFrmMain);
        }
    }
}
