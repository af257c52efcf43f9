/*
 * Exception that takes a message, or a message and an inner exception, and hands both unchanged to
 * the base Exception.
 */
using System;

namespace AuditData.Exceptions
{
    public class SetItemRefException : Exception
    {
        #region Constructors

        public SetItemRefException(string psMessage) : base(psMessage)
        {
        }

        public SetItemRefException(string psMessage, Exception poInnerException)
            : base(psMessage, poInnerException)
        {
        }
        #endregion Constructors
    }
}
