using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmAbsenceReasonsDialog
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnNew;
        internal ButtonX btnDelete;
        internal ButtonX btnClose;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.ListViewEx lvReasons;
        internal ColumnHeader chReason;
        internal ColumnHeader chColor;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpEdit;
        internal LabelX lblEdit;
        internal PanelEx PanelEx2;
        internal LabelX lblReason;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtReason;
        internal ButtonX btnColor;
        internal ButtonX btnApply;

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
            btnNew = new ButtonX();
            btnDelete = new ButtonX();
            btnClose = new ButtonX();
            lblItem = new LabelX();
            lvReasons = new DevComponents.DotNetBar.Controls.ListViewEx();
            chReason = new ColumnHeader();
            chColor = new ColumnHeader();
            gpEdit = new DevComponents.DotNetBar.Controls.GroupPanel();
            lblEdit = new LabelX();
            PanelEx2 = new PanelEx();
            txtReason = new DevComponents.DotNetBar.Controls.TextBoxX();
            btnColor = new ButtonX();
            btnApply = new ButtonX();
            lblReason = new LabelX();
            PanelEx1.SuspendLayout();
            gpEdit.SuspendLayout();
            PanelEx2.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnDelete);
            PanelEx1.Controls.Add(btnNew);
            PanelEx1.Controls.Add(btnClose);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(460, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 3;
            //
            // btnNew
            //
            btnNew.ColorTable = eButtonColor.OrangeWithBackground;
            btnNew.Dock = DockStyle.Left;
            btnNew.Name = "btnNew";
            btnNew.Size = new System.Drawing.Size(75, 33);
            btnNew.Style = eDotNetBarStyle.StyleManagerControlled;
            btnNew.TabIndex = 0;
            btnNew.Text = "%Neu";
            btnNew.Click += new System.EventHandler(btnNew_Click);
            //
            // btnDelete
            //
            btnDelete.ColorTable = eButtonColor.OrangeWithBackground;
            btnDelete.Dock = DockStyle.Left;
            btnDelete.Name = "btnDelete";
            btnDelete.Size = new System.Drawing.Size(75, 33);
            btnDelete.Style = eDotNetBarStyle.StyleManagerControlled;
            btnDelete.TabIndex = 1;
            btnDelete.Text = "%Löschen";
            btnDelete.Click += new System.EventHandler(btnDelete_Click);
            //
            // btnClose
            //
            btnClose.ColorTable = eButtonColor.OrangeWithBackground;
            btnClose.DialogResult = DialogResult.Cancel;
            btnClose.Dock = DockStyle.Right;
            btnClose.Name = "btnClose";
            btnClose.Size = new System.Drawing.Size(75, 33);
            btnClose.Style = eDotNetBarStyle.StyleManagerControlled;
            btnClose.TabIndex = 2;
            btnClose.Text = "%Schließen";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(460, 36);
            lblItem.TabIndex = 4;
            lblItem.Text = "%Abwesenheitsgründe";
            //
            // lvReasons
            //
            lvReasons.Columns.AddRange(new ColumnHeader[] { chReason, chColor });
            lvReasons.Dock = DockStyle.Fill;
            lvReasons.FullRowSelect = true;
            lvReasons.HideSelection = false;
            lvReasons.Name = "lvReasons";
            lvReasons.TabIndex = 0;
            lvReasons.View = View.Details;
            lvReasons.SelectedIndexChanged += new System.EventHandler(lvReasons_SelectedIndexChanged);
            chReason.Text = "%Abwesenheitsgrund";
            chReason.Width = 320;
            chColor.Text = "%Farbe";
            chColor.Width = 100;
            //
            // gpEdit
            //
            gpEdit.Controls.Add(PanelEx2);
            gpEdit.Controls.Add(lblEdit);
            gpEdit.Dock = DockStyle.Bottom;
            gpEdit.Name = "gpEdit";
            gpEdit.Size = new System.Drawing.Size(460, 70);
            gpEdit.TabIndex = 1;
            //
            // lblEdit
            //
            lblEdit.Dock = DockStyle.Top;
            lblEdit.Name = "lblEdit";
            lblEdit.Size = new System.Drawing.Size(454, 20);
            lblEdit.TabIndex = 1;
            lblEdit.Text = "%Abwesenheitsgrund bearbeiten";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(txtReason);
            PanelEx2.Controls.Add(lblReason);
            PanelEx2.Controls.Add(btnColor);
            PanelEx2.Controls.Add(btnApply);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(4);
            PanelEx2.Size = new System.Drawing.Size(454, 30);
            PanelEx2.TabIndex = 0;
            //
            // txtReason
            //
            txtReason.BackColor = System.Drawing.Color.White;
            txtReason.Border.Class = "TextBoxBorder";
            txtReason.Dock = DockStyle.Fill;
            txtReason.ForeColor = System.Drawing.Color.Black;
            txtReason.Name = "txtReason";
            txtReason.PreventEnterBeep = true;
            txtReason.TabIndex = 0;
            txtReason.TextChanged += new System.EventHandler(txtReason_TextChanged);
            //
            // lblReason
            //
            lblReason.Dock = DockStyle.Left;
            lblReason.Name = "lblReason";
            lblReason.Size = new System.Drawing.Size(135, 22);
            lblReason.TabIndex = 3;
            lblReason.Text = "%Abwesenheitsgrund:";
            //
            // btnColor
            //
            btnColor.Dock = DockStyle.Right;
            btnColor.Name = "btnColor";
            btnColor.Size = new System.Drawing.Size(75, 22);
            btnColor.TabIndex = 1;
            btnColor.Text = "%Farbe...";
            btnColor.Click += new System.EventHandler(btnColor_Click);
            //
            // btnApply
            //
            btnApply.ColorTable = eButtonColor.OrangeWithBackground;
            btnApply.Dock = DockStyle.Right;
            btnApply.Name = "btnApply";
            btnApply.Size = new System.Drawing.Size(75, 22);
            btnApply.Style = eDotNetBarStyle.StyleManagerControlled;
            btnApply.TabIndex = 2;
            btnApply.Text = "%Speichern";
            btnApply.Click += new System.EventHandler(btnApply_Click);
            //
            // frmAbsenceReasonsDialog
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnClose;
            ClientSize = new System.Drawing.Size(460, 360);
            Controls.Add(lvReasons);
            Controls.Add(gpEdit);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(420, 300);
            Name = "frmAbsenceReasonsDialog";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmAbsenceReasonsDialog";
            PanelEx1.ResumeLayout(false);
            gpEdit.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
