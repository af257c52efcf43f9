using System.Windows.Forms;
using NLog;
using System;
using System.Drawing;
using System.Linq;

namespace ValbeTo
{
    /// <summary>
    /// Funktionen und Helfer für die AE Control 
    /// </summary>
    public class ControlFunctions
    {

        /// <summary>
        /// Returns a new Bitmap that the caller owns and must dispose. The aspect ratio is not
        /// preserved. Width and height must be positive, or the Bitmap constructor throws.
        /// </summary>
        public static System.Drawing.Bitmap ResizeImage(System.Drawing.Image image, int width, int height)
        {
            var destRect = new System.Drawing.Rectangle(0, 0, width, height);
            var destImage = new System.Drawing.Bitmap(width, height);

            // The source DPI is carried over, so the result is drawn at the same scale wherever
            // resolution is honoured.
            destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution);

            using (var graphics = System.Drawing.Graphics.FromImage(destImage))
            {
                // SourceCopy writes the pixels, including alpha, over the empty bitmap instead of
                // blending with it.
                graphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
                graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;

                using (var wrapMode = new System.Drawing.Imaging.ImageAttributes())
                {
                    // TileFlipXY mirrors the image beyond its edges. Bicubic sampling at the
                    // border then reads mirrored pixels instead of transparent ones, so no faint
                    // halo appears along the edges.
                    wrapMode.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY);
                    graphics.DrawImage(image, destRect, 0, 0, image.Width, image.Height, System.Drawing.GraphicsUnit.Pixel, wrapMode);
                }
            }

            return destImage;
        }

        /// <summary>
        /// Gibt das gerade fokusierte Control von einem Startpunkt aus nach unten hin. (evtl. rekursiv)
        /// Gerade bei TabControls kann diese Funktion sehr nützlich sein.
        /// </summary>
        /// <param name="poStartControl"></param>
        /// <returns></returns>
        public static Control FindFocussedControl(Control poStartControl)
        {
            // Descends through the ActiveControl of nested containers until a control that is not
            // a container is reached. If a container has no active control, the loop stops on null
            // and null is returned.
            while (poStartControl is ContainerControl)
            {
                poStartControl = ((ContainerControl) poStartControl).ActiveControl;
            }
            return poStartControl;
        }

        /// <summary>
        /// correctionFactor is expected in -1..1. Negative values scale toward black, positive
        /// values move toward white. Example: R=100 at -0.5 gives 50, and at +0.5 gives 177.5,
        /// truncated to 177. Values outside the range push a channel past 0..255, and FromArgb
        /// throws.
        /// </summary>
        public static System.Drawing.Color ChangeColorBrightness(Color color, float correctionFactor)
        {
            float red = color.R;
            float green = color.G;
            float blue = color.B;

            if (correctionFactor < 0)
            {
                correctionFactor = 1 + correctionFactor;
                red *= correctionFactor;
                green *= correctionFactor;
                blue *= correctionFactor;
            }
            else
            {
                red = (255 - red) * correctionFactor + red;
                green = (255 - green) * correctionFactor + green;
                blue = (255 - blue) * correctionFactor + blue;
            }

            return Color.FromArgb(color.A, (int)red, (int)green, (int)blue);
        }



    }


#region Doppelte Eventtrigger unterbinden

    /// <summary>
    /// Sperrt Ereignisse für eine Kette von Controls, solange die Instanz nicht freigegeben ist. 
    /// </summary>
    public class EventTriggerLock : IDisposable
    {
        /// <summary>
        /// All state is static and shared by every instance. Each access goes through
        /// _staticLockObject.
        /// </summary>
        static int _UsingCount = 0;
        static System.Collections.Generic.List<object[]> _LockControlChains = new System.Collections.Generic.List<object[]>();
        static readonly object _staticLockObject = new object();
        bool _bDisposed;

        /// <summary>
        /// WizardPages prüfen, ob auf ihre Steuerelemente ereignisse ausgeführt werdne dürfen oder nicht. 
        /// Ereignisse werden ausgeschlossen, wenn ein Control nur kopiert bzw. "vorformatiert" wird. 
        /// z.B. ItemsAdded wenn eine Horizontal-Auswahl gezeichnet wird (dies bekommt man beim 1. mal gratis mit aktiviert)
        /// </summary>
        public EventTriggerLock(object[] poControls)
        {
            lock (_staticLockObject)
            {
                _bDisposed = false;
                System.Threading.Interlocked.Increment(ref _UsingCount);
                // The chains form a stack. Dispose removes the most recently added chain, not this
                // instance's own, so locks must be released in reverse order of creation, as
                // nested using blocks do.
                _LockControlChains.Add(poControls);
            }
        }

        /// <summary>
        /// The finalizer passes false, which changes nothing. An instance that is never disposed
        /// keeps its chain registered and HasLocks stays true.
        /// </summary>
        ~EventTriggerLock()
        {
            Dispose(false);
        }

        /// <summary>
        /// Gibt an, ob derzeit irgendwelche Controls der WizardPages verwendet werden
        /// </summary>
        public static bool HasLocks
        {
            get
            {
                lock (_staticLockObject)
                {
                    return _UsingCount > 0;
                }
            }
        }

        /// <summary>
        /// Gibt an, ob ein Objekt in einer der momentan registrierten Steuerelementketten verwendet wird oder nicht.
        /// </summary>
        public static bool IsLocked(object poControl)
        {
            lock (_staticLockObject)
            {
                foreach (object[] aoLockControlChain in _LockControlChains)
                {
                    // Contains compares with Equals, which for controls is reference identity.
                    if (aoLockControlChain.Contains(poControl))
                    {
                        return true;
                    }
                }
                return false;
            }
        }
        public void Dispose()
        {
            Dispose(true);
        }

        private void Dispose(bool bDisposing)
        {
            lock (_staticLockObject)
            {
                // The flag makes repeated Dispose calls do nothing, so each instance removes
                // exactly one chain.
                if (bDisposing && !_bDisposed)
                {
                    System.Threading.Interlocked.Decrement(ref _UsingCount);
                    _LockControlChains.RemoveAt(_LockControlChains.Count - 1);
                    _bDisposed = true;
                }
            }
        }
    }

#endregion

}
