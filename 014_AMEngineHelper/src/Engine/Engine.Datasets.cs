/*
 * Every dataset job on the service follows one pattern: pick the interchanger for the dataset
 * kind, ask it for a lock chain using the session, the current Windows user, the job lock duration
 * and a key, then pass RunLocked that chain together with a delegate that sends the request. Each
 * job kind (install from file, install from assessment, uninstall, update) has one private helper
 * that takes the interchanger's base type and does this work. The public per-kind methods only
 * pick the concrete interchanger and forward their arguments. GetDatasetType stands apart from
 * this: it maps a file extension to the stored kind number, and DAOReadDataset uses that number to
 * filter by kind. Download uses a single interchanger for all kinds.
 */
using System;
using auditDAO.Records;
using RenviVik;
using ServiceInterchanger.Interchangers.Net.Complex;

namespace AMEngine
{
    /// <summary>
    /// Datasets (value, note, adaption node, adaption flag, reference, permission and effort
    /// sets) on the service: installed from a file or from an assessment, updated, uninstalled,
    /// downloaded. Each job runs under the locks its interchanger asks for.
    /// </summary>
    public partial class Engine
    {
        #region Kinds

        /// <summary>
        /// The dataset kind (DatasetsRecord.Type) of a dataset file extension, as the service stores
        /// it; value sets of repetition answers only have their own kind.
        /// </summary>
        private int GetDatasetType(string psFileExtension, bool pbRepetitionAnswersOnly)
        {
            // The extension for each kind comes from the branding settings, so the mapping follows
            // whatever extensions those settings configure.
            PritaNex.BrandingSettings loBranding = AppHandler.BrandingSettings;
            // A null extension is treated as none, and leading dots are stripped, so ".abc" and
            // "abc" map to the same kind. The comparisons below use plain ordinal string equality,
            // so they are case-sensitive.
            string lsExtension = (psFileExtension ?? "").TrimStart('.');
            // Value sets are the only kind that maps to two stored types. For example, if the
            // value set extension is "abc", then ".abc" with pbRepetitionAnswersOnly true gives
            // RepetitionAnswersOnly, and with false gives Values. For every other kind the flag is
            // ignored.
            if (lsExtension == loBranding.ValueSetFileExtension)
                return (int)(pbRepetitionAnswersOnly ? BaseInterchangerComplex.DatasetContentType.RepetitionAnswersOnly : BaseInterchangerComplex.DatasetContentType.Values);
            // The checks run in this order and the first match wins, so if two branding extensions
            // were equal, the kind checked earlier would be returned.
            if (lsExtension == loBranding.NoteSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.Notes;
            if (lsExtension == loBranding.AdaptionNodeSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.AdaptionNodes;
            if (lsExtension == loBranding.ReferenceSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.ExternalReferences;
            if (lsExtension == loBranding.PermissionSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.Permissions;
            if (lsExtension == loBranding.AdaptionFlagSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.AdaptionFlags;
            if (lsExtension == loBranding.PredictedEffortSetFileExtension) return (int)BaseInterchangerComplex.DatasetContentType.PredictedEfforts;
            // An extension that matches no kind throws ArgumentException with the extension as the
            // caller passed it. Because DAOReadDataset calls this while building its query, an
            // unknown extension fails there before any request is sent.
            throw new ArgumentException(string.Format("Unbekannte Datenset-Dateiendung '{0}'", psFileExtension));
        }

        #endregion

        #region Install from file

        /// <summary>
        /// Shared body of the seven file installs. The concrete interchanger decides the dataset
        /// kind, and every other argument reaches SendRequest unchanged.
        /// </summary>
        private void InstallDatasetFromFile(BaseInstallDatasetFromFile poInterchanger, string psFQFilename, string psName, string psDescription,
                                            string psTargetFlag, string psSource, int piValueCount, bool pbIsReplacement, Guid poReplaceID,
                                            DateTime pdCreateDate, string psCreatedBy, Guid poParentID, bool pbRepetitionAnswersOnly)
        {
            // The leave trace at the end is written only when RunLocked returns normally, because
            // no finally block wraps these calls.
            Logging.TraceEnterMethods(this);
            // The lock chain is requested with the replacement flag and the ID of the dataset
            // being replaced, so a replacement can ask for different locks than a fresh install.
            // The request is wrapped in a delegate, so it is sent only when RunLocked invokes it.
            RunLocked(poInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, pbIsReplacement, poReplaceID),
                      () => poInterchanger.SendRequest(moSessionID, psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount,
                                                       pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, pbRepetitionAnswersOnly));
            // Reached only after RunLocked has returned.
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Installs a value set file as dataset psName in the group poParentID (replacing the dataset
        /// poReplaceID when pbIsReplacement).
        /// </summary>
        public void InstallValueSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                            bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID, bool pbRepetitionAnswersOnly = false)
            => InstallDatasetFromFile(new InstallValueSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, pbRepetitionAnswersOnly);

        /// <summary>
        /// This and the following file installs differ only in their interchanger. Each passes
        /// false for the repetition-answers flag, because GetDatasetType uses that flag only for
        /// value sets.
        /// </summary>
        public void InstallNoteSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                           bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallNoteSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        public void InstallAdaptionNodeSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                                   bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallAdaptionNodeSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        public void InstallAdaptionFlagSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                                   bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallAdaptionFlagSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        public void InstallExternalreferenceSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                                        bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallExternalReferenceSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        public void InstallPermissionSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                                 bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallPermissionSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        public void InstallPredictedEffortSetFromFile(string psFQFilename, string psName, string psDescription, string psTargetFlag, string psSource, int piValueCount,
                                                      bool pbIsReplacement, Guid poReplaceID, DateTime pdCreateDate, string psCreatedBy, Guid poParentID)
            => InstallDatasetFromFile(new InstallPredictedEffortSetFromFile(), psFQFilename, psName, psDescription, psTargetFlag, psSource, piValueCount, pbIsReplacement, poReplaceID, pdCreateDate, psCreatedBy, poParentID, false);

        #endregion

        #region Install from assessment

        /// <summary>
        /// Shared body of the seven assessment installs. Like the file installs, the concrete
        /// interchanger fixes the kind of dataset that is made.
        /// </summary>
        private void InstallDatasetFromAssessment(BaseInstallDatasetFromAssessment poInterchanger, Guid poAssessmentID, string psName, string psDescription,
                                                  Guid poClassNodeKey, string psSource, bool pbIsReplacement, DateTime pdCreateDate, string psCreatedBy,
                                                  bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID, bool pbRepetitionAnswersOnly)
        {
            Logging.TraceEnterMethods(this);
            // Unlike the file installs, the lock chain here is keyed by the assessment ID alone.
            // The replacement flag, the parent group and the working copy name go only into the
            // request.
            RunLocked(poInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poAssessmentID),
                      () => poInterchanger.SendRequest(moSessionID, poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement,
                                                       pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, pbRepetitionAnswersOnly));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Makes a dataset psName in the group poParentID from the values of the assessment's
        /// working copy psWorkingCopyFileName (below the class node poClassNodeKey).
        /// </summary>
        public void InstallValueSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                  DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID, bool pbRepetitionAnswersOnly = false)
            => InstallDatasetFromAssessment(new InstallValueSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, pbRepetitionAnswersOnly);

        /// <summary>
        /// The remaining assessment installs differ only in their interchanger and pass false for
        /// the repetition-answers flag.
        /// </summary>
        public void InstallNoteSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                 DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallNoteSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        public void InstallAdaptionNodeSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                         DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallAdaptionNodesSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        public void InstallAdaptionFlagSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                         DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallAdaptionFlagSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        public void InstallExternalReferenceSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                              DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallExternalReferenceSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        public void InstallPermissionSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                       DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallPermissionSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        public void InstallPredictionEffortSetFromAssessment(Guid poAssessmentID, string psName, string psDescription, Guid poClassNodeKey, string psSource, bool pbIsReplacement,
                                                             DateTime pdCreateDate, string psCreatedBy, bool pbIgnoreInvertValueFlag, string psWorkingCopyFileName, Guid poParentID)
            => InstallDatasetFromAssessment(new InstallPredictedEffortSetFromAssessment(), poAssessmentID, psName, psDescription, poClassNodeKey, psSource, pbIsReplacement, pdCreateDate, psCreatedBy, pbIgnoreInvertValueFlag, psWorkingCopyFileName, poParentID, false);

        #endregion

        #region Uninstall

        /// <summary>
        /// Shared body of the seven uninstalls. The interchanger type alone decides which kind of
        /// dataset file is removed.
        /// </summary>
        private void UninstallDatasetFile(BaseUninstallDatasetFile poInterchanger, Guid poDatasetID)
        {
            Logging.TraceEnterMethods(this);
            // The same dataset ID keys both the lock chain and the request.
            RunLocked(poInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poDatasetID),
                      () => poInterchanger.SendRequest(moSessionID, poDatasetID));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Removes the dataset (record and file) from the service.
        /// </summary>
        public void UninstallValueSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallValueSetFile(), poDatasetID);

        /// <summary>
        /// Each uninstall below differs only in its interchanger. Nothing here checks that the ID
        /// really belongs to a dataset of that kind.
        /// </summary>
        public void UninstallNoteSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallNoteSetFile(), poDatasetID);

        public void UninstallAdaptionNodeSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallAdaptionNodeSetFile(), poDatasetID);

        public void UninstallAdaptionFlagSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallAdaptionFlagSetFile(), poDatasetID);

        public void UninstallExternalReferenceSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallExternalRefrenceSetFile(), poDatasetID);

        public void UninstallPermissionSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallPermissionSetFile(), poDatasetID);

        public void UninstallPredictionEffortSetFile(Guid poDatasetID) => UninstallDatasetFile(new UninstallPredictionEffortSetFile(), poDatasetID);

        #endregion

        #region Update

        /// <summary>
        /// Shared body of the seven updates. The record is sent as a whole, with the session ID.
        /// </summary>
        private void UpdateDataset(BaseUpdateDataset poInterchanger, DatasetsRecord poRecord)
        {
            Logging.TraceEnterMethods(this);
            // The caller's record is stamped before locking, so the object that is sent carries
            // the current user. The caller's object keeps this value even if the request later
            // fails.
            poRecord.ModifiedBy = CurrentWinUser;
            // The lock chain is keyed by the record's own ID, so that ID must already identify the
            // stored dataset.
            RunLocked(poInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poRecord.ID),
                      () => poInterchanger.SendRequest(moSessionID, poRecord));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Writes the dataset's name and description into its record and its file.
        /// </summary>
        public void UpdateValueDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdateValueSet(), poRecord);

        /// <summary>
        /// Each update below differs only in its interchanger. Nothing here compares poRecord.Type
        /// with the wrapper's kind, so the caller must pick the wrapper that matches the record.
        /// </summary>
        public void UpdateNoteDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdateNoteSet(), poRecord);

        public void UpdateIndividualizationDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdateIndividualizationSet(), poRecord);

        public void UpdateAdaptionFlagDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdateAdaptionFlagSet(), poRecord);

        public void UpdateExternalReferenceDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdateExternalRefrenceSet(), poRecord);

        public void UpdatePermissionDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdatePermissionSet(), poRecord);

        public void UpdatePredictedEffortDataset(DatasetsRecord poRecord) => UpdateDataset(new UpdatePredictedEffortSet(), poRecord);

        #endregion

        /// <summary>
        /// Saves the dataset's file as psFQFilename (named with the extension of the dataset's kind,
        /// which tells the service the file).
        /// </summary>
        public void DownloadDatasetFile(Guid poDatasetID, string psFQFilename)
        {
            Logging.TraceEnterMethods(this);
            // A new interchanger is created for each call, as in every job here, so no
            // interchanger state carries over between calls.
            DownloadDatasetFile loInterchanger = new DownloadDatasetFile();
            // Path.GetExtension keeps the leading dot, so "C:\out\set.abc" passes ".abc" to the
            // lock chain together with the dataset ID. GetDatasetType, by contrast, strips the dot
            // before comparing.
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poDatasetID, System.IO.Path.GetExtension(psFQFilename)),
                      () => loInterchanger.SendRequest(moSessionID, poDatasetID, psFQFilename));
            // As with the other jobs, this trace is written only when the locked download returns
            // without throwing.
            Logging.TraceLeaveMethods(this);
        }
    }
}
