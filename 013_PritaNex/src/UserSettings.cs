/*
 * A serializable record of user preferences held in public fields. Fields without initializers
 * start at false or zero.
 */
using System;

namespace PritaNex
{[Serializable()]
     public class UserSettings
     {
        public ushort RefreshIntervall;
        public bool ActivateServiceTrace;
        public bool ActivateManagerTrace;
        public bool BypassProxyOnLocal;
        public ushort RequestTimeout;
        public bool EnableSound;
        public bool AutoSaveExample = true;
        public bool SaveProxyCredentials = true;
        public string ManualProxyAddress = "";
        public bool SaveWindowSettings = true;
        public bool CheckForUpdates = true;
        /// <summary>
        /// Both file names start as empty strings, not null.
        /// </summary>
        public string LanguageFile = "";
        public string FeatureFile = "";
     }
}
