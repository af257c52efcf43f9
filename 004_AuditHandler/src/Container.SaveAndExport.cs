/*
 * Saves the container's in-memory model into a zip-based container file and offers cleanup and
 * export routines over the same model. SaveContainerAs serializes the datastore and the document,
 * class and dialog trees to XML on parallel tasks. It then writes each result, the journal
 * metadata and any auditManager records as special entries on the calling thread before closing
 * the archive. The dirty flag, the converted-on-load flag and the current filename are shared
 * state: the cleanup methods set the dirty flag, and a successful save clears it. The export
 * methods walk node subtrees recursively and write UTF-8 text or semicolon-separated CSV, using
 * GetCSVLine for quoting.
 */
using ValbeTo;
using AEZip;
using auditDAO.Records;
using AuditData;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Handler;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditHandler.ContainerInfo;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using static ValbeTo.Logging;
using static AEZip.BaseZipFile;
using static AuditHandler.ContainerStructure;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        /// <summary>
        /// Speichert einen (neuen) Container.
        /// </summary>
        /// <param name="pbUseBackupHandling">Wenn true, wird das Backuphandling aktiviert, welches im Fehlerfall das Originalcontainerfile wieder herstellt. (True wird empfohlen!)</param>
        /// <param name="psFQFilename">Dateiname inkl. Pfad zum zu speichernden Container</param>
        /// <param name="poProgressOwnerForm">Falls Forms verwendet werden, die aktuelle Form angeben, damit dann der Fortschrittsbalken an der richtigen Stelle dargestellt wird.</param>
        /// <exception cref="Exception"></exception>
        public void SaveContainerAs(bool pbUseBackupHandling, string psFQFilename, Form? poProgressOwnerForm, bool pbSuppressProgress = false, bool pbRefreshMetaData = true, bool pbCheckInstallableState = true)
        {
            TraceEnterMethods();

            // A blank or whitespace target name turns the whole method into a no-op: nothing is
            // checked, written or thrown, and only the trace calls run.
            if (!string.IsNullOrWhiteSpace(psFQFilename))
            {
                // A partially loaded container may only be saved back to the file it came from, so
                // saving it under any other name throws before any file is touched. String.Equals
                // is an ordinal, case-sensitive match, so the same path written with different
                // casing also counts as a different name.
                if (this.IsPartialContainer() && !this._CurrentContainerFilename.Equals(psFQFilename))
                {
                    throw new Exception("Ein teilweise geladener Container kann nicht als neuer gespeichert werden!");
                }
                //vor allen anderen Speicheraktivitäten muss vorhandene Backupdatei auf Vorhandensein geprüft werden, da es noch eine Backupdatei geben könnte, ihr Ableben müßte bekannt sein.
                if (pbUseBackupHandling)
                {
                    // This check runs before any backup is created or any structure is written, so
                    // throwing here leaves the target file and its existing backup as they were.
                    if (this.IsBackupFileAvailable(psFQFilename))
                    {
                        //der Versuch eines Speicherns unter gleichem Namen wird abgebrochen. Das muss behoben werden, bevor an dieser Stelle weitergearbeitet wird.
                        moLogger.Info("Es ist bereits ein Backup-File aus einem fehlgeschlagenen Speichervorgang vorhanden. Die Datei kann nicht unter gleichem Namen gespeichert werden.");
                        throw new Exception("Es ist bereits ein Backup-File aus einem fehlgeschlagenen Speichervorgang vorhanden. Die Datei kann nicht unter gleichem Namen gespeichert werden. Speichern Sie die Datei unter einem anderen Namen.");
                    }
                    else
                    {
                        this.CreateBackupFileBeforeSave(psFQFilename); //es ist kein Backup-File vorhanden. Das Container-File wird umbenannt, bis der Speichervorgang erfolgreich abgeschlossen wurde.
                    }

                }

                // A partial container gets its structure created with false, a full one with true.
                // A partial container must also keep its current filename, which is checked above.
                if (this.IsPartialContainer())
                {
                    ContainerStructure.Create(psFQFilename, false);
                }
                else
                {
                    ContainerStructure.Create(psFQFilename, true);
                }

                // Declared outside the try so the finally block can close an archive that is still
                // open when a later step throws; it is set to null after the normal Close so the
                // finally block does not close it a second time.
                BaseZipFile? zipFile = default;
                try
                {
                    moLogger.Info("Datei '" + psFQFilename + "' wird gespeichert...");

                    if (IsPartialContainer())
                    {
                        moLogger.Info("Dieser Container wird nur teilweise aktualisiert!");
                    }

                    if (!pbSuppressProgress)
                    {
                        // The total of 6 equals the number of NextProgressStep calls below when
                        // all four parts are available; each missing part skips one step, so fewer
                        // steps are announced than the total given here.
                        TorroBex.Handler.ShowProgress(poProgressOwnerForm, "Container speichern", "Vorbereitung...", false, 6);
                    }


                    if (!pbSuppressProgress)
                    {
                        TorroBex.Handler.NextProgressStep("Journal wird aktualisiert...");
                    }
                    if (pbRefreshMetaData)
                    {
                        // Metadata is refreshed before serialization starts, so the journal
                        // written further down carries the current DLL version and the latest
                        // structure version; with pbRefreshMetaData false the stored metadata is
                        // written as it is.
                        this.RefreshMetaData(Common.AuditHandlerDLLVersionComplete(), StructureVersionConverter.LatestVersion, pbCheckInstallableState);
                    }

                    // The archive is opened only after ContainerStructure.Create has prepared the
                    // file, and every entry below is added to this one open instance.
                    zipFile = ContainerStructure.Open(psFQFilename, "");

                    // Only the XML conversion runs on worker tasks; all writes into the zip happen
                    // afterwards on the calling thread, one after another, so the archive is not
                    // accessed from several threads at once.
                    List<Task> oTasks = new List<Task>();
                    // XML Serialisierung parallel auf verschiedenen Threads
                    Task<string>? oDatastoreTask = null;
                    // Each of the four parts is serialized only when its availability flag is set;
                    // an unavailable part gets no task and no entry in this save.
                    if (DatastoreAvailable)
                    {
                        if (!pbSuppressProgress)
                        {
                            TorroBex.Handler.NextProgressStep("Datenspeicher wird geschrieben...");
                        }
                        // The handler is read on a thread-pool thread while the calling thread
                        // blocks in Task.WaitAll below; the returned string is the complete XML
                        // for the datastore entry.
                        oDatastoreTask = Task.Run(() => ValbeTo.XMLFunctions.ObjectToString(_DatastoreHandler));
                        oTasks.Add(oDatastoreTask);
                    }

                    Task<string>? oDocumentTask = null;
                    if (DocumentTreeAvailable)
                    {
                        if (!pbSuppressProgress)
                        {
                            TorroBex.Handler.NextProgressStep("Dokumentenstruktur wird geschrieben...");
                        }
                        oDocumentTask = Task.Run(() => ValbeTo.XMLFunctions.ObjectToString(_DocumentTreeHandler));
                        oTasks.Add(oDocumentTask);
                    }

                    Task<string>? oClassTask = null;
                    if (ClassTreeAvailable)
                    {
                        if (!pbSuppressProgress)
                        {
                            TorroBex.Handler.NextProgressStep("Datenstruktur wird geschrieben...");
                        }
                        oClassTask = Task.Run(() => ValbeTo.XMLFunctions.ObjectToString(_ClasstreeHandler));
                        oTasks.Add(oClassTask);
                    }

                    Task<string>? oDialogTask = null;
                    if (DialogTreeAvailable)
                    {
                        if (!pbSuppressProgress)
                        {
                            TorroBex.Handler.NextProgressStep("Erfassungsstruktur wird geschrieben...");
                        }
                        oDialogTask = Task.Run(() => ValbeTo.XMLFunctions.ObjectToString(_DialogTreeHandler));
                        oTasks.Add(oDialogTask);
                    }

                    if (oTasks.Count > 0)
                    {
                        // WaitAll blocks until every started serialization has ended; if any of
                        // them throws, WaitAll throws an AggregateException once all have
                        // finished, no entry is written, and the finally block closes the archive.
                        Task.WaitAll(oTasks.ToArray());
                    }

                    if (DatastoreAvailable)
                    {
                        moLogger.Info("Datenspeicher wird geschrieben.");
                        // The null-forgiving operator relies on the task having been created under
                        // the same availability check above. Each entry gets its own DateTime.Now,
                        // so the timestamps of entries written in one save can differ slightly.
                        // Disposing the task is allowed here because it has already completed.
                        ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AE_DataStore, System.DateTime.Now, oDatastoreTask!.Result);
                        oDatastoreTask.Dispose();

                    }
                    if (DocumentTreeAvailable)
                    {
                        moLogger.Info("Documentenstruktur wird geschrieben.");
                        ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AE_DocumentTree, System.DateTime.Now, oDocumentTask!.Result);
                        oDocumentTask.Dispose();
                    }
                    if (ClassTreeAvailable)
                    {
                        moLogger.Info("Klassenstruktur wird geschrieben.");
                        ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AE_ClassTree, System.DateTime.Now, oClassTask!.Result);
                        oClassTask.Dispose();
                    }
                    if (DialogTreeAvailable)
                    {
                        moLogger.Info("Erfassungsstruktur wird geschrieben.");
                        ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AE_DialogTree, System.DateTime.Now, oDialogTask!.Result);
                        oDialogTask.Dispose();
                    }

                    // The dirty flag is cleared only after the zip has been closed successfully.

                    if (ContainerStructure.SpecialEntryExists(zipFile, SpecialEntries.AE_BookmarkTree))
                    {
                        // An existing bookmark tree entry is removed from the DataAE folder, and
                        // this method writes no replacement, so after the save the archive holds
                        // none.
                        ContainerStructure.DeleteSpecialEntry(zipFile, ContainerStructure.ContainerFolders.DataAE, SpecialEntries.AE_BookmarkTree);
                    }

                    if (!pbSuppressProgress)
                    {
                        TorroBex.Handler.NextProgressStep("auditManager Verbindungsinformationen werden geschrieben...");
                    }
                    //Common auditManager-Container

                    moLogger.Info("Journal wird geschrieben.");
                    // The journal is serialized synchronously after the parallel tasks and is
                    // skipped without error when no metadata object exists.
                    if (this._MetaData != null)
                    {
                        string sXML = XMLFunctions.ObjectToString(this._MetaData);
                        ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AE_MetaData, System.DateTime.Now, sXML);
                    }


                    // Each auditManager record set that is not null is serialized, written as its
                    // own entry and its XML cached in the matching msAM field, so each cached
                    // string equals what was just saved. Record sets that are null keep their
                    // previous cached string and are not written in this save.
                    if (AMRecordsAvailable)
                    {
                        if (_TemplateRecord != null)
                        {
                            moLogger.Info("TemplateRecord wird geschrieben.");
                            string? sXMLTemplateRecord = XMLFunctions.ObjectToString(_TemplateRecord);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_TemplateRecord, System.DateTime.Now, sXMLTemplateRecord);
                            this.msAMTemplateRecord = sXMLTemplateRecord;
                        }
                        if (_AssessmentRecord != null)
                        {
                            moLogger.Info("AssessmentRecord wird geschrieben.");
                            string? sXMLAssessmentRecord = XMLFunctions.ObjectToString(_AssessmentRecord);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_AssessmentRecord, System.DateTime.Now, sXMLAssessmentRecord);
                            this.msAMAssessmentRecord = sXMLAssessmentRecord;
                        }
                        if (_SubjectRecord != null)
                        {
                            moLogger.Info("SubjectRecord wird geschrieben.");
                            string? sXMLSubjectRecord = XMLFunctions.ObjectToString(_SubjectRecord);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_SubjectRecord, System.DateTime.Now, sXMLSubjectRecord);
                            this.msAMSubjectRecord = sXMLSubjectRecord;
                        }
                        if (_UserRecords != null)
                        {
                            moLogger.Info("UserRecords werden geschrieben.");
                            string? sXMLUserRecords = XMLFunctions.ObjectToString(_UserRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_UserRecords, System.DateTime.Now, sXMLUserRecords);
                            this.msAMUserRecords = sXMLUserRecords;
                        }
                        if (_UsergroupRecords != null)
                        {
                            moLogger.Info("UsergroupRecords werden geschrieben.");
                            string? sXMLUsergroupRecords = XMLFunctions.ObjectToString(_UsergroupRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_UsergroupRecords, System.DateTime.Now, sXMLUsergroupRecords);
                            this.msAMUsergroupRecords = sXMLUsergroupRecords;
                        }
                        if (_UsergroupUserRecords != null)
                        {
                            moLogger.Info("UsergroupUserRecords werden geschrieben.");
                            string? sXMLUsergroupUserRecords = XMLFunctions.ObjectToString(_UsergroupUserRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_UsergroupUserRecords, System.DateTime.Now, sXMLUsergroupUserRecords);
                            this.msAMUsergroupUserRecords = sXMLUsergroupUserRecords;
                        }
                        if (_AssessmentUserRelationRecords != null)
                        {
                            moLogger.Info("AssessmentUserRelations werden geschrieben.");
                            string? sXMLAssessmentUserRelationRecords = XMLFunctions.ObjectToString(_AssessmentUserRelationRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_AssessmentUserRecords, System.DateTime.Now, sXMLAssessmentUserRelationRecords);
                            this.msAMAssessmentUserRelationRecords = sXMLAssessmentUserRelationRecords;
                        }

                        if (_AssessmentUsergroupRelationRecords != null)
                        {
                            moLogger.Info("AssessmentUsergroupRelations werden geschrieben.");
                            string? msXMLAssessmentUsergroupRelation = XMLFunctions.ObjectToString(_AssessmentUsergroupRelationRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_AssessmentUsergroupRecords, System.DateTime.Now, msXMLAssessmentUsergroupRelation);
                            this.msAMAssessmentUsergroupRelationRecords = msXMLAssessmentUsergroupRelation;
                        }

                        if (_TimeEntryRecords != null)
                        {
                            moLogger.Info("TimeEntryRecords werden geschrieben.");
                            var msTimeEntry = XMLFunctions.ObjectToString(_TimeEntryRecords);
                            ContainerStructure.AddSpecialEntryString(zipFile, SpecialEntries.AM_TimeEntryRecords, System.DateTime.Now, msTimeEntry);
                            this.msAMTimeEntryRecords = msTimeEntry;
                        }
                    }

                    // Schließt das Zip Archiv, schreibt Daten.
                    zipFile.Close();
                    zipFile = null;

                    // These state updates run only once Close has returned without throwing; a
                    // failure anywhere before leaves the old filename and the converted-on-load
                    // flag in place.
                    this._ConvertedOnLoadAndUnsaved = false;
                    // The partial-container filename check at the start of the next save compares
                    // against this name.
                    this._CurrentContainerFilename = psFQFilename;
                    DirtyFlag = false;

                    if (pbUseBackupHandling)
                    {
                        // The backup is removed only on this success path; if anything above
                        // throws, nothing in this method deletes it, and the backup check at the
                        // start of the next save to this name refuses while it remains.
                        if (IsBackupFileAvailable(psFQFilename))
                        {
                            RemoveBackupAfterSaveOK(psFQFilename); //wenn die Datei erfolgreich gespeichert wurde (hier nach close), muss die bisher vorhandene alte Datei gelöscht werden, damit sie nicht zum falschen Zeitpunkt gesichert/abgelegt wird.
                        }
                    }

                }
                finally
                {
                    // Reached with a non-null archive only when the try block failed before its
                    // normal Close, so a partly written archive is still closed.
                    if (zipFile != null)
                    {
                        zipFile.Close();
                    }
                    zipFile = null;
                    if (!pbSuppressProgress)
                    {
                        // Closed under the same condition under which it was shown, so a save with
                        // suppressed progress never touches the progress UI.
                        TorroBex.Handler.CloseProgress();
                    }
                }
            }
            TraceLeaveMethods();
        }



        #region Status-Methods

        public bool IsContainerOpen()
        {
            // Open means only that a non-blank current filename is set; it says nothing about
            // whether the file still exists on disk.
            return !string.IsNullOrWhiteSpace(CurrentContainerFilename); //ist der Container geöffnet?
        }
        /// <summary>
        /// beschreibt, ob der Container schon mal geschrieben wurde (auf englisch 'dirty'). 
        /// </summary>
        /// <returns></returns>
        public bool IsContainerDirty()
        {
            // The result is the dirty flag, which the cleanup methods in this file set
            // unconditionally and a successful SaveContainerAs clears.
            bool functionReturnValue = false;
            TraceEnterMethods();
            functionReturnValue = false;
            if (this.DirtyFlag)
            {
                return true;
            }
            TraceLeaveMethods();
            return functionReturnValue;
        }
        #endregion Status-Methods


        public List<AuditData.DatastoreItems.BaseItem> GetUnusedItems()
        {
            // Returns a new list of datastore items that no tree node references, judged by a
            // reference count of zero; the list is empty, not null, when every item is in use, and
            // items are only collected, not removed.
            List<AuditData.DatastoreItems.BaseItem> oReturn = null;

            oReturn = new List<AuditData.DatastoreItems.BaseItem>();

            foreach (AuditData.DatastoreItems.BaseItem oItem in _DatastoreHandler.GetItems())
            {
                if (oItem.NodesRefCount == 0)
                {
                    oReturn.Add(oItem);
                }
            }

            return oReturn;
        }

        public List<AuditData.TreeNodes.BaseNode> GetUnusedNodes()
        {
            // Collects nodes without an item from the document, class and dialog trees and from
            // the parameter tree of each function item that has one; the result is a fresh list
            // that can mix nodes from several trees, and nothing is removed from any tree.
            List<AuditData.TreeNodes.BaseNode> oReturn = null;

            oReturn = new List<AuditData.TreeNodes.BaseNode>();

            CollectTreeEmptyNodes(_DocumentTreeHandler.RootNode, oReturn);

            CollectTreeEmptyNodes(_ClasstreeHandler.RootNode, oReturn);

            CollectTreeEmptyNodes(_DialogTreeHandler.RootNode, oReturn);

            foreach (BaseClassFunctionItem oPrefabItem in _DatastoreHandler.GetItems<BaseClassFunctionItem>())
            {
                if (oPrefabItem.ParameterTreeHandler != null)
                {
                    CollectTreeEmptyNodes(oPrefabItem.ParameterTreeHandler.RootNode, oReturn);
                }
            }

            return oReturn;
        }

        private void CollectTreeEmptyNodes(BaseNode poCheckNode, List<BaseNode> roRemoveNodes)
        {
            // Depth-first walk that adds the checked node before its children, so parents come
            // before their descendants in the list; children of an item-less node are still
            // visited, and the start node itself is added when it has no item.
            if (poCheckNode.Item == null)
            {
                roRemoveNodes.Add(poCheckNode);
            }

            if (poCheckNode is BaseBranchNode)
            {
                foreach (BaseNode oChildNode in ((BaseBranchNode)poCheckNode).Nodes)
                {
                    CollectTreeEmptyNodes(oChildNode, roRemoveNodes);
                }
            }
        }

        public int SetEmptyDateTimeFormatsOnDeclarationNodes()
        {
            // The dirty flag is raised before any change, so it is set even when no format was
            // missing and the returned count is 0.
            DirtyFlag = true;
            int iCount = 0;

            //alle auswerten und formatieren
            foreach (BaseClassVariableItem oVarItem in _DatastoreHandler.GetItems<BaseClassVariableItem>())
            {
                // Only date-time variables are touched; their format lives on the declaration
                // node, and the cast expects that node to be a class variable node.
                if (oVarItem is DateTimeVariableItem)
                {
                    BaseClassVariableNode oDecNode = (BaseClassVariableNode)oVarItem.DeclarationNode;
                    if (oDecNode.ValueFormat == null || string.IsNullOrEmpty(oDecNode.ValueFormat))
                    {
                        // A null or empty format becomes day.month.four-digit-year; each change
                        // adds 1, so two date variables and one date function without formats
                        // return 3.
                        oDecNode.ValueFormat = "dd.MM.yyyy";
                        iCount++;
                    }
                }
            }

            foreach (BaseClassFunctionItem oFuncItem in _DatastoreHandler.GetItems<BaseClassFunctionItem>())
            {
                // If items are skipped even though they are function items; only date-time
                // function items reach the format check.
                if (!(oFuncItem is IfItem))
                {
                    if (oFuncItem is DateTimeFunctionItem)
                    {
                        BaseClassFunctionNode oDecNode = (BaseClassFunctionNode)oFuncItem.DeclarationNode;
                        if (oDecNode.ValueFormat == null || string.IsNullOrEmpty(oDecNode.ValueFormat))
                        {
                            oDecNode.ValueFormat = "dd.MM.yyyy";
                            iCount++;
                        }
                    }
                }
            }

            return iCount;
        }

        /// <summary>
        /// Writes one CSV row per exported node and then recurses into all child nodes, whether or
        /// not the node itself produced a row.
        /// </summary>
        private void ExportTreePropertiesCSVRec(BaseNode poNode, StreamWriter poTW, bool pbIgnoreClassElements)
        {
            bool bExportIt = false;

            // bExportIt stays false only when the ignore flag is set and the node is a class
            // variable or function node; in every other combination the row is written.
            if ((pbIgnoreClassElements && (poNode is BaseClassVariableNode || poNode is BaseClassFunctionNode)) == false)
            {
                bExportIt = true;
            }

            if (bExportIt)
            {
                string sKey = "";
                string sName = "";
                string sText = "";
                string sDescription = "";

                // Each field is taken only when it is not blank after trimming, yet the untrimmed
                // value is written; blank fields become empty columns.
                sKey = poNode.Key.ToString();
                if (!string.IsNullOrEmpty(poNode.Item.Name.Trim()))
                {
                    sName = poNode.Item.Name;
                }
                if (poNode.Item.Text != null && !string.IsNullOrEmpty(poNode.Item.Text.Trim()))
                {
                    sText = poNode.Item.Text;
                }
                if (poNode.Item.Description != null && !string.IsNullOrEmpty(poNode.Item.Description.Trim()))
                {
                    sDescription = poNode.Item.Description;
                }

                // Column order matches the header written by ExportTreePropertiesAsCSV: key, name,
                // text, description.
                poTW.WriteLine(GetCSVLine(new string[] { sKey, sName, sText, sDescription }, ';', '"'));
            }

            if (poNode is BaseBranchNode)
            {
                foreach (BaseNode oChildNode in ((BaseBranchNode)poNode).Nodes)
                {
                    ExportTreePropertiesCSVRec(oChildNode, poTW, pbIgnoreClassElements);
                }
            }
        }

        /// <summary>
        /// Writes name, text and description of each exported node as plain paragraphs, then
        /// recurses into all child nodes; the same class-element filter as the CSV variant applies.
        /// </summary>
        private void ExportTreePropertiesTXTRec(BaseNode poNode, StreamWriter poTW, bool pbIgnoreClassElements)
        {
            bool bExportIt = false;

            if ((pbIgnoreClassElements && (poNode is BaseClassVariableNode || poNode is BaseClassFunctionNode)) == false)
            {
                bExportIt = true;
            }

            if (bExportIt)
            {
                if (!string.IsNullOrEmpty(poNode.Item.Name.Trim()))
                {
                    // Each non-blank field is followed by two newline characters plus the writer's
                    // own line terminator, which leaves blank lines between paragraphs; blank
                    // fields add nothing, so a node with no non-blank field leaves no trace in the
                    // file.
                    poTW.WriteLine(poNode.Item.Name + "\n\n");
                }
                if (poNode.Item.Text != null && !string.IsNullOrEmpty(poNode.Item.Text.Trim()))
                {
                    poTW.WriteLine(poNode.Item.Text + "\n\n");
                }
                if (poNode.Item.Description != null && !string.IsNullOrEmpty(poNode.Item.Description.Trim()))
                {
                    poTW.WriteLine(poNode.Item.Description + "\n\n");
                }
            }

            if (poNode is BaseBranchNode)
            {
                foreach (BaseNode oChildNode in ((BaseBranchNode)poNode).Nodes)
                {
                    ExportTreePropertiesTXTRec(oChildNode, poTW, pbIgnoreClassElements);
                }
            }
        }

        /// <summary>
        /// Joins fields into one CSV line. A field is wrapped in the text qualifier only if it
        /// contains the delimiter, the qualifier, a carriage return or a line feed, and inside a
        /// wrapped field each qualifier is doubled. Example with ';' and '"': fields 12, a;b and
        /// say "hi" give 12;"a;b";"say ""hi""".
        /// </summary>
        private string GetCSVLine(string[] psStrings, char psDelimiter, char psTextQualifier)
        {
            string sReturn = "";

            foreach (string sString in psStrings)
            {
                // Null fields are written as empty columns.
                string sString2 = sString ?? "";
                bool bEscapeString = false;

                // The checks stop at the first reason found; each later check runs only while
                // bEscapeString is still false.
                if (sString2.Contains(psDelimiter))
                {
                    bEscapeString = true;
                }

                if (!bEscapeString)
                {
                    if (sString2.Contains(psTextQualifier))
                    {
                        bEscapeString = true;
                    }
                }

                if (!bEscapeString)
                {
                    if (sString2.Contains("\r"))
                    {
                        bEscapeString = true;
                    }
                }

                if (!bEscapeString)
                {
                    if (sString2.Contains("\n"))
                    {
                        bEscapeString = true;
                    }
                }

                if (bEscapeString)
                {
                    //Delimiter doppeln (bestehende schliessende Zeichenkette doppeln)
                    sString2 = psTextQualifier + sString2.Replace(psTextQualifier.ToString(), psTextQualifier.ToString() + psTextQualifier.ToString()) + psTextQualifier;
                }
                sReturn += sString2 + psDelimiter;
            }

            // TrimEnd removes every trailing delimiter, not only the last one, so trailing empty
            // fields disappear: fields 1, empty and empty first give 1;;; and then just 1.
            sReturn = sReturn.TrimEnd(psDelimiter); //letzten Delimiter rausschneiden

            return sReturn;
        }

        /// <summary>
        /// Writes the indented structure of one tree as CSV, one row per recognised node, then
        /// recurses with level + 1. The row format depends on the root the node belongs to; nodes
        /// of other kinds or under other roots leave sKey empty and produce no row, but their
        /// children are still visited.
        /// </summary>
        private void ExportTreeStructureToCSVRec(int level, BaseNode poNode, StreamWriter poTW, bool pbIgnoreClassElements)
        {
            string sIndent = "";
            string sIndentBullet = "";
            // Three spaces per level, so a node at level 2 gets six leading spaces; both indent
            // strings are built the same way.
            for (int i = 0; i < level; i++)
            {
                sIndent += "   ";
                sIndentBullet += "   ";
            }

            string sKey = "";
            string sStruktur = "";
            string sBeschreibung = "";
            string sNotiz = "";

            // In the dialog tree only screens and segments produce rows: screens show the hand
            // marker with their overload text, segments a bullet, their ordinal number and the
            // item text.
            if (poNode.RootNode is DialogTreeRootNode)
            {
                ScreenNode? oScreenNode = poNode as ScreenNode;
                if (oScreenNode != null)
                {
                    sKey = poNode.Key.ToString();
                    sStruktur = sIndent + "☛  " + oScreenNode.OverloadText();
                    sBeschreibung = oScreenNode.Item.Description;
                    if (oScreenNode.Item.HasNote())
                    {
                        sNotiz = oScreenNode.Item.Note.Text;
                    }
                }
                else
                {
                    SegmentNode? oSegmentNode = poNode as SegmentNode;
                    if (oSegmentNode != null)
                    {
                        sKey = poNode.Key.ToString();
                        sStruktur = sIndentBullet + "● " + oSegmentNode.GetOrdinalNumber("") + " " + poNode.Item.Text;
                        sBeschreibung = oSegmentNode.Item.Description;
                        if (oSegmentNode.Item.HasNote())
                        {
                            sNotiz = oSegmentNode.Item.Note.Text;
                        }
                    }
                }
            }
            else if (poNode.RootNode is ClassTreeRootNode)
            {
                // In the class tree variables are marked with one symbol and functions with
                // another, each followed by the item name; class nodes get a bullet, their ordinal
                // number and the name.
                BaseClassVariableNode? oVarNode = poNode as BaseClassVariableNode;
                if (oVarNode != null)
                {
                    sKey = poNode.Key.ToString();
                    sStruktur = sIndent + "⧃ " + poNode.Item.Name;
                    sBeschreibung = oVarNode.Item.Description;
                    if (oVarNode.Item.HasNote())
                    {
                        sNotiz = oVarNode.Item.Note.Text;
                    }
                }
                else
                {
                    BaseClassFunctionNode? oFuncNode = poNode as BaseClassFunctionNode;
                    if (oFuncNode != null)
                    {
                        sKey = poNode.Key.ToString();
                        sStruktur = sIndent + "⨍ " + poNode.Item.Name;
                        sBeschreibung = oFuncNode.Item.Description;
                        if (oFuncNode.Item.HasNote())
                        {
                            sNotiz = oFuncNode.Item.Note.Text;
                        }
                    }
                    else
                    {
                        ClassNode? oClassNode = poNode as ClassNode;
                        if (oClassNode != null)
                        {
                            sKey = poNode.Key.ToString();
                            sStruktur = sIndentBullet + "● " + oClassNode.GetOrdinalNumber("") + " " + poNode.Item.Name;
                            sBeschreibung = oClassNode.Item.Description;
                            if (oClassNode.Item.HasNote())
                            {
                                sNotiz = oClassNode.Item.Note.Text;
                            }
                        }
                    }
                }
            }
            else if (poNode.RootNode is DocumentTreeRootNode)
            {
                // In the document tree only chapter nodes produce rows, with bullet, ordinal
                // number and item text.
                ChapterNode oChapterNode = poNode as ChapterNode;
                if (oChapterNode != null)
                {
                    sKey = poNode.Key.ToString();
                    sStruktur = sIndentBullet + "● " + oChapterNode.GetOrdinalNumber("") + " " + poNode.Item.Text;
                    sBeschreibung = oChapterNode.Item.Description;
                    if (oChapterNode.Item.HasNote())
                    {
                        sNotiz = oChapterNode.Item.Note.Text;
                    }
                }
            }
            // A row is written only when one of the branches above matched and set a key; the note
            // column is filled only when the item has a note.
            if (sKey != "")
            {
                poTW.WriteLine(GetCSVLine(new string[] { sKey, sStruktur, sBeschreibung, sNotiz }, ';', '"'));
            }

            //nun alle ChildNodes des Nodes durchgehen
            if (poNode is BaseBranchNode)
            {
                foreach (BaseNode oChildNode in ((BaseBranchNode)poNode).Nodes)
                {
                    ExportTreeStructureToCSVRec(level + 1, oChildNode, poTW, pbIgnoreClassElements);
                }
            }
        }

        public void ExportTreePropertiesAsTXT(List<BaseNode> poADNodes, string psExportFilename, bool pbIgnoreClassElements)
        {
            // Creates or overwrites the target file as UTF-8, which with Encoding.UTF8 starts with
            // a byte order mark, and exports each given node together with its whole subtree; a
            // node listed along with one of its ancestors is therefore written twice.
            StreamWriter oTW = new StreamWriter(psExportFilename, false, Encoding.UTF8);

            foreach (BaseNode oNode in poADNodes)
            {
                ExportTreePropertiesTXTRec(oNode, oTW, pbIgnoreClassElements);
            }

            oTW.Flush();
            oTW.Close();
        }
        public void ExportTreePropertiesAsCSV(List<BaseNode> poADNodes, string psExportFilename, bool pbIgnoreClassElements)
        {
            StreamWriter oTW = new StreamWriter(psExportFilename, false, Encoding.UTF8);
            // Same file handling as the TXT export, plus a header row whose four columns match the
            // rows from ExportTreePropertiesCSVRec.
            oTW.WriteLine("NodeID;Name;Text;Beschreibung");
            foreach (BaseNode oNode in poADNodes)
            {
                ExportTreePropertiesCSVRec(oNode, oTW, pbIgnoreClassElements);
            }

            oTW.Flush();
            oTW.Close();
        }

        public void ExportTreeStructureAsCSV(List<BaseNode> poADNodes, string psExportFilename, bool pbIgnoreClassElements)
        {
            StreamWriter oTW = new StreamWriter(psExportFilename, false, Encoding.UTF8);
            // The header names the four columns written by ExportTreeStructureToCSVRec; each
            // listed node starts at level 0 whatever its depth in the tree, so indentation is
            // relative to the listed node.
            oTW.WriteLine("NodeID;Struktur;Beschreibung;Notiz");
            foreach (BaseNode oNode in poADNodes)
            {
                //alle Items und Properties in diesem Node ausgeben.
                ExportTreeStructureToCSVRec(0, oNode, oTW, pbIgnoreClassElements);
            }

            oTW.Flush();
            oTW.Close();
        }

        public int TrimNamesAndOthers()
        {
            // Trims the name of every datastore item and, for class items, the matrix value set
            // and group. The returned count is the number of items visited, not the number
            // actually changed, and the dirty flag is set even if nothing changed.
            DirtyFlag = true;
            int iCount = 0;

            foreach (BaseItem oItem in _DatastoreHandler.GetItems())
            {
                if (oItem.Name != null)
                {
                    oItem.Name = oItem.Name.Trim();
                }

                if (oItem is ClassItem)
                {
                    ClassItem oClassItem = (ClassItem)oItem;
                    if (oClassItem.MatrixValueSet != null)
                    {
                        oClassItem.MatrixValueSet = oClassItem.MatrixValueSet.Trim();
                    }
                    if (oClassItem.MatrixGroup != null)
                    {
                        oClassItem.MatrixGroup = oClassItem.MatrixGroup.Trim();
                    }
                }

                iCount++;
            }
            return iCount;
        }

        public int CleanDuplicateFormats()
        {
            // Clears a referencing node's value format when it equals the format on the item's
            // declaration node and returns how many were cleared; the dirty flag is set
            // regardless.
            DirtyFlag = true;
            int iCount = 0;

            foreach (BaseClassVariableItem oItem in _DatastoreHandler.GetItems<BaseClassVariableItem>())
            {
                BaseClassVariableNode oSearchNode = (BaseClassVariableNode)oItem.DeclarationNode;
                foreach (BaseClassVariableNode oClassVarNode in oItem.NodesRefHandler.References.Values)
                {
                    // The declaration node itself is skipped through Equals. For variables both
                    // formats must be non-null, so references without a format are left alone;
                    // example: declaration 0.00 and a reference 0.00 clear the reference to null
                    // and count 1, while a reference 0.0 stays.
                    if (oSearchNode.Equals(oClassVarNode) == false && oSearchNode.ValueFormat != null && oClassVarNode.ValueFormat != null)
                    {
                        if ((oSearchNode.ValueFormat ?? "") == (oClassVarNode.ValueFormat ?? ""))
                        {
                            oClassVarNode.ValueFormat = null;
                            iCount++;
                        }
                    }
                }
            }

            foreach (BaseClassFunctionItem oItem in _DatastoreHandler.GetItems<BaseClassFunctionItem>())
            {
                // If items are skipped, as in the variable loop's function counterpart elsewhere
                // in this file.
                if (oItem is IfItem == false)
                {
                    BaseClassFunctionNode oSearchNode = (BaseClassFunctionNode)oItem.DeclarationNode;
                    foreach (BaseClassFunctionNode oClassFuncNode in oItem.NodesRefHandler.References.Values)
                    {
                        // For functions only the declaration's format must be non-null; a
                        // reference with a null format is compared as an empty string, so it
                        // matches only a declaration whose format is empty, and is then set to
                        // null again and counted.
                        if (oSearchNode.Equals(oClassFuncNode) == false && oSearchNode.ValueFormat != null)
                        {
                            if ((oSearchNode.ValueFormat ?? "") == (oClassFuncNode.ValueFormat ?? ""))
                            {
                                oClassFuncNode.ValueFormat = null;
                                iCount++;
                            }
                        }
                    }
                }
            }

            return iCount;
        }
    }
}
