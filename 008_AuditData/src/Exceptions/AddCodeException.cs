/*
 * Exception that carries a message, or a message and an inner exception, and passes both unchanged
 * to Exception.
 */
using System;

namespace AuditData.Exceptions
{
    public class AddCodeException : Exception
    {
        #region Constructors
        public AddCodeException(string psMessage) : base(psMessage)
        {
        }

        public AddCodeException(string psMessage, Exception poInnerException)
            : base(psMessage, poInnerException)
        {
        }
        #endregion Constructors
    }
}
