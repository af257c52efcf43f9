/*
 * Holds a container's in-memory state. InitContainer builds an empty datastore, then the document,
 * dialog and class trees over it, and ClearContainer tears these down and rebuilds them. The
 * statistic methods walk the datastore or the class tree and pass items to statistic objects.
 * Permission checks turn each permission into user records through the container's user, usergroup
 * and usergroup-user record lists, then compare Windows logins ignoring case. Several clearing
 * methods reset item data one item at a time and set DirtyFlag. RebaseAll gives every item and
 * node a new key through a RebaseCatalog, and the static AM methods load a container partially to
 * merge or read permissions and efforts.
 */
using System;
using System.Collections.Generic;

using ValbeTo;
using auditDAO.Records;
using AuditData.DatastoreItems;
using AuditData.Permissions;
using NLog;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.Branches;
using AuditData.Handler;
using AuditData.Handler.JumpPoints;
using AuditData.Merge;
using AuditData.Merge.Series;
using AuditHandler.Statistics;
using AEZip;
using AEFramework.BranchMerge;
using TorroBex;
using System.Collections.ObjectModel;
using AuditHandler.ContainerInfo;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {

        #region --- private methods (concrete) ---

        /// <summary>
        /// Puts the container into its empty starting state: a new Datastore, three trees created
        /// against it with no holder, an empty error root group, and null record lists.
        /// ClearContainer calls this after ClearAllADTrees, which has set all handlers to null.
        /// </summary>
        private void InitContainer()
        {
            Logging.TraceEnterMethods();

            // init file
            _CurrentContainerFilename = string.Empty;

            // init preloaded data parts
            _DatastoreHandler = new Datastore();

            // The datastore is assigned first because each tree is created against
            // DatastoreHandler. Creating a tree before that line would attach it to the previous
            // or a null store.
            _DocumentTreeHandler = BaseTree.CreateTree<DocumentTree>(DatastoreHandler, null);

            _DialogTreeHandler = BaseTree.CreateTree<DialogTree>(DatastoreHandler, null);

            _ClasstreeHandler = BaseTree.CreateTree<ClassTree>(DatastoreHandler, null);
            // Root group for compiler jump points, of type ErrorRootGroup, with no parent and
            // empty strings for its two text arguments.
            _CompilerJPTree = new GroupJumpPoint(null, "", "", GroupJumpPoint.GroupTypes.ErrorRootGroup);

            // auditDB

            AssessmentUsergroupRelationRecords = null;
            // A null record list means "not loaded". Lookups such as GetLegitimationGroupRecord
            // and GetUsersByPermission check for null and then find nothing instead of failing.
            AssessmentUserRelationRecords = null;
            UsergroupRecords = null;
            UsergroupUserRecords = null;
            SubjectRecord = null; // z.B. Dropdown / Autovervollständigung links oben im Container-Header.
            TimeEntryRecords = null;
            TemplateRecord = null;
            AssessmentRecord = null;
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        ///  Löschen aller Item- und TreeNode-Instanzen aus der virtuellen Maschine.
        /// </summary>
        private void ClearAllADTrees()
        {
            // Each handler is cleared and then set to null. The null checks let this run when a
            // part was never created or was already cleared. The handlers stay null until
            // InitContainer runs again.
            Logging.TraceEnterMethods();
            // datasources, items, nodes.
            if (_DatastoreHandler != null)
            {
                _DatastoreHandler.ClearDatastore();
                _DatastoreHandler = null;
            }
            // dialogs
            if (_DialogTreeHandler != null)
            {
                _DialogTreeHandler.ClearTree();
                _DialogTreeHandler = null;
            }
            // document
            if (_DocumentTreeHandler != null)
            {
                _DocumentTreeHandler.ClearTree();
                _DocumentTreeHandler = null;
            }
            // class tree
            if (_ClasstreeHandler != null)
            {
                _ClasstreeHandler.ClearTree();
                _ClasstreeHandler = null;
            }
            Logging.TraceLeaveMethods();
        }

        #endregion

        #region --- public methods ---

        /// <summary>
        /// Makes one AddItem call for every item in the datastore, so an empty datastore gives an
        /// empty statistic.
        /// </summary>
        public ContainerStatistic GetContainerStatistic()
        {
            ContainerStatistic loContainerStatistic = null;

            loContainerStatistic = new ContainerStatistic();

            foreach (BaseItem loBaseItem in DatastoreHandler.GetItems())
            {
                loContainerStatistic.AddItem(loBaseItem);                
            }
            return loContainerStatistic;
        }
        /// <summary>
        /// Collects every BaseClassVariableNode below the class tree root, passing the three false
        /// flags and null as shown, and adds each node's Item. This needs _ClasstreeHandler to be
        /// set; after ClearAllADTrees alone it is null.
        /// </summary>
        public VariablesStatistic GetClassVariableStatistic()
        {
            VariablesStatistic loVariablesStatistic = null;
            loVariablesStatistic = new VariablesStatistic();
            List<BaseClassVariableNode> loBaseClassVariableNodes = _ClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false, null);
            if (loBaseClassVariableNodes != null)
            {
                foreach (BaseClassVariableNode loBaseClassVariableNode in loBaseClassVariableNodes)
                {
                    loVariablesStatistic.AddItem(loBaseClassVariableNode.Item);
                }
            }
            return loVariablesStatistic;
        }
        /// <summary>
        /// Unlike the class-tree variants, this reads variable items straight from the datastore.
        /// It counts only those with input activated that also need input when active.
        /// </summary>
        public VariablesStatistic GetDialogVariableStatisticActive()
        {
            VariablesStatistic loVariablesStatistic = null;
            loVariablesStatistic = new VariablesStatistic();
            List<BaseClassVariableItem> loBaseClassVariableItems = DatastoreHandler.GetItems<BaseClassVariableItem>();
            if (loBaseClassVariableItems != null)
            {
                foreach (BaseClassVariableItem loBaseClassVariableItem in loBaseClassVariableItems)
                {
                    if (loBaseClassVariableItem.IsInputActivated && loBaseClassVariableItem.IsInputNeededWhenActive)
                    {
                        loVariablesStatistic.AddItem(loBaseClassVariableItem);
                    }
                }
            }
            return loVariablesStatistic;
        }
        /// <summary>
        /// Walks the class tree like GetClassVariableStatistic, but keeps only variables whose item
        /// appears in the document or in at least one dialog.
        /// </summary>
        public VariablesStatistic GetDialogVariableStatisticAll()
        {
            VariablesStatistic loVariablesStatistic = null;
            loVariablesStatistic = new VariablesStatistic();
            List<BaseClassVariableNode> loBaseClassVariableNodes = _ClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false, null);
            if (loBaseClassVariableNodes != null)
            {
                foreach (BaseClassVariableNode loBaseClassVariableNode in loBaseClassVariableNodes)
                {
                    if (loBaseClassVariableNode.Item.IsInDocument || loBaseClassVariableNode.Item.IsInDialogs)
                    {
                        loVariablesStatistic.AddItem(loBaseClassVariableNode.Item);
                    }
                }
            }
            return loVariablesStatistic;
        }
        /// <summary>
        /// Counts active variables that need input and that psWinUser may edit. The user level is
        /// passed as 0, so the level-2 shortcut in HasPermission never applies here, but
        /// IgnorePermissions still lets every active variable through. Example: a variable with no
        /// permissions is excluded unless IgnorePermissions is set.
        /// </summary>
        public VariablesStatistic GetDialogVariableStatistic_ByPermission(string psWinUser)
        {
            VariablesStatistic loVariablesStatistic = null;
            loVariablesStatistic = new VariablesStatistic();
            List<BaseClassVariableNode> loBaseClassVariableNodes = _ClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false, null);
            if (loBaseClassVariableNodes != null)
            {
                foreach (BaseClassVariableNode loBaseClassVariableNode in loBaseClassVariableNodes)
                {
                    BaseClassVariableItem loBaseClassVariableItem = loBaseClassVariableNode.Item;
                    if (HasPermission(loBaseClassVariableItem.Permissions, psWinUser, 0) && loBaseClassVariableNode.Item.IsInputActivated && loBaseClassVariableNode.Item.IsInputNeededWhenActive)
                    {
                        loVariablesStatistic.AddItem(loBaseClassVariableNode.Item);
                    }
                }
            }
            return loVariablesStatistic;
        }

        /// <summary>
        /// Liefert sobald irgendein Modul der ADHandlers nicht geladen ist!
        /// </summary>
        /// <returns></returns>
        public bool IsPartialContainer()
        { 
            // The single | does not short-circuit, so every availability property is read. The
            // result equals ||: true as soon as any one module is missing.
            if (            !DatastoreAvailable
                        | !DocumentTreeAvailable
                        | !ClassTreeAvailable
                        | !DialogTreeAvailable
                        | !AMRecordsAvailable)
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>
        /// Übernehmen der Rohversion mit Importflag.
        /// </summary>
        /// <param name="poADNodes"></param>
        /// <param name="psImportInfo"></param>
        /// <returns></returns>
        public int SetImportFlagOnAssignedValues(List<BaseNode> poADNodes, string psImportInfo)
        {
            // Returns how many variables were flagged. A branch node flags every assigned variable
            // below it, even one already flagged, and counts it again. A single variable node is
            // flagged only if it is assigned and not yet import-flagged. Any other node type is
            // ignored.
            int liRet = 0;
            DateTime loNowDateTime = DateTime.Now;
            foreach (var loRootADNode in poADNodes)
            {
                BaseBranchNode loRootADBranch = loRootADNode as BaseBranchNode;
                // prefix search leaf card
                if (loRootADBranch != null)
                {
                    // CHILD SEARCH
                    List<BaseClassVariableNode> loChildNodes = loRootADBranch.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false);
                    // A null result from the recursive search means nothing below this branch is
                    // flagged, and the count is unchanged.
                    if (loChildNodes != null)
                    {
                        foreach (BaseClassVariableNode loADClassVariableNode in loChildNodes)
                        {
                            BaseClassVariableItem loCardItem = loADClassVariableNode.Item;
                            if (loCardItem.IsAssigned == true )
                            {
                                // Add Import-Flag
                                loCardItem.IsImportAssigned = true;
                                loCardItem.ImportInfo = psImportInfo;
                                // The import source copies the last value editor's login and
                                // modify time, so it records who set the value and when, not who
                                // ran the import.
                                loCardItem.ImportSourceWinLogin = loCardItem.ValueModifyWinLogin;
                                loCardItem.ImportSourceModifyDate = loCardItem.ValueModifyDateTime;

                                // DirtyFlag is set only when at least one variable is flagged, so
                                // a call that matches nothing leaves the container unmodified.
                                DirtyFlag = true; // Template modified

                                liRet++;
                            }
                        }
                    }
                }
                else
                {
                    // prefix search single card
                    BaseClassVariableNode loADClassVariableNode = loRootADNode as BaseClassVariableNode;
                    if (loADClassVariableNode != null)
                    {
                        // Prüfung der Kartei.
                        BaseClassVariableItem loCardItem = loADClassVariableNode.Item;
                        if (loCardItem.IsAssigned == true && !loCardItem.IsImportAssigned)
                        {
                            // Setze Import-Flag
                            loCardItem.IsImportAssigned = true;
                            loCardItem.ImportInfo = psImportInfo;
                            loCardItem.ImportSourceWinLogin = loCardItem.ValueModifyWinLogin;
                            loCardItem.ImportSourceModifyDate = loCardItem.ValueModifyDateTime;

                            DirtyFlag = true; // Template modified

                            liRet++;
                        }
                    }
                }
            }
            return liRet;
        }

        /// <summary>
        /// Joins the user or group names of the EditVariablePermission entries, each followed by ",
        /// ". Trailing spaces and then trailing commas are trimmed. Example: names A and B build
        /// "A, B, ", then Trim(' ') gives "A, B," and Trim(',') gives "A, B". Other permission
        /// types are skipped.
        /// </summary>
        public string GetAuthorizedUsersByVarText(BaseClassVariableItem poVItem)
        {
            string lsRet = null;

            lsRet = "";

            // A null or empty permission list gives an empty string, not null.
            if (poVItem.Permissions != null && poVItem.Permissions.Count > 0)
            {
                foreach (BasePermission loPermission in poVItem.Permissions)
                {
                    if (loPermission is EditVariablePermission)
                    {
                        lsRet += GetPermissionNameText(loPermission) + ", ";
                    }
                }
                lsRet = lsRet.Trim(' ').Trim(',');
            }
            else
            {
                lsRet = "";
            }
            return lsRet;
        }
        /// <summary>
        /// For a user permission, this gives at most one record: the matching user. For a group
        /// permission, it gives one record per usergroup-user row that names the group. Any other
        /// legitimation type throws, and that exception reaches HasPermission callers.
        /// </summary>
        public List<UsersRecord> GetUsersByPermission(BasePermission poPermission)
        {
            List<UsersRecord> loRet = null;

            loRet = new List<UsersRecord>();

            if (poPermission.LegitimationType == LegitimationTypes.ByUser)
            {
                UsersRecord loUsersRecord = GetLegitimationUserRecord(poPermission.LegitimatedID);
                if (loUsersRecord != null)
                {
                    loRet.Add(loUsersRecord);
                }
            }
            else if (poPermission.LegitimationType == LegitimationTypes.ByUsergroup)
            {
                UsergroupsRecord loUsersgroupRecord = GetLegitimationGroupRecord(poPermission.LegitimatedID);
                if (_UsergroupUserRecords != null)
                {
                    foreach (UsergroupUserRecord loUsergroupUser in _UsergroupUserRecords)
                    {
                        // Rows are matched on the permission's LegitimatedID directly. Users
                        // absent from the user records are skipped, and two rows for the same user
                        // and group add that user twice.
                        if (loUsergroupUser.idUsergroup.Equals(poPermission.LegitimatedID) == true)
                        {
                            UsersRecord loUsersRecord = GetLegitimationUserRecord(loUsergroupUser.idUser);
                            if (loUsersRecord != null)
                            {
                                loRet.Add(loUsersRecord);
                            }
                        }
                    }
                }
            }
            else
            {
                throw new Exception("Unbekannter Legitimierungstyp!");
            }
            return loRet;

        }
        /// <summary>
        /// The user's or the group's name from the record lists; "" when the record is not there.
        /// </summary>
        private string GetPermissionNameText(BasePermission poPermission)
        {
            if (poPermission.LegitimationType == LegitimationTypes.ByUser)
            {
                UsersRecord loUsersRecord = GetLegitimationUserRecord(poPermission.LegitimatedID);
                if (loUsersRecord != null) return loUsersRecord.Name;
            }
            else if (poPermission.LegitimationType == LegitimationTypes.ByUsergroup)
            {
                UsergroupsRecord loUsergroupsRecord = GetLegitimationGroupRecord(poPermission.LegitimatedID);
                if (loUsergroupsRecord != null) return loUsergroupsRecord.Name;
            }
            return "";
        }
        /// <summary>
        /// Linear scan; the first record with a matching ID wins, and a null list or no match gives
        /// null.
        /// </summary>
        private UsersRecord GetLegitimationUserRecord(Guid pgUserID)
        {
            if (_UserRecords != null)
            {
                foreach (UsersRecord loUsersRecord in _UserRecords)
                {
                    if (loUsersRecord.ID.Equals(pgUserID)) return loUsersRecord;
                }
            }
            return null;
        }
        /// <summary>
        /// Same linear scan as GetLegitimationUserRecord, over the usergroup records.
        /// </summary>
        private UsergroupsRecord GetLegitimationGroupRecord(Guid pgUsergroupID)
        {
            if (_UsergroupRecords != null)
            {
                foreach (UsergroupsRecord loUsergroupsRecord in _UsergroupRecords)
                {
                    if (loUsergroupsRecord.ID.Equals(pgUsergroupID)) return loUsergroupsRecord;
                }
            }
            return null;
        }
        /// <summary>
        /// Compiles and refreshes the installable state first, then writes the given editor and
        /// structure versions into _MetaData. CreateContainer calls this with the check turned off.
        /// </summary>
        public void RefreshMetaData(string pdEditorVersion, double pdContainerStructurVersion, bool pbCheckInstallableState)
        {
            Logging.TraceEnterMethods();
            moLogger.Info("Journaldaten werden erzeugt...");
            CompileAndRefreshInstallableState(pbCheckInstallableState);

            _MetaData.EditorVersion = pdEditorVersion;
            _MetaData.StructureVersion = pdContainerStructurVersion;
        }

        /// <summary>
        /// Static, so it needs no loaded container. If the zip has no metadata entry, this returns
        /// null. Otherwise it deserializes the entry's XML text into a ContainerMetaData.
        /// </summary>
        public static ContainerMetaData ExtractMetaData(BaseZipFile poZip)
        {
            ContainerMetaData loMetaData = null;

            loMetaData = null;
            if (ContainerStructure.SpecialEntryExists(poZip, ContainerStructure.SpecialEntries.AE_MetaData))
            {
                loMetaData = (AuditHandler.ContainerInfo.ContainerMetaData)
                                XMLFunctions.StringToObject(
                                    ContainerStructure.ExtractSpecialEntryString(poZip, ContainerStructure.SpecialEntries.AE_MetaData)
                                    , typeof(ContainerMetaData));
            }
            return loMetaData;
        }
        /// <summary>
        /// Starts from the login itself, or "" for null or empty input. That default is replaced by
        /// the record's Name when a login matches after both sides are upper-cased. Example: "abc"
        /// matches a record with WinLogin "ABC" and returns its Name; with no match, "abc" is
        /// returned unchanged.
        /// </summary>
        public string GetUsernameByWinLogin(string psWinLogin)
        {
            string lsRet = null;

            if (psWinLogin == null || psWinLogin == "")
            {
                lsRet = "";
            }
            else
            {
                lsRet = psWinLogin;
            }

            if (UserRecords != null)
            {
                foreach (UsersRecord loUsersRecord in UserRecords)
                {
                    if (psWinLogin != null && loUsersRecord.WinLogin != null && loUsersRecord.WinLogin.ToUpper().Equals(psWinLogin.ToUpper()) )
                    {
                        lsRet = loUsersRecord.Name;
                        break;
                    }
                }
            }

            return lsRet;
        }
        /// <summary>
        /// Checks in this order: IgnorePermissions grants everything, then user level 2 or more
        /// grants everything, then any single permission naming the user grants. Example: level 2
        /// with an empty list gives true; level 1 with a null or empty list gives false.
        /// </summary>
        public bool HasPermission(List<BasePermission> poPermissions, string psWinLogin, int piUserLevel)
        {
            if (IgnorePermissions)
            {
                return true;
            }
            else
            {
                bool lbRet = false;

                lbRet = false;

                // Nationale System-Admins dürfen alles
                if (piUserLevel >= 2)
                {
                    return true;
                }
                if (poPermissions != null)
                {
                    // Stops at the first granting permission. An unknown legitimation type throws
                    // from GetUsersByPermission before later entries are checked.
                    foreach (BasePermission loPermission in poPermissions)
                    {
                        if (HasPermission(loPermission, psWinLogin, piUserLevel) == true)
                        {
                            return true; // abort!
                        }
                    }
                }
                return lbRet;
            }
        }
        /// <summary>
        /// One permission grants when it names the user with this Windows login, or a group the
        /// user belongs to. Logins are compared ignoring case, as in GetUsernameByWinLogin. The
        /// user level is judged by the list overload.
        /// </summary>
        public bool HasPermission(BasePermission poPermission, string psWinLogin, int piUserLevel)
        {
            // Group permissions expand to their member users here, so group membership is decided
            // by the usergroup-user records loaded in the container.
            foreach (UsersRecord loUsersRecord in GetUsersByPermission(poPermission))
            {
                if (psWinLogin != null && loUsersRecord.WinLogin != null && loUsersRecord.WinLogin.ToUpper().Equals(psWinLogin.ToUpper()))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// A new, empty catalog means every key met during RebaseAll gets a new replacement key,
        /// which gives the whole container new identities.
        /// </summary>
        public void RebaseAsCopySource()
        {
            RebaseCatalog loCatalog = new RebaseCatalog();

            RebaseAll(loCatalog);
        }
        /// <summary>
        /// Optionally clears user data with pbInitForFirstUse set, which resets dates and logins.
        /// It always clears every variable's permissions and drops all record lists except
        /// TemplateRecord. When pbRemoveUserData is true, a blank psWinUser throws from
        /// ClearAllUserData before anything changes.
        /// </summary>
        public void CleanForTemplate(string psWinUser
                                    , bool pbRemoveUserData)
        {
            if (pbRemoveUserData)
            {
                ClearAllUserData(psWinUser, true, false);
            }
            ClearAllPermissions();

            AssessmentRecord = null;
            SubjectRecord = null;
            UserRecords = null;
            UsergroupRecords = null;
            UsergroupUserRecords = null;
            AssessmentUserRelationRecords = null;
            AssessmentUsergroupRelationRecords = null;
            TimeEntryRecords = null;

        }

        #region --- rebase ---
        /// <summary>
        /// Replaces the node's key and looks up its item by the item's replacement key in the new
        /// datastore. That key already exists because RebaseAll processes items first. It then
        /// points the parent reference at poParentNode, which was rebased one level up since the
        /// walk goes top-down. A missing item throws.
        /// </summary>
        private void RebaseNodesRec(RebaseCatalog poCatalog, BaseNode poCurrentNode, BaseBranchNode poParentNode, bool inParamTree)
        {
            // Line:UNIQUEID (OK)
            poCurrentNode.Key = poCatalog.GetOrCreateReplaceKey(poCurrentNode.Key);
            // Check:
            Guid loNewKeyFromCatalog = poCatalog.GetReplaceKey(poCurrentNode.ItemRefHandler.Reference.Key);
            // This must run after RebaseAll has swapped in the rebased datastore, otherwise the
            // lookup searches the old store.
            BaseItem loItem = DatastoreHandler.GetItemByKey(loNewKeyFromCatalog);
            if (loItem == null)
            {
                throw new Exception("Item fehlt im neuen DS!");
            }
            // Line: REFERENCEKEY and Object by Key:
            poCurrentNode.ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>
                (
                    loNewKeyFromCatalog, loItem);
            // The parent reference, parameter trees and children are rebased only when the item
            // reference key is not Guid.Empty.
            if (poCurrentNode.ItemRefHandler.Reference.Key != Guid.Empty)
            {
                // Line: IParentNodeRefHandler:                
                // 1. Node Key-Reference
                // 2. Node Branch Object Reference
                // Check parent was updated before (or NULL!)

                if (poCurrentNode.ParentNodeRefHandler != null)
                {
                    // parent node ref may be empty if it is the root-node!
                    poCurrentNode.ParentNodeRefHandler.Reference = new KeyValuePair<Guid, BaseBranchNode>(poCatalog.GetReplaceKey(poCurrentNode.ParentNodeKey), poParentNode);
                }

                // DeclarationNode and Params

                if (poCurrentNode is IfNode)
                {
                    // The cast assumes an IfNode's item is an IfItem; any other item type would
                    // throw InvalidCastException here.
                    IfItem loIfItem = (IfItem)loItem;
                    if (loIfItem.ParameterTreeHandler != null)
                    {
                        BaseItem loItemParamRoot = DatastoreHandler.GetItemByKey(
                            poCatalog.GetReplaceKey(loIfItem.ParameterTreeHandler.TreeHolder.Key));
                        // The parameter tree's holder is switched to the rebased item before its
                        // nodes are walked. The parameter root is passed a null parent.
                        loIfItem.ParameterTreeHandler.SetTreeHolder(loItemParamRoot);

                        RebaseNodesRec(poCatalog, loIfItem.ParameterTreeHandler.RootNode, null, true);
                    }
                }
                else if (poCurrentNode is BaseClassFunctionNode)
                {
                    // callback:
                    BaseClassFunctionItem loClassFunctionItem = (BaseClassFunctionItem)loItem;
                    if (loClassFunctionItem.ParameterTreeHandler != null)
                    {
                        BaseItem loItemParamRoot = DatastoreHandler.GetItemByKey(
                            poCatalog.GetReplaceKey(loClassFunctionItem.ParameterTreeHandler.TreeHolder.Key));
                        loClassFunctionItem.ParameterTreeHandler.SetTreeHolder(loItemParamRoot);
                        RebaseNodesRec(poCatalog, loClassFunctionItem.ParameterTreeHandler.RootNode, null, true);
                    }
                }

                // Children get this branch as their parent object, so their parent references
                // point to the already rebased branch.
                BaseBranchNode loBranchNode = poCurrentNode as BaseBranchNode;
                if (loBranchNode != null)
                {
                    // Line: Collection
                    foreach (BaseNode loChildNode in ((BaseBranchNode)poCurrentNode).Nodes)
                    {
                        RebaseNodesRec(poCatalog, loChildNode, loBranchNode, inParamTree);
                    }
                }
            }
        }

        /// <summary>
        /// Rebases items first: each item key, declaration node key and node-reference key gets its
        /// replacement key in the catalog. The same item objects are then added to a new datastore,
        /// which replaces the current one, and finally the three trees are walked. This order
        /// matters because RebaseNodesRec uses GetReplaceKey, which relies on those entries already
        /// existing.
        /// </summary>
        private void RebaseAll(RebaseCatalog poCatalog)
        {
            // Trees will be recrated with new references from datastore (see Nodes.DatastoreHandler)
            Datastore loRebasedDatastore = new Datastore();

            foreach (BaseItem loBaseItem in DatastoreHandler.GetItems())
            {
                // set new guid to xml element
                loBaseItem.Key = poCatalog.GetOrCreateReplaceKey(loBaseItem.Key);
                loBaseItem.DeclarationNodeKey = poCatalog.GetOrCreateReplaceKey(loBaseItem.DeclarationNodeKey);

                // nodes anpassen:
                SerializableDictionary<Guid, BaseNode> loRebasedRefCollection = new SerializableDictionary<Guid, BaseNode>();
                foreach (KeyValuePair<Guid, BaseNode> loNodeRefPair in loBaseItem.NodesRefHandler.References)
                {
                    // Only the dictionary keys change. Each node object in the references is kept
                    // as is, and its own Key is replaced later by RebaseNodesRec.
                    loRebasedRefCollection.Add(poCatalog.GetOrCreateReplaceKey(loNodeRefPair.Key), loNodeRefPair.Value);
                }
                loBaseItem.NodesRefHandler.References = loRebasedRefCollection;

                // update
                loRebasedDatastore.AddItem(loBaseItem);
            }
            // Marks the rebased datastore as a copy source before it replaces the current one.
            loRebasedDatastore.IsCopySource = true;
            // Set new Datastore
            // , will overwrite all trees later
            _DatastoreHandler = loRebasedDatastore;

            // Each tree is walked with a null parent for its root, after the datastore swap above.
            RebaseNodesRec(poCatalog, ClasstreeHandler.RootNode, null, true);
            RebaseNodesRec(poCatalog, DocumentTreeHandler.RootNode, null, true);
            RebaseNodesRec(poCatalog, DialogTreeHandler.RootNode, null, true);
        }

        #endregion
        /// <summary>
        /// Resets the container, marks it as a template and fills a new TemplateRecord with
        /// defaults: version 1.0, creation time now and an empty name and identity. It then sets
        /// the binding fields and refreshes metadata at the latest structure version without the
        /// installable check.
        /// </summary>
        public void CreateContainer(string psCurrentEditorVersion)
        {
            Logging.TraceEnterMethods();
            moLogger.Info("Neuer Container wird erstellt...");

            // (1) Init members
            ClearContainer();

            IsTemplate = true;
            TemplateRecord = new TemplatesRecord();
            TemplateRecord.Description = "Prüfungsvorlage ";
            TemplateRecord.Name = "";
            TemplateRecord.Identity = "";
            TemplateRecord.Version = 1.0;
            TemplateRecord.CreateDate = DateTime.Now;

            // Both licenses are asked for their "Company" binding with "" as the default, and
            // Convert.ToString turns the result into a string.
            string lsVendorBrandingName = Convert.ToString(TorroBex.Handler.BrandingLicense.GetBinding("Company", ""));

            string lsVendorLicenseName = Convert.ToString(TorroBex.Handler.ApplicationLicense.GetBinding("Company", ""));

            // When the names are equal, the vendor gets that name and the customer stays empty.
            // Otherwise both vendor and customer take the license name. Example: branding "A" and
            // license "B" give vendor "B" and customer "B".
            if (lsVendorBrandingName.Equals(lsVendorLicenseName))
            {
                TemplateRecord.BindingVendor = lsVendorBrandingName;
                TemplateRecord.BindingCustomer = "";
                TemplateRecord.BindingTemplate = "templates";
            }
            else
            {
                TemplateRecord.BindingVendor = lsVendorLicenseName;
                TemplateRecord.BindingCustomer = lsVendorLicenseName;
                TemplateRecord.BindingTemplate = "templates";
            }

            TemplateRecord.ID = Guid.Empty; // for DB saving .../export to USB/

            // (3) Metadaten
            RefreshMetaData(psCurrentEditorVersion, StructureVersionConverter.LatestVersion, false);
            MetaData.VendorPublicKey = "";
            MetaData.UIControlVersion = 2;
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Rejects a null or whitespace-only user. It removes adaption flags from every item that
        /// has them, then stamps every item. For first use, the stamp is a default date and an
        /// empty login; otherwise it is the current time and the user. DirtyFlag is set even when
        /// the datastore is empty.
        /// </summary>
        public void ClearAllAdaptionFlags(string psWinUser, bool pbInitForFirstUse)
        {
            Logging.TraceEnterMethods();
            if (psWinUser == null || string.IsNullOrEmpty(psWinUser.Trim()))
            {
                throw new Exception("Username darf nicht leer sein!");
            }

            // One timestamp is taken before the loop, so every item gets the same modify time.
            DateTime loModifyDateTime = DateTime.Now;
            DirtyFlag = true;
            foreach (BaseItem loItem in _DatastoreHandler.GetItems())
            {
                if (loItem.HasAdaptionFlags())
                {
                    loItem.AdaptionFlags = null;
                }
                if (pbInitForFirstUse == true)
                {
                    //BugBash: Datum entfernen, Clear nicht aufrufen.
                    loItem.AdaptionFlagsModifyDateTime = new DateTime();
                    loItem.AdaptionFlagsModifyWinLogin = "";
                }
                else
                {
                    //BugBash: ist neuer Wert, also Datum updaten.
                    loItem.AdaptionFlagsModifyDateTime = loModifyDateTime;
                    loItem.AdaptionFlagsModifyWinLogin = psWinUser;
                }
            }
            Logging.TraceLeaveMethods();
        }
        /// <summary>
        /// Gathers all adaption paragraph nodes of the document tree first, then deletes each
        /// node's item from the datastore and removes the node from its parent. Collecting the
        /// nodes before the loop keeps the tree from changing during the search. DirtyFlag is not
        /// touched here.
        /// </summary>
        public void RemoveAllAdaptions()
        {
            Logging.TraceEnterMethods();
            List<AdaptionParagraphNode> loAdaptionParagraphNodes = DocumentTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<AdaptionParagraphNode>(false, false, false);
            if (loAdaptionParagraphNodes != null && loAdaptionParagraphNodes.Count > 0)
            {
                // remove children
                foreach (AdaptionParagraphNode loAdaptionNode in loAdaptionParagraphNodes)
                {
                    DatastoreHandler.RemoveItemByKey(loAdaptionNode.ItemKey);
                    loAdaptionNode.ParentNode.RemoveFromNodesCollection(loAdaptionNode.Key);
                }
            }
            Logging.TraceLeaveMethods();
        }
        /// <summary>
        /// Same pattern as ClearAllAdaptionFlags. External references are cleared only on items
        /// that report having some, and the stamp is reset for first use or set to now and the
        /// user.
        /// </summary>
        public void ClearAllExternalReferences(string psWinUser, bool pbInitForFirstUse)
        {
            Logging.TraceEnterMethods();
            if (psWinUser == null || string.IsNullOrEmpty(psWinUser.Trim()))
            {
                throw new Exception("Username darf nicht leer sein!");
            }

            DateTime loModifyDateTime = DateTime.Now;
            DirtyFlag = true;
            foreach (BaseItem loItem in _DatastoreHandler.GetItems())
            {
                if (loItem.HasExternalReferences())
                {
                    // Bugfix: leere List<> in Datastore, doppelter Leer-Eintrag in XML.
                    loItem.ClearExternalReferences();
                }
                if (pbInitForFirstUse == true)
                {
                    //BugBash: Datum entfernen, Clear nicht aufrufen.
                    loItem.ExternalReferencesModifyDateTime = new DateTime();
                    loItem.ExternalReferencesModifyWinLogin = "";
                }
                else
                {
                    //BugBash: ist neuer Wert, also Datum updaten.
                    loItem.ExternalReferencesModifyDateTime = loModifyDateTime;
                    loItem.ExternalReferencesModifyWinLogin = psWinUser;
                }
            }
            Logging.TraceLeaveMethods();
        }
        /// <summary>
        /// Sets every item's Note to null without any check, then stamps the note modify fields as
        /// the other clear methods do.
        /// </summary>
        public void ClearAllNotes(string psWinUser, bool pbInitForFirstUse)
        {
            Logging.TraceEnterMethods();
            if (psWinUser == null || string.IsNullOrEmpty(psWinUser.Trim()))
            {
                throw new Exception("Username darf nicht leer sein!");
            }

            DateTime loModifyDateTime = DateTime.Now;

            DirtyFlag = true;
            foreach (BaseItem loItem in _DatastoreHandler.GetItems())
            {
                loItem.Note = null;
                if (pbInitForFirstUse == true)
                {
                    loItem.NoteModifyDateTime = DateTime.MinValue;
                    loItem.NoteModifyWinLogin = "";
                }
                else
                {
                    loItem.NoteModifyDateTime = loModifyDateTime;
                    loItem.NoteModifyWinLogin = psWinUser;
                }
            }
            Logging.TraceLeaveMethods();
        }
        /// <summary>
        /// After its own user check, this clears values, notes, external references and adaption
        /// flags, then removes adaption paragraphs. Each called method checks the user again.
        /// pbKeepRepetitionAnswers is only passed on to ClearAllValues.
        /// </summary>
        public void ClearAllUserData(string psWinUser, bool pbInitForFirstUse, bool pbKeepRepetitionAnswers)
        {
            Logging.TraceEnterMethods();
            if (psWinUser == null || string.IsNullOrEmpty(psWinUser.Trim()))
            {
                throw new Exception("Username darf nicht leer sein!");
            }

            DateTime loModifyDateTime = DateTime.Now;
            ClearAllValues(psWinUser, pbInitForFirstUse, pbKeepRepetitionAnswers);
            ClearAllNotes(psWinUser, pbInitForFirstUse);
            ClearAllExternalReferences(psWinUser, pbInitForFirstUse);
            ClearAllAdaptionFlags(psWinUser, pbInitForFirstUse);
            RemoveAllAdaptions();
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Works like SetImportFlagOnAssignedValues on the same node shapes. It returns how many
        /// variables had a non-null permission list cleared, and already empty lists count too.
        /// </summary>
        public int ClearPermissions(List<BaseNode> poADNodes)
        {
            int liRet = 0;
            DateTime loNowDateTime = DateTime.Now;
            foreach (var loRootADNode in poADNodes)
            {
                BaseBranchNode loRootADBranch = loRootADNode as BaseBranchNode;
                // prefix search leaf card
                if (loRootADBranch != null)
                {
                    List<BaseClassVariableNode> loChildNodes = loRootADBranch.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false);
                    if (loChildNodes != null)
                    {
                        foreach (BaseClassVariableNode loADClassVariableNode in loChildNodes)
                        {
                            BaseClassVariableItem loCardItem = loADClassVariableNode.Item;
                            if (loCardItem.Permissions != null)
                            {
                                loCardItem.Permissions.Clear();
                                liRet++;
                            }
                        }
                    }
                }
                else
                {
                    // prefix search single card
                    BaseClassVariableNode loADClassVariableNode = loRootADNode as BaseClassVariableNode;
                    if (loADClassVariableNode != null)
                    {
                        // Prüfung der Kartei.
                        BaseClassVariableItem loCardItem = loADClassVariableNode.Item;
                        if (loCardItem.Permissions != null)
                        {
                            loCardItem.Permissions.Clear();
                            liRet++;
                        }
                    }
                }
            }
            return liRet;
        }
        /// <summary>
        /// Covers every variable item in the datastore instead of chosen nodes. Items with a null
        /// permission list are skipped, and no count is returned.
        /// </summary>
        public void ClearAllPermissions()
        {
            Logging.TraceEnterMethods();
            foreach (var item in _DatastoreHandler.GetItems())
            {
                if (item is BaseClassVariableItem)
                {
                    BaseClassVariableItem loBaseClassVariableItem = (BaseClassVariableItem)item;
                    if (loBaseClassVariableItem.Permissions != null)
                    {
                        loBaseClassVariableItem.Permissions.Clear();
                    }
                }
            }

            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// The trees must be cleared before InitContainer replaces the handlers, so the old items
        /// and nodes are released by ClearAllADTrees rather than just dropped.
        /// </summary>
        public void ClearContainer()
        {
            Logging.TraceEnterMethods();

            ClearAllADTrees();


            InitContainer();

            Logging.TraceLeaveMethods();
        }
        /// <summary>
        /// Loads the file into a temporary container with the flags shown and attaches the given
        /// assessment. It merges permissions with option 0, then efforts with option 3, and saves
        /// back to the same file. The merge results reach the caller through the ref parameters,
        /// and the using block disposes the container.
        /// </summary>
        public static void AMSetPermissionsAndEffortsToFile(string psFilename
                                                            , string psWinUser
                                                            , AssessmentsRecord poAssessmentRecord
                                                            , PermissionsSeries poPermissionSeries
                                                            , PredictedEffortSeries poPredictedEffortsSeries
                                                            , ref MergeResult roPermissionMergeResult
                                                            , ref MergeResult roEffortMergeResult)
        {

            using (Container loContainer = new Container())
            {
                moLogger.Info("Container '" + psFilename + "' reduziert laden...");
                loContainer.LoadContainerPartial(
                    false
                    , psFilename
                    , true
                    , null
                    , true
                    , false
                    , true
                    , false
                    , true);

                // Set assessment stored in Filesystems-Folder
                loContainer.AssessmentRecord = poAssessmentRecord;

                // 1. Berechtigungen
                //    - nur Varname, 
                //    - von-user, 
                //    - von-time, 
                //    - alle user/gruppen bleiben.
                moLogger.Info("Permissions setzen...");
                roPermissionMergeResult = poPermissionSeries.Merge(
                        loContainer.ClasstreeHandler
                        , psWinUser
                        , 0 // kein Force notwendig,löscht noch nicht anwesende Daten.
                        );

                // The initial 0 is overwritten: 2 OR 1 gives 3, which is passed as the effort
                // merge options.
                int liMergeVariableOptions = 0;
                liMergeVariableOptions = 2;
                liMergeVariableOptions |= 1;

                // 2. Aufwände
                //    - sys-var name
                //    - vorher: incr. var-name
                //    - jetzt: final-var-name
                moLogger.Info("Efforts setzen...");
                roEffortMergeResult = poPredictedEffortsSeries.Merge(
                        loContainer.ClasstreeHandler
                        , psWinUser
                        , liMergeVariableOptions
                        );

                // 5. Container speichern:
                //    - Frequenztool-Dateiname
                //    - reconnect assessment record (container-filepath-brief/lang update)
                moLogger.Info("Speichern nach '" + psFilename + "'");
                // Writes to the file name the container was loaded from; the arguments are passed
                // as shown.
                loContainer.SaveContainer(
                                false
                                , null
                                , true // only single item/containers
                                , true
                                , false);


            } //using(Container loContainer)
            
        }
        /// <summary>
        /// Loads the file partially, with the last load flag false where
        /// AMSetPermissionsAndEffortsToFile passes true. It fills both series from the loaded
        /// TemplateRecord and class tree, and nothing is saved.
        /// </summary>
        public static void AMGetPermissonsAndEffortsFromFile(string psFilename
                                                            , ref PermissionsSeries roPermissionSet
                                                            , PredictedEffortSeries roPredictedEffortSet)
        {

            using (Container loContainer = new Container())
            {

                moLogger.Info("Container '" + psFilename + "' reduziert laden...");
                loContainer.LoadContainerPartial(
                            false
                          , psFilename
                          , true
                          , null
                          , true
                          , false
                          , true
                          , false
                          , false);

                // 1. Berechtigungen
                //    - nur Varname, 
                //    - von-user, 
                //    - von-time, 
                moLogger.Info("Permission-Datenset füllen...");
                // TemplateRecord comes from the loaded file, not from any container the caller
                // holds.
                roPermissionSet.FillAll(loContainer.TemplateRecord, loContainer.ClasstreeHandler);

                // 2. Effort
                moLogger.Info("Effort-Datenset füllen...");
                roPredictedEffortSet.FillAll(loContainer.TemplateRecord, loContainer.ClasstreeHandler);
            } //using(Container loContainer)

        }

        #endregion
    }

}
