/*
 * Captures and replays predicted effort hours for the variables of a class tree. The Fill methods
 * walk the children of the root or of one class node, make one PredictedEffortAction per variable
 * and store it with a path relative to that start node, together with SourcePath and
 * DatasetRootPoint. The Merge methods later resolve each stored path below a chosen target node,
 * find the variable by name and hand it to the action's MergeTo. A fallback search by declaration
 * key covers branches that have moved. GetValueSetPoints separately lists one summary point for
 * the root and one per dataset mapping name found on any class node.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.Handler;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.Merge.Actions;
using AuditData;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using auditDAO.Records;
using AuditData.TreeNodes.ClassElements;
using NLog;

namespace AuditData.Merge.Series
{
    /// <summary>
    /// Vorschauset für Aufwand. Merge holt immer die vom Benutzer eingegebenenWerte.
    /// </summary>
    public sealed class PredictedEffortSeries : BaseSeries
    {
        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Nur für den Deserialisierer, nicht benutzen!
        /// </summary>
        public PredictedEffortSeries() { }


        /// <summary>
        /// Trimmed DatasetMappingNames of the class node that Fill started from, or "" when it
        /// started from the root. It is the whole string, so it can hold several
        /// semicolon-separated names.
        /// </summary>
        public string DatasetRootPoint;
        /// <summary>
        /// Pipe-separated path of the class node Fill started from, with no leading or trailing
        /// '|'. It is "" for the root, and every action path is relative to it.
        /// </summary>
        public string SourcePath;


        /// <summary>
        /// Ignores the datastore, document and dialog handlers and merges every stored action below
        /// the class tree root.
        /// </summary>
        public override MergeResult Merge(Handler.Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler,
                                          string psMergeWinUser, int piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            moLogger.Info("Merge Aufwandsschätzung. Options=" + piMergeOptions.ToString());
            MergeResult loRet = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
            return loRet;
        }

        public MergeResult Merge(Handler.ClassTree poClasstreeHandler, string psMergeWinUser, int piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            moLogger.Info("Merge Aufwandsschätzung. Options=" + piMergeOptions.ToString());
            MergeResult loRet = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
            return loRet;
        }


        /// <summary>
        /// Merges the stored relative paths below poTargetADNode instead of the root. This lets a
        /// series filled from one class node be applied to another class with the same inner
        /// structure. Any node other than a ClassNode or ClassTreeRootNode throws.
        /// </summary>
        public MergeResult MergePartial(ClassTree poClasstreeHandler, string psMergeWinUser, BaseBranchNode poTargetADNode, int piMergeOptions)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            moLogger.Info("Merge Aufwandsschätzung. Options=" + piMergeOptions.ToString());
            MergeResult loRet = int_MergeDataset(poClasstreeHandler, psMergeWinUser, poTargetADNode, piMergeOptions);
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
            return loRet;
        }


        /// <summary>
        /// Rebuilds the state from the whole class tree, keeping only variables with predicted
        /// hours above zero. Only DatasetRootPoint, SourcePath and Actions are copied from the
        /// temporary set. Name and Description stay as they are, and the TemplateRecord set on the
        /// temporary set is not taken over.
        /// </summary>
        public override void Fill(TemplatesRecord poTemplateRecord, Handler.Datastore poDatastoreHandler, Handler.ClassTree poClasstreeHandler, Handler.DocumentTree poDocumentTreeHandler, Handler.DialogTree poDialogTreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            PredictedEffortSeries loTempSet = int_GetPredictionSet(poTemplateRecord, poClasstreeHandler.RootNode, Name, Description, false);
            DatasetRootPoint = loTempSet.DatasetRootPoint;
            SourcePath = loTempSet.SourcePath;
            // The Actions list of the temporary set is adopted as is, so earlier actions are
            // dropped rather than merged with the new ones.
            Actions = loTempSet.Actions;
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
        }


        public void Fill(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            PredictedEffortSeries loTempSet = int_GetPredictionSet(poTemplateRecord, poClasstreeHandler.RootNode, Name, Description, false);
            DatasetRootPoint = loTempSet.DatasetRootPoint;
            SourcePath = loTempSet.SourcePath;
            Actions = loTempSet.Actions;
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
        }


        /// <summary>
        /// Same as Fill, but it also keeps variables whose predicted hours are zero or negative. A
        /// later merge can then overwrite the targets with these values.
        /// </summary>
        public void FillAll(TemplatesRecord poTemplateRecord, Handler.ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            PredictedEffortSeries loTempSet = int_GetPredictionSet(poTemplateRecord, poClasstreeHandler.RootNode, Name, Description, true);
            DatasetRootPoint = loTempSet.DatasetRootPoint;
            SourcePath = loTempSet.SourcePath;
            Actions = loTempSet.Actions;
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
        }


        /// <summary>
        /// Starts the walk at poClassNode, so action paths are relative to that class. Passing a
        /// branch that is neither a ClassNode nor the root throws.
        /// </summary>
        public void FillPartial(TemplatesRecord poTemplateRecord, ClassTree poClasstreeHandler, BaseBranchNode poClassNode)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            PredictedEffortSeries loTempSet = int_GetPredictionSet(poTemplateRecord, poClassNode, Name, Description, false);
            DatasetRootPoint = loTempSet.DatasetRootPoint;
            SourcePath = loTempSet.SourcePath;
            Actions = loTempSet.Actions;
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
        }


        public static List<ValuesSeriesMergePoint> GetValueSetPoints(ClassTree poClasstreeHandler)
        {
            ValbeTo.Logging.TraceEnterMethods(); // nur für interne Tests (Traces)
            List<ValuesSeriesMergePoint> loRet = int_GetValueSetPoints(poClasstreeHandler);
            ValbeTo.Logging.TraceLeaveMethods(); // nur für interne Tests (Traces)
            return loRet;
        }


        /// <summary>
        /// Builds a ValueAction that carries a freshly created variable of type T instead of
        /// reading a variable from the tree. T must be creatable through Activator.CreateInstance
        /// with no arguments. The method reads no instance state.
        /// </summary>
        public ValueAction CreateActionFromValue<T>(string psVariableName, string psTargetPath, object poValue, string psImportInfo,
                                                    bool pbIsNullValue, DateTime pdValueModifyDateTime, string psValueModifyWinLogin)
                       where T : BaseClassVariableItem
        {
            ValueAction loRet = new ValueAction();
            BaseClassVariableItem item = (BaseClassVariableItem)System.Activator.CreateInstance(typeof(T));
            // Each call gets a new random key, so two actions created for the same variable name
            // never share a DeclarationNodeKey.
            item.Key = Guid.NewGuid();

            BaseClassVariableNode node = (BaseClassVariableNode)item.CreateNewDeclarationNode();
            // A null value leaves the variable unassigned, and pbIsNullValue is then ignored.
            // Otherwise the value and the IsNull flag are stored together in a new assignment.
            if (poValue == null)
                item.Assignment = null;
            else
            {
                item.Assignment = new ClassVariableAssignment();
                item.Assignment.Value = poValue;
                item.Assignment.IsNull = pbIsNullValue;
            }
            item.Name = psVariableName;
            item.IsImportAssigned = true;
            item.ImportInfo = psImportInfo;
            item.ValueModifyDateTime = pdValueModifyDateTime;
            item.ValueModifyWinLogin = psValueModifyWinLogin;

            loRet.InitNodeAndItem(node);
            // psTargetPath is stored unchanged. It is expected to be relative to the merge target,
            // like the paths int_AddPredictionActionsRec produces.
            loRet.ActionTargetPath = psTargetPath;
            return loRet;
        }


        /// <summary>
        /// Depth-first walk that adds merge points for poADCheckNode and then visits its direct
        /// ClassNode children. It recurses whether or not the current node has mapping names, so a
        /// named class nested under an unnamed one is still listed.
        /// </summary>
        private static void int_AppendDatasetPointsRec(ClassNode poADCheckNode, List<ValuesSeriesMergePoint> poListToFill)
        {
            if (poADCheckNode.Item.DatasetMappingNames != null && !String.IsNullOrEmpty(poADCheckNode.Item.DatasetMappingNames.Trim()))
            {
                // Each name gives its own point, and empty entries are kept. For example, "A;;B"
                // yields three points, the middle one named "" after trimming.
                string[] lsNames = poADCheckNode.Item.DatasetMappingNames.Split(';');
                ClassTreeRootNode loRootNode = (ClassTreeRootNode)poADCheckNode.RootNode;

                foreach (string lsName in lsNames)
                {
                    string lsTempName = lsName.Trim();

                    ValuesSeriesMergePoint loNewPoint = new ValuesSeriesMergePoint();
                    loNewPoint = new ValuesSeriesMergePoint();
                    loNewPoint.Name = lsTempName;
                    // The class path plus the node's own name, trimmed of '|'. For a top-level
                    // class "Proj" the parent path is "", so "|Proj" becomes "Proj".
                    loNewPoint.ClassPath = loRootNode.GetClassPath(poADCheckNode.Item) + "|" + poADCheckNode.Item.Name;
                    loNewPoint.ClassPath = loNewPoint.ClassPath.Trim('|');
                    loNewPoint.ClassDescription = poADCheckNode.Item.Description;
                    loNewPoint.ClassNodeKey = poADCheckNode.Key;

                    // Zähler holen
                    loNewPoint.SubclassCounter = 0;
                    // Counts every ClassNode at any depth below this node, not only the direct
                    // children. All points made from the same node share identical counters.
                    List<ClassNode> llList = poADCheckNode.GetAllChildNodesByTypeRecursivly<ClassNode>();
                    if (llList != null)
                        loNewPoint.SubclassCounter = llList.Count;

                    loNewPoint.VariableCounter = 0;
                    loNewPoint.AssignedCounter = 0;
                    loNewPoint.RepetitionAnswersCounter = 0;
                    // Variables in nested subclasses are counted too. A variable adds to
                    // RepetitionAnswersCounter only when it is assigned and its assignment marks a
                    // repetition answer.
                    List<BaseClassVariableNode> llVarNodes = poADCheckNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>();
                    if (llVarNodes != null)
                    {
                        loNewPoint.VariableCounter = llVarNodes.Count;
                        foreach (BaseClassVariableNode loADNode in llVarNodes)
                        {
                            if (loADNode.Item.IsAssigned)
                            {
                                loNewPoint.AssignedCounter++;
                                if (loADNode.Item.Assignment.RepetitionAnswer == true)
                                    loNewPoint.RepetitionAnswersCounter++;
                            }
                        }
                    }
                    poListToFill.Add(loNewPoint);
                }
            }

            foreach (BaseNode loADNode in poADCheckNode.Nodes)
            {
                if (loADNode is ClassNode)
                    int_AppendDatasetPointsRec((ClassNode)loADNode, poListToFill);
            }
        }


        /// <summary>
        /// Returns the root point first, with empty Name and ClassPath, followed by the points from
        /// int_AppendDatasetPointsRec in depth-first order.
        /// </summary>
        private static List<ValuesSeriesMergePoint> int_GetValueSetPoints(ClassTree poClasstreeHandler)
        {
            List<ValuesSeriesMergePoint> loRet = null;

            loRet = new List<ValuesSeriesMergePoint>();

            ValuesSeriesMergePoint loNewPoint = new ValuesSeriesMergePoint();
            loNewPoint = new ValuesSeriesMergePoint();
            loNewPoint.Name = "";
            loNewPoint.ClassPath = "";
            loNewPoint.ClassDescription = poClasstreeHandler.RootNode.Item.Description;
            loNewPoint.ClassNodeKey = poClasstreeHandler.RootNode.Key;

            // Zähler holen
            loNewPoint.SubclassCounter = 0;
            List<ClassNode> llList = poClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<ClassNode>();
            if (llList != null)
                loNewPoint.SubclassCounter = llList.Count;

            loNewPoint.VariableCounter = 0;
            loNewPoint.AssignedCounter = 0;
            loNewPoint.RepetitionAnswersCounter = 0;
            // The root's variable count comes from GetFirstChildNodesByTypeRecursivly, while class
            // points use GetAllChildNodesByTypeRecursivly, so the two counts are gathered by
            // different calls.
            List<BaseClassVariableNode> llVarNodes = poClasstreeHandler.RootNode.GetFirstChildNodesByTypeRecursivly<BaseClassVariableNode>();
            if (llVarNodes != null)
            {
                loNewPoint.VariableCounter = llVarNodes.Count;
                foreach (BaseClassVariableNode loADNode in llVarNodes)
                {
                    if (loADNode.Item.IsAssigned)
                    {
                        loNewPoint.AssignedCounter++;
                        if (loADNode.Item.Assignment.RepetitionAnswer == true)
                            loNewPoint.RepetitionAnswersCounter++;
                    }
                }
            }
            loRet.Add(loNewPoint);

            // Only ClassNode children start the recursion. Variables sitting directly under the
            // root are covered by the root point alone.
            foreach (BaseNode poADNode in poClasstreeHandler.RootNode.Nodes)
            {
                if (poADNode is ClassNode)
                    int_AppendDatasetPointsRec((ClassNode)poADNode, loRet);
            }
            return loRet;
        }


        /// <summary>
        /// Recursively turns every variable node under poADNodeToAdd into a PredictedEffortAction
        /// in poSet.Actions. It descends through every branch node, so variables in nested classes
        /// are included.
        /// </summary>
        private void int_AddPredictionActionsRec(PredictedEffortSeries poSet, BaseNode poADNodeToAdd, string psPathLeftTrim, bool pbIncludeEmptyPredictions)
        {
            if (poADNodeToAdd is BaseClassVariableNode)
            {
                BaseClassVariableItem loVarItem = (BaseClassVariableItem)poADNodeToAdd.Item;
                ClassTreeRootNode loRootNode = (ClassTreeRootNode)poADNodeToAdd.RootNode;

                PredictedEffortAction loNewAction = new PredictedEffortAction();
                // Strips the source path prefix by length and then trims '|'. Example: with source
                // path "A|B" and a class path of "A|B|C", Substring(3) gives "|C" and the result
                // is "C". A variable directly in "A|B" gets "", which the merge treats as the
                // target node itself. A class path shorter than the prefix would make Substring
                // throw.
                loNewAction.ActionTargetPath = loRootNode.GetClassPath(poADNodeToAdd.Item).Substring(psPathLeftTrim.Length).Trim('|');
                loNewAction.InitNodeAndItem(poADNodeToAdd);

                // nur wenn etwas vorhergesagt wurde oder wenn leere Vorhersage erlaubt
                if (((BaseClassVariableItem)loNewAction.Item).PredictedEffortHours > 0.0d | pbIncludeEmptyPredictions == true)
                    poSet.Actions.Add(loNewAction);
            }

            // Checked separately from the variable case, so a node matching both types would be
            // added and also descended into.
            if (poADNodeToAdd is BaseBranchNode)
            {
                foreach (BaseNode loSubNode in ((BaseBranchNode)poADNodeToAdd).Nodes)
                    int_AddPredictionActionsRec(poSet, loSubNode, psPathLeftTrim, pbIncludeEmptyPredictions);
            }
        }



        /// <summary>
        /// Finds the class node by the merge point's key and builds the set from it. It returns
        /// null when the key is not found, and the explicit cast throws if the key belongs to a
        /// node that is not a ClassNode.
        /// </summary>
        private PredictedEffortSeries int_GetPredictionSet(TemplatesRecord poTemplateRecord, ClassTree poClasstreeHandler, ValuesSeriesMergePoint poDatasetPointInfo, string psName, string psDescription, bool pbIncludeEmptyPredictions)
        {
            ClassNode loClassNode = (ClassNode)poClasstreeHandler.RootNode.FindNodeByKey(poDatasetPointInfo.ClassNodeKey);
            if (loClassNode != null)
                return int_GetPredictionSet(poTemplateRecord, loClassNode, psName, psDescription, pbIncludeEmptyPredictions);
            else
                return null;
        }


        /// <summary>
        /// Builds a new, detached series from the subtree of poSourceADNode. The start node itself
        /// is not turned into an action; only its descendants are.
        /// </summary>
        private PredictedEffortSeries int_GetPredictionSet(TemplatesRecord poTemplateRecord, BaseBranchNode poSourceADNode, string psName, string psDescription, bool pbIncludeEmptyPredictions)
        {
            // The non-short-circuit '&' still gives the correct test: it throws only when the node
            // is neither type.
            if (!(poSourceADNode is ClassTreeRootNode) & !(poSourceADNode is ClassNode))
                throw new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!");

            PredictedEffortSeries loRet = new PredictedEffortSeries();
            ClassTreeRootNode loRootNode = (ClassTreeRootNode)poSourceADNode.RootNode;

            string lsADPath;
            if (loRootNode.Equals(poSourceADNode))
            {
                lsADPath = "";
                loRet.DatasetRootPoint = "";
            }
            else
            {
                // The same path form as int_AppendDatasetPointsRec, so SourcePath matches the
                // ClassPath of a merge point for the same node.
                lsADPath = loRootNode.GetClassPath(poSourceADNode.Item) + "|" + poSourceADNode.Item.Name.Trim('|');
                lsADPath = lsADPath.Trim('|');

                loRet.DatasetRootPoint = (((ClassItem)poSourceADNode.Item).DatasetMappingNames ?? "").Trim();
            }

            loRet.Name = psName;
            loRet.Description = psDescription;
            loRet.SourcePath = lsADPath;
            loRet.TemplateRecord = poTemplateRecord;

            foreach (BaseNode loSubNode in poSourceADNode.Nodes)
                int_AddPredictionActionsRec(loRet, loSubNode, lsADPath, pbIncludeEmptyPredictions);

            return loRet;
        }


        /// <summary>
        /// Replays the stored actions in list order. Results and messages collect in one
        /// MergeResult, and unresolved actions go to NotFoundActions instead of stopping the loop.
        /// </summary>
        private MergeResult int_MergeDataset(ClassTree poClasstreeHandler, string psMergeWinUser, BaseBranchNode poTargetADNode, int piMergeOptions)
        {
            if (!(poTargetADNode is ClassTreeRootNode) & !(poTargetADNode is ClassNode))
                throw new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!");

            MergeResult loRet = new MergeResult();
            loRet.JobDate = DateTime.Now;

            ClassTreeRootNode loRootNode = (ClassTreeRootNode)poTargetADNode.RootNode;

            // Each element of Actions is cast to PredictedEffortAction by the foreach.
            foreach (PredictedEffortAction loAction in Actions)
            {
                BaseBranchNode loBranchNode = null;
                if (String.IsNullOrEmpty(loAction.ActionTargetPath))
                    loBranchNode = poTargetADNode; // direktes Merge ins Ziel
                else
                    loBranchNode = loRootNode.FindBranchNodeByNamePath(poTargetADNode, loAction.ActionTargetPath);

                if (loBranchNode != null)
                {
                    BaseNode loFoundNode = null;
                    // Matches only direct children of the resolved branch, by exact,
                    // case-sensitive name, and the first match wins.
                    foreach (BaseNode loADNode in loBranchNode.Nodes)
                    {
                        // The messages below build their label as path|name trimmed of '|'. With
                        // an empty path and the name "X" the label is just "X".
                        if (loADNode.Item.Name.Equals(loAction.Item.Name))
                        {
                            loFoundNode = loADNode;
                            break;
                        }
                    }

                    if (loFoundNode != null)
                    {
                        if (loFoundNode is BaseClassVariableNode)
                        {
                            loAction.MergeTo(loFoundNode, psMergeWinUser, piMergeOptions, loRet);
                        }
                        else
                        {
                            loAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, String.Format("{0}: Ziel ist keine Variable.", (loAction.ActionTargetPath + "|" + loAction.Item.Name).Trim('|')));
                            loRet.NotFoundActions.Add(loAction);
                        }
                    }
                    else
                    {
                        loAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, String.Format("{0}: Variable nicht gefunden.", (loAction.ActionTargetPath + "|" + loAction.Item.Name).Trim('|')));
                        loRet.NotFoundActions.Add(loAction);
                    }
                }
                else
                {   // Zielpfade passen nicht!   -> Versuch über die Variable / Klasse
                    // This fallback runs only when the branch path cannot be resolved, not when
                    // the branch exists but lacks the variable. It searches by DeclarationNodeKey
                    // across the whole tree, not just below the target, and still merges after
                    // warning that the variable has moved.
                    BaseNode loFoundNode = loRootNode.FindNodeByKey(loAction.Item.DeclarationNodeKey);    // Move Test

                    if (loFoundNode != null)
                    {
                        loAction.SetMessage(BaseAction.MessageTypes.WarningMessage, String.Format("{0}: Variable wurde verschoben nach '{1}'.",
                            (loAction.ActionTargetPath + "|" + loAction.Item.Name).Trim('|'), ((ClassTreeRootNode)loFoundNode.RootNode).GetClassPath(loFoundNode.Item) + "|" + loFoundNode.Item.Name));
                        loAction.MergeTo(loFoundNode, psMergeWinUser, piMergeOptions, loRet);
                    }
                    else
                    {
                        loAction.SetMessage(BaseAction.MessageTypes.ErrorMessage, String.Format("{0}: Variable nicht gefunden.", (loAction.ActionTargetPath + "|" + loAction.Item.Name).Trim('|')));
                        loRet.NotFoundActions.Add(loAction);
                    }
                }
            }
            // JobDate was set before the loop, so it marks the start of the merge.
            return loRet;
        }
    }
}
