// Stand-in for the outside DevExpress library (DevExpress.XtraLayout): a layout control that places its items in a table.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout.Utils
{
	public enum LayoutMode { Regular, Table }
}

namespace DevExpress.XtraLayout
{
	public enum SimpleLabelAutoSizeMode { None, Horizontal }

	public enum SizeConstraintsType { Default, Custom, SupportHorzAlignment }

	public class OptionsTableLayoutItem
	{
		public int RowIndex { get; set; }
		public int ColumnIndex { get; set; }
		public int ColumnSpan { get; set; } = 1;
	}

	public class ColumnDefinition
	{
		public SizeType SizeType { get; set; } = SizeType.Percent;
		public double Width { get; set; } = 100;
	}

	public class RowDefinition
	{
		public SizeType SizeType { get; set; } = SizeType.AutoSize;
		public double Height { get; set; } = 20;
	}

	public class OptionsTableLayoutGroup
	{
		public List<ColumnDefinition> ColumnDefinitions { get; } = new List<ColumnDefinition>();
		public List<RowDefinition> RowDefinitions { get; } = new List<RowDefinition>();
	}

	public class OptionsCustomizationForm
	{
		public Rectangle DesignTimeCustomizationFormPositionAndSize { get; set; }
	}

	public abstract class BaseLayoutItem : Component, ISupportInitialize
	{
		private string mText = "";

		protected BaseLayoutItem()
		{
			AppearanceItemCaption = new AppearanceObject(CaptionChanged);
			AppearanceItemCaptionDisabled = new AppearanceObject();
		}

		public string Name { get; set; }
		public Point Location { get; set; }
		public Size Size { get; set; }
		public Size TextSize { get; set; }
		public bool TextVisible { get; set; } = true;
		public bool AllowHotTrack { get; set; }
		public bool AllowHide { get; set; } = true;
		public string CustomizationFormText { get; set; }
		public SizeConstraintsType SizeConstraintsType { get; set; }
		public AppearanceObject AppearanceItemCaption { get; }
		public AppearanceObject AppearanceItemCaptionDisabled { get; }
		public OptionsTableLayoutItem OptionsTableLayoutItem { get; } = new OptionsTableLayoutItem();
		public string Text { get => mText; set { mText = value ?? ""; CaptionChanged(); } }
		public void BeginInit() { }
		public void EndInit() { }

		internal LayoutControl Owner;
		// The control that shows the item on the layout control, if any.
		internal virtual Control View => null;
		internal virtual Size PreferredSize(int width) => View == null ? Size : View.GetPreferredSize(new Size(width, 0)) + new Size(4, 4);

		protected virtual void CaptionChanged()
		{
			if (View is Label label)
			{
				AppearanceItemCaption?.ApplyTo(label);
				if (AppearanceItemCaption != null && AppearanceItemCaption.Options.UseTextOptions) label.TextAlign = AppearanceItemCaption.TextOptions.ToContentAlignment(label.TextAlign);
				label.Text = mText;
			}
			Owner?.PerformLayout();
		}
	}

	public class LayoutControlItem : BaseLayoutItem
	{
		private Control mControl;
		public Control Control { get => mControl; set { mControl = value; Owner?.Attach(this); } }
		internal override Control View => mControl;
	}

	public class SimpleLabelItem : BaseLayoutItem
	{
		private readonly Label mLabel = new Label { AutoSize = false, TextAlign = ContentAlignment.MiddleLeft };
		public SimpleLabelItem() { CaptionChanged(); }
		public SimpleLabelAutoSizeMode AutoSizeMode { get; set; }
		internal override Control View => mLabel;

		internal override Size PreferredSize(int width)
		{
			Size text = TextRenderer.MeasureText(Text, mLabel.Font);
			return new Size(Math.Max(text.Width, AutoSizeMode == SimpleLabelAutoSizeMode.Horizontal ? 0 : TextSize.Width) + 4, text.Height + 4);
		}
	}

	public class EmptySpaceItem : BaseLayoutItem
	{
	}

	public class SimpleSeparator : BaseLayoutItem
	{
		private readonly Label mLine = new Label { BackColor = SystemColors.ControlDark, Height = 1 };
		internal override Control View => mLine;
		internal override Size PreferredSize(int width) => new Size(1, 1);
	}

	public class LayoutItemCollection : List<BaseLayoutItem>
	{
		private readonly LayoutControlGroup mGroup;
		internal LayoutItemCollection(LayoutControlGroup group) { mGroup = group; }
		public new void AddRange(IEnumerable<BaseLayoutItem> items) { foreach (BaseLayoutItem item in items) { Add(item); mGroup.Owner?.Attach(item); } }
	}

	public class LayoutControlGroup : BaseLayoutItem
	{
		public LayoutControlGroup() { Items = new LayoutItemCollection(this); }
		public LayoutItemCollection Items { get; }
		public LayoutMode LayoutMode { get; set; }
		public OptionsTableLayoutGroup OptionsTableLayoutGroup { get; } = new OptionsTableLayoutGroup();
		public DefaultBoolean EnableIndentsWithoutBorders { get; set; }
		public bool GroupBordersVisible { get; set; } = true;
	}

	// Shows the items of Root: in table mode by their row and column, otherwise at their own location and size.
	public class LayoutControl : Panel, ISupportInitialize
	{
		private LayoutControlGroup mRoot;

		public OptionsCustomizationForm OptionsCustomizationForm { get; } = new OptionsCustomizationForm();

		public LayoutControlGroup Root
		{
			get => mRoot;
			set
			{
				mRoot = value;
				if (mRoot == null) return;
				mRoot.Owner = this;
				foreach (BaseLayoutItem item in mRoot.Items) Attach(item);
			}
		}

		public void BeginInit() { }
		public void EndInit() { PerformLayout(); }

		internal void Attach(BaseLayoutItem item)
		{
			item.Owner = this;
			if (item.View != null && !Controls.Contains(item.View)) Controls.Add(item.View);
			PerformLayout();
		}

		private int Indent => mRoot != null && (mRoot.GroupBordersVisible || mRoot.EnableIndentsWithoutBorders == DefaultBoolean.True) ? 10 : 0;

		// Column widths and row heights of the table for the given client width.
		private void Measure(int width, out int[] cols, out int[] rows)
		{
			OptionsTableLayoutGroup t = mRoot.OptionsTableLayoutGroup;
			int colCount = Math.Max(1, t.ColumnDefinitions.Count), rowCount = t.RowDefinitions.Count;
			foreach (BaseLayoutItem item in mRoot.Items) rowCount = Math.Max(rowCount, item.OptionsTableLayoutItem.RowIndex + 1);
			cols = new int[colCount];
			double percent = 0;
			int fixedWidth = 0;
			for (int c = 0; c < colCount; c++)
			{
				ColumnDefinition def = c < t.ColumnDefinitions.Count ? t.ColumnDefinitions[c] : new ColumnDefinition();
				if (def.SizeType == SizeType.Percent) percent += def.Width; else fixedWidth += cols[c] = (int)def.Width;
			}
			int rest = Math.Max(0, width - 2 * Indent - fixedWidth);
			for (int c = 0; c < colCount; c++)
			{
				ColumnDefinition def = c < t.ColumnDefinitions.Count ? t.ColumnDefinitions[c] : new ColumnDefinition();
				if (def.SizeType == SizeType.Percent && percent > 0) cols[c] = (int)(rest * def.Width / percent);
			}
			rows = new int[rowCount];
			for (int r = 0; r < rowCount; r++)
			{
				RowDefinition def = r < t.RowDefinitions.Count ? t.RowDefinitions[r] : new RowDefinition();
				bool any = false;
				if (def.SizeType == SizeType.AutoSize)
				{
					foreach (BaseLayoutItem item in mRoot.Items)
					{
						if (item.OptionsTableLayoutItem.RowIndex != r) continue;
						any = true;
						rows[r] = Math.Max(rows[r], item.PreferredSize(SpanWidth(cols, item)).Height);
					}
				}
				if (!any) rows[r] = (int)def.Height;
			}
		}

		private static int SpanWidth(int[] cols, BaseLayoutItem item)
		{
			int w = 0;
			for (int c = item.OptionsTableLayoutItem.ColumnIndex; c < Math.Min(cols.Length, item.OptionsTableLayoutItem.ColumnIndex + item.OptionsTableLayoutItem.ColumnSpan); c++) w += cols[c];
			return w;
		}

		public override Size GetPreferredSize(Size proposedSize)
		{
			if (mRoot == null || mRoot.LayoutMode != LayoutMode.Table) return base.GetPreferredSize(proposedSize);
			int colCount = Math.Max(1, mRoot.OptionsTableLayoutGroup.ColumnDefinitions.Count);
			int colWidth = 0;
			foreach (BaseLayoutItem item in mRoot.Items)
			{
				colWidth = Math.Max(colWidth, item.PreferredSize(0).Width / Math.Max(1, item.OptionsTableLayoutItem.ColumnSpan));
			}
			int width = colWidth * colCount + 2 * Indent;
			Measure(width, out _, out int[] rows);
			int height = 2 * Indent;
			foreach (int h in rows) height += h;
			return new Size(width, height);
		}

		protected override void OnLayout(LayoutEventArgs levent)
		{
			base.OnLayout(levent);
			if (mRoot == null) return;
			if (mRoot.LayoutMode != LayoutMode.Table)
			{
				foreach (BaseLayoutItem item in mRoot.Items) item.View?.SetBounds(item.Location.X + Indent, item.Location.Y + Indent, item.Size.Width, item.Size.Height);
				return;
			}
			Measure(ClientSize.Width, out int[] cols, out int[] rows);
			foreach (BaseLayoutItem item in mRoot.Items)
			{
				if (item.View == null) continue;
				OptionsTableLayoutItem o = item.OptionsTableLayoutItem;
				int x = Indent, y = Indent;
				for (int c = 0; c < Math.Min(o.ColumnIndex, cols.Length); c++) x += cols[c];
				for (int r = 0; r < Math.Min(o.RowIndex, rows.Length); r++) y += rows[r];
				int h = o.RowIndex < rows.Length ? rows[o.RowIndex] : 0;
				if (item is SimpleSeparator) item.View.SetBounds(x, y, SpanWidth(cols, item), 1);
				else item.View.SetBounds(x + 2, y + 2, Math.Max(0, SpanWidth(cols, item) - 4), Math.Max(0, h - 4));
			}
		}
	}
}
