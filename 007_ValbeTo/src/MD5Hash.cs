/*
 * Wraps the MD5 digest of a string as 32 lowercase hex characters. The text constructor computes
 * it once through computeHash, Value hands it out read-only, and the parameterless constructor
 * leaves it null.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;

namespace ValbeTo
{
    /// <summary>
    /// Eine einfache 32 Zeichen MD5-Hasch-Klasse
    /// </summary>
    public class MD5Hash
    {
        private string _Value;

        public MD5Hash()
        {

        }

        /// <summary>
        /// Der tatsächliche Hasch-String
        /// </summary>
        public string Value
        {
            get
            {
                return _Value;
            }
        }

        public MD5Hash(string text)
        {
            _Value = computeHash(text);
        }

        public static string computeHash(string input)
        {
            // Null or empty input gives null rather than the digest of zero bytes, so Value can be
            // null.
            if (input == null || input == "")
                return null;
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            byte[] data = Encoding.UTF8.GetBytes(input);
            data = md5.ComputeHash(data);
            StringBuilder sb = new StringBuilder();
            foreach (byte b in data)
            {
                // Each of the 16 digest bytes becomes two hex digits, e.g. 10 gives "0a".
                sb.Append(b.ToString("x2").ToLower());
            }
            return sb.ToString();
        }

    }
}
