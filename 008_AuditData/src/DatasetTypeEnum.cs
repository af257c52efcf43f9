namespace AuditData
{
    /// <summary>
    /// Type of a dataset (DatasetsRecord.Type); the service stores the same numbers when it installs
    /// a dataset.
    /// </summary>
    public enum DatasetTypeEnum
    {
        /// <summary>Values (ValuesSeries).</summary>
        DS_VALUES = 1,

        /// <summary>Notes (NotesSeries).</summary>
        DS_NOTES = 2,

        /// <summary>Adaption nodes (AdaptionNodeSeries).</summary>
        DS_ADAPTIONNODES = 3,

        /// <summary>External references (ExternalReferencesSeries).</summary>
        DS_REFERENCES = 4,

        /// <summary>Permissions (PermissionsSeries).</summary>
        DS_PERMISSIONS = 5,

        /// <summary>Adaption flags (AdaptionFlagSeries).</summary>
        DS_ADAPTIONFLAGS = 7,

        /// <summary>Values of repetition answers only (ValuesSeries).</summary>
        DS_ACTIONS = 8,

        /// <summary>Predicted efforts (PredictedEffortSeries).</summary>
        DS_PREDICTIONMATRIX = 9
    }
}
