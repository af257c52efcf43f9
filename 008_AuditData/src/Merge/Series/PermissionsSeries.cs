using System;
using System.Collections.Generic;
using ExpressionEvaluator;
using NLog;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Merge.Actions;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    /// <summary>
    ///  Eine Serie stellt eine Zusammenfassung von Merge-Verknüpfungen dar, 
    ///  die als erstellte Variable in Auditorium verwendet werden können um die Verknüpfung zwischen
    ///  zwei Strukturen massenweise zu handhaben und eigene Merge-Funktionen zu erstellen.
    ///  
    ///  Eine Serie kann 
    ///    (1) von einer Datenstruktur gefüllt werden und 
    ///    (2) in eine Datenstruktur gemertgt werden.
    /// 
    ///  Die Verknüpfungen einer Serie werden durch Merge-Actions dargestellt, die als Untermenge von der 
    ///  Serie gehandhabt werden.
    ///  
    ///  Gibt es in der Datenstruktur in die gemerged wird weitere, abweichende,
    ///  Elemente, so werden diese rein Informativen Elemente ebenfalls als Actions dargestellt.
    /// </summary>
    public sealed class PermissionsSeries : BaseSeries
    {
        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Wurzel-Verzeichnis-Name des Klassenbaumes aus dem dieser Datensatz genommen wurde.
        /// Root-Directory-Names of Classtree from which this set was taken
        /// </summary>
        public string DatasetRootPoint;

        /// <summary>
        /// Quellpfad aus dem dieser Datensatz genommen wurde ohne das Root-Verzeichnis selbst.
        /// Path from which this set was created without the root-directory itself.
        /// </summary>
        public string SourcePath;


        /// <summary>
        /// Merged die Werte und Actions dieser Serie in die precheckResult angegebene Datenstruktur.
        /// </summary>
        /// <param name="poDatastoreHandler">Das Datastore-Objekt</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="poDocumentTreeHandler">Das Document-Baum-Objekt</param>
        /// <param name="poDialogTreeHandler">Das Dialog-Baum-Objekt</param>
        /// <param name="psMergeWinUser">Der Windows-Benutzername welcher für Logging-Einträge verwendet wird.</param>
        /// <param name="piMergeOptions">Spezielle Konfiguration wie mit bestimmten Merge-Vorgängen umgegengen wird.</param>
        /// <returns>Merge-Result-Objekt</returns>
        public override MergeResult Merge(Handler.Datastore poDatastoreHandler, Handler.ClassTree poClasstreeHandler, Handler.DocumentTree poDocumentTreeHandler, Handler.DialogTree poDialogTreeHandler, String psMergeWinUser, Int32 piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods();

            moLogger.Info("Merge Permissions. Options=" + piMergeOptions.ToString());
            // Merges into the whole tree from its root, and only the class tree handler is used.
            // Stored paths are resolved from the root.
            MergeResult toMergeResult = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);

            ValbeTo.Logging.TraceLeaveMethods();
            return toMergeResult;
        }

        /// <summary>
        /// Merget die Permissions dieser Serie in die precheckResult angegebene Datenstruktur.
        /// </summary>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="psMergeWinUser">Der Windows-Benutzername welcher für Logging-Einträge verwendet wird.</param>
        /// <param name="piMergeOptions">Spezielle Konfiguration wie mit bestimmten Merge-Vorgängen umgegengen wird.</param>
        /// <returns>Merge-Result-Objekt</returns>
        public MergeResult Merge(Handler.ClassTree poClasstreeHandler, String psMergeWinUser, Int32 piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods();
            moLogger.Info("Merge Permission. Options=" + piMergeOptions.ToString());
            // Same as the full overload: the target is the tree root.
            MergeResult toMergeResult = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);

            ValbeTo.Logging.TraceLeaveMethods();

            return toMergeResult;
        }

        /// <summary>
        /// Merget die Permissions dieser Serie in die precheckResult angegebene Datenstruktur innerhalb
        /// des Unterverzeichnises im Klassenstrukturbaum welches im Parameter angegeben ist.
        /// </summary>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="psMergeWinUser">Der Windows-Benutzername welcher für Logging-Einträge verwendet wird.</param>
        /// <param name="poTargetADNode">Das Klassenstruktur-Baum-Verzeichnis-Objekt in welchem hineingemergt wird.</param>
        /// <param name="piMergeOptions">Spezielle Konfiguration wie mit bestimmten Merge-Vorgängen umgegengen wird.</param>
        /// <returns>Merge-Result-Objekt</returns>
        public MergeResult MergePartial(Handler.ClassTree poClasstreeHandler, String psMergeWinUser, BaseBranchNode poTargetADNode, Int32 piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods();
            moLogger.Info("Merge Permission. Options=" + piMergeOptions.ToString());
            // Stored relative paths are resolved under poTargetADNode instead of the root.
            MergeResult toMergeResult = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poTargetADNode, piMergeOptions);

            ValbeTo.Logging.TraceLeaveMethods();
            return toMergeResult;
        }



        /// <summary>
        /// Füllt diese Serie mit einer Kopie des kompletten Datenwerts worin die angegebene Datenstruktur als Grundlage dient. 
        /// </summary>
        /// <param name="poTemplateRecord">Die Vorlage als Db-Objekt.</param>
        /// <param name="poDatastoreHandler">Das Datastore-Objekt</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="poDocumentTreeHandler">Das Document-Baum-Objekt</param>
        /// <param name="poDialogTreeHandler">Das Dialog-Baum-Objekt</param>
        public override void Fill(TemplatesRecord poTemplateRecord, Handler.Datastore poDatastoreHandler, Handler.ClassTree poClasstreeHandler, Handler.DocumentTree poDocumentTreeHandler, Handler.DialogTree poDialogTreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // Passing false skips variables without permissions. The filled set's paths, root
            // point and action list are then adopted as this series' own.
            ValuesSeries voWork = int_GetValueSet(poTemplateRecord, poClasstreeHandler.RootNode, this.Name, this.Description, false);
            this.DatasetRootPoint = voWork.DatasetRootPoint;
            this.SourcePath = voWork.SourcePath;
            this.Actions = voWork.Actions;

            ValbeTo.Logging.TraceLeaveMethods();
        }


        /// <summary>
        /// Füllt diese Serie mit einer Kopie des kompletten Datenwerts worin die angegebene Datenstruktur als Grundlage dient. 
        /// 
        /// Wobei nur Permissions geholt werden welche nicht leer sind.
        /// 
        /// </summary>
        /// <param name="poTemplateRecord">Die Vorlage als Db-Objekt.</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        public void Fill(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // Same as the override: variables without permissions are left out.
            ValuesSeries voWork = int_GetValueSet(poTemplateRecord, poClasstreeHandler.RootNode, this.Name, this.Description, false);
            this.DatasetRootPoint = voWork.DatasetRootPoint;
            this.SourcePath = voWork.SourcePath;
            this.Actions = voWork.Actions;

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Füllt diese Serie mit einer Kopie des kompletten Datenwerts worin die angegebene Datenstruktur als Grundlage dient. 
        /// 
        /// Wobei auch leere Permissions geholt werden.
        /// 
        /// Dies ist die Volleinstellung.
        /// </summary>
        /// <param name="poTemplateRecord">Die Vorlage als Db-Objekt.</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        public void FillAll(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // Passing true keeps variables with null or empty permissions, so merging this set can
            // also carry empty permission lists over.
            ValuesSeries voWork = int_GetValueSet(poTemplateRecord, poClasstreeHandler.RootNode, this.Name, this.Description, true);
            this.DatasetRootPoint = voWork.DatasetRootPoint;
            this.SourcePath = voWork.SourcePath;
            this.Actions = voWork.Actions;

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Füllt diese Serie mit einer Kopie eines Datenwerts in einem Teilast der Datenstruktur worin die angegebene Datenstruktur als Grundlage dient. 
        /// 
        /// Der zu holende Teilast wird über die Bezugsklasse definiert.
        /// </summary>
        /// <param name="poTemplateRecord">Die Vorlage als Db-Objekt.</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="poClassNode">Die Bezugs-Klasse von der aus die Datenwerte der Werte geholt werden.</param>
        public void FillPartial(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler, BaseBranchNode poClassNode)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // Paths in the set become relative to poClassNode, so the set can later be merged
            // under another branch.
            ValuesSeries voWork = int_GetValueSet(poTemplateRecord, poClassNode, this.Name, this.Description, false);
            this.DatasetRootPoint = voWork.DatasetRootPoint;
            this.SourcePath = voWork.SourcePath;
            this.Actions = voWork.Actions;

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Füllt diese Serie mit einer Kopie eines Datenwerts in einem Teilast der Datenstruktur worin die angegebene Datenstruktur als Grundlage dient. 
        /// 
        /// Der zu holende Teilast wird über die Bezugsklasse definiert.
        /// </summary>
        /// <param name="poTemplateRecord">Die Vorlage als Db-Objekt.</param>
        /// <param name="poClasstreeHandler">Das Klassenstruktur-Baum-Objekt</param>
        /// <param name="poDatasetPointInfo">Die Bezugs-Klasse von der aus die Datenwerte der Werte geholt werden.</param>
        public void FillPartial(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler, ValuesSeriesMergePoint poDatasetPointInfo)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // The branch is looked up through the stored node key of the merge point in this tree.
            ValuesSeries voWork = int_GetValueSet(poTemplateRecord, poClasstreeHandler, poDatasetPointInfo, this.Name, this.Description, false);
            if (voWork != null)
            {
                this.DatasetRootPoint = voWork.DatasetRootPoint;
                this.SourcePath = voWork.SourcePath;
                this.Actions = voWork.Actions;
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }


        /// <summary>
        /// Erstellt eine Liste mit "Bezugsklassen" im Struktur-Baum welche einen Datasetverweis aufweisen.
        /// Damit kann eine vorhandene "Merge(..)"-Methode angesprochen werden, welche den durch diese Serie vorhandenen
        /// Datensatz in diese Bezugsklasse merged.
        /// </summary>
        /// <param name="poClasstreeHandler">der Klassenstrukturbaum</param>
        /// <returns>Liste mit den Bezugskassen.</returns>
        public static List<ValuesSeriesMergePoint> GetValueSetPoints(Handler.ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // The first entry always stands for the root. The others are classes whose mapping
            // names are not blank.
            List<ValuesSeriesMergePoint> trReturn = int_GetValueSetPoints(poClasstreeHandler);
            ValbeTo.Logging.TraceLeaveMethods();

            return trReturn;
        }




        private static void int_AppendDatasetPointsRec(ClassNode poADCheckNode, List<ValuesSeriesMergePoint> poListToFill)
        {
            // erstmal den selber anhängen wenn eine mapping-benennung da ist.
            if (poADCheckNode.Item.DatasetMappingNames != null && !String.IsNullOrEmpty(poADCheckNode.Item.DatasetMappingNames.Trim()))
            {
                // Each ';'-separated name becomes its own merge point for the same class. A class
                // listing two names appears twice in the list.
                String[] vaMappingNameParts = poADCheckNode.Item.DatasetMappingNames.Split(';');
                ClassTreeRootNode voClassTreeRootNode = (ClassTreeRootNode)poADCheckNode.RootNode;

                foreach (string sePart in vaMappingNameParts)
                {
                    string seMapName = sePart.Trim();
                    ValuesSeriesMergePoint voAddMergepoint = new ValuesSeriesMergePoint();
                    voAddMergepoint = new ValuesSeriesMergePoint();
                    voAddMergepoint.Name = seMapName;
                    // For example, parent path "A|B" and class "C" give "A|B|C". For a top-level
                    // class the empty parent leaves "|C", and the next line trims that to "C".
                    voAddMergepoint.ClassPath = voClassTreeRootNode.GetClassPath(poADCheckNode.Item, false) + "|" + poADCheckNode.Item.Name;
                    voAddMergepoint.ClassPath = voAddMergepoint.ClassPath.Trim('|');
                    voAddMergepoint.ClassDescription = poADCheckNode.Item.Description;
                    voAddMergepoint.ClassNodeKey = poADCheckNode.Key;
                    voAddMergepoint.SubclassCounter = 0;
                    // Counts every class node below this one at any depth. A null result leaves
                    // the count at zero.
                    List<ClassNode> voChildClassnodes = poADCheckNode.GetAllChildNodesByTypeRecursivly<ClassNode>(false, false, false, null);
                    if (voChildClassnodes != null)
                    {
                        voAddMergepoint.SubclassCounter = voChildClassnodes.Count;
                    }

                    voAddMergepoint.VariableCounter = 0;
                    voAddMergepoint.AssignedCounter = 0;
                    // Counts the variable nodes returned by the first-level recursive search. Of
                    // those, only the ones marked as assigned add to the assigned count.
                    List<BaseClassVariableNode> voChildVariableNodes = poADCheckNode.GetFirstChildNodesByTypeRecursivly<BaseClassVariableNode>(false);
                    if (voChildVariableNodes != null)
                    {
                        voAddMergepoint.VariableCounter = voChildVariableNodes.Count;
                        foreach (BaseClassVariableNode voChildVarNode in voChildVariableNodes)
                        {
                            // The cast requires every returned variable node to carry a
                            // BaseClassVariableItem.
                            if (voChildVarNode.Item.IsAssigned) voAddMergepoint.AssignedCounter++;
                        }
                    }

                    poListToFill.Add(voAddMergepoint);

                }

            }


            // dann den Unter-Nodes zuwenden.
            foreach (BaseNode voChildNode in poADCheckNode.Nodes)
            {
                // Only class nodes are descended. Variables and other node types below this class
                // are never checked for mapping names.
                if (voChildNode is ClassNode)
                {
                    int_AppendDatasetPointsRec((ClassNode)voChildNode, poListToFill);
                }
            }
        }



        private static List<ValuesSeriesMergePoint> int_GetValueSetPoints(Handler.ClassTree poClasstreeHandler)
        {
            List<ValuesSeriesMergePoint> vtReturn = null;

            // Rootnode hat auch einen möglichen Mapping-Point
            vtReturn = new List<ValuesSeriesMergePoint>();
            // The root is always added first, with an empty name and an empty path, so the
            // returned list is never empty and element 0 is the whole tree.
            ValuesSeriesMergePoint voAddMergepoint = new ValuesSeriesMergePoint();
            voAddMergepoint = new ValuesSeriesMergePoint();
            voAddMergepoint.Name = "";
            voAddMergepoint.ClassPath = "";
            voAddMergepoint.ClassDescription = poClasstreeHandler.RootNode.Item.Description;
            voAddMergepoint.ClassNodeKey = poClasstreeHandler.RootNode.Key;
            voAddMergepoint.SubclassCounter = 0;
            List<ClassNode> voChildClassnodes = poClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<ClassNode>(false, false, false, null);
            if (voChildClassnodes != null)
            {
                voAddMergepoint.SubclassCounter = voChildClassnodes.Count;
            }

            voAddMergepoint.VariableCounter = 0;
            voAddMergepoint.AssignedCounter = 0;
            List<BaseClassVariableNode> voChildVariableNodes = poClasstreeHandler.RootNode.GetFirstChildNodesByTypeRecursivly<BaseClassVariableNode>(false);
            if (voChildVariableNodes != null)
            {
                voAddMergepoint.VariableCounter = voChildVariableNodes.Count;
                foreach (BaseClassVariableNode voChildVarNode in voChildVariableNodes)
                {
                    if (voChildVarNode.Item.IsAssigned) voAddMergepoint.AssignedCounter++;
                }
            }

            vtReturn.Add(voAddMergepoint);


            // Dann alles mit "Mapping" rekursiv suchen.
            foreach (BaseNode voClassTreeNode in poClasstreeHandler.RootNode.Nodes)
            {
                if (voClassTreeNode is ClassNode)
                {
                    int_AppendDatasetPointsRec((ClassNode)voClassTreeNode, vtReturn);
                }
            }

            return vtReturn;
        }



        private void int_AddPermissionActionsRec(ValuesSeries poSet, BaseNode poADNodeToAdd, string psPathLeftTrim, bool pbIncludeEmptyPermissions)
        {
            if (poADNodeToAdd is BaseClassVariableNode)
            {
                BaseClassVariableItem voClassVarItem = (BaseClassVariableItem)poADNodeToAdd.Item;
                Boolean addvar = false;
                // When empty permissions are excluded, a variable whose Permissions is null or has
                // no entries is skipped. Despite its name, addvar set to true means "do not add".
                if (!pbIncludeEmptyPermissions)
                {
                    if (voClassVarItem.Permissions == null || voClassVarItem.Permissions.Count == 0)
                        addvar = true;
                }
                if (!addvar)
                {
                    ClassTreeRootNode voRoot = (ClassTreeRootNode)poADNodeToAdd.RootNode;
                    PermissionAction voActionToAdd = new PermissionAction();
                    // Turns the variable's class path into a path relative to the source branch.
                    // It assumes the class path starts with psPathLeftTrim. For example, with
                    // class path "A|B|C" and source path "A|B", Substring leaves "|C", and the
                    // trim gives "C". At the root the trim string is empty, so the full class path
                    // is kept.
                    voActionToAdd.ActionTargetPath = voRoot.GetClassPath(poADNodeToAdd.Item, false).Substring(psPathLeftTrim.Length).Trim('|');
                    voActionToAdd.InitNodeAndItem(poADNodeToAdd);
                    poSet.Actions.Add(voActionToAdd);
                }
                
            }


            // A variable node can also be a branch, so this check stands on its own rather than as
            // an else. Every branch is descended whether or not it produced an action.
            if (poADNodeToAdd is BaseBranchNode)
            {
                foreach (BaseNode voADNode in ((BaseBranchNode)poADNodeToAdd).Nodes)
                {
                    int_AddPermissionActionsRec(poSet, voADNode, psPathLeftTrim, pbIncludeEmptyPermissions);
                }
            }
        }


        private ValuesSeries int_GetValueSet(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler, ValuesSeriesMergePoint poDatasetPointInfo, String psName, String psDescription, bool pbIncludeEmptyPermissions)
        {
            // The key is resolved in the given tree.
            BaseBranchNode voClassToUse = FindMergePointNode(poClasstreeHandler, poDatasetPointInfo.ClassNodeKey);

            if (voClassToUse != null)
            {
                return int_GetValueSet(poTemplateRecord, voClassToUse, psName, psDescription, pbIncludeEmptyPermissions);
            }
            else
            {
                return null;
            }

        }


        private ValuesSeries int_GetValueSet(TemplatesRecord poTemplateRecord, BaseBranchNode poSourceADNode, String psName, String psDescription, bool pbIncludeEmptyPermissions)
        {
            // Sources other than the root or a class node are rejected before any path is
            // computed, because later casts to ClassItem and ClassTreeRootNode depend on this.
            if (!(poSourceADNode is ClassTreeRootNode) & !(poSourceADNode is ClassNode))
            {
                throw (new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!"));
            }

            ValuesSeries seTemp = new ValuesSeries();

            ClassTreeRootNode voRoot = (ClassTreeRootNode)poSourceADNode.RootNode;

            String seSourcePath;
            // When the source is the root, the source path stays empty. Stored action paths are
            // then full class paths and nothing is trimmed off.
            if (voRoot.Equals(poSourceADNode))
            {
                seSourcePath = "";
                seTemp.DatasetRootPoint = "";
            }
            else
            {
                // The parent path plus the node's own name gives the branch's full path. For
                // example, "A|B" and "C" give "A|B|C". For a top-level class the parent path is
                // empty, and the outer trim removes the leading "|".
                seSourcePath = voRoot.GetClassPath(poSourceADNode.Item, false) + "|" + poSourceADNode.Item.Name.Trim('|');
                seSourcePath = seSourcePath.Trim('|');

                // The whole mapping string is trimmed as one piece. If it holds several names
                // separated by ';', all of them stay in DatasetRootPoint.
                seTemp.DatasetRootPoint = (((ClassItem)poSourceADNode.Item).DatasetMappingNames ?? "").Trim();
            }

            seTemp.Name = psName;
            seTemp.Description = psDescription;
            seTemp.SourcePath = seSourcePath;

            seTemp.TemplateRecord = poTemplateRecord;


            // Only the children are walked, so the source branch itself never becomes an action.
            // The recursion collects variables at any depth below it.
            foreach (BaseNode voPADNode in poSourceADNode.Nodes)
            {
                int_AddPermissionActionsRec(seTemp, voPADNode, seSourcePath, pbIncludeEmptyPermissions);
            }

            return seTemp;
        }



        private MergeResult int_MergeDataset(Handler.ClassTree poClasstreeHandler, String psMergeWinUser, BaseBranchNode poTargetADNode, Int32 piMergeOptions)
        {
            // The same guard as for filling. The target must be the root or a class node so that
            // path lookups under it are meaningful.
            if (!(poTargetADNode is ClassTreeRootNode) & !(poTargetADNode is ClassNode))
            {
                throw (new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!"));
            }

            MergeResult toMergeResult = new MergeResult();
            // Local time is stored as the merge timestamp.
            toMergeResult.JobDate = DateTime.Now;

            ClassTreeRootNode voRoot = (ClassTreeRootNode)poTargetADNode.RootNode;

            String seTargetPath;
            if (!voRoot.Equals(poTargetADNode))
            {
                seTargetPath = voRoot.GetClassPath(poTargetADNode.Item, false) + "|" + poTargetADNode.Item.Name;
                seTargetPath = seTargetPath.Trim('|');
            }

            // Alle Permissions mergen.
            foreach (PermissionAction voPermAction in this.Actions)
            {
                // The foreach casts each entry in Actions to PermissionAction, so Actions must
                // hold only that type or the loop throws.
                BaseBranchNode voWorkClass = null;

                // An empty path means the variable sits directly under the branch the set was
                // taken from, so it maps to the target node itself.
                if (String.IsNullOrEmpty(voPermAction.ActionTargetPath))
                {
                    voWorkClass = poTargetADNode;
                }
                else
                {
                    // The stored path is relative to the source branch, so it is resolved from the
                    // target node. A set taken from one branch can then be merged under a
                    // different branch with the same inner structure.
                    voWorkClass = voRoot.FindBranchNodeByNamePath(poTargetADNode, voPermAction.ActionTargetPath);
                }

                // Hat die Klasse gefunden ?
                if (voWorkClass != null)
                {
                    // dann die variable finden
                    BaseNode voVarNode = null;
                    // Only direct children of the found class are checked. The first child whose
                    // item name equals the action's item name wins, and any later duplicates are
                    // ignored.
                    foreach (BaseNode voVarNodeToCheck in voWorkClass.Nodes)
                    {
                        if (voVarNodeToCheck.Item.Name.Equals(voPermAction.Item.Name))
                        {
                            voVarNode = voVarNodeToCheck;
                            break;
                        }
                    }

                    // hat die variable der Klasse dann gefunden ?
                    if (voVarNode != null)
                    {
                        // The shared result object is passed in so each action can record its own
                        // outcome in the same report.
                        voPermAction.MergeTo(voVarNode, psMergeWinUser, piMergeOptions, toMergeResult);
                    }
                    else
                    {
                        // The message path is built the same way as the stored path. For example,
                        // "B|C" and "Var" give "B|C|Var", and an empty path gives just "Var".
                        voPermAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, String.Format("{0}: Variable nicht gefunden.", (voPermAction.ActionTargetPath + "|" + voPermAction.Item.Name).Trim('|')));
                        toMergeResult.NotFoundActions.Add(voPermAction);
                    }
                }
                else
                {
                    // A missing class is reported with the same message as a missing variable, so
                    // callers see a single "not found" kind.
                    voPermAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, String.Format("{0}: Variable nicht gefunden.", (voPermAction.ActionTargetPath + "|" + voPermAction.Item.Name).Trim('|')));
                    toMergeResult.NotFoundActions.Add(voPermAction);
                }

            }

            return toMergeResult;

        }

    }
}
