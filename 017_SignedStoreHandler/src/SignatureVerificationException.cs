using System;
using System.Runtime.Serialization;

namespace SignedStoreHandler
{
    /// <summary>
    /// Wird ausgelöst, wenn eine Signatur fehlt, ungültig ist oder nicht geprüft werden konnte.
    /// </summary>
    [Serializable]
    public class SignatureVerificationException : Exception
    {
        /// <summary>
        /// This exception is also thrown for an empty payload and for a missing signature, not only
        /// for a wrong signature.
        /// </summary>
        public SignatureVerificationException(string psMessage)
            : base(psMessage)
        {
        }

        public SignatureVerificationException(string psMessage, Exception poInner)
            : base(psMessage, poInner)
        {
        }

        /// <summary>
        /// This constructor is needed so the exception can be rebuilt through binary serialization,
        /// which requires the Serializable attribute.
        /// </summary>
        protected SignatureVerificationException(SerializationInfo poInfo, StreamingContext poContext)
            : base(poInfo, poContext)
        {
        }
    }
}
