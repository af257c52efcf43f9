namespace AuditData.Merge
{
    /// <summary>
    /// Bit flags for applying a dataset (piMergeOptions of the series' Merge and MergePartial).
    /// Each flag is the bit of the actions' MergeOptions that it sets; an action without that bit
    /// ignores it.
    /// </summary>
    public enum MergeFlag
    {
        /// <summary>IgnoreAllTimeStamps: the source overwrites the target whatever its time stamp (efforts: OverwriteExistingEfforts).</summary>
        MF_IGNORETIMESTAMPS = 1,

        /// <summary>SetMergeTimeAsTimeStamps: the merge time becomes the time stamp (efforts: ImportZeroEfforts).</summary>
        MF_HISTORIZEDATA = 2,

        /// <summary>SkipEmptySourceAssigments: empty source entries leave the target as it is.</summary>
        MF_SYNCHRONIZE = 4,

        /// <summary>DontMergeSourceImportFlag: merged values are marked as imported.</summary>
        MF_OVERRIDEDATA = 8,

        /// <summary>SetMergeUserAsReporter: the merging user becomes the reporter.</summary>
        MF_DISPATCHFOLLOWUPS = 16
    }
}
