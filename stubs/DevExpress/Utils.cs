// Stand-in for the outside DevExpress library (DevExpress.Utils, LookAndFeel, Skins): appearance settings and helpers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils
{
	public enum DefaultBoolean { True, False, Default }

	public enum HorzAlignment { Default, Near, Center, Far }

	public enum VertAlignment { Default, Top, Center, Bottom }

	public enum WordWrap { Default, Wrap, NoWrap }

	public static class Exceptions
	{
		public static void ThrowArgumentException(string propName, object value)
		{
			throw new ArgumentException(string.Format("'{0}' is not a valid value for '{1}'.", value, propName), propName);
		}
	}

	public class AppearanceOptions
	{
		private readonly Action mChanged;
		private bool mUseFont, mUseBackColor, mUseForeColor, mUseBorderColor, mUseTextOptions;
		internal AppearanceOptions(Action changed) { mChanged = changed; }
		public bool UseFont { get => mUseFont; set { mUseFont = value; mChanged(); } }
		public bool UseBackColor { get => mUseBackColor; set { mUseBackColor = value; mChanged(); } }
		public bool UseForeColor { get => mUseForeColor; set { mUseForeColor = value; mChanged(); } }
		public bool UseBorderColor { get => mUseBorderColor; set { mUseBorderColor = value; mChanged(); } }
		public bool UseTextOptions { get => mUseTextOptions; set { mUseTextOptions = value; mChanged(); } }
	}

	public class TextOptions
	{
		private readonly Action mChanged;
		private HorzAlignment mH;
		private VertAlignment mV;
		private WordWrap mWrap;
		internal TextOptions(Action changed) { mChanged = changed; }
		public HorzAlignment HAlignment { get => mH; set { mH = value; mChanged(); } }
		public VertAlignment VAlignment { get => mV; set { mV = value; mChanged(); } }
		public WordWrap WordWrap { get => mWrap; set { mWrap = value; mChanged(); } }

		internal ContentAlignment ToContentAlignment(ContentAlignment fallback)
		{
			if (mH == HorzAlignment.Default && mV == VertAlignment.Default) return fallback;
			int col = mH == HorzAlignment.Center ? 1 : mH == HorzAlignment.Far ? 2 : 0;
			int row = mV == VertAlignment.Center ? 1 : mV == VertAlignment.Bottom ? 2 : 0;
			return (ContentAlignment)(1 << (row * 4 + col));
		}
	}

	// Colours, font and text options of a control or item; the owner applies what the Use* options switch on.
	public class AppearanceObject
	{
		private readonly Action mChanged;
		private Color mBackColor, mBackColor2, mForeColor, mBorderColor;
		private Font mFont;

		public AppearanceObject() : this(null) { }

		internal AppearanceObject(Action changed)
		{
			mChanged = changed ?? (() => { });
			Options = new AppearanceOptions(mChanged);
			TextOptions = new TextOptions(mChanged);
		}

		public Color BackColor { get => mBackColor; set { mBackColor = value; mChanged(); } }
		public Color BackColor2 { get => mBackColor2; set { mBackColor2 = value; mChanged(); } }
		public Color ForeColor { get => mForeColor; set { mForeColor = value; mChanged(); } }
		public Color BorderColor { get => mBorderColor; set { mBorderColor = value; mChanged(); } }
		public Font Font { get => mFont; set { mFont = value; mChanged(); } }
		public AppearanceOptions Options { get; }
		public TextOptions TextOptions { get; }

		internal void ApplyTo(Control c)
		{
			if (Options.UseBackColor && !mBackColor.IsEmpty) c.BackColor = mBackColor;
			if (Options.UseForeColor && !mForeColor.IsEmpty) c.ForeColor = mForeColor;
			if (Options.UseFont && mFont != null) c.Font = mFont;
		}
	}
}

namespace DevExpress.Utils.Menu
{
	public class DXMenuItem
	{
	}

	public class DXSubMenuItem : DXMenuItem
	{
		public List<DXMenuItem> Items { get; } = new List<DXMenuItem>();
	}

	// The scheduler's own menu; this stand-in brings no items of its own.
	public class DXPopupMenu : DXSubMenuItem
	{
	}
}

namespace DevExpress.Utils.Drawing
{
	public class GraphicsCache
	{
		public GraphicsCache(Graphics graphics) { Graphics = graphics; }
		public Graphics Graphics { get; }

		public void FillRectangle(Color color, Rectangle bounds)
		{
			using (var brush = new SolidBrush(color)) Graphics.FillRectangle(brush, bounds);
		}
	}
}

namespace DevExpress.Skins
{
	public interface ISkinProvider
	{
	}
}

namespace DevExpress.LookAndFeel
{
	public class UserLookAndFeel : DevExpress.Skins.ISkinProvider
	{
		public static UserLookAndFeel Default { get; } = new UserLookAndFeel();
		public UserLookAndFeel ActiveLookAndFeel => this;
	}
}

namespace DevExpress.Skins.XtraForm
{
	// Paints the caption band of an XtraForm; XtraForm calls Draw from its background painting.
	public class FormPainter
	{
		private readonly Control mOwner;

		public FormPainter(Control owner, ISkinProvider provider) { mOwner = owner; }

		// The system draws the window caption here, so the painter's band is the client area's top edge.
		protected Rectangle CaptionBounds => new Rectangle(0, 0, mOwner.ClientSize.Width, 0);

		internal void Draw(Graphics g) { DrawBackground(new DevExpress.Utils.Drawing.GraphicsCache(g)); }

		protected virtual void DrawBackground(DevExpress.Utils.Drawing.GraphicsCache cache)
		{
			cache.FillRectangle(mOwner.BackColor, CaptionBounds);
		}
	}
}
