/*
 * Captures the US English and German cultures, plus the culture the current thread has when the
 * object is constructed.
 */
using System.Globalization;
using System.Threading;

namespace PritaNex
{
    public class SystemInfo
    {
        public CultureInfo CulterInfoDE;
        public CultureInfo CulterInfoUS;
        public CultureInfo CulterInfoCURRENT;


        public SystemInfo()
        {
            CulterInfoUS = CultureInfo.GetCultureInfo("en-US");
            CulterInfoDE = CultureInfo.GetCultureInfo("de-DE");
            CulterInfoCURRENT = Thread.CurrentThread.CurrentCulture;
        }
    }
}
