/*
 * Holds per-user options as public fields whose initializers set the defaults. The class carries
 * the Serializable attribute, and the two nested enums, EditModes and DocumentMousewheelHandlings,
 * define the values that EditMode and DocumentScrollHandling can take.
 */
using System;
using System.Xml.Serialization;

namespace TorroBex
{
    [System.Serializable()]
    public class UserSettings
    {

        /// <summary>
        /// The numbers are explicit, so each mode's integer value stays fixed even if members are
        /// reordered. Developer is 0 and is also the default of EditMode.
        /// </summary>
        public enum EditModes
        {
            Developer = 0,
            Manager = 1,
            Reporter = 2,
        }
        public bool UseDefaultValueHistory = false;
        public bool AutoSaveExample = true;
        public bool SaveWindowSettings = true;
        public bool CheckForUpdates = true;
        public bool AutoReportUpdateOnValueChange = true;
        public bool AutoCompile = true;
        public bool CheckForContainerChanges = true;
        public bool AutoHideDockContainerOnAppLostFocus = true;
        public bool SearchResultCountInfo = true;
        public bool JavaScriptFeatures = true;
        public bool EnableSound = false;
        public EditModes EditMode = EditModes.Developer;
        /// <summary>
        /// These have no explicit numbers, so they take 0, 1 and 2 in declaration order, and
        /// reordering them changes their values. Standard is 0 and is the default of
        /// DocumentScrollHandling.
        /// </summary>
        public enum DocumentMousewheelHandlings
        {
            Standard,
            PanelMousewheelEvent,
            PanelMousewheelEventFixedDelta
        }
        public DocumentMousewheelHandlings DocumentScrollHandling = DocumentMousewheelHandlings.Standard;
        public bool MainReportPreviewBySelection = false;
        public bool UseHTMLPreview = false;
        public bool MultiLineTabMatrix = false;
        /// <summary>
        /// Has no initializer, so it starts as false like any bool field.
        /// </summary>
        public bool ShowSearchTabLineNumbers;


        public int ValueChangeUpdateInterval = 500;
        public string DeveloperVendorKeyFilename = "";
        public string ManualProxyAddress = "";
        public bool BypassProxyOnLocal = true;
        public bool SaveProxyCredentials = true;

        public bool GrayOutInactiveTreeNodes = true;
        public bool EnablePreviewHyperlinks = true;
        public bool UseSimpleJumppointBehaviour = true;
        public string LanguageFile = "";
        public string FeatureFile = "";

    }
}
