/*
 * Modal dialog that lets the user edit one string, handed in and read back through EditString.
 * Load copies EditString into the text box and puts the cursor at the end. Shown restores stored
 * form settings through the engine, and FormClosing saves them again. OK copies the text back
 * before closing, while Cancel leaves EditString as it was. Each handler logs its entry and exit
 * and passes any caught exception to the main form's HandleException.
 */
using RenviVik;
using AMEngine;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using NLog;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace RenvaTix.GUI.ModalForms
{
    public class frmTextEdit : Form
    {

        #region Attributes (private) ... 

        /// <summary>
        /// Supplies AppHandler.DynamicSettings, which is used to restore the form's settings in
        /// Shown and save them in FormClosing.
        /// </summary>
        private readonly Engine moAMEngine;
        /// <summary>
        /// Receives every exception caught in this form's event handlers through HandleException.
        /// </summary>
        private readonly frmMain moFrmMain;
        /// <summary>
        /// When false, KeyDown swallows the Enter key; the default true leaves Enter to the text
        /// box.
        /// </summary>
        private bool _AllowLinebreak = true;
        private string _EditString;

        #endregion Attributes (private) ... 

        #region Controls ... 

        private IContainer components;
        internal PanelEx PanelEx1;
        internal TextBoxX txtString;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;

        #endregion Controls ... 

        #region Properties ... 

        public bool AllowLinebreak
           {
              get => _AllowLinebreak;
              set => _AllowLinebreak = value;
           }
        /// <summary>
        /// The caller sets this before showing the form, and Load copies it into the text box; only
        /// the OK handler writes the edited text back, so after Cancel it keeps its earlier value.
        /// </summary>
        public string EditString
           {
              get => _EditString;
              set => _EditString = value;
           }

        #endregion Properties ... 

        #region Loggers ............................................. 
       
        private readonly Logger moLogger = LogManager.GetCurrentClassLogger();
      
        #endregion Loggers ...........................................

        #region Constructors ( Engine, Main )

        /// <summary>
        /// Both references are kept for the handlers, which use them for settings and for error
        /// handling.
        /// </summary>
        public frmTextEdit(Engine poAMEngine, frmMain poFrmMain)
        {
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            InitializeComponent();
        }
        
        #endregion Constructors 

        #region Events (private) ... 

        private void btnOK_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Copied before Close so that a caller reading EditString after the dialog returns
                // gets the edited text.
                EditString = txtString.Text;
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnOK_Click: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // The result a caller sees after a click is Abort, set here in place of the Cancel
                // value that the designer gives the button.
                DialogResult = DialogResult.Abort;
                Close();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnCancel_Click: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void frmTextEdit_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Runs on every close path, OK and Cancel alike, and pairs with
                // RestoreFormSettings in Shown.
                moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
            }
            catch (Exception ex)
            {
                moLogger.Error("FormClosing: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }

            Logging.TraceLeaveMethods(this, "");
        }

        private void frmTextEdit_Load(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                txtString.Text = EditString;

                // For the text "abc", SelectionStart becomes 3, so typing continues after the last
                // character.
                txtString.SelectionStart = txtString.Text.Length;  // this sets the cursor location
                txtString.SelectionLength = 0;  // this is necessary to keep it from seleting entire text
                txtString.Select();

            }
            catch (Exception ex)
            {
                moLogger.Error("Load: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void txtString_KeyDown(object sender, KeyEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {

                // Only Enter is intercepted, and only when line breaks are disallowed; all other
                // keys pass through unchanged.
                if (AllowLinebreak == false && e.KeyCode == Keys.Enter)
                {
                    e.Handled = false;              // If this two return false, then linebreak will be inserted
                    e.SuppressKeyPress = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("txtString_KeyDown: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void txtString_KeyUp(object sender, KeyEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Ctrl+A selects the whole text; for "hello" this gives SelectionStart 0 and
                // SelectionLength 5.
                if (e.KeyCode == Keys.A && e.Control)
                {
                    txtString.SelectionStart = 0;
                    txtString.SelectionLength = txtString.Text.Length;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("txtString_KeyUp: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        private void frmTextEdit_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Settings are restored in Shown, after Load has already filled the text box; the
                // second argument is passed as null.
                moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this, null);
            }
            catch (Exception ex)
            {
                moLogger.Error("Shown: {0}", ex);
                moFrmMain.HandleException(this, ex,false);
            }
            Logging.TraceLeaveMethods(this, "");
        }

        #endregion Events ...

        #region Designer ... 

        [System.Diagnostics.DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // The designer container is released only on an explicit dispose, and the base
                // class is disposed in the finally block even if that step throws.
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
        /// Sets AcceptButton to OK and CancelButton to Cancel, docks the text box above the button
        /// panel, and attaches the Load, Shown, FormClosing and key handlers that drive the dialog.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.PanelEx1 = new PanelEx();
            this.btnOK = new ButtonX();
            this.btnCancel = new ButtonX();
            this.txtString = new TextBoxX();
            this.PanelEx1.SuspendLayout();
            this.SuspendLayout();
            //
            // PanelEx1
            //
            this.PanelEx1.CanvasColor = SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnOK);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = Color.Empty;
            this.PanelEx1.Dock = DockStyle.Bottom;
            this.PanelEx1.Location = new Point(0, 22);
            this.PanelEx1.Margin = new Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new Size(507, 33);
            this.PanelEx1.Style.Alignment = StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 0;
            //
            // btnOK
            //
            this.btnOK.AccessibleRole = AccessibleRole.PushButton;
            this.btnOK.ColorTable = eButtonColor.BlueWithBackground;
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Dock = DockStyle.Right;
            this.btnOK.Location = new Point(357, 0);
            this.btnOK.Margin = new Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new Size(75, 33);
            this.btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            //
            // btnCancel
            //
            this.btnCancel.AccessibleRole = AccessibleRole.PushButton;
            this.btnCancel.ColorTable = eButtonColor.BlueWithBackground;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Dock = DockStyle.Right;
            this.btnCancel.Location = new Point(432, 0);
            this.btnCancel.Margin = new Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 33);
            this.btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Abbrechen";
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            //
            // txtString
            //
            this.txtString.BackColor = Color.White;
            this.txtString.Border.Class = "TextBoxBorder";
            this.txtString.Border.CornerType = eCornerType.Square;
            this.txtString.DisabledBackColor = Color.White;
            this.txtString.Dock = DockStyle.Fill;
            this.txtString.Font = new Font("Arial", 9.75f, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.txtString.ForeColor = Color.Black;
            this.txtString.Location = new Point(0, 0);
            this.txtString.Name = "txtString";
            this.txtString.Size = new Size(507, 22);
            this.txtString.TabIndex = 0;
            this.txtString.KeyDown += new KeyEventHandler(this.txtString_KeyDown);
            this.txtString.KeyUp += new KeyEventHandler(this.txtString_KeyUp);
            //
            // frmTextEdit
            //
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new SizeF(96f, 96f);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(507, 55);
            this.Controls.Add(this.txtString);
            this.Controls.Add(this.PanelEx1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Margin = new Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new Size(523, 94);
            this.Name = "frmTextEdit";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "frmMultilineTextEdit";
            this.TopMost = true;
            this.PanelEx1.ResumeLayout(false);
            this.FormClosing += new FormClosingEventHandler(this.frmTextEdit_FormClosing);
            this.Load += new EventHandler(this.frmTextEdit_Load);
            this.Shown += new EventHandler(this.frmTextEdit_Shown);
            this.ResumeLayout(false);
        }

        #endregion Designer ...

    }
}
