/*
 * Keeps session-scoped numbers and strings in serializable dictionaries, with get-or-default and
 * overwrite-on-set accessors, plus an initial directory string. SystemInfo captures fixed en-US
 * and de-DE cultures and the current thread culture.
 */
namespace TorroBex
{
	public class SessionSettings
	{
        #region Public Methods

		/// <summary>
		/// Returns plDefaultValue unchanged when the key is absent.
		/// </summary>
		public long GetNumericValue( string psKey, long plDefaultValue ) 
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
			string vsKey = psKey;
			// Removing first lets an existing key take the new value instead of making Add fail on
			// the duplicate.
			if( StringValueList.ContainsKey( vsKey ) ) 
            {
				StringValueList.Remove( vsKey );
			}
			StringValueList.Add( vsKey, psValue );
		}

		public string GetStringValue( string psKey, string psDefaultValue ) 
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
		
		/// <summary>
		/// Uses the same replace pattern as SetStringValue, keeping one value per key.
		/// </summary>
		public void SetNumericValue( string psKey, long plValue ) 
        {
			string vsKey = psKey;
			if( NumericValueList.ContainsKey( vsKey ) ) 
            {
				NumericValueList.Remove( vsKey );
			}
			NumericValueList.Add( vsKey, plValue );
		}

        #endregion

        #region Publics

		public string OpenAndSaveContainerInitialDirectory = "";

		public SerializableDictionary<string, long> NumericValueList = new SerializableDictionary<string, long>();
		

		public SerializableDictionary<string, string> StringValueList = new SerializableDictionary<string, string>(); 

        #endregion
    }

	/// <summary>Einstellungen zum Computer/System</summary>
	public class SystemInfo
	{
		public System.Globalization.CultureInfo CulterInfoDE;
		public System.Globalization.CultureInfo CulterInfoUS;
		public System.Globalization.CultureInfo CulterInfoCURRENT;

		public SystemInfo()
		{
			CulterInfoUS = System.Globalization.CultureInfo.GetCultureInfo( "en-US" );
			CulterInfoDE = System.Globalization.CultureInfo.GetCultureInfo( "de-DE" );
			// Captured once from the constructing thread, so later culture changes on any thread
			// are not reflected here.
			CulterInfoCURRENT = System.Threading.Thread.CurrentThread.CurrentCulture;
		}

	}
}
