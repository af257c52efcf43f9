namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
    partial class UserAllDayAppointmentFlyout
    {
        private System.ComponentModel.IContainer components;

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1816:CallGCSuppressFinalizeCorrectly", Justification = "<Pending>")]
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            layoutControl1 = new DevExpress.XtraLayout.LayoutControl();
            _lblSubject = new DevExpress.XtraEditors.LabelControl();
            layoutControlGroup1 = new DevExpress.XtraLayout.LayoutControlGroup();
            _LayoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            _EmptySpaceItem2 = new DevExpress.XtraLayout.EmptySpaceItem();
            _slStartLabel = new DevExpress.XtraLayout.SimpleLabelItem();
            _slStart = new DevExpress.XtraLayout.SimpleLabelItem();
            _slEndLabel = new DevExpress.XtraLayout.SimpleLabelItem();
            _slEnd = new DevExpress.XtraLayout.SimpleLabelItem();
            _EmptySpaceItem4 = new DevExpress.XtraLayout.EmptySpaceItem();
            _slReminderLabel = new DevExpress.XtraLayout.SimpleLabelItem();
            _slReminder = new DevExpress.XtraLayout.SimpleLabelItem();
            emptySpaceItem1 = new DevExpress.XtraLayout.EmptySpaceItem();
            ((System.ComponentModel.ISupportInitialize)layoutControl1).BeginInit();
            layoutControl1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)layoutControlGroup1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_LayoutControlItem1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_EmptySpaceItem2).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slStartLabel).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slStart).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slEndLabel).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slEnd).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_EmptySpaceItem4).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slReminderLabel).BeginInit();
            ((System.ComponentModel.ISupportInitialize)_slReminder).BeginInit();
            ((System.ComponentModel.ISupportInitialize)emptySpaceItem1).BeginInit();
            SuspendLayout();
            // 
            // layoutControl1
            // 
            layoutControl1.AutoSize = true;
            layoutControl1.Controls.Add(_lblSubject);
            layoutControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            layoutControl1.Location = new System.Drawing.Point(0, 0);
            layoutControl1.Name = "layoutControl1";
            layoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(650, 170, 650, 400);
            layoutControl1.Root = layoutControlGroup1;
            layoutControl1.Size = new System.Drawing.Size(176, 128);
            layoutControl1.TabIndex = 0;
            layoutControl1.Text = "layoutControl1";
            // 
            // _lblSubject
            // 
            _lblSubject.Appearance.BorderColor = System.Drawing.SystemColors.ControlDark;
            _lblSubject.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            _lblSubject.Appearance.Options.UseBackColor = true;
            _lblSubject.Appearance.Options.UseBorderColor = true;
            _lblSubject.Appearance.Options.UseFont = true;
            _lblSubject.Appearance.Options.UseTextOptions = true;
            _lblSubject.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            _lblSubject.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center;
            _lblSubject.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap;
            _lblSubject.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
            _lblSubject.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            _lblSubject.Location = new System.Drawing.Point(12, 12);
            _lblSubject.Name = "_lblSubject";
            _lblSubject.Padding = new System.Windows.Forms.Padding(8, 10, 10, 8);
            _lblSubject.Size = new System.Drawing.Size(152, 33);
            _lblSubject.StyleController = layoutControl1;
            _lblSubject.TabIndex = 4;
            _lblSubject.Text = "lblSubject";
            // 
            // layoutControlGroup1
            // 
            layoutControlGroup1.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.False;
            layoutControlGroup1.GroupBordersVisible = false;
            layoutControlGroup1.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] { _LayoutControlItem1, _EmptySpaceItem2, _slStartLabel, _slStart, _slEndLabel, _slEnd, _EmptySpaceItem4, _slReminderLabel, _slReminder });
            layoutControlGroup1.LayoutMode = DevExpress.XtraLayout.Utils.LayoutMode.Table;
            layoutControlGroup1.Name = "Root";
            layoutControlGroup1.OptionsTableLayoutGroup.ColumnDefinitions.AddRange(new DevExpress.XtraLayout.ColumnDefinition[] { new DevExpress.XtraLayout.ColumnDefinition() { SizeType = System.Windows.Forms.SizeType.Percent, Width = 100D }, new DevExpress.XtraLayout.ColumnDefinition() { SizeType = System.Windows.Forms.SizeType.Percent, Width = 100D } });
            layoutControlGroup1.OptionsTableLayoutGroup.RowDefinitions.AddRange(new DevExpress.XtraLayout.RowDefinition[] { new DevExpress.XtraLayout.RowDefinition() { Height = 37D, SizeType = System.Windows.Forms.SizeType.AutoSize }, new DevExpress.XtraLayout.RowDefinition() { Height = 10D, SizeType = System.Windows.Forms.SizeType.AutoSize }, new DevExpress.XtraLayout.RowDefinition() { Height = 17D, SizeType = System.Windows.Forms.SizeType.AutoSize }, new DevExpress.XtraLayout.RowDefinition() { Height = 17D, SizeType = System.Windows.Forms.SizeType.AutoSize }, new DevExpress.XtraLayout.RowDefinition() { Height = 10D, SizeType = System.Windows.Forms.SizeType.AutoSize }, new DevExpress.XtraLayout.RowDefinition() { Height = 17D, SizeType = System.Windows.Forms.SizeType.AutoSize } });
            layoutControlGroup1.Size = new System.Drawing.Size(176, 128);
            // 
            // _LayoutControlItem1
            // 
            _LayoutControlItem1.Control = _lblSubject;
            _LayoutControlItem1.Location = new System.Drawing.Point(0, 0);
            _LayoutControlItem1.Name = "_LayoutControlItem1";
            _LayoutControlItem1.OptionsTableLayoutItem.ColumnSpan = 2;
            _LayoutControlItem1.Size = new System.Drawing.Size(156, 37);
            _LayoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
            _LayoutControlItem1.TextVisible = false;
            // 
            // _EmptySpaceItem2
            // 
            _EmptySpaceItem2.AllowHotTrack = false;
            _EmptySpaceItem2.Location = new System.Drawing.Point(0, 37);
            _EmptySpaceItem2.Name = "_EmptySpaceItem2";
            _EmptySpaceItem2.OptionsTableLayoutItem.ColumnSpan = 2;
            _EmptySpaceItem2.OptionsTableLayoutItem.RowIndex = 1;
            _EmptySpaceItem2.Size = new System.Drawing.Size(156, 10);
            _EmptySpaceItem2.TextSize = new System.Drawing.Size(0, 0);
            // 
            // _slStartLabel
            // 
                                    _slStartLabel.AllowHotTrack = false;
                        _slStartLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            _slStartLabel.AppearanceItemCaption.Options.UseFont = true;
            _slStartLabel.AppearanceItemCaptionDisabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            _slStartLabel.AppearanceItemCaptionDisabled.Options.UseFont = true;
            _slStartLabel.Location = new System.Drawing.Point(0, 47);
            _slStartLabel.Name = "_slStartLabel";
            _slStartLabel.OptionsTableLayoutItem.RowIndex = 2;
            _slStartLabel.Size = new System.Drawing.Size(78, 17);
            _slStartLabel.Text = "%Start:";
            _slStartLabel.TextSize = new System.Drawing.Size(74, 13);
            // 
            // _slStart
            // 
                        _slStart.AllowHotTrack = false;
                                    _slStart.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            _slStart.AppearanceItemCaption.Options.UseFont = true;
            _slStart.Location = new System.Drawing.Point(78, 47);
            _slStart.Name = "_slStart";
            _slStart.OptionsTableLayoutItem.ColumnIndex = 1;
            _slStart.OptionsTableLayoutItem.RowIndex = 2;
            _slStart.Size = new System.Drawing.Size(78, 17);
            _slStart.Text = "LabelStart";
            _slStart.TextSize = new System.Drawing.Size(74, 13);
            // 
            // _slEndLabel
            // 
            _slEndLabel.AllowHotTrack = false;
                        _slEndLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
            _slEndLabel.AppearanceItemCaption.Options.UseFont = true;
            _slEndLabel.CustomizationFormText = "%Ende:";
            _slEndLabel.Location = new System.Drawing.Point(0, 64);
            _slEndLabel.Name = "_slEndLabel";
            _slEndLabel.OptionsTableLayoutItem.RowIndex = 3;
            _slEndLabel.Size = new System.Drawing.Size(78, 17);
            _slEndLabel.Text = "%Ende:";
            _slEndLabel.TextSize = new System.Drawing.Size(74, 13);
            // 
            // _slEnd
            // 
                        _slEnd.AllowHotTrack = false;
                                    _slEnd.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            _slEnd.AppearanceItemCaption.Options.UseFont = true;
            _slEnd.Location = new System.Drawing.Point(78, 64);
            _slEnd.Name = "_slEnd";
            _slEnd.OptionsTableLayoutItem.ColumnIndex = 1;
            _slEnd.OptionsTableLayoutItem.RowIndex = 3;
            _slEnd.Size = new System.Drawing.Size(78, 17);
            _slEnd.Text = "LabelEnd";
            _slEnd.TextSize = new System.Drawing.Size(74, 13);
            // 
            // _EmptySpaceItem4
            // 
            _EmptySpaceItem4.AllowHotTrack = false;
            _EmptySpaceItem4.Location = new System.Drawing.Point(0, 81);
            _EmptySpaceItem4.Name = "_EmptySpaceItem4";
            _EmptySpaceItem4.OptionsTableLayoutItem.ColumnSpan = 2;
            _EmptySpaceItem4.OptionsTableLayoutItem.RowIndex = 4;
            _EmptySpaceItem4.Size = new System.Drawing.Size(156, 10);
            _EmptySpaceItem4.TextSize = new System.Drawing.Size(0, 0);
            // 
            // _slReminderLabel
            // 
            _slReminderLabel.AllowHotTrack = false;
                        _slReminderLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
            _slReminderLabel.AppearanceItemCaption.Options.UseFont = true;
            _slReminderLabel.Location = new System.Drawing.Point(0, 91);
            _slReminderLabel.Name = "_slReminderLabel";
            _slReminderLabel.OptionsTableLayoutItem.RowIndex = 5;
            _slReminderLabel.Size = new System.Drawing.Size(78, 17);
            _slReminderLabel.Text = "%Erinnerung:";
            _slReminderLabel.TextSize = new System.Drawing.Size(74, 13);
            // 
            // _slReminder
            // 
            _slReminder.AllowHotTrack = false;
                        _slReminder.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            _slReminder.AppearanceItemCaption.Options.UseFont = true;
            _slReminder.Location = new System.Drawing.Point(78, 91);
            _slReminder.Name = "_slReminder";
            _slReminder.OptionsTableLayoutItem.ColumnIndex = 1;
            _slReminder.OptionsTableLayoutItem.RowIndex = 5;
            _slReminder.Size = new System.Drawing.Size(78, 17);
            _slReminder.Text = "LabelReminder";
            _slReminder.TextSize = new System.Drawing.Size(74, 13);
            // 
            // emptySpaceItem1
            // 
            emptySpaceItem1.AllowHotTrack = false;
            emptySpaceItem1.Location = new System.Drawing.Point(0, 34);
            emptySpaceItem1.Name = "emptySpaceItem1";
            emptySpaceItem1.Size = new System.Drawing.Size(277, 45);
            emptySpaceItem1.TextSize = new System.Drawing.Size(0, 0);
            // 
            // UserAllDayAppointmentFlyout
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            AutoSize = true;
            AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            Controls.Add(layoutControl1);
            Name = "UserAllDayAppointmentFlyout";
            Size = new System.Drawing.Size(176, 128);
            ((System.ComponentModel.ISupportInitialize)layoutControl1).EndInit();
            layoutControl1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)layoutControlGroup1).EndInit();
            ((System.ComponentModel.ISupportInitialize)_LayoutControlItem1).EndInit();
            ((System.ComponentModel.ISupportInitialize)_EmptySpaceItem2).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slStartLabel).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slStart).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slEndLabel).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slEnd).EndInit();
            ((System.ComponentModel.ISupportInitialize)_EmptySpaceItem4).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slReminderLabel).EndInit();
            ((System.ComponentModel.ISupportInitialize)_slReminder).EndInit();
            ((System.ComponentModel.ISupportInitialize)emptySpaceItem1).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        private DevExpress.XtraLayout.LayoutControl layoutControl1;
        private DevExpress.XtraLayout.LayoutControlGroup layoutControlGroup1;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
        private DevExpress.XtraEditors.LabelControl _lblSubject;
        internal DevExpress.XtraEditors.LabelControl lblSubject
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _lblSubject;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _lblSubject = value;
            }
        }

        private DevExpress.XtraLayout.LayoutControlItem _LayoutControlItem1;

        internal DevExpress.XtraLayout.LayoutControlItem LayoutControlItem1
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _LayoutControlItem1;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _LayoutControlItem1 = value;
            }
        }

        private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem2;

        internal DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem2
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _EmptySpaceItem2;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _EmptySpaceItem2 = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slStartLabel;

        internal DevExpress.XtraLayout.SimpleLabelItem slStartLabel
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slStartLabel;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slStartLabel = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slStart;

        internal DevExpress.XtraLayout.SimpleLabelItem slStart
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slStart;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slStart = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slEndLabel;

        internal DevExpress.XtraLayout.SimpleLabelItem slEndLabel
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slEndLabel;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slEndLabel = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slEnd;

        internal DevExpress.XtraLayout.SimpleLabelItem slEnd
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slEnd;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slEnd = value;
            }
        }

        private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem4;

        internal DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem4
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _EmptySpaceItem4;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _EmptySpaceItem4 = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slReminder;

        internal DevExpress.XtraLayout.SimpleLabelItem slReminder
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slReminder;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slReminder = value;
            }
        }

        private DevExpress.XtraLayout.SimpleLabelItem _slReminderLabel;

        internal DevExpress.XtraLayout.SimpleLabelItem slReminderLabel
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _slReminderLabel;
            }

            [System.Diagnostics.DebuggerStepThrough()]
            set
            {
                _slReminderLabel = value;
            }
        }
    }
}
