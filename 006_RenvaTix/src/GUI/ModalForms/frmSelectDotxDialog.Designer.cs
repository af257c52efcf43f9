using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmSelectDotxDialog
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpTemplates;
        internal DevComponents.DotNetBar.Controls.ListViewEx lvTemplates;
        internal ColumnHeader chName;
        internal ColumnHeader chLocation;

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
            gpTemplates = new DevComponents.DotNetBar.Controls.GroupPanel();
            lvTemplates = new DevComponents.DotNetBar.Controls.ListViewEx();
            chName = new ColumnHeader();
            chLocation = new ColumnHeader();
            PanelEx1.SuspendLayout();
            gpTemplates.SuspendLayout();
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
            PanelEx1.Size = new System.Drawing.Size(500, 33);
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
            btnOK.Text = "%Erzeugen";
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
            lblItem.Size = new System.Drawing.Size(500, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Endbericht";
            //
            // gpTemplates
            //
            gpTemplates.Controls.Add(lvTemplates);
            gpTemplates.Dock = DockStyle.Fill;
            gpTemplates.Name = "gpTemplates";
            gpTemplates.TabIndex = 0;
            gpTemplates.Text = "%verfügbare Vorlagen";
            //
            // lvTemplates
            //
            lvTemplates.Columns.AddRange(new ColumnHeader[] { chName, chLocation });
            lvTemplates.Dock = DockStyle.Fill;
            lvTemplates.FullRowSelect = true;
            lvTemplates.HideSelection = false;
            lvTemplates.MultiSelect = false;
            lvTemplates.Name = "lvTemplates";
            lvTemplates.TabIndex = 0;
            lvTemplates.View = View.Details;
            lvTemplates.SelectedIndexChanged += new System.EventHandler(lvTemplates_SelectedIndexChanged);
            lvTemplates.MouseDoubleClick += new MouseEventHandler(lvTemplates_MouseDoubleClick);
            chName.Text = "%Word-Vorlage";
            chName.Width = 250;
            chLocation.Text = "%Pfad";
            chLocation.Width = 210;
            //
            // frmSelectDotxDialog
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(500, 300);
            Controls.Add(gpTemplates);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(400, 250);
            Name = "frmSelectDotxDialog";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmSelectDotxDialog";
            FormClosing += new FormClosingEventHandler(frmSelectDotxDialog_FormClosing);
            PanelEx1.ResumeLayout(false);
            gpTemplates.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
