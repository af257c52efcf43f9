using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
	partial class frmDatasetCUDialog
	{
		private System.ComponentModel.IContainer components;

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
			PanelEx1 = new PanelEx();
			btnOK = new ButtonX();
			btnCancel = new ButtonX();
			PanelEx2 = new PanelEx();
			txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
			lblName = new LabelX();
			PanelEx3 = new PanelEx();
			txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
			lblDescription = new LabelX();
			lblItem = new LabelX();
			PanelEx1.SuspendLayout();
			PanelEx2.SuspendLayout();
			PanelEx3.SuspendLayout();
			SuspendLayout();
			PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
			PanelEx1.Controls.Add(btnOK);
			PanelEx1.Controls.Add(btnCancel);
			PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx1.Dock = DockStyle.Bottom;
			PanelEx1.Location = new System.Drawing.Point(0, 158);
			PanelEx1.Margin = new Padding(2);
			PanelEx1.Name = "PanelEx1";
			PanelEx1.Size = new System.Drawing.Size(507, 33);
			PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx1.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
			PanelEx1.Style.Border = eBorderType.SingleLine;
			PanelEx1.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
			PanelEx1.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
			PanelEx1.Style.GradientAngle = 90;
			PanelEx1.TabIndex = 8;
			btnOK.AccessibleRole = AccessibleRole.PushButton;
			btnOK.ColorTable = eButtonColor.OrangeWithBackground;
			btnOK.DialogResult = DialogResult.OK;
			btnOK.Dock = DockStyle.Right;
			btnOK.Location = new System.Drawing.Point(357, 0);
			btnOK.Margin = new Padding(2);
			btnOK.Name = "btnOK";
			btnOK.Size = new System.Drawing.Size(75, 33);
			btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
			btnOK.TabIndex = 6;
			btnOK.Text = "%Erstellen";
			btnCancel.AccessibleRole = AccessibleRole.PushButton;
			btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.Dock = DockStyle.Right;
			btnCancel.Location = new System.Drawing.Point(432, 0);
			btnCancel.Margin = new Padding(2);
			btnCancel.Name = "btnCancel";
			btnCancel.Size = new System.Drawing.Size(75, 33);
			btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
			btnCancel.TabIndex = 7;
			btnCancel.Text = "%Abbrechen";
			PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
			PanelEx2.Controls.Add(txtName);
			PanelEx2.Controls.Add(lblName);
			PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx2.Dock = DockStyle.Top;
			PanelEx2.Location = new System.Drawing.Point(0, 36);
			PanelEx2.Margin = new Padding(2);
			PanelEx2.Name = "PanelEx2";
			PanelEx2.Padding = new Padding(4);
			PanelEx2.Size = new System.Drawing.Size(507, 29);
			PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx2.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
			PanelEx2.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
			PanelEx2.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
			PanelEx2.Style.GradientAngle = 90;
			PanelEx2.TabIndex = 12;
			txtName.BackColor = System.Drawing.Color.White;
			txtName.Border.Class = "TextBoxBorder";
			txtName.Border.CornerType = eCornerType.Square;
			txtName.DisabledBackColor = System.Drawing.Color.White;
			txtName.Dock = DockStyle.Fill;
			txtName.ForeColor = System.Drawing.Color.Black;
			txtName.Location = new System.Drawing.Point(79, 4);
			txtName.Margin = new Padding(2);
			txtName.Name = "txtName";
			txtName.PreventEnterBeep = true;
			txtName.Size = new System.Drawing.Size(424, 20);
			txtName.TabIndex = 0;
			txtName.TextChanged += new EventHandler(txtName_TextChanged);
			lblName.BackgroundStyle.CornerType = eCornerType.Square;
			lblName.Dock = DockStyle.Left;
			lblName.Location = new System.Drawing.Point(4, 4);
			lblName.Margin = new Padding(2);
			lblName.Name = "lblName";
			lblName.Size = new System.Drawing.Size(75, 21);
			lblName.TabIndex = 0;
			lblName.Text = "%Name:";
			PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx3.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
			PanelEx3.Controls.Add(txtDescription);
			PanelEx3.Controls.Add(lblDescription);
			PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx3.Dock = DockStyle.Fill;
			PanelEx3.Location = new System.Drawing.Point(0, 65);
			PanelEx3.Margin = new Padding(2);
			PanelEx3.Name = "PanelEx3";
			PanelEx3.Padding = new Padding(4);
			PanelEx3.Size = new System.Drawing.Size(507, 93);
			PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx3.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
			PanelEx3.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
			PanelEx3.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
			PanelEx3.Style.GradientAngle = 90;
			PanelEx3.TabIndex = 19;
			txtDescription.BackColor = System.Drawing.Color.White;
			txtDescription.Border.Class = "TextBoxBorder";
			txtDescription.Border.CornerType = eCornerType.Square;
			txtDescription.DisabledBackColor = System.Drawing.Color.White;
			txtDescription.Dock = DockStyle.Fill;
			txtDescription.ForeColor = System.Drawing.Color.Black;
			txtDescription.Location = new System.Drawing.Point(79, 4);
			txtDescription.Margin = new Padding(2);
			txtDescription.Multiline = true;
			txtDescription.Name = "txtDescription";
			txtDescription.PreventEnterBeep = true;
			txtDescription.ScrollBars = ScrollBars.Vertical;
			txtDescription.Size = new System.Drawing.Size(424, 85);
			txtDescription.TabIndex = 5;
			txtDescription.TextChanged += new EventHandler(txtDescription_TextChanged);
			lblDescription.BackgroundStyle.CornerType = eCornerType.Square;
			lblDescription.Dock = DockStyle.Left;
			lblDescription.Location = new System.Drawing.Point(4, 4);
			lblDescription.Margin = new Padding(2);
			lblDescription.Name = "lblDescription";
			lblDescription.Size = new System.Drawing.Size(75, 85);
			lblDescription.TabIndex = 0;
			lblDescription.Text = "%Beschreibung:";
			lblDescription.TextLineAlignment = System.Drawing.StringAlignment.Near;
			lblItem.BackgroundStyle.CornerType = eCornerType.Square;
			lblItem.Dock = DockStyle.Top;
			lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
			lblItem.ImageTextSpacing = 5;
			lblItem.Location = new System.Drawing.Point(0, 0);
			lblItem.Margin = new Padding(2);
			lblItem.Name = "lblItem";
			lblItem.Size = new System.Drawing.Size(507, 36);
			lblItem.TabIndex = 49;
			lblItem.Text = "%Datenset bearbeiten";
			AutoScaleDimensions = new System.Drawing.SizeF(96.0F, 96.0F);
			AutoScaleMode = AutoScaleMode.Dpi;
			CancelButton = btnCancel;
			ClientSize = new System.Drawing.Size(507, 191);
			Controls.Add(PanelEx3);
			Controls.Add(PanelEx2);
			Controls.Add(PanelEx1);
			Controls.Add(lblItem);
			DoubleBuffered = true;
			Margin = new Padding(2);
			MaximizeBox = false;
			MinimizeBox = false;
			MinimumSize = new System.Drawing.Size(523, 230);
			Name = "frmDatasetCUDialog";
			StartPosition = FormStartPosition.CenterScreen;
			Text = "frmDatasetCUDialog";
			FormClosing += new FormClosingEventHandler(frmDatasetCUDialog_FormClosing);
			Shown += new EventHandler(frmDatasetCUDialog_Shown);
			PanelEx1.ResumeLayout(false);
			PanelEx2.ResumeLayout(false);
			PanelEx3.ResumeLayout(false);
			ResumeLayout(false);
		}

		internal PanelEx PanelEx1;
		internal ButtonX btnOK;
		internal ButtonX btnCancel;
		internal PanelEx PanelEx2;
		internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
		internal LabelX lblName;
		internal PanelEx PanelEx3;
		internal DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
		internal LabelX lblDescription;
		internal LabelX lblItem;
	}
}
