/*
 * Remembers each window's position, size and state under its form name, together with keyed
 * numbers and strings and a recent-files list, all in serializable containers. SetFormSettings
 * records a form's bounds, and RestoreFormSettings applies them back, falling back to supplied
 * defaults and clamping the window onto its screen. Older saved data may hold plain file names in
 * RecentFileList. ConvertRecentFileListToV2 turns them into RecentFileListV2 entries, which the
 * recent-file lookup and update methods use.
 */
using System;

namespace TorroBex
{
	/// <summary>
	/// WindowState holds the integer value of FormWindowState. Width and Height default to 400, so
	/// an entry created while the form is not Normal still restores to a usable size.
	/// </summary>
	[Serializable()]
	public class FormSettings 
	{

        #region Publics

		public int Left;

		public int Top;

		public int WindowState;

		public int Width = 400;

		public int Height = 400; 

        #endregion
    }

	/// <summary>
	/// Einstellungen für  die Sitzung
	/// </summary>
	[Serializable()]
	public class DynamicSettings 
	{

        #region Convert

        public void ConvertRecentFileListToV2() 
        {
            // Copies only while V2 is still empty, so calling this again after conversion adds no
            // duplicates. The old list itself is not cleared.
            if( RecentFileList.Count > 0 && RecentFileListV2.Count <= 0 ) 
            {
                foreach( string vsFilename in RecentFileList ) 
                {
                    RecentFileListV2.Add( new RecentFileinfo( Guid.Empty, Guid.Empty, Guid.Empty, vsFilename ) );
                }
            }
        }

        #endregion

        #region Public Methods

        public void SetFormSettings( System.Windows.Forms.Form poForm )
		{
			// Forms that share a Name share one entry.
			FormSettings oFormSettings = null;

			// Fenster schon bekannt, Einstellungen werden abgerufen
			if( FormSizeList.ContainsKey( poForm.Name ) ) 
            {
				oFormSettings = FormSizeList[ poForm.Name ];

			} else 
            {
				oFormSettings = new FormSettings();
				FormSizeList.Add( poForm.Name, oFormSettings );
			}

			// Fenstergröße merken (nur wenn normal) (also nicht minimiert)
			if( poForm.WindowState == System.Windows.Forms.FormWindowState.Normal ) 
            {
				oFormSettings.Left = poForm.Left;
				oFormSettings.Top = poForm.Top;
				oFormSettings.Width = poForm.Width;
				oFormSettings.Height = poForm.Height;
			}

			// Fensterstatus merken, dann aber ignorieren wenn minimiert (als normal merken)
			if( poForm.WindowState == System.Windows.Forms.FormWindowState.Minimized ) 
            {
				// A restore therefore never opens the form minimized.
				oFormSettings.WindowState = ( int )System.Windows.Forms.FormWindowState.Normal;
			} else 
            {
				oFormSettings.WindowState = ( int )poForm.WindowState;
			}

		}


		public void RestoreFormSettings( System.Windows.Forms.Form moForm, FormSettings poDefaultSettings = null ) 
        {
			// A saved entry wins over poDefaultSettings. With neither, the form is left untouched.
			FormSettings oFormSettings = poDefaultSettings;

			// Fenster schon bekannt, Einstellungen werden abgerufen
			if( FormSizeList.ContainsKey( moForm.Name ) ) 
            {
				oFormSettings = FormSizeList[ moForm.Name ];
			}


			// Fenster soll verwendet werden wenn Key und Settings vorhanden
			if( oFormSettings != null ) 
            {
				moForm.Left = oFormSettings.Left;
				moForm.Top = oFormSettings.Top;
				moForm.Width = oFormSettings.Width;
				moForm.Height = oFormSettings.Height;
				// Bounds are set before the state, so a form restored as Maximized still has the
				// saved Normal bounds to return to.
				moForm.WindowState = ( System.Windows.Forms.FormWindowState )oFormSettings.WindowState;

				// Fenster muss sich auf einem Bildschirm alleine befinden
				// (alte angemeldete Monitore sind aus)
				System.Windows.Forms.Screen vr = System.Windows.Forms.Screen.FromControl( moForm );
				// Top and Left are kept at or past the working area's origin and at least 60
				// pixels short of its far edge. For example, with working area X=0 and Width=1920,
				// a saved Left of 2500 becomes Min(2500, 1860) = 1860.
				moForm.Top = System.Math.Max( moForm.Top, vr.WorkingArea.Y );
				moForm.Left = System.Math.Max( moForm.Left, vr.WorkingArea.X );
				moForm.Top = System.Math.Min( moForm.Top, vr.WorkingArea.Y + vr.WorkingArea.Height - 60 );
				moForm.Left = System.Math.Min( moForm.Left, vr.WorkingArea.X + vr.WorkingArea.Width - 60 );
			}
		}

		public void SetNumericValue( string psKey, long plValue ) 
        {
			string vsKey = psKey;

			// Remove-then-Add makes this an insert-or-replace. The same pattern is used in
			// SetStringValue.
			if( NumericValueList.ContainsKey( vsKey ) ) 
            {
				NumericValueList.Remove( vsKey );
			}
			NumericValueList.Add( vsKey, plValue );
		}


		/// <summary>
		/// Returns plDefaultValue when the key is absent.
		/// </summary>
		public long RestoreNumericValue( string psKey, long plDefaultValue = 0 ) 
        {
			long vlRetVal = 0;

			vlRetVal = plDefaultValue;
			string vsKey = psKey;
			if( NumericValueList.ContainsKey( vsKey ) ) 
            {
				vlRetVal = NumericValueList[ vsKey ];
			}

			return vlRetVal;
		}

		public void SetStringValue( string psKey, string psValue ) 
        {
			if( StringValueList.ContainsKey( psKey ) ) 
            {
				StringValueList.Remove( psKey );
			}

			StringValueList.Add( psKey, psValue );
		}

		public string RestoreStringValue( string psKey, string psDefaultValue = "" ) 
        {
			string vsRetVal = null;
			vsRetVal = psDefaultValue;

			string vsKey = psKey;
			if( StringValueList.ContainsKey( vsKey ) ) 
            {
				vsRetVal = StringValueList[ vsKey ];
			}

			return vsRetVal;
		}

		public RecentFileinfo TryGetRecentFileInfo( string psFilename )
		{
			try {
				// Matches case-insensitively through ToUpper and returns the first match, or null
				// when there is none. The catch also yields null when psFilename or an entry's
				// Filename is null, because ToUpper then throws.
				return RecentFileListV2.Find(( fi ) => { return fi.Filename.ToUpper().Equals( psFilename.ToUpper() ); } );

			} catch( Exception ) 
            {
				return null;
			}
		}


		/// <summary>
		/// Removes any case-insensitive duplicates and appends the entry, so the newest entry sits
		/// last. Files missing on disk are not added, but trimming still runs.
		/// </summary>
		public void SetRecentFileInfo( RecentFileinfo poRFI, int plMaxFiles = 10 ) 
        {

			// Vorhandene Einträge zuerst löschen
			// nur wenn die Datei noch existiert
			if( System.IO.File.Exists( poRFI.Filename ) ) 
            {
				RecentFileListV2.RemoveAll( ( fi ) => { return fi.Filename.ToUpper() == poRFI.Filename.ToUpper(); } );

				// Neue Eintragung hinzufügen
				RecentFileListV2.Add( poRFI );
			}

			// Überzählige entfernen
			while( RecentFileListV2.Count > plMaxFiles ) 
            {
				// Drops from the front, the oldest end. For example, 11 entries with plMaxFiles 10
				// lose index 0.
				RecentFileListV2.RemoveAt( 0 );
			}
		}

        #endregion

        #region Publics

		public SerializableDictionary<string, long> NumericValueList = new SerializableDictionary<string, long>();
		

		public SerializableDictionary<string, string> StringValueList = new SerializableDictionary<string, string>();
		


		public SerializableDictionary<string, FormSettings> FormSizeList = new SerializableDictionary<string, FormSettings>();

		// Alte Liste, muss intern zuerst auf V2 umgestellt werden!
		public System.Collections.Generic.List<string> RecentFileList = new System.Collections.Generic.List<string>();

		public System.Collections.Generic.List<RecentFileinfo> RecentFileListV2 = new System.Collections.Generic.List<RecentFileinfo>();

        #endregion

        #region Subclass

		/// <summary>
		/// The Guids stay Guid.Empty for entries converted from the old list, which carry only a
		/// Filename.
		/// </summary>
		public class RecentFileinfo 
		{
			public Guid ClassGuid;

			public Guid DocGuid;

			public Guid DialogGuid; 

			public string Filename;

			public RecentFileinfo() { }

			public RecentFileinfo( Guid pgClassGuid, Guid pgDocGuid,Guid pgDialogGuid, string psFilename ) 
			{
				ClassGuid = pgClassGuid;
				DocGuid = pgDocGuid;
				DialogGuid = pgDialogGuid;
				Filename = psFilename;
			} 
        }

        #endregion

    }
}
