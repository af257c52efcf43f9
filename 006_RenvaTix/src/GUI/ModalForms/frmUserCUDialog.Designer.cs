using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmUserCUDialog
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal PanelEx PanelEx2;
        internal LabelX lblName;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
        internal PanelEx PanelEx3;
        internal LabelX lblWinLogin;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtWinLogin;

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
            txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
            lblName = new LabelX();
            PanelEx3 = new PanelEx();
            txtWinLogin = new DevComponents.DotNetBar.Controls.TextBoxX();
            lblWinLogin = new LabelX();
            PanelEx1.SuspendLayout();
            PanelEx2.SuspendLayout();
            PanelEx3.SuspendLayout();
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
            PanelEx1.Size = new System.Drawing.Size(507, 33);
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
            btnOK.Text = "%Speichern";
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
            btnCancel.Text = "%Schließen";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(507, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Benutzer bearbeiten";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(txtName);
            PanelEx2.Controls.Add(lblName);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(4);
            PanelEx2.Size = new System.Drawing.Size(507, 29);
            PanelEx2.TabIndex = 0;
            //
            // txtName
            //
            txtName.BackColor = System.Drawing.Color.White;
            txtName.Border.Class = "TextBoxBorder";
            txtName.Dock = DockStyle.Fill;
            txtName.ForeColor = System.Drawing.Color.Black;
            txtName.Name = "txtName";
            txtName.PreventEnterBeep = true;
            txtName.TabIndex = 0;
            txtName.TextChanged += new System.EventHandler(txtName_TextChanged);
            //
            // lblName
            //
            lblName.Dock = DockStyle.Left;
            lblName.Name = "lblName";
            lblName.Size = new System.Drawing.Size(105, 21);
            lblName.TabIndex = 1;
            lblName.Text = "%Benutzername:";
            //
            // PanelEx3
            //
            PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx3.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx3.Controls.Add(txtWinLogin);
            PanelEx3.Controls.Add(lblWinLogin);
            PanelEx3.Dock = DockStyle.Top;
            PanelEx3.Name = "PanelEx3";
            PanelEx3.Padding = new Padding(4);
            PanelEx3.Size = new System.Drawing.Size(507, 29);
            PanelEx3.TabIndex = 1;
            //
            // txtWinLogin
            //
            txtWinLogin.BackColor = System.Drawing.Color.White;
            txtWinLogin.Border.Class = "TextBoxBorder";
            txtWinLogin.Dock = DockStyle.Fill;
            txtWinLogin.ForeColor = System.Drawing.Color.Black;
            txtWinLogin.Name = "txtWinLogin";
            txtWinLogin.ReadOnly = true;
            txtWinLogin.TabStop = false;
            //
            // lblWinLogin
            //
            lblWinLogin.Dock = DockStyle.Left;
            lblWinLogin.Name = "lblWinLogin";
            lblWinLogin.Size = new System.Drawing.Size(105, 21);
            lblWinLogin.TabIndex = 1;
            lblWinLogin.Text = "%Windows-Login:";
            //
            // frmUserCUDialog
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(507, 128);
            Controls.Add(PanelEx3);
            Controls.Add(PanelEx2);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmUserCUDialog";
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmUserCUDialog";
            FormClosing += new FormClosingEventHandler(frmUserCUDialog_FormClosing);
            Shown += new System.EventHandler(frmUserCUDialog_Shown);
            PanelEx1.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            PanelEx3.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
