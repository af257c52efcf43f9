using System;
using System.Drawing;
using System.Windows.Forms;
using NLog;

namespace ValbeTo
{
    public class ColorFunctions
    {
	    /// <summary>
	    /// Windows-API: Benötigt, um unter den Mouscursor zu Tracen
	    /// </summary>
	    [System.Runtime.InteropServices.DllImport("gdi32.dll")]
	    static extern uint GetPixel(IntPtr hdc, int nXPos, int nYPos);

	    /// <summary>
	    /// Windows-API: Benötigt, um unter den Mouscursor zu Tracen
	    /// </summary>
	    [System.Runtime.InteropServices.DllImport("user32.dll")]
	    static extern IntPtr GetDC(IntPtr hWnd);

	    /// <summary>
	    /// Windows-API: Benötigt, um unter den Mouscursor zu Tracen
	    /// </summary>
	    [System.Runtime.InteropServices.DllImport("user32.dll")]
	    static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);

        /// <summary>
        /// Gibt die Farbe des aktuellen Pixels unter dem Mouscursor zurück
        /// </summary>
        /// <returns></returns>
        public static System.Drawing.Color GetColorUnderMouseCursor()
        {
            Point oPos = System.Windows.Forms.Cursor.Position;
            // A null window handle gives the device context of the whole screen, so the
            // screen-coordinate cursor position can be used directly. The context is released
            // right after reading the one pixel.
            IntPtr hdc;
            try { hdc = GetDC(IntPtr.Zero); }
            catch (TypeLoadException)
            {
                // No user32 (Mono on X11): the pixel is copied from the screen through GDI+.
                using (Bitmap oPixel = new Bitmap(1, 1))
                {
                    using (Graphics g = Graphics.FromImage(oPixel)) g.CopyFromScreen(oPos, Point.Empty, new Size(1, 1));
                    return oPixel.GetPixel(0, 0);
                }
            }
            uint pixel = GetPixel(hdc, oPos.X, oPos.Y);
            ReleaseDC(IntPtr.Zero, hdc);
            // GetPixel returns a COLORREF laid out as 0x00BBGGRR. The lowest byte is red, the next
            // is green and the third is blue, which matches the argument order of FromArgb.
            byte b1 = (byte)(pixel & 255);
            byte b2 = (byte)((pixel & 65280) >> 8);
            byte b3 = (byte)((pixel & 0xFF0000) >> 16);
            Color color = Color.FromArgb(b1, b2, b3);
            return color;
        }

        /// <summary>
        /// Hellt die angegebene Farbe um einen bestimmten Betrag auf
        /// </summary>
        /// <param name="orig"></param>
        /// <param name="percent"></param>
        /// <returns></returns>
        public static System.Drawing.Color Lighten(Color orig, int percent= 80)
        {
           // Each channel moves toward 255 by percent of its remaining distance, and alpha is
           // kept. Example: R=100 at 80 gives 100 + 0.8*155 = 224. A percent outside 0..100 gives
           // a channel outside 0..255, and FromArgb then throws.
           int R_diff = (255 - orig.R);
           int G_diff = (255 - orig.G);
           int B_diff = (255 - orig.B);
           int R_new = Convert.ToInt32(percent / 100.0 * R_diff) + orig.R;
           int G_new = Convert.ToInt32(percent / 100.0 * G_diff) + orig.G;
           int B_new = Convert.ToInt32(percent / 100.0 * B_diff) + orig.B;
           return System.Drawing.Color.FromArgb(orig.A, R_new, G_new, B_new);
        }

        /// <summary>
        /// Dunkelt die angegebene Farbe um einen bestimmten Betrag ab
        /// </summary>
        /// <param name="orig"></param>
        /// <param name="percent"></param>
        /// <returns></returns>
        public static System.Drawing.Color Darken(Color orig, int percent = 80)
        {
            // Each channel shrinks toward 0 by percent of itself. Example: R=200 at 80 gives 200 -
            // 160 = 40.
            int R_new = orig.R - Convert.ToInt32(percent / 100.0 * orig.R);
            int G_new = orig.G - Convert.ToInt32(percent / 100.0 * orig.G);
            int B_new = orig.B - Convert.ToInt32(percent / 100.0 * orig.B);
            return System.Drawing.Color.FromArgb(orig.A, R_new, G_new, B_new);
        }


    }
}
