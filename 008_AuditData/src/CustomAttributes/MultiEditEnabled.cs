using System;

namespace AuditData.CustomAttributes
{
    /// <summary>A multi edit enabled.</summary>
    [AttributeUsage(AttributeTargets.Field | System.AttributeTargets.Property, Inherited = true)]
    public class MultiEditEnabled : Attribute
    {
        /// <summary>Constructor.</summary>
        public MultiEditEnabled()
        {
        }
    }
}
