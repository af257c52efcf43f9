/*
 * Holds serializable branding values (application name, web addresses, file extensions, splash
 * label layout and colours) and a set of PNG images keyed by file name. LoadGraphics must run
 * before any image lookup, because both image lists stay null until it fills them. It searches a
 * directory tree and stores each image, with its file name without extension as the key, in two
 * parallel lists. get_Image turns an enum value into a key string through get_GetGraphicKey, scans
 * the key list and returns the image at the same index.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace TorroBex
{
	[Serializable]
	public class BrandingSettings 
	{
        /// <summary>
        /// Member names match the key strings that get_GetGraphicKey returns, so splash resolves to
        /// an image file named "splash.png" somewhere under the loaded folder.
        /// </summary>
        public enum GraphicKeys
        {
            splash,
            BarOverlay
        }

        #region Publics

		public string ApplicationName = "Noname";
		public string ForumURL = "http://www.vendor.example";
		public string ShopURL = "https://shop.vendor.example";
		public string ShopURLDownloadFormatString = "http://files.vendor.example/area1/Noname/{0}";
		public string VendorURL = "http://www.vendor.example";

		public string ApplicationsFileExtension = "aec";
		public string ValueSetFileExtension = "aevalues";
		public string NoteSetFileExtension = "aenotes";
		public string AdaptionNodeSetFileExtension = "aeindivs";
		public string AdaptionFlagSetFileExtension = "aeflags";
		public string ReferenceSetFileExtension = "aerefs";
		public string PredictionEffortSetFileExtension = "aepefforts";
		public string PermissionSetFileExtension = "aeperms";
		public string TemplateFileExtension = "aet";

		public bool ShowSplashVersionLabel = true;
		public int SplashVersionLabelX = -432;
		public int SplashVersionLabelY = 210;
		public int SplashVersionLabelFontSize = 7;
		public string SplashVersionLabelFontName = "Arial";
		public int SplashVersionLabelFontStyle;

		public int SplashLicenseLabelX = 10;
		public int SplashLicenseLabelY = -10;
		public int SplashLicenseLabelFontSize = 8;
		public string SplashLicenseLabelFontName = "Arial";
		public int SplashLicenseLabelFontStyle;

		public SerializableColor SplashLabelColor = Color.FromArgb(0xFF, 171, 197, 171);

		public SerializableColor ApplicationTint = Color.FromArgb(60, 60, 60);

        #endregion

        #region Privates

        /// <summary>
        /// Parallel lists: the key at index i names the image at index i in _GraphicList, and
        /// LoadGraphics adds to both together.
        /// </summary>
        private List<string> _GrpahicListKeys;
        private List<Image> _GraphicList;

        #endregion

        #region Public Methods

        public Image get_Image( GraphicKeys peGraphicKey )
        {
            for( int i = 0; i <= _GrpahicListKeys.Count - 1; i++ ) 
            {
                // The comparison is ordinal and case-sensitive, so "Splash.png" would not match
                // the key "splash". If two subfolders hold files with the same name, the first one
                // found wins.
                if( ( _GrpahicListKeys[ i ] ?? "" ) == ( get_GetGraphicKey( peGraphicKey ) ?? "" ) ) 
                {
                    return _GraphicList[ i ];
                }
            }

            throw new Exception( "Datei '" + peGraphicKey.ToString() + "' konnte nicht gefunden werden!" );
        }

        public string get_GetGraphicKey( GraphicKeys peGraphicKeys )
        {
            switch( peGraphicKeys ) 
            {
                case GraphicKeys.splash:
                    return "splash";
                case GraphicKeys.BarOverlay:
                    return "BarOverlay";
            }

            // Reached only for an integer cast to GraphicKeys that names no member.
            return "";
        }


        #endregion

        #region Internals

        internal bool LoadGraphics( string psImagePath )
        {
            bool vbRetVal = false;
            // Clearing first means a failed load never leaves the previous image set in place.
            _GraphicList = null;
            _GrpahicListKeys = null;
            long vlI = 0;
            // Path.GetExtension includes the leading dot and the match is case-sensitive, so only
            // files ending exactly in ".png" are loaded.
            string[] vsTypes = { ".png" };
            vbRetVal = false;

            try 
            {
                // Backslashes become the platform separator, so Windows-style paths also resolve
                // where '/' is used. All subdirectories are searched.
                string[] vsFiles = Directory.GetFiles( psImagePath.Replace( '\\', Path.DirectorySeparatorChar ), "*.*", SearchOption.AllDirectories );
                _GraphicList = new List<Image>();
                _GrpahicListKeys = new List<string>();
                foreach( string vsFile in vsFiles ) 
                {
                    foreach( string vsType in vsTypes ) 
                    {
                        if( ( vsType ?? "" ) == ( Path.GetExtension( vsFile ) ?? "" ) ) 
                        {
                            var oBmp = ( Bitmap ) Image.FromFile( vsFile );
                            _GrpahicListKeys.Add( Path.GetFileNameWithoutExtension( vsFile ) );
                            _GraphicList.Add( Image.FromFile( vsFile ) );
                            vlI = vlI + 1;
                            // The count is checked after adding, so the exception fires on the
                            // 51st image and at most 50 load cleanly.
                            if( vlI > 50 ) 
                            {
                                throw new Exception( "Maximale Anzahl Images erreicht!" );
                            }
                        }
                    }
                }

                vbRetVal = true;
            } 
            catch (Exception ex) 
            {
                // Every error, including the image limit, reaches the caller as a new Exception
                // carrying only the message, so callers see either true or an exception.
                throw new Exception( ex.Message );
            }

            return vbRetVal;
        }

        #endregion

    }
}
