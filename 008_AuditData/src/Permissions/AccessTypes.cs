namespace AuditData.Permissions
{
    /// <summary>Values that represent access types.</summary>
    public enum AccessTypes
    {
        /// <summary>An enum constant representing the readaccess option.</summary>
        ReadAccess,

        /// <summary>An enum constant representing the readwriteaccess option.</summary>
        ReadWriteAccess
    }
}
