/*
 * Starts the desktop application: it hides any console window, checks that two master keys share
 * one fingerprint, builds the engine from the start-up folder and two XML files in it, and creates
 * the main form around that engine. Before the message loop starts, it compares the licensed
 * application scope with the branding name and returns on a mismatch. It then fixes the culture to
 * de-DE for this thread and for threads started later. Any exception during start-up or while the
 * form runs ends in a plain message box.
 */
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace RenvaTix
{
    public abstract class clsMain
    {
        #region 'Logging'
        /// <summary>
        /// Static logger for this class; its Debug milestones show in the log how far start-up got
        /// before a failure.
        /// </summary>
        private static readonly NLog.Logger moApplicationLogger = NLog.LogManager.GetLogger("Application.ClsMain");
        #endregion

        #region 'WinAPIProps'
        [DllImport("user32")]
        private static extern bool SetProcessDPIAware();
        #endregion
        #region 'WinAPIPropsHideConsole'

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        static extern IntPtr GetConsoleWindow();

        private const int SW_HIDE = 0;
        #endregion

        /// <summary>
        /// Entry Point
        /// </summary>
        [STAThread]
        public static void Main()
        {
            #region 'HideConsole'
            // Hiding the console only has an effect when the process owns a console window;
            // without one the handle is zero and the call changes nothing. Elsewhere than on
            // Windows (Mono) there is neither the console API nor a console window to hide.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                var handle = GetConsoleWindow();
                // Hide
                ShowWindow(handle, SW_HIDE);
            }
            #endregion

            // WinForms requires both calls to come before the first window is created, which is
            // why they precede the engine and form construction.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            try
            {
                moApplicationLogger.Debug("Applicationstart");

                // Runs before the engine is built, so a key mismatch throws into the catch below
                // and the application shows that message without ever building a form.
                InitVendorKeys();

                AMEngine.Engine AuditEngine = new AMEngine.Engine(Application.StartupPath,
                                                                  Application.StartupPath + "\\SystemConfig.xml",
                                                                  Application.StartupPath + "\\BrandingConfig.xml",
                                                                  true);

                moApplicationLogger.Debug("BeforeNewMainForm");
                //Start the application
                frmMain mainForm = new frmMain(AuditEngine);
                moApplicationLogger.Debug("AfterNewMainForm");
                // Null and empty count as equal here: a null scope against an empty name passes,
                // while a scope "X" against a null name fails and stops start-up.
                if ((AuditEngine.AppHandler.SystemSettings.ApplicationScope ?? "") != (AuditEngine.AppHandler.BrandingSettings.ApplicationName ?? ""))
                {
                    DevComponents.DotNetBar.MessageBoxEx.Show(mainForm, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Errors.T2_LicenseScope,
                        AuditEngine.AppHandler.BrandingSettings.ApplicationName, Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_AppWillBeClosed),
                        PritaNex.Handler.LanguageHandler.AllText.Labels.T_Error, MessageBoxButtons.OK, MessageBoxIcon.Error);

                    // Returning here ends Main without Application.Run, so the form is never
                    // shown.
                    return;
                }
                // These lines run after the form was constructed and after the scope message, so
                // both used the thread's starting culture. The two Default properties make threads
                // started later use de-DE as well.
                CultureInfo Lci = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
                Thread.CurrentThread.CurrentUICulture = Lci;
                Thread.CurrentThread.CurrentCulture = Lci;
                CultureInfo.DefaultThreadCurrentCulture = Lci;
                CultureInfo.DefaultThreadCurrentUICulture = Lci;

                moApplicationLogger.Debug("BeforeApplicationRun");
                Application.Run(mainForm);

            }
            catch (Exception ex)
            {
                // Only the message text is shown, without the stack trace, and Main then returns,
                // which ends the process.
                MessageBox.Show(ex.Message);
            }

        }

        /// <summary>
        /// Prueft, dass der Fingerprint des Master-Keys im auditManager mit dem der auditEditor-Komponenten
        /// uebereinstimmt, und initialisiert danach die Vendor-Keys ueber AuditHandler.VendorKeyBootstrap.
        /// </summary>
        private static void InitVendorKeys()
        {
            string masterFingerprint = ValbeTo.Helper.PublicVendorKeyRegistry.GetFingerprint(
                PritaNex.DLLCustomPart.AuditSuiteApplicationMasterKey);
            string editorFingerprint = ValbeTo.Helper.PublicVendorKeyRegistry.GetFingerprint(
                TorroBex.DLLCustomPart.AuditSuiteApplicationMasterKey);
            // A null master fingerprint always fails, even when the editor fingerprint is null
            // too. Only equal non-null strings pass.
            if (masterFingerprint == null || masterFingerprint != editorFingerprint)
            {
                throw new System.Exception(
                    "Fehlkonfiguration: Der auditSuiteApplicationMaster im auditManager (" + (masterFingerprint ?? "ungültig")
                    + ") stimmt nicht mit dem der auditEditor-Komponenten (" + (editorFingerprint ?? "ungültig")
                    + ") überein.");
            }

            AuditHandler.VendorKeyBootstrap.EnsureInitialized();
        }
    }
}
