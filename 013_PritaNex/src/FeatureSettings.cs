namespace PritaNex
{
	///<summary>
	///The class holds all features and is used on the GUIs.
	///</summary>
	///<example> 
	///This sample shows how to create an instance of the "FeatureSettings" class.
	///<code>
	///FeatureSettings oFeatureSettings = new FeatureSettings();
	///</code> 
	///</example>
public class FeatureSettings
	{
		/// <summary>
		/// Alle Einstellungen
		/// </summary>
		/// <remarks>NameCamelCase</remarks>
		public C_AllSettings AllSettings = new C_AllSettings();

        ///<summary>
        ///The class holds all settings of a system.
        ///</summary>
        ///<example> 
        ///This sample shows how the "AllSettings" class. 
        ///<code>
        ///FeatureSettings oFeatureSettings = new FeatureSettings();
        ///oFeatureSettings.AllSettings;
        ///</code> 
        ///</example>
        public class C_AllSettings
		{
			/// <summary>
			/// UI-Changes
			/// </summary>
			/// <remarks>NameCamelCase</remarks>
			public C_Application Application = new C_Application();
            ///<summary>
            ///Stores the settings of the UI.
            ///</summary>
            ///<example> 
            ///This sample shows how to access the class "Application".
            ///<code>
            ///FeatureSettings oFeatureSettings = new FeatureSettings();
            ///oFeatureSettings.AllSettings.Application;
            ///</code> 
            ///</example>
            public class C_Application
			{
				/// <summary>
				/// Lokalisierungsformular auf den Templates anzeigen
				/// </summary>
				public bool ShowTemplateLocalizationControls = true;
			}
		}
	}
} //end of root namespace
