/*
 * Another BasePermission subtype with no members of its own; only its type sets it apart.
 */
using System;
using System.Xml.Serialization;

namespace AuditData.Permissions
{
    [Serializable()]
    public sealed class EditVariablePermission : BasePermission
    {
        #region "Constructors"
        public EditVariablePermission()
        {}
        #endregion
    }
}
