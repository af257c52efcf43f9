namespace RenvaTix.GUI.ModalForms
{
    partial class frmUsergroupCUDialog : global::System.Windows.Forms.Form
    {
        //Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
        [global::System.Diagnostics.DebuggerNonUserCode()]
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

        // Wird vom Windows Form-Designer benötigt.
        private System.ComponentModel.IContainer components;

        // Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
        // Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
        // Das Bearbeiten mit dem Code-Editor ist nicht möglich.
        [global::System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            global::System.ComponentModel.ComponentResourceManager resources = new global::System.ComponentModel.ComponentResourceManager(typeof(frmUsergroupCUDialog));
            this.PanelEx1 = new global::DevComponents.DotNetBar.PanelEx();
            this.btnOK = new global::DevComponents.DotNetBar.ButtonX();
            this.btnCancel = new global::DevComponents.DotNetBar.ButtonX();
            this.PanelEx2 = new global::DevComponents.DotNetBar.PanelEx();
            this.txtName = new global::DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblName = new global::DevComponents.DotNetBar.LabelX();
            this.PanelEx3 = new global::DevComponents.DotNetBar.PanelEx();
            this.txtDescription = new global::DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblDescription = new global::DevComponents.DotNetBar.LabelX();
            this.PanelEx4 = new global::DevComponents.DotNetBar.PanelEx();
            this.btnAdd2Group = new global::DevComponents.DotNetBar.ButtonX();
            this.btnRemoveFromGroup = new global::DevComponents.DotNetBar.ButtonX();
            this.gpUsergroupUsers = new global::DevComponents.DotNetBar.Controls.GroupPanel();
            this.lbUsersInGroup = new global::DevComponents.DotNetBar.ListBoxAdv();
            this.gpUsers = new global::DevComponents.DotNetBar.Controls.GroupPanel();
            this.lbUsers = new global::DevComponents.DotNetBar.ListBoxAdv();
            this.lblItem = new global::DevComponents.DotNetBar.LabelX();
            this.PanelEx1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.PanelEx3.SuspendLayout();
            this.PanelEx4.SuspendLayout();
            this.gpUsergroupUsers.SuspendLayout();
            this.gpUsers.SuspendLayout();
            this.SuspendLayout();
            // 
            // PanelEx1
            // 
            this.PanelEx1.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnOK);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.PanelEx1.Dock = global::System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new global::System.Drawing.Point(0, 417);
            this.PanelEx1.Margin = new global::System.Windows.Forms.Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new global::System.Drawing.Size(396, 33);
            this.PanelEx1.Style.Alignment = global::System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = global::DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 12;
            // 
            // btnOK
            // 
            this.btnOK.AccessibleRole = global::System.Windows.Forms.AccessibleRole.PushButton;
            this.btnOK.ColorTable = global::DevComponents.DotNetBar.eButtonColor.Magenta;
            this.btnOK.DialogResult = global::System.Windows.Forms.DialogResult.OK;
            this.btnOK.Dock = global::System.Windows.Forms.DockStyle.Right;
            this.btnOK.Location = new global::System.Drawing.Point(246, 0);
            this.btnOK.Margin = new global::System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new global::System.Drawing.Size(75, 33);
            this.btnOK.Style = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "%Erstellen";
            this.btnOK.Click += new global::System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = global::System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.ColorTable = global::DevComponents.DotNetBar.eButtonColor.Magenta;
            this.btnCancel.DialogResult = global::System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = global::System.Windows.Forms.DockStyle.Right;
            this.btnCancel.Location = new global::System.Drawing.Point(321, 0);
            this.btnCancel.Margin = new global::System.Windows.Forms.Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new global::System.Drawing.Size(75, 33);
            this.btnCancel.Style = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "%Abbrechen";
            // 
            // PanelEx2
            // 
            this.PanelEx2.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.txtName);
            this.PanelEx2.Controls.Add(this.lblName);
            this.PanelEx2.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.PanelEx2.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.PanelEx2.Location = new global::System.Drawing.Point(0, 36);
            this.PanelEx2.Margin = new global::System.Windows.Forms.Padding(2);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new global::System.Windows.Forms.Padding(4);
            this.PanelEx2.Size = new global::System.Drawing.Size(396, 45);
            this.PanelEx2.Style.Alignment = global::System.Drawing.StringAlignment.Center;
            this.PanelEx2.Style.BackColor1.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx2.Style.BorderColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx2.Style.ForeColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx2.Style.GradientAngle = 90;
            this.PanelEx2.TabIndex = 16;
            // 
            // txtName
            // 
            this.txtName.BackColor = global::System.Drawing.Color.White;
            this.txtName.Border.Class = "TextBoxBorder";
            this.txtName.Border.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.txtName.DisabledBackColor = global::System.Drawing.Color.White;
            this.txtName.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.txtName.ForeColor = global::System.Drawing.Color.Black;
            this.txtName.Location = new global::System.Drawing.Point(4, 22);
            this.txtName.Margin = new global::System.Windows.Forms.Padding(2);
            this.txtName.Name = "txtName";
            this.txtName.PreventEnterBeep = true;
            this.txtName.Size = new global::System.Drawing.Size(388, 20);
            this.txtName.TabIndex = 0;
            this.txtName.TextChanged += new global::System.EventHandler(this.txtName_TextChanged);
            // 
            // lblName
            // 
            this.lblName.BackgroundStyle.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.lblName.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.lblName.Location = new global::System.Drawing.Point(4, 4);
            this.lblName.Margin = new global::System.Windows.Forms.Padding(2);
            this.lblName.Name = "lblName";
            this.lblName.Size = new global::System.Drawing.Size(388, 18);
            this.lblName.TabIndex = 0;
            this.lblName.Text = "%Name:";
            // 
            // PanelEx3
            // 
            this.PanelEx3.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.PanelEx3.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx3.Controls.Add(this.txtDescription);
            this.PanelEx3.Controls.Add(this.lblDescription);
            this.PanelEx3.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.PanelEx3.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.PanelEx3.Location = new global::System.Drawing.Point(0, 81);
            this.PanelEx3.Margin = new global::System.Windows.Forms.Padding(2);
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new global::System.Windows.Forms.Padding(4);
            this.PanelEx3.Size = new global::System.Drawing.Size(396, 75);
            this.PanelEx3.Style.Alignment = global::System.Drawing.StringAlignment.Center;
            this.PanelEx3.Style.BackColor1.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx3.Style.BorderColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx3.Style.ForeColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx3.Style.GradientAngle = 90;
            this.PanelEx3.TabIndex = 20;
            // 
            // txtDescription
            // 
            this.txtDescription.BackColor = global::System.Drawing.Color.White;
            this.txtDescription.Border.Class = "TextBoxBorder";
            this.txtDescription.Border.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.txtDescription.DisabledBackColor = global::System.Drawing.Color.White;
            this.txtDescription.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.txtDescription.ForeColor = global::System.Drawing.Color.Black;
            this.txtDescription.Location = new global::System.Drawing.Point(4, 22);
            this.txtDescription.Margin = new global::System.Windows.Forms.Padding(2);
            this.txtDescription.Multiline = true;
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.PreventEnterBeep = true;
            this.txtDescription.ScrollBars = global::System.Windows.Forms.ScrollBars.Vertical;
            this.txtDescription.Size = new global::System.Drawing.Size(388, 49);
            this.txtDescription.TabIndex = 1;
            this.txtDescription.TextChanged += new global::System.EventHandler(this.txtDescription_TextChanged);
            // 
            // lblDescription
            // 
            this.lblDescription.BackgroundStyle.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.lblDescription.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.lblDescription.Location = new global::System.Drawing.Point(4, 4);
            this.lblDescription.Margin = new global::System.Windows.Forms.Padding(2);
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new global::System.Drawing.Size(388, 18);
            this.lblDescription.TabIndex = 0;
            this.lblDescription.Text = "%Beschreibung:";
            this.lblDescription.TextLineAlignment = global::System.Drawing.StringAlignment.Near;
            // 
            // PanelEx4
            // 
            this.PanelEx4.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.PanelEx4.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx4.Controls.Add(this.btnAdd2Group);
            this.PanelEx4.Controls.Add(this.btnRemoveFromGroup);
            this.PanelEx4.Controls.Add(this.gpUsergroupUsers);
            this.PanelEx4.Controls.Add(this.gpUsers);
            this.PanelEx4.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.PanelEx4.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.PanelEx4.Location = new global::System.Drawing.Point(0, 156);
            this.PanelEx4.Name = "PanelEx4";
            this.PanelEx4.Padding = new global::System.Windows.Forms.Padding(4, 0, 4, 0);
            this.PanelEx4.Size = new global::System.Drawing.Size(396, 261);
            this.PanelEx4.Style.Alignment = global::System.Drawing.StringAlignment.Center;
            this.PanelEx4.Style.BackColor1.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx4.Style.Border = global::DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx4.Style.BorderColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx4.Style.ForeColor.ColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx4.Style.GradientAngle = 90;
            this.PanelEx4.TabIndex = 30;
            // 
            // btnAdd2Group
            // 
            this.btnAdd2Group.AccessibleRole = global::System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAdd2Group.ColorTable = global::DevComponents.DotNetBar.eButtonColor.Magenta;
            this.btnAdd2Group.Enabled = false;
            this.btnAdd2Group.Image = ((global::System.Drawing.Image)(resources.GetObject("btnAdd2Group.Image")));
            this.btnAdd2Group.Location = new global::System.Drawing.Point(181, 93);
            this.btnAdd2Group.Margin = new global::System.Windows.Forms.Padding(2);
            this.btnAdd2Group.Name = "btnAdd2Group";
            this.btnAdd2Group.Size = new global::System.Drawing.Size(36, 29);
            this.btnAdd2Group.Style = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAdd2Group.TabIndex = 3;
            this.btnAdd2Group.Click += new global::System.EventHandler(this.btnAdd2Group_Click);
            // 
            // btnRemoveFromGroup
            // 
            this.btnRemoveFromGroup.AccessibleRole = global::System.Windows.Forms.AccessibleRole.PushButton;
            this.btnRemoveFromGroup.ColorTable = global::DevComponents.DotNetBar.eButtonColor.Magenta;
            this.btnRemoveFromGroup.Enabled = false;
            this.btnRemoveFromGroup.Image = ((global::System.Drawing.Image)(resources.GetObject("btnRemoveFromGroup.Image")));
            this.btnRemoveFromGroup.Location = new global::System.Drawing.Point(181, 140);
            this.btnRemoveFromGroup.Margin = new global::System.Windows.Forms.Padding(2);
            this.btnRemoveFromGroup.Name = "btnRemoveFromGroup";
            this.btnRemoveFromGroup.Size = new global::System.Drawing.Size(36, 29);
            this.btnRemoveFromGroup.Style = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnRemoveFromGroup.TabIndex = 5;
            this.btnRemoveFromGroup.Click += new global::System.EventHandler(this.btnRemoveFromGroup_Click);
            // 
            // gpUsergroupUsers
            // 
            this.gpUsergroupUsers.BackColor = global::System.Drawing.Color.FromArgb(255, 255, 255);
            this.gpUsergroupUsers.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.gpUsergroupUsers.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.gpUsergroupUsers.Controls.Add(this.lbUsersInGroup);
            this.gpUsergroupUsers.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.gpUsergroupUsers.Location = new global::System.Drawing.Point(228, 5);
            this.gpUsergroupUsers.Name = "gpUsergroupUsers";
            this.gpUsergroupUsers.Size = new global::System.Drawing.Size(163, 251);
            this.gpUsergroupUsers.Style.BackColor2SchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.gpUsergroupUsers.Style.BackColorGradientAngle = 90;
            this.gpUsergroupUsers.Style.BackColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.gpUsergroupUsers.Style.BorderBottom = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsergroupUsers.Style.BorderBottomWidth = 1;
            this.gpUsergroupUsers.Style.BorderColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.gpUsergroupUsers.Style.BorderLeft = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsergroupUsers.Style.BorderLeftWidth = 1;
            this.gpUsergroupUsers.Style.BorderRight = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsergroupUsers.Style.BorderRightWidth = 1;
            this.gpUsergroupUsers.Style.BorderTop = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsergroupUsers.Style.BorderTopWidth = 1;
            this.gpUsergroupUsers.Style.CornerDiameter = 4;
            this.gpUsergroupUsers.Style.CornerType = global::DevComponents.DotNetBar.eCornerType.Rounded;
            this.gpUsergroupUsers.Style.TextAlignment = global::DevComponents.DotNetBar.eStyleTextAlignment.Center;
            this.gpUsergroupUsers.Style.TextColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.gpUsergroupUsers.Style.TextLineAlignment = global::DevComponents.DotNetBar.eStyleTextAlignment.Near;
            this.gpUsergroupUsers.StyleMouseDown.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.gpUsergroupUsers.StyleMouseOver.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.gpUsergroupUsers.TabIndex = 99;
            this.gpUsergroupUsers.Text = "GroupPanel2";
            // 
            // lbUsersInGroup
            // 
            this.lbUsersInGroup.AutoScroll = true;
            this.lbUsersInGroup.BackgroundStyle.Class = "ListBoxAdv";
            this.lbUsersInGroup.BackgroundStyle.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.lbUsersInGroup.CheckStateMember = null;
            this.lbUsersInGroup.ContainerControlProcessDialogKey = true;
            this.lbUsersInGroup.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.lbUsersInGroup.DragDropSupport = true;
            this.lbUsersInGroup.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.lbUsersInGroup.Location = new global::System.Drawing.Point(0, 0);
            this.lbUsersInGroup.Name = "lbUsersInGroup";
            this.lbUsersInGroup.SelectionMode = global::DevComponents.DotNetBar.eSelectionMode.MultiExtended;
            this.lbUsersInGroup.Size = new global::System.Drawing.Size(157, 230);
            this.lbUsersInGroup.TabIndex = 4;
            this.lbUsersInGroup.Text = "ListBoxAdv2";
            this.lbUsersInGroup.ItemDoubleClick += new global::System.Windows.Forms.MouseEventHandler(this.lbUsersInGroup_ItemDoubleClick);
            this.lbUsersInGroup.MouseDown += new global::System.Windows.Forms.MouseEventHandler(this.lbUsersInGroup_MouseDown);
            this.lbUsersInGroup.MouseUp += new global::System.Windows.Forms.MouseEventHandler(this.lbUsersInGroup_MouseUp);
            // 
            // gpUsers
            // 
            this.gpUsers.BackColor = global::System.Drawing.Color.FromArgb(255, 255, 255);
            this.gpUsers.CanvasColor = global::System.Drawing.SystemColors.Control;
            this.gpUsers.ColorSchemeStyle = global::DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.gpUsers.Controls.Add(this.lbUsers);
            this.gpUsers.DisabledBackColor = global::System.Drawing.Color.Empty;
            this.gpUsers.Location = new global::System.Drawing.Point(5, 5);
            this.gpUsers.Name = "gpUsers";
            this.gpUsers.Size = new global::System.Drawing.Size(163, 251);
            this.gpUsers.Style.BackColor2SchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.gpUsers.Style.BackColorGradientAngle = 90;
            this.gpUsers.Style.BackColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.gpUsers.Style.BorderBottom = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsers.Style.BorderBottomWidth = 1;
            this.gpUsers.Style.BorderColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.gpUsers.Style.BorderLeft = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsers.Style.BorderLeftWidth = 1;
            this.gpUsers.Style.BorderRight = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsers.Style.BorderRightWidth = 1;
            this.gpUsers.Style.BorderTop = global::DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpUsers.Style.BorderTopWidth = 1;
            this.gpUsers.Style.CornerDiameter = 4;
            this.gpUsers.Style.CornerType = global::DevComponents.DotNetBar.eCornerType.Rounded;
            this.gpUsers.Style.TextAlignment = global::DevComponents.DotNetBar.eStyleTextAlignment.Center;
            this.gpUsers.Style.TextColorSchemePart = global::DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.gpUsers.Style.TextLineAlignment = global::DevComponents.DotNetBar.eStyleTextAlignment.Near;
            this.gpUsers.StyleMouseDown.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.gpUsers.StyleMouseOver.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.gpUsers.TabIndex = 98;
            this.gpUsers.Text = "GroupPanel1";
            // 
            // lbUsers
            // 
            this.lbUsers.AutoScroll = true;
            this.lbUsers.BackgroundStyle.Class = "ListBoxAdv";
            this.lbUsers.BackgroundStyle.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.lbUsers.CheckStateMember = null;
            this.lbUsers.ContainerControlProcessDialogKey = true;
            this.lbUsers.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.lbUsers.DragDropSupport = true;
            this.lbUsers.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.lbUsers.Location = new global::System.Drawing.Point(0, 0);
            this.lbUsers.Name = "lbUsers";
            this.lbUsers.SelectionMode = global::DevComponents.DotNetBar.eSelectionMode.MultiExtended;
            this.lbUsers.Size = new global::System.Drawing.Size(157, 230);
            this.lbUsers.Style = global::DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.lbUsers.TabIndex = 2;
            this.lbUsers.Text = "ListBoxAdv1";
            this.lbUsers.ItemDoubleClick += new global::System.Windows.Forms.MouseEventHandler(this.lbUsers_ItemdDoubleClick);
            this.lbUsers.MouseDown += new global::System.Windows.Forms.MouseEventHandler(this.lbUsers_MouseDown);
            this.lbUsers.MouseUp += new global::System.Windows.Forms.MouseEventHandler(this.lbUsers_MouseUp);
            // 
            // lblItem
            // 
            this.lblItem.BackgroundStyle.CornerType = global::DevComponents.DotNetBar.eCornerType.Square;
            this.lblItem.Dock = global::System.Windows.Forms.DockStyle.Top;
            this.lblItem.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 11.25F, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblItem.Image = global::RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new global::System.Drawing.Point(0, 0);
            this.lblItem.Margin = new global::System.Windows.Forms.Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new global::System.Drawing.Size(396, 36);
            this.lblItem.TabIndex = 47;
            this.lblItem.Text = "%Benutzergruppe erstellen/bearbeiten";
            // 
            // frmUsergroupCUDialog
            // 
            this.AutoScaleDimensions = new global::System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Dpi;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new global::System.Drawing.Size(396, 450);
            this.Controls.Add(this.PanelEx4);
            this.Controls.Add(this.PanelEx3);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.FormBorderStyle = global::System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new global::System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmUsergroupCUDialog";
            this.StartPosition = global::System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmUsergroupCUDialog";
            this.FormClosing += new global::System.Windows.Forms.FormClosingEventHandler(this.frmUsergroupCUDialog_FormClosing);
            this.Shown += new global::System.EventHandler(this.frmUsergroupCUDialog_Shown);
            this.PanelEx1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.PanelEx3.ResumeLayout(false);
            this.PanelEx4.ResumeLayout(false);
            this.gpUsergroupUsers.ResumeLayout(false);
            this.gpUsers.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        internal global::DevComponents.DotNetBar.PanelEx PanelEx1;
        internal global::DevComponents.DotNetBar.ButtonX btnOK;
        internal global::DevComponents.DotNetBar.ButtonX btnCancel;
        internal global::DevComponents.DotNetBar.PanelEx PanelEx2;
        internal global::DevComponents.DotNetBar.Controls.TextBoxX txtName;
        internal global::DevComponents.DotNetBar.LabelX lblName;
        internal global::DevComponents.DotNetBar.PanelEx PanelEx3;
        internal global::DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
        internal global::DevComponents.DotNetBar.LabelX lblDescription;
        internal global::DevComponents.DotNetBar.PanelEx PanelEx4;
        internal global::DevComponents.DotNetBar.Controls.GroupPanel gpUsers;
        internal global::DevComponents.DotNetBar.ListBoxAdv lbUsers;
        internal global::DevComponents.DotNetBar.Controls.GroupPanel gpUsergroupUsers;
        internal global::DevComponents.DotNetBar.ListBoxAdv lbUsersInGroup;
        internal global::DevComponents.DotNetBar.ButtonX btnAdd2Group;
        internal global::DevComponents.DotNetBar.ButtonX btnRemoveFromGroup;
        internal global::DevComponents.DotNetBar.LabelX lblItem;
    }
}
