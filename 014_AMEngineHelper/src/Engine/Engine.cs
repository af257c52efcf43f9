using System;
using System.Collections.Generic;
using System.IO;
using NLog;
using RenviVik;
using ServiceInterchanger.Interchangers;

namespace AMEngine
{
    /// <summary>
    /// The manager's engine: every server and data job of the manager goes through it. The
    /// application framework (AppHandler) is initialised, with its licence checks, by the
    /// constructor; the server is reached through the interchangers of the service, each by its
    /// SendRequest. Locks are held by this engine's session: its SessionID is the owner of every
    /// lock it takes.
    /// </summary>
    public partial class Engine
    {
        private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The manager's application framework: settings, icons, language, licences.
        /// </summary>
        public PritaNex.Handler AppHandler;

        private string msCurrentWinUser;
        private string msBindingCustomer;
        private string msBindingVendor;
        private string msCurrentUserName;
        private bool mbSignedOn;

        /// <summary>
        /// Owner of all locks this engine takes (one per running manager).
        /// </summary>
        private Guid moSessionID;

        /// <summary>
        /// LockName of every lock taken through StartOrRefreshLock and not yet released. A job
        /// takes (and releases again) only those locks its interchanger needs that are not held
        /// here already.
        /// </summary>
        private HashSet<string> moHeldLocks;

        /// <summary>
        /// Starts the framework (settings, licence, icons, language; InitFramework throws when a
        /// check fails, and so does this constructor), then sets up the interchangers for this
        /// client.
        /// </summary>
        public Engine(string psApplicationStartupPath, string psSystemConfigPath, string psBrandingConfigPath, bool pbShowSplash)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.Handler loAppHandler = new PritaNex.Handler();
            loAppHandler.InitFramework(psApplicationStartupPath, psSystemConfigPath, psBrandingConfigPath, pbShowSplash);

            InitEngine(loAppHandler,
                       Convert.ToString(PritaNex.Handler.ApplicationLicense.GetBinding("Company", "")),
                       PritaNex.Handler.BrandingLicense.VendorBinding(),
                       PritaNex.Handler.ApplicationLicense.GetCurrentWinUser());
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The engine around a framework whose InitFramework has already run, with the customer
        /// and vendor bindings of its licences and the licensed Windows user.
        /// </summary>
        private Engine(PritaNex.Handler poAppHandler, string psBindingCustomer, string psBindingVendor, string psCurrentWinUser)
        {
            InitEngine(poAppHandler, psBindingCustomer, psBindingVendor, psCurrentWinUser);
        }

        private void InitEngine(PritaNex.Handler poAppHandler, string psBindingCustomer, string psBindingVendor, string psCurrentWinUser)
        {
            AppHandler = poAppHandler;
            msBindingCustomer = psBindingCustomer;
            msBindingVendor = psBindingVendor;
            msCurrentWinUser = psCurrentWinUser;
            moSessionID = Guid.NewGuid();
            moHeldLocks = new HashSet<string>();

            // The user's own timeout wins over the system's, as in the application settings.
            int liTimeout = AppHandler.UserSettings != null && AppHandler.UserSettings.RequestTimeout > 0
                ? AppHandler.UserSettings.RequestTimeout
                : AppHandler.SystemSettings.RequestTimeout;
            Interchanger.InitInterchangers(Interchanger.ClientTypes.AM, PritaNex.Handler.AppVersion,
                                           AppHandler.SystemSettings.ServerListenerPrefix, liTimeout, msCurrentWinUser);

            // Proxy credentials saved by the settings dialogs (see EncryptTD).
            string lsProxyUser = AppHandler.DynamicSettings.RestoreStringValue("PX", "");
            string lsProxyPW = AppHandler.DynamicSettings.RestoreStringValue("PY", "");
            if (!string.IsNullOrEmpty(lsProxyUser))
            {
                miteDex.ProxyProvider.ProxyUser = DecryptTD(lsProxyUser);
                miteDex.ProxyProvider.ProxyPW = string.IsNullOrEmpty(lsProxyPW) ? "" : DecryptTD(lsProxyPW);
            }
        }

        #region Context

        /// <summary>
        /// The Windows login the manager works as (the licence's user, or the training user chosen
        /// at start). It is the user every request names.
        /// </summary>
        public string CurrentWinUser
        {
            get { return msCurrentWinUser; }
            set
            {
                msCurrentWinUser = value;
                Interchanger.WinUser = value;
            }
        }

        /// <summary>
        /// True once ServerLogon was answered with OK.
        /// </summary>
        public bool SignedOn => mbSignedOn;

        public string BindingCustomer => msBindingCustomer;

        public string BindingVendor => msBindingVendor;

        /// <summary>
        /// Customer binding, the user's name and Windows login, e.g. "Firma: Hans Muster (HMUSTER)".
        /// </summary>
        public string CurrentBindingAndUsernames
        {
            get
            {
                string lsUser = string.IsNullOrEmpty(msCurrentUserName) ? CurrentWinUser : msCurrentUserName + " (" + CurrentWinUser + ")";
                return string.IsNullOrEmpty(BindingCustomer) ? lsUser : BindingCustomer + ": " + lsUser;
            }
        }

        /// <summary>
        /// Seconds each request may take.
        /// </summary>
        public int RequestTimeout
        {
            set { Interchanger.RequestTimeout = value; }
        }

        /// <summary>
        /// Encrypts a text for the settings files (TripleDES, base64) with the service's own
        /// CryptoHandler.
        /// </summary>
        public string EncryptTD(string psPlaintext) => ServiceInterchanger.Helper.CryptoHandler.encryptTripleDES(psPlaintext ?? "");

        /// <summary>
        /// The counterpart of EncryptTD.
        /// </summary>
        public string DecryptTD(string psEncryptedtext) => ServiceInterchanger.Helper.CryptoHandler.decryptTripleDES(psEncryptedtext);

        /// <summary>
        /// A new file name in the application's temp folder.
        /// </summary>
        private string GetTempFileName(string psExtension)
        {
            string lsTempDir = AppHandler.SystemSettings.ResolvedApplicationTempDir;
            Directory.CreateDirectory(lsTempDir);
            return Path.Combine(lsTempDir, Guid.NewGuid().ToString() + psExtension);
        }

        #endregion
    }
}
