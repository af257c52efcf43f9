using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using RenvaTix.Properties;
using RenviVik;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using AMEngine;
using DevComponents.DotNetBar.Controls;
using eColorSchemePart = DevComponents.DotNetBar.eColorSchemePart;
using eCornerType = DevComponents.DotNetBar.eCornerType;
using eDotNetBarStyle = DevComponents.DotNetBar.eDotNetBarStyle;
using eStyleBorderType = DevComponents.DotNetBar.eStyleBorderType;
using eStyleTextAlignment = DevComponents.DotNetBar.eStyleTextAlignment;

namespace RenvaTix.GUI.ModalForms;

public partial class frmSelectParticipantsDialog : Form
{
    private IContainer components;

    [DebuggerNonUserCode()]
    protected override void Dispose(bool disposing)
    {
        try
        {
            if (disposing && components != null)
                components.Dispose();
        }
        finally
        {
            base.Dispose(disposing);
        }
    }

    //---------------------------------------------------------------

    internal PanelControl PanelControl2;
    internal LabelControl lblItem;
    internal PanelControl PanelControl3;
    private SimpleButton _btnOk;

    protected virtual SimpleButton btnOk
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        get
        {
            return _btnOk;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _btnOk = value;
        }
    }

    private SimpleButton _btnCancel;

    protected virtual SimpleButton btnCancel
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        get
        {
            return _btnCancel;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _btnCancel = value;
        }
    }

    internal ListBoxControl lbParticipants;
    internal GroupPanel gpUser;
    internal PanelControl PanelControl1;
    internal PanelControl PanelControl4;
    private SimpleButton _btnAllNone;

    protected virtual SimpleButton btnAllNone
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        get
        {
            return _btnAllNone;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            if (_btnAllNone != null)
                _btnAllNone.Click -= btnDeselect_Click;
            _btnAllNone = value;
            if (_btnAllNone != null)
                _btnAllNone.Click += btnDeselect_Click;
        }
    }

    // NOTE: Der folgende Prozeduraufruf ist fr den Windows Form-Designer erforderlich.
    // Modifizieren Sie ihn mit dem Windows Form-Designer.
    // Modifizieren Sie ihn nicht mit dem Code-Editor.
    [DebuggerStepThrough()]
    private void InitializeComponent()
    {
        PanelControl2 = new PanelControl();
        lblItem = new LabelControl();
        lbParticipants = new ListBoxControl();
        PanelControl3 = new PanelControl();
        _btnAllNone = new SimpleButton();
        _btnOk = new SimpleButton();
        _btnCancel = new SimpleButton();
        gpUser = new GroupPanel();
        PanelControl1 = new PanelControl();
        PanelControl4 = new PanelControl();
        ((ISupportInitialize)PanelControl2).BeginInit();
        PanelControl2.SuspendLayout();
        ((ISupportInitialize)lbParticipants).BeginInit();
        ((ISupportInitialize)PanelControl3).BeginInit();
        PanelControl3.SuspendLayout();
        gpUser.SuspendLayout();
        ((ISupportInitialize)PanelControl1).BeginInit();
        PanelControl1.SuspendLayout();
        ((ISupportInitialize)PanelControl4).BeginInit();
        PanelControl4.SuspendLayout();
        SuspendLayout();
        // 
        // PanelControl2
        // 
        PanelControl2.Appearance.BackColor = SystemColors.Control;
        PanelControl2.Appearance.Options.UseBackColor = true;
        PanelControl2.BorderStyle = BorderStyles.NoBorder;
        PanelControl2.Controls.Add(lblItem);
        PanelControl2.Dock = DockStyle.Top;
        PanelControl2.Location = new Point(0, 0);
        PanelControl2.Name = "PanelControl2";
        PanelControl2.Padding = new Padding(3, 0, 0, 0);
        PanelControl2.Size = new Size(315, 36);
        PanelControl2.TabIndex = 61;
        // 
        // lblItem
        // 
        lblItem.Appearance.BackColor = SystemColors.Control;
        lblItem.Appearance.Font = new Font("Microsoft Sans Serif", 11.25f);
        lblItem.Appearance.Options.UseBackColor = true;
        lblItem.Appearance.Options.UseFont = true;
        lblItem.BorderStyle = BorderStyles.NoBorder;
        lblItem.Dock = DockStyle.Fill;
        lblItem.ImageAlignToText = ImageAlignToText.LeftCenter;
        lblItem.ImageOptions.Alignment = ContentAlignment.MiddleLeft;
        lblItem.ImageOptions.Image = Resources.Application32;
        lblItem.Location = new Point(3, 0);
        lblItem.Name = "lblItem";
        lblItem.Size = new Size(177, 36);
        lblItem.TabIndex = 54;
        lblItem.Text = "%Teilnehmerauswahl";
        // 
        // lbParticipants
        // 
        lbParticipants.Dock = DockStyle.Fill;
        lbParticipants.Location = new Point(0, 0);
        lbParticipants.Name = "lbParticipants";
        lbParticipants.SelectionMode = SelectionMode.MultiExtended;
        lbParticipants.Size = new Size(301, 163);
        lbParticipants.TabIndex = 0;
        lbParticipants.SelectedValueChanged += new EventHandler(lbEmployees_SelectedValueChanged);
        // 
        // PanelControl3
        // 
        PanelControl3.Appearance.BackColor = Color.White;
        PanelControl3.Appearance.BackColor2 = Color.White;
        PanelControl3.Appearance.ForeColor = Color.White;
        PanelControl3.Appearance.Options.UseBackColor = true;
        PanelControl3.Appearance.Options.UseForeColor = true;
        PanelControl3.BorderStyle = BorderStyles.NoBorder;
        PanelControl3.Controls.Add(_btnAllNone);
        PanelControl3.Controls.Add(_btnOk);
        PanelControl3.Controls.Add(_btnCancel);
        PanelControl3.Dock = DockStyle.Fill;
        PanelControl3.Location = new Point(2, 2);
        PanelControl3.Name = "PanelControl3";
        PanelControl3.RightToLeft = RightToLeft.No;
        PanelControl3.Size = new Size(311, 33);
        PanelControl3.TabIndex = 63;
        // 
        // btnAllNone
        // 
        _btnAllNone.AccessibleName = "Ok";
        _btnAllNone.Dock = DockStyle.Left;
        _btnAllNone.Location = new Point(0, 0);
        _btnAllNone.Name = "_btnAllNone";
        _btnAllNone.Size = new Size(75, 33);
        _btnAllNone.TabIndex = 27;
        _btnAllNone.Text = "%Alle / Keiner";
        _btnAllNone.Click += new EventHandler(btnDeselect_Click);
        // 
        // btnOk
        // 
        _btnOk.AccessibleName = "Ok";
        _btnOk.DialogResult = DialogResult.OK;
        _btnOk.Dock = DockStyle.Right;
        _btnOk.Location = new Point(161, 0);
        _btnOk.Name = "_btnOk";
        _btnOk.Size = new Size(75, 33);
        _btnOk.TabIndex = 25;
        _btnOk.Text = "%OK";
        // 
        // btnCancel
        // 
        _btnCancel.AccessibleName = "Cancel";
        _btnCancel.CausesValidation = false;
        _btnCancel.DialogResult = DialogResult.Cancel;
        _btnCancel.Dock = DockStyle.Right;
        _btnCancel.Location = new Point(236, 0);
        _btnCancel.Name = "_btnCancel";
        _btnCancel.Size = new Size(75, 33);
        _btnCancel.TabIndex = 26;
        _btnCancel.Text = "%Cancel";
        // 
        // gpUser
        // 
        gpUser.BackColor = Color.FromArgb(255, 255, 255);
        gpUser.CanvasColor = SystemColors.Control;
        gpUser.ColorSchemeStyle = eDotNetBarStyle.Office2007;
        gpUser.Controls.Add(lbParticipants);
        gpUser.DisabledBackColor = Color.Empty;
        gpUser.Dock = DockStyle.Fill;
        gpUser.Location = new Point(4, 0);
        gpUser.Name = "gpUser";
        gpUser.Size = new Size(307, 185);
        // 
        // 
        // 
        gpUser.Style.BackColor2SchemePart = eColorSchemePart.PanelBackground2;
        gpUser.Style.BackColorGradientAngle = 90;
        gpUser.Style.BackColorSchemePart = eColorSchemePart.PanelBackground;
        gpUser.Style.BorderBottom = eStyleBorderType.Solid;
        gpUser.Style.BorderBottomWidth = 1;
        gpUser.Style.BorderColorSchemePart = eColorSchemePart.PanelBorder;
        gpUser.Style.BorderLeft = eStyleBorderType.Solid;
        gpUser.Style.BorderLeftWidth = 1;
        gpUser.Style.BorderRight = eStyleBorderType.Solid;
        gpUser.Style.BorderRightWidth = 1;
        gpUser.Style.BorderTop = eStyleBorderType.Solid;
        gpUser.Style.BorderTopWidth = 1;
        gpUser.Style.CornerDiameter = 4;
        gpUser.Style.CornerType = eCornerType.Rounded;
        gpUser.Style.TextAlignment = eStyleTextAlignment.Center;
        gpUser.Style.TextColorSchemePart = eColorSchemePart.ItemText;
        gpUser.Style.TextLineAlignment = eStyleTextAlignment.Near;
        // 
        // 
        // 
        gpUser.StyleMouseDown.CornerType = eCornerType.Square;
        // 
        // 
        // 
        gpUser.StyleMouseOver.CornerType = eCornerType.Square;
        gpUser.TabIndex = 64;
        gpUser.Text = "%Benutzer";
        // 
        // PanelControl1
        // 
        PanelControl1.Appearance.BackColor = Color.White;
        PanelControl1.Appearance.BackColor2 = Color.White;
        PanelControl1.Appearance.Options.UseBackColor = true;
        PanelControl1.BorderStyle = BorderStyles.NoBorder;
        PanelControl1.Controls.Add(gpUser);
        PanelControl1.Dock = DockStyle.Fill;
        PanelControl1.Location = new Point(0, 36);
        PanelControl1.Name = "PanelControl1";
        PanelControl1.Padding = new Padding(4, 0, 4, 0);
        PanelControl1.Size = new Size(315, 185);
        PanelControl1.TabIndex = 65;
        // 
        // PanelControl4
        // 
        PanelControl4.BorderStyle = BorderStyles.Simple;
        PanelControl4.Controls.Add(PanelControl3);
        PanelControl4.Dock = DockStyle.Bottom;
        PanelControl4.Location = new Point(0, 221);
        PanelControl4.Name = "PanelControl4";
        PanelControl4.Size = new Size(315, 37);
        PanelControl4.TabIndex = 66;
        // 
        // frmSelectParticipantsDialog
        // 
        AcceptButton = _btnOk;
        AutoScaleDimensions = new SizeF(96f, 96f);
        AutoScaleMode = AutoScaleMode.Dpi;
        CancelButton = _btnCancel;
        ClientSize = new Size(315, 258);
        Controls.Add(PanelControl1);
        Controls.Add(PanelControl2);
        Controls.Add(PanelControl4);
        MaximizeBox = false;
        MinimizeBox = false;
        MinimumSize = new Size(331, 297);
        Name = "frmSelectParticipantsDialog";
        ShowInTaskbar = false;
        StartPosition = FormStartPosition.CenterScreen;
        Text = "frmSelectUsers";
        FormClosing += new FormClosingEventHandler(frmSelectUsersDialog_FormClosing);
        ((ISupportInitialize)PanelControl2).EndInit();
        PanelControl2.ResumeLayout(false);
        PanelControl2.PerformLayout();
        ((ISupportInitialize)lbParticipants).EndInit();
        ((ISupportInitialize)PanelControl3).EndInit();
        PanelControl3.ResumeLayout(false);
        gpUser.ResumeLayout(false);
        ((ISupportInitialize)PanelControl1).EndInit();
        PanelControl1.ResumeLayout(false);
        ((ISupportInitialize)PanelControl4).EndInit();
        PanelControl4.ResumeLayout(false);
        ResumeLayout(false);
    }
}
