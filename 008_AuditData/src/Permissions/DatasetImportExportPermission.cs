/*
 * Permission subtype with no members of its own beyond BasePermission.
 */
using System;

namespace AuditData.Permissions
{
    [Serializable()]
    public sealed class DatasetImportExportPermission : BasePermission
    {
        #region "Constructors"
        public DatasetImportExportPermission()
        {}
        #endregion
    }
}
