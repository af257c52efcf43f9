/*
 * Loads image files from a directory tree into five ImageLists sorted by pixel width (16, 24, 32,
 * 40 and 48), then returns entries by key as Icon, Bitmap or Image. It can also build replacements
 * scaled from a caller's icon, images with an outlined text overlay, and gallery tiles that put an
 * icon above wrapped text. The IconPath setter is the single entry point for loading: the
 * constructor goes through it, and it clears all lists before calling LoadImageListIcons. So the
 * lists exist only after a load has got past the directory scan. BrandingLicenseHandler loads and
 * checks a license file in its constructor and throws on the first failed check; after that,
 * GetBinding reads binding values with a fallback. FeatureSettings is a nested holder whose one
 * flag starts as true.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.IO;
using System.Collections.Generic;
using dorlaVik;
using ValbeTo.Helper;

namespace TorroBex
{
    public class IconHandler
    {
        /// <summary>
        /// Each list holds only files whose bitmap width matched its size at load time;
        /// LoadImageListIcons replaces all five together, and all stay null if the directory scan
        /// fails.
        /// </summary>
        private ImageList _ImageList16;
        private ImageList _ImageList24;
        private ImageList _ImageList32;
        private ImageList _ImageList40;
        private ImageList _ImageList48;

        /// <summary>
        /// Used only by IconFromBitmap, to release the unmanaged handle that Bitmap.GetHicon
        /// allocates.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern bool DestroyIcon(IntPtr hIcon);

        /// <summary>
        /// Icon.FromHandle does not take ownership of the HICON, so a copy is returned and the handle destroyed
        /// (without user32, as on Mono, it stays).
        /// </summary>
        private static Icon IconFromBitmap(Bitmap poBitmap)
        {
            IntPtr aHIcon = poBitmap.GetHicon();
            Icon aReturn;
            // The clone has to be made before DestroyIcon runs, because the temporary Icon only
            // wraps the handle that is about to be freed.
            using (Icon aTmpIcon = Icon.FromHandle(aHIcon)) { aReturn = (Icon)aTmpIcon.Clone(); }
            // Only a missing library or entry point is ignored here; any other exception from
            // DestroyIcon still reaches the caller.
            try { DestroyIcon(aHIcon); } catch (DllNotFoundException) { } catch (EntryPointNotFoundException) { }
            return aReturn;
        }

        /// <summary>
        /// Every switch below maps each member to its side length in pixels. Any value outside the
        /// defined range falls to the default branch, which uses 16 px or the 16-px list.
        /// </summary>
        public enum ImageSizes
        {
            Size16x16 = 0,
            Size24x24 = 1,
            Size32x32 = 2,
            Size40x40 = 3,
            Size48x48 = 4
        }

        public enum IconKeys
        {
            dummy_icon = 0
        }

        private string _IconPath;
        public string IconPath
        {
            get { return _IconPath; }
            // A path that does not exist throws and leaves the previous path and lists in place.
            // Setting the same path again forces a full reload.
            set
            {
                if (Directory.Exists(value))
                {
                    // The path is stored before loading, so if the load then throws, IconPath
                    // already reports the new directory while the lists may be null or only partly
                    // filled.
                    _IconPath = value;
                    //force reload of image lists
                    this._ImageList16 = null;
                    this._ImageList24 = null;
                    this._ImageList32 = null;
                    this._ImageList40 = null;
                    this._ImageList48 = null;

                    // The bool result is ignored, because LoadImageListIcons reports failure by
                    // throwing rather than by returning false.
                    this.LoadImageListIcons();
                }
                else
                {
                    throw new AppFrameException("Icon-Verzeichnis '" + value + "' kann nicht gefunden werden!");
                }
            }
        }

        public IconHandler(string psIconPath)
        {
            // Routing through the setter means a missing directory makes construction itself
            // throw.
            this.IconPath = psIconPath;
        }

        /// <summary>
        /// gibt Icon aus Imagelist zurück
        /// </summary>
        /// <param name="psKey">Key des Icons</param>
        /// <param name="peSize">Größe des Icons</param>
        /// <returns>Icon</returns>
        public Icon get_Icon(string psKey, IconHandler.ImageSizes peSize)
        {
            Icon aReturn = null;

            try
            {
                Bitmap aBitmap = null;

                // The size picks which list to search. Any failure in the lookup or the conversion
                // is turned into the "not found" AppFrameException by the catch below, for example
                // a list that is still null after a failed load.
                switch (peSize)
                {
                    case IconHandler.ImageSizes.Size16x16:
                        aBitmap = (Bitmap)this._ImageList16.Images[psKey];
                        break;
                    case IconHandler.ImageSizes.Size24x24:
                        aBitmap = (Bitmap)this._ImageList24.Images[psKey];
                        break;
                    case IconHandler.ImageSizes.Size32x32:
                        aBitmap = (Bitmap)this._ImageList32.Images[psKey];
                        break;
                    case IconHandler.ImageSizes.Size40x40:
                        aBitmap = (Bitmap)this._ImageList40.Images[psKey];
                        break;
                    case IconHandler.ImageSizes.Size48x48:
                        aBitmap = (Bitmap)this._ImageList48.Images[psKey];
                        break;
                    default:
                        aBitmap = (Bitmap)this._ImageList16.Images[psKey];
                        break;
                }
                // IconFromBitmap returns an independent copy, so the returned Icon does not depend
                // on the bitmap taken from the list.
                aReturn = IconFromBitmap(aBitmap);
            }
            catch (Exception)
            {
                throw new AppFrameException("Icon '" + psKey + "' nicht gefunden!");
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein Icon zurück. Wird poAlternativeIcon übergeben, wird ersatzweise
        /// dieses Icon in der gewünschten Größe zurückgegeben
        /// </summary>
        /// <param name="psKey">Key des Icons</param>
        /// <param name="peSize">Größe des Icons</param>
        /// <param name="poAlternativeIcon">Icon, das anstelle des geforderten Icons verwendet wird</param>
        /// <returns>Icon</returns>
        public Icon get_Icon(string psKey, IconHandler.ImageSizes peSize, Icon poAlternativeIcon)
        {
            Icon aReturn = null;

            // Without a fallback icon this is just the plain key lookup. With one, psKey is
            // ignored entirely and the fallback is scaled to the requested size.
            if (poAlternativeIcon == null)
            {
                aReturn = this.get_Icon(psKey, peSize);
            }
            else
            {
                //Imageliste mit der gewünschten Größe  erzeugen
                Bitmap aBitmapList = null;
                Icon aResizedIcon;

                // The empty bitmap fixes the target size. For example, Size40x40 gives a 40x40
                // canvas, and an unknown enum value gives 16x16.
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        aBitmapList = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        aBitmapList = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        aBitmapList = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        aBitmapList = new Bitmap(48, 48);
                        break;
                    default:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                }

                // The Icon(Icon, Size) constructor picks the image in the fallback that best fits
                // the size, which may not match exactly. The DrawImage below therefore stretches
                // its full width and height onto the canvas.
                aResizedIcon = new Icon(poAlternativeIcon, aBitmapList.Size);
                Bitmap aResizedBitmap = aResizedIcon.ToBitmap();

                Graphics g = Graphics.FromImage(aBitmapList);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(aResizedBitmap, new Rectangle(0, 0, aBitmapList.Width, aBitmapList.Height), new Rectangle(0, 0, aResizedIcon.Width, aResizedIcon.Height), GraphicsUnit.Pixel);
                // These temporaries are disposed only after DrawImage has used them. Disposing
                // aResizedBitmap earlier would make the draw fail.
                g.Dispose();
                aResizedBitmap.Dispose();
                aResizedIcon.Dispose();

                // IconFromBitmap clones the result, so the canvas can be disposed right after.
                aReturn = IconFromBitmap(aBitmapList);
                aBitmapList.Dispose();
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein Picture aus Imagelist zurück
        /// </summary>
        /// <param name="psKey">Key des Pictures</param>
        /// <param name="peSize">Größe des Pictures</param>
        /// <returns>Bitmap</returns>
        public Bitmap get_Bitmap(string psKey, IconHandler.ImageSizes peSize)
        {
            Bitmap aReturn = null;

            switch (peSize)
            {
                case IconHandler.ImageSizes.Size16x16:
                    aReturn = (Bitmap)this._ImageList16.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size24x24:
                    aReturn = (Bitmap)this._ImageList24.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size32x32:
                    aReturn = (Bitmap)this._ImageList32.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size40x40:
                    aReturn = (Bitmap)this._ImageList40.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size48x48:
                    aReturn = (Bitmap)this._ImageList48.Images[psKey];
                    break;
                default:
                    aReturn = (Bitmap)this._ImageList16.Images[psKey];
                    break;
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein  Picture  zurück. Wird poAlternativeIcon übergeben, wird ersatzweise
        /// dieses Icon in ein Picture umgewandelt und zurückgegeben
        /// </summary>
        /// <param name="psKey">Key des Pictures</param>
        /// <param name="peSize">Größe des Pictures</param>
        /// <param name="poAlternativeIcon">Icon, das anstelle des geforderten Icons verwendet wird</param>
        /// <returns>Image</returns>
        public Bitmap get_Bitmap2(string psKey, IconHandler.ImageSizes peSize, Icon poAlternativeIcon)
        {
            Bitmap aReturn = null;

            if (poAlternativeIcon == null)
            {
                aReturn = this.get_Bitmap(psKey, peSize);
            }
            else
            {
                //Imageliste mit der gewünschten Größe  erzeugen
                Bitmap aBitmapList = null;
                Icon aResizedIcon;

                // The same size mapping and scaling as in the Icon overload, but the result stays
                // a Bitmap and is not converted to an icon.
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        aBitmapList = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        aBitmapList = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        aBitmapList = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        aBitmapList = new Bitmap(48, 48);
                        break;
                    default:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                }

                aResizedIcon = new Icon(poAlternativeIcon, aBitmapList.Size);

                Graphics g = Graphics.FromImage(aBitmapList);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(aResizedIcon.ToBitmap(), new Rectangle(0, 0, aBitmapList.Width, aBitmapList.Height), new Rectangle(0, 0, aResizedIcon.Width, aResizedIcon.Height), GraphicsUnit.Pixel);
                g.Dispose();

                aReturn = aBitmapList;
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein Picture aus Imagelist zurück
        /// </summary>
        /// <param name="psKey">Key des Pictures</param>
        /// <param name="peSize">Größe des Pictures</param>
        /// <returns>Image</returns>
        public Image get_Image(string psKey, IconHandler.ImageSizes peSize)
        {
            Image aReturn = null;

            switch (peSize)
            {
                case IconHandler.ImageSizes.Size16x16:
                    aReturn = this._ImageList16.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size24x24:
                    aReturn = this._ImageList24.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size32x32:
                    aReturn = this._ImageList32.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size40x40:
                    aReturn = this._ImageList40.Images[psKey];
                    break;
                case IconHandler.ImageSizes.Size48x48:
                    aReturn = this._ImageList48.Images[psKey];
                    break;
                default:
                    aReturn = this._ImageList16.Images[psKey];
                    break;
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein  Picture  zurück. Wird poAlternativeIcon übergeben, wird ersatzweise
        /// dieses Icon in ein Picture umgewandelt und zurückgegeben
        /// </summary>
        /// <param name="psKey">Key des Pictures</param>
        /// <param name="peSize">Größe des Pictures</param>
        /// <param name="poAlternativeIcon">Icon, das anstelle des geforderten Icons verwendet wird</param>
        /// <returns></returns>
        public Image get_Image(string psKey, IconHandler.ImageSizes peSize, Icon poAlternativeIcon)
        {
            Image aReturn = null;

            // With a fallback icon, psKey is not used; the icon is scaled onto a new canvas of the
            // requested size, exactly as in get_Bitmap2.
            if (poAlternativeIcon == null)
            {
                aReturn = this.get_Image(psKey, peSize);
            }
            else
            {
                //Imageliste mit der gewünschten Größe  erzeugen
                Bitmap aBitmapList = null;
                Icon aResizedIcon;

                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        aBitmapList = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        aBitmapList = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        aBitmapList = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        aBitmapList = new Bitmap(48, 48);
                        break;
                    default:
                        aBitmapList = new Bitmap(16, 16);
                        break;
                }

                aResizedIcon = new Icon(poAlternativeIcon, aBitmapList.Size);

                Graphics g = Graphics.FromImage(aBitmapList);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(aResizedIcon.ToBitmap(), new Rectangle(0, 0, aBitmapList.Width, aBitmapList.Height), new Rectangle(0, 0, aResizedIcon.Width, aResizedIcon.Height), GraphicsUnit.Pixel);
                g.Dispose();

                aReturn = aBitmapList;
            }

            return aReturn;
        }

        /// <summary>
        /// gibt ein Image zurück, welches einen Text überlagert
        /// </summary>
        /// <param name="psKey">Key des Pictures</param>
        /// <param name="peSize">Größe des Pictures</param>
        /// <param name="psOverlayText">Text, welcher auf das Bild gelegt werden soll</param>
        /// <param name="pfOverlayFontSize">Fontgröße des Überlagerten Textes</param>
        /// <param name="poOverlayColor">Farbe des Überlagerten Textes</param>
        /// <param name="peOverlayAlignment">Ausrichtung des Überlagerten Textes</param>
        /// <returns>Image</returns>
        public Image get_Image(string psKey, IconHandler.ImageSizes peSize,
          string psOverlayText, float pfOverlayFontSize, Color poOverlayColor, StringAlignment peOverlayAlignment)
        {
            Bitmap aImage;

            // A font size of 0 means "use the default for this size", and each size also sets the
            // outline width. Example: Size24x24 with 0 gives a 24x24 canvas, a 6 pt font and a 2
            // px outline. The default branch keeps the outline of 3 and uses 8 pt.
            float aFontSize = pfOverlayFontSize;
            int aOutlineFontSize = 3;

            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    aImage = new Bitmap(16, 16);
                    aOutlineFontSize = 1;
                    if (aFontSize == 0) { aFontSize = 4; }
                    break;
                case ImageSizes.Size24x24:
                    aImage = new Bitmap(24, 24);
                    aOutlineFontSize = 2;
                    if (aFontSize == 0) { aFontSize = 6; }
                    break;
                case ImageSizes.Size32x32:
                    aImage = new Bitmap(32, 32);
                    aOutlineFontSize = 3;
                    if (aFontSize == 0) { aFontSize = 7; }
                    break;
                case ImageSizes.Size40x40:
                    aImage = new Bitmap(40, 40);
                    aOutlineFontSize = 3;
                    if (aFontSize == 0) { aFontSize = 7; }
                    break;
                case ImageSizes.Size48x48:
                    aImage = new Bitmap(48, 48);
                    aOutlineFontSize = 4;
                    if (aFontSize == 0) { aFontSize = 8; }
                    break;
                default:
                    aImage = new Bitmap(16, 16);
                    if (aFontSize == 0) { aFontSize = 8; }
                    break;
            }

            Font aTextFont = new Font("Arial", aFontSize, FontStyle.Regular);
            SolidBrush aTextBrush = new SolidBrush(poOverlayColor);
            StringFormat aTextFormat = new StringFormat();
            // Both axes use the same alignment, so Center puts the text in the middle and Far
            // pushes it to the bottom-right corner.
            aTextFormat.Alignment = peOverlayAlignment;
            aTextFormat.LineAlignment = peOverlayAlignment;

            Graphics g = Graphics.FromImage(aImage);
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

            //Bild in den Grafikkontext zeichnen
            g.DrawImage(this.get_Image(psKey, peSize), new Rectangle(0, 0, aImage.Width, aImage.Height), new Rectangle(0, 0, aImage.Width, aImage.Height), GraphicsUnit.Pixel);

            //überlagerten Text hinzufügen

            //Farbe des Zeichenstiftes
            Pen aPen = (Pen)System.Drawing.Pens.Transparent.Clone();
            aPen.Width = aOutlineFontSize;
            //Grafikpfad erstellen
            System.Drawing.Drawing2D.GraphicsPath aGP = new System.Drawing.Drawing2D.GraphicsPath();
            //String zum Grafikpfad hinzufügen
            aGP.AddString(
              psOverlayText,// String that you want to draw
              aTextFont.FontFamily,
              (int)aTextFont.Style,
              g.DpiY * aTextFont.Size / 72,
              new Rectangle(-1, -1, aImage.Width, aImage.Height), //Set bounds
              aTextFormat);
            //Text mit Hintergrund fllen
            aGP.FillMode = System.Drawing.Drawing2D.FillMode.Alternate;
            //Pfad schließen 
            aGP.CloseFigure();
            //Behandlung von transparenten Pixeln
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
            //Den Grafikpfad um den Text neu zeichnen
            g.DrawPath(aPen, aGP);
            //erneuter Behandlung von transparenten Pixeln
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver;
            //den String zeichnen, um den Grafikpfad herum          
            g.DrawString(psOverlayText, aTextFont, aTextBrush, new Rectangle(0, 0, aImage.Width, aImage.Height), aTextFormat);

            g.Dispose();

            return aImage;
        }

        #region " generate icons dynamically "

        /// <summary>
        /// gibt ein Bitmap in der gewünschten Größe aus Icon zurück
        /// </summary>
        /// <param name="poIcon">Icon aus dem das Bitmap erzeugt werden soll</param>
        /// <param name="peSize">Größe des Icons</param>
        /// <returns>Bitmap</returns>
        public Bitmap GetBitmapFromIcon(Icon poIcon, IconHandler.ImageSizes peSize)
        {
            Bitmap aBitmapList;
            Icon aResizedIcon;

            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    aBitmapList = new Bitmap(16, 16);
                    break;
                case ImageSizes.Size24x24:
                    aBitmapList = new Bitmap(24, 24);
                    break;
                case ImageSizes.Size32x32:
                    aBitmapList = new Bitmap(32, 32);
                    break;
                case ImageSizes.Size40x40:
                    aBitmapList = new Bitmap(40, 40);
                    break;
                case ImageSizes.Size48x48:
                    aBitmapList = new Bitmap(48, 48);
                    break;
                default:
                    aBitmapList = new Bitmap(16, 16);
                    break;
            }

            aResizedIcon = new Icon(poIcon, aBitmapList.Size);

            Graphics g = Graphics.FromImage(aBitmapList);
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            g.DrawImage(aResizedIcon.ToBitmap(), new Rectangle(0, 0, aBitmapList.Width, aBitmapList.Height), new Rectangle(0, 0, aResizedIcon.Width, aResizedIcon.Height), GraphicsUnit.Pixel);
            g.Dispose();

            return aBitmapList;
        }

        /// <summary>
        /// gibt die Imageliste der gewünschten Größe zurück
        /// </summary>
        /// <param name="peSize">Größe der Imageliste</param>
        /// <returns>Imageliste</returns>
        public ImageList get_ImageList(IconHandler.ImageSizes peSize)
        {

            // Known sizes return a fresh copy, so changes the caller makes do not touch the
            // handler's lists. The default branch returns the stored 16-px list itself, which the
            // caller then shares.
            switch (peSize)
            {
                case IconHandler.ImageSizes.Size16x16:
                    return this._CloneImageList(this._ImageList16);
                case IconHandler.ImageSizes.Size24x24:
                    return this._CloneImageList(this._ImageList24);
                case IconHandler.ImageSizes.Size32x32:
                    return this._CloneImageList(this._ImageList32);
                case IconHandler.ImageSizes.Size40x40:
                    return this._CloneImageList(this._ImageList40);
                case IconHandler.ImageSizes.Size48x48:
                    return this._CloneImageList(this._ImageList48);
                default:
                    return this._ImageList16;
            }
        }

        /// <summary>
        /// verbessert die Glättung des Bildes
        /// </summary>
        /// <param name="poImage">Bild welches "geglättet" werden soll</param>
        /// <returns>geglättetes Bild</returns>
        public Image SmoothImage(Image poImage)
        {
            Bitmap aDestImage = null;

            // Redraws at the original size with bilinear filtering. The cast holds because the
            // other overload always creates a Bitmap.
            aDestImage = (Bitmap)this.SmoothImage(poImage, poImage.Width, poImage.Height, System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear);

            return aDestImage;
        }

        /// <summary>
        /// verbessert die Glättung des Bildes
        /// </summary>
        /// <param name="poImage">Bild welches "geglättet" werden soll</param>
        /// <param name="plDestWidth">Breite des Bildes</param>
        /// <param name="plDestHeight">Höhe des Bildes</param>
        /// <param name="poMode">Modus der Glättung</param>
        /// <returns>geglättetes Bild</returns>
        public Image SmoothImage(Image poImage, int plDestWidth, int plDestHeight, System.Drawing.Drawing2D.InterpolationMode poMode)
        {
            // The input is first copied into a Bitmap so any Image type can be drawn. The width
            // and height must be positive, since the Bitmap constructor rejects zero or negative
            // sizes.
            Bitmap aDestImage = null;
            Bitmap aSourceImage = new Bitmap(poImage);

            aDestImage = new Bitmap(plDestWidth, plDestHeight);

            Graphics g = Graphics.FromImage(aDestImage);

            //High quality image resize interpolation.
            g.InterpolationMode = poMode;

            // DrawImage with a destination size stretches the whole source to fit. Example: 32x32
            // drawn into 16x16 is scaled down by half using poMode.
            g.DrawImage(aSourceImage, 0, 0, plDestWidth, plDestHeight);

            return aDestImage;
        }

        #endregion

        /// <summary>
        /// erzeugt eine Kopie der gewünschten Imageliste
        /// </summary>
        /// <param name="poImageList">Imageliste die dupliziert werden soll</param>
        /// <returns>Imageliste</returns>
        private ImageList _CloneImageList(ImageList poImageList)
        {
            ImageList aImageList = null;

            // Color depth and image size are copied first so the copy renders its images in the
            // same format as the original.
            aImageList = new ImageList();
            aImageList.ColorDepth = poImageList.ColorDepth;
            aImageList.ImageSize = poImageList.ImageSize;
            for (int i = 0; i <= poImageList.Images.Count - 1; i++)
            {
                // Each key is read by the same index as its image, so key and picture stay paired
                // in the copy.
                aImageList.Images.Add(poImageList.Images.Keys[i], poImageList.Images[i]);
            }

            return aImageList;
        }

        internal bool LoadImageListIcons()
        {
            bool aReturn = false;
            long aFilesLoaded = 0;
            // Extensions are compared exactly, so a file ending in ".PNG" or ".jpeg" is not
            // loaded.
            string[] aExtensions = { ".gif", ".jpg", ".bmp", ".png" };

            aReturn = false;

            try
            {
                // Backslashes are turned into the platform separator so a Windows-style configured
                // path also works where the separator is '/'. All subfolders are searched.
                string[] aFiles = Directory.GetFiles(_IconPath.Replace('\\', Path.DirectorySeparatorChar), "*.*", System.IO.SearchOption.AllDirectories);
                // All five lists are rebuilt from scratch on every load, so images from an earlier
                // directory do not survive a path change.
                this._ImageList16 = new ImageList();
                this._ImageList16.ColorDepth = ColorDepth.Depth32Bit;
                this._ImageList16.ImageSize = new Size(16, 16);

                this._ImageList24 = new ImageList();
                this._ImageList24.ColorDepth = ColorDepth.Depth32Bit;
                this._ImageList24.ImageSize = new Size(24, 24);

                this._ImageList32 = new ImageList();
                this._ImageList32.ColorDepth = ColorDepth.Depth32Bit;
                this._ImageList32.ImageSize = new Size(32, 32);

                this._ImageList40 = new ImageList();
                this._ImageList40.ColorDepth = ColorDepth.Depth32Bit;
                this._ImageList40.ImageSize = new Size(40, 40);

                this._ImageList48 = new ImageList();
                this._ImageList48.ColorDepth = ColorDepth.Depth32Bit;
                this._ImageList48.ImageSize = new Size(48, 48);

                foreach (string file in aFiles)
                {
                    foreach (string extension in aExtensions)
                    {
                        // The extensions are distinct, so a file matches at most one of them and
                        // is handled at most once.
                        if (extension == System.IO.Path.GetExtension(file))
                        {
                            int aImageSize = 0;
                            Bitmap aBitmap = (Bitmap)Image.FromFile(file);

                            // Only the width picks the list, and the height is never checked. A
                            // file of any other width, such as 20 px, is opened and counted but
                            // stored nowhere.
                            aImageSize = aBitmap.Size.Width;
                            
                            switch (aImageSize)
                            {
                                case 16:
                                    // The key is the file name without its extension and folder.
                                    // The image is read from disk a second time for the list,
                                    // separately from the bitmap used to measure the width.
                                    this._ImageList16.Images.Add(System.IO.Path.GetFileNameWithoutExtension(file),  Image.FromFile(file));
                                    break;
                                case 24:
                                    this._ImageList24.Images.Add(System.IO.Path.GetFileNameWithoutExtension(file), Image.FromFile(file));
                                    break;
                                case 32:
                                    this._ImageList32.Images.Add(System.IO.Path.GetFileNameWithoutExtension(file), Image.FromFile(file));
                                    break;
                                case 40:
                                    this._ImageList40.Images.Add(System.IO.Path.GetFileNameWithoutExtension(file), Image.FromFile(file));
                                    break;
                                case 48:
                                    this._ImageList48.Images.Add(System.IO.Path.GetFileNameWithoutExtension(file), Image.FromFile(file));
                                    break;
                            }

                            // Every file with a matching extension counts, including those whose
                            // width matched no list. The 1501st such file triggers the limit
                            // exception.
                            aFilesLoaded += 1;
                            if (aFilesLoaded > 1500) { throw new AppFrameException("Maximale Anzahl Icons erreicht!"); }
                        }
                    }
                }

                aReturn = true;
            }
            catch (Exception ex)
            {
                // Every failure, including the limit exception above, is rethrown as a new
                // AppFrameException carrying only the original message.
                throw new AppFrameException(ex.Message);
            }

            return aReturn;
        }

        /// <summary>
        /// Measures psText wrapped to plUseWidth and limited to plMaxHeiht. The fitted-character
        /// and line counts are discarded and only the size is returned.
        /// </summary>
        private SizeF CalcSize(Graphics g, Font poFont, string psText, long plUseWidth, long plMaxHeiht)
        {
            SizeF aRows = new SizeF(plUseWidth, plMaxHeiht);
            StringFormat sFormat = new StringFormat();

            int codepointsFitted;
            int linesFilled;

            return g.MeasureString(psText, poFont, aRows, sFormat, out codepointsFitted, out linesFilled);
        }

        /// <summary>
        /// Builds a tile plUseWidth wide with poIcon centred at the top, the optional overlay right
        /// next to it, and psText centred below. The tile grows downward to fit the text, up to
        /// plMaxHeight.
        /// </summary>
        public Bitmap CreateGalleryImage(int plFixedWidth, int plMinHeight, int plMaxHeight, Bitmap poIcon, Bitmap poOverlayIcon, string psText)
        {
            Color aTextColor = Color.Black;
            string aFontName = "Arial";
            int aFontsize = 8;

            Image anIcon = poIcon;
            Image anOverlayIcon = poOverlayIcon;

            Bitmap aImage = new Bitmap(plFixedWidth, plMinHeight);
            Graphics g = Graphics.FromImage(aImage);
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            Font aFont = new Font(aFontName, aFontsize);

            // This is the room left for text below the icon and its 4 px gap. Example: a minimum
            // height of 60 with a 32 px icon leaves 24 px.
            long aIconDisplayHeight = plMinHeight - anIcon.Height - 4;

            // A limit of 200 caps the measured height at 200 px, however long the text is.
            SizeF aSize = this.CalcSize(g, aFont, psText, plFixedWidth, 200);

            // Example: text measured at 37.4 px against 24 px of room grows the tile by
            // Round(13.4) = 13, from 60 to 73, but never beyond plMaxHeight.
            if (aSize.Height > aIconDisplayHeight)
            {
                plMinHeight = plMinHeight + (int)Math.Round((double)(aSize.Height - aIconDisplayHeight));
                if (plMinHeight > plMaxHeight)
                {
                    plMinHeight = plMaxHeight;
                }

                // A Bitmap's size cannot change, so the canvas and its Graphics are rebuilt at the
                // new height, and the rendering hint is set again on the new Graphics.
                g.Dispose();
                aImage.Dispose();

                aImage = new Bitmap(plFixedWidth, plMinHeight);
                g = Graphics.FromImage(aImage);
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            }

            SolidBrush aFontBrush = new SolidBrush(aTextColor);
            Pen aBorderPen = new Pen(Color.LightGray, 1);

            double aOpacity = 1.0;
            // The value in row 4, column 4 scales alpha. With 1.0 the matrix leaves colours
            // unchanged, while a value such as 0.5 would draw the icon half transparent.
            ColorMatrix aMatrixCoustom = new ColorMatrix(new float[][]{
                            new float[]{1,0,0,0,0},
                            new float[]{0,1,0,0,0},
                            new float[]{0,0,1,0,0},
                            new float[]{0,0,0,(float)aOpacity,0},
                            new float[]{0,0,0,0,1}
                        });

            ImageAttributes aImageAttrCoustem = new ImageAttributes();
            aImageAttrCoustem.SetColorMatrix(aMatrixCoustom, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

            // =============
            // set the opacity
            // =============
            double aOpacityOverlay = 1.0;
            // A separate matrix and attributes let the overlay's transparency be set apart from
            // the main icon's.
            ColorMatrix aMatrixCoustom2 = new ColorMatrix(new float[][]{
                            new float[]{1,0,0,0,0},
                            new float[]{0,1,0,0,0},
                            new float[]{0,0,1,0,0},
                            new float[]{0,0,0,(float)aOpacityOverlay,0},
                            new float[]{0,0,0,0,1}
                        });

            ImageAttributes aImageAttrCoustem2 = new ImageAttributes();
            aImageAttrCoustem2.SetColorMatrix(aMatrixCoustom2, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

            g.DrawImage(anIcon, new Rectangle((int)Math.Round((plFixedWidth - anIcon.Width) / 2.0), 0, anIcon.Width, anIcon.Height), 0, 0, anIcon.Width, anIcon.Height, GraphicsUnit.Pixel, aImageAttrCoustem);

            if (anOverlayIcon != null)
            {
                // The overlay starts at the main icon's right edge. Example: a width of 100 and a
                // 32 px icon give left = 34 and overlay x = 66. Math.Round rounds halves to even,
                // so a width of 101 gives 34.5, which rounds to 34.
                g.DrawImage(anOverlayIcon, new Rectangle((int)Math.Round((plFixedWidth - anIcon.Width) / 2.0 + anIcon.Width), 0, anOverlayIcon.Width, anOverlayIcon.Height), 0, 0, anOverlayIcon.Width, anOverlayIcon.Height, GraphicsUnit.Pixel, aImageAttrCoustem2);
            }

            StringFormat sFormat = new StringFormat();
            sFormat.Alignment = StringAlignment.Center;
            sFormat.LineAlignment = StringAlignment.Near;

            // The text area uses the height after any growth, so wrapped lines that exceed the
            // original minimum still get their space.
            RectangleF aRect = new RectangleF(0, anIcon.Height + 4, plFixedWidth, plMinHeight - anIcon.Height - 4);

            g.DrawString(psText, aFont, aFontBrush, aRect, sFormat);

            g.Dispose();

            return aImage;
        }
    }

    public class BrandingLicenseHandler
    {
        private dorlaVik.LicenseFile _moLicense;
        private string _msBrandingLicenseFile = "";


        /// <summary>
        /// Each check throws at the first failure, so a constructed handler has passed all of them.
        /// In order: the file exists, the vendor key is found by the license's GUID, the license
        /// signature is verified, file signatures are verified, and the License.Scope key exists
        /// and equals "Branding". The binding check comes last.
        /// </summary>
        public BrandingLicenseHandler(string psLicenseFile)
        {
            this._msBrandingLicenseFile = psLicenseFile;

            if (!System.IO.File.Exists(psLicenseFile)) { throw new AppFrameException("Branding license '" + psLicenseFile + "' not found!"); }

            this._moLicense = dorlaVik.LicenseFile.Load(psLicenseFile);

            // The GUID is looked up as a string, and the matching entry's public key is used for
            // both signature checks below.
            PublicVendorKeyRegistry.Entry aEntry = PublicVendorKeyRegistry.FindLicenseKey(System.Convert.ToString(this._moLicense.VendorKeyGuid));

            if (aEntry == null) { throw new AppFrameException("Unbekannter Herstellerschlüssel (VendorKeyGuid '" + this._moLicense.VendorKeyGuid.ToString() + "') in Lizenz '" + psLicenseFile + "'!"); }

            if (this._moLicense.VerifySignature(aEntry.PublicKey) == false) { throw new AppFrameException("Invalid branding license file '" + psLicenseFile + "'!"); }
            // File signatures are checked against the application startup folder, with a backslash
            // appended to the path.
            if (this._moLicense.VerifyFileSignatures(Handler.ApplicationStartupDir + @"\", aEntry.PublicKey) == false) { throw new AppFrameException("Invalid branding signature in '" + psLicenseFile + "'!"); }

            if (this._moLicense.LicenseKeyExists("License.Scope") == false) { throw new AppFrameException("Invalid license!"); }

            if (System.Convert.ToString(this._moLicense.GetLicenseKey("License.Scope").Value) != "Branding") { throw new AppFrameException("Invalid license scope!"); }

            if (this._moLicense.CheckBindings() == false)
            {
                List<string> aInvalidBindings = new List<string>();

                // The loop does not filter, so the message lists every binding name and value, not
                // only the ones that failed.
                foreach (LicenseBinding aB in this._moLicense.LicenseBindings)
                {
                    aInvalidBindings.Add(aB.Name + "=" + System.Convert.ToString(aB.Value));
                }

                throw new AppFrameException("Invalid bindings (" + String.Join(", ", aInvalidBindings.ToArray()) + ") in file '" + psLicenseFile + "'");
            }
        }

        /// <summary>
        /// Returns the binding's Value when a binding named psName exists and the lookup returns
        /// it. If the name is absent or the lookup yields null, DefaultValue is returned instead. A
        /// binding whose Value is itself null is still returned as null.
        /// </summary>
        public object GetBinding(string psName, object DefaultValue)
        {
            object loObject = null;

            loObject = DefaultValue;

            if (this._moLicense.LicenseBindingExists(psName))
            {
                loObject = this._moLicense.GetLicenseBinding(psName);
                if (loObject != null)
                {
                    loObject = ((LicenseBinding)loObject).Value;
                }
                else
                {
                    loObject = DefaultValue;
                }
            }
            else
            {
                loObject = DefaultValue;
            }
                
            return loObject;
        }
    }


    /// <summary>
    /// Every level is created by its field initializer, so
    /// AllSettings.Application.ShowTemplateLocalizationControls can be read right away without null
    /// checks, and it starts as true.
    /// </summary>
    public class FeatureSettings
    {
        public C_AllSettings AllSettings = new C_AllSettings();

        public FeatureSettings() { }

        public class C_AllSettings
        {
            public C_Application Application = new C_Application();

            public C_AllSettings() { }

            public class C_Application
            {
                public bool ShowTemplateLocalizationControls = true;

                public C_Application() { }
            }
        }
    }
}
