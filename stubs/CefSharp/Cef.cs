// Stand-in for the outside CefSharp browser library: global set-up. There is no Chromium process to start, so
// Initialize only records that it ran; the settings are kept but change nothing here.
using System.Collections.Generic;

namespace CefSharp
{
    public static class Cef
    {
        private static bool mbInitialized;

        public static void EnableHighDPISupport()
        {
        }

        // Like the library, set-up happens once per process; a second call does not set up again.
        public static bool Initialize(CefSettings settings)
        {
            if (mbInitialized)
                return false;
            mbInitialized = true;
            return true;
        }
    }

    public class CefSettings
    {
        public string BrowserSubprocessPath { get; set; }
        public IDictionary<string, string> CefCommandLineArgs { get; } = new Dictionary<string, string>();
        public LogSeverity LogSeverity { get; set; }
    }

    public enum LogSeverity
    {
        Disable
    }
}
