namespace RenvaTix.GUI.ModalForms
{
  partial class FrmResourcesGrid
  {
    private System.ComponentModel.IContainer components = null;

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

    #region Windows Form Designer generated code

    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      this.pnlFooter = new DevComponents.DotNetBar.PanelEx();
      this.chkPasteIntoEmptyCells = new System.Windows.Forms.CheckBox();
      this.chkCopyLockedCells = new System.Windows.Forms.CheckBox();
      this.chkCopyByWeekdays = new System.Windows.Forms.CheckBox();
      this.btnClearAll = new DevComponents.DotNetBar.ButtonX();
      this.btnClose = new DevComponents.DotNetBar.ButtonX();
      this.lblItem = new DevComponents.DotNetBar.LabelX();
      this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
      this.btnDeleteAbsence = new DevComponents.DotNetBar.ButtonX();
      this.btnSetAbsence = new DevComponents.DotNetBar.ButtonX();
      this.lblSpacer5 = new DevComponents.DotNetBar.LabelX();
      this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
      this.cboDuration = new DevComponents.DotNetBar.Controls.ComboBoxEx();
      this.ComboItem1 = new DevComponents.Editors.ComboItem();
      this.ComboItem2 = new DevComponents.Editors.ComboItem();
      this.ComboItem3 = new DevComponents.Editors.ComboItem();
      this.ComboItem4 = new DevComponents.Editors.ComboItem();
      this.ComboItem5 = new DevComponents.Editors.ComboItem();
      this.ComboItem6 = new DevComponents.Editors.ComboItem();
      this.ComboItem7 = new DevComponents.Editors.ComboItem();
      this.ComboItem8 = new DevComponents.Editors.ComboItem();
      this.ComboItem9 = new DevComponents.Editors.ComboItem();
      this.ComboItem10 = new DevComponents.Editors.ComboItem();
      this.ComboItem11 = new DevComponents.Editors.ComboItem();
      this.ComboItem12 = new DevComponents.Editors.ComboItem();
      this.ComboItem13 = new DevComponents.Editors.ComboItem();
      this.ComboItem14 = new DevComponents.Editors.ComboItem();
      this.ComboItem15 = new DevComponents.Editors.ComboItem();
      this.ComboItem16 = new DevComponents.Editors.ComboItem();
      this.ComboItem17 = new DevComponents.Editors.ComboItem();
      this.ComboItem18 = new DevComponents.Editors.ComboItem();
      this.ComboItem19 = new DevComponents.Editors.ComboItem();
      this.ComboItem20 = new DevComponents.Editors.ComboItem();
      this.ComboItem21 = new DevComponents.Editors.ComboItem();
      this.ComboItem22 = new DevComponents.Editors.ComboItem();
      this.ComboItem23 = new DevComponents.Editors.ComboItem();
      this.ComboItem24 = new DevComponents.Editors.ComboItem();
      this.lblHours = new DevComponents.DotNetBar.LabelX();
      this.lblSpacer1 = new DevComponents.DotNetBar.LabelX();
      this.btnEditAbsenceReasons = new DevComponents.DotNetBar.ButtonX();
      this.PanelEx4 = new DevComponents.DotNetBar.PanelEx();
      this.cboAbsenceReasons = new DevComponents.DotNetBar.Controls.ComboBoxEx();
      this.lblAbsenceReason = new DevComponents.DotNetBar.LabelX();
      this.lblSpacer4 = new DevComponents.DotNetBar.LabelX();
      this.btnToday = new DevComponents.DotNetBar.ButtonX();
      this.lblSpacer3 = new DevComponents.DotNetBar.LabelX();
      this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
      this.cboStartingYear = new DevComponents.DotNetBar.Controls.ComboBoxEx();
      this.lblStartingYear = new DevComponents.DotNetBar.LabelX();
      this.lblSpacer = new DevComponents.DotNetBar.LabelX();
      this.pnlOuterSupergrid = new DevComponents.DotNetBar.PanelEx();
      this.pnlSupergrid = new DevComponents.DotNetBar.PanelEx();
      this.SuperGrid = new DevComponents.DotNetBar.SuperGrid.SuperGridControl();
      this.SgCmStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
      this.miCopySelectedCells = new System.Windows.Forms.ToolStripMenuItem();
      this.miPasteSelectedCells = new System.Windows.Forms.ToolStripMenuItem();
      this.ToolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
      this.miSetAbsence = new System.Windows.Forms.ToolStripMenuItem();
      this.miDeleteAbsence = new System.Windows.Forms.ToolStripMenuItem();
      this.SuperTooltip = new DevComponents.DotNetBar.SuperTooltip();
      this.TooltipDisplayDelay = new System.Windows.Forms.Timer(this.components);
      this.TooltipHideDelay = new System.Windows.Forms.Timer(this.components);
      this.pnlLblItems = new DevComponents.DotNetBar.PanelEx();
      this.lblItemLicense = new DevComponents.DotNetBar.LabelX();
      this.pnlFooter.SuspendLayout();
      this.PanelEx2.SuspendLayout();
      this.PanelEx5.SuspendLayout();
      this.PanelEx4.SuspendLayout();
      this.PanelEx3.SuspendLayout();
      this.pnlOuterSupergrid.SuspendLayout();
      this.pnlSupergrid.SuspendLayout();
      this.SgCmStrip.SuspendLayout();
      this.pnlLblItems.SuspendLayout();
      this.SuspendLayout();
      // 
      // pnlFooter
      // 
      this.pnlFooter.CanvasColor = System.Drawing.SystemColors.Control;
      this.pnlFooter.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.pnlFooter.Controls.Add(this.chkPasteIntoEmptyCells);
      this.pnlFooter.Controls.Add(this.chkCopyLockedCells);
      this.pnlFooter.Controls.Add(this.chkCopyByWeekdays);
      this.pnlFooter.Controls.Add(this.btnClearAll);
      this.pnlFooter.Controls.Add(this.btnClose);
      this.pnlFooter.Cursor = System.Windows.Forms.Cursors.Default;
      this.pnlFooter.DisabledBackColor = System.Drawing.Color.Empty;
      this.pnlFooter.Dock = System.Windows.Forms.DockStyle.Bottom;
      this.pnlFooter.Location = new System.Drawing.Point(0, 388);
      this.pnlFooter.Margin = new System.Windows.Forms.Padding(2);
      this.pnlFooter.Name = "pnlFooter";
      this.pnlFooter.Size = new System.Drawing.Size(904, 33);
      this.pnlFooter.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.pnlFooter.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      this.pnlFooter.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      this.pnlFooter.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.pnlFooter.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.pnlFooter.Style.GradientAngle = 90;
      this.pnlFooter.TabIndex = 20;
      // 
      // chkPasteIntoEmptyCells
      // 
      this.chkPasteIntoEmptyCells.AutoSize = true;
      this.chkPasteIntoEmptyCells.Checked = true;
      this.chkPasteIntoEmptyCells.CheckState = System.Windows.Forms.CheckState.Checked;
      this.chkPasteIntoEmptyCells.Location = new System.Drawing.Point(213, 8);
      this.chkPasteIntoEmptyCells.Name = "chkPasteIntoEmptyCells";
      this.chkPasteIntoEmptyCells.Size = new System.Drawing.Size(128, 17);
      this.chkPasteIntoEmptyCells.TabIndex = 56;
      this.chkPasteIntoEmptyCells.Text = "pasteIntoLockedCells";
      this.chkPasteIntoEmptyCells.UseVisualStyleBackColor = true;
      this.chkPasteIntoEmptyCells.Visible = false;
      // 
      // chkCopyLockedCells
      // 
      this.chkCopyLockedCells.AutoSize = true;
      this.chkCopyLockedCells.Checked = true;
      this.chkCopyLockedCells.CheckState = System.Windows.Forms.CheckState.Checked;
      this.chkCopyLockedCells.Location = new System.Drawing.Point(96, 8);
      this.chkCopyLockedCells.Name = "chkCopyLockedCells";
      this.chkCopyLockedCells.Size = new System.Drawing.Size(107, 17);
      this.chkCopyLockedCells.TabIndex = 55;
      this.chkCopyLockedCells.Text = "copyLockedCells";
      this.chkCopyLockedCells.UseVisualStyleBackColor = true;
      this.chkCopyLockedCells.Visible = false;
      // 
      // chkCopyByWeekdays
      // 
      this.chkCopyByWeekdays.AutoSize = true;
      this.chkCopyByWeekdays.Location = new System.Drawing.Point(351, 8);
      this.chkCopyByWeekdays.Name = "chkCopyByWeekdays";
      this.chkCopyByWeekdays.Size = new System.Drawing.Size(158, 17);
      this.chkCopyByWeekdays.TabIndex = 56;
      this.chkCopyByWeekdays.Text = "copyAndPasteByWeekdays";
      this.chkCopyByWeekdays.UseVisualStyleBackColor = true;
      this.chkCopyByWeekdays.Visible = false;
      // 
      // btnClearAll
      // 
      this.btnClearAll.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnClearAll.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnClearAll.Dock = System.Windows.Forms.DockStyle.Left;
      this.btnClearAll.Location = new System.Drawing.Point(0, 0);
      this.btnClearAll.Margin = new System.Windows.Forms.Padding(2);
      this.btnClearAll.Name = "btnClearAll";
      this.btnClearAll.Size = new System.Drawing.Size(75, 33);
      this.btnClearAll.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnClearAll.TabIndex = 10;
      this.btnClearAll.Text = "%Alles löschen";
      this.btnClearAll.Visible = false;
      this.btnClearAll.Click += new System.EventHandler(this.btnClearAll_Click);
      // 
      // btnClose
      // 
      this.btnClose.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.btnClose.Dock = System.Windows.Forms.DockStyle.Right;
      this.btnClose.Location = new System.Drawing.Point(829, 0);
      this.btnClose.Margin = new System.Windows.Forms.Padding(2);
      this.btnClose.Name = "btnClose";
      this.btnClose.Size = new System.Drawing.Size(75, 33);
      this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnClose.TabIndex = 7;
      this.btnClose.Text = "%Schließen";
      // 
      // lblItem
      // 
      this.lblItem.BackColor = System.Drawing.Color.Transparent;
      this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblItem.Image = global::RenvaTix.Properties.Resources.Application24;
      this.lblItem.ImageTextSpacing = 5;
      this.lblItem.Location = new System.Drawing.Point(0, 0);
      this.lblItem.Margin = new System.Windows.Forms.Padding(2);
      this.lblItem.Name = "lblItem";
      this.lblItem.Size = new System.Drawing.Size(314, 36);
      this.lblItem.TabIndex = 24;
      this.lblItem.Text = "%Ressourcenplanung";
      // 
      // PanelEx2
      // 
      this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
      this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.PanelEx2.Controls.Add(this.btnDeleteAbsence);
      this.PanelEx2.Controls.Add(this.btnSetAbsence);
      this.PanelEx2.Controls.Add(this.lblSpacer5);
      this.PanelEx2.Controls.Add(this.PanelEx5);
      this.PanelEx2.Controls.Add(this.lblHours);
      this.PanelEx2.Controls.Add(this.lblSpacer1);
      this.PanelEx2.Controls.Add(this.btnEditAbsenceReasons);
      this.PanelEx2.Controls.Add(this.PanelEx4);
      this.PanelEx2.Controls.Add(this.lblAbsenceReason);
      this.PanelEx2.Controls.Add(this.lblSpacer4);
      this.PanelEx2.Controls.Add(this.btnToday);
      this.PanelEx2.Controls.Add(this.lblSpacer3);
      this.PanelEx2.Controls.Add(this.PanelEx3);
      this.PanelEx2.Controls.Add(this.lblStartingYear);
      this.PanelEx2.Controls.Add(this.lblSpacer);
      this.PanelEx2.Cursor = System.Windows.Forms.Cursors.Default;
      this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
      this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
      this.PanelEx2.Location = new System.Drawing.Point(0, 36);
      this.PanelEx2.Name = "PanelEx2";
      this.PanelEx2.Padding = new System.Windows.Forms.Padding(0, 5, 5, 5);
      this.PanelEx2.Size = new System.Drawing.Size(904, 33);
      this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      this.PanelEx2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.PanelEx2.Style.GradientAngle = 90;
      this.PanelEx2.TabIndex = 28;
      // 
      // btnDeleteAbsence
      // 
      this.btnDeleteAbsence.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnDeleteAbsence.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnDeleteAbsence.Dock = System.Windows.Forms.DockStyle.Left;
      this.btnDeleteAbsence.Image = global::RenvaTix.Properties.Resources.Application16;
      this.btnDeleteAbsence.Location = new System.Drawing.Point(618, 5);
      this.btnDeleteAbsence.Name = "btnDeleteAbsence";
      this.btnDeleteAbsence.Size = new System.Drawing.Size(23, 23);
      this.btnDeleteAbsence.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnDeleteAbsence.TabIndex = 5;
      this.btnDeleteAbsence.Tooltip = "<Entf>";
      this.btnDeleteAbsence.Click += new System.EventHandler(this.btnDeleteAbsence_Click);
      // 
      // btnSetAbsence
      // 
      this.btnSetAbsence.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnSetAbsence.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnSetAbsence.Dock = System.Windows.Forms.DockStyle.Left;
      this.btnSetAbsence.Image = global::RenvaTix.Properties.Resources.Application16;
      this.btnSetAbsence.Location = new System.Drawing.Point(595, 5);
      this.btnSetAbsence.Name = "btnSetAbsence";
      this.btnSetAbsence.Size = new System.Drawing.Size(23, 23);
      this.btnSetAbsence.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnSetAbsence.TabIndex = 4;
      this.btnSetAbsence.Tooltip = "<Leer>";
      this.btnSetAbsence.Click += new System.EventHandler(this.btnSetAbsence_Click);
      // 
      // lblSpacer5
      // 
      this.lblSpacer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblSpacer5.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblSpacer5.Enabled = false;
      this.lblSpacer5.Location = new System.Drawing.Point(565, 5);
      this.lblSpacer5.Name = "lblSpacer5";
      this.lblSpacer5.Size = new System.Drawing.Size(30, 23);
      this.lblSpacer5.TabIndex = 45;
      // 
      // PanelEx5
      // 
      this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
      this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.PanelEx5.Controls.Add(this.cboDuration);
      this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
      this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Left;
      this.PanelEx5.Location = new System.Drawing.Point(510, 5);
      this.PanelEx5.Name = "PanelEx5";
      this.PanelEx5.Padding = new System.Windows.Forms.Padding(0, 2, 0, 0);
      this.PanelEx5.Size = new System.Drawing.Size(55, 23);
      this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.PanelEx5.Style.GradientAngle = 90;
      this.PanelEx5.TabIndex = 19;
      // 
      // cboDuration
      // 
      this.cboDuration.DisplayMember = "Text";
      this.cboDuration.Dock = System.Windows.Forms.DockStyle.Right;
      this.cboDuration.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
      this.cboDuration.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cboDuration.ForeColor = System.Drawing.Color.Black;
      this.cboDuration.FormattingEnabled = true;
      this.cboDuration.ItemHeight = 15;
      this.cboDuration.Items.AddRange(new object[] {
            this.ComboItem1,
            this.ComboItem2,
            this.ComboItem3,
            this.ComboItem4,
            this.ComboItem5,
            this.ComboItem6,
            this.ComboItem7,
            this.ComboItem8,
            this.ComboItem9,
            this.ComboItem10,
            this.ComboItem11,
            this.ComboItem12,
            this.ComboItem13,
            this.ComboItem14,
            this.ComboItem15,
            this.ComboItem16,
            this.ComboItem17,
            this.ComboItem18,
            this.ComboItem19,
            this.ComboItem20,
            this.ComboItem21,
            this.ComboItem22,
            this.ComboItem23,
            this.ComboItem24});
      this.cboDuration.Location = new System.Drawing.Point(0, 2);
      this.cboDuration.Name = "cboDuration";
      this.cboDuration.Size = new System.Drawing.Size(55, 21);
      this.cboDuration.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.cboDuration.TabIndex = 1;
      // 
      // ComboItem1 .. ComboItem24
      // 
      this.ComboItem1.Text = "0,5";
      this.ComboItem2.Text = "1,0";
      this.ComboItem3.Text = "1,5";
      this.ComboItem4.Text = "2,0";
      this.ComboItem5.Text = "2,5";
      this.ComboItem6.Text = "3,0";
      this.ComboItem7.Text = "3,5";
      this.ComboItem8.Text = "4,0";
      this.ComboItem9.Text = "4,5";
      this.ComboItem10.Text = "5,0";
      this.ComboItem11.Text = "5,5";
      this.ComboItem12.Text = "6,0";
      this.ComboItem13.Text = "6,5";
      this.ComboItem14.Text = "7,0";
      this.ComboItem15.Text = "7,5";
      this.ComboItem16.Text = "8,0";
      this.ComboItem16.Value = "8";
      this.ComboItem17.Text = "8,5";
      this.ComboItem18.Text = "9";
      this.ComboItem19.Text = "9,5";
      this.ComboItem20.Text = "10";
      this.ComboItem21.Text = "10,5";
      this.ComboItem22.Text = "11";
      this.ComboItem23.Text = "11,5";
      this.ComboItem24.Text = "12";
      // 
      // lblHours
      // 
      this.lblHours.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblHours.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblHours.Location = new System.Drawing.Point(460, 5);
      this.lblHours.Name = "lblHours";
      this.lblHours.Size = new System.Drawing.Size(50, 23);
      this.lblHours.TabIndex = 2;
      this.lblHours.Text = "Stunden:";
      this.lblHours.TextAlignment = System.Drawing.StringAlignment.Far;
      // 
      // lblSpacer1
      // 
      this.lblSpacer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblSpacer1.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblSpacer1.Enabled = false;
      this.lblSpacer1.Location = new System.Drawing.Point(434, 5);
      this.lblSpacer1.Name = "lblSpacer1";
      this.lblSpacer1.Size = new System.Drawing.Size(26, 23);
      this.lblSpacer1.TabIndex = 10;
      // 
      // btnEditAbsenceReasons
      // 
      this.btnEditAbsenceReasons.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnEditAbsenceReasons.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnEditAbsenceReasons.Dock = System.Windows.Forms.DockStyle.Left;
      this.btnEditAbsenceReasons.Image = global::RenvaTix.Properties.Resources.Application16;
      this.btnEditAbsenceReasons.Location = new System.Drawing.Point(411, 5);
      this.btnEditAbsenceReasons.Name = "btnEditAbsenceReasons";
      this.btnEditAbsenceReasons.Size = new System.Drawing.Size(23, 23);
      this.btnEditAbsenceReasons.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnEditAbsenceReasons.TabIndex = 26;
      this.btnEditAbsenceReasons.Click += new System.EventHandler(this.btnEditAbsenceReasons_Click);
      // 
      // PanelEx4
      // 
      this.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control;
      this.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.PanelEx4.Controls.Add(this.cboAbsenceReasons);
      this.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty;
      this.PanelEx4.Dock = System.Windows.Forms.DockStyle.Left;
      this.PanelEx4.Location = new System.Drawing.Point(282, 5);
      this.PanelEx4.Name = "PanelEx4";
      this.PanelEx4.Padding = new System.Windows.Forms.Padding(0, 2, 0, 0);
      this.PanelEx4.Size = new System.Drawing.Size(129, 23);
      this.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      this.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.PanelEx4.Style.GradientAngle = 90;
      this.PanelEx4.TabIndex = 15;
      // 
      // cboAbsenceReasons
      // 
      this.cboAbsenceReasons.DisplayMember = "Text";
      this.cboAbsenceReasons.Dock = System.Windows.Forms.DockStyle.Right;
      this.cboAbsenceReasons.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
      this.cboAbsenceReasons.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cboAbsenceReasons.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.cboAbsenceReasons.ForeColor = System.Drawing.Color.Black;
      this.cboAbsenceReasons.FormattingEnabled = true;
      this.cboAbsenceReasons.ItemHeight = 15;
      this.cboAbsenceReasons.Location = new System.Drawing.Point(0, 2);
      this.cboAbsenceReasons.Name = "cboAbsenceReasons";
      this.cboAbsenceReasons.Size = new System.Drawing.Size(129, 21);
      this.cboAbsenceReasons.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.cboAbsenceReasons.TabIndex = 0;
      this.cboAbsenceReasons.WatermarkBehavior = DevComponents.DotNetBar.eWatermarkBehavior.HideNonEmpty;
      this.cboAbsenceReasons.WatermarkEnabled = false;
      this.cboAbsenceReasons.WatermarkFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.cboAbsenceReasons.WatermarkText = "rrrr";
      this.cboAbsenceReasons.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.cboAbsenceReasons_DrawItem);
      this.cboAbsenceReasons.SelectionChangeCommitted += new System.EventHandler(this.cboAbsenceReasons_SelectionChangeCommitted);
      // 
      // lblAbsenceReason
      // 
      this.lblAbsenceReason.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblAbsenceReason.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblAbsenceReason.Location = new System.Drawing.Point(177, 5);
      this.lblAbsenceReason.Name = "lblAbsenceReason";
      this.lblAbsenceReason.Size = new System.Drawing.Size(105, 23);
      this.lblAbsenceReason.TabIndex = 3;
      this.lblAbsenceReason.Text = "Abwesenheitsgrund:";
      this.lblAbsenceReason.TextAlignment = System.Drawing.StringAlignment.Far;
      // 
      // lblSpacer4
      // 
      this.lblSpacer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblSpacer4.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblSpacer4.Enabled = false;
      this.lblSpacer4.Location = new System.Drawing.Point(151, 5);
      this.lblSpacer4.Name = "lblSpacer4";
      this.lblSpacer4.Size = new System.Drawing.Size(26, 23);
      this.lblSpacer4.TabIndex = 44;
      // 
      // btnToday
      // 
      this.btnToday.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
      this.btnToday.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
      this.btnToday.Dock = System.Windows.Forms.DockStyle.Left;
      this.btnToday.ImageTextSpacing = 2;
      this.btnToday.Location = new System.Drawing.Point(128, 5);
      this.btnToday.Name = "btnToday";
      this.btnToday.Shape = new DevComponents.DotNetBar.EllipticalShapeDescriptor();
      this.btnToday.Size = new System.Drawing.Size(23, 23);
      this.btnToday.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.btnToday.TabIndex = 33;
      this.btnToday.Click += new System.EventHandler(this.btnToday_Click);
      // 
      // lblSpacer3
      // 
      this.lblSpacer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblSpacer3.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblSpacer3.Enabled = false;
      this.lblSpacer3.Location = new System.Drawing.Point(118, 5);
      this.lblSpacer3.Name = "lblSpacer3";
      this.lblSpacer3.Size = new System.Drawing.Size(10, 23);
      this.lblSpacer3.TabIndex = 34;
      // 
      // PanelEx3
      // 
      this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
      this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.PanelEx3.Controls.Add(this.cboStartingYear);
      this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
      this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Left;
      this.PanelEx3.Location = new System.Drawing.Point(52, 5);
      this.PanelEx3.Name = "PanelEx3";
      this.PanelEx3.Padding = new System.Windows.Forms.Padding(0, 2, 0, 0);
      this.PanelEx3.Size = new System.Drawing.Size(66, 23);
      this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
      this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.PanelEx3.Style.GradientAngle = 90;
      this.PanelEx3.TabIndex = 11;
      // 
      // cboStartingYear
      // 
      this.cboStartingYear.DisplayMember = "Text";
      this.cboStartingYear.Dock = System.Windows.Forms.DockStyle.Fill;
      this.cboStartingYear.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
      this.cboStartingYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
      this.cboStartingYear.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.cboStartingYear.ForeColor = System.Drawing.Color.Black;
      this.cboStartingYear.FormattingEnabled = true;
      this.cboStartingYear.ItemHeight = 15;
      this.cboStartingYear.Location = new System.Drawing.Point(0, 2);
      this.cboStartingYear.Name = "cboStartingYear";
      this.cboStartingYear.Size = new System.Drawing.Size(66, 21);
      this.cboStartingYear.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.cboStartingYear.TabIndex = 7;
      this.cboStartingYear.SelectedIndexChanged += new System.EventHandler(this.cboStartingYear_SelectedIndexChanged);
      // 
      // lblStartingYear
      // 
      this.lblStartingYear.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblStartingYear.Dock = System.Windows.Forms.DockStyle.Left;
      this.lblStartingYear.Location = new System.Drawing.Point(0, 5);
      this.lblStartingYear.Name = "lblStartingYear";
      this.lblStartingYear.Size = new System.Drawing.Size(52, 23);
      this.lblStartingYear.TabIndex = 8;
      this.lblStartingYear.Text = "Startjahr:";
      this.lblStartingYear.TextAlignment = System.Drawing.StringAlignment.Far;
      // 
      // lblSpacer
      // 
      this.lblSpacer.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblSpacer.Dock = System.Windows.Forms.DockStyle.Right;
      this.lblSpacer.Enabled = false;
      this.lblSpacer.Location = new System.Drawing.Point(869, 5);
      this.lblSpacer.Name = "lblSpacer";
      this.lblSpacer.Size = new System.Drawing.Size(30, 23);
      this.lblSpacer.TabIndex = 6;
      // 
      // pnlOuterSupergrid
      // 
      this.pnlOuterSupergrid.CanvasColor = System.Drawing.SystemColors.Control;
      this.pnlOuterSupergrid.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.pnlOuterSupergrid.Controls.Add(this.pnlSupergrid);
      this.pnlOuterSupergrid.DisabledBackColor = System.Drawing.Color.Empty;
      this.pnlOuterSupergrid.Location = new System.Drawing.Point(0, 70);
      this.pnlOuterSupergrid.Name = "pnlOuterSupergrid";
      this.pnlOuterSupergrid.Padding = new System.Windows.Forms.Padding(4);
      this.pnlOuterSupergrid.Size = new System.Drawing.Size(904, 313);
      this.pnlOuterSupergrid.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.pnlOuterSupergrid.Style.BackColor1.Color = System.Drawing.Color.White;
      this.pnlOuterSupergrid.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      this.pnlOuterSupergrid.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.pnlOuterSupergrid.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.pnlOuterSupergrid.Style.GradientAngle = 90;
      this.pnlOuterSupergrid.TabIndex = 52;
      // 
      // pnlSupergrid
      // 
      this.pnlSupergrid.CanvasColor = System.Drawing.SystemColors.Control;
      this.pnlSupergrid.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.pnlSupergrid.Controls.Add(this.SuperGrid);
      this.pnlSupergrid.DisabledBackColor = System.Drawing.Color.Empty;
      this.pnlSupergrid.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pnlSupergrid.Location = new System.Drawing.Point(4, 4);
      this.pnlSupergrid.Name = "pnlSupergrid";
      this.pnlSupergrid.Size = new System.Drawing.Size(896, 305);
      this.pnlSupergrid.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.pnlSupergrid.Style.BackColor1.Color = System.Drawing.Color.White;
      this.pnlSupergrid.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      this.pnlSupergrid.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.pnlSupergrid.Style.BorderWidth = 3;
      this.pnlSupergrid.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.pnlSupergrid.Style.GradientAngle = 90;
      this.pnlSupergrid.TabIndex = 1;
      // 
      // SuperGrid
      // 
      this.SuperGrid.BackColor = System.Drawing.Color.White;
      this.SuperGrid.ContextMenuStrip = this.SgCmStrip;
      this.SuperGrid.Cursor = System.Windows.Forms.Cursors.WaitCursor;
      this.SuperGrid.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed;
      this.SuperGrid.ForeColor = System.Drawing.Color.Black;
      this.SuperGrid.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
      this.SuperGrid.Location = new System.Drawing.Point(81, 32);
      this.SuperGrid.Name = "SuperGrid";
      this.SuperGrid.PrimaryGrid.AllowEmptyCellSelection = true;
      this.SuperGrid.PrimaryGrid.EnableCellExpressions = true;
      this.SuperGrid.PrimaryGrid.InitialActiveRow = DevComponents.DotNetBar.SuperGrid.RelativeRow.None;
      this.SuperGrid.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.None;
      this.SuperGrid.Size = new System.Drawing.Size(263, 129);
      this.SuperGrid.TabIndex = 0;
      this.SuperGrid.Text = "SuperGridControl1";
      this.SuperGrid.Visible = false;
      this.SuperGrid.CellMouseMove += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridCellMouseEventArgs>(this.Supergrid_CellMouseMove);
      this.SuperGrid.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SuperGrid_KeyDown);
      this.SuperGrid.EndEdit += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEditEventArgs>(this.SuperGrid_EndEdit);
      this.SuperGrid.CellValueChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridCellValueChangedEventArgs>(this.SuperGrid_CellValueChanged);
      this.SuperGrid.SelectionChanged += new System.EventHandler<DevComponents.DotNetBar.SuperGrid.GridEventArgs>(this.SuperGrid_SelectionChanged);
      // 
      // SgCmStrip
      // 
      this.SgCmStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miCopySelectedCells,
            this.miPasteSelectedCells,
            this.ToolStripMenuItem1,
            this.miSetAbsence,
            this.miDeleteAbsence});
      this.SgCmStrip.Name = "SgCmStrip";
      this.SgCmStrip.Size = new System.Drawing.Size(174, 98);
      this.SgCmStrip.Opening += new System.ComponentModel.CancelEventHandler(this.SgCmStrip_Opening);
      // 
      // miCopySelectedCells
      // 
      this.miCopySelectedCells.Name = "miCopySelectedCells";
      this.miCopySelectedCells.ShortcutKeyDisplayString = "Ctrl+C";
      this.miCopySelectedCells.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.C)));
      this.miCopySelectedCells.Size = new System.Drawing.Size(173, 22);
      this.miCopySelectedCells.Text = "%Kopieren";
      this.miCopySelectedCells.Click += new System.EventHandler(this.miCopySelectedCells_Click);
      // 
      // miPasteSelectedCells
      // 
      this.miPasteSelectedCells.Name = "miPasteSelectedCells";
      this.miPasteSelectedCells.ShortcutKeyDisplayString = "Ctrl+V";
      this.miPasteSelectedCells.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.V)));
      this.miPasteSelectedCells.Size = new System.Drawing.Size(173, 22);
      this.miPasteSelectedCells.Text = "%Einfügen";
      this.miPasteSelectedCells.Click += new System.EventHandler(this.miPasteSelectedCells_Click);
      // 
      // ToolStripMenuItem1
      // 
      this.ToolStripMenuItem1.Name = "ToolStripMenuItem1";
      this.ToolStripMenuItem1.Size = new System.Drawing.Size(170, 6);
      // 
      // miSetAbsence
      // 
      this.miSetAbsence.Name = "miSetAbsence";
      this.miSetAbsence.ShortcutKeyDisplayString = "Ctrl+Ins";
      this.miSetAbsence.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.Insert)));
      this.miSetAbsence.Size = new System.Drawing.Size(173, 22);
      this.miSetAbsence.Text = "%Setzen";
      this.miSetAbsence.Click += new System.EventHandler(this.miSetAbsence_Click);
      // 
      // miDeleteAbsence
      // 
      this.miDeleteAbsence.Name = "miDeleteAbsence";
      this.miDeleteAbsence.ShortcutKeyDisplayString = "Del";
      this.miDeleteAbsence.Size = new System.Drawing.Size(173, 22);
      this.miDeleteAbsence.Text = "%Löschen";
      this.miDeleteAbsence.Click += new System.EventHandler(this.miDeleteAbsence_Click);
      // 
      // SuperTooltip
      // 
      this.SuperTooltip.DefaultTooltipSettings = new DevComponents.DotNetBar.SuperTooltipInfo("", "", "", null, null, DevComponents.DotNetBar.eTooltipColor.Gray);
      this.SuperTooltip.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
      // 
      // TooltipDisplayDelay
      // 
      this.TooltipDisplayDelay.Tick += new System.EventHandler(this.TooltipDisplayDelay_Tick);
      // 
      // TooltipHideDelay
      // 
      this.TooltipHideDelay.Tick += new System.EventHandler(this.TooltipHideDelay_Tick);
      // 
      // pnlLblItems
      // 
      this.pnlLblItems.CanvasColor = System.Drawing.Color.Transparent;
      this.pnlLblItems.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
      this.pnlLblItems.Controls.Add(this.lblItemLicense);
      this.pnlLblItems.Controls.Add(this.lblItem);
      this.pnlLblItems.DisabledBackColor = System.Drawing.Color.Empty;
      this.pnlLblItems.Dock = System.Windows.Forms.DockStyle.Top;
      this.pnlLblItems.Location = new System.Drawing.Point(0, 0);
      this.pnlLblItems.Name = "pnlLblItems";
      this.pnlLblItems.Size = new System.Drawing.Size(904, 36);
      this.pnlLblItems.Style.Alignment = System.Drawing.StringAlignment.Center;
      this.pnlLblItems.Style.BackColor1.Color = System.Drawing.SystemColors.Control;
      this.pnlLblItems.Style.BackColor2.Color = System.Drawing.SystemColors.Control;
      this.pnlLblItems.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
      this.pnlLblItems.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
      this.pnlLblItems.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
      this.pnlLblItems.Style.GradientAngle = 90;
      this.pnlLblItems.TabIndex = 62;
      // 
      // lblItemLicense
      // 
      this.lblItemLicense.BackColor = System.Drawing.Color.Transparent;
      this.lblItemLicense.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      this.lblItemLicense.Dock = System.Windows.Forms.DockStyle.Right;
      this.lblItemLicense.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblItemLicense.ForeColor = System.Drawing.Color.Red;
      this.lblItemLicense.Image = global::RenvaTix.Properties.Resources.Application48;
      this.lblItemLicense.ImageTextSpacing = 5;
      this.lblItemLicense.Location = new System.Drawing.Point(460, 0);
      this.lblItemLicense.Margin = new System.Windows.Forms.Padding(2);
      this.lblItemLicense.Name = "lblItemLicense";
      this.lblItemLicense.Size = new System.Drawing.Size(444, 36);
      this.lblItemLicense.TabIndex = 25;
      this.lblItemLicense.Text = "%License";
      this.lblItemLicense.Visible = false;
      this.lblItemLicense.WordWrap = true;
      // 
      // FrmResourcesGrid
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
      this.BackColor = System.Drawing.SystemColors.Control;
      this.CancelButton = this.btnClose;
      this.ClientSize = new System.Drawing.Size(904, 421);
      this.Controls.Add(this.pnlOuterSupergrid);
      this.Controls.Add(this.PanelEx2);
      this.Controls.Add(this.pnlFooter);
      this.Controls.Add(this.pnlLblItems);
      this.Cursor = System.Windows.Forms.Cursors.Default;
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(920, 460);
      this.Name = "FrmResourcesGrid";
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "frmResourcesGrid";
      this.ResizeEnd += new System.EventHandler(this.frmResourcesGrid_ResizeEnd);
      this.Resize += new System.EventHandler(this.frmResourcesGrid_Resize);
      this.Shown += new System.EventHandler(this.frmResourcesGrid_Shown);
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmResourcesGrid_FormClosing);
      this.pnlFooter.ResumeLayout(false);
      this.pnlFooter.PerformLayout();
      this.PanelEx2.ResumeLayout(false);
      this.PanelEx5.ResumeLayout(false);
      this.PanelEx4.ResumeLayout(false);
      this.PanelEx3.ResumeLayout(false);
      this.pnlOuterSupergrid.ResumeLayout(false);
      this.pnlSupergrid.ResumeLayout(false);
      this.SgCmStrip.ResumeLayout(false);
      this.pnlLblItems.ResumeLayout(false);
      this.ResumeLayout(false);
    }

    #endregion

    internal DevComponents.DotNetBar.PanelEx pnlFooter;
    internal DevComponents.DotNetBar.ButtonX btnClose;
    internal DevComponents.DotNetBar.LabelX lblItem;
    internal DevComponents.DotNetBar.PanelEx PanelEx2;
    internal DevComponents.DotNetBar.LabelX lblAbsenceReason;
    internal DevComponents.DotNetBar.LabelX lblHours;
    internal DevComponents.DotNetBar.Controls.ComboBoxEx cboDuration;
    internal DevComponents.Editors.ComboItem ComboItem1;
    internal DevComponents.Editors.ComboItem ComboItem2;
    internal DevComponents.Editors.ComboItem ComboItem3;
    internal DevComponents.Editors.ComboItem ComboItem4;
    internal DevComponents.Editors.ComboItem ComboItem5;
    internal DevComponents.Editors.ComboItem ComboItem6;
    internal DevComponents.Editors.ComboItem ComboItem7;
    internal DevComponents.Editors.ComboItem ComboItem8;
    internal DevComponents.Editors.ComboItem ComboItem9;
    internal DevComponents.Editors.ComboItem ComboItem10;
    internal DevComponents.Editors.ComboItem ComboItem11;
    internal DevComponents.Editors.ComboItem ComboItem12;
    internal DevComponents.Editors.ComboItem ComboItem13;
    internal DevComponents.Editors.ComboItem ComboItem14;
    internal DevComponents.Editors.ComboItem ComboItem15;
    internal DevComponents.Editors.ComboItem ComboItem16;
    internal DevComponents.DotNetBar.Controls.ComboBoxEx cboAbsenceReasons;
    internal DevComponents.DotNetBar.ButtonX btnDeleteAbsence;
    internal DevComponents.DotNetBar.ButtonX btnSetAbsence;
    internal DevComponents.DotNetBar.PanelEx pnlOuterSupergrid;
    internal DevComponents.DotNetBar.SuperGrid.SuperGridControl SuperGrid;
    internal DevComponents.DotNetBar.LabelX lblSpacer;
    internal DevComponents.DotNetBar.Controls.ComboBoxEx cboStartingYear;
    internal DevComponents.DotNetBar.LabelX lblStartingYear;
    internal DevComponents.DotNetBar.ButtonX btnClearAll;
    internal DevComponents.DotNetBar.LabelX lblSpacer1;
    internal DevComponents.DotNetBar.PanelEx PanelEx3;
    internal DevComponents.DotNetBar.PanelEx PanelEx4;
    internal DevComponents.DotNetBar.PanelEx PanelEx5;
    internal DevComponents.DotNetBar.ButtonX btnEditAbsenceReasons;
    internal DevComponents.DotNetBar.ButtonX btnToday;
    internal DevComponents.DotNetBar.LabelX lblSpacer3;
    internal DevComponents.DotNetBar.PanelEx pnlSupergrid;
    internal DevComponents.DotNetBar.LabelX lblSpacer5;
    internal DevComponents.DotNetBar.LabelX lblSpacer4;
    internal DevComponents.DotNetBar.SuperTooltip SuperTooltip;
    internal System.Windows.Forms.Timer TooltipDisplayDelay;
    internal System.Windows.Forms.Timer TooltipHideDelay;
    internal DevComponents.DotNetBar.PanelEx pnlLblItems;
    internal DevComponents.DotNetBar.LabelX lblItemLicense;
    internal System.Windows.Forms.ContextMenuStrip SgCmStrip;
    internal System.Windows.Forms.ToolStripMenuItem miCopySelectedCells;
    internal System.Windows.Forms.ToolStripMenuItem miPasteSelectedCells;
    internal System.Windows.Forms.ToolStripMenuItem miSetAbsence;
    internal System.Windows.Forms.ToolStripMenuItem miDeleteAbsence;
    internal System.Windows.Forms.ToolStripSeparator ToolStripMenuItem1;
    internal System.Windows.Forms.CheckBox chkPasteIntoEmptyCells;
    internal System.Windows.Forms.CheckBox chkCopyLockedCells;
    internal System.Windows.Forms.CheckBox chkCopyByWeekdays;
    internal DevComponents.Editors.ComboItem ComboItem17;
    internal DevComponents.Editors.ComboItem ComboItem18;
    internal DevComponents.Editors.ComboItem ComboItem19;
    internal DevComponents.Editors.ComboItem ComboItem20;
    internal DevComponents.Editors.ComboItem ComboItem21;
    internal DevComponents.Editors.ComboItem ComboItem22;
    internal DevComponents.Editors.ComboItem ComboItem23;
    internal DevComponents.Editors.ComboItem ComboItem24;
  }
}
