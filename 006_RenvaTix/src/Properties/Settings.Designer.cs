namespace RenvaTix.Properties
{
    /// <summary>
    /// The program's own user settings (Properties/Settings.settings): the custom colour slots of
    /// the colour dialog.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int[] CustomColors
        {
            get { return ((int[])(this["CustomColors"])); }
            set { this["CustomColors"] = value; }
        }
    }
}
