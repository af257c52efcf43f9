namespace RenvaTix.GUI.UserControls.AppointmentFlyouts.UserAppointments
{
	public partial class UserAllDayAppointmentFlyoutWithParticipants : DevExpress.XtraEditors.XtraUserControl
	{
		[global::System.Diagnostics.DebuggerNonUserCode()]
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		[global::System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			DevExpress.XtraLayout.ColumnDefinition column = new DevExpress.XtraLayout.ColumnDefinition();
			DevExpress.XtraLayout.ColumnDefinition columnDefinition1 = new DevExpress.XtraLayout.ColumnDefinition();
			DevExpress.XtraLayout.RowDefinition row = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition1 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition2 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition3 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition4 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition5 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition6 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition7 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition8 = new DevExpress.XtraLayout.RowDefinition();
			DevExpress.XtraLayout.RowDefinition rowDefinition9 = new DevExpress.XtraLayout.RowDefinition();

			this.layoutControl1 = new DevExpress.XtraLayout.LayoutControl();
			this._lblSubject = new DevExpress.XtraEditors.LabelControl();
			this.layoutControlGroup1 = new DevExpress.XtraLayout.LayoutControlGroup();
			this._LayoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
			this._EmptySpaceItem2 = new DevExpress.XtraLayout.EmptySpaceItem();
			this._slStartLabel = new DevExpress.XtraLayout.SimpleLabelItem();
			this._slStart = new DevExpress.XtraLayout.SimpleLabelItem();
			this._slEndLabel = new DevExpress.XtraLayout.SimpleLabelItem();
			this._slEnd = new DevExpress.XtraLayout.SimpleLabelItem();
			this._EmptySpaceItem4 = new DevExpress.XtraLayout.EmptySpaceItem();
			this._slReminderLabel = new DevExpress.XtraLayout.SimpleLabelItem();
			this._slReminder = new DevExpress.XtraLayout.SimpleLabelItem();
			this._EmptySpaceItem6 = new DevExpress.XtraLayout.EmptySpaceItem();
			this._SimpleSeparator2 = new DevExpress.XtraLayout.SimpleSeparator();
			this._SimpleSeparator3 = new DevExpress.XtraLayout.SimpleSeparator();
			this._slParticipantsLabel = new DevExpress.XtraLayout.SimpleLabelItem();
			this._slParticipants = new DevExpress.XtraLayout.SimpleLabelItem();
			this._EmptySpaceItem5 = new DevExpress.XtraLayout.EmptySpaceItem();
			this.emptySpaceItem1 = new DevExpress.XtraLayout.EmptySpaceItem();
			this.layoutControl1.BeginInit();
			this.layoutControl1.SuspendLayout();
			this.layoutControlGroup1.BeginInit();
			this._LayoutControlItem1.BeginInit();
			this._EmptySpaceItem2.BeginInit();
			this._slStartLabel.BeginInit();
			this._slStart.BeginInit();
			this._slEndLabel.BeginInit();
			this._slEnd.BeginInit();
			this._EmptySpaceItem4.BeginInit();
			this._slReminderLabel.BeginInit();
			this._slReminder.BeginInit();
			this._EmptySpaceItem6.BeginInit();
			this._SimpleSeparator2.BeginInit();
			this._SimpleSeparator3.BeginInit();
			this._slParticipantsLabel.BeginInit();
			this._slParticipants.BeginInit();
			this._EmptySpaceItem5.BeginInit();
			this.emptySpaceItem1.BeginInit();
			this.SuspendLayout();
			//
			//LayoutControl1
			//
			this.layoutControl1.AutoSize = true;
			this.layoutControl1.Controls.Add(this._lblSubject);
			this.layoutControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.layoutControl1.Location = new System.Drawing.Point(0, 0);
			this.layoutControl1.Name = "layoutControl1";
			this.layoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(650, 170, 650, 400);
			this.layoutControl1.Root = this.layoutControlGroup1;
			this.layoutControl1.Size = new System.Drawing.Size(178, 166);
			this.layoutControl1.TabIndex = 0;
			this.layoutControl1.Text = "layoutControl1";

			//
			//_lblSubject
			//
			this._lblSubject.Appearance.BorderColor = System.Drawing.SystemColors.ControlDark;
			this._lblSubject.Appearance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._lblSubject.Appearance.Options.UseBackColor = true;
			this._lblSubject.Appearance.Options.UseBorderColor = true;
			this._lblSubject.Appearance.Options.UseFont = true;
			this._lblSubject.Appearance.Options.UseTextOptions = true;
			this._lblSubject.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near;
			this._lblSubject.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center;
			this._lblSubject.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap;
			this._lblSubject.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical;
			this._lblSubject.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
			this._lblSubject.Location = new System.Drawing.Point(12, 12);
			this._lblSubject.Name = "_lblSubject";
			this._lblSubject.Padding = new System.Windows.Forms.Padding(8, 10, 10, 8);
			this._lblSubject.Size = new System.Drawing.Size(154, 33);
			this._lblSubject.StyleController = this.layoutControl1;
			this._lblSubject.TabIndex = 4;
			this._lblSubject.Text = "lblSubject";
			//
			//LayoutControlGroup1
			//
			this.layoutControlGroup1.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
			this.layoutControlGroup1.GroupBordersVisible = false;
			this.layoutControlGroup1.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
			this._LayoutControlItem1,
			this._EmptySpaceItem2,
			this._slStartLabel,
			this._slStart,
			this._slEndLabel,
			this._slEnd,
			this._EmptySpaceItem4,
			this._slReminderLabel,
			this._slReminder,
			this._EmptySpaceItem6,
			this._SimpleSeparator2,
			this._SimpleSeparator3,
			this._slParticipantsLabel,
			this._slParticipants,
			this._EmptySpaceItem5});
			this.layoutControlGroup1.LayoutMode = DevExpress.XtraLayout.Utils.LayoutMode.Table;
			this.layoutControlGroup1.Name = "Root";

			//
			//layoutControlGroup1_OptionsTableLayoutGroup_ColumnDefinitions
			//
			column.SizeType = System.Windows.Forms.SizeType.Percent;
			column.Width = 100;
			columnDefinition1.SizeType = System.Windows.Forms.SizeType.Percent;
			columnDefinition1.Width = 100;

			this.layoutControlGroup1.OptionsTableLayoutGroup.ColumnDefinitions.AddRange(new DevExpress.XtraLayout.ColumnDefinition[] {
			column,columnDefinition1});

			//
			//layoutControlGroup1_OptionsTableLayoutGroup_RowDefinitions
			//
			row.Height = 37;
			row.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition1.Height = 10;
			rowDefinition1.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition2.Height = 17;
			rowDefinition2.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition3.Height = 17;
			rowDefinition3.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition4.Height = 10;
			rowDefinition4.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition5.Height = 17;
			rowDefinition5.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition6.Height = 10;
			rowDefinition6.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition7.Height = 1;
			rowDefinition7.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition8.Height = 10;
			rowDefinition8.SizeType = System.Windows.Forms.SizeType.AutoSize;
			rowDefinition9.Height = 17;
			rowDefinition9.SizeType = System.Windows.Forms.SizeType.AutoSize;

			this.layoutControlGroup1.OptionsTableLayoutGroup.RowDefinitions.AddRange(new DevExpress.XtraLayout.RowDefinition[] {
			row,rowDefinition1,rowDefinition2,rowDefinition3,rowDefinition4,rowDefinition5,rowDefinition6,rowDefinition7,rowDefinition8,rowDefinition9});

			//
			//LayoutControlGroup1
			//
			this.layoutControlGroup1.Size = new System.Drawing.Size(178, 166);
			//
			//_LayoutControlItem1
			//
			this._LayoutControlItem1.Control = this._lblSubject;
			this._LayoutControlItem1.Location = new System.Drawing.Point(0, 0);
			this._LayoutControlItem1.Name = "_LayoutControlItem1";
			this._LayoutControlItem1.OptionsTableLayoutItem.ColumnSpan = 2;
			this._LayoutControlItem1.Size = new System.Drawing.Size(158, 37);
			this._LayoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
			this._LayoutControlItem1.TextVisible = false;
			//
			//_EmptySpaceItem2
			//
			this._EmptySpaceItem2.AllowHotTrack = false;
			this._EmptySpaceItem2.Location = new System.Drawing.Point(0, 37);
			this._EmptySpaceItem2.Name = "_EmptySpaceItem2";
			this._EmptySpaceItem2.OptionsTableLayoutItem.ColumnSpan = 2;
			this._EmptySpaceItem2.OptionsTableLayoutItem.RowIndex = 1;
			this._EmptySpaceItem2.Size = new System.Drawing.Size(158, 10);
			this._EmptySpaceItem2.TextSize = new System.Drawing.Size(0, 0);
			//
			//_slStartLabel
			//
			this._slStartLabel.AllowHotTrack = false;
			this._slStartLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slStartLabel.AppearanceItemCaption.Options.UseFont = true;
			this._slStartLabel.AppearanceItemCaptionDisabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slStartLabel.AppearanceItemCaptionDisabled.Options.UseFont = true;
			this._slStartLabel.Location = new System.Drawing.Point(0, 47);
			this._slStartLabel.Name = "_slStartLabel";
			this._slStartLabel.OptionsTableLayoutItem.RowIndex = 2;
			this._slStartLabel.Size = new System.Drawing.Size(79, 17);
			this._slStartLabel.Text = "%Start:";
			this._slStartLabel.TextSize = new System.Drawing.Size(75, 13);
			//
			//_slStart
			//
			this._slStart.AllowHotTrack = false;
			this._slStart.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slStart.AppearanceItemCaption.Options.UseFont = true;
			this._slStart.Location = new System.Drawing.Point(79, 47);
			this._slStart.Name = "_slStart";
			this._slStart.OptionsTableLayoutItem.ColumnIndex = 1;
			this._slStart.OptionsTableLayoutItem.RowIndex = 2;
			this._slStart.Size = new System.Drawing.Size(79, 17);
			this._slStart.Text = "LabelStart";
			this._slStart.TextSize = new System.Drawing.Size(75, 13);
			//
			//_slEndLabel
			//
			this._slEndLabel.AllowHotTrack = false;
			this._slEndLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold);
			this._slEndLabel.AppearanceItemCaption.Options.UseFont = true;
			this._slEndLabel.CustomizationFormText = "%Ende:";
			this._slEndLabel.Location = new System.Drawing.Point(0, 64);
			this._slEndLabel.Name = "_slEndLabel";
			this._slEndLabel.OptionsTableLayoutItem.RowIndex = 3;
			this._slEndLabel.Size = new System.Drawing.Size(79, 17);
			this._slEndLabel.Text = "%Ende:";
			this._slEndLabel.TextSize = new System.Drawing.Size(75, 13);
			//
			//_slEnd
			//
			this._slEnd.AllowHotTrack = false;
			this._slEnd.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slEnd.AppearanceItemCaption.Options.UseFont = true;
			this._slEnd.Location = new System.Drawing.Point(79, 64);
			this._slEnd.Name = "_slEnd";
			this._slEnd.OptionsTableLayoutItem.ColumnIndex = 1;
			this._slEnd.OptionsTableLayoutItem.RowIndex = 3;
			this._slEnd.Size = new System.Drawing.Size(79, 17);
			this._slEnd.Text = "LabelEnd";
			this._slEnd.TextSize = new System.Drawing.Size(75, 13);
			//
			//_EmptySpaceItem4
			//
			this._EmptySpaceItem4.AllowHotTrack = false;
			this._EmptySpaceItem4.Location = new System.Drawing.Point(0, 81);
			this._EmptySpaceItem4.Name = "_EmptySpaceItem4";
			this._EmptySpaceItem4.OptionsTableLayoutItem.ColumnSpan = 2;
			this._EmptySpaceItem4.OptionsTableLayoutItem.RowIndex = 4;
			this._EmptySpaceItem4.Size = new System.Drawing.Size(158, 10);
			this._EmptySpaceItem4.TextSize = new System.Drawing.Size(0, 0);
			//
			//_slReminderLabel
			//
			this._slReminderLabel.AllowHotTrack = false;
			this._slReminderLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold);
			this._slReminderLabel.AppearanceItemCaption.Options.UseFont = true;
			this._slReminderLabel.Location = new System.Drawing.Point(0, 91);
			this._slReminderLabel.Name = "_slReminderLabel";
			this._slReminderLabel.OptionsTableLayoutItem.RowIndex = 5;
			this._slReminderLabel.Size = new System.Drawing.Size(79, 17);
			this._slReminderLabel.Text = "%Erinnerung:";
			this._slReminderLabel.TextSize = new System.Drawing.Size(75, 13);
			//
			//_slReminder
			//
			this._slReminder.AllowHotTrack = false;
			this._slReminder.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f);
			this._slReminder.AppearanceItemCaption.Options.UseFont = true;
			this._slReminder.Location = new System.Drawing.Point(79, 91);
			this._slReminder.Name = "_slReminder";
			this._slReminder.OptionsTableLayoutItem.ColumnIndex = 1;
			this._slReminder.OptionsTableLayoutItem.RowIndex = 5;
			this._slReminder.Size = new System.Drawing.Size(79, 17);
			this._slReminder.Text = "LabelR";
			this._slReminder.TextSize = new System.Drawing.Size(75, 13);
			//
			//_EmptySpaceItem6
			//
			this._EmptySpaceItem6.AllowHotTrack = false;
			this._EmptySpaceItem6.Location = new System.Drawing.Point(0, 108);
			this._EmptySpaceItem6.Name = "_EmptySpaceItem6";
			this._EmptySpaceItem6.OptionsTableLayoutItem.ColumnSpan = 2;
			this._EmptySpaceItem6.OptionsTableLayoutItem.RowIndex = 6;
			this._EmptySpaceItem6.Size = new System.Drawing.Size(158, 10);
			this._EmptySpaceItem6.TextSize = new System.Drawing.Size(0, 0);
			//
			//_SimpleSeparator2
			//
			this._SimpleSeparator2.AllowHotTrack = false;
			this._SimpleSeparator2.Location = new System.Drawing.Point(0, 118);
			this._SimpleSeparator2.Name = "_SimpleSeparator2";
			this._SimpleSeparator2.OptionsTableLayoutItem.RowIndex = 7;
			this._SimpleSeparator2.Size = new System.Drawing.Size(79, 1);
			//
			//_SimpleSeparator3
			//
			this._SimpleSeparator3.AllowHotTrack = false;
			this._SimpleSeparator3.Location = new System.Drawing.Point(79, 118);
			this._SimpleSeparator3.Name = "_SimpleSeparator3";
			this._SimpleSeparator3.OptionsTableLayoutItem.ColumnIndex = 1;
			this._SimpleSeparator3.OptionsTableLayoutItem.RowIndex = 7;
			this._SimpleSeparator3.Size = new System.Drawing.Size(79, 1);
			//
			//_slParticipantsLabel
			//
			this._slParticipantsLabel.AllowHide = false;
			this._slParticipantsLabel.AllowHotTrack = false;
			this._slParticipantsLabel.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold);
			this._slParticipantsLabel.AppearanceItemCaption.Options.UseFont = true;
			this._slParticipantsLabel.AppearanceItemCaption.Options.UseTextOptions = true;
			this._slParticipantsLabel.AppearanceItemCaption.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near;
			this._slParticipantsLabel.AppearanceItemCaption.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top;
			this._slParticipantsLabel.AppearanceItemCaption.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap;
			this._slParticipantsLabel.AppearanceItemCaptionDisabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slParticipantsLabel.AppearanceItemCaptionDisabled.Options.UseFont = true;
			this._slParticipantsLabel.Location = new System.Drawing.Point(0, 129);
			this._slParticipantsLabel.Name = "_slParticipantsLabel";
			this._slParticipantsLabel.OptionsTableLayoutItem.RowIndex = 9;
			this._slParticipantsLabel.Size = new System.Drawing.Size(79, 17);
			this._slParticipantsLabel.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.SupportHorzAlignment;
			this._slParticipantsLabel.Text = "%Teilnehmer:";
			this._slParticipantsLabel.TextSize = new System.Drawing.Size(75, 13);
			//
			//_slParticipants
			//
			this._slParticipants.AllowHotTrack = false;
			this._slParticipants.AppearanceItemCaption.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slParticipants.AppearanceItemCaption.Options.UseFont = true;
			this._slParticipants.AppearanceItemCaption.Options.UseTextOptions = true;
			this._slParticipants.AppearanceItemCaption.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near;
			this._slParticipants.AppearanceItemCaption.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top;
			this._slParticipants.AppearanceItemCaption.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap;
			this._slParticipants.AppearanceItemCaptionDisabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, System.Convert.ToByte(0));
			this._slParticipants.AppearanceItemCaptionDisabled.Options.UseFont = true;
			this._slParticipants.Location = new System.Drawing.Point(79, 129);
			this._slParticipants.Name = "_slParticipants";
			this._slParticipants.OptionsTableLayoutItem.ColumnIndex = 1;
			this._slParticipants.OptionsTableLayoutItem.RowIndex = 9;
			this._slParticipants.Size = new System.Drawing.Size(79, 17);
			this._slParticipants.Text = "LabelslP";
			this._slParticipants.TextSize = new System.Drawing.Size(75, 13);
			//
			//_EmptySpaceItem5
			//
			this._EmptySpaceItem5.AllowHotTrack = false;
			this._EmptySpaceItem5.Location = new System.Drawing.Point(0, 119);
			this._EmptySpaceItem5.Name = "_EmptySpaceItem5";
			this._EmptySpaceItem5.OptionsTableLayoutItem.ColumnSpan = 2;
			this._EmptySpaceItem5.OptionsTableLayoutItem.RowIndex = 8;
			this._EmptySpaceItem5.Size = new System.Drawing.Size(158, 10);
			this._EmptySpaceItem5.TextSize = new System.Drawing.Size(0, 0);
			//
			//emptySpaceItem1
			//
			this.emptySpaceItem1.AllowHotTrack = false;
			this.emptySpaceItem1.Location = new System.Drawing.Point(0, 34);
			this.emptySpaceItem1.Name = "emptySpaceItem1";
			this.emptySpaceItem1.Size = new System.Drawing.Size(277, 45);
			this.emptySpaceItem1.TextSize = new System.Drawing.Size(0, 0);
			//
			//UserControl
			//
			this.AutoScaleDimensions = new System.Drawing.SizeF(96.0F, 96.0F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.Controls.Add(this.layoutControl1);
			this.Name = "UserAllDayAppointmentFlyoutWithParticipants";
			this.Size = new System.Drawing.Size(178, 166);
			this.layoutControl1.EndInit();
			this.layoutControl1.ResumeLayout(false);
			this.layoutControlGroup1.EndInit();
			this._LayoutControlItem1.EndInit();
			this._EmptySpaceItem2.EndInit();
			this._slStartLabel.EndInit();
			this._slStart.EndInit();
			this._slEndLabel.EndInit();
			this._slEnd.EndInit();
			this._EmptySpaceItem4.EndInit();
			this._slReminderLabel.EndInit();
			this._slReminder.EndInit();
			this._EmptySpaceItem6.EndInit();
			this._SimpleSeparator2.EndInit();
			this._SimpleSeparator3.EndInit();
			this._slParticipantsLabel.EndInit();
			this._slParticipants.EndInit();
			this._EmptySpaceItem5.EndInit();
			this.emptySpaceItem1.EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		private System.ComponentModel.IContainer components;

		private DevExpress.XtraLayout.LayoutControl layoutControl1;
		private DevExpress.XtraLayout.LayoutControlGroup layoutControlGroup1;
		private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
		internal virtual DevExpress.XtraEditors.LabelControl lblSubject
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _lblSubject;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_lblSubject = value;
			}
		}
		private DevExpress.XtraEditors.LabelControl _lblSubject;
		internal virtual DevExpress.XtraLayout.LayoutControlItem LayoutControlItem1
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _LayoutControlItem1;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_LayoutControlItem1 = value;
			}
		}
		private DevExpress.XtraLayout.LayoutControlItem _LayoutControlItem1;
		internal virtual DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem2
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _EmptySpaceItem2;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_EmptySpaceItem2 = value;
			}
		}
		private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem2;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slStartLabel
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slStartLabel;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slStartLabel = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slStartLabel;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slStart
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slStart;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slStart = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slStart;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slEndLabel
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slEndLabel;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slEndLabel = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slEndLabel;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slEnd
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slEnd;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slEnd = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slEnd;
		internal virtual DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem4
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _EmptySpaceItem4;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_EmptySpaceItem4 = value;
			}
		}
		private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem4;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slReminderLabel
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slReminderLabel;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slReminderLabel = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slReminderLabel;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slReminder
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slReminder;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slReminder = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slReminder;
		internal virtual DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem6
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _EmptySpaceItem6;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_EmptySpaceItem6 = value;
			}
		}
		private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem6;
		internal virtual DevExpress.XtraLayout.SimpleSeparator SimpleSeparator2
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _SimpleSeparator2;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_SimpleSeparator2 = value;
			}
		}
		private DevExpress.XtraLayout.SimpleSeparator _SimpleSeparator2;
		internal virtual DevExpress.XtraLayout.SimpleSeparator SimpleSeparator3
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _SimpleSeparator3;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_SimpleSeparator3 = value;
			}
		}
		private DevExpress.XtraLayout.SimpleSeparator _SimpleSeparator3;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slParticipantsLabel
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slParticipantsLabel;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slParticipantsLabel = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slParticipantsLabel;
		internal virtual DevExpress.XtraLayout.SimpleLabelItem slParticipants
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _slParticipants;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_slParticipants = value;
			}
		}
		private DevExpress.XtraLayout.SimpleLabelItem _slParticipants;
		internal virtual DevExpress.XtraLayout.EmptySpaceItem EmptySpaceItem5
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _EmptySpaceItem5;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				_EmptySpaceItem5 = value;
			}
		}
		private DevExpress.XtraLayout.EmptySpaceItem _EmptySpaceItem5;
	}
}
