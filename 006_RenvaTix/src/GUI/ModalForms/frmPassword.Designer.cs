using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmPassword
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal PanelEx PanelEx2;
        internal LabelX lblPassword;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtPassword;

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
            txtPassword = new DevComponents.DotNetBar.Controls.TextBoxX();
            lblPassword = new LabelX();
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
            PanelEx1.Location = new System.Drawing.Point(0, 72);
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(380, 33);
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
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(380, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Passwort";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(txtPassword);
            PanelEx2.Controls.Add(lblPassword);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Location = new System.Drawing.Point(0, 36);
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(4);
            PanelEx2.Size = new System.Drawing.Size(380, 29);
            PanelEx2.TabIndex = 0;
            //
            // txtPassword
            //
            txtPassword.BackColor = System.Drawing.Color.White;
            txtPassword.Border.Class = "TextBoxBorder";
            txtPassword.Dock = DockStyle.Fill;
            txtPassword.ForeColor = System.Drawing.Color.Black;
            txtPassword.Name = "txtPassword";
            txtPassword.PasswordChar = '*';
            txtPassword.PreventEnterBeep = true;
            txtPassword.TabIndex = 0;
            txtPassword.TextChanged += new System.EventHandler(txtPassword_TextChanged);
            //
            // lblPassword
            //
            lblPassword.Dock = DockStyle.Left;
            lblPassword.Name = "lblPassword";
            lblPassword.Size = new System.Drawing.Size(75, 21);
            lblPassword.TabIndex = 1;
            lblPassword.Text = "%Passwort:";
            //
            // frmPassword
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(380, 105);
            Controls.Add(PanelEx2);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmPassword";
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmPassword";
            Shown += new System.EventHandler(frmPassword_Shown);
            PanelEx1.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
