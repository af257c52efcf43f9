using TorroBex;
using ValbeTo.Helper;
using dorlaVik;
using NLog;
using SignedStoreHandler;

namespace AuditHandler
{
    /// <summary>
    /// Initialisiert <see cref="PublicVendorKeyRegistry"/> mit dem Anwendungs-Hauptschlüssel
    /// und stellt sicher, dass die Registry geladen ist.
    /// </summary>
    public static class VendorKeyBootstrap
    {
        /// <summary>
        /// Stellt sicher, dass <see cref="PublicVendorKeyRegistry"/> genau einmal initialisiert
        /// und anschließend geladen wird.
        /// </summary>
        public static void EnsureInitialized()
        {
            // Initializes only once; EnsureLoaded runs on every call and is expected to be cheap
            // once the registry is loaded.
            if (!PublicVendorKeyRegistry.IsInitialized)
            {
                PublicVendorKeyRegistry.Initialize(DLLCustomPart.AuditSuiteApplicationMasterKey, null);
            }

            PublicVendorKeyRegistry.EnsureLoaded();
        }
    }
}
