/*
 * Loads a container archive into this object's in-memory state and manages the backup file used to
 * recover from an interrupted save. Loading opens the archive, checks that it is valid, and reads
 * its metadata to decide whether this editor version and the structure version allow opening. It
 * then extracts the chosen XML entries; the four tree entries are parsed on worker tasks, and the
 * datastore is restored first so that each tree can be rebuilt against it. AuditManager records
 * are kept both as raw XML strings and as deserialized objects, an older structure is converted in
 * place, and partial loads skip the cleanup step. The backup helpers put ".bck" and ".damaged"
 * files next to the container, and the installable-state check stores the first rule that fails as
 * a message in the metadata.
 */
using ValbeTo;
using AEZip;
using auditDAO.Records;
using AuditHandler.ContainerInfo;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace AuditHandler
{
    /// <summary>
    /// ist auf Gesamtebene einen wrapper um alle _xyz Objecte
    /// kümmert sich um Laden, Speichern
    /// </summary>
    public sealed partial class Container : IDisposable
    {
        /// <summary>
        /// The five include flags choose which parts are read. The trees are restored only inside
        /// the datastore branch, so a tree is rebuilt only when pbIncludeDatastore is true as well.
        /// A partial load must also be recognised later by IsPartialContainer, so that cleanup is
        /// skipped.
        /// </summary>
        private void LoadContainerPartial(bool pbUseRestoreHandling, string psFQFilename, bool SuppressProgress,
                                            System.Windows.Forms.Form poProgressOwnerForm,
                                            bool pbIncludeDatastore,
                                            bool pbIncludeDocumentTree,
                                            bool pbIncludeClassTree,
                                            bool pbIncludeDialogTree,
                                            bool pbIncludeAMRecords)
        {
            Logging.TraceEnterMethods();
            // Declared outside the try so that the finally block can close the archive on every
            // exit path, including the exceptions thrown below.
            BaseZipFile oCF = null;
            try
            {
                moLogger.Info("Datei '" + psFQFilename + "' wird geöffnet...");
                // The progress dialog is opened only when SuppressProgress is false. Every
                // NextProgressStep call and the CloseProgress call in finally are guarded by the
                // same flag, so silent loads never touch the dialog.
                if (!SuppressProgress)
                {
                    TorroBex.Handler.ShowProgress(poProgressOwnerForm, "Container öffnen", "Vorbereiten...", true, 5);
                }


                /*
                 *    RESTORE HANDLING
                 */
                if (pbUseRestoreHandling)
                {
                    // A leftover .bck file next to the container means an earlier save did not
                    // finish, and the backup is copied back before opening. The boolean result of
                    // the reset is not checked, so the open below goes ahead on whatever file is
                    // at the path afterwards.
                    if (IsBackupFileAvailable(psFQFilename))
                    {
                        moLogger.Warn("Es wird auf ein vorhandenes Backup-File aus einer vorher fehlgeschlagenen Sicherung zurückgesetzt.");
                        ResetToBackupFileBeforeOpen(psFQFilename);
                    }
                }

                /*
                 *  NORMAL OPEN OPERATION
                 */
                oCF = ContainerStructure.Open(psFQFilename, "");

                // An archive that fails this check goes straight to the "invalid format" exception
                // at the end of the method, and the archive is still closed in finally.
                if (ContainerStructure.IsValidContainer(oCF))
                {

                    // The availability flags are taken from the parameters before anything is
                    // read. If a later step throws, they keep these values.
                    DatastoreAvailable = pbIncludeDatastore;
                    DocumentTreeAvailable = pbIncludeDocumentTree;
                    ClassTreeAvailable = pbIncludeClassTree;
                    DialogTreeAvailable = pbIncludeDialogTree;
                    AMRecordsAvailable = pbIncludeAMRecords;


                    bool cOpenContainer = false;
                    // A default metadata object stands in when the archive has no metadata entry,
                    // and the version checks below then run against its default values.
                    var tmpMetaData = new ContainerMetaData();

                    if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AE_MetaData))
                    {
                        moLogger.Info("MetaData laden");
                        ///format MetaData specific, because of restore capabilites
                        tmpMetaData = (ContainerMetaData)ValbeTo.XMLFunctions.StringToObject(ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AE_MetaData), typeof(ContainerMetaData));
                    }

                    // The metadata records the minimum editor version it needs and is compared
                    // with the running AuditHandler DLL version. If the check fails, the exception
                    // message names the required EditorVersion.
                    if (!tmpMetaData.CheckEditorVersion(Common.AuditHandlerDLLVersionComplete(), false))
                    {
                        moLogger.Info("Container wurde mit einer neueren Version des auditEditor erstellt und kann nicht geöffnet werden.");
                        throw new Exception("Dieser Container erfordert mindestens den auditEditor in der Version " + tmpMetaData.EditorVersion);
                    }

                    // Structure versions up to LatestVersion are accepted, and older ones are
                    // converted further down. For example, with LatestVersion 5 a stored 3 opens
                    // and is converted, while a stored 6 reaches the else branch and throws.
                    if (tmpMetaData.StructureVersion <= StructureVersionConverter.LatestVersion)
                    {
                        cOpenContainer = true;
                    }

                    if (cOpenContainer)
                    {
                        moLogger.Info("Clear all");
                        // This reset runs before any entry is read. If a later step throws, the
                        // content held before this call is not put back.
                        _AssemblyBuilder.ClearAll();
                        ClearAllADTrees();

                        Task<AuditData.Handler.Datastore> oTask_LoadDatastore = null;
                        Task<AuditData.Handler.DocumentTree> oTask_LoadDocTree;
                        Task<AuditData.Handler.ClassTree> oTask_LoadClassTree;
                        Task<AuditData.Handler.DialogTree> oTask_LoadDialogTree;

                        if (pbIncludeDatastore)
                        {
                            moLogger.Info("Datastore laden");

                            if (!SuppressProgress)
                            {
                                TorroBex.Handler.NextProgressStep("Datenspeicher wird geladen...");
                            }

                            // Each entry stream is read completely into a string on the calling
                            // thread, so access to the archive stays sequential. Only the XML
                            // parsing runs on a task. The task captures the string rather than the
                            // reader, so the using block can dispose the stream while parsing is
                            // still going on.
                            using (var oReader = ContainerStructure.ExtractSpecialEntryStream(oCF, ContainerStructure.SpecialEntries.AE_DataStore))
                            {
                                string sDatastore = oReader.ReadToEnd();

                                // The task starts at once and is awaited only through Result
                                // further down. The other entries are read while this parsing
                                // runs.
                                oTask_LoadDatastore = Task.Run(() => ValbeTo.XMLFunctions.StringToObject<AuditData.Handler.Datastore>(sDatastore));
                            }
                        }

                        // Set to null so that the variable is definitely assigned. The restore
                        // step reads Result only when the matching include flag is true.
                        oTask_LoadDocTree = null;
                        if (pbIncludeDocumentTree)
                        {
                            if (!SuppressProgress)
                            {
                                TorroBex.Handler.NextProgressStep("Dokumentstruktur wird geladen...");
                            }

                            using (var oReader = ContainerStructure.ExtractSpecialEntryStream(oCF, ContainerStructure.SpecialEntries.AE_DocumentTree))
                            {
                                string sDocTree = oReader.ReadToEnd();

                                oTask_LoadDocTree = Task.Run(() => ValbeTo.XMLFunctions.StringToObject<AuditData.Handler.DocumentTree>(sDocTree));
                            }
                        }


                        oTask_LoadClassTree = null;
                        if (pbIncludeClassTree)
                        {
                            if (!SuppressProgress)
                            {
                                TorroBex.Handler.NextProgressStep("Datenstruktur wird geladen...");
                            }

                            using (var oReader = ContainerStructure.ExtractSpecialEntryStream(oCF, ContainerStructure.SpecialEntries.AE_ClassTree))
                            {
                                string sClassTree = oReader.ReadToEnd();

                                oTask_LoadClassTree = Task.Run(() => ValbeTo.XMLFunctions.StringToObject<AuditData.Handler.ClassTree>(sClassTree));
                            }
                        }

                        oTask_LoadDialogTree = null;
                        if (pbIncludeDialogTree)
                        {
                            if (!SuppressProgress)
                            {
                                TorroBex.Handler.NextProgressStep("Erfassungsstruktur wird geladen...");
                            }

                            using (var oReader = ContainerStructure.ExtractSpecialEntryStream(oCF, ContainerStructure.SpecialEntries.AE_DialogTree))
                            {
                                string sDialogTree = oReader.ReadToEnd();

                                oTask_LoadDialogTree = Task.Run(() => ValbeTo.XMLFunctions.StringToObject<AuditData.Handler.DialogTree>(sDialogTree));
                            }
                        }

                        // Reading Result blocks until the task has finished. If the XML parse
                        // failed, the error comes out here wrapped in an AggregateException. The
                        // datastore must be restored before the trees, because each tree restore
                        // receives _DatastoreHandler.
                        if (pbIncludeDatastore)
                        {
                            // The object created here is replaced on the next line by the result
                            // of RestoreFromObject.
                            _DatastoreHandler = new AuditData.Handler.Datastore();

                            _DatastoreHandler = DatastoreHandler.RestoreFromObject(oTask_LoadDatastore.Result);
                            oTask_LoadDatastore = null;

                            if (pbIncludeDocumentTree)
                            {
                                // Each tree is rebuilt against the restored datastore, and
                                // RecalcOrders is called on it right after the restore, before the
                                // next tree is processed.
                                _DocumentTreeHandler = AuditData.Handler.BaseTree.RestoreTreeFromObject(oTask_LoadDocTree.Result, _DatastoreHandler);
                                _DocumentTreeHandler.RecalcOrders();
                            }

                            if (pbIncludeClassTree)
                            {
                                _ClasstreeHandler = AuditData.Handler.BaseTree.RestoreTreeFromObject(oTask_LoadClassTree.Result, _DatastoreHandler);
                                _ClasstreeHandler.RecalcOrders();
                            }

                            if (pbIncludeDialogTree)
                            {
                                _DialogTreeHandler = AuditData.Handler.BaseTree.RestoreTreeFromObject(oTask_LoadDialogTree.Result, _DatastoreHandler);
                                _DialogTreeHandler.RecalcOrders();
                            }
                        }

                        if (!SuppressProgress)
                        {
                            TorroBex.Handler.NextProgressStep("AuditManager-Informationen werden geladen...");
                        }

                        // The metadata object is assigned only at this point. The conversion
                        // message below reads MetaData.StructureVersion through this object.
                        _MetaData = tmpMetaData;

                        // Each AuditManager entry is optional. The raw XML is kept in the ms
                        // fields next to the deserialized object. The last six record fields are
                        // reset to null first, so a missing entry leaves them empty.
                        // TimeEntryRecords and TemplateRecord are not reset, so they keep their
                        // previous values when their entries are absent.
                        if (pbIncludeAMRecords)
                        {
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_TimeEntryRecords))
                            {
                                moLogger.Info("TimeEntryRecords laden");
                                string f = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_TimeEntryRecords);
                                // The same entry is extracted a second time here. The string
                                // stored in msAMTimeEntryRecords is the one that gets
                                // deserialized.
                                msAMTimeEntryRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_TimeEntryRecords);
                                _TimeEntryRecords = (List<TimeEntriesRecord>)ValbeTo.XMLFunctions.StringToObject(msAMTimeEntryRecords, typeof(List<TimeEntriesRecord>));
                            }

                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_TemplateRecord))
                            {
                                moLogger.Info("TemplateRecord laden");
                                msAMTemplateRecord = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_TemplateRecord);
                                _TemplateRecord = (TemplatesRecord)ValbeTo.XMLFunctions.StringToObject(msAMTemplateRecord, typeof(TemplatesRecord));
                            }

                            _AssessmentRecord = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_AssessmentRecord))
                            {
                                moLogger.Info("AssessmentRecord laden");
                                msAMAssessmentRecord = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_AssessmentRecord);
                                _AssessmentRecord = (AssessmentsRecord)ValbeTo.XMLFunctions.StringToObject(msAMAssessmentRecord, typeof(AssessmentsRecord));
                            }

                            _SubjectRecord = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_SubjectRecord))
                            {
                                moLogger.Info("SubjectRecord laden");
                                msAMSubjectRecord = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_SubjectRecord);
                                _SubjectRecord = (SubjectsRecord)ValbeTo.XMLFunctions.StringToObject(msAMSubjectRecord, typeof(SubjectsRecord));
                            }
                            _UserRecords = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_UserRecords))
                            {
                                moLogger.Info("UserRecords laden");
                                msAMUserRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_UserRecords);
                                _UserRecords = (List<UsersRecord>)ValbeTo.XMLFunctions.StringToObject(msAMUserRecords, typeof(List<UsersRecord>));
                            }
                            _UsergroupRecords = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_UsergroupRecords))
                            {
                                moLogger.Info("UsergroupRecords laden");
                                msAMUsergroupRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_UsergroupRecords);
                                _UsergroupRecords = (List<UsergroupsRecord>)ValbeTo.XMLFunctions.StringToObject(msAMUsergroupRecords, typeof(List<UsergroupsRecord>));
                            }
                            _UsergroupUserRecords = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_UsergroupUserRecords))
                            {
                                moLogger.Info("UsergroupsUserRecords laden");
                                msAMUsergroupUserRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_UsergroupUserRecords);
                                _UsergroupUserRecords = (List<UsergroupUserRecord>)ValbeTo.XMLFunctions.StringToObject(msAMUsergroupUserRecords, typeof(List<UsergroupUserRecord>));
                            }
                            _AssessmentUserRelationRecords = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_AssessmentUserRecords))
                            {
                                moLogger.Info("AssessmentUserRelationRecords laden");
                                msAMAssessmentUserRelationRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_AssessmentUserRecords);
                                _AssessmentUserRelationRecords = (List<AssessmentUserRecord>)ValbeTo.XMLFunctions.StringToObject(msAMAssessmentUserRelationRecords, typeof(List<AssessmentUserRecord>));
                            }
                            _AssessmentUsergroupRelationRecords = null;
                            if (ContainerStructure.SpecialEntryExists(oCF, ContainerStructure.SpecialEntries.AM_AssessmentUsergroupRecords))
                            {
                                moLogger.Info("AssessmentUsergroupRelationRecords laden");
                                msAMAssessmentUsergroupRelationRecords = ContainerStructure.ExtractSpecialEntryString(oCF, ContainerStructure.SpecialEntries.AM_AssessmentUsergroupRecords);
                                _AssessmentUsergroupRelationRecords = (List<AssessmentUsergroupRecord>)ValbeTo.XMLFunctions.StringToObject(msAMAssessmentUsergroupRelationRecords, typeof(List<AssessmentUsergroupRecord>));
                            }
                        }

                        /*
                         * CONVERSION
                         */
                        var oStructureConverter = new StructureVersionConverter();

                        // This flag is reset for every load and set to true only when conversion
                        // runs. It marks that the in-memory content differs from the file even
                        // though DirtyFlag is cleared below.
                        _ConvertedOnLoadAndUnsaved = false;
                        // Both branches run the same conversion. When progress is shown, an
                        // information box reporting the old and new structure versions comes first
                        // and blocks until the user confirms with OK.
                        if (!oStructureConverter.IsLatestVersion(this))
                        {
                            if (!SuppressProgress)
                            {
                                var dr = DevComponents.DotNetBar.MessageBoxEx.Show("Der Container hat eine ältere Strukturversion " + MetaData.StructureVersion.ToString() +
                                    " und wird in die aktuelle Version " + StructureVersionConverter.LatestVersion.ToString() + "" +
                                    " konvertiert!", "Container laden", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                // The conversion is given both the still-open archive and this
                                // container, so it runs before the finally block closes oCF.
                                oStructureConverter.ConvertToLatestVersion(oCF, this);
                                _ConvertedOnLoadAndUnsaved = true;
                            }
                            else
                            {
                                oStructureConverter.ConvertToLatestVersion(oCF, this);
                                _ConvertedOnLoadAndUnsaved = true;
                            }
                        }

                        // The filename is recorded here, so that SaveContainer and CanSync refer
                        // to this file. DirtyFlag is cleared, so a freshly loaded or converted
                        // container counts as unmodified.
                        RelinkLastSyncResultToDatastore();
                        _CurrentContainerFilename = psFQFilename;
                        DirtyFlag = false;


                        /// Cleaning... only with all trees loaded: items of a tree that was not loaded have no nodes here
                        try
                        {
                            // Errors during cleanup are only logged, so a container whose load
                            // otherwise succeeded still counts as opened.
                            if (!IsPartialContainer()) CleanUnusedObjects();
                        }
                        catch (Exception ex)
                        {
                            moLogger.Error(ex);
                        }
                    }
                    else
                    {
                        // This is reached when the stored structure version is higher than
                        // LatestVersion. Nothing has been cleared or loaded at this point.
                        moLogger.Info("Containerstruktur Version '" + tmpMetaData.StructureVersion.ToString() + "' wurde mit einem neueren AuditEditor erstellt");
                        throw new Exception("Containerstruktur in Version " + tmpMetaData.StructureVersion.ToString() + " in der Datei '" + psFQFilename + "' ist für einen neueren AuditEditor!");
                    }
                }
                else
                {
                    moLogger.Info("Containerformat fehlerhaft");
                    throw new Exception("Das Containerformat der Datei '" + psFQFilename + "' ist ungültig!");
                }
                // Logged only on the success path, because this line sits inside the try and not
                // in finally.
                Logging.TraceLeaveMethods();
            }
            finally
            {
                // The archive and the progress dialog are released on every exit path, including
                // every exception thrown above.
                if (oCF != null) oCF.Close();
                oCF = null;
                if (!SuppressProgress)
                {
                    TorroBex.Handler.CloseProgress();
                }
            }
        }

        /// <summary>
        /// Syncing is allowed only when a filename set by a load is present and not blank after
        /// trimming, a container is open, and an assessment record was loaded. Otherwise false is
        /// returned.
        /// </summary>
        public bool CanSync()
        {
            var tmpCanSync = false;
            tmpCanSync = false;

            if (!string.IsNullOrEmpty(CurrentContainerFilename.Trim()) && IsContainerOpen() && AssessmentRecord != null)
            {
                return true;
            }
            return (tmpCanSync);
        }

        /// <summary>
        /// A full load: all five include flags are passed as true, so cleanup of unused objects
        /// runs as long as IsPartialContainer agrees.
        /// </summary>
        public void LoadContainer(bool pbUserBackupHandling, string psFQFilename,
                                    bool SuppressProgress, System.Windows.Forms.Form poProgressOwnerForm = null)
        {
            LegacySignatures.EnsureLoaded();
            LoadContainerPartial(pbUserBackupHandling, psFQFilename, SuppressProgress,
                poProgressOwnerForm, true, true, true, true, true);
        }

        /*
         * Performs a save to current opened filename
         */
        public void SaveContainer(bool pbUserBackupHandling, System.Windows.Forms.Form poProgressOwnerForm,
            bool pbSuppressProgress = false, bool pbRefreshMetaData = true,
            bool pbCheckInstallableState = true)
        {
            // Saves to the filename recorded by the last load, passing all options through to
            // SaveContainerAs unchanged.
            Logging.TraceEnterMethods();
            SaveContainerAs(pbUserBackupHandling, _CurrentContainerFilename, poProgressOwnerForm,
                pbSuppressProgress, pbRefreshMetaData, pbCheckInstallableState);
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// checks if everythings ok, to set installable template in terms of basic data...
        /// stores the result and the reason in the metadata
        /// </summary>
        /// <param name="pbCheckCompilerErrors"></param>
        private void CompileAndRefreshInstallableState(bool pbCheckCompilerErrors)
        {
            // The checks run as a chain. Each one runs only while the message is still empty, so
            // the first failure wins and the later checks are skipped. LastIsInstallableState
            // becomes true only if every check passes. For example, an Identity of "  " trims to
            // empty, which sets "Keine Identität gesetzt." and leaves the state false.
            Logging.TraceEnterMethods();

            // Both fields are reset first, so the result of an earlier run never survives into
            // this one.
            MetaData.LastIsInstallableState = false;
            MetaData.LastIsInstallableStateMessage = "";

            // hat vorlageninformationen mit identität und dergleichen
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                // A missing TemplateRecord sets the message, and that message keeps the later
                // checks, which dereference TemplateRecord, from running.
                if (TemplateRecord == null)
                {
                    MetaData.LastIsInstallableStateMessage = "Keine Vorlageninformationen gesetzt.";
                }
            }
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                if (TemplateRecord.Identity == null || string.IsNullOrEmpty(TemplateRecord.Identity.Trim()))
                {
                    MetaData.LastIsInstallableStateMessage = "Keine Identität gesetzt.";
                }
            }
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                if (TemplateRecord.BindingVendor == null || string.IsNullOrEmpty(TemplateRecord.BindingVendor.Trim()))
                {
                    MetaData.LastIsInstallableStateMessage = "Herstellerbindung nicht gesetzt.";
                }
            }
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                if (TemplateRecord.BindingTemplate == null || string.IsNullOrEmpty(TemplateRecord.BindingTemplate.Trim()))
                {
                    MetaData.LastIsInstallableStateMessage = "Lizenzgruppe nicht gesetzt.";
                }
            }
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                if (TemplateRecord.Name == null || string.IsNullOrEmpty(TemplateRecord.Name.Trim()))
                {
                    MetaData.LastIsInstallableStateMessage = "Vorlagenname nicht gesetzt.";
                }
            }            
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                // Any version below 1 counts as unset: 0 fails this check and 1 passes.
                if (TemplateRecord.Version < 1)
                {
                    MetaData.LastIsInstallableStateMessage = "Versionsnummer nicht gesetzt.";
                }
            }

            // Testcompile...
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                try
                {
                    //wenn der Checkwert bei der Wiederherstellung false ist, muss er nicht vorher geprüft werden.
                    if (pbCheckCompilerErrors && BuildAssembly() != null)
                    {
                        MetaData.LastIsInstallableStateMessage = "Fehler beim kompilieren der Datenstruktur.";
                    }
                }
                catch (Exception cex)
                {
                    MetaData.LastIsInstallableStateMessage = cex.Message;
                }
            }


            // An empty message at this point means that every rule passed.
            if (string.IsNullOrEmpty(MetaData.LastIsInstallableStateMessage))
            {
                MetaData.LastIsInstallableState = true;
            }

            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// The name is the full container path with ".bck" appended, for example "C:\a\x.ctr"
        /// becomes "C:\a\x.ctr.bck". The backup therefore always sits in the same folder as the
        /// container.
        /// </summary>
        private string GetBackupFilename(string psFQFilename)
        {
            return psFQFilename + ".bck";
        }

        /// <summary>
        /// Same scheme with ".damaged". That file holds the faulty container that is moved aside
        /// during a restore.
        /// </summary>
        private string GetDamageFilename(string psFQFilename)
        {
            return psFQFilename + ".damaged";
        }

        /// <summary>
        /// Called when, an container was not saved properly and in
        /// this case the original file was deleted and the .bck file should be copied
        /// to restore the original file
        /// </summary>
        /// <param name="psFQFilename">Fully qualified containerfilename</param>
        /// <returns>True when operation was successfull</returns>
        private bool ResetToBackupFileBeforeOpen(string psFQFilename)
        {
            // Both the container and its .bck must exist, otherwise false is returned without any
            // change. The steps are: move the container to .damaged, copy the backup over, delete
            // the backup. Any exception is logged and false is returned, and steps already done
            // are not undone.
            try
            {
                moLogger.Warn("Widerherstellung der Datei '" + psFQFilename + "' beginnt...");
                /// hat das Backup-File noch nicht einmal angefangen zu schreiben, dann liegt es noch nicht vor
                if (File.Exists(psFQFilename) && File.Exists(GetBackupFilename(psFQFilename)))
                {
                    /// backup aktuellen fehlerhaften DC-File
                    if (File.Exists(GetDamageFilename(psFQFilename)))
                    {
                        File.Delete(GetDamageFilename(psFQFilename));
                    }
                    File.Move(psFQFilename, GetDamageFilename(psFQFilename));
                    // After the move, the original path must be free, since File.Copy below also
                    // throws when its destination exists.
                    if (File.Exists(psFQFilename))
                    {
                        throw new Exception("Fehler bei der Widererstellung! Die Datei '" + psFQFilename + "' konnte nicht nach .damaged umbenannt werden!");
                    }

                    /// neuen backup file reinkopieren
                    File.Copy(GetBackupFilename(psFQFilename), psFQFilename);
                    if (!File.Exists(GetBackupFilename(psFQFilename)))
                    {
                        throw new Exception("Fehler bei der Widererstellung! Die Datei '" + GetBackupFilename(psFQFilename) + "' konnte nicht nach '" + psFQFilename + "' verschoben werden!");
                    }

                    /// seit der Sicherung sollte nichts geändert worden sein...
                    File.Delete(GetBackupFilename(psFQFilename));
                    return true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Only checks whether the file exists, not its content or size.
        /// </summary>
        public bool IsBackupFileAvailable(string psFQFilename)
        {
            if (File.Exists(GetBackupFilename(psFQFilename)))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Function tries to create an backup file before save
        /// </summary>
        /// <param name="psFQFilename">Containerfilename</param>
        /// <returns>true when backup file could be created</returns>
        private bool CreateBackupFileBeforeSave(string psFQFilename)
        {
            // Without an existing container file (for example on a first save) no backup is made
            // and false is returned. File.Copy does not overwrite, so a stale .bck makes it throw;
            // the error is logged and false is returned.
            if (File.Exists(psFQFilename))
            {
                try
                {
                    File.Copy(psFQFilename, GetBackupFilename(psFQFilename));
                    if (File.Exists(GetBackupFilename(psFQFilename)))
                    {
                        return true;
                    }
                }
                catch (Exception ex)
                {
                    moLogger.Error(ex);
                }
            }
            return false;
        }

        /// <summary>
        /// Removes the BackupFile after the container was sucessfully saved
        /// </summary>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        private bool RemoveBackupAfterSaveOK(string psFQFilename)
        {
            // Deletes the backup if one is present and reports whether there was one to delete.
            // Exceptions from File.Delete are not caught here.
            if (IsBackupFileAvailable(psFQFilename))
            {
                File.Delete(GetBackupFilename(psFQFilename));
                return true;
            }
            return false;
        }
    }
    //end of Container
}
