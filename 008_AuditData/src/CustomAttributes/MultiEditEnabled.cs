using System;

namespace AuditData.CustomAttributes
{
    /// <summary>A multi edit enabled.</summary>
    [AttributeUsage(AttributeTargets.Field | System.AttributeTargets.Property, Inherited = true)]
    public class MultiEditEnabledAttribute : Attribute
    {
        /// <summary>Constructor.</summary>
        public MultiEditEnabledAttribute()
        {
        }
    }
}
