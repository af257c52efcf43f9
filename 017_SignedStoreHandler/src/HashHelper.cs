using System;
using System.Security.Cryptography;
using System.Text;

namespace SignedStoreHandler
{
    /// <summary>
    /// Central SHA-256 helper. Keys are hashed as UTF-8 bytes.
    /// </summary>
    internal static class HashHelper
    {
        /// <summary>
        /// Index is a nibble value 0..15, so each byte yields two lowercase hex digits, which is
        /// the form IsKeyHash accepts.
        /// </summary>
        private const string _msHexDigits = "0123456789abcdef";

        /// <summary>
        /// One hasher per thread, since a shared SHA256 instance cannot be used from several
        /// threads at once.
        /// </summary>
        [ThreadStatic]
        private static SHA256 _moSha;

        [ThreadStatic]
        private static Boolean _mbShaIsFips;

        /// <summary>
        /// Berechnet den SHA-256-Hash von <paramref name="poData"/> als Hex-String (Kleinschreibung).
        /// </summary>
        public static String Sha256Hex(Byte[] poData, Int32 piOffset, Int32 piCount)
        {
            Boolean lbFips = SignedStoreSettings.UseFipsCryptoProvider;
            // Rebuilds the hasher when the FIPS setting changed since it was created, so a switch
            // takes effect on the next call on each thread.
            if (_moSha == null || _mbShaIsFips != lbFips)
            {
                _moSha?.Dispose();
                _moSha = SignedStoreSettings.CreateSha256(lbFips);
                _mbShaIsFips = lbFips;
            }

            Byte[] laHash = _moSha.ComputeHash(poData, piOffset, piCount);

            // SHA-256 gives 32 bytes, so the result is always 64 characters; for example 0xA7
            // becomes "a7".
            Char[] laResult = new Char[laHash.Length * 2];
            for (Int32 i = 0; i < laHash.Length; i++)
            {
                laResult[i * 2] = _msHexDigits[laHash[i] >> 4];
                laResult[i * 2 + 1] = _msHexDigits[laHash[i] & 0x0F];
            }

            return new String(laResult);
        }

        /// <summary>
        /// Berechnet den SHA-256-Hash des Keys und liefert ihn als Hex-String (Kleinschreibung).
        /// Der Key selbst wird dabei als UTF-8 gehasht.
        /// </summary>
        public static String KeyHash(String psKey)
        {
            // Null, empty and whitespace-only keys are rejected, so such a key never gets a hash.
            if (String.IsNullOrWhiteSpace(psKey))
                throw new ArgumentException("Es wurde kein Key angegeben.", nameof(psKey));

            Byte[] laData = Encoding.UTF8.GetBytes(psKey);
            return Sha256Hex(laData, 0, laData.Length);
        }

        /// <summary>
        /// Berechnet den Key-Hash oder liefert null, wenn kein Key vorhanden ist.
        /// </summary>
        public static String TryKeyHash(String psKey)
        {
            // Lets lookups pass a missing key through as null; the Find methods then return null
            // instead of throwing.
            return String.IsNullOrWhiteSpace(psKey) ? null : KeyHash(psKey);
        }

        /// <summary>
        /// Ob der Wert ein Key-Hash ist (64 Zeichen Hex, Kleinschreibung).
        /// </summary>
        public static Boolean IsKeyHash(String psValue)
        {
            // Uppercase hex fails here, so a stored hash must match exactly what Sha256Hex
            // produces.
            if (psValue == null || psValue.Length != 64)
                return false;

            foreach (Char lcChar in psValue)
            {
                Boolean lbIsHex = (lcChar >= '0' && lcChar <= '9') || (lcChar >= 'a' && lcChar <= 'f');
                if (!lbIsHex)
                    return false;
            }

            return true;
        }
    }
}
