/*
 * Encrypts and decrypts store bytes with AES-256 in CBC mode with PKCS7 padding. Encrypt emits a
 * version byte, a fresh random IV and then the ciphertext. Decrypt checks the length and version,
 * reads the IV back from that header and decrypts the rest. Both take the key from DeriveKey, so
 * every call uses the same key.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace SignedStoreHandler {
    internal static class StoreCipher {

        public const Byte CurrentFormatVersion = 1;
        const Int32 _miIvLength = 16;        // AES-Blockgröße = 16 Byte
        const Int32 _miHeaderLength = 17;    // Formatversion (1) + IV (16)

        /// <summary>
        /// DeriveKey hashes this seed into the AES key, so changing it leaves earlier output
        /// undecryptable.
        /// </summary>
        const String _msSeed = "<store-encryption-seed>";

        /// <summary>
        /// A new IV per call makes equal inputs encrypt differently. For example, 20 bytes pad to
        /// 32, giving 17 + 32 = 49; zero bytes still give one padding block, 33.
        /// </summary>
        public static Byte[] Encrypt( Byte[] poData, Int32 piOffset, Int32 piCount) {
            if (poData == null) throw new ArgumentNullException( "poData");

            Byte[] laIV= new Byte[ _miIvLength];
            using ( RandomNumberGenerator lcRng= RandomNumberGenerator.Create())
                lcRng.GetBytes( laIV);

            Byte[] laCiphertext;
            using ( Aes lcAes= CreateAes())
            using ( ICryptoTransform lcEncryptor= lcAes.CreateEncryptor( DeriveKey(), laIV))
                laCiphertext= lcEncryptor.TransformFinalBlock( poData, piOffset, piCount);

            Byte[] laResult= new Byte[ _miHeaderLength + laCiphertext.Length];
            laResult[ 0]= CurrentFormatVersion;
            Buffer.BlockCopy( laIV, 0, laResult, 1, _miIvLength);
            Buffer.BlockCopy( laCiphertext, 0, laResult, _miHeaderLength, laCiphertext.Length);
            return laResult;
        }

        public static Byte[] Decrypt( Byte[] poData) {
            if (poData == null) throw new ArgumentNullException( "poData");
            // Requires the header plus whole 16-byte blocks, at least one: 49 bytes leaves 32 and
            // passes, while 40 leaves 23 and fails.
            if (poData.Length < _miHeaderLength + _miIvLength || (poData.Length - _miHeaderLength) % _miIvLength != 0)
                throw new InvalidDataException( "Die Daten sind keine verschlüsselte Store-Datei oder beschädigt.");
            if (poData[ 0] != CurrentFormatVersion)
                throw new NotSupportedException( "Die Formatversion " + poData[ 0] + " der verschlüsselten Store-Datei wird nicht unterstützt.");

            Byte[] laIV= new Byte[ _miIvLength];
            Buffer.BlockCopy( poData, 1, laIV, 0, _miIvLength);
            try {
                using ( Aes lcAes= CreateAes())
                using ( ICryptoTransform lcDecryptor= lcAes.CreateDecryptor( DeriveKey(), laIV))
                    return lcDecryptor.TransformFinalBlock( poData, _miHeaderLength, poData.Length - _miHeaderLength);
            }
            catch (CryptographicException i_eError) {
                // Padding failures from a wrong key or altered bytes surface as the same exception
                // as the length check.
                throw new InvalidDataException( "Die Daten sind keine verschlüsselte Store-Datei oder beschädigt.", i_eError);
            }
        }

        static Aes CreateAes() {
            Aes lcAes= Aes.Create();
            lcAes.KeySize= 256;
            lcAes.Mode= CipherMode.CBC;
            lcAes.Padding= PaddingMode.PKCS7;
            return lcAes;
        }

        /// <summary>
        /// The 32-byte SHA-256 digest fits the 256-bit key size; the provider setting changes the
        /// implementation, not the digest.
        /// </summary>
        static Byte[] DeriveKey() {
            Byte[] laSeed= Encoding.UTF8.GetBytes( _msSeed);
            using ( System.Security.Cryptography.SHA256 lcSha256= SignedStoreSettings.CreateSha256( SignedStoreSettings.UseFipsCryptoProvider))
                return lcSha256.ComputeHash( laSeed);
        }
    }
}
