// Stand-in for the outside DevExpress library (DevExpress.XtraEditors): value editors and their Properties objects.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.Repository
{
	public class MaskSettings
	{
		private readonly Dictionary<string, object> mValues = new Dictionary<string, object>();
		internal Action Changed;
		public void Set(string key, object value) { mValues[key] = value; Changed?.Invoke(); }
		internal string Mask => mValues.TryGetValue("mask", out object v) ? v as string : null;
	}

	// Settings of an editor; the editor applies them to the Windows Forms control it derives from.
	public class RepositoryItem : ISupportInitialize
	{
		private readonly Control mOwner;

		internal RepositoryItem(Control owner)
		{
			mOwner = owner;
			Appearance = new AppearanceObject(() => { if (mOwner != null) Appearance?.ApplyTo(mOwner); });
			MaskSettings.Changed = OnMaskChanged;
		}

		public AppearanceObject Appearance { get; }
		/// <summary>
		/// Buttons added here are kept but never shown, while DevExpress draws each one in the
		/// editor.
		/// </summary>
		public List<EditorButton> Buttons { get; } = new List<EditorButton>();
		public MaskSettings MaskSettings { get; } = new MaskSettings();
		/// <summary>
		/// Only stored in this stub and never applied to the control, whereas DevExpress draws the
		/// editor's border with it.
		/// </summary>
		public BorderStyles BorderStyle { get; set; }
		public void BeginInit() { }
		public void EndInit() { }
		internal virtual void OnMaskChanged() { }
	}

	public class RepositoryItemCheckEdit : RepositoryItem
	{
		private readonly CheckEdit mOwner;
		internal RepositoryItemCheckEdit(CheckEdit owner) : base(owner) { mOwner = owner; CheckBoxOptions = new CheckBoxOptions(owner); }
		public string Caption { get => mOwner.Text; set => mOwner.Text = value; }
		public CheckBoxOptions CheckBoxOptions { get; }
		public int RadioGroupIndex { get; set; } = -1;
	}

	public class CheckBoxOptions
	{
		private readonly CheckEdit mOwner;
		private CheckBoxStyle mStyle;
		internal CheckBoxOptions(CheckEdit owner) { mOwner = owner; }
		public CheckBoxStyle Style { get => mStyle; set { mStyle = value; mOwner.Invalidate(); } }
	}

	public class RepositoryItemDateEdit : RepositoryItem
	{
		internal RepositoryItemDateEdit(Control owner) : base(owner) { }
		public RepositoryItem CalendarTimeProperties { get; } = new RepositoryItem(null);
	}

	public class RepositoryItemTimeEdit : RepositoryItem
	{
		private readonly TimeEdit mOwner;
		internal RepositoryItemTimeEdit(TimeEdit owner) : base(owner) { mOwner = owner; }
		internal override void OnMaskChanged()
		{
			DateTimeFormatInfo f = CultureInfo.CurrentCulture.DateTimeFormat;
			// Only the mask "T" gives the long time pattern here, and any other mask falls back to
			// the short pattern, whereas DevExpress interprets the whole mask string.
			mOwner.CustomFormat = MaskSettings.Mask == "T" ? f.LongTimePattern : f.ShortTimePattern;
		}
	}

	public class RepositoryItemSpinEdit : RepositoryItem
	{
		private readonly SpinEdit mOwner;
		internal RepositoryItemSpinEdit(SpinEdit owner) : base(owner) { mOwner = owner; }
		public decimal MinValue { get => mOwner.Minimum; set => mOwner.Minimum = value; }
		public decimal MaxValue { get => mOwner.Maximum; set => mOwner.Maximum = value; }
		internal override void OnMaskChanged()
		{
			string mask = MaskSettings.Mask ?? "";
			// Only masks of the form N followed by digits count here, taken as decimal places
			// capped at 10, and any other mask gives no decimals, whereas DevExpress interprets
			// the whole numeric mask.
			mOwner.DecimalPlaces = mask.StartsWith("N") && int.TryParse(mask.Substring(1), out int n) ? Math.Min(n, 10) : 0;
		}
	}

	public class RepositoryItemRadioGroup : RepositoryItem
	{
		internal RepositoryItemRadioGroup(RadioGroup owner) : base(owner) { Items = new RadioGroupItemCollection(owner); }
		public RadioGroupItemCollection Items { get; }
	}

	public class RadioGroupItemCollection : List<RadioGroupItem>
	{
		private readonly RadioGroup mOwner;
		internal RadioGroupItemCollection(RadioGroup owner) { mOwner = owner; }
		/// <summary>
		/// Only AddRange rebuilds the buttons in this stub, so items changed through the inherited
		/// Add, Remove or Clear are not shown until the next AddRange, unlike DevExpress, where any
		/// change to Items updates the group.
		/// </summary>
		public new void AddRange(IEnumerable<RadioGroupItem> items) { base.AddRange(items); mOwner.BuildButtons(); }
	}

	public class RepositoryItemPictureEdit : RepositoryItem
	{
		internal RepositoryItemPictureEdit(Control owner) : base(owner) { }
		public CameraMenuItemVisibility ShowCameraMenuItem { get; set; }
	}
}

namespace DevExpress.XtraEditors
{
	internal static class EditValidation
	{
		private static readonly ErrorProvider ErrorProvider = new ErrorProvider();

		// After a cancelled validation the editor asks its InvalidValue handlers for the text and shows it.
		internal static void Validate(Control edit, CancelEventArgs e, InvalidValueExceptionEventHandler invalidValue)
		{
			string text = "";
			if (e.Cancel)
			{
				var args = new InvalidValueExceptionEventArgs("Invalid value");
				invalidValue?.Invoke(edit, args);
				text = args.ErrorText;
			}
			ErrorProvider.SetError(edit, text);
		}
	}

	public class CheckEdit : CheckBox
	{
		public CheckEdit() { Properties = new RepositoryItemCheckEdit(this); }

		public RepositoryItemCheckEdit Properties { get; }
		public event EventHandler EditValueChanged;
		public object EditValue { get => Checked; set => Checked = value is bool b && b; }
		private bool IsRadio => Properties.CheckBoxOptions.Style == CheckBoxStyle.Radio || Properties.RadioGroupIndex >= 0;

		protected override void OnCheckedChanged(EventArgs e)
		{
			base.OnCheckedChanged(e);
			// Checks in one radio group of the same parent exclude each other.
			if (Checked && Properties.RadioGroupIndex >= 0 && Parent != null)
			{
				foreach (Control c in Parent.Controls)
				{
					if (c != this && c is CheckEdit other && other.Properties.RadioGroupIndex == Properties.RadioGroupIndex) other.Checked = false;
				}
			}
			EditValueChanged?.Invoke(this, EventArgs.Empty);
		}

		// A radio is checked by a click but not cleared by one.
		protected override void OnClick(EventArgs e)
		{
			AutoCheck = !IsRadio;
			if (IsRadio) Checked = true;
			base.OnClick(e);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if (!IsRadio) { base.OnPaint(e); return; }
			e.Graphics.Clear(BackColor);
			var state = Checked ? System.Windows.Forms.VisualStyles.RadioButtonState.CheckedNormal : System.Windows.Forms.VisualStyles.RadioButtonState.UncheckedNormal;
			Size glyph = RadioButtonRenderer.GetGlyphSize(e.Graphics, state);
			RadioButtonRenderer.DrawRadioButton(e.Graphics, new Point(0, (Height - glyph.Height) / 2), state);
			TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(glyph.Width + 3, 0, Width - glyph.Width - 3, Height), ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
		}
	}

	public class DateEdit : DateTimePicker
	{
		public DateEdit() { Format = DateTimePickerFormat.Short; Properties = new RepositoryItemDateEdit(this); }

		public RepositoryItemDateEdit Properties { get; }
		public event EventHandler EditValueChanged;
		public event InvalidValueExceptionEventHandler InvalidValue;
		public DateTime DateTime { get => Value; set => Value = value < MinDate ? MinDate : value > MaxDate ? MaxDate : value; }
		public object EditValue { get => Value; set { if (value is DateTime d) DateTime = d; } }

		protected override void OnValueChanged(EventArgs e) { base.OnValueChanged(e); EditValueChanged?.Invoke(this, e); }
		protected override void OnValidating(CancelEventArgs e) { base.OnValidating(e); EditValidation.Validate(this, e, InvalidValue); }
	}

	public class TimeEdit : DateTimePicker
	{
		public TimeEdit()
		{
			Format = DateTimePickerFormat.Custom;
			ShowUpDown = true;
			Properties = new RepositoryItemTimeEdit(this);
			Properties.MaskSettings.Set("mask", "t");
		}

		public RepositoryItemTimeEdit Properties { get; }
		public event EventHandler EditValueChanged;
		public event InvalidValueExceptionEventHandler InvalidValue;
		public DateTime Time { get => Value; set => Value = value < MinDate ? MinDate : value > MaxDate ? MaxDate : value; }
		public object EditValue { get => Value; set { if (value is DateTime d) Time = d; } }

		protected override void OnValueChanged(EventArgs e) { base.OnValueChanged(e); EditValueChanged?.Invoke(this, e); }
		protected override void OnValidating(CancelEventArgs e) { base.OnValidating(e); EditValidation.Validate(this, e, InvalidValue); }
	}

	public class SpinEdit : NumericUpDown
	{
		public SpinEdit() { Properties = new RepositoryItemSpinEdit(this); }

		public RepositoryItemSpinEdit Properties { get; }
		public event EventHandler EditValueChanged;
		public event InvalidValueExceptionEventHandler InvalidValue;

		// Values outside MinValue..MaxValue are brought into that range, as the user could not type them either.
		public object EditValue
		{
			get => Value;
			set { decimal d = System.Convert.ToDecimal(value ?? 0m); Value = Math.Max(Minimum, Math.Min(Maximum, d)); }
		}

		protected override void OnValueChanged(EventArgs e) { base.OnValueChanged(e); EditValueChanged?.Invoke(this, e); }
		protected override void OnValidating(CancelEventArgs e) { base.OnValidating(e); EditValidation.Validate(this, e, InvalidValue); }
	}

	// One radio button per item of Properties.Items, stacked from the top.
	public class RadioGroup : Panel
	{
		private readonly List<RadioButton> mButtons = new List<RadioButton>();

		public RadioGroup() { Properties = new RepositoryItemRadioGroup(this); }

		public RepositoryItemRadioGroup Properties { get; }

		public int SelectedIndex
		{
			get => mButtons.FindIndex(b => b.Checked);
			set { for (int i = 0; i < mButtons.Count; i++) mButtons[i].Checked = i == value; }
		}

		internal void BuildButtons()
		{
			foreach (RadioButton b in mButtons) { Controls.Remove(b); b.Dispose(); }
			mButtons.Clear();
			int height = Math.Max(20, Properties.Items.Count == 0 ? 20 : Height / Properties.Items.Count);
			for (int i = 0; i < Properties.Items.Count; i++)
			{
				RadioGroupItem item = Properties.Items[i];
				var b = new RadioButton { Text = item.Description, Enabled = item.Enabled, Location = new Point(2, i * height), Size = new Size(Math.Max(20, Width - 4), height) };
				mButtons.Add(b);
				Controls.Add(b);
			}
		}

		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			int height = mButtons.Count == 0 ? 0 : Math.Max(20, Height / mButtons.Count);
			for (int i = 0; i < mButtons.Count; i++) mButtons[i].SetBounds(2, i * height, Math.Max(20, Width - 4), height);
		}
	}

	public class PictureEdit : PictureBox
	{
		public PictureEdit() { SizeMode = PictureBoxSizeMode.Zoom; Properties = new RepositoryItemPictureEdit(this); }
		public RepositoryItemPictureEdit Properties { get; }
	}

	public class ListBoxControl : ListBox, ISupportInitialize
	{
		public void BeginInit() { BeginUpdate(); }
		public void EndInit() { EndUpdate(); }
		public string GetItemText(int index) => GetItemText(Items[index]);
		public void UnSelectAll() { ClearSelected(); }

		public void SelectAll()
		{
			BeginUpdate();
			for (int i = 0; i < Items.Count; i++) SetSelected(i, true);
			EndUpdate();
		}

		public new List<int> SelectedIndices
		{
			get { var list = new List<int>(); foreach (int i in base.SelectedIndices) list.Add(i); return list; }
		}
	}

	// List box whose items show an image of ImageList in front of their description.
	public class ImageListBoxControl : ListBox
	{
		public ImageListBoxControl()
		{
			DrawMode = DrawMode.OwnerDrawFixed;
			ItemHeight = 18;
			Items = new ImageListBoxItemCollection(base.Items);
		}

		public ImageList ImageList { get; set; }
		public new ImageListBoxItemCollection Items { get; }

		protected override void OnDrawItem(DrawItemEventArgs e)
		{
			e.DrawBackground();
			if (e.Index < 0 || e.Index >= Items.Count) return;
			ImageListBoxItem item = Items[e.Index];
			int x = e.Bounds.Left + 2;
			if (ImageList != null && item.ImageIndex >= 0 && item.ImageIndex < ImageList.Images.Count)
			{
				ImageList.Draw(e.Graphics, x, e.Bounds.Top + (e.Bounds.Height - ImageList.ImageSize.Height) / 2, item.ImageIndex);
				x += ImageList.ImageSize.Width + 3;
			}
			TextRenderer.DrawText(e.Graphics, item.Description, e.Font, new Rectangle(x, e.Bounds.Top, e.Bounds.Right - x, e.Bounds.Height), e.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
			e.DrawFocusRectangle();
		}
	}
}
