/*
 * Shows a modal dialog that asks whether to delete one occurrence of a recurring appointment or
 * the whole series. Callers use ShowDialog, which stores the engine and main form, starts or
 * refreshes a lock on the appointment, and replaces the designer's placeholder texts with
 * localized ones. It then shows the form owned by the main form. The radio group holds the choice
 * as the item values "termin" or "serie".
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using RenviVik;

namespace RenvaTix.GUI.ModalForms
{
    public class frmDeleteRecurringAppointment : Form
    {
        private IContainer components;
        internal DevExpress.XtraEditors.PanelControl PanelControl2;
        internal DevExpress.XtraEditors.LabelControl lblItem;
        internal DevExpress.XtraEditors.PanelControl PanelControl3;
        private DevExpress.XtraEditors.SimpleButton _btnOk;

        /// <summary>
        /// Synchronized makes each get and set lock on the form instance.
        /// </summary>
        protected virtual DevExpress.XtraEditors.SimpleButton btnOk
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get => _btnOk;

            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _btnOk = value;
        }

        private DevExpress.XtraEditors.SimpleButton _btnCancel;

        protected virtual DevExpress.XtraEditors.SimpleButton btnCancel
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get => _btnCancel;

            [MethodImpl(MethodImplOptions.Synchronized)]
            set => _btnCancel = value;
        }

        internal DevExpress.XtraEditors.PanelControl PanelControl1;
        internal DevExpress.XtraEditors.LabelControl lblQuestion;
        internal DevExpress.XtraEditors.RadioGroup rg;
        internal DevExpress.XtraEditors.PictureEdit pe;
        private AMEngine.Engine moAMEngine;
        private frmMain moFrmMain;

        [DebuggerNonUserCode]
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

        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            PanelControl2 = new DevExpress.XtraEditors.PanelControl();
            lblItem = new DevExpress.XtraEditors.LabelControl();
            PanelControl3 = new DevExpress.XtraEditors.PanelControl();
            _btnOk = new DevExpress.XtraEditors.SimpleButton();
            _btnCancel = new DevExpress.XtraEditors.SimpleButton();
            PanelControl1 = new DevExpress.XtraEditors.PanelControl();
            lblQuestion = new DevExpress.XtraEditors.LabelControl();
            pe = new DevExpress.XtraEditors.PictureEdit();
            rg = new DevExpress.XtraEditors.RadioGroup();
            ((ISupportInitialize)PanelControl2).BeginInit();
            PanelControl2.SuspendLayout();
            ((ISupportInitialize)PanelControl3).BeginInit();
            PanelControl3.SuspendLayout();
            ((ISupportInitialize)PanelControl1).BeginInit();
            PanelControl1.SuspendLayout();
            ((ISupportInitialize)pe.Properties).BeginInit();
            ((ISupportInitialize)rg.Properties).BeginInit();
            SuspendLayout();
            // 
            // PanelControl2
            // 
            PanelControl2.Appearance.BackColor = SystemColors.Control;
            PanelControl2.Appearance.Options.UseBackColor = true;
            PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            PanelControl2.Controls.Add(lblItem);
            PanelControl2.Dock = DockStyle.Top;
            PanelControl2.Location = new Point(0, 0);
            PanelControl2.Name = "PanelControl2";
            PanelControl2.Padding = new Padding(3, 0, 0, 0);
            PanelControl2.Size = new Size(399, 36);
            PanelControl2.TabIndex = 61;
            // 
            // lblItem
            // 
            lblItem.Appearance.BackColor = SystemColors.Control;
            lblItem.Appearance.Font = new Font("Microsoft Sans Serif", 11.25f);
            lblItem.Appearance.Options.UseBackColor = true;
            lblItem.Appearance.Options.UseFont = true;
            lblItem.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
            lblItem.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            lblItem.Dock = DockStyle.Fill;
            lblItem.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter;
            lblItem.ImageOptions.Alignment = ContentAlignment.MiddleLeft;
            lblItem.ImageOptions.Image = Properties.Resources.Application32;
            lblItem.IndentBetweenImageAndText = 5;
            lblItem.Location = new Point(3, 0);
            lblItem.Name = "lblItem";
            lblItem.Size = new Size(396, 36);
            lblItem.TabIndex = 54;
            lblItem.Text = "%Terminserie löschen";
            // 
            // PanelControl3
            // 
            PanelControl3.Appearance.BackColor = Color.White;
            PanelControl3.Appearance.Options.UseBackColor = true;
            PanelControl3.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            PanelControl3.Controls.Add(_btnOk);
            PanelControl3.Controls.Add(_btnCancel);
            PanelControl3.Dock = DockStyle.Fill;
            PanelControl3.Location = new Point(2, 2);
            PanelControl3.Name = "PanelControl3";
            PanelControl3.RightToLeft = RightToLeft.No;
            PanelControl3.Size = new Size(395, 33);
            PanelControl3.TabIndex = 62;
            // 
            // _btnOk
            // 
            _btnOk.AccessibleName = "Ok";
            _btnOk.Appearance.Font = new Font("Microsoft Sans Serif", 8.25f);
            _btnOk.Appearance.Options.UseFont = true;
            _btnOk.DialogResult = DialogResult.OK;
            _btnOk.Dock = DockStyle.Right;
            _btnOk.Location = new Point(245, 0);
            _btnOk.Name = "_btnOk";
            _btnOk.Size = new Size(75, 33);
            _btnOk.TabIndex = 1;
            _btnOk.Text = "%OK";
            // 
            // _btnCancel
            // 
            _btnCancel.AccessibleName = "Cancel";
            _btnCancel.Appearance.Font = new Font("Microsoft Sans Serif", 8.25f);
            _btnCancel.Appearance.Options.UseFont = true;
            _btnCancel.CausesValidation = false;
            _btnCancel.DialogResult = DialogResult.Cancel;
            _btnCancel.Dock = DockStyle.Right;
            _btnCancel.Location = new Point(320, 0);
            _btnCancel.Name = "_btnCancel";
            _btnCancel.Size = new Size(75, 33);
            _btnCancel.TabIndex = 2;
            _btnCancel.Text = "%Cancel";
            // 
            // PanelControl1
            // 
            PanelControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            PanelControl1.Controls.Add(PanelControl3);
            PanelControl1.Dock = DockStyle.Bottom;
            PanelControl1.Location = new Point(0, 148);
            PanelControl1.Name = "PanelControl1";
            PanelControl1.Size = new Size(399, 37);
            PanelControl1.TabIndex = 63;
            // 
            // lblQuestion
            // 
            lblQuestion.Appearance.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblQuestion.Appearance.Options.UseFont = true;
            lblQuestion.Appearance.Options.UseTextOptions = true;
            lblQuestion.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            lblQuestion.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
            lblQuestion.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
            lblQuestion.Location = new Point(23, 47);
            lblQuestion.Name = "lblQuestion";
            lblQuestion.Size = new Size(354, 13);
            lblQuestion.TabIndex = 64;
            lblQuestion.Text = "%Möchten Sie diesen Termin oder die Terminserie löschen?";
            // 
            // pe
            // 
            pe.Location = new Point(3, 96);
            pe.Name = "pe";
            pe.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            pe.Properties.ShowCameraMenuItem = DevExpress.XtraEditors.Controls.CameraMenuItemVisibility.Auto;
            pe.Size = new Size(51, 46);
            pe.TabIndex = 66;
            pe.Visible = false;
            // 
            // rg
            // 
            rg.Location = new Point(161, 73);
            rg.Name = "rg";
            rg.Properties.Appearance.Font = new Font("Microsoft Sans Serif", 8.25f);
            rg.Properties.Appearance.Options.UseFont = true;
            rg.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            rg.Properties.Items.AddRange(new DevExpress.XtraEditors.Controls.RadioGroupItem[] { new DevExpress.XtraEditors.Controls.RadioGroupItem(true, "Diesen Termin", true, null, "termin"), new DevExpress.XtraEditors.Controls.RadioGroupItem(null, "Die Terminserie", true, false, "serie") });
            rg.Size = new Size(124, 68);
            rg.TabIndex = 0;
            // 
            // frmDeleteRecurringAppointment
            // 
            AcceptButton = _btnOk;
            AutoScaleDimensions = new SizeF(96.0f, 96.0f);
            AutoScaleMode = AutoScaleMode.Dpi;
            BackColor = Color.White;
            CancelButton = _btnCancel;
            ClientSize = new Size(399, 185);
            Controls.Add(rg);
            Controls.Add(lblQuestion);
            Controls.Add(PanelControl1);
            Controls.Add(PanelControl2);
            Controls.Add(pe);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmDeleteRecurringAppointment";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Löschen";
            TopMost = true;
            ((ISupportInitialize)PanelControl2).EndInit();
            PanelControl2.ResumeLayout(false);
            ((ISupportInitialize)PanelControl3).EndInit();
            PanelControl3.ResumeLayout(false);
            ((ISupportInitialize)PanelControl1).EndInit();
            PanelControl1.ResumeLayout(false);
            ((ISupportInitialize)pe.Properties).EndInit();
            ((ISupportInitialize)rg.Properties).EndInit();
            ResumeLayout(false);
        }

        public frmDeleteRecurringAppointment() : base()
        {
            InitializeComponent();
            // Routes the designer-created buttons through the virtual properties that
            // SetupControls uses for their texts.
            btnOk = _btnOk;
            btnCancel = _btnCancel;
            // Renames the buttons so Name reads btnOk and btnCancel rather than the backing-field
            // names.
            _btnOk.Name = "btnOk";
            _btnCancel.Name = "btnCancel";
        }

        /// <summary>
        /// Needs moAMEngine, so it must run only after ShowDialog has assigned it. The title
        /// becomes the application name, a dash, and the localized dialog label.
        /// </summary>
        private void SetupControls()
        {
            Logging.TraceEnterMethods(this, "");
            lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DeleteAppointmentSeriesDialog;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + lblItem.Text;
            // Preselects the first item, "Diesen Termin", so a single occurrence is the default
            // choice.
            rg.SelectedIndex = 0;
            lblItem.ImageOptions.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_view_day", PritaNex.IconHandler.ImageSizes.Size24x24);
            lblQuestion.Text = PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_DeleteAptSeries;
            btnOk.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete;
            btnCancel.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Cancel;
            Logging.TraceLeaveMethods(this, "");
        }

        public DialogResult ShowDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain, Guid poID)
        {
            Logging.TraceEnterMethods(this, "");
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            // Takes the lock for the main form's lock duration before the dialog opens, so it is
            // held while the user decides.
            moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Appointment, poID, moFrmMain.RecordLockDuration, "");
            SetupControls();
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
            // Returns OK or Cancel from the buttons' DialogResult values. Esc also gives Cancel
            // because btnCancel is the CancelButton.
            return base.ShowDialog(moFrmMain);
        }
    }
}
