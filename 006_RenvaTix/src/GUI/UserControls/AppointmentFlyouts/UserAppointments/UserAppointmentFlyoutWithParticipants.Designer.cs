namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
    public partial class UserAppointmentFlyoutWithParticipants : global::DevExpress.XtraEditors.XtraUserControl
    {

            // UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
            [global::System.Diagnostics.DebuggerNonUserCode()]
            protected override void Dispose(bool disposing)
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
                base.Dispose(disposing);
            }

            private global::System.ComponentModel.IContainer components;

            // Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
            // Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
            // Das Bearbeiten mit dem Code-Editor ist nicht möglich.

            [global::System.Diagnostics.DebuggerStepThrough()]
            private void InitializeComponent()
            {
                _lblSubject = new global::DevExpress.XtraEditors.LabelControl();
                layoutControl1 = new global::DevExpress.XtraLayout.LayoutControl();
                layoutControlGroup1 = new global::DevExpress.XtraLayout.LayoutControlGroup();
                _LayoutControlItem1 = new global::DevExpress.XtraLayout.LayoutControlItem();
                _EmptySpaceItem2 = new global::DevExpress.XtraLayout.EmptySpaceItem();
                _slStartLabel = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _slStart = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _slEndLabel = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _slEnd = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _EmptySpaceItem4 = new global::DevExpress.XtraLayout.EmptySpaceItem();
                _slReminderLabel = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _slReminder = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _EmptySpaceItem6 = new global::DevExpress.XtraLayout.EmptySpaceItem();
                _SimpleSeparator2 = new global::DevExpress.XtraLayout.SimpleSeparator();
                _SimpleSeparator3 = new global::DevExpress.XtraLayout.SimpleSeparator();
                _slParticipantsLabel = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _slParticipants = new global::DevExpress.XtraLayout.SimpleLabelItem();
                _EmptySpaceItem5 = new global::DevExpress.XtraLayout.EmptySpaceItem();
                emptySpaceItem1 = new global::DevExpress.XtraLayout.EmptySpaceItem();
                ((global::System.ComponentModel.ISupportInitialize)layoutControl1).BeginInit();
                layoutControl1.SuspendLayout();
                ((global::System.ComponentModel.ISupportInitialize)layoutControlGroup1).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_LayoutControlItem1).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem2).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slStartLabel).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slStart).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slEndLabel).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slEnd).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem4).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slReminderLabel).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slReminder).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem6).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_SimpleSeparator2).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_SimpleSeparator3).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slParticipantsLabel).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_slParticipants).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem5).BeginInit();
                ((global::System.ComponentModel.ISupportInitialize)emptySpaceItem1).BeginInit();
                SuspendLayout();
                // 
                // layoutControl1
                // 
                layoutControl1.AutoSize = true;
                layoutControl1.Controls.Add(_lblSubject);
                layoutControl1.Dock = global::System.Windows.Forms.DockStyle.Fill;
                layoutControl1.Location = new global::System.Drawing.Point(0, 0);
                layoutControl1.Name = "layoutControl1";
                layoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new global::System.Drawing.Rectangle(650, 170, 650, 400);
                layoutControl1.Root = layoutControlGroup1;
                layoutControl1.Size = new global::System.Drawing.Size(204, 166);
                layoutControl1.TabIndex = 0;
                layoutControl1.Text = "layoutControl1";
                // 
                // lblSubject
                // 
                _lblSubject.Appearance.BorderColor = global::System.Drawing.SystemColors.ControlDark;
                _lblSubject.Appearance.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _lblSubject.Appearance.Options.UseBackColor = true;
                _lblSubject.Appearance.Options.UseBorderColor = true;
                _lblSubject.Appearance.Options.UseFont = true;
                _lblSubject.Appearance.Options.UseTextOptions = true;
                _lblSubject.Appearance.TextOptions.HAlignment = global::DevExpress.Utils.HorzAlignment.Near;
                _lblSubject.Appearance.TextOptions.VAlignment = global::DevExpress.Utils.VertAlignment.Center;
                _lblSubject.Appearance.TextOptions.WordWrap = global::DevExpress.Utils.WordWrap.NoWrap;
                _lblSubject.AutoSizeMode = global::DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
                _lblSubject.BorderStyle = global::DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
                _lblSubject.Location = new global::System.Drawing.Point(12, 12);
                _lblSubject.Name = "_lblSubject";
                _lblSubject.Padding = new global::System.Windows.Forms.Padding(8, 10, 10, 8);
                _lblSubject.Size = new global::System.Drawing.Size(180, 33);
                _lblSubject.StyleController = layoutControl1;
                _lblSubject.TabIndex = 4;
                _lblSubject.Text = "lblSubject";
                // 
                // layoutControlGroup1
                // 
                layoutControlGroup1.EnableIndentsWithoutBorders = global::DevExpress.Utils.DefaultBoolean.True;
                layoutControlGroup1.GroupBordersVisible = false;
                layoutControlGroup1.Items.AddRange(new global::DevExpress.XtraLayout.BaseLayoutItem[] { _LayoutControlItem1, _EmptySpaceItem2, _slStartLabel, _slStart, _slEndLabel, _slEnd, _EmptySpaceItem4, _slReminderLabel, _slReminder, _EmptySpaceItem6, _SimpleSeparator2, _SimpleSeparator3, _slParticipantsLabel, _slParticipants, _EmptySpaceItem5 });
                layoutControlGroup1.LayoutMode = global::DevExpress.XtraLayout.Utils.LayoutMode.Table;
                layoutControlGroup1.Name = "Root";
                var ColumnDefinition1 = new global::DevExpress.XtraLayout.ColumnDefinition();
                ColumnDefinition1.SizeType = global::System.Windows.Forms.SizeType.Percent;
                ColumnDefinition1.Width = 100d;
                var ColumnDefinition2 = new global::DevExpress.XtraLayout.ColumnDefinition();
                ColumnDefinition2.SizeType = global::System.Windows.Forms.SizeType.Percent;
                ColumnDefinition2.Width = 100d;
                layoutControlGroup1.OptionsTableLayoutGroup.ColumnDefinitions.AddRange(new global::DevExpress.XtraLayout.ColumnDefinition[] { ColumnDefinition1, ColumnDefinition2 });
                var RowDefinition1 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition1.Height = 37d;
                RowDefinition1.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition2 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition2.Height = 10d;
                RowDefinition2.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition3 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition3.Height = 17d;
                RowDefinition3.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition4 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition4.Height = 17d;
                RowDefinition4.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition5 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition5.Height = 10d;
                RowDefinition5.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition6 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition6.Height = 17d;
                RowDefinition6.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition7 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition7.Height = 10d;
                RowDefinition7.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition8 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition8.Height = 1d;
                RowDefinition8.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition9 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition9.Height = 10d;
                RowDefinition9.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                var RowDefinition10 = new global::DevExpress.XtraLayout.RowDefinition();
                RowDefinition10.Height = 17d;
                RowDefinition10.SizeType = global::System.Windows.Forms.SizeType.AutoSize;
                layoutControlGroup1.OptionsTableLayoutGroup.RowDefinitions.AddRange(new global::DevExpress.XtraLayout.RowDefinition[] { RowDefinition1, RowDefinition2, RowDefinition3, RowDefinition4, RowDefinition5, RowDefinition6, RowDefinition7, RowDefinition8, RowDefinition9, RowDefinition10 });
                layoutControlGroup1.Size = new global::System.Drawing.Size(204, 166);
                // 
                // LayoutControlItem1
                // 
                _LayoutControlItem1.Control = _lblSubject;
                _LayoutControlItem1.Location = new global::System.Drawing.Point(0, 0);
                _LayoutControlItem1.Name = "_LayoutControlItem1";
                _LayoutControlItem1.OptionsTableLayoutItem.ColumnSpan = 2;
                _LayoutControlItem1.Size = new global::System.Drawing.Size(184, 37);
                _LayoutControlItem1.TextSize = new global::System.Drawing.Size(0, 0);
                _LayoutControlItem1.TextVisible = false;
                // 
                // EmptySpaceItem2
                // 
                _EmptySpaceItem2.AllowHotTrack = false;
                _EmptySpaceItem2.Location = new global::System.Drawing.Point(0, 37);
                _EmptySpaceItem2.Name = "_EmptySpaceItem2";
                _EmptySpaceItem2.OptionsTableLayoutItem.ColumnSpan = 2;
                _EmptySpaceItem2.OptionsTableLayoutItem.RowIndex = 1;
                _EmptySpaceItem2.Size = new global::System.Drawing.Size(184, 10);
                _EmptySpaceItem2.TextSize = new global::System.Drawing.Size(0, 0);
                // 
                // slStartLabel
                // 
                _slStartLabel.AllowHotTrack = false;
                _slStartLabel.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slStartLabel.AppearanceItemCaption.Options.UseFont = true;
                _slStartLabel.AppearanceItemCaptionDisabled.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slStartLabel.AppearanceItemCaptionDisabled.Options.UseFont = true;
                _slStartLabel.AutoSizeMode = global::DevExpress.XtraLayout.SimpleLabelAutoSizeMode.Horizontal;
                _slStartLabel.Location = new global::System.Drawing.Point(0, 47);
                _slStartLabel.Name = "_slStartLabel";
                _slStartLabel.OptionsTableLayoutItem.RowIndex = 2;
                _slStartLabel.Size = new global::System.Drawing.Size(92, 17);
                _slStartLabel.Text = "%Start:";
                _slStartLabel.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // slStart
                // 
                _slStart.AllowHotTrack = false;
                _slStart.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slStart.AppearanceItemCaption.Options.UseFont = true;
                _slStart.Location = new global::System.Drawing.Point(92, 47);
                _slStart.Name = "_slStart";
                _slStart.OptionsTableLayoutItem.ColumnIndex = 1;
                _slStart.OptionsTableLayoutItem.RowIndex = 2;
                _slStart.Size = new global::System.Drawing.Size(92, 17);
                _slStart.Text = "LabelStart";
                _slStart.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // slEndLabel
                // 
                _slEndLabel.AllowHotTrack = false;
                _slEndLabel.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold);
                _slEndLabel.AppearanceItemCaption.Options.UseFont = true;
                _slEndLabel.AutoSizeMode = global::DevExpress.XtraLayout.SimpleLabelAutoSizeMode.Horizontal;
                _slEndLabel.CustomizationFormText = "%Ende:";
                _slEndLabel.Location = new global::System.Drawing.Point(0, 64);
                _slEndLabel.Name = "_slEndLabel";
                _slEndLabel.OptionsTableLayoutItem.RowIndex = 3;
                _slEndLabel.Size = new global::System.Drawing.Size(92, 17);
                _slEndLabel.Text = "%Ende:";
                _slEndLabel.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // slEnd
                // 
                _slEnd.AllowHotTrack = false;
                _slEnd.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slEnd.AppearanceItemCaption.Options.UseFont = true;
                _slEnd.Location = new global::System.Drawing.Point(92, 64);
                _slEnd.Name = "_slEnd";
                _slEnd.OptionsTableLayoutItem.ColumnIndex = 1;
                _slEnd.OptionsTableLayoutItem.RowIndex = 3;
                _slEnd.Size = new global::System.Drawing.Size(92, 17);
                _slEnd.Text = "LabelEnd";
                _slEnd.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // EmptySpaceItem4
                // 
                _EmptySpaceItem4.AllowHotTrack = false;
                _EmptySpaceItem4.Location = new global::System.Drawing.Point(0, 81);
                _EmptySpaceItem4.Name = "_EmptySpaceItem4";
                _EmptySpaceItem4.OptionsTableLayoutItem.ColumnSpan = 2;
                _EmptySpaceItem4.OptionsTableLayoutItem.RowIndex = 4;
                _EmptySpaceItem4.Size = new global::System.Drawing.Size(184, 10);
                _EmptySpaceItem4.TextSize = new global::System.Drawing.Size(0, 0);
                // 
                // slReminderLabel
                // 
                _slReminderLabel.AllowHotTrack = false;
                _slReminderLabel.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold);
                _slReminderLabel.AppearanceItemCaption.Options.UseFont = true;
                _slReminderLabel.AutoSizeMode = global::DevExpress.XtraLayout.SimpleLabelAutoSizeMode.Horizontal;
                _slReminderLabel.Location = new global::System.Drawing.Point(0, 91);
                _slReminderLabel.Name = "_slReminderLabel";
                _slReminderLabel.OptionsTableLayoutItem.RowIndex = 5;
                _slReminderLabel.Size = new global::System.Drawing.Size(92, 17);
                _slReminderLabel.Text = "%Erinnerung:";
                _slReminderLabel.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // slReminder
                // 
                _slReminder.AllowHotTrack = false;
                _slReminder.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f);
                _slReminder.AppearanceItemCaption.Options.UseFont = true;
                _slReminder.Location = new global::System.Drawing.Point(92, 91);
                _slReminder.Name = "_slReminder";
                _slReminder.OptionsTableLayoutItem.ColumnIndex = 1;
                _slReminder.OptionsTableLayoutItem.RowIndex = 5;
                _slReminder.Size = new global::System.Drawing.Size(92, 17);
                _slReminder.Text = "LabelReminder";
                _slReminder.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // EmptySpaceItem6
                // 
                _EmptySpaceItem6.AllowHotTrack = false;
                _EmptySpaceItem6.Location = new global::System.Drawing.Point(0, 108);
                _EmptySpaceItem6.Name = "_EmptySpaceItem6";
                _EmptySpaceItem6.OptionsTableLayoutItem.ColumnSpan = 2;
                _EmptySpaceItem6.OptionsTableLayoutItem.RowIndex = 6;
                _EmptySpaceItem6.Size = new global::System.Drawing.Size(184, 10);
                _EmptySpaceItem6.TextSize = new global::System.Drawing.Size(0, 0);
                // 
                // SimpleSeparator2
                // 
                _SimpleSeparator2.AllowHotTrack = false;
                _SimpleSeparator2.Location = new global::System.Drawing.Point(0, 118);
                _SimpleSeparator2.Name = "_SimpleSeparator2";
                _SimpleSeparator2.OptionsTableLayoutItem.RowIndex = 7;
                _SimpleSeparator2.Size = new global::System.Drawing.Size(92, 1);
                // 
                // SimpleSeparator3
                // 
                _SimpleSeparator3.AllowHotTrack = false;
                _SimpleSeparator3.Location = new global::System.Drawing.Point(92, 118);
                _SimpleSeparator3.Name = "_SimpleSeparator3";
                _SimpleSeparator3.OptionsTableLayoutItem.ColumnIndex = 1;
                _SimpleSeparator3.OptionsTableLayoutItem.RowIndex = 7;
                _SimpleSeparator3.Size = new global::System.Drawing.Size(92, 1);
                // 
                // slParticipantsLabel
                // 
                _slParticipantsLabel.AllowHide = false;
                _slParticipantsLabel.AllowHotTrack = false;
                _slParticipantsLabel.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold);
                _slParticipantsLabel.AppearanceItemCaption.Options.UseFont = true;
                _slParticipantsLabel.AppearanceItemCaption.Options.UseTextOptions = true;
                _slParticipantsLabel.AppearanceItemCaption.TextOptions.HAlignment = global::DevExpress.Utils.HorzAlignment.Near;
                _slParticipantsLabel.AppearanceItemCaption.TextOptions.VAlignment = global::DevExpress.Utils.VertAlignment.Top;
                _slParticipantsLabel.AppearanceItemCaption.TextOptions.WordWrap = global::DevExpress.Utils.WordWrap.Wrap;
                _slParticipantsLabel.AppearanceItemCaptionDisabled.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Bold, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slParticipantsLabel.AppearanceItemCaptionDisabled.Options.UseFont = true;
                _slParticipantsLabel.AutoSizeMode = global::DevExpress.XtraLayout.SimpleLabelAutoSizeMode.Horizontal;
                _slParticipantsLabel.Location = new global::System.Drawing.Point(0, 129);
                _slParticipantsLabel.Name = "_slParticipantsLabel";
                _slParticipantsLabel.OptionsTableLayoutItem.RowIndex = 9;
                _slParticipantsLabel.Size = new global::System.Drawing.Size(92, 17);
                _slParticipantsLabel.SizeConstraintsType = global::DevExpress.XtraLayout.SizeConstraintsType.Custom;
                _slParticipantsLabel.Text = "%Teilnehmer:";
                _slParticipantsLabel.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // slParticipants
                // 
                _slParticipants.AllowHotTrack = false;
                _slParticipants.AppearanceItemCaption.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slParticipants.AppearanceItemCaption.Options.UseFont = true;
                _slParticipants.AppearanceItemCaption.Options.UseTextOptions = true;
                _slParticipants.AppearanceItemCaption.TextOptions.HAlignment = global::DevExpress.Utils.HorzAlignment.Near;
                _slParticipants.AppearanceItemCaption.TextOptions.VAlignment = global::DevExpress.Utils.VertAlignment.Top;
                _slParticipants.AppearanceItemCaption.TextOptions.WordWrap = global::DevExpress.Utils.WordWrap.Wrap;
                _slParticipants.AppearanceItemCaptionDisabled.Font = new global::System.Drawing.Font("Microsoft Sans Serif", 8.25f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Point, (byte)0);
                _slParticipants.AppearanceItemCaptionDisabled.Options.UseFont = true;
                _slParticipants.Location = new global::System.Drawing.Point(92, 129);
                _slParticipants.Name = "_slParticipants";
                _slParticipants.OptionsTableLayoutItem.ColumnIndex = 1;
                _slParticipants.OptionsTableLayoutItem.RowIndex = 9;
                _slParticipants.Size = new global::System.Drawing.Size(92, 17);
                _slParticipants.TextSize = new global::System.Drawing.Size(88, 13);
                // 
                // EmptySpaceItem5
                // 
                _EmptySpaceItem5.AllowHotTrack = false;
                _EmptySpaceItem5.Location = new global::System.Drawing.Point(0, 119);
                _EmptySpaceItem5.Name = "_EmptySpaceItem5";
                _EmptySpaceItem5.OptionsTableLayoutItem.ColumnSpan = 2;
                _EmptySpaceItem5.OptionsTableLayoutItem.RowIndex = 8;
                _EmptySpaceItem5.Size = new global::System.Drawing.Size(184, 10);
                _EmptySpaceItem5.TextSize = new global::System.Drawing.Size(0, 0);
                // 
                // emptySpaceItem1
                // 
                emptySpaceItem1.AllowHotTrack = false;
                emptySpaceItem1.Location = new global::System.Drawing.Point(0, 34);
                emptySpaceItem1.Name = "emptySpaceItem1";
                emptySpaceItem1.Size = new global::System.Drawing.Size(277, 45);
                emptySpaceItem1.TextSize = new global::System.Drawing.Size(0, 0);
                // 
                // UserAppointmentFlyoutWithParticipants
                // 
                AutoScaleDimensions = new global::System.Drawing.SizeF(96f, 96f);
                AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Dpi;
                AutoSize = true;
                AutoSizeMode = global::System.Windows.Forms.AutoSizeMode.GrowAndShrink;
                Controls.Add(layoutControl1);
                Name = "UserAppointmentFlyoutWithParticipants";
                Size = new global::System.Drawing.Size(204, 166);
                ((global::System.ComponentModel.ISupportInitialize)layoutControl1).EndInit();
                layoutControl1.ResumeLayout(false);
                ((global::System.ComponentModel.ISupportInitialize)layoutControlGroup1).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_LayoutControlItem1).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem2).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slStartLabel).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slStart).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slEndLabel).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slEnd).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem4).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slReminderLabel).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slReminder).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem6).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_SimpleSeparator2).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_SimpleSeparator3).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slParticipantsLabel).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_slParticipants).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)_EmptySpaceItem5).EndInit();
                ((global::System.ComponentModel.ISupportInitialize)emptySpaceItem1).EndInit();
                ResumeLayout(false);
                PerformLayout();
            }

            private global::DevExpress.XtraLayout.LayoutControl layoutControl1;
            private global::DevExpress.XtraLayout.LayoutControlGroup layoutControlGroup1;
            private global::DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
            private global::DevExpress.XtraEditors.LabelControl _lblSubject;
            private global::DevExpress.XtraLayout.LayoutControlItem _LayoutControlItem1;
            private global::DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem2;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slStartLabel;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slStart;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slEndLabel;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slEnd;
            private global::DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem4;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slReminderLabel;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slReminder;
            private global::DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem6;
            private global::DevExpress.XtraLayout.SimpleSeparator _SimpleSeparator2;
            private global::DevExpress.XtraLayout.SimpleSeparator _SimpleSeparator3;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slParticipantsLabel;
            private global::DevExpress.XtraLayout.SimpleLabelItem _slParticipants;
            private global::DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem5;

            internal virtual global::DevExpress.XtraEditors.LabelControl lblSubject
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _lblSubject;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _lblSubject = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.LayoutControlItem LayoutControlItem1
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _LayoutControlItem1;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _LayoutControlItem1 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem2
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _EmptySpaceItem2;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _EmptySpaceItem2 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slStartLabel
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slStartLabel;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slStartLabel = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slStart
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slStart;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slStart = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slEndLabel
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slEndLabel;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slEndLabel = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slEnd
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slEnd;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slEnd = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem4
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _EmptySpaceItem4;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _EmptySpaceItem4 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slReminderLabel
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slReminderLabel;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slReminderLabel = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slReminder
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slReminder;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slReminder = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem6
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _EmptySpaceItem6;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _EmptySpaceItem6 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleSeparator SimpleSeparator2
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _SimpleSeparator2;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _SimpleSeparator2 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleSeparator SimpleSeparator3
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _SimpleSeparator3;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _SimpleSeparator3 = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slParticipantsLabel
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slParticipantsLabel;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slParticipantsLabel = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.SimpleLabelItem slParticipants
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _slParticipants;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _slParticipants = value;
                }
            }

            internal virtual global::DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem5
            {
                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    return _EmptySpaceItem5;
                }

                [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    _EmptySpaceItem5 = value;
                }
            }
        }
    
}
