/*
 * Holds a global switch that chooses the SHA-256 implementation and a factory that honours it.
 */
using System;
using System.Security.Cryptography;

namespace SignedStoreHandler {
    public static class SignedStoreSettings {
        const String _msFipsSha256Name= "System.Security.Cryptography.SHA256CryptoServiceProvider";

        public static Boolean UseFipsCryptoProvider { get; set; }= true;

        internal static SHA256 CreateSha256( Boolean pbFips) {
            if (pbFips) {
                // The lookup yields null when the name does not resolve or is not a SHA256, which
                // falls through to SHA256.Create().
                SHA256 lcFipsInstance= CryptoConfig.CreateFromName( _msFipsSha256Name) as SHA256;
                if (lcFipsInstance != null) return lcFipsInstance;
            }

            return SHA256.Create();
        }
    }
}
