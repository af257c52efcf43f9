/*
 * Merges, copies and verifies data between two open audit containers inside the partial Container
 * class. SyncDataFrom merges a source container into this one by comparing modification timestamps
 * field by field. It stores the outcome as MetaData.LastSyncResult, whose entries
 * RelinkLastSyncResultToDatastore can later repoint to this container's items by key.
 * TransferDataFrom instead copies records, adaption paragraph nodes and item contents from another
 * container without any timestamp comparison, then refreshes the assessment statistics. The
 * signing methods treat a container as signed when it holds a vendor public key, and verify the
 * template binding and each function text signature, sending legacy keys to a separate check. Sync
 * and transfer both require this container and the source to be open, and throw otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AuditData.Handler;
using AuditData.Serializer;
using lanneTec;
using auditDAO.Records;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditHandler.Results;
using SignedStoreHandler;
using dorlaVik;
using AuditHandler.Statistics;
using AEZip;
using NLog;


namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        #region Internal Methards


        #region Synchronize

        /// <summary>
        /// Does the actual merge for SyncDataFrom. Adaptions are merged first, then time entries if
        /// requested, then each source item is matched by key in this container. For each item,
        /// four aspects are compared separately: value, external references, note and adaption
        /// flags. An aspect is taken only when its source timestamp is set (greater than
        /// DateTime.MinValue) and strictly newer than the target's. Every decision is recorded in
        /// one of the poResult lists.
        /// </summary>
        private void SyncAll(Container poSourceContainer, bool pbIgnoreRights, bool pbSyncTimeEntries, AuditHandler.Results.SyncResult poResult, string poCurrentWinUser)
        {
            moLogger.Info("Merge der Daten von '{0}' in den Container '{1}' wird durchgeführt",
                poSourceContainer.CurrentContainerFilename,
                this.CurrentContainerFilename);

            // Adaption paragraphs are handled by SyncAdaptions here, which is why the item loop
            // below skips AdaptionParagraphItem instances.
            SyncAdaptions(poSourceContainer, poResult);

            if (pbSyncTimeEntries == true)
            {
                SyncTimeEntries(poSourceContainer, poResult, poCurrentWinUser);
            }

            foreach (BaseItem loItem in poSourceContainer.DatastoreHandler.GetItems())
            {
                if (loItem is AdaptionParagraphItem == false)
                {
                    // Matching is by key only; a null result means the item is absent from this
                    // container and leads to the warning at the end of the loop.
                    BaseItem loDL = this.DatastoreHandler.GetItemByKey(loItem.Key);

                    if (loDL != null)
                    {
                        // Items that share a key but differ in runtime type are passed over
                        // without any result entry.
                        if (loItem.GetType().Equals(loDL.GetType()))
                        {
                            if (loItem is BaseClassVariableItem)
                            {
                                var loSourceItem = (BaseClassVariableItem)loItem;
                                var loTargetItem = (BaseClassVariableItem)loDL;

                                // A source value that was never modified keeps DateTime.MinValue,
                                // so it is neither merged nor reported.
                                if (loSourceItem.ValueModifyDateTime > DateTime.MinValue)
                                {
                                    // Names are compared case-insensitively through ToUpper. A
                                    // name mismatch under the same key yields a warning with empty
                                    // text instead of a merge.
                                    if (loTargetItem.Name.ToUpper().Equals(loSourceItem.Name.ToUpper()))
                                    {
                                        if (loSourceItem != null)
                                        {
                                            // Strictly newer wins. Example: target 10:00 and
                                            // source 10:00 ends up in SkippedValues, while source
                                            // 10:05 is taken if the rights check below passes.
                                            if (loTargetItem.ValueModifyDateTime < loSourceItem.ValueModifyDateTime)
                                            {
                                                // The value is accepted when the source value was
                                                // import-assigned, when rights are ignored, or when
                                                // HasPermission approves the source's modifying
                                                // login against the target's permissions with
                                                // argument 1.
                                                if (loSourceItem.IsImportAssigned | pbIgnoreRights || HasPermission(loTargetItem.Permissions, loSourceItem.ValueModifyWinLogin, 1) == true)
                                                {
                                                    // The assignment is copied together with its import
                                                    // info and modify stamp, so the target carries the
                                                    // source's change time. A repeated sync from the
                                                    // same source then finds the value not newer and
                                                    // skips it.
                                                    loTargetItem.Assignment = loSourceItem.Assignment;
                                                    loTargetItem.IsImportAssigned = loSourceItem.IsImportAssigned;
                                                    loTargetItem.ImportInfo = loSourceItem.ImportInfo;
                                                    loTargetItem.ValueModifyDateTime = loSourceItem.ValueModifyDateTime;
                                                    loTargetItem.ValueModifyWinLogin = loSourceItem.ValueModifyWinLogin;

                                                    poResult.SyncValues.Add(new ItemResultInfo(loTargetItem));
                                                }
                                                else
                                                {
                                                    poResult.WarningValues.Add(new ItemResultInfo(loTargetItem, string.Format("Benutzer '{0}' hat keine Berechtigung diesen Wert zu ändern.", loSourceItem.ValueModifyWinLogin)));
                                                }
                                            }
                                            else
                                            {
                                                poResult.SkippedValues.Add(new ItemResultInfo(loTargetItem, "Wert in der Quelle ist nicht neuer"));
                                            }
                                        }
                                    }
                                    else
                                    {
                                        poResult.WarningValues.Add(new ItemResultInfo(loTargetItem, ""));
                                    }
                                }
                            }

                            // External references are gated by CanAddExternalReferences on the
                            // source item, and only a newer source timestamp replaces the target's
                            // references.
                            if (loItem.ExternalReferencesModifyDateTime > DateTime.MinValue)
                            {
                                if (loItem.CanAddExternalReferences() == true)
                                {
                                    if (loDL.ExternalReferencesModifyDateTime < loItem.ExternalReferencesModifyDateTime)
                                    {
                                        loDL.ExternalReferencesModifyDateTime = loItem.ExternalReferencesModifyDateTime;
                                        loDL.ExternalReferencesModifyWinLogin = loItem.ExternalReferencesModifyWinLogin;
                                        loDL.ExternalReferences = loItem.ExternalReferences;

                                        // This entry and the note and flag entries below refer to
                                        // the source item, while value entries refer to the target
                                        // item. RelinkLastSyncResultToDatastore later swaps them
                                        // by key.
                                        poResult.SyncExternalReferences.Add(new ItemResultInfo(loItem));
                                    }
                                    else
                                    {
                                        poResult.SkippedExternalReferences.Add(new ItemResultInfo(loItem, "Externe Referenz der Quelle ist nicht neuer"));
                                    }
                                }
                            }

                            if (loItem.NoteModifyDateTime > DateTime.MinValue)
                            {
                                // Notes are gated by the target item's CanAddNote; if it returns
                                // false, nothing is merged or recorded.
                                if (loDL.CanAddNote() == true)
                                {
                                    if (loDL.NoteModifyDateTime < loItem.NoteModifyDateTime)
                                    {
                                        loDL.NoteModifyDateTime = loItem.NoteModifyDateTime;
                                        loDL.NoteModifyWinLogin = loItem.NoteModifyWinLogin;
                                        loDL.Note = loItem.Note;

                                        poResult.SyncNotes.Add(new ItemResultInfo(loItem));
                                    }
                                    else
                                    {
                                        poResult.SkippedNotes.Add(new ItemResultInfo(loItem, "Notiz in der Quelle ist nicht neuer"));
                                    }
                                }
                            }

                            // Adaption flags have no capability check; only the timestamp
                            // comparison decides.
                            if (loItem.AdaptionFlagsModifyDateTime > DateTime.MinValue)
                            {
                                if (loDL.AdaptionFlagsModifyDateTime < loItem.AdaptionFlagsModifyDateTime)
                                {
                                    loDL.AdaptionFlagsModifyDateTime = loItem.AdaptionFlagsModifyDateTime;
                                    loDL.AdaptionFlagsModifyWinLogin = loItem.AdaptionFlagsModifyWinLogin;
                                    loDL.AdaptionFlags = loItem.AdaptionFlags;

                                    poResult.SyncAdaptionFlags.Add(new ItemResultInfo(loItem));
                                }
                                else
                                {
                                    poResult.SkippedAdaptionFlags.Add(new ItemResultInfo(loItem, "Änderungs-Flags in der Quelle ist nicht neuer"));
                                }
                            }
                        }
                    }
                    else
                    {
                        // Any non-paragraph source item without a counterpart under the same key
                        // is reported as a value warning.
                        poResult.WarningValues.Add(new ItemResultInfo(loItem, "Element im Ziel-Container nicht gefunden."));
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the Item of every entry in the five Sync lists of the stored last sync result
        /// with this container's item that has the same key. Entries whose key is not found keep
        /// their previous reference. Warning and skipped lists are not touched, and the method does
        /// nothing when no last sync result exists.
        /// </summary>
        public void RelinkLastSyncResultToDatastore()
        {
            if (this.MetaData.LastSyncResult != null)
            {
                this.MetaData.LastSyncResult.SyncAdaptionNodes.ForEach(saItem =>
                    {
                        var loItem = this.DatastoreHandler.GetItemByKey(saItem.Item.Key);

                        if (loItem != null)
                        {
                            saItem.Item = loItem;
                        }
                    });

                this.MetaData.LastSyncResult.SyncAdaptionFlags.ForEach(saItem =>
                    {
                        var loItem = this.DatastoreHandler.GetItemByKey(saItem.Item.Key);

                        if (loItem != null)
                        {
                            saItem.Item = loItem;
                        }
                    });

                this.MetaData.LastSyncResult.SyncExternalReferences.ForEach(saItem =>
                    {
                        var loItem = this.DatastoreHandler.GetItemByKey(saItem.Item.Key);

                        if (loItem != null)
                        {
                            saItem.Item = loItem;
                        }
                    });

                this.MetaData.LastSyncResult.SyncNotes.ForEach(saItem =>
                    {
                        var loItem = this.DatastoreHandler.GetItemByKey(saItem.Item.Key);

                        if (loItem != null)
                        {
                            saItem.Item = loItem;
                        }
                    });

                this.MetaData.LastSyncResult.SyncValues.ForEach(saItem =>
                    {
                        var loItem = this.DatastoreHandler.GetItemByKey(saItem.Item.Key);

                        if (loItem != null)
                        {
                            saItem.Item = loItem;
                        }
                    });
            }
        }

        /// <summary>
        /// Builds the result header, checks that both containers are open, merges, and keeps the
        /// result as MetaData.LastSyncResult. The header fields are filled before the open checks,
        /// but the result object is discarded when either check throws.
        /// </summary>
        public AuditHandler.Results.SyncResult SyncDataFrom(Container poContainer, bool pbIgnoreRights, bool pbSyncTimeEntries, string poCurrentWinUser)
        {
            AuditHandler.Results.SyncResult loSyncResult = null;

            loSyncResult = new AuditHandler.Results.SyncResult();

            loSyncResult.JobDate = DateTime.Now;
            loSyncResult.JobSourceFilename = poContainer.CurrentContainerFilename;
            loSyncResult.JobTargetFilename = this._CurrentContainerFilename;
            loSyncResult.SourceTemplateRecord = poContainer.TemplateRecord;
            loSyncResult.TargetTemplateRecord = this.TemplateRecord;

            if (this.IsContainerOpen() == true)
            {
                if (poContainer.IsContainerOpen() == true)
                {
                    // The dirty flag is set before merging, so the container counts as changed
                    // even if SyncAll fails partway.
                    this.DirtyFlag = true;

                    SyncAll(poContainer, pbIgnoreRights, pbSyncTimeEntries, loSyncResult, poCurrentWinUser);

                    // The stored result and the returned object are the same instance. Clearing
                    // the skipped lists here therefore also empties them in what the caller
                    // receives.
                    this.MetaData.LastSyncResult = loSyncResult;
                    this.MetaData.LastSyncResult.SkippedAdaptionFlags.Clear();
                    this.MetaData.LastSyncResult.SkippedValues.Clear();
                    this.MetaData.LastSyncResult.SkippedAdaptionNodes.Clear();
                    this.MetaData.LastSyncResult.SkippedExternalReferences.Clear();
                    this.MetaData.LastSyncResult.SkippedNotes.Clear();
                    this.MetaData.LastSyncResult.SkippedTimeEntries.Clear();
                }
                else
                {
                    // The target is checked first, so when neither container is open the message
                    // names the target.
                    throw new Exception("Quell-Container nicht geöffnet.");
                }
            }
            else
            {
                throw new Exception("Ziel-Container nicht geöffnet.");
            }

            return loSyncResult;
        }


        #endregion

        #region Transfer

        /// <summary>
        /// Rekursive Funktion um AdaptionParagraph-Nodes aus einem Quell-Container in den Ziel-Container zu übertragen.
        /// </summary>
        /// <param name="poCurrentNode">Aktuell zu operierender Knoten.</param>
        /// <param name="poSourceContainer">Quell-Container für die Transfer Operation.</param>
        private void transferNodesRec(BaseNode poCurrentNode, Container poSourceContainer, DataTransferResult poResult)
        {
            // Walks the source tree depth-first, parents before children. For each adaption
            // paragraph node it makes sure a matching item exists in this container, copies its
            // state, and aligns its parent and position with the source.
            if (poCurrentNode is AdaptionParagraphNode)
            {
                AdaptionParagraphItem loSourceItem = ((AdaptionParagraphNode)poCurrentNode).Item;
                BaseItem loTargetItem = this.DatastoreHandler.GetItemByKey(loSourceItem.Key);

                if (loTargetItem == null || loTargetItem.DeclarationNode.ParentNode.AppendAllowed(typeof(AdaptionParagraphNode)) == false)
                {
                    // Wenn das Item im Ziel noch nicht existiert
                    // oder A der Parent-Nodes des Items im Ziel ein Stamm-Template ist und B laut diesem Stamm-Template das AdaptionParagraph Node nicht mehr hinzugefügt werden darf
                    // dann ist das Item im Ziel-Container neu und muss erstellt werden.

                    if (loSourceItem.DeletedState == false)
                    {
                        loTargetItem = this.DatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem), loSourceItem.Key);

                        loTargetItem.Name = loSourceItem.Name;
                        loTargetItem.Text = loSourceItem.Text;

                        // The new declaration node reuses the source node's key, so later
                        // GetNodeByKey lookups and repeated transfers find it.
                        BaseNode loBranch = new AdaptionParagraphNode()
                        {
                            Key = poCurrentNode.Key
                        };

                        loBranch = loTargetItem.CreateNewDeclarationNodeWith(loBranch);
                        loBranch.ItemRefHandler = new ItemRefHandler();
                        loBranch.ItemRefHandler.Reference = new KeyValuePair<Guid, AuditData.DatastoreItems.BaseItem>(loTargetItem.Key, loTargetItem);

                        // New nodes are first appended to the root; the parent comparison below
                        // then moves them under the source's parent when that parent exists here.
                        this.DocumentTreeHandler.RootNode.AddNode(loBranch);
                    }
                }

                if (loTargetItem != null)
                {
                    // Items vom gleichen Typ?
                    if (loSourceItem.GetType().Equals(loTargetItem.GetType()))
                    {
                        // Modify data, deleted state and adaptions are overwritten
                        // unconditionally; there is no timestamp comparison here.
                        var loAsItem = (AdaptionParagraphItem)loTargetItem;

                        loAsItem.ModifyDate = loSourceItem.ModifyDate;
                        loAsItem.ModifyWinLogin = loSourceItem.ModifyWinLogin;
                        loAsItem.DeletedState = loSourceItem.DeletedState;
                        loAsItem.Adaptions = loSourceItem.Adaptions;

                        Guid loTargetParent = loAsItem.DeclarationNode.ParentNode.Key;

                        // A different parent key means the node must move. The source index is
                        // clamped to the new parent's child count. Example: source index 2 under a
                        // target parent with one child gives index 1, which appends the node at
                        // the end.
                        if (loTargetParent.Equals(loSourceItem.DeclarationNode.ParentNode.Key) == false)
                        {
                            var loTargetNewParent = this.DocumentTreeHandler.GetNodeByKey(loSourceItem.DeclarationNode.ParentNode.Key);

                            // A parent key missing in this tree, or a parent that is not a branch,
                            // sends the node to position 0 of the root.
                            if (loTargetNewParent != null && loTargetNewParent is BaseBranchNode)
                            {
                                int liIndex = loSourceItem.DeclarationNode.ParentNode.Nodes.IndexOf(loSourceItem.DeclarationNode);

                                if (((BaseBranchNode)loTargetNewParent).Nodes.Count < liIndex)
                                    liIndex = ((BaseBranchNode)loTargetNewParent).Nodes.Count;

                                loAsItem.DeclarationNode.MoveNode((BaseBranchNode)loTargetNewParent, liIndex);
                            }
                            else
                            {
                                // Wenn der Ziel-Parent nicht existiert dann auf die Root Node setzen
                                loAsItem.DeclarationNode.MoveNode(this.DocumentTreeHandler.RootNode, 0);
                            }
                        }
                        else
                        {
                            // Wenn der Parent Knoten gleich ist aber der Target-Index nicht mehr korrekt ist dann einfach die Node entfernen und
                            // an die Stelle des Source-Knoten hinzufügen.

                            if (loAsItem.DeclarationNode.ParentNode.Nodes.IndexOf(loAsItem.DeclarationNode) != loSourceItem.DeclarationNode.ParentNode.Nodes.IndexOf(loSourceItem.DeclarationNode))
                            {
                                // The node is removed before the index is clamped, so Count
                                // excludes it. Example: three children, target at 0, source at 2
                                // gives Count 2 after removal, and the node is inserted at index
                                // 2, the end.
                                loAsItem.DeclarationNode.ParentNode.Nodes.Remove(loAsItem.DeclarationNode);

                                int liIndex = loSourceItem.DeclarationNode.ParentNode.Nodes.IndexOf(loSourceItem.DeclarationNode);

                                if (loAsItem.DeclarationNode.ParentNode.Nodes.Count < liIndex)
                                    liIndex = loAsItem.DeclarationNode.ParentNode.Nodes.Count;

                                loAsItem.DeclarationNode.ParentNode.Nodes.Insert(liIndex, loAsItem.DeclarationNode);
                            }
                        }

                        poResult.TransferedAdaptionNodes.Add(new ItemResultInfo(loSourceItem, "Aktualisiert"));
                    }
                    else
                    {
                        poResult.WarningAdaptionNodes.Add(new ItemResultInfo(loSourceItem, "Datentyp in Quelle und Ziel stimmt nicht überein"));
                    }
                }
            }

            // Recursion covers every branch node, whatever its type, so paragraphs nested anywhere
            // in the source tree are reached.
            if (poCurrentNode is BaseBranchNode)
            {
                foreach (var loNode in ((BaseBranchNode)poCurrentNode).Nodes)
                {
                    transferNodesRec(loNode, poSourceContainer, poResult);
                }
            }
        }

        private void TransferAdaptions(Container poSourceContainer, DataTransferResult poResult)
        {
            // Traversal starts at the source container's root; the target tree is only read
            // through key lookups.
            transferNodesRec(poSourceContainer.DocumentTreeHandler.RootNode, poSourceContainer, poResult);
        }

        /// <summary>
        /// Copies everything from the source into this container: records first, then adaption
        /// nodes, then item contents. Because the adaption transfer runs first, paragraph items it
        /// creates are found by key in the loop below and receive notes, references and flags.
        /// Source data overwrites target data without comparing timestamps.
        /// </summary>
        private void TransferContent(Container poSourceContainer, DataTransferResult poResult)
        {
            moLogger.Info("Daten in neue Vorlage kopieren von '{0}' in den Container '{1}' wird durchgeführt",
                poSourceContainer.CurrentContainerFilename,
                this.CurrentContainerFilename);

            transferAMContainerRecordsFrom(poSourceContainer);
            TransferAdaptions(poSourceContainer, poResult);

            foreach (BaseItem loItem in poSourceContainer.DatastoreHandler.GetItems())
            {
                BaseItem loDL = this.DatastoreHandler.GetItemByKey(loItem.Key);

                // When the key is unknown, a class variable is searched for by its class path.
                // This lets variables match across containers whose keys differ.
                if (loDL == null)
                {
                    if (loItem is BaseClassVariableItem)
                    {
                        string lsClassPath = ((ClassTreeRootNode)poSourceContainer._ClasstreeHandler.RootNode).GetClassPath(loItem);

                        BaseBranchNode loBranch = ((ClassTreeRootNode)this._ClasstreeHandler.RootNode).FindBranchNodeByNamePath(this._ClasstreeHandler.RootNode, lsClassPath);

                        if (loBranch != null)
                        {
                            foreach (BaseNode loNode in loBranch.Nodes)
                            {
                                // The first child with the same runtime type and a
                                // case-insensitively equal name is taken as the counterpart.
                                if (loNode.Item.GetType().Equals(loItem.GetType()))
                                {
                                    if (loNode.Item.Name.ToUpper() == loItem.Name.ToUpper())
                                    {
                                        loDL = loNode.Item;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }


                if (loDL != null)
                {
                    if (loItem.GetType().Equals(loDL.GetType()))
                    {
                        // Only class variables carry values. Their assignment, import info and
                        // modify stamp are copied as they are.
                        if (loItem is BaseClassVariableItem)
                        {
                            var loSourceItem = (BaseClassVariableItem)loItem;
                            var loTargetItem = (BaseClassVariableItem)loDL;

                            loTargetItem.Assignment = loSourceItem.Assignment;
                            loTargetItem.IsImportAssigned = loSourceItem.IsImportAssigned;
                            loTargetItem.ImportInfo = loSourceItem.ImportInfo;
                            loTargetItem.ValueModifyDateTime = loSourceItem.ValueModifyDateTime;
                            loTargetItem.ValueModifyWinLogin = loSourceItem.ValueModifyWinLogin;

                            // The result entry is added before permissions and effort hours are
                            // copied. Those fields are also transferred but are not reported
                            // separately.
                            poResult.TransferedValues.Add(new ItemResultInfo(loTargetItem));

                            loTargetItem.Permissions = loSourceItem.Permissions;
                            loTargetItem.PredictedEffortHours = loSourceItem.PredictedEffortHours;
                            loTargetItem.ActualEffortHours = loSourceItem.ActualEffortHours;
                        }

                        // Notes, external references and flags still require a set source
                        // timestamp, and notes and references also require the target's capability
                        // check.
                        if (loItem.NoteModifyDateTime > DateTime.MinValue)
                        {
                            if (loDL.CanAddNote() == true)
                            {
                                loDL.NoteModifyDateTime = loItem.NoteModifyDateTime;
                                loDL.NoteModifyWinLogin = loItem.NoteModifyWinLogin;
                                loDL.Note = loItem.Note;

                                poResult.TransferedNotes.Add(new ItemResultInfo(loDL));
                            }
                        }

                        if (loItem.ExternalReferencesModifyDateTime > DateTime.MinValue)
                        {
                            if (loDL.CanAddExternalReferences() == true)
                            {
                                loDL.ExternalReferencesModifyDateTime = loItem.ExternalReferencesModifyDateTime;
                                loDL.ExternalReferencesModifyWinLogin = loItem.ExternalReferencesModifyWinLogin;
                                loDL.ExternalReferences = loItem.ExternalReferences;

                                poResult.TransferedExternalReferences.Add(new ItemResultInfo(loDL));
                            }
                        }

                        if (loItem.AdaptionFlagsModifyDateTime > DateTime.MinValue)
                        {
                            loDL.AdaptionFlagsModifyDateTime = loItem.AdaptionFlagsModifyDateTime;
                            loDL.AdaptionFlagsModifyWinLogin = loItem.AdaptionFlagsModifyWinLogin;
                            loDL.AdaptionFlags = loItem.AdaptionFlags;

                            poResult.TransferedAdaptionFlags.Add(new ItemResultInfo(loDL));
                        }
                    }
                }
                else
                {
                    // For missing counterparts, a value warning is raised only when the variable
                    // is assigned or has a modifying login. Untouched, unassigned variables are
                    // dropped silently.
                    if (loItem is BaseClassVariableItem && (((BaseClassVariableItem)loItem).IsAssigned == true ||
                        string.IsNullOrEmpty(((BaseClassVariableItem)loItem).ValueModifyWinLogin) == false))
                    {
                        poResult.WarningValues.Add(new ItemResultInfo(loItem, "Element im Ziel-Container nicht gefunden."));
                    }

                    // Notes and adaption flags of a missing item are each reported separately, so
                    // one item can produce up to three warnings.
                    if (loItem.HasNote() == true)
                    {
                        poResult.WarningNotes.Add(new ItemResultInfo(loItem, "Element im Ziel-Container nicht gefunden."));
                    }

                    if (loItem.HasAdaptionFlags() == true)
                    {
                        poResult.WarningAdaptionFlags.Add(new ItemResultInfo(loItem, "Element im Ziel-Container nicht gefunden."));
                    }
                }
            }
        }

        /// <summary>
        /// Replaces this container's user, user-group, membership, assessment, subject and
        /// time-entry records by assigning the source's record properties. It then stamps the
        /// assessment with this container's template identity and takes over the source's binding
        /// customer. It returns true or throws; it never returns false.
        /// </summary>
        private bool transferAMContainerRecordsFrom(Container poContainer)
        {
            bool lbResult = false;

            lbResult = false;

            if (this.IsContainerOpen() == true)
            {
                if (poContainer.IsContainerOpen() == true)
                {
                    this.DirtyFlag = true;

                    this.UsergroupRecords = poContainer.UsergroupRecords;

                    this.UsergroupUserRecords = poContainer.UsergroupUserRecords;

                    this.UserRecords = poContainer.UserRecords;

                    this.AssessmentUserRelationRecords = poContainer.AssessmentUserRelationRecords;

                    this.AssessmentRecord = poContainer.AssessmentRecord;
                    this.SubjectRecord = poContainer.SubjectRecord;

                    this.TimeEntryRecords = poContainer.TimeEntryRecords;

                    // After the assignment above, the assessment record still names the source's
                    // template. These lines point it to this container's template name, version
                    // and ID.
                    if (this.AssessmentRecord != null && this.TemplateRecord != null)
                    {
                        this.AssessmentRecord.TemplateName = this.TemplateRecord.Name;
                        this.AssessmentRecord.TemplateVersion = this.TemplateRecord.Version;
                        this.AssessmentRecord.IdTemplate = this.TemplateRecord.ID;
                    }
                    
                    if (this.TemplateRecord != null && poContainer.TemplateRecord != null)
                    {
                        // Only the binding customer is taken from the source template; the rest of
                        // this container's template record stays as it is.
                        this.TemplateRecord.BindingCustomer = poContainer.TemplateRecord.BindingCustomer;
                    }

                    lbResult = true;
                }
                else
                {
                    throw new Exception("Quell-Container nicht geöffnet.");
                }
            }
            else
            {
                throw new Exception("Ziel-Container nicht geöffnet.");
            }

            return lbResult;
        }

        /// <summary>
        /// Calls BuildAssembly, then copies the active-variable counts from
        /// GetDialogVariableStatisticActive into the assessment record along with the current
        /// template identity. Nothing is updated when there is no assessment record.
        /// </summary>
        public void UpdateAMStatistics()
        {
            this.BuildAssembly();

            if (this.AssessmentRecord != null)
            {
                var loStatActive = this.GetDialogVariableStatisticActive();

                this.AssessmentRecord.ActiveVariablesImportAssigned = loStatActive.ImportAssignedVariables;
                this.AssessmentRecord.ActiveVariablesUserAssigned = loStatActive.UserAssignedVariables;
                this.AssessmentRecord.ActiveVariablesUnassigned = loStatActive.UnassignedVariables;
                this.AssessmentRecord.ActiveVariablesTotal = loStatActive.Items;
                this.AssessmentRecord.ActiveVariablesOptional = loStatActive.OptionalAssignedVariables;

                this.AssessmentRecord.TemplateName = this.TemplateRecord.Name;
                this.AssessmentRecord.TemplateVersion = this.TemplateRecord.Version;
                this.AssessmentRecord.IdTemplate = this.TemplateRecord.ID;
            }
        }

        /// <summary>
        /// Transfer all data from an other container
        /// </summary>
        public DataTransferResult TransferDataFrom(Container poContainer)
        {
            // Fills the result header, checks that both containers are open, copies the content,
            // and refreshes the statistics. Unlike SyncDataFrom, it does not store the result in
            // the metadata.
            DataTransferResult loTransferResult = null;

            loTransferResult = new DataTransferResult();

            loTransferResult.JobDate = DateTime.Now;
            loTransferResult.JobSourceFilename = poContainer._CurrentContainerFilename;
            loTransferResult.JobTargetFilename = this._CurrentContainerFilename;
            loTransferResult.SourceTemplateRecord = poContainer.TemplateRecord;
            loTransferResult.TargetTemplateRecord = this.TemplateRecord;

            if (this.IsContainerOpen() == true)
            {
                if (poContainer.IsContainerOpen() == true)
                {
                    this.DirtyFlag = true;

                    // TransferContent repeats the open checks inside
                    // transferAMContainerRecordsFrom, so both checks pass there once they pass
                    // here.
                    TransferContent(poContainer, loTransferResult);

                    // Statistics are refreshed only after the content is copied, so the counts
                    // reflect the transferred assignments.
                    this.UpdateAMStatistics();
                }
                else
                {
                    throw new Exception("Quell-Container nicht geöffnet.");
                }
            }
            else
            {
                throw new Exception("Ziel-Container nicht geöffnet.");
            }

            return loTransferResult;
        }


        #endregion


        #region Signing and licensing

        /// <summary>
        /// Being signed means only that a non-empty vendor public key is stored. No signature is
        /// checked here.
        /// </summary>
        public bool IsSigned()
        {
            bool lbResult = false;

            lbResult = false;

            if (!string.IsNullOrEmpty(this.MetaData.VendorPublicKey))
                return true;

            return lbResult;
        }


        /// <summary>
        /// Throws for an unsigned container. A legacy key is diverted to the legacy check before
        /// the allow-list test, so legacy keys need not be on that list. Otherwise the template's
        /// binding vendor signature is verified, then each function text signature. The first
        /// failure yields false.
        /// </summary>
        public bool HasValidSignatures()
        {
            bool lbResult = false;

            lbResult = false;

            if (this.IsSigned())
            {
                // Vor jeder Prüfung sicherstellen, dass die Legacy-Daten verfügbar sind
                LegacySignatures.EnsureLoaded();

                // The registry decides from the stored public key alone whether the legacy lists
                // are used instead of VerifyHandler.
                if (ValbeTo.Helper.PublicVendorKeyRegistry.IsLegacyKey(this.MetaData.VendorPublicKey))
                {
                    return HasValidLegacySignatures();
                }

                // Whitelist-Check: Nur bekannte Vendor-Keys sind zulässig.
                if (!ValbeTo.Helper.PublicVendorKeyRegistry.IsAllowedForVerify(this.MetaData.VendorPublicKey))
                    return false;

                var loVerify = new VerifyHandler();

                // Prüfung der Template Signatur
                if (loVerify.VerifySignature(this._TemplateRecord.BindingVendor, this.MetaData.SignatureTemplateVendorBinding, this.MetaData.VendorPublicKey) == false)
                    return false;

                // Prüfung der Funktionen
                List<BaseClassFunctionItem> loFunctions;

                loFunctions = this._DatastoreHandler.GetItems<BaseClassFunctionItem>();

                // The result starts as true, and only a failing function turns it false. A
                // container with no functions is therefore valid on the strength of its template
                // signature alone.
                lbResult = true;

                // Functions are checked in parallel. Break stops later iterations from starting,
                // while ones already running finish; the lbResult test lets them skip their work
                // once a failure is known.
                Parallel.ForEach(loFunctions, (poF, poLoopState) =>
                {
                    if (lbResult == true)
                    {
                        // A blank function signature counts as invalid without calling the
                        // verifier.
                        if (string.IsNullOrEmpty(poF.FunctionTextSignature.Trim()))
                        {
                            lbResult = false;
                            poLoopState.Break();
                        }
                        else if (loVerify.VerifySignature(poF.FunctionText, poF.FunctionTextSignature, this.MetaData.VendorPublicKey) == false)
                        {
                            lbResult = false;
                            poLoopState.Break();
                        }
                    }
                });
            }
            else
            {
                throw new Exception("Container ist nicht signiert!");
            }

            return lbResult;
        }

        /// <summary>
        /// Returns an empty list instead of querying when no datastore handler is set.
        /// </summary>
        public List<BaseClassFunctionItem> GetFunctionItems()
        {
            return _DatastoreHandler == null ? new List<BaseClassFunctionItem>() : _DatastoreHandler.GetItems<BaseClassFunctionItem>();
        }

        /// <summary>
        /// Legacy-Signaturprüfung für Container, die noch mit einem Legacy-Key signiert wurden.
        /// Greift nur auf die geladenen Legacy-Signaturlisten zu.
        /// </summary>
        private bool HasValidLegacySignatures()
        {
            // Without loaded legacy lists, a container signed with a legacy key is always reported
            // invalid.
            if (!LegacySignatures.IsAvailable)
            {
                moLogger.Info("Legacy-Prüfung: Legacy-Signaturlisten nicht geladen, Container mit Legacy-Key ist ungültig.");
                return false;
            }

            var loFunctions = _DatastoreHandler.GetItems<BaseClassFunctionItem>();
            bool lbResult = true;

            // Uses the same parallel pattern as HasValidSignatures: the result starts as true, and
            // the first empty or non-matching signature sets it to false and breaks the loop.
            Parallel.ForEach(loFunctions, (poF, poLoopState) =>
            {
                if (lbResult)
                {
                    // Null, empty and whitespace-only signatures fail immediately.
                    if (string.IsNullOrWhiteSpace(poF.FunctionTextSignature))
                    {
                        lbResult = false;
                        poLoopState.Break();
                        return;
                    }

                    // Each function text and its signature are checked against the legacy lists
                    // for the AEFunctions data block and the container's vendor public key.
                    if (!LegacySignatures.VerifyFunctionSignature(
                            SignedStoreHandler.DataBlockType.AEFunctions,
                            this.MetaData.VendorPublicKey,
                            poF.FunctionText,
                            poF.FunctionTextSignature))
                    {
                        lbResult = false;
                        poLoopState.Break();
                    }
                }
            });

            // The outcome is logged so that legacy checks can be traced apart from the regular
            // verification.
            moLogger.Info("Legacy-Prüfung: Container mit Legacy-Master-Key über die Legacy-Liste geprüft, Ergebnis: " + (lbResult ? "gültig" : "ungültig"));

            return lbResult;
        }

        /// <summary>
        /// Compares the container's stored vendor public key with the key returned by
        /// loVK.GetPublicKey() using string equality. Any difference, including letter case, yields
        /// false.
        /// </summary>
        public bool IsCorrespondingVendorKey(VendorKey loVK)
        {
            bool lbResult = false;

            // Prüfen, dass der Mandanten Key des geöffneten Containers
            // meinem verwendeten Mandanten Key entspricht, hier anhand des Public Keys.
            lbResult = false;

            if (this.MetaData.VendorPublicKey.Equals(loVK.GetPublicKey()))
                return true;


            return lbResult;
        }
        #endregion


        #endregion
    }
}
