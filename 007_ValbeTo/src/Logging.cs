using NLog;
using System.Diagnostics;
using System.Reflection;

namespace ValbeTo
{
    /// <summary>
    /// Zentralitätsklasse für alle Logger-Methoden
    /// </summary>
    public class Logging
    {

        /// <summary>
        /// Der AE-Logger Klassenweit bereitstellen. Verwendung siehe NLog
        /// </summary>
        private static NLog.Logger moLogger = NLog.LogManager.GetLogger("AE");

        /// <summary>
        /// Ausgabe von Trace-Meldungen für die entsprechenden Aufrufe aktivieren oder deaktivieren
        /// </summary>
        public static bool ActivateMethodTrace = false;

        /// <summary>
        /// Trackt den Methodenaufruf im AutoreAssistent. Benötigt zum Fehlertracking in Lieve-Systemen bei unvorhersehbaren Ereignissen (z.B. Stromausfall o.ä).
        /// </summary>
        public static void TraceEnterMethods()
        {
            // The flag is checked first, so the costly StackTrace is built only while tracing is
            // on.
            if (ActivateMethodTrace)
            {
                StackTrace oTrackTrace = new StackTrace();
                // Frame 0 is this method, frame 1 is the caller being logged. If the JIT inlined
                // the caller, frame 1 shows the method above it.
                MethodBase oMethodBase = oTrackTrace.GetFrame(1).GetMethod();
                // Logged at Trace level on the "AE" logger as Type.Method.ENTER. It appears only
                // if the NLog configuration enables Trace for that logger.
                moLogger.Trace(
                    oMethodBase.DeclaringType.ToString() + "." + oMethodBase.Name +
                    ".ENTER");
            }
        }

        /// <summary>
        /// Trackt den Methodenaufruf im AutoreAssistent. Benötigt zum Fehlertracking in Lieve-Systemen bei unvorhersehbaren Ereignissen (z.B. Stromausfall o.ä).
        /// </summary>
        public static void TraceLeaveMethods()
        {
            if (ActivateMethodTrace)
            {
                StackTrace oTrackTrace = new StackTrace();
                MethodBase oMethodBase = oTrackTrace.GetFrame(1).GetMethod();
                moLogger.Trace(
                    oMethodBase.DeclaringType.ToString() + "." + oMethodBase.Name +
                    ".EXIT");
            }
        }


    }
}
