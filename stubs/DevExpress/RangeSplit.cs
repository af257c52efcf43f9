// Stand-in for the outside DevExpress library (DevExpress.XtraEditors): range control and split container.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraEditors
{
	public class RangeControlRangeEventArgs : EventArgs
	{
	}

	public delegate void RangeChangedEventHandler(object sender, RangeControlRangeEventArgs range);

	// A track with a selected part (0..1 of its width) that the user drags by its body or its edges.
	public class RangeControl : Control, ISupportInitialize
	{
		private double mMin, mMax = 1;
		private int mDragMode, mDragX;
		private double mDragMin, mDragMax;

		public RangeControl()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
			Appearance = new AppearanceObject(() => Appearance?.ApplyTo(this));
		}

		public event RangeChangedEventHandler RangeChanged;
		public AppearanceObject Appearance { get; }
		public bool AnimateOnDataChange { get; set; }
		public bool FadeUnselectedArea { get; set; } = true;
		public bool ShowZoomScrollBar { get; set; }
		public double VisibleRangeMaximumScaleFactor { get; set; }
		public double VisibleRangeScaleFactor { get; set; }
		public void BeginInit() { }
		public void EndInit() { }

		private Rectangle Selection => new Rectangle((int)(mMin * Width), 0, Math.Max(1, (int)((mMax - mMin) * Width)), Height - 1);

		protected override void OnPaint(PaintEventArgs e)
		{
			e.Graphics.Clear(FadeUnselectedArea ? SystemColors.ControlDark : BackColor);
			Rectangle sel = Selection;
			e.Graphics.FillRectangle(SystemBrushes.Window, sel);
			e.Graphics.DrawRectangle(SystemPens.Highlight, sel);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			Rectangle sel = Selection;
			mDragMode = Math.Abs(e.X - sel.Left) < 5 ? 1 : Math.Abs(e.X - sel.Right) < 5 ? 2 : sel.Contains(e.Location) ? 3 : 0;
			mDragX = e.X;
			mDragMin = mMin;
			mDragMax = mMax;
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			if (mDragMode == 0 || Width == 0) return;
			double d = (e.X - mDragX) / (double)Width;
			if (mDragMode == 3) d = Math.Max(-mDragMin, Math.Min(1 - mDragMax, d));
			if (mDragMode != 2) mMin = Math.Max(0, Math.Min(mDragMax - 0.01, mDragMin + d));
			if (mDragMode != 1) mMax = Math.Min(1, Math.Max(mMin + 0.01, mDragMax + d));
			Invalidate();
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			if (mDragMode != 0 && (mMin != mDragMin || mMax != mDragMax)) RangeChanged?.Invoke(this, new RangeControlRangeEventArgs());
			mDragMode = 0;
		}
	}

	public enum SplitPanelVisibility { Both, Panel1, Panel2 }

	public class SplitGroupPanel : Panel, ISupportInitialize
	{
		public void BeginInit() { SuspendLayout(); }
		public void EndInit() { ResumeLayout(); }
	}

	// Two SplitGroupPanels with a Splitter between them on a plain panel: like the library's
	// control it is no ContainerControl, so a focused control inside stays the form's ActiveControl.
	public class SplitContainerControl : Panel, ISupportInitialize
	{
		private readonly Splitter moSplitter = new Splitter();
		private bool mbHorizontal = true;
		private SplitPanelVisibility mePanelVisibility = SplitPanelVisibility.Both;

		public SplitContainerControl()
		{
			Panel1 = new SplitGroupPanel();
			Panel2 = new SplitGroupPanel { Dock = DockStyle.Fill };
			// The last control docks first: Panel1 at the edge, the splitter beside it, Panel2 fills the rest.
			Controls.Add(Panel2);
			Controls.Add(moSplitter);
			Controls.Add(Panel1);
			Arrange();
		}

		public SplitGroupPanel Panel1 { get; }
		public SplitGroupPanel Panel2 { get; }

		// Horizontal: the panels stand side by side.
		public bool Horizontal
		{
			get => mbHorizontal;
			set { mbHorizontal = value; Arrange(); }
		}

		public bool IsSplitterFixed
		{
			get => !moSplitter.Enabled;
			set => moSplitter.Enabled = !value;
		}

		// The size of Panel1 across the split.
		public int SplitterPosition
		{
			get => Horizontal ? Panel1.Width : Panel1.Height;
			set { if (Horizontal) Panel1.Width = value; else Panel1.Height = value; }
		}

		public SplitPanelVisibility PanelVisibility
		{
			get => mePanelVisibility;
			set { mePanelVisibility = value; Arrange(); }
		}

		// A single visible panel fills the control.
		private void Arrange()
		{
			DockStyle leEdge = mbHorizontal ? DockStyle.Left : DockStyle.Top;
			Panel1.Visible = mePanelVisibility != SplitPanelVisibility.Panel2;
			Panel2.Visible = mePanelVisibility != SplitPanelVisibility.Panel1;
			moSplitter.Visible = mePanelVisibility == SplitPanelVisibility.Both;
			moSplitter.Dock = leEdge;
			Panel1.Dock = mePanelVisibility == SplitPanelVisibility.Both ? leEdge : DockStyle.Fill;
		}

		public void BeginInit() { SuspendLayout(); }
		public void EndInit() { ResumeLayout(); }
	}
}
