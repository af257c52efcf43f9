/*
 * Holds the branding values for the application: its display name, web links, the file extension
 * for each document type, and splash-screen label placement, font and colours. It also keeps a
 * keyed set of PNG images loaded from a folder. LoadGraphics must run before GetImage. GetImage
 * resolves a GraphicKeys value to its key string through GetGraphicKey, then returns the image
 * whose file name, without extension, matches that key.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;


namespace PritaNex
{
    [Serializable]
    public class BrandingSettings
    {
        /// <summary>
        /// GetGraphicKey maps each member to an image file name without extension. A new member
        /// needs a case there and a matching PNG file, or GetImage throws.
        /// </summary>
        public enum GraphicKeys
        {
            splash = 0,
            btnActivate = 1
        }

        //Legt die Applikation fest, wird zur Anzeige in der Hauptform verwenden
        public string ApplicationName = "Noname";
        //Verlinkung im Branding Dialog
        public string ForumURL = "https://forum.vendor.example/";
        public string ShopURL = "https://shop.noname.example";
        public string ShopURLDownloadFormatString = @"http://files.vendor.example/area1/Noname/{0}";
        public string VendorURL = @"http://www.vendor.example";
        public string ApplicationsFileExtension = "aec";
        public string TemplateFileExtension = "aet";
        public string ValueSetFileExtension = "aevalues";
        public string NoteSetFileExtension = "aenotes";
        public string AdaptionNodeSetFileExtension = "aeindivs";
        public string AdaptionFlagSetFileExtension = "aeflags";
        public string ReferenceSetFileExtension = "aerefs";
        public string PredictedEffortSetFileExtension = @"aepefforts";
        public string PermissionSetFileExtension = "aeperms";
        public string ScheduleFileExtension = "aes";

        public string LayoutFileExtension = "aml";
        public string BookingFileExtension = "hfpf";
        public string AccountsChartFileExtension = "hfpkp";
        public string CalcFileExtension = "hfpcalc";

        public bool ShowSplashVersionLabel = true;
        public int SplashVersionLabelX = -432;
        public int SplashVersionLabelY = 210;
        public int SplashVersionLabelFontSize = 7;
        public int SplashVersionLabelFontStyle;

        public String SplashVersionLabelFontName = "Arial";
        public int SplashLicenseLabelX = 10;
        public int SplashLicenseLabelY = -10;
        public int SplashLicenseLabelFontSize = 8;
        public int SplashLicenseLabelFontStyle;
        public string SplashLicenseLabelFontName = "Arial";
        public SerializableColor SplashLabelColor = (SerializableColor)Color.FromArgb(255, 90, 90, 90);
        public SerializableColor ApplicationTint = (SerializableColor)Color.FromArgb(60, 60, 60);

        /// <summary>
        /// Runs parallel to _GraphicList: the key at index i names the image at the same index.
        /// Both lists must be added to together and in the same order.
        /// </summary>
        private List<string> _GrpahicListKeys;

        private List<Image> _GraphicList;


        /// <summary>
        /// Clears both lists, then walks every file under the folder and all its subfolders and
        /// loads each one whose extension equals ".png". The comparison is case-sensitive, so
        /// ".PNG" files are skipped. Any failure, such as a missing folder or a bad image file, is
        /// rethrown as a new Exception carrying only the message. True is the only value this
        /// method returns.
        /// </summary>
        internal bool LoadGraphics(string psImagePath)
        {
            _GraphicList = null;
            _GrpahicListKeys = null;

            bool rslt;
            long GraphicLengthSum = 0L;
            string[] ImageExtentions = new string[] { ".png" };
            try
            {
                // Backslashes are turned into the platform separator, so Windows-style paths from
                // settings also resolve where the separator differs.
                string[] FileList = Directory.GetFiles(psImagePath.Replace('\\', Path.DirectorySeparatorChar), "*.*", SearchOption.AllDirectories);
                _GraphicList = new List<Image>();
                _GrpahicListKeys = new List<string>();
                foreach (string File in FileList)
                {
                    foreach (string Ext in ImageExtentions)
                    {
                        if ((Ext ?? "") == (Path.GetExtension(File) ?? ""))
                        {
                            var test = Bitmap.FromFile(File);
                            _GrpahicListKeys.Add(Path.GetFileNameWithoutExtension(File));
                            _GraphicList.Add(Bitmap.FromFile(File));
                            // Counts the images loaded so far. The exception is thrown on the 51st
                            // image after it was already added, so both lists hold 51 entries when
                            // the error reaches the caller.
                            GraphicLengthSum += 1L;
                            if (GraphicLengthSum > 50L)
                                throw new Exception("Maximale Anzahl Images erreicht!");
                        }
                    }
                }

                rslt = true;
            }

            catch (Exception EX)
            {
                throw new Exception(EX.Message);
            }

            return rslt;
        }

        /// <summary>
        /// Searches linearly in load order. When several subfolders hold a file with the same name,
        /// the one loaded first wins. Throws when no key matches, and fails with a null reference
        /// if LoadGraphics was never called.
        /// </summary>
        public Image GetImage(GraphicKeys peGraphicKey)
        {
            int i;
            for (i = 0; i <= _GrpahicListKeys.Count - 1; i++)
            {
                if ((_GrpahicListKeys[i] ?? "") == (GetGraphicKey(peGraphicKey) ?? ""))
                    return _GraphicList[i];
            }

            throw new Exception("Datei '" + peGraphicKey.ToString() + "' konnte nicht gefunden werden!");
        }

        public string GetGraphicKey(GraphicKeys peGraphicKeys)
        {
            switch (peGraphicKeys)
            {
                case GraphicKeys.splash:
                    return "splash";
                case GraphicKeys.btnActivate:
                    return "btnActivate";
                default:
                    return "";
            }
        }
    }
}
