/*
 * Takes a screenshot and shows it as a full-screen, borderless form on which random antialiased
 * lines are drawn until the user clicks. ScreenCapture asks user32 for a window's screen rectangle
 * and copies those screen pixels into a new bitmap. EETest.Go puts a start point and a drawing
 * mode on a new frmEETest and shows it modally. The form's constructor captures the desktop as its
 * background and keeps a copy in bmp1 for colour lookups. Each activation creates a Graphics for
 * the window and starts a timer; each tick draws ten segments of a random walk, and a click stops
 * the timer and closes the form, whose closing handler disposes that Graphics.
 */
using System.Drawing;
using System.Runtime.InteropServices;

namespace TorroBex.Handlers
{
    public class ScreenCapture
    {
        [DllImport("user32.dll", CallingConvention = CallingConvention.StdCall)]
        static extern nint GetForegroundWindow();
        
        [DllImport("user32.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern nint GetDesktopWindow();

        [DllImport("user32.dll", CallingConvention = CallingConvention.StdCall)]
        static extern nint GetWindowRect(nint hWnd, ref Rect rect);

        /// <summary>
        /// Captures the area of the desktop window's rectangle and returns the Bitmap from
        /// CaptureWindow typed as Image.
        /// </summary>
        public static Image CaptureDesktop() {
            return CaptureWindow(GetDesktopWindow());
        }

        public static Bitmap CaptureActiveWindow()
        {
            return CaptureWindow(GetForegroundWindow());
        }

        /// <summary>
        /// Copies what is on screen inside the window's outer rectangle, including anything
        /// overlapping it, into a bitmap of the same size. E.g. Left=100, Top=50, Right=900,
        /// Bottom=650 gives an 800×600 bitmap filled from screen point (100,50).
        /// </summary>
        public static Bitmap CaptureWindow(nint handle)
        {
            var oTmp = new Rect();

            GetWindowRect(handle, ref oTmp);

            Rectangle bounds = new Rectangle(oTmp.Left, oTmp.Top, oTmp.Right - oTmp.Left, oTmp.Bottom - oTmp.Top);
            var result = new Bitmap(bounds.Width, bounds.Height);
            using (Graphics g = Graphics.FromImage(result))
            {
                g.CopyFromScreen(new Point(bounds.Left, bounds.Top), Point.Empty, bounds.Size);
            }
            return result;
        }

        /// <summary>
        /// The field order Left, Top, Right, Bottom matches the Win32 RECT layout that
        /// GetWindowRect fills through the ref parameter, so reordering the fields would swap the
        /// coordinates.
        /// </summary>
        private struct Rect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }
    }

    /// <summary>
    /// Copies the start point and mode onto a new form and blocks in ShowDialog until that form
    /// closes.
    /// </summary>
    public class EETest
    {
        public void Go(int mode, int x, int y)
        {
            var oForm = new frmEETest();
            oForm.LastP.X = x;
            oForm.LastP.Y = y;
            oForm.Mode = mode;
            oForm.ShowDialog();
        }
    }

    public class frmEETest : System.Windows.Forms.Form
    {
        /// <summary>
        /// The desktop is captured before the form is shown, so the screenshot does not contain
        /// this form. bmp1 is a separate copy used for GetPixel and bounds checks, while the
        /// background image is stretched over the maximized form.
        /// </summary>
        public frmEETest()
        {
            this.InitializeComponent();
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.DoubleBuffered = true;
            this.SetStyle(System.Windows.Forms.ControlStyles.ResizeRedraw, true);
            this.WindowState= System.Windows.Forms.FormWindowState.Maximized;
            this.BackgroundImage = TorroBex.Handlers.ScreenCapture.CaptureDesktop(); 
            this.bmp1 = new System.Drawing.Bitmap(this.BackgroundImage);
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
        }

        /// <summary>
        /// Chooses the pen colour in DrawNext: 0 is translucent black, 1 is a contrast-shifted
        /// colour taken under the current point, and 2 is the colour under the mouse cursor. Any
        /// other value keeps the previous pen colour.
        /// </summary>
        public int Mode;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Timer timDo;

        /// <summary>
        /// The current end of the random walk, in pixels. DrawNext clamps it to the bmp1 bounds
        /// before each segment.
        /// </summary>
        public System.Drawing.Point LastP = new System.Drawing.Point(100, 100);

        /// <summary>
        /// Created in the Activated handler and disposed on closing. Lines drawn through it go
        /// straight to the window and are not stored in bmp1 or the background image.
        /// </summary>
        System.Drawing.Graphics pg1;
        System.Drawing.Bitmap bmp1;
        private System.Drawing.Brush b = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 0, 0,0));
        private System.Drawing.Pen p = new System.Drawing.Pen(System.Drawing.Color.FromArgb(0, 0, 0));
        private System.Windows.Forms.Timer timer1;
        System.Random rnd;
        /// <summary>
        /// The largest offset per axis for one segment: 15 at the start, 20 in normal phases and 6
        /// during a fine phase.
        /// </summary>
        int stepSize = 15;
        private int stepsAlternate;

        private void frmEETest_Load(object sender, System.EventArgs e)
        {
           
        }

        /// <summary>
        /// When the cursor's screen position lies strictly inside the bitmap, the walk jumps there,
        /// so the next segment starts at the cursor.
        /// </summary>
        private void frmEETest_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (System.Windows.Forms.Cursor.Position.X > 0)
            {
                if (System.Windows.Forms.Cursor.Position.Y > 0)
                {
                    if (System.Windows.Forms.Cursor.Position.X < bmp1.Width)
                    {
                        if (System.Windows.Forms.Cursor.Position.Y < bmp1.Height)
                        {
                            this.LastP.X = System.Windows.Forms.Cursor.Position.X;  
                            this.LastP.Y = System.Windows.Forms.Cursor.Position.Y;
                        }
                    }
                    
                }
            }
        }

        private void frmEETest_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            timDo.Stop();
            this.Close();
        }

        /// <summary>
        /// Moves each channel the given percentage of the way towards 255. E.g. R=100 at 20%:
        /// 255-100=155, 0.2*155=31, so R becomes 131. The result is always opaque.
        /// </summary>
        public System.Drawing.Color Lighten(System.Drawing.Color orig, int percent = 80)
        {
            var wildColor = 255 - orig.R;
            var wildGreen = 255 - orig.G;
            var wildBlue = 255 - orig.B;

            var newWildColor = System.Convert.ToInt32((percent / 100.0) * wildColor) + orig.R;
            var newWildGreen = System.Convert.ToInt32((percent / 100.0) * wildGreen) + orig.G;
            var newWildBlue = System.Convert.ToInt32((percent / 100.0) * wildBlue) + orig.B;

            return System.Drawing.Color.FromArgb(newWildColor, newWildGreen, newWildBlue);
        }

        /// <summary>
        /// Moves each channel the given percentage of the way towards 0. E.g. R=200 at 20% becomes
        /// 200-40=160.
        /// </summary>
        public System.Drawing.Color Darken(System.Drawing.Color orig, int percent = 80)
        {
            var newWildColor = orig.R - System.Convert.ToInt32((percent / 100.0) * orig.R);
            var newWildGreen = orig.G - System.Convert.ToInt32((percent / 100.0) * orig.G);
            var newWildBlue = orig.B - System.Convert.ToInt32((percent / 100.0) * orig.B);

            return System.Drawing.Color.FromArgb(newWildColor, newWildGreen, newWildBlue);
        }

        /// <summary>
        /// Adds one segment to the walk. It clamps the start point, picks the step-size phase,
        /// draws a random offset and a colour, reflects the end point back inside the form, draws
        /// the line and makes the end point the next start.
        /// </summary>
        private void DrawNext()
        {
            if (this.LastP.X < 0)
            {
                this.LastP.X = 0;
            }
            if (this.LastP.X >= bmp1.Width)
            {
                this.LastP.X = bmp1.Width - 1;
            }
            if (this.LastP.Y < 0)
            {
                this.LastP.Y = 0;
            }
            if (this.LastP.Y >= bmp1.Height)
            {
                this.LastP.Y=bmp1.Height - 1;
            }
            // rnd.Next(100) returns 96..99 about 4% of the time, which starts a fine phase of 500
            // segments with step 6. During that phase stepSize is already 6, so the phase cannot
            // restart. When the counter reaches 0, the step returns to 20.
            if (rnd.Next(100) > 95 && stepSize != 6)
            {
                stepSize = 6;
                stepsAlternate = 500;
            }
            else if (stepsAlternate == 0)
            {
                stepSize =20;
            }

            if (stepsAlternate > 0) stepsAlternate--;

            // The upper bound of Next is exclusive, so the +1 makes the range symmetric:
            // -stepSize..stepSize inclusive.
            int addX = rnd.Next(-stepSize, stepSize + 1);
            int addY = rnd.Next(-stepSize, stepSize + 1);
            var nextP = new System.Drawing.Point(this.LastP.X + addX, this.LastP.Y + addY);
            if(this.Mode == 0)
            {
                // Alpha 10..39 gives a faint black stroke that grows darker wherever the walk
                // crosses itself.
                p.Color = System.Drawing.Color.FromArgb(rnd.Next(10, 40), 0,0,0);
            }
            else if (this.Mode == 1)
            {
                // Bright samples are darkened and dark ones lightened by 20%, so the stroke stands
                // out slightly from the screenshot. A random alpha of 60..254 is then applied.
                p.Color = bmp1.GetPixel(this.LastP.X, this.LastP.Y);
                if (p.Color.GetBrightness() > 0.5)
                {
                    p.Color = Darken(p.Color, 20);
                }
                else
                {
                    p.Color = Lighten(p.Color, 20);
                }
                p.Color = System.Drawing.Color.FromArgb(rnd.Next(60,255), p.Color.R, p.Color.G, p.Color.B);
            }
            else if (this.Mode == 2)
            {
                // When the cursor is outside the bitmap, the pen keeps its previous colour.
                if (System.Windows.Forms.Cursor.Position.X > 0)
                {
                    if (System.Windows.Forms.Cursor.Position.Y > 0)
                    {
                        if (System.Windows.Forms.Cursor.Position.X < bmp1.Width)
                        {
                            if (System.Windows.Forms.Cursor.Position.Y < bmp1.Height)
                            {
                                p.Color = bmp1.GetPixel(System.Windows.Forms.Cursor.Position.X, System.Windows.Forms.Cursor.Position.Y);
                                p.Color = System.Drawing.Color.FromArgb(rnd.Next(10,160), p.Color.R, p.Color.G, p.Color.B);
                            }
                        }
                    }
                }
            }
            p.Width = 0.01f;

            // Clip
            if (nextP.X < 0)
            {
                // An end point past an edge is reflected to lie |offset| pixels inside that edge.
                // E.g. LastP.X=3 and addX=-10 give -7, which becomes 10.
                nextP.X = System.Math.Abs(addX);
            }
            if (nextP.X >= this.Width)
            {
                nextP.X = this.Width -1 - System.Math.Abs(addX);
            }
            if (nextP.Y < 0)
            {
                nextP.Y = System.Math.Abs(addY);
            }
            if (nextP.Y>= this.Height)
            {
                nextP.Y = this.Height - 1 - System.Math.Abs(addY);
            }
            this.pg1.DrawLine(p, this.LastP, nextP);

            this.LastP = nextP;
        }

        /// <summary>
        /// Drawing ten segments per tick makes the drawing go faster than one segment per timer
        /// tick would.
        /// </summary>
        private void timDo_Tick(object sender, System.EventArgs e)
        {
                for (int i = 0; i < 10; i++)
                {
                    DrawNext();
                }
            
        }

        /// <summary>
        /// The timer is stopped before pg1 is disposed, so no later tick draws through a disposed
        /// Graphics.
        /// </summary>
        private void frmEETest_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            timDo.Stop();
            pg1.Dispose();
        }

        /// <summary>
        /// This runs on every activation, not just the first. Each time, it reseeds the generator
        /// from the current second, creates a new Graphics and restarts the timer.
        /// </summary>
        private void frmEETest_Activated(object sender, System.EventArgs e)
        {
            rnd = new System.Random(System.DateTime.Now.Second);
            this.pg1 = this.CreateGraphics();
            this.pg1.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            timDo.Interval = 1;
            timDo.Start();
        }

        private void frmEETest_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {

        }

        /// <summary>
        /// The container being disposed owns both timers.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the timers inside the container and wires the form's event handlers. The 800×450
        /// client size is replaced as soon as the constructor maximizes the form.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.timDo = new System.Windows.Forms.Timer(this.components);
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // timDo
            // 
            this.timDo.Tick += new System.EventHandler(this.timDo_Tick);
            // 
            // frmEETest
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(800, 450);
            this.Name = "frmEETest";
            this.Text = "frmEETest";
            this.Activated += new System.EventHandler(this.frmEETest_Activated);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmEETest_FormClosing);
            this.Load += new System.EventHandler(this.frmEETest_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmEETest_KeyDown);
            this.MouseClick += new System.Windows.Forms.MouseEventHandler(this.frmEETest_MouseClick);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.frmEETest_MouseMove);
            this.ResumeLayout(false);

        }
    }
}
