using System;

namespace SignedStoreHandler
{
    /// <summary>
    /// Metadaten der Signierung, ausgelesen ohne Prüfung der Signatur.
    /// </summary>
    public sealed class SignatureInfo
    {
        /// <summary>
        /// Both values come straight from the file without verification, and either may be null.
        /// </summary>
        public SignatureInfo(string psKeyName, DateTimeOffset? pdSignedAt)
        {
            KeyName = psKeyName;
            SignedAt = pdSignedAt;
        }

        /// <summary>
        /// Name des öffentlichen Schlüssels; null, wenn kein Schlüssel hinterlegt wurde.
        /// </summary>
        public string KeyName
        {
            get;
        }

        /// <summary>
        /// Zeitpunkt der Signierung; null, wenn kein Zeitpunkt hinterlegt wurde.
        /// </summary>
        public DateTimeOffset? SignedAt
        {
            get;
        }
    }
}
