using System.Windows.Forms;

namespace RenvaTix.GUI
{
    /// <summary>
    /// Message dialogs and window calls shared by the windows of the manager.
    /// </summary>
    public static class GUIStaticMethods
    {
        /// <summary>
        /// LockWindowUpdate allows only one locked window at a time across the system. Passing
        /// IntPtr.Zero unlocks it again. A lock that is never released leaves that window without
        /// redraws.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32", EntryPoint = "LockWindowUpdate")]
        private static extern System.IntPtr LockWindowUpdateNative(System.IntPtr hWnd);

        /// <summary>
        /// Locks or (IntPtr.Zero) releases the redraw of a window. Mono's user32 has no
        /// LockWindowUpdate: there the window simply redraws as it changes.
        /// </summary>
        public static System.IntPtr LockWindowUpdate(System.IntPtr hWnd)
        {
            try
            {
                return LockWindowUpdateNative(hWnd);
            }
            catch (System.EntryPointNotFoundException)
            {
                return System.IntPtr.Zero;
            }
        }

        /// <summary>
        /// The label of an assessment's state, as the list and the calendar's flyout show it.
        /// </summary>
        public static string AssessmentStateText(auditDAO.Records.AssessmentsRecord.AssessmentState peState)
        {
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;
            switch (peState)
            {
                case auditDAO.Records.AssessmentsRecord.AssessmentState.Activated:
                    return loLabels.T_Activated;
                case auditDAO.Records.AssessmentsRecord.AssessmentState.Completed:
                    return loLabels.T_Locked;
                case auditDAO.Records.AssessmentsRecord.AssessmentState.Created:
                    return loLabels.T_Created;
                default:
                    return loLabels.T_Deactivated;
            }
        }

        /// <summary>
        /// Shows an error message over the given owner. Without a caption the dialog is titled
        /// with the "Error" label of the current language.
        /// </summary>
        public static DialogResult ErrorMsgDialog(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            return DevComponents.DotNetBar.MessageBoxEx.Show(poOwner, MessageText(psMessage), psCaption ?? PritaNex.Handler.LanguageHandler.AllText.Labels.T_Error, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// The text of a message without the kind the service's answers begin with ("INF_",
        /// "ERR_"), which the callers hand on whole.
        /// </summary>
        public static string MessageText(string psMessage)
        {
            return System.Text.RegularExpressions.Regex.Replace(psMessage ?? "", "^(INF|ERR)_", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }
    }
}
