using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmSelectState
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal PanelEx PanelEx2;
        internal LabelX lblState;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cboState;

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
            cboState = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            lblState = new LabelX();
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
            PanelEx1.Size = new System.Drawing.Size(420, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 2;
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
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(420, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Bitte wählen Sie zunächst Ihr Bundesland";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(cboState);
            PanelEx2.Controls.Add(lblState);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(4);
            PanelEx2.Size = new System.Drawing.Size(420, 30);
            PanelEx2.TabIndex = 0;
            //
            // cboState
            //
            cboState.Dock = DockStyle.Fill;
            cboState.DropDownStyle = ComboBoxStyle.DropDownList;
            cboState.FormattingEnabled = true;
            cboState.Name = "cboState";
            cboState.Style = eDotNetBarStyle.StyleManagerControlled;
            cboState.TabIndex = 0;
            cboState.SelectedIndexChanged += new System.EventHandler(cboState_SelectedIndexChanged);
            //
            // lblState
            //
            lblState.Dock = DockStyle.Left;
            lblState.Name = "lblState";
            lblState.Size = new System.Drawing.Size(85, 22);
            lblState.TabIndex = 1;
            lblState.Text = "%Bundesland:";
            //
            // frmSelectState
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(420, 106);
            Controls.Add(PanelEx2);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmSelectState";
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmSelectState";
            FormClosing += new FormClosingEventHandler(frmSelectState_FormClosing);
            PanelEx1.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
