using System.Windows.Forms;

namespace RenvaTix.GUI
{
    /// <summary>
    /// Message dialogs shared by the windows of the manager.
    /// </summary>
    public static class GUIStaticMethods
    {
        /// <summary>
        /// Shows an error message over the given owner. Without a caption the dialog is titled
        /// with the "Error" label of the current language.
        /// </summary>
        public static DialogResult ErrorMsgDialog(IWin32Window poOwner, string psMessage, string psCaption = null)
        {
            return DevComponents.DotNetBar.MessageBoxEx.Show(poOwner, psMessage, psCaption ?? PritaNex.Handler.LanguageHandler.AllText.Labels.T_Error, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}
