namespace AuditData.Permissions
{
    /// <summary>Values that represent legitimation types.</summary>
    /// <remarks>E.g. By Group or By User.</remarks>
    public enum LegitimationTypes
    {
        /// <summary>An enum constant representing the by user option.</summary>
        ByUser,

        /// <summary>An enum constant representing the by usergroup option.</summary>
        ByUsergroup
    }
}
