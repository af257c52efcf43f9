/*
 * Abstract permission entry that grants one legitimated party, given by type and ID, an access
 * type. The XmlInclude attributes let XmlSerializer handle both subclasses through this base.
 */
using System;
using System.Xml.Serialization;

namespace AuditData.Permissions
{
    [XmlInclude(typeof(AuditData.Permissions.DatasetImportExportPermission))]
    [XmlInclude(typeof(AuditData.Permissions.EditVariablePermission))]
    [Serializable()]
    public abstract class BasePermission
    {
        public LegitimationTypes LegitimationType;
        public Guid LegitimatedID;
        public AccessTypes AccessType;

        #region "Constructors"
        protected BasePermission()
        {    }
        #endregion
    }
}
