using RenvaTix.Properties;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using System.Windows.Forms;

namespace RenvaTix.GUI.ModalForms
{
    public partial class frmEditRecurringAppointment : Form
    {
        private System.ComponentModel.IContainer components;

        // Form overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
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
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.PanelControl2 = new PanelControl();
            this.lblItem = new LabelControl();
            this.PanelControl3 = new PanelControl();
            this._btnOk = new SimpleButton();
            this._btnCancel = new SimpleButton();
            this.PanelControl1 = new PanelControl();
            this.lblQuestion = new LabelControl();
            this.rg = new RadioGroup();
            this.pe = new PictureEdit();
            ((System.ComponentModel.ISupportInitialize)this.PanelControl2).BeginInit();
            this.PanelControl2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.PanelControl3).BeginInit();
            this.PanelControl3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.PanelControl1).BeginInit();
            this.PanelControl1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.rg.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pe.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // PanelControl2
            // 
            this.PanelControl2.Appearance.BackColor = System.Drawing.SystemColors.Control;
            this.PanelControl2.Appearance.Options.UseBackColor = true;
            this.PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.PanelControl2.Controls.Add(this.lblItem);
            this.PanelControl2.Dock = DockStyle.Top;
            this.PanelControl2.Location = new System.Drawing.Point(0, 0);
            this.PanelControl2.Name = "PanelControl2";
            this.PanelControl2.Padding = new Padding(3, 0, 0, 0);
            this.PanelControl2.Size = new System.Drawing.Size(399, 36);
            this.PanelControl2.TabIndex = 61;
            // 
            // lblItem
            // 
            this.lblItem.Appearance.BackColor = System.Drawing.SystemColors.Control;
            this.lblItem.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F);
            this.lblItem.Appearance.Options.UseBackColor = true;
            this.lblItem.Appearance.Options.UseFont = true;
            this.lblItem.AutoSizeMode = LabelAutoSizeMode.Vertical;
            this.lblItem.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.lblItem.Dock = DockStyle.Fill;
            this.lblItem.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter;
            this.lblItem.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblItem.ImageOptions.Image = Resources.Application32;
            this.lblItem.IndentBetweenImageAndText = 5;
            this.lblItem.Location = new System.Drawing.Point(3, 0);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new System.Drawing.Size(396, 36);
            this.lblItem.TabIndex = 54;
            this.lblItem.Text = "%Terminserie bearbeiten";
            // 
            // PanelControl3
            // 
            this.PanelControl3.Appearance.BackColor = System.Drawing.Color.White;
            this.PanelControl3.Appearance.Options.UseBackColor = true;
            this.PanelControl3.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.PanelControl3.Controls.Add(this._btnOk);
            this.PanelControl3.Controls.Add(this._btnCancel);
            this.PanelControl3.Dock = DockStyle.Fill;
            this.PanelControl3.Location = new System.Drawing.Point(2, 2);
            this.PanelControl3.Name = "PanelControl3";
            this.PanelControl3.RightToLeft = RightToLeft.No;
            this.PanelControl3.Size = new System.Drawing.Size(395, 33);
            this.PanelControl3.TabIndex = 62;
            // 
            // _btnOk
            // 
            this._btnOk.AccessibleName = "Ok";
            this._btnOk.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this._btnOk.Appearance.Options.UseFont = true;
            this._btnOk.DialogResult = DialogResult.OK;
            this._btnOk.Dock = DockStyle.Right;
            this._btnOk.Location = new System.Drawing.Point(245, 0);
            this._btnOk.Name = "_btnOk";
            this._btnOk.Size = new System.Drawing.Size(75, 33);
            this._btnOk.TabIndex = 25;
            this._btnOk.Text = "%OK";
            // 
            // _btnCancel
            // 
            this._btnCancel.AccessibleName = "Cancel";
            this._btnCancel.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this._btnCancel.Appearance.Options.UseFont = true;
            this._btnCancel.CausesValidation = false;
            this._btnCancel.DialogResult = DialogResult.Cancel;
            this._btnCancel.Dock = DockStyle.Right;
            this._btnCancel.Location = new System.Drawing.Point(320, 0);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(75, 33);
            this._btnCancel.TabIndex = 26;
            this._btnCancel.Text = "%Cancel";
            // 
            // PanelControl1
            // 
            this.PanelControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            this.PanelControl1.Controls.Add(this.PanelControl3);
            this.PanelControl1.Dock = DockStyle.Bottom;
            this.PanelControl1.Location = new System.Drawing.Point(0, 148);
            this.PanelControl1.Name = "PanelControl1";
            this.PanelControl1.Size = new System.Drawing.Size(399, 37);
            this.PanelControl1.TabIndex = 63;
            // 
            // lblQuestion
            // 
            this.lblQuestion.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lblQuestion.Appearance.Options.UseFont = true;
            this.lblQuestion.Appearance.Options.UseTextOptions = true;
            this.lblQuestion.Appearance.TextOptions.HAlignment = HorzAlignment.Center;
            this.lblQuestion.Appearance.TextOptions.WordWrap = WordWrap.Wrap;
            this.lblQuestion.AutoSizeMode = LabelAutoSizeMode.Vertical;
            this.lblQuestion.Location = new System.Drawing.Point(23, 47);
            this.lblQuestion.Name = "lblQuestion";
            this.lblQuestion.Size = new System.Drawing.Size(354, 13);
            this.lblQuestion.TabIndex = 64;
            this.lblQuestion.Text = "%Möchten Sie diesen Termin oder die Terminserie  bearbeiten?";
            // 
            // rg
            // 
            this.rg.Location = new System.Drawing.Point(161, 73);
            this.rg.Name = "rg";
            this.rg.Properties.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rg.Properties.Appearance.Options.UseFont = true;
            this.rg.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.rg.Properties.Items.AddRange(new RadioGroupItem[] {
            new RadioGroupItem(true, "Diesen Termin", true, null, "termin"),
            new RadioGroupItem(null, "Die Terminserie", true, false, "serie")});
            this.rg.Size = new System.Drawing.Size(112, 68);
            this.rg.TabIndex = 65;
            // 
            // pe
            // 
            this.pe.Location = new System.Drawing.Point(3, 96);
            this.pe.Name = "pe";
            this.pe.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            this.pe.Properties.ShowCameraMenuItem = CameraMenuItemVisibility.Auto;
            this.pe.Size = new System.Drawing.Size(51, 46);
            this.pe.TabIndex = 66;
            this.pe.Visible = false;
            // 
            // frmEditRecurringAppointment
            // 
            this.AcceptButton = this._btnOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this._btnCancel;
            this.ClientSize = new System.Drawing.Size(399, 185);
            this.Controls.Add(this.lblQuestion);
            this.Controls.Add(this.PanelControl1);
            this.Controls.Add(this.PanelControl2);
            this.Controls.Add(this.pe);
            this.Controls.Add(this.rg);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmEditRecurringAppointment";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Bearbeiten";
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)this.PanelControl2).EndInit();
            this.PanelControl2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.PanelControl3).EndInit();
            this.PanelControl3.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.PanelControl1).EndInit();
            this.PanelControl1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.rg.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pe.Properties)).EndInit();
            this.ResumeLayout(false);

        }
        internal PanelControl PanelControl2;
        internal LabelControl lblItem;
        internal PanelControl PanelControl3;
        private SimpleButton _btnOk;

        protected virtual SimpleButton btnOk
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _btnOk;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _btnOk = value;
            }
        }

        private SimpleButton _btnCancel;

        protected virtual SimpleButton btnCancel
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _btnCancel;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                _btnCancel = value;
            }
        }

        internal PanelControl PanelControl1;
        internal LabelControl lblQuestion;
        internal RadioGroup rg;
        internal PictureEdit pe;
    }
}
