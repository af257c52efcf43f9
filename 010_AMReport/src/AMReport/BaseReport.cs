/*
 * Declares the common base of the report classes: an engine reference, the shared localized
 * labels, and the abstract GenerateReport each report implements.
 */
using PritaNex;

namespace AMReport
{
    public abstract class BaseReport
    {
        protected AMEngine.Engine moAMEngine;
        // report generation
        public abstract string GenerateReport(string psPath, int piTargetWidth = 0);
        protected PritaNex.LanguageHandler.C_AllText.C_AllLabels moLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;
    }
}
