using System.Windows.Forms;



namespace RenvaTix.GUI.ModalForms
{
    partial class frmProxyCredentials
    {
            #region Windows-Formular-Designer generierter Code

            /// <summary>
            /// Erforderliche Designervariable.
            /// </summary>
            private System.ComponentModel.IContainer components = null;

            /// <summary>
            /// Die verwendeten Ressourcen bereinigen.
            /// </summary>
            /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
            protected override void Dispose(bool disposing)
            {
              if (disposing && (components != null))
              {
                  components.Dispose();
              }
              base.Dispose(disposing);
            }

            /// <summary>
            /// Erforderliche Methode für die Designerunterstützung.
            /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
            /// </summary>
            private void InitializeComponent()
            {
                  this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
                  this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
                  this.chkSaveCredentials = new DevComponents.DotNetBar.Controls.CheckBoxX();
                  this.btnTest = new DevComponents.DotNetBar.ButtonX();
                  this.btnOK = new DevComponents.DotNetBar.ButtonX();
                  this.btnCancel = new DevComponents.DotNetBar.ButtonX();
                  this.lblItem = new DevComponents.DotNetBar.LabelX();
                  this.gbUserData = new DevComponents.DotNetBar.Controls.GroupPanel();
                  this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
                  this.txtProxyPW = new DevComponents.DotNetBar.Controls.TextBoxX();
                  this.lblPassword = new DevComponents.DotNetBar.LabelX();
                  this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
                  this.txtProxyUser = new DevComponents.DotNetBar.Controls.TextBoxX();
                  this.lblUsername = new DevComponents.DotNetBar.LabelX();
                  this.txtResultMsg = new DevComponents.DotNetBar.Controls.TextBoxX();
                  this.gbAuthSchemata = new DevComponents.DotNetBar.Controls.GroupPanel();
                  this.chkUseAuth = new DevComponents.DotNetBar.Controls.CheckBoxX();
                  this.rbAuthTypeNegotiate = new System.Windows.Forms.RadioButton();
                  this.rbAuthTypeKerberos = new System.Windows.Forms.RadioButton();
                  this.rbAuthTypeNTLM = new System.Windows.Forms.RadioButton();
                  this.rbAuthTypeDigest = new System.Windows.Forms.RadioButton();
                  this.rbAuthTypeBasic = new System.Windows.Forms.RadioButton();
                  this.PanelEx4 = new DevComponents.DotNetBar.PanelEx();
                  this.PanelEx1.SuspendLayout();
                  this.PanelEx5.SuspendLayout();
                  this.gbUserData.SuspendLayout();
                  this.PanelEx3.SuspendLayout();
                  this.PanelEx2.SuspendLayout();
                  this.gbAuthSchemata.SuspendLayout();
                  this.PanelEx4.SuspendLayout();
                  this.SuspendLayout();
                  // 
                  // PanelEx1
                  // 
                  this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
                  this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.PanelEx1.Controls.Add(this.PanelEx5);
                  this.PanelEx1.Controls.Add(this.btnTest);
                  this.PanelEx1.Controls.Add(this.btnOK);
                  this.PanelEx1.Controls.Add(this.btnCancel);
                  this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
                  this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
                  this.PanelEx1.Location = new System.Drawing.Point(0, 250);
                  this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
                  this.PanelEx1.Name = "PanelEx1";
                  this.PanelEx1.Size = new System.Drawing.Size(663, 33);
                  this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
                  this.PanelEx1.Style.BackColor1.Color = System.Drawing.Color.White;
                  this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.DotDash;
                  this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
                  this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.PanelEx1.Style.GradientAngle = 90;
                  this.PanelEx1.TabIndex = 4;
                  // 
                  // PanelEx5
                  // 
                  this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
                  this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.PanelEx5.Controls.Add(this.chkSaveCredentials);
                  this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
                  this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Left;
                  this.PanelEx5.Location = new System.Drawing.Point(75, 0);
                  this.PanelEx5.Name = "PanelEx5";
                  this.PanelEx5.Padding = new System.Windows.Forms.Padding(10, 0, 0, 0);
                  this.PanelEx5.Size = new System.Drawing.Size(199, 33);
                  this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
                  this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarLightBorder;
                  this.PanelEx5.Style.Border = DevComponents.DotNetBar.eBorderType.DotDash;
                  this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
                  this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.PanelEx5.Style.GradientAngle = 90;
                  this.PanelEx5.TabIndex = 5;
                  // 
                  // chkSaveCredentials
                  // 
                  // 
                  // 
                  // 
                  this.chkSaveCredentials.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.chkSaveCredentials.Checked = true;
                  this.chkSaveCredentials.CheckState = System.Windows.Forms.CheckState.Checked;
                  this.chkSaveCredentials.CheckValue = "Y";
                  this.chkSaveCredentials.Dock = System.Windows.Forms.DockStyle.Fill;
                  this.chkSaveCredentials.Enabled = false;
                  this.chkSaveCredentials.Location = new System.Drawing.Point(10, 0);
                  this.chkSaveCredentials.Name = "chkSaveCredentials";
                  this.chkSaveCredentials.Size = new System.Drawing.Size(189, 33);
                  this.chkSaveCredentials.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.chkSaveCredentials.TabIndex = 4;
                  this.chkSaveCredentials.Text = "%Zugangssdaten speichern";
                  // 
                  // btnTest
                  // 
                  this.btnTest.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
                  this.btnTest.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
                  this.btnTest.Dock = System.Windows.Forms.DockStyle.Left;
                  this.btnTest.Location = new System.Drawing.Point(0, 0);
                  this.btnTest.Margin = new System.Windows.Forms.Padding(2);
                  this.btnTest.Name = "btnTest";
                  this.btnTest.Size = new System.Drawing.Size(75, 33);
                  this.btnTest.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.btnTest.TabIndex = 3;
                  this.btnTest.Text = "%Test";
                  this.btnTest.Click += new System.EventHandler(this.btnTest_Click);
                  // 
                  // btnOK
                  // 
                  this.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
                  this.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
                  this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
                  this.btnOK.Dock = System.Windows.Forms.DockStyle.Right;
                  this.btnOK.Enabled = false;
                  this.btnOK.Location = new System.Drawing.Point(513, 0);
                  this.btnOK.Margin = new System.Windows.Forms.Padding(2);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(75, 33);
                  this.btnOK.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.btnOK.TabIndex = 1;
                  this.btnOK.Text = "%OK";
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
                  this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
                  this.btnCancel.Location = new System.Drawing.Point(588, 0);
                  this.btnCancel.Margin = new System.Windows.Forms.Padding(2);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(75, 33);
                  this.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.btnCancel.TabIndex = 2;
                  this.btnCancel.Text = "%Abbrechen";
                  // 
                  // lblItem
                  // 
                  this.lblItem.BackColor = System.Drawing.SystemColors.Control;
                  // 
                  // 
                  // 
                  this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.lblItem.Dock = System.Windows.Forms.DockStyle.Top;
                  this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.lblItem.ImageTextSpacing = 5;
                  this.lblItem.Location = new System.Drawing.Point(0, 0);
                  this.lblItem.Margin = new System.Windows.Forms.Padding(2);
                  this.lblItem.Name = "lblItem";
                  this.lblItem.Size = new System.Drawing.Size(663, 36);
                  this.lblItem.TabIndex = 22;
                  this.lblItem.Text = "Proxy-Server";
                  // 
                  // gbUserData
                  // 
                  this.gbUserData.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
                  this.gbUserData.CanvasColor = System.Drawing.SystemColors.Control;
                  this.gbUserData.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.VS2005;
                  this.gbUserData.Controls.Add(this.PanelEx3);
                  this.gbUserData.Controls.Add(this.PanelEx2);
                  this.gbUserData.DisabledBackColor = System.Drawing.Color.Empty;
                  this.gbUserData.Dock = System.Windows.Forms.DockStyle.Top;
                  this.gbUserData.Location = new System.Drawing.Point(0, 36);
                  this.gbUserData.Name = "gbUserData";
                  this.gbUserData.Padding = new System.Windows.Forms.Padding(15);
                  this.gbUserData.Size = new System.Drawing.Size(663, 109);
                  // 
                  // 
                  // 
                  this.gbUserData.Style.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
                  this.gbUserData.Style.BackColor2 = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
                  this.gbUserData.Style.BackColorGradientAngle = 90;
                  this.gbUserData.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbUserData.Style.BorderBottomWidth = 1;
                  this.gbUserData.Style.BorderColor = System.Drawing.SystemColors.ActiveBorder;
                  this.gbUserData.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbUserData.Style.BorderLeftWidth = 1;
                  this.gbUserData.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbUserData.Style.BorderRightWidth = 1;
                  this.gbUserData.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbUserData.Style.BorderTopWidth = 1;
                  this.gbUserData.Style.CornerDiameter = 4;
                  this.gbUserData.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
                  this.gbUserData.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
                  this.gbUserData.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.gbUserData.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
                  // 
                  // 
                  // 
                  this.gbUserData.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.gbUserData.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.gbUserData.TabIndex = 23;
                  this.gbUserData.Text = "%Anmeldeinformationen";
                  // 
                  // PanelEx3
                  // 
                  this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
                  this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.PanelEx3.Controls.Add(this.txtProxyPW);
                  this.PanelEx3.Controls.Add(this.lblPassword);
                  this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
                  this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top;
                  this.PanelEx3.Location = new System.Drawing.Point(15, 49);
                  this.PanelEx3.Name = "PanelEx3";
                  this.PanelEx3.Padding = new System.Windows.Forms.Padding(5);
                  this.PanelEx3.Size = new System.Drawing.Size(627, 32);
                  this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
                  this.PanelEx3.Style.BackColor1.Color = System.Drawing.Color.White;
                  this.PanelEx3.Style.BorderColor.Color = System.Drawing.SystemColors.ActiveBorder;
                  this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.PanelEx3.Style.GradientAngle = 90;
                  this.PanelEx3.TabIndex = 9;
                  // 
                  // txtProxyPW
                  // 
                  this.txtProxyPW.BackColor = System.Drawing.Color.White;
                  // 
                  // 
                  // 
                  this.txtProxyPW.Border.BorderColor = System.Drawing.SystemColors.ActiveBorder;
                  this.txtProxyPW.Border.Class = "TextBoxBorder";
                  this.txtProxyPW.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.txtProxyPW.DisabledBackColor = System.Drawing.Color.White;
                  this.txtProxyPW.Dock = System.Windows.Forms.DockStyle.Fill;
                  this.txtProxyPW.Font = new System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.txtProxyPW.ForeColor = System.Drawing.Color.Black;
                  this.txtProxyPW.Location = new System.Drawing.Point(109, 5);
                  this.txtProxyPW.Name = "txtProxyPW";
                  this.txtProxyPW.PasswordChar = '*';
                  this.txtProxyPW.PreventEnterBeep = true;
                  this.txtProxyPW.Size = new System.Drawing.Size(513, 22);
                  this.txtProxyPW.TabIndex = 3;
                  // 
                  // lblPassword
                  // 
                  // 
                  // 
                  // 
                  this.lblPassword.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.lblPassword.Dock = System.Windows.Forms.DockStyle.Left;
                  this.lblPassword.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.lblPassword.Location = new System.Drawing.Point(5, 5);
                  this.lblPassword.Name = "lblPassword";
                  this.lblPassword.Size = new System.Drawing.Size(104, 22);
                  this.lblPassword.TabIndex = 2;
                  this.lblPassword.Text = "%Passwort";
                  // 
                  // PanelEx2
                  // 
                  this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
                  this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.PanelEx2.Controls.Add(this.txtProxyUser);
                  this.PanelEx2.Controls.Add(this.lblUsername);
                  this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
                  this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
                  this.PanelEx2.Location = new System.Drawing.Point(15, 15);
                  this.PanelEx2.Name = "PanelEx2";
                  this.PanelEx2.Padding = new System.Windows.Forms.Padding(5);
                  this.PanelEx2.Size = new System.Drawing.Size(627, 34);
                  this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
                  this.PanelEx2.Style.BackColor1.Color = System.Drawing.Color.White;
                  this.PanelEx2.Style.BorderColor.Color = System.Drawing.SystemColors.ActiveBorder;
                  this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.PanelEx2.Style.GradientAngle = 90;
                  this.PanelEx2.TabIndex = 1;
                  // 
                  // txtProxyUser
                  // 
                  this.txtProxyUser.BackColor = System.Drawing.Color.White;
                  // 
                  // 
                  // 
                  this.txtProxyUser.Border.BorderColor = System.Drawing.SystemColors.ActiveBorder;
                  this.txtProxyUser.Border.Class = "TextBoxBorder";
                  this.txtProxyUser.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.txtProxyUser.DisabledBackColor = System.Drawing.Color.White;
                  this.txtProxyUser.Dock = System.Windows.Forms.DockStyle.Fill;
                  this.txtProxyUser.Font = new System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.txtProxyUser.ForeColor = System.Drawing.Color.Black;
                  this.txtProxyUser.Location = new System.Drawing.Point(109, 5);
                  this.txtProxyUser.Name = "txtProxyUser";
                  this.txtProxyUser.PreventEnterBeep = true;
                  this.txtProxyUser.Size = new System.Drawing.Size(513, 22);
                  this.txtProxyUser.TabIndex = 4;
                  // 
                  // lblUsername
                  // 
                  // 
                  // 
                  // 
                  this.lblUsername.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.lblUsername.Dock = System.Windows.Forms.DockStyle.Left;
                  this.lblUsername.ForeColor = System.Drawing.SystemColors.ControlText;
                  this.lblUsername.Location = new System.Drawing.Point(5, 5);
                  this.lblUsername.Name = "lblUsername";
                  this.lblUsername.Size = new System.Drawing.Size(104, 24);
                  this.lblUsername.TabIndex = 1;
                  this.lblUsername.Text = "%Benutzername";
                  // 
                  // txtResultMsg
                  // 
                  this.txtResultMsg.BackColor = System.Drawing.Color.White;
                  // 
                  // 
                  // 
                  this.txtResultMsg.Border.BorderColor = System.Drawing.Color.White;
                  this.txtResultMsg.Border.Class = "TextBoxBorder";
                  this.txtResultMsg.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.txtResultMsg.Border.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
                  this.txtResultMsg.DisabledBackColor = System.Drawing.Color.White;
                  this.txtResultMsg.Dock = System.Windows.Forms.DockStyle.Fill;
                  this.txtResultMsg.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.txtResultMsg.ForeColor = System.Drawing.Color.Red;
                  this.txtResultMsg.Location = new System.Drawing.Point(15, 2);
                  this.txtResultMsg.Multiline = true;
                  this.txtResultMsg.Name = "txtResultMsg";
                  this.txtResultMsg.PreventEnterBeep = true;
                  this.txtResultMsg.Size = new System.Drawing.Size(633, 101);
                  this.txtResultMsg.TabIndex = 16;
                  // 
                  // gbAuthSchemata
                  // 
                  this.gbAuthSchemata.BackColor = System.Drawing.Color.White;
                  this.gbAuthSchemata.CanvasColor = System.Drawing.SystemColors.Control;
                  this.gbAuthSchemata.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.VS2005;
                  this.gbAuthSchemata.Controls.Add(this.chkUseAuth);
                  this.gbAuthSchemata.Controls.Add(this.rbAuthTypeNegotiate);
                  this.gbAuthSchemata.Controls.Add(this.rbAuthTypeKerberos);
                  this.gbAuthSchemata.Controls.Add(this.rbAuthTypeNTLM);
                  this.gbAuthSchemata.Controls.Add(this.rbAuthTypeDigest);
                  this.gbAuthSchemata.Controls.Add(this.rbAuthTypeBasic);
                  this.gbAuthSchemata.DisabledBackColor = System.Drawing.Color.Empty;
                  this.gbAuthSchemata.Location = new System.Drawing.Point(5, 41);
                  this.gbAuthSchemata.Name = "gbAuthSchemata";
                  this.gbAuthSchemata.Padding = new System.Windows.Forms.Padding(15);
                  this.gbAuthSchemata.Size = new System.Drawing.Size(309, 79);
                  // 
                  // 
                  // 
                  this.gbAuthSchemata.Style.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
                  this.gbAuthSchemata.Style.BackColor2 = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
                  this.gbAuthSchemata.Style.BackColorGradientAngle = 90;
                  this.gbAuthSchemata.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbAuthSchemata.Style.BorderBottomWidth = 1;
                  this.gbAuthSchemata.Style.BorderColor = System.Drawing.SystemColors.ActiveBorder;
                  this.gbAuthSchemata.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbAuthSchemata.Style.BorderLeftWidth = 1;
                  this.gbAuthSchemata.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbAuthSchemata.Style.BorderRightWidth = 1;
                  this.gbAuthSchemata.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
                  this.gbAuthSchemata.Style.BorderTopWidth = 1;
                  this.gbAuthSchemata.Style.CornerDiameter = 4;
                  this.gbAuthSchemata.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
                  this.gbAuthSchemata.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
                  this.gbAuthSchemata.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.gbAuthSchemata.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
                  // 
                  // 
                  // 
                  this.gbAuthSchemata.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.gbAuthSchemata.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.gbAuthSchemata.TabIndex = 27;
                  this.gbAuthSchemata.Text = "Authetifizierungsschema";
                  // 
                  // chkUseAuth
                  // 
                  // 
                  // 
                  // 
                  this.chkUseAuth.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
                  this.chkUseAuth.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                  this.chkUseAuth.Location = new System.Drawing.Point(231, 38);
                  this.chkUseAuth.Name = "chkUseAuth";
                  this.chkUseAuth.Size = new System.Drawing.Size(85, 23);
                  this.chkUseAuth.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.chkUseAuth.TabIndex = 5;
                  this.chkUseAuth.Text = "verwenden";
                  // 
                  // rbAuthTypeNegotiate
                  // 
                  this.rbAuthTypeNegotiate.AutoSize = true;
                  this.rbAuthTypeNegotiate.BackColor = System.Drawing.Color.Transparent;
                  this.rbAuthTypeNegotiate.Enabled = false;
                  this.rbAuthTypeNegotiate.Location = new System.Drawing.Point(15, 29);
                  this.rbAuthTypeNegotiate.Name = "rbAuthTypeNegotiate";
                  this.rbAuthTypeNegotiate.Size = new System.Drawing.Size(71, 17);
                  this.rbAuthTypeNegotiate.TabIndex = 4;
                  this.rbAuthTypeNegotiate.Text = "Negotiate";
                  this.rbAuthTypeNegotiate.UseVisualStyleBackColor = false;
                  // 
                  // rbAuthTypeKerberos
                  // 
                  this.rbAuthTypeKerberos.AutoSize = true;
                  this.rbAuthTypeKerberos.BackColor = System.Drawing.Color.Transparent;
                  this.rbAuthTypeKerberos.Enabled = false;
                  this.rbAuthTypeKerberos.Location = new System.Drawing.Point(124, 29);
                  this.rbAuthTypeKerberos.Name = "rbAuthTypeKerberos";
                  this.rbAuthTypeKerberos.Size = new System.Drawing.Size(67, 17);
                  this.rbAuthTypeKerberos.TabIndex = 3;
                  this.rbAuthTypeKerberos.Text = "Kerberos";
                  this.rbAuthTypeKerberos.UseVisualStyleBackColor = false;
                  // 
                  // rbAuthTypeNTLM
                  // 
                  this.rbAuthTypeNTLM.AutoSize = true;
                  this.rbAuthTypeNTLM.BackColor = System.Drawing.Color.Transparent;
                  this.rbAuthTypeNTLM.Enabled = false;
                  this.rbAuthTypeNTLM.Location = new System.Drawing.Point(124, 6);
                  this.rbAuthTypeNTLM.Name = "rbAuthTypeNTLM";
                  this.rbAuthTypeNTLM.Size = new System.Drawing.Size(55, 17);
                  this.rbAuthTypeNTLM.TabIndex = 1;
                  this.rbAuthTypeNTLM.Text = "NTLM";
                  this.rbAuthTypeNTLM.UseVisualStyleBackColor = false;
                  // 
                  // rbAuthTypeDigest
                  // 
                  this.rbAuthTypeDigest.AutoSize = true;
                  this.rbAuthTypeDigest.BackColor = System.Drawing.Color.Transparent;
                  this.rbAuthTypeDigest.Enabled = false;
                  this.rbAuthTypeDigest.Location = new System.Drawing.Point(214, 6);
                  this.rbAuthTypeDigest.Name = "rbAuthTypeDigest";
                  this.rbAuthTypeDigest.Size = new System.Drawing.Size(55, 17);
                  this.rbAuthTypeDigest.TabIndex = 2;
                  this.rbAuthTypeDigest.Text = "Digest";
                  this.rbAuthTypeDigest.UseVisualStyleBackColor = false;
                  // 
                  // rbAuthTypeBasic
                  // 
                  this.rbAuthTypeBasic.AutoSize = true;
                  this.rbAuthTypeBasic.BackColor = System.Drawing.Color.Transparent;
                  this.rbAuthTypeBasic.Enabled = false;
                  this.rbAuthTypeBasic.Location = new System.Drawing.Point(15, 6);
                  this.rbAuthTypeBasic.Name = "rbAuthTypeBasic";
                  this.rbAuthTypeBasic.Size = new System.Drawing.Size(51, 17);
                  this.rbAuthTypeBasic.TabIndex = 0;
                  this.rbAuthTypeBasic.Text = "Basic";
                  this.rbAuthTypeBasic.UseVisualStyleBackColor = false;
                  // 
                  // PanelEx4
                  // 
                  this.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control;
                  this.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2003;
                  this.PanelEx4.Controls.Add(this.txtResultMsg);
                  this.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty;
                  this.PanelEx4.Dock = System.Windows.Forms.DockStyle.Fill;
                  this.PanelEx4.Location = new System.Drawing.Point(0, 145);
                  this.PanelEx4.Name = "PanelEx4";
                  this.PanelEx4.Padding = new System.Windows.Forms.Padding(15, 2, 15, 2);
                  this.PanelEx4.Size = new System.Drawing.Size(663, 105);
                  this.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center;
                  this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarLightBorder;
                  this.PanelEx4.Style.Border = DevComponents.DotNetBar.eBorderType.DotDash;
                  this.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
                  this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
                  this.PanelEx4.Style.GradientAngle = 90;
                  this.PanelEx4.TabIndex = 28;
                  this.PanelEx4.Text = "PanelEx4";
                  // 
                  // frmProxyCredentials
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
                  this.BackColor = System.Drawing.SystemColors.Control;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(663, 283);
                  this.Controls.Add(this.PanelEx4);
                  this.Controls.Add(this.PanelEx1);
                  this.Controls.Add(this.gbUserData);
                  this.Controls.Add(this.gbAuthSchemata);
                  this.Controls.Add(this.lblItem);
                  this.DoubleBuffered = true;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.MinimumSize = new System.Drawing.Size(679, 322);
                  this.Name = "frmProxyCredentials";
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "frmProxyCredentials";
                  this.TransparencyKey = System.Drawing.Color.Gray;
                  this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmProxyCredentials_FormClosing);
                  this.Shown += new System.EventHandler(this.frmProxyCredentials_Shown);
                  this.PanelEx1.ResumeLayout(false);
                  this.PanelEx5.ResumeLayout(false);
                  this.gbUserData.ResumeLayout(false);
                  this.PanelEx3.ResumeLayout(false);
                  this.PanelEx2.ResumeLayout(false);
                  this.gbAuthSchemata.ResumeLayout(false);
                  this.gbAuthSchemata.PerformLayout();
                  this.PanelEx4.ResumeLayout(false);
                  this.ResumeLayout(false);

            }

            #endregion

            internal DevComponents.DotNetBar.PanelEx PanelEx1;
            internal DevComponents.DotNetBar.ButtonX btnOK;
            internal DevComponents.DotNetBar.ButtonX btnCancel;
            internal DevComponents.DotNetBar.LabelX lblItem;
            internal DevComponents.DotNetBar.Controls.GroupPanel gbUserData;
            internal DevComponents.DotNetBar.PanelEx PanelEx2;
            internal DevComponents.DotNetBar.LabelX lblUsername;
            internal DevComponents.DotNetBar.PanelEx PanelEx3;
            internal DevComponents.DotNetBar.Controls.TextBoxX txtProxyPW;
            internal DevComponents.DotNetBar.LabelX lblPassword;
            internal DevComponents.DotNetBar.Controls.TextBoxX txtProxyUser;
            internal DevComponents.DotNetBar.Controls.GroupPanel gbAuthSchemata;
            internal System.Windows.Forms.RadioButton rbAuthTypeNegotiate;
            internal System.Windows.Forms.RadioButton rbAuthTypeKerberos;
            internal System.Windows.Forms.RadioButton rbAuthTypeNTLM;
            internal System.Windows.Forms.RadioButton rbAuthTypeDigest;
            internal System.Windows.Forms.RadioButton rbAuthTypeBasic;
            internal DevComponents.DotNetBar.Controls.TextBoxX txtResultMsg;
            internal DevComponents.DotNetBar.Controls.CheckBoxX chkUseAuth;
            internal DevComponents.DotNetBar.ButtonX btnTest;
            internal DevComponents.DotNetBar.PanelEx PanelEx4;
            internal DevComponents.DotNetBar.Controls.CheckBoxX chkSaveCredentials;
            internal DevComponents.DotNetBar.PanelEx PanelEx5;
    }
}
