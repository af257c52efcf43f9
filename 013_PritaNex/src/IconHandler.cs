using System;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;

namespace PritaNex
{
	///<summary>
	///This class controls the icon handling for the application.
	///</summary>
	///<example> 
	///This sample shows how to set the icon folder.
	///<code>
	///oIconHandler.IconPath = @"C:\Data\Icons";
	///</code>
	///</example>
    public class IconHandler
    {
        ///<summary>
        ///The different image sizes.
        ///</summary>
        ///<example> 
        ///This sample shows how to call the "GetIcon" function with a given image size.
        ///<code>
        /// oHandler.GetIcon("BankObject", ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public enum ImageSizes
        {
            Size16x16,
            Size24x24,
            Size32x32,
            Size40x40,
            Size48x48,
        }

        private ImageList _ImageList16;
        private ImageList _ImageList24;
        private ImageList _ImageList32;
        private ImageList _ImageList40;
        private ImageList _ImageList48;

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern bool DestroyIcon(IntPtr hIcon);

        /// <summary>
        /// Icon.FromHandle does not take ownership of the HICON, so a copy is returned and the handle destroyed
        /// (without user32, as on Mono, it stays).
        /// </summary>
        private static Icon IconFromBitmap(Bitmap poBitmap)
        {
            IntPtr oHIcon = poBitmap.GetHicon();
            Icon oIcon;
            using (Icon oTmpIcon = Icon.FromHandle(oHIcon)) { oIcon = (Icon)oTmpIcon.Clone(); }
            try { DestroyIcon(oHIcon); } catch (DllNotFoundException) { } catch (EntryPointNotFoundException) { }
            return oIcon;
        }

        private string _IconPath;

        ///<summary>
        ///Constructor.
        ///</summary>
        ///<example> 
        ///This sample shows how to call the "IconHandler" function.
        ///<code>
        /// sIconPath = "C:\Dev\Icons\";
        /// oIconHandler = new IconHandler(sIconPath);
        ///</code> 
        ///</example>
        public IconHandler(string psIconPath)
        {
            // Loading happens here through the setter, so a missing folder makes construction
            // throw.
            IconPath = psIconPath;
        }

        ///<summary>
        ///Returns the desired icon.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetIcon" function.
        ///<code>
        /// oIconHandler.GetIcon("BankObject", ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public Icon GetIcon(string psKey, ImageSizes peSize)
        {
            try
            {
                Bitmap oBitmap;
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        oBitmap = (Bitmap)_ImageList16.Images[psKey];
                        break;
                    case ImageSizes.Size24x24:
                        oBitmap = (Bitmap)_ImageList24.Images[psKey];
                        break;
                    case ImageSizes.Size32x32:
                        oBitmap = (Bitmap)_ImageList32.Images[psKey];
                        break;
                    case ImageSizes.Size40x40:
                        oBitmap = (Bitmap)_ImageList40.Images[psKey];
                        break;
                    case ImageSizes.Size48x48:
                        oBitmap = (Bitmap)_ImageList48.Images[psKey];
                        break;
                    // Reached only by an undefined enum value, which falls back to 16x16.
                    default:
                        oBitmap = (Bitmap)_ImageList16.Images[psKey];
                        break;
                }

                // The try also covers the lookup. An unknown key yields a null image, GetHicon
                // then fails, and the caller gets an AppFrameException naming the key.
                return IconFromBitmap(oBitmap);

            }
            catch(Exception)
            {
                throw new AppFrameException("Icon '" + psKey + "' nicht gefunden!");
            }
        }

        ///<summary>
        ///Returns the desired icon.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetIcon" function.
        ///<code>
        /// oIconHandler.GetIcon("BankObject", ImageSizes.Size16x16, oAlternativeIcon);
        ///</code> 
        ///</example>
        public Icon GetIcon(string psKey, ImageSizes peSize, Icon poAlternativeIcon)
        {
            Icon oIcon;
            // With an alternative icon, psKey is ignored and the image lists are not consulted.
            // The alternative replaces the stored icon rather than serving as a fallback for a
            // missing key.
            if (poAlternativeIcon == null)
            {
                oIcon = GetIcon(psKey, peSize);
            }
            else
            {
                Bitmap oBitmap = null;
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        oBitmap = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        oBitmap = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        oBitmap = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        oBitmap = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        oBitmap = new Bitmap(48, 48);
                        break;
                    default:
                        oBitmap = new Bitmap(16, 16);
                        break;
                }

                // Picks the frame of the icon closest to the target size, which is then drawn
                // scaled into the exact target, e.g. a 32x32 frame stretched into a 24x24 bitmap.
                Icon oAdjustedIcon = new Icon(poAlternativeIcon, oBitmap.Size);
                Bitmap oAdjustedBitmap = oAdjustedIcon.ToBitmap();

                Graphics oGraphics = Graphics.FromImage(oBitmap);
                oGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                oGraphics.DrawImage(oAdjustedBitmap, new Rectangle(0, 0, oBitmap.Width, oBitmap.Height), new Rectangle(0, 0, oAdjustedIcon.Width, oAdjustedIcon.Height), GraphicsUnit.Pixel);
                oGraphics.Dispose();
                oAdjustedBitmap.Dispose();
                oAdjustedIcon.Dispose();

                oIcon = IconFromBitmap(oBitmap);
                oBitmap.Dispose();
            }

            return oIcon;
        }

        ///<summary>
        ///Returns the desired icon as a bitmap.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetBitmap" function.
        ///<code>
        /// oIconHandler.GetBitmap("BankObject", ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public Bitmap GetBitmap(string psKey, ImageSizes peSize)
        {
            Bitmap oBitmap;
            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    oBitmap = (Bitmap)_ImageList16.Images[psKey];
                    break;
                case ImageSizes.Size24x24:
                    oBitmap = (Bitmap)_ImageList24.Images[psKey];
                    break;
                case ImageSizes.Size32x32:
                    oBitmap = (Bitmap)_ImageList32.Images[psKey];
                    break;
                case ImageSizes.Size40x40:
                    oBitmap = (Bitmap)_ImageList40.Images[psKey];
                    break;
                case ImageSizes.Size48x48:
                    oBitmap = (Bitmap)_ImageList48.Images[psKey];
                    break;
                default:
                    oBitmap = (Bitmap)_ImageList16.Images[psKey];
                    break;
            }

            // Unlike GetIcon, an unknown key is not reported here and null is returned.
            return oBitmap;
        }

        ///<summary>
        ///Returns the desired icon as a bitmap.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetBitmap" function.
        ///<code>
        /// oIconHandler.GetBitmap("BankObject", ImageSizes.Size16x16, oAlternativeIcon);
        ///</code> 
        ///</example>
        public Bitmap GetBitmap(string psKey, ImageSizes peSize, Icon poAlternativeIcon)
        {
            Bitmap oBitmap;
            // As in GetIcon, a non-null alternative icon replaces the lookup by key.
            if (poAlternativeIcon == null)
            {
                oBitmap = GetBitmap(psKey, peSize);
            }
            else
            {
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        oBitmap = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        oBitmap = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        oBitmap = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        oBitmap = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        oBitmap = new Bitmap(48, 48);
                        break;
                    default:
                        oBitmap = new Bitmap(16, 16);
                        break;
                }

                Icon oAdjustedIcon = new Icon(poAlternativeIcon, oBitmap.Size);

                Graphics oGraphics = Graphics.FromImage(oBitmap);
                oGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                oGraphics.DrawImage(oAdjustedIcon.ToBitmap(), new Rectangle(0, 0, oBitmap.Width, oBitmap.Height), new Rectangle(0, 0, oAdjustedIcon.Width, oAdjustedIcon.Height), GraphicsUnit.Pixel);
                oGraphics.Dispose();
            }

            return oBitmap;
        }

        ///<summary>
        ///Returns the desired icon as an image.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetImage" function.
        ///<code>
        /// oIconHandler.GetImage("BankObject", ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public Image GetImage(string psKey, ImageSizes peSize)
        {
            Image oImage;
            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    oImage = _ImageList16.Images[psKey];
                    break;
                case ImageSizes.Size24x24:
                    oImage = _ImageList24.Images[psKey];
                    break;
                case ImageSizes.Size32x32:
                    oImage = _ImageList32.Images[psKey];
                    break;
                case ImageSizes.Size40x40:
                    oImage = _ImageList40.Images[psKey];
                    break;
                case ImageSizes.Size48x48:
                    oImage = _ImageList48.Images[psKey];
                    break;
                default:
                    oImage = _ImageList16.Images[psKey];
                    break;
            }

            // As in GetBitmap, an unknown key returns null.
            return oImage;
        }

        ///<summary>
        ///Returns the desired icon as an image.
        ///</summary>
        ///<remarks>
        ///Please make sure, that the Icons image list has been properly filled with icons.
        ///</remarks>
        ///<returns>
        ///The desired icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetImage" function.
        ///<code>
        /// oIconHandler.GetImage("BankObject", ImageSizes.Size16x16, oAlternativeIcon);
        ///</code> 
        ///</example>
        public Image GetImage(string psKey, ImageSizes peSize, Icon poAlternativeIcon)
        {
            Image oImage;
            // As in GetIcon, a non-null alternative icon replaces the lookup by key.
            if (poAlternativeIcon == null)
            {
                oImage = GetImage(psKey, peSize);
            }
            else
            {
                Bitmap oBitmap;
                switch (peSize)
                {
                    case ImageSizes.Size16x16:
                        oBitmap = new Bitmap(16, 16);
                        break;
                    case ImageSizes.Size24x24:
                        oBitmap = new Bitmap(24, 24);
                        break;
                    case ImageSizes.Size32x32:
                        oBitmap = new Bitmap(32, 32);
                        break;
                    case ImageSizes.Size40x40:
                        oBitmap = new Bitmap(40, 40);
                        break;
                    case ImageSizes.Size48x48:
                        oBitmap = new Bitmap(48, 48);
                        break;
                    default:
                        oBitmap = new Bitmap(16, 16);
                        break;
                }

                Icon oAdjustedIcon = new Icon(poAlternativeIcon, oBitmap.Size);

                Graphics oGraphics = Graphics.FromImage(oBitmap);
                oGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                oGraphics.DrawImage(oAdjustedIcon.ToBitmap(), new Rectangle(0, 0, oBitmap.Width, oBitmap.Height), new Rectangle(0, 0, oAdjustedIcon.Width, oAdjustedIcon.Height), GraphicsUnit.Pixel);
                oGraphics.Dispose();

                oImage = oBitmap;
            }

            return oImage;
        }

        ///<summary>
        ///Returns the desired 16x16 icon; the size most windows use.
        ///</summary>
        public Icon GetIcon(string psKey)
        {
            return GetIcon(psKey, ImageSizes.Size16x16);
        }

        ///<summary>
        ///Returns the desired 16x16 icon as an image, or null for an unknown key.
        ///</summary>
        public Image GetImage(string psKey)
        {
            return GetImage(psKey, ImageSizes.Size16x16);
        }

        ///<summary>
        ///Converst an icon to a bitmap of the given size.
        ///</summary>
        ///<returns>
        ///The converted icon.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "GetBitmapFromIcon" function.
        ///<code>
        /// oIconHandler.GetBitmapFromIcon(oIcon, ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public Bitmap GetBitmapFromIcon(Icon poIcon, ImageSizes peSize)
        {
            Bitmap oBitmap;
            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    oBitmap = new Bitmap(16, 16);
                    break;
                case ImageSizes.Size24x24:
                    oBitmap = new Bitmap(24, 24);
                    break;
                case ImageSizes.Size32x32:
                    oBitmap = new Bitmap(32, 32);
                    break;
                case ImageSizes.Size40x40:
                    oBitmap = new Bitmap(40, 40);
                    break;
                case ImageSizes.Size48x48:
                    oBitmap = new Bitmap(48, 48);
                    break;
                default:
                    oBitmap = new Bitmap(16, 16);
                    break;
            }

            // Same conversion as in the alternative-icon overloads: the closest frame is scaled
            // into a bitmap of exactly the requested size.
            Icon oAdjustedIcon = new Icon(poIcon, oBitmap.Size);

            Graphics oGraphics = Graphics.FromImage(oBitmap);
            oGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            oGraphics.DrawImage(oAdjustedIcon.ToBitmap(), new Rectangle(0, 0, oBitmap.Width, oBitmap.Height), new Rectangle(0, 0, oAdjustedIcon.Width, oAdjustedIcon.Height), GraphicsUnit.Pixel);
            oGraphics.Dispose();

            return oBitmap;
        }

        ///<summary>
        ///Returns the full image list.
        ///</summary>
        ///<returns>
        ///The complete image list.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "get_ImageList" function.
        ///<code>
        /// oIconHandler.get_ImageList(ImageSizes.Size16x16);
        ///</code> 
        ///</example>
        public ImageList get_ImageList(ImageSizes peSize)
        {
            switch (peSize)
            {
                case ImageSizes.Size16x16:
                    // The named sizes hand out copies, so callers can add to or dispose the
                    // returned list without touching the handler's lists.
                    return ClonedImageList(_ImageList16);
                case ImageSizes.Size24x24:
                    return ClonedImageList(_ImageList24);
                case ImageSizes.Size32x32:
                    return ClonedImageList(_ImageList32);
                case ImageSizes.Size40x40:
                    return ClonedImageList(_ImageList40);
                case ImageSizes.Size48x48:
                    return ClonedImageList(_ImageList48);
                default:
                    return _ImageList16;
            }
        }

        ///<summary>
        ///Returns a copy of the 16x16 image list.
        ///</summary>
        public ImageList get_ImageList()
        {
            return get_ImageList(ImageSizes.Size16x16);
        }

        ///<summary>
        ///Returns a copy of the 16x16 image list, as get_ImageList() does.
        ///</summary>
        public ImageList ImageList()
        {
            return get_ImageList(ImageSizes.Size16x16);
        }

        ///<summary>
        ///Smooths the entered image.
        ///</summary>
        ///<returns>
        ///The smoothed image.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "SmoothImage" function.
        ///<code>
        /// oIconHandler.SmoothImage(oImage);
        ///</code> 
        ///</example>
        public Image SmoothImage(Image poImage)
        {
            // Keeps the original dimensions and uses bilinear rather than bicubic filtering.
            return SmoothImage(poImage, poImage.Width, poImage.Height, System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear);
        }

        ///<summary>
        ///Smooths the entered image and resizes it to the given dimension.
        ///</summary>
        ///<returns>
        ///The smoothed image.
        ///</returns>
        ///<example> 
        ///This sample shows how to call the "SmoothImage" function.
        ///<code>
        /// oIconHandler.SmoothImage(oImage, oImage.Width, oImage.Height, InterpolationMode.HighQualityBilinear);
        ///</code> 
        ///</example>
        public Image SmoothImage(Image poImage, int plDestWidth, int plDestHeight, System.Drawing.Drawing2D.InterpolationMode poMode)
        {
            Bitmap oBitmap = new Bitmap(poImage);

            Bitmap oSmoothedBitmap = new Bitmap(plDestWidth, plDestHeight);

            Graphics graphics = Graphics.FromImage(oSmoothedBitmap);
            graphics.InterpolationMode = poMode;
            graphics.DrawImage(oBitmap, 0, 0, plDestWidth, plDestHeight);

            return oSmoothedBitmap;
        }

        /// <summary>
        /// Copies a list image by image, keeping keys, depth and size.
        /// </summary>
        private ImageList ClonedImageList(ImageList poImageList)
        {
            ImageList oClonedImageList = new ImageList();

            // Depth and size are copied before any image is added, so the copy keeps the source's
            // format instead of the ImageList defaults.
            oClonedImageList.ColorDepth = poImageList.ColorDepth;
            oClonedImageList.ImageSize = poImageList.ImageSize;

            for (int i = 0; i <= poImageList.Images.Count - 1; i++)
            {
                // Each image is added with its key, so lookups by name also work on the copy.
                oClonedImageList.Images.Add(poImageList.Images.Keys[i], poImageList.Images[i]);
            }

            return oClonedImageList;
        }

        ///<summary>
        ///The folder with the icons.
        ///</summary>
        public string IconPath
        {
            set
            {
                //Nur wenn Verzeichnis existiert
                if (System.IO.Directory.Exists(value) == true)
                {
                    // A missing folder throws and keeps the previous path and lists. An existing
                    // one replaces both and reloads at once, so assigning the same path again
                    // rereads the folder.
                    _IconPath = value;
                    _ImageList16 = null;
                    _ImageList24 = null;
                    _ImageList32 = null;
                    _ImageList40 = null;
                    _ImageList48 = null;
                    LoadImageListIcons();
                }
                else
                {
                    throw new AppFrameException("Icon-Verzeichnis '" + value + "' kann nicht gefunden werden!");
                }
            }
            get
            {
                return _IconPath;
            }
        }

        /// <summary>
        /// Rebuilds all five lists from the image files under _IconPath. It returns true on
        /// success; otherwise it throws.
        /// </summary>
        internal bool LoadImageListIcons()
        {
            long lIconCounter = 0;
            string[] aFileTypes = { ".gif", ".jpg", ".bmp", ".png" };
            try
            {
                // Searches all subfolders and lists every file; only the extension filter below
                // decides what is loaded.
                string[] aIconList = System.IO.Directory.GetFiles(_IconPath.Replace('\\', System.IO.Path.DirectorySeparatorChar), "*.*", System.IO.SearchOption.AllDirectories);

                // The lists are created only after the file search succeeds. If GetFiles fails,
                // they stay null from the setter and every later lookup fails.
                _ImageList16 = new ImageList();
                _ImageList24 = new ImageList();
                _ImageList32 = new ImageList();
                _ImageList40 = new ImageList();
                _ImageList48 = new ImageList();

                // Colour depth and size are set before any image is added, so each image is stored
                // at 32 bit and scaled to the list size as it is added.
                _ImageList16.ColorDepth = ColorDepth.Depth32Bit;
                _ImageList16.ImageSize = new Size(16, 16);
                _ImageList24.ColorDepth = ColorDepth.Depth32Bit;
                _ImageList24.ImageSize = new Size(24, 24);
                _ImageList32.ColorDepth = ColorDepth.Depth32Bit;
                _ImageList32.ImageSize = new Size(32, 32);
                _ImageList40.ColorDepth = ColorDepth.Depth32Bit;
                _ImageList40.ImageSize = new Size(40, 40);
                _ImageList48.ColorDepth = ColorDepth.Depth32Bit;
                _ImageList48.ImageSize = new Size(48, 48);

                foreach (var sFile in aIconList)
                {
                    foreach (var sFileType in aFileTypes)
                    {
                        // The extension match is exact and case-sensitive, so files ending in
                        // ".PNG" or ".jpeg" are skipped without any error.
                        if ((sFileType == System.IO.Path.GetExtension(sFile)))
                        {
                            System.Drawing.Bitmap iBitmap = (Bitmap)Image.FromFile(sFile);

                            // Only the width picks the list. Each list scales what it receives to
                            // its own ImageSize, so a 16-pixel-wide image of any height lands in
                            // the 16x16 list. Images of any other width are not kept but still
                            // count toward the limit below.
                            switch (iBitmap.Size.Width)
                            {
                                case 16:
                                    // The key is the file name without extension, taken from any
                                    // subfolder, so files of the same name in different subfolders
                                    // share one key.
                                    _ImageList16.Images.Add(System.IO.Path.GetFileNameWithoutExtension(sFile), Image.FromFile(sFile));
                                    break;
                                case 24:
                                    _ImageList24.Images.Add(System.IO.Path.GetFileNameWithoutExtension(sFile), Image.FromFile(sFile));
                                    break;
                                case 32:
                                    _ImageList32.Images.Add(System.IO.Path.GetFileNameWithoutExtension(sFile), Image.FromFile(sFile));
                                    break;
                                case 40:
                                    _ImageList40.Images.Add(System.IO.Path.GetFileNameWithoutExtension(sFile), Image.FromFile(sFile));
                                    break;
                                case 48:
                                    _ImageList48.Images.Add(System.IO.Path.GetFileNameWithoutExtension(sFile), Image.FromFile(sFile));

                                    break;
                            }

                            lIconCounter = lIconCounter + 1;
                            // At most 1020 matching files are accepted. The 1021st aborts the
                            // whole load and leaves the lists partly filled.
                            if (lIconCounter > 1020)
                            {
                                throw new AppFrameException("Maximale Anzahl Icons erreicht!");
                            }

                        }
                    }
                }
                return true;

            }
            catch (Exception ex)
            {

                // Every failure, including the limit above, is rewrapped keeping only the message,
                // so the original exception type and stack are not passed on.
                throw new AppFrameException(ex.Message);
            }
        }

        /// <summary>
        /// Measures the text wrapped to the given width. The height limit caps the result, so a
        /// long text reports at most plMaxHeiht.
        /// </summary>
        private SizeF CalcSize(Graphics poGraphics, Font poFont, string psText, long plUseWidth, long plMaxHeiht)
        {
            SizeF oUseSize = new SizeF(plUseWidth, plMaxHeiht);
            StringFormat oStringFormat = new StringFormat();
            int iCharactersFitted;
            int iLinesFilled;
            SizeF oSizeNeeded = poGraphics.MeasureString(psText, poFont, oUseSize, oStringFormat, out iCharactersFitted, out iLinesFilled);
            
            return oSizeNeeded;
        }

        /// <summary>
        /// Builds a gallery tile: the icon centred at the top, an optional overlay to its right,
        /// and the text wrapped beneath. The width is fixed. The height starts at plMinHeight and
        /// grows with the text up to plMaxHeight. poIcon must not be null.
        /// </summary>
        public Bitmap CreateGalleryImage( int plFixedWidth, int plMinHeight, int plMaxHeight, Bitmap poIcon, Bitmap poOverlayIcon, string psText)
        {
            string sFontName = "Arial";
            int iFontSize = 8;

            Image oIcon = poIcon;
            Image oOverlayIcon = poOverlayIcon;

            Bitmap oImage = new Bitmap(plFixedWidth, plMinHeight);
            Graphics oGFX = System.Drawing.Graphics.FromImage(oImage);

            oGFX.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            Font oFont = new Font(sFontName, iFontSize);

            // Space left for text below the icon and a 4-pixel gap. For example, a minimum height
            // of 60 and a 32-pixel icon leave 24.
            long lTextFrameHeight = plMinHeight - oIcon.Height - 4;
            // Measured with a 200-pixel height cap, so the growth below is bounded by it as well
            // as by plMaxHeight.
            SizeF oSizeNeeded = CalcSize(oGFX, oFont, psText, plFixedWidth, 200);
            if (oSizeNeeded.Height > lTextFrameHeight)
            {
                // Grows by the shortfall. Text needing 38.4 pixels in a 24-pixel frame adds
                // round(14.4) = 14, giving 74, which is then capped at plMaxHeight.
                plMinHeight = plMinHeight + (int)Math.Round(oSizeNeeded.Height - lTextFrameHeight);
                if (plMinHeight > plMaxHeight)
                {
                    plMinHeight = plMaxHeight;
                }

                // A bitmap cannot be resized, so it is recreated at the new height. Nothing has
                // been drawn yet, so nothing is lost. The rendering hint belongs to the Graphics
                // object and must be set again.
                oGFX.Dispose();
                oImage.Dispose();
                oImage = new Bitmap(plFixedWidth, plMinHeight);
                oGFX = System.Drawing.Graphics.FromImage(oImage);
                oGFX.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            }



            SolidBrush oBrush = new SolidBrush(Color.Black);

            double dBrightness = 1.0;

            // With dBrightness at 1.0 this matrix is the identity. The fourth diagonal entry
            // scales alpha, so a smaller value would draw the icon faded.
            ColorMatrix colorMatrix = new ColorMatrix(new float[][]{
                 new float[] {1f, 0f, 0f, 0f, 0f,}, 
                 new float[] {0f, 1f, 0f, 0f, 0f,}, 
                 new float[] {0f, 0f, 1f, 0f, 0f,}, 
                 new float[] {0f, 0f, 0f, (float)dBrightness, 0f,}, 
                 new float[] {0f, 0f, 0f, 0f, 1f,}});

            ImageAttributes oDisabledAttributes = new ImageAttributes();
            oDisabledAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

            double dOverlayBrightness = 1.0;

            ColorMatrix oOverlayColorMatrix = new ColorMatrix(new float[][]{
                 new float[] {1f, 0f, 0f, 0f, 0f,}, 
                 new float[] {0f, 1f, 0f, 0f, 0f,}, 
                 new float[] {0f, 0f, 1f, 0f, 0f,}, 
                 new float[] {0f, 0f, 0f, (float)dOverlayBrightness, 0f,}, 
                 new float[] {0f, 0f, 0f, 0f, 1f,}});

            ImageAttributes oOverlayAttributes = new ImageAttributes();
            oOverlayAttributes.SetColorMatrix(oOverlayColorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

            // Centres the icon horizontally. Math.Round rounds halves to even, so an 80-wide tile
            // and a 31-wide icon give x = 24 from 24.5.
            oGFX.DrawImage(oIcon, new Rectangle((int)Math.Round((plFixedWidth - (double)oIcon.Width) / 2), 0, oIcon.Width, oIcon.Height), 0, 0, oIcon.Width, oIcon.Height, GraphicsUnit.Pixel, oDisabledAttributes);
            if (oOverlayIcon != null)
            {
                // The overlay starts at the icon's right edge, top-aligned, e.g. x = 56 for an
                // 80-wide tile and a 32-wide icon. Its width is not part of the centring, so it
                // can reach past the tile.
                oGFX.DrawImage(oOverlayIcon, new Rectangle((int)Math.Round((plFixedWidth - (double)oIcon.Width) / 2) + oIcon.Width, 0, oOverlayIcon.Width, oOverlayIcon.Height), 0, 0, oOverlayIcon.Width, oOverlayIcon.Height, GraphicsUnit.Pixel, oOverlayAttributes);
            }

            StringFormat oStringFormat = new StringFormat();
            oStringFormat.Alignment = StringAlignment.Center;
            oStringFormat.LineAlignment = StringAlignment.Near;


            // The text area starts 4 pixels below the icon and fills the remaining height,
            // matching the frame measured above. Text beyond it is clipped.
            RectangleF oRectangle = new RectangleF(0, oIcon.Height + 4, plFixedWidth, plMinHeight - oIcon.Height - 4);

            oGFX.DrawString(psText, oFont, oBrush, oRectangle, oStringFormat);

            oGFX.Dispose();

            return oImage;
        }



    }
}
