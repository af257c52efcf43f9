// Stand-in for the outside DevExpress library (DevExpress.XtraEditors): panels, labels, buttons, forms, message box.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors
{
	public enum LabelAutoSizeMode { Default, None, Horizontal, Vertical }

	/// <summary>
	/// Only two of the DevExpress values exist here, while the library also offers placements such
	/// as LeftTop, TopCenter and RightCenter.
	/// </summary>
	public enum ImageAlignToText { None, LeftCenter }

	public class XtraUserControl : UserControl
	{
	}

	public class XtraForm : Form
	{
		private DevExpress.Skins.XtraForm.FormPainter mPainter;

		public XtraForm() { Appearance = new AppearanceObject(() => Appearance?.ApplyTo(this)); }

		public AppearanceObject Appearance { get; }

		protected virtual DevExpress.Skins.XtraForm.FormPainter CreateFormBorderPainter()
		{
			return new DevExpress.Skins.XtraForm.FormPainter(this, DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel);
		}

		protected override void OnPaintBackground(PaintEventArgs e)
		{
			base.OnPaintBackground(e);
			(mPainter ?? (mPainter = CreateFormBorderPainter()))?.Draw(e.Graphics);
		}
	}

	public static class XtraMessageBox
	{
		public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
		{
			// Shows the standard Windows Forms message box, not the skinned dialog that DevExpress
			// draws.
			return MessageBox.Show(owner, text, caption, buttons, icon);
		}
	}

	public class PanelControl : Panel, ISupportInitialize
	{
		private BorderStyles mBorderStyle;

		public PanelControl()
		{
			Appearance = new AppearanceObject(() => Appearance?.ApplyTo(this));
			BorderStyle = BorderStyles.Default;
		}

		public AppearanceObject Appearance { get; }

		public new BorderStyles BorderStyle
		{
			get => mBorderStyle;
			set { mBorderStyle = value; base.BorderStyle = value == BorderStyles.NoBorder ? System.Windows.Forms.BorderStyle.None : System.Windows.Forms.BorderStyle.FixedSingle; }
		}

		public void BeginInit() { SuspendLayout(); }
		public void EndInit() { ResumeLayout(); }
	}

	public class LabelControlImageOptions
	{
		private readonly LabelControl mOwner;
		private Image mImage;
		private ContentAlignment mAlignment = ContentAlignment.MiddleCenter;
		internal LabelControlImageOptions(LabelControl owner) { mOwner = owner; }
		public Image Image { get => mImage; set { mImage = value; mOwner.LayoutText(); } }
		public ContentAlignment Alignment { get => mAlignment; set { mAlignment = value; mOwner.LayoutText(); } }
	}

	// A label that can show an image beside its text and grow to fit its text (AutoSizeMode).
	public class LabelControl : Label
	{
		private LabelAutoSizeMode mAutoSizeMode;
		private ImageAlignToText mImageAlignToText;
		private int mIndent;
		private BorderStyles mBorderStyle;

		public LabelControl()
		{
			Appearance = new AppearanceObject(ApplyAppearance);
			ImageOptions = new LabelControlImageOptions(this);
			AutoSizeMode = LabelAutoSizeMode.Default;
		}

		public AppearanceObject Appearance { get; }
		public LabelControlImageOptions ImageOptions { get; }
		public bool AutoSizeInLayoutControl { get; set; }
		public object StyleController { get; set; }

		public LabelAutoSizeMode AutoSizeMode
		{
			get => mAutoSizeMode;
			set { mAutoSizeMode = value; AutoSize = value == LabelAutoSizeMode.Default || value == LabelAutoSizeMode.Horizontal; LayoutText(); }
		}

		public ImageAlignToText ImageAlignToText { get => mImageAlignToText; set { mImageAlignToText = value; LayoutText(); } }
		public int IndentBetweenImageAndText { get => mIndent; set { mIndent = value; LayoutText(); } }

		public new BorderStyles BorderStyle
		{
			get => mBorderStyle;
			set { mBorderStyle = value; base.BorderStyle = value == BorderStyles.Simple ? System.Windows.Forms.BorderStyle.FixedSingle : System.Windows.Forms.BorderStyle.None; }
		}

		private void ApplyAppearance()
		{
			Appearance?.ApplyTo(this);
			if (Appearance != null && Appearance.Options.UseTextOptions) TextAlign = Appearance.TextOptions.ToContentAlignment(TextAlign);
			LayoutText();
		}

		private int ImageSpace => ImageOptions?.Image != null && mImageAlignToText == ImageAlignToText.LeftCenter ? ImageOptions.Image.Width + mIndent : 0;

		internal void LayoutText()
		{
			if (ImageOptions == null) return;
			Image = mImageAlignToText == ImageAlignToText.None ? ImageOptions.Image : null;
			ImageAlign = ImageOptions.Alignment;
			if (mImageAlignToText == ImageAlignToText.LeftCenter) TextAlign = ContentAlignment.MiddleLeft;
			if (mAutoSizeMode == LabelAutoSizeMode.Vertical && Width > 0)
			{
				Height = GetPreferredSize(new Size(Width, 0)).Height;
			}
			Invalidate();
		}

		public override Size GetPreferredSize(Size proposedSize)
		{
			bool wrap = mAutoSizeMode == LabelAutoSizeMode.Vertical && Appearance.TextOptions.WordWrap != WordWrap.NoWrap;
			int width = wrap ? Math.Max(1, (proposedSize.Width > 0 ? proposedSize.Width : Width) - ImageSpace - Padding.Horizontal) : int.MaxValue;
			Size text = TextRenderer.MeasureText(Text, Font, new Size(width, int.MaxValue), wrap ? TextFormatFlags.WordBreak : TextFormatFlags.SingleLine);
			int imageHeight = ImageSpace > 0 ? ImageOptions.Image.Height : 0;
			return new Size(text.Width + ImageSpace + Padding.Horizontal, Math.Max(text.Height, imageHeight) + Padding.Vertical);
		}

		protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); LayoutText(); }
		protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); LayoutText(); }

		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			if (mAutoSizeMode == LabelAutoSizeMode.Vertical) { int h = GetPreferredSize(new Size(Width, 0)).Height; if (h != Height) Height = h; }
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			int space = ImageSpace;
			if (space == 0) { base.OnPaint(e); return; }
			Image image = ImageOptions.Image;
			Rectangle r = new Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal, Height - Padding.Vertical);
			e.Graphics.DrawImage(image, r.Left, r.Top + (r.Height - image.Height) / 2, image.Width, image.Height);
			TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(r.Left + space, r.Top, r.Width - space, r.Height), ForeColor,
				TextFormatFlags.VerticalCenter | TextFormatFlags.Left | TextFormatFlags.WordBreak);
		}
	}

	public class SimpleButton : Button
	{
		public SimpleButton() { Appearance = new AppearanceObject(() => Appearance?.ApplyTo(this)); }
		public AppearanceObject Appearance { get; }
	}
}

namespace DevExpress.XtraEditors.Controls
{
	public enum BorderStyles { Default, NoBorder, Simple }

	/// <summary>
	/// Only Combo exists here, while DevExpress also defines kinds such as Ellipsis, Plus, Minus
	/// and Delete.
	/// </summary>
	public enum ButtonPredefines { Combo }

	public enum CheckBoxStyle { Default, Radio }

	public enum CameraMenuItemVisibility { Auto }

	public class EditorButton
	{
		/// <summary>
		/// The kind is ignored in this stub, while DevExpress keeps it in the button's Kind
		/// property and draws a matching glyph.
		/// </summary>
		public EditorButton(ButtonPredefines kind) { }
	}

	public class InvalidValueExceptionEventArgs : EventArgs
	{
		public InvalidValueExceptionEventArgs(string errorText) { ErrorText = errorText; }
		public string ErrorText { get; set; }
	}

	public delegate void InvalidValueExceptionEventHandler(object sender, InvalidValueExceptionEventArgs e);

	public class RadioGroupItem
	{
		public RadioGroupItem(object value, string description, bool enabled, object tag, string accessibleName)
		{
			Value = value;
			Description = description;
			Enabled = enabled;
		}

		public object Value { get; }
		public string Description { get; }
		public bool Enabled { get; }
	}

	public class ImageListBoxItem
	{
		public ImageListBoxItem(object value, string description, int imageIndex)
		{
			Value = value;
			Description = description;
			ImageIndex = imageIndex;
		}

		public object Value { get; }
		public string Description { get; }
		public int ImageIndex { get; }
		public override string ToString() => Description;
	}

	public class ImageListBoxItemCollection
	{
		private readonly ListBox.ObjectCollection mItems;
		internal ImageListBoxItemCollection(ListBox.ObjectCollection items) { mItems = items; }
		public int Count => mItems.Count;
		public ImageListBoxItem this[int index] => (ImageListBoxItem)mItems[index];
		public void Add(ImageListBoxItem item) { mItems.Add(item); }
		internal void Remove(ImageListBoxItem item) { mItems.Remove(item); }
	}
}

namespace DevExpress.XtraEditors.DXErrorProvider
{
	public class DXErrorProvider : ErrorProvider
	{
	}
}
