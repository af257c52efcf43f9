using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmEffortPrediction
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal PanelEx PanelEx2;
        internal LabelX lblEffort;
        internal DevComponents.Editors.DoubleInput diEffort;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkSplitEffort;
        internal LabelX lblHint;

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

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            PanelEx1 = new PanelEx();
            btnOK = new ButtonX();
            btnCancel = new ButtonX();
            lblItem = new LabelX();
            PanelEx2 = new PanelEx();
            diEffort = new DevComponents.Editors.DoubleInput();
            lblEffort = new LabelX();
            chkSplitEffort = new DevComponents.DotNetBar.Controls.CheckBoxX();
            lblHint = new LabelX();
            PanelEx1.SuspendLayout();
            PanelEx2.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnOK);
            PanelEx1.Controls.Add(btnCancel);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(380, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 3;
            //
            // btnOK
            //
            btnOK.ColorTable = eButtonColor.OrangeWithBackground;
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Dock = DockStyle.Right;
            btnOK.Name = "btnOK";
            btnOK.Size = new System.Drawing.Size(75, 33);
            btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            btnOK.TabIndex = 1;
            btnOK.Text = "%OK";
            //
            // btnCancel
            //
            btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Dock = DockStyle.Right;
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 33);
            btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            btnCancel.TabIndex = 2;
            btnCancel.Text = "%Abbrechen";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(380, 36);
            lblItem.TabIndex = 4;
            lblItem.Text = "%Geschätzter Aufwand";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(diEffort);
            PanelEx2.Controls.Add(lblEffort);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(4);
            PanelEx2.Size = new System.Drawing.Size(380, 30);
            PanelEx2.TabIndex = 0;
            //
            // diEffort
            //
            diEffort.Dock = DockStyle.Left;
            diEffort.Increment = 1;
            diEffort.MinValue = 0;
            diEffort.MaxValue = 100000;
            diEffort.Name = "diEffort";
            diEffort.Size = new System.Drawing.Size(100, 22);
            diEffort.TabIndex = 0;
            //
            // lblEffort
            //
            lblEffort.Dock = DockStyle.Left;
            lblEffort.Name = "lblEffort";
            lblEffort.Size = new System.Drawing.Size(140, 22);
            lblEffort.TabIndex = 1;
            lblEffort.Text = "%Aufwand in Stunden:";
            //
            // chkSplitEffort
            //
            chkSplitEffort.Dock = DockStyle.Top;
            chkSplitEffort.Name = "chkSplitEffort";
            chkSplitEffort.Padding = new Padding(8, 0, 0, 0);
            chkSplitEffort.Size = new System.Drawing.Size(380, 24);
            chkSplitEffort.TabIndex = 1;
            chkSplitEffort.Text = "%aufteilen";
            //
            // lblHint
            //
            lblHint.Dock = DockStyle.Top;
            lblHint.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, 0);
            lblHint.Name = "lblHint";
            lblHint.Padding = new Padding(8, 0, 0, 0);
            lblHint.Size = new System.Drawing.Size(380, 20);
            lblHint.TabIndex = 2;
            lblHint.Text = "%* geschätzter Aufwand in Stunden";
            //
            // frmEffortPrediction
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(380, 150);
            Controls.Add(lblHint);
            Controls.Add(chkSplitEffort);
            Controls.Add(PanelEx2);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmEffortPrediction";
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmEffortPrediction";
            FormClosing += new FormClosingEventHandler(frmEffortPrediction_FormClosing);
            PanelEx1.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
