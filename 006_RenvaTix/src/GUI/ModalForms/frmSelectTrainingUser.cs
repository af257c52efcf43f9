/*
 * Shows a modal dialog for picking a training participant from the comma-separated list in the
 * application license and hands the chosen name back to the caller. A caller may set Username and
 * Password before showing it, and Load copies them into the controls. Choosing a participant or
 * typing in the password box both call SetupAcceptButton. That method enables OK for any non-blank
 * name, except names starting with "T" in either case, which also need the password box to hold
 * one fixed code. On OK the name and password are stored, and the name is passed to the engine as
 * its current Windows user.
 */
using RenviVik;
using AMEngine;
using DevComponents.DotNetBar;
using System;
using System.Windows.Forms;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    public class frmSelectTrainingUser : Form
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpParticipant;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cbParticipants;
        internal PanelEx PanelEx2;
        internal LabelX LabelX1;
        internal PanelEx PanelEx3;
        internal LabelX lblNoPasswordNeeded;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtPassword;
        internal LabelX LabelX2;

        /// <summary>
        /// Disposes the designer container only when called from Dispose(); the base call sits in
        /// finally so the form is still released if that disposal throws.
        /// </summary>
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

        /// <summary>
        /// Builds the layout: a title label on top, a bottom bar with OK and Cancel, and a group
        /// holding the name row and the password row.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            PanelEx1 = new PanelEx();
            btnOK = new ButtonX();
            btnCancel = new ButtonX();
            lblItem = new LabelX();
            gpParticipant = new DevComponents.DotNetBar.Controls.GroupPanel();
            PanelEx3 = new PanelEx();
            lblNoPasswordNeeded = new LabelX();
            txtPassword = new DevComponents.DotNetBar.Controls.TextBoxX();
            LabelX2 = new LabelX();
            PanelEx2 = new PanelEx();
            cbParticipants = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            LabelX1 = new LabelX();
            PanelEx1.SuspendLayout();
            gpParticipant.SuspendLayout();
            PanelEx3.SuspendLayout();
            PanelEx2.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnOK);
            PanelEx1.Controls.Add(btnCancel);
            PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Location = new System.Drawing.Point(0, 159);
            PanelEx1.Margin = new Padding(2);
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(436, 33);
            PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            PanelEx1.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            PanelEx1.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            PanelEx1.Style.GradientAngle = 90;
            PanelEx1.TabIndex = 4;
            //
            // btnOK
            //
            btnOK.AccessibleRole = AccessibleRole.PushButton;
            btnOK.ColorTable = eButtonColor.OrangeWithBackground;
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Dock = DockStyle.Right;
            btnOK.Location = new System.Drawing.Point(286, 0);
            btnOK.Margin = new Padding(2);
            btnOK.Name = "btnOK";
            btnOK.Size = new System.Drawing.Size(75, 33);
            btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            btnOK.TabIndex = 1;
            btnOK.Text = "OK";
            btnOK.Click += new EventHandler(btnOK_Click);
            //
            // btnCancel
            //
            btnCancel.AccessibleRole = AccessibleRole.PushButton;
            btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Dock = DockStyle.Right;
            btnCancel.Location = new System.Drawing.Point(361, 0);
            btnCancel.Margin = new Padding(2);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 33);
            btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            btnCancel.TabIndex = 2;
            btnCancel.Text = "Abbrechen";
            //
            // lblItem
            //
            lblItem.BackgroundStyle.CornerType = eCornerType.Square;
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.Image = RenvaTix.Properties.Resources.Application24;
            lblItem.ImageTextSpacing = 5;
            lblItem.Location = new System.Drawing.Point(0, 0);
            lblItem.Margin = new Padding(2);
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(436, 36);
            lblItem.TabIndex = 22;
            lblItem.Text = "%Schulung";
            //
            // gpParticipant
            //
            gpParticipant.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
            gpParticipant.CanvasColor = System.Drawing.SystemColors.Control;
            gpParticipant.ColorSchemeStyle = eDotNetBarStyle.Office2007;
            gpParticipant.Controls.Add(PanelEx3);
            gpParticipant.Controls.Add(PanelEx2);
            gpParticipant.DisabledBackColor = System.Drawing.Color.Empty;
            gpParticipant.Dock = DockStyle.Fill;
            gpParticipant.Location = new System.Drawing.Point(0, 36);
            gpParticipant.Name = "gpParticipant";
            gpParticipant.Padding = new Padding(15);
            gpParticipant.Size = new System.Drawing.Size(436, 123);
            gpParticipant.Style.BackColor2SchemePart = eColorSchemePart.PanelBackground2;
            gpParticipant.Style.BackColorGradientAngle = 90;
            gpParticipant.Style.BackColorSchemePart = eColorSchemePart.PanelBackground;
            gpParticipant.Style.BorderBottom = eStyleBorderType.Solid;
            gpParticipant.Style.BorderBottomWidth = 1;
            gpParticipant.Style.BorderColorSchemePart = eColorSchemePart.PanelBorder;
            gpParticipant.Style.BorderLeft = eStyleBorderType.Solid;
            gpParticipant.Style.BorderLeftWidth = 1;
            gpParticipant.Style.BorderRight = eStyleBorderType.Solid;
            gpParticipant.Style.BorderRightWidth = 1;
            gpParticipant.Style.BorderTop = eStyleBorderType.Solid;
            gpParticipant.Style.BorderTopWidth = 1;
            gpParticipant.Style.CornerDiameter = 4;
            gpParticipant.Style.CornerType = eCornerType.Rounded;
            gpParticipant.Style.TextAlignment = eStyleTextAlignment.Center;
            gpParticipant.Style.TextColorSchemePart = eColorSchemePart.PanelText;
            gpParticipant.Style.TextLineAlignment = eStyleTextAlignment.Near;
            gpParticipant.StyleMouseDown.CornerType = eCornerType.Square;
            gpParticipant.StyleMouseOver.CornerType = eCornerType.Square;
            gpParticipant.TabIndex = 23;
            gpParticipant.Text = "Anmeldeinformationen";
            //
            // PanelEx3
            //
            PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx3.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx3.Controls.Add(lblNoPasswordNeeded);
            PanelEx3.Controls.Add(txtPassword);
            PanelEx3.Controls.Add(LabelX2);
            PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
            PanelEx3.Dock = DockStyle.Top;
            PanelEx3.Location = new System.Drawing.Point(15, 49);
            PanelEx3.Name = "PanelEx3";
            PanelEx3.Padding = new Padding(5);
            PanelEx3.Size = new System.Drawing.Size(400, 32);
            PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
            PanelEx3.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            PanelEx3.Style.Border = eBorderType.SingleLine;
            PanelEx3.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            PanelEx3.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            PanelEx3.Style.GradientAngle = 90;
            PanelEx3.TabIndex = 9;
            //
            // lblNoPasswordNeeded
            //
            lblNoPasswordNeeded.BackgroundStyle.CornerType = eCornerType.Square;
            lblNoPasswordNeeded.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, 0);
            lblNoPasswordNeeded.Location = new System.Drawing.Point(179, 5);
            lblNoPasswordNeeded.Name = "lblNoPasswordNeeded";
            lblNoPasswordNeeded.Size = new System.Drawing.Size(86, 22);
            lblNoPasswordNeeded.TabIndex = 4;
            lblNoPasswordNeeded.Text = "Keine Freischaltung notwendig!";
            //
            // txtPassword
            //
            txtPassword.BackColor = System.Drawing.Color.White;
            txtPassword.Border.Class = "TextBoxBorder";
            txtPassword.Border.CornerType = eCornerType.Square;
            txtPassword.DisabledBackColor = System.Drawing.Color.White;
            txtPassword.Font = new System.Drawing.Font("Arial", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            txtPassword.ForeColor = System.Drawing.Color.Black;
            txtPassword.Location = new System.Drawing.Point(89, 5);
            txtPassword.Name = "txtPassword";
            txtPassword.PasswordChar = '*';
            txtPassword.PreventEnterBeep = true;
            txtPassword.Size = new System.Drawing.Size(84, 22);
            txtPassword.TabIndex = 3;
            txtPassword.TextChanged += new EventHandler(txtPassword_TextChanged);
            //
            // LabelX2
            //
            LabelX2.BackgroundStyle.CornerType = eCornerType.Square;
            LabelX2.Dock = DockStyle.Left;
            LabelX2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            LabelX2.Location = new System.Drawing.Point(5, 5);
            LabelX2.Name = "LabelX2";
            LabelX2.Size = new System.Drawing.Size(84, 22);
            LabelX2.TabIndex = 2;
            LabelX2.Text = "Freischaltung:";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(cbParticipants);
            PanelEx2.Controls.Add(LabelX1);
            PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Location = new System.Drawing.Point(15, 15);
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(5);
            PanelEx2.Size = new System.Drawing.Size(400, 34);
            PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
            PanelEx2.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            PanelEx2.Style.Border = eBorderType.SingleLine;
            PanelEx2.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            PanelEx2.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            PanelEx2.Style.GradientAngle = 90;
            PanelEx2.TabIndex = 1;
            //
            // cbParticipants
            //
            cbParticipants.DisplayMember = "Text";
            cbParticipants.Dock = DockStyle.Fill;
            cbParticipants.DrawMode = DrawMode.OwnerDrawFixed;
            cbParticipants.DropDownStyle = ComboBoxStyle.DropDownList;
            cbParticipants.Font = new System.Drawing.Font("Arial", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            cbParticipants.ForeColor = System.Drawing.Color.Black;
            cbParticipants.FormattingEnabled = true;
            cbParticipants.ItemHeight = 17;
            cbParticipants.Location = new System.Drawing.Point(89, 5);
            cbParticipants.Name = "cbParticipants";
            cbParticipants.Size = new System.Drawing.Size(306, 23);
            cbParticipants.Style = eDotNetBarStyle.StyleManagerControlled;
            cbParticipants.TabIndex = 0;
            cbParticipants.SelectedValueChanged += new EventHandler(cbParticipants_SelectedValueChanged);
            //
            // LabelX1
            //
            LabelX1.BackgroundStyle.CornerType = eCornerType.Square;
            LabelX1.Dock = DockStyle.Left;
            LabelX1.Location = new System.Drawing.Point(5, 5);
            LabelX1.Name = "LabelX1";
            LabelX1.Size = new System.Drawing.Size(84, 24);
            LabelX1.TabIndex = 1;
            LabelX1.Text = "Name:";
            //
            // frmSelectTrainingUser
            //
            AcceptButton = btnOK;
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(436, 192);
            Controls.Add(gpParticipant);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(452, 231);
            Name = "frmSelectTrainingUser";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "frmSelectTrainigUser";
            Load += new EventHandler(frmSelectTrainigUser_Load);
            Shown += new EventHandler(frmSelectTrainigUser_Shown);
            PanelEx1.ResumeLayout(false);
            gpParticipant.ResumeLayout(false);
            PanelEx3.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }

        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Engine whose CurrentWinUser receives the chosen name on OK.
        /// </summary>
        private readonly Engine moAMEngine;
        public string _Username = "";
        /// <summary>
        /// Main form that every handler passes caught exceptions to.
        /// </summary>
        private readonly frmMain moFrmMain;

        public frmSelectTrainingUser(Engine poAMEngine, frmMain poFrmMain)
        {
            InitializeComponent();
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;

            SetupControl();
        }

        /// <summary>
        /// Replaces the designer captions with branded and localized text. Both txtPassword and
        /// lblNoPasswordNeeded are docked to fill the same panel, so whichever one is visible takes
        /// that space.
        /// </summary>
        private void SetupControl()
        {
            Logging.TraceEnterMethods(this);

            Text = $"{moAMEngine.AppHandler.BrandingSettings.ApplicationName} - {AppHandler.LanguageHandler.AllText.Labels.T_Training}";
            this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("user", PritaNex.IconHandler.ImageSizes.Size32x32);
            lblItem.Text = AppHandler.LanguageHandler.AllText.Labels.T_Training;
            gpParticipant.Text = AppHandler.LanguageHandler.AllText.Labels.T_TrainingParticipants;
            btnOK.Text = AppHandler.LanguageHandler.AllText.Labels.T_OK;
            btnCancel.Text = AppHandler.LanguageHandler.AllText.Labels.T_Cancel;
            txtPassword.Dock = System.Windows.Forms.DockStyle.Fill;
            lblNoPasswordNeeded.Dock = DockStyle.Fill;

            // Only the whole string is trimmed, not each entry, so "Anna, Tom" yields "Anna" and "
            // Tom"; the leading space keeps " Tom" from counting as a "T" name. An empty setting
            // yields one empty item.
            string[] taParticipants = AppHandler.ApplicationLicense.TrainingParticipants.Trim().Split(',');

            foreach (var tParticipant in taParticipants)
            {
                var loComboItem = new ComboBoxItem() { Text = tParticipant };

                cbParticipants.Items.Add(loComboItem);
            }

            Logging.TraceLeaveMethods(this);
        }

        private string _Password;

        public string Username
        {
            get => _Username;
            set => _Username = value;
        }

        public string Password
        {
            get => _Password;
            set => _Password = value;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // With an empty name the handler does nothing and the dialog stays open.
                if(string.IsNullOrEmpty(cbParticipants.Text) == false)
                {
                    Username = cbParticipants.Text;
                    Password = txtPassword.Text;
                    moAMEngine.CurrentWinUser = Username;

                    DialogResult = DialogResult.OK;
                    Close();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnOK_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Enables OK from the current name and password, e.g. "Maria" enables it at once, while
        /// "Tom" enables it only once the password text equals the fixed code exactly.
        /// </summary>
        private void SetupAcceptButton()
        {
            Logging.TraceEnterMethods(this);

            // Trimming first also guards the Substring call below against an empty name.
            if(String.IsNullOrEmpty(cbParticipants.Text.Trim()))
            {
                btnOK.Enabled = false;
            }
            else if(cbParticipants.Text.Substring(0,1).ToUpper() == "T")
            {
                if(txtPassword.Text == "TRAINER_UNLOCK_CODE_PLACEHOLDER")
                {
                    btnOK.Enabled = true;
                }
                else
                {
                    btnOK.Enabled = false;
                }
            }
            else
            {
                btnOK.Enabled = true;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Shows the password box for names starting with "T" and the no-password label otherwise,
        /// then re-checks OK so a change of name re-applies the rule.
        /// </summary>
        private void cbParticipants_SelectedValueChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                if (string.IsNullOrWhiteSpace(cbParticipants.Text) == false && cbParticipants.Text.Substring(0, 1).ToUpper() == "T")
                {
                    txtPassword.Visible = true;
                    lblNoPasswordNeeded.Visible = false;
                    txtPassword.Focus();
                }
                else
                {
                    txtPassword.Visible = false;
                    lblNoPasswordNeeded.Visible = true;
                }

                SetupAcceptButton();
            }
            catch (Exception ex)
            {
                moLogger.Error("cbParticipants_SelectedValueChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Each keystroke re-checks OK, so it turns on as soon as the fixed code has been typed.
        /// </summary>
        private void txtPassword_TextChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);

            try
            {
                SetupAcceptButton();
            }
            catch (Exception ex)
            {
                moLogger.Error("txtPassword_TextChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Presets the controls from Username and Password, then applies the same visibility and OK
        /// rules as a change of selection, so the dialog opens in a consistent state.
        /// </summary>
        private void frmSelectTrainigUser_Load(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                cbParticipants.Text = Username;
                // Setting the text raises txtPassword_TextChanged, which runs SetupAcceptButton;
                // the explicit call below still covers the case where the text does not change.
                txtPassword.Text = Password;

                if (string.IsNullOrWhiteSpace(cbParticipants.Text) == false && cbParticipants.Text.Substring(0, 1).ToUpper() == "T")
                {
                    txtPassword.Visible = true;
                    lblNoPasswordNeeded.Visible = false;
                    txtPassword.Focus();
                }
                else
                {
                    txtPassword.Visible = false;
                    lblNoPasswordNeeded.Visible = true;
                }

                SetupAcceptButton();
            }
            catch (Exception ex)
            {
                moLogger.Error("frmSelectTrainigUser_Load: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Focus requested during Load may not take effect because the form is not yet visible, so
        /// for "T" names the form is activated and the password box is focused again once it is on
        /// screen.
        /// </summary>
        private void frmSelectTrainigUser_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (string.IsNullOrWhiteSpace(cbParticipants.Text) == false && cbParticipants.Text.Substring(0, 1).ToUpper() == "T")
                {
                    Activate();
                    txtPassword.Focus();
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("frmSelectTrainigUser_Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
