namespace AEZip
{
    public enum IntegrityStatus
    {
        /// <summary>The seal is intact and every entry is as it was sealed.</summary>
        Valid,
        /// <summary>The zip holds no seal.</summary>
        SealMissing,
        /// <summary>The seal itself is unreadable, or was not made with this key, or was changed.</summary>
        SealDamaged,
        /// <summary>Entries were changed, added or removed since the seal was made.</summary>
        SealInvalid
    }

    public sealed class IntegrityResult
    {
        public IntegrityStatus Status { get; private set; }
        public string Reason { get; private set; }

        public static IntegrityResult Create(IntegrityStatus peStatus, string psReason)
        {
            return new IntegrityResult { Status = peStatus, Reason = psReason };
        }
    }
}
