/*
 * Collects the assigned values of a class tree into ValueAction entries and writes them back into
 * a class tree. The Fill and FillPartial methods start at the root, at a class node, or at a merge
 * point, and walk the subtree depth first. They create one action for each assigned variable
 * (optionally only repetition answers) and each function marked as export result, and they store
 * each action's class path relative to the start in SourcePath. The Merge and MergePartial methods
 * then resolve each relative path below a target branch and match the action to a direct child
 * with the same item name, then call ValueAction.MergeTo; unmatched actions land in
 * NotFoundActions. Actions must therefore be filled before a merge. GetValueSetPoints lists the
 * possible start points: the root plus one entry per DatasetMappingNames name on class nodes.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

using System.Windows.Forms;

using ValbeTo;
using AuditData;
using AuditData.Handler;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Merge;
using AuditData.Merge.Actions;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;


using auditDAO;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    public sealed class ValuesSeries : BaseSeries
    {
        /// <summary>
        /// One logger shared by all instances; each merge entry point writes its option value to
        /// it.
        /// </summary>
        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        //Public Fields

        public string DatasetRootPoint;
        /// <summary>
        /// Pipe-separated path of the start class; its length is cut off the front of every
        /// action's class path to form ActionTargetPath.
        /// </summary>
        public string SourcePath;
        public bool RepetitionAnswersOnly;

        public bool IgnoreInverseValueFlag;		



        //Public Methods

        public override MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler,
            DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler,
            string psMergeWinUser, int piMergeOptions)
        {
            MergeResult loResult = null;


            Logging.TraceEnterMethods();

            moLogger.Info("Merge Values. Options=" + piMergeOptions.ToString());

            loResult = this.int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);

            Logging.TraceLeaveMethods();

            return loResult;

        }

        public MergeResult Merge(ClassTree poClasstreeHandler,
            string psMergeWinUser, int piMergeOptions)
        {
            MergeResult loResult = null;

            Logging.TraceEnterMethods();

            moLogger.Info("Merge Values. Options=" + piMergeOptions.ToString());

            loResult = this.int_MergeDataset(poClasstreeHandler, psMergeWinUser, poClasstreeHandler.RootNode, piMergeOptions);

            Logging.TraceLeaveMethods();

            return loResult;

        }

        /// <summary>
        /// Action paths are resolved below poTargetADNode instead of the root; int_MergeDataset
        /// throws if it is neither a ClassNode nor the root.
        /// </summary>
        public MergeResult MergePartial(ClassTree poClasstreeHandler,
            string psMergeWinUser, TreeNodes.Branches.BaseBranchNode poTargetADNode, int piMergeOptions)
        {
            MergeResult loResult = null;
            Logging.TraceEnterMethods();

            moLogger.Info("Merge Values. Options=" + piMergeOptions.ToString());

            loResult = this.int_MergeDataset(poClasstreeHandler, psMergeWinUser, poTargetADNode, piMergeOptions);

            Logging.TraceLeaveMethods();

            return loResult;
        }

        /// <summary>
        /// Uses the whole tree with both flags false, so all assigned values are included and
        /// values flagged InvertImportValue are negated.
        /// </summary>
        public override void Fill(TemplatesRecord poTemplateRecord,
            Datastore poDatastoreHandler, ClassTree poClasstreeHandler,
            DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler)
        {
            Logging.TraceEnterMethods();

            ValuesSeries VS = int_GetValueSet(poClasstreeHandler.RootNode, this.Name, this.Description, false, false);
            this.DatasetRootPoint = VS.DatasetRootPoint;
            this.SourcePath = VS.SourcePath;
            this.Actions = VS.Actions;
            this.RepetitionAnswersOnly = false;
            this.IgnoreInverseValueFlag = false;
            this.TemplateRecord = poTemplateRecord;
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Same as the override, but the caller chooses whether inversion is skipped and whether
        /// only repetition answers are taken.
        /// </summary>
        public void Fill(TemplatesRecord poTemplateRecord, ClassTree poClasstreeHandler,
            bool pbIgnoreInverseValueFlag, bool pbRepetitionAnswersOnly)
        {
            Logging.TraceEnterMethods();

            ValuesSeries VS = int_GetValueSet(poClasstreeHandler.RootNode, this.Name, this.Description, 
                pbIgnoreInverseValueFlag, pbRepetitionAnswersOnly);
            this.DatasetRootPoint = VS.DatasetRootPoint;
            this.SourcePath = VS.SourcePath;
            this.Actions = VS.Actions;
            this.RepetitionAnswersOnly = pbRepetitionAnswersOnly;
            this.IgnoreInverseValueFlag = pbIgnoreInverseValueFlag;
            this.TemplateRecord = poTemplateRecord;
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Starts at poClassNode, so the action paths are relative to that class; int_GetValueSet
        /// throws for anything other than a ClassNode or the root.
        /// </summary>
        public void FillPartial(TemplatesRecord poTemplateRecord, ClassTree poClasstreeHandler,
            BaseBranchNode poClassNode, 
            bool pbIgnoreInverseValueFlag, bool pbRepetitionAnswersOnly)
        {
            Logging.TraceEnterMethods();

            ValuesSeries VS = int_GetValueSet(poClassNode, this.Name, this.Description,
               pbIgnoreInverseValueFlag, pbRepetitionAnswersOnly);
            this.DatasetRootPoint = VS.DatasetRootPoint;
            this.SourcePath = VS.SourcePath;
            this.Actions = VS.Actions;
            this.RepetitionAnswersOnly = pbRepetitionAnswersOnly;
            this.IgnoreInverseValueFlag = pbIgnoreInverseValueFlag;
            this.TemplateRecord = poTemplateRecord;
            Logging.TraceLeaveMethods();
        }

        public void FillPartial(TemplatesRecord poTemplateRecord, ClassTree poClasstreeHandler,
            ValuesSeriesMergePoint poDatasetPointInfo, 
            bool pbIgnoreInverseValueFlag, bool pbRepetitionAnswersOnly)
        {
            Logging.TraceEnterMethods();

            // This overload returns null when the point's ClassNodeKey is not in the tree; the
            // series' points and actions then stay as they are.
            ValuesSeries VS = int_GetValueSet(poClasstreeHandler, poDatasetPointInfo, this.Name, this.Description,
                pbIgnoreInverseValueFlag, pbRepetitionAnswersOnly);
            if (VS != null)
            {
                this.DatasetRootPoint = VS.DatasetRootPoint;
                this.SourcePath = VS.SourcePath;
                this.Actions = VS.Actions;
            }
            this.RepetitionAnswersOnly = pbRepetitionAnswersOnly;
            this.IgnoreInverseValueFlag = pbIgnoreInverseValueFlag;
            // Like the other fills, the template record comes from the parameter.
            this.TemplateRecord = poTemplateRecord;
            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Static entry point; the list always starts with the root point, followed by the mapped
        /// class points in depth-first order.
        /// </summary>
        public static List<ValuesSeriesMergePoint> GetValueSetPoints(ClassTree poClasstreeHandler)
        {
            List<ValuesSeriesMergePoint> loList = null;

            Logging.TraceEnterMethods();

            loList = int_GetValueSetPoints(poClasstreeHandler);

            Logging.TraceLeaveMethods();

            return loList;

        }


        /// <summary>
        /// Builds one action from a raw value without a source tree: a new T with a fresh key gets
        /// the name, import info and modify data, then InitNodeAndItem reads it through its
        /// declaration node. A null poValue leaves Assignment null, and pbIsNullValue is used only
        /// when a value is given.
        /// </summary>
        public ValueAction CreateActionFromValue<T>(string psVariableName, string psTargetPath, object poValue, string psImportInfo,
            bool pbIsNullValue, DateTime pdValueModifyDateTime, string psValueModifyWinLogin)
            where T : BaseClassVariableItem
        {
            ValueAction loAction = new ValueAction();

            T loTempVariable = (T)Activator.CreateInstance(typeof(T));
            loTempVariable.Key = Guid.NewGuid();
            BaseClassVariableNode loTempNode = (BaseClassVariableNode)loTempVariable.CreateNewDeclarationNode();
            if (poValue == null)
            {
                loTempVariable.Assignment = null;
            }
            else
            {
                loTempVariable.Assignment = new ClassVariableAssignment();
                loTempVariable.Assignment.Value = poValue;
                loTempVariable.Assignment.IsNull = pbIsNullValue;
            }
            loTempVariable.Name = psVariableName;
            loTempVariable.IsImportAssigned = true;
            loTempVariable.ImportInfo = psImportInfo;
            loTempVariable.ValueModifyDateTime = pdValueModifyDateTime;
            loTempVariable.ValueModifyWinLogin = psValueModifyWinLogin;
            // This runs after all fields are set, so the action is built from the finished
            // variable.
            loAction.InitNodeAndItem(loTempNode);
            loAction.ActionTargetPath = psTargetPath;
            return loAction;
        }

        //Private Methods

        private static void int_AppendDatasetPointsRec(ClassNode poADCheckNode, List<ValuesSeriesMergePoint> poListToFill)
        {
            string[] lsDatasetMapping = null;
            string lsCheckName = null;
            ClassTreeRootNode loParentRoot = null;
            ValuesSeriesMergePoint loPoint = null;

            if (poADCheckNode.Item.DatasetMappingNames != null)
            {
                if (!string.IsNullOrEmpty(poADCheckNode.Item.DatasetMappingNames.Trim()))
                {

                    lsDatasetMapping = poADCheckNode.Item.DatasetMappingNames.Split(';');
                    loParentRoot = (ClassTreeRootNode)poADCheckNode.RootNode;
                    System.Collections.Generic.List<ClassNode> clList = null;
                    System.Collections.Generic.List<BaseClassVariableNode> bvList = null;
                    foreach (string lsItem in lsDatasetMapping)
                    {
                        lsCheckName = lsItem.Trim();
                        loPoint = new ValuesSeriesMergePoint();
                        loPoint = new ValuesSeriesMergePoint();
                        loPoint.Name = lsCheckName;
                        // Path of the class plus its own name; if the parent path is empty, the
                        // trim drops the leading separator.
                        loPoint.ClassPath = loParentRoot.GetClassPath(poADCheckNode.Item, false) + "|" + poADCheckNode.Item.Name;
                        loPoint.ClassPath = loPoint.ClassPath.Trim('|');
                        loPoint.ClassDescription = poADCheckNode.Item.Description;
                        loPoint.ClassNodeKey = poADCheckNode.Key;

                        loPoint.SubclassCounter = 0;
                        // The counts are computed inside the loop, so every name of one class gets
                        // identical values.
                        clList = poADCheckNode.GetAllChildNodesByTypeRecursivly<ClassNode>(false, false, false, null);
                        if (clList != null)
                        {
                            loPoint.SubclassCounter = clList.Count;
                        }

                        loPoint.VariableCounter = 0;
                        loPoint.AssignedCounter = 0;
                        loPoint.RepetitionAnswersCounter = 0;
                        bvList = poADCheckNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false, null);
                        if (bvList != null)
                        {
                            loPoint.VariableCounter = bvList.Count;
                            foreach (BaseClassVariableNode loVarNode in bvList)
                            {
                                // The Assignment is read only after IsAssigned, and repetition
                                // answers are counted only among assigned variables.
                                if (loVarNode.Item.IsAssigned)
                                {
                                    loPoint.AssignedCounter++;
                                    if (loVarNode.Item.Assignment.RepetitionAnswer)
                                    {
                                        loPoint.RepetitionAnswersCounter++;
                                    }
                                }
                            }

                        }

                        poListToFill.Add(loPoint);
                    }
                }
            }


            //Gleich auch die In Mapping definierten Anfangspunkte !!
            foreach (BaseNode loChildNode in poADCheckNode.Nodes)
            {
                if (loChildNode is ClassNode)
                {
                    int_AppendDatasetPointsRec((ClassNode)loChildNode, poListToFill);

                }

            }
        }


        /// <summary>
        /// Builds the root point with empty Name and ClassPath, then appends the mapped points
        /// found below each top-level ClassNode.
        /// </summary>
        private static List<ValuesSeriesMergePoint> int_GetValueSetPoints(ClassTree poClasstreeHandler)
        {
            List<ValuesSeriesMergePoint> loList = null;
            List<ClassNode> cList = null;
            List<BaseClassVariableNode> bvList = null;
            System.Collections.Generic.List<BaseClassVariableNode> bvsList = null;

            loList = new List<ValuesSeriesMergePoint>();

            ValuesSeriesMergePoint loPoint = null;
            loPoint = new ValuesSeriesMergePoint();
            loPoint = new ValuesSeriesMergePoint();
            loPoint.Name = "";
            loPoint.ClassPath = "";
            loPoint.ClassDescription = poClasstreeHandler.RootNode.Item.Description;
            loPoint.ClassNodeKey = poClasstreeHandler.RootNode.Key;

            loPoint.SubclassCounter = 0;
            cList = poClasstreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<ClassNode>(false, false, false, null);
            if (cList != null)
            {
                loPoint.SubclassCounter = cList.Count;
            }

            loPoint.VariableCounter = 0;
            loPoint.AssignedCounter = 0;
            loPoint.RepetitionAnswersCounter = 0;
            // Variables for the root point come from GetFirstChildNodesByTypeRecursivly, while
            // mapped points use GetAllChildNodesByTypeRecursivly.
            bvsList = poClasstreeHandler.RootNode.GetFirstChildNodesByTypeRecursivly<BaseClassVariableNode>(false);
            if (bvsList != null)
            {
                bvList = bvsList;
                loPoint.VariableCounter = bvList.Count;
                foreach (BaseClassVariableNode loVarNode in bvList)
                {
                    if (loVarNode.Item.IsAssigned)
                    {
                        loPoint.AssignedCounter++;
                        if (loVarNode.Item.Assignment.RepetitionAnswer)
                        {
                            loPoint.RepetitionAnswersCounter++;
                        }
                    }
                }

            }

            loList.Add(loPoint);

            foreach (BaseNode loChildNode in poClasstreeHandler.RootNode.Nodes)
            {
                // Only direct children of the root that are ClassNodes are walked; other node
                // types are skipped.
                if (loChildNode is ClassNode)
                {
                    int_AppendDatasetPointsRec((ClassNode)loChildNode, loList);
                }
            }


            return loList;
        }
        /// <summary>
        /// Depth-first walk adding actions to poSet. A variable is taken only if assigned and, with
        /// pbRepetitionAnswersOnly, only if its assignment is a repetition answer. A function is
        /// taken only if IsExportResult. Every branch's children are visited afterwards.
        /// </summary>
        private void int_AddValueActionsRec(ValuesSeries poSet, BaseNode poADNodeToAdd, string psPathLeftTrim
            , bool pbIgnorInverseValueFlag, bool pbRepetitionAnswersOnly)
        {

            BaseClassVariableNode loVarNode = null;
            BaseClassFunctionNode loFuncNode = null;
            ClassTreeRootNode loParentRoot = null;
            ValueAction loAction = null;
            BaseClassVariableItem loTempValue = null;
            bool lbSkipValue = false;
            if (poADNodeToAdd is BaseClassVariableNode)
            {
                loVarNode = (BaseClassVariableNode)poADNodeToAdd;
                loTempValue = loVarNode.Item;

                lbSkipValue = false;
                if (loTempValue.IsAssigned)
                {
                    if (pbRepetitionAnswersOnly)
                    {
                        if (loTempValue.IsAssigned)
                        {
                            if (!loTempValue.Assignment.RepetitionAnswer)
                            {
                                lbSkipValue = true;
                            }
                        }
                        else
                        {
                            lbSkipValue = true;
                        }

                    }
                }
                else
                {
                    lbSkipValue = true;
                }
                if (!lbSkipValue)
                {
                    loParentRoot = (ClassTreeRootNode)loVarNode.RootNode;
                    loAction = new ValueAction();
                    // Substring only uses the prefix length and does not compare the text.
                    // Example: prefix "Audit|Site", class path "Audit|Site|Room": Substring(10)
                    // gives "|Room" and the trim gives "Room". A class path shorter than the
                    // prefix throws.
                    loAction.ActionTargetPath = loParentRoot.GetClassPath(loVarNode.Item,false).Substring(psPathLeftTrim.Length).Trim('|');
                    loAction.InitNodeAndItem(loVarNode);
                    // The negation changes loAction.Item after InitNodeAndItem; the value is
                    // converted to decimal first, so 12.5 becomes -12.5 as a decimal.
                    if (!pbIgnorInverseValueFlag && loAction.Item is NumericVariableItem)
                    {
                        NumericVariableItem loNum = (NumericVariableItem)loAction.Item;
                        if (loNum.Assignment != null)
                        {
                            if (loNum.InvertImportValue)
                            {
                                loNum.Assignment.Value = Convert.ToDecimal(loNum.Assignment.Value) * -1;
                            }
                        }
                    }

                    poSet.Actions.Add(loAction);



                }

            }
            else
            {
                loFuncNode = poADNodeToAdd as BaseClassFunctionNode;
                if (loFuncNode != null)
                {
                    if (((BaseClassFunctionItem)loFuncNode.Item).IsExportResult)
                    {
                        loParentRoot = (ClassTreeRootNode)loFuncNode.RootNode;
                        BaseClassFunctionItem loFuncItem = (BaseClassFunctionItem)loFuncNode.Item;

                        loAction = new ValueAction();
                        loAction.ActionTargetPath = loParentRoot.GetClassPath(loFuncItem, false).Substring(psPathLeftTrim.Length).Trim('|');
                        // Function results are stamped with the series' ExportWinUser and
                        // ExportDateTime instead of the variable's own modify data.
                        loAction.InitNodeAndItemFromFunction(loFuncNode, ExportWinUser, ExportDateTime);

                        poSet.Actions.Add(loAction);
                    }
                }

            }



            // Nested classes are entered here, so their values get longer relative paths such as
            // "Room|Window".
            if (poADNodeToAdd is BaseBranchNode)
            {
                foreach (BaseNode loSubNode in ((BaseBranchNode)poADNodeToAdd).Nodes)
                {
                    int_AddValueActionsRec(poSet, loSubNode, psPathLeftTrim, pbIgnorInverseValueFlag, pbRepetitionAnswersOnly);
                }
            }
        }
        /// <summary>
        /// Finds the start node by ClassNodeKey and returns null when it is missing; FillPartial
        /// then keeps its current points and actions.
        /// </summary>
        private ValuesSeries int_GetValueSet(ClassTree poClasstreeHandler, ValuesSeriesMergePoint poDatasetPointInfo, string psName, string psDescription,
            bool pbIgnorInverseValueFlag, bool pbRepetitionAnswersOnly)
        {
            BaseBranchNode loClassNode = null;
            ValuesSeries loSet = null;

            loClassNode = FindMergePointNode(poClasstreeHandler, poDatasetPointInfo.ClassNodeKey);


            if (loClassNode != null)
            {
                loSet = int_GetValueSet(loClassNode, psName, psDescription, pbIgnorInverseValueFlag, pbRepetitionAnswersOnly);


                return loSet;




            }
            return null;

        }

        /// <summary>
        /// Builds a new series whose name and description come from the parameters. Only the
        /// children of poSourceADNode are walked, so the start node itself never becomes an action.
        /// </summary>
        private ValuesSeries int_GetValueSet(BaseBranchNode poSourceADNode, string psName, string psDescription,
            bool pbIgnoreInverseValueFlag, bool pbRepetitionAnswersOnly)
        {
            ClassTreeRootNode loRoot = null;
            ValuesSeries loSet = null;
            string lsPathLeftTrim = null;

            //Prüfe Typ (ClassNode oder ROOT)
            if (!(poSourceADNode is ClassTreeRootNode) & !(poSourceADNode is ClassNode))
            {
                throw (new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!"));
            }

            loSet = new ValuesSeries();
            loRoot = (ClassTreeRootNode)poSourceADNode.RootNode;
            // The root gets an empty prefix, so action paths are full class paths.
            if (loRoot.Equals(poSourceADNode))
            {
                lsPathLeftTrim = "";
                loSet.DatasetRootPoint = "";

            }
            else
            {
                // For a class, the prefix is its parent path plus its own name, with outer pipes
                // trimmed.
                lsPathLeftTrim = loRoot.GetClassPath(poSourceADNode.Item, false) + "|" + poSourceADNode.Item.Name.Trim('|');
                lsPathLeftTrim = lsPathLeftTrim.Trim('|');
                // A non-root start must be a ClassItem; no DatasetMappingNames give an empty point.
                loSet.DatasetRootPoint = (((ClassItem)poSourceADNode.Item).DatasetMappingNames ?? "").Trim();
            }



            loSet.Name = psName;
            loSet.Description = psDescription;
            loSet.SourcePath = lsPathLeftTrim;



            foreach (BaseNode loChildNode in poSourceADNode.Nodes)
            {
                int_AddValueActionsRec(loSet, loChildNode, lsPathLeftTrim, pbIgnoreInverseValueFlag, pbRepetitionAnswersOnly);
            }

            return loSet;
        }

        /// <summary>
        /// Creates a new MergeResult stamped with the current time. It tries each action in Actions
        /// once, and each action ends up either handed to MergeTo or added to NotFoundActions.
        /// </summary>
        private MergeResult int_MergeDataset(ClassTree poClasstreeHandler, string psMergeWinUser, BaseBranchNode poTargetADNode,
            int piMergeOptions)
        {
            ClassTreeRootNode loRoot = null;
            string lsTargetPath = null;
            MergeResult loResult = null;
            BaseBranchNode loTargetBranch = null;
            BaseNode loTargetNode = null;

            //Prüfe Typ (ClassNode oder ROOT)
            if (!(poTargetADNode is ClassTreeRootNode) & !(poTargetADNode is ClassNode))
            {
                throw (new Exception("Nur ClassNode oder ClassTreeRootNode werden akzeptiert!"));
            }

            loResult = new MergeResult();
            loResult.JobDate = DateTime.Now;

            loRoot = (ClassTreeRootNode)poTargetADNode.RootNode;
            if (loRoot.Equals(poTargetADNode))
            {
                lsTargetPath = "";


            }
            else
            {
                lsTargetPath = loRoot.GetClassPath(poTargetADNode.Item, false) + "|" + poTargetADNode.Item.Name;
                lsTargetPath = lsTargetPath.Trim('|');
            }

            foreach (ValueAction loValueAction in this.Actions)
            {
                loTargetBranch = null;

                // An empty path means the value belongs directly under the target branch.
                if (string.IsNullOrEmpty(loValueAction.ActionTargetPath))
                {
                    loTargetBranch = poTargetADNode;
                }
                else
                {
                    // The name path is resolved from poTargetADNode, which matches how the paths
                    // were made relative to the fill's start node.
                    loTargetBranch = loRoot.FindBranchNodeByNamePath(poTargetADNode, loValueAction.ActionTargetPath);
                }

                if (loTargetBranch != null)
                {
                    loTargetNode = null;

                    //Nur direktes Kind zuweisen!

                    foreach (BaseNode loChildNode in loTargetBranch.Nodes)
                    {
                        // Only direct children are compared, with case-sensitive string equality,
                        // and the first match wins.
                        if (loChildNode.Item.Name.Equals(loValueAction.Item.Name))
                        {
                            loTargetNode = loChildNode;
                            break;
                        }
                    }

                    if (loTargetNode != null)
                    {
                        // Only variable nodes accept a value; where MergeTo files the action is
                        // decided inside ValueAction.
                        if (loTargetNode is BaseClassVariableNode)
                        {
                            //Target ist Variable

                            loValueAction.MergeTo(loTargetNode, psMergeWinUser, piMergeOptions, loResult);
                        }
                        else
                        {
                            //Target ist keine Variable


                            loValueAction.SetMessage(global::AuditData.Merge.Actions.BaseAction.MessageTypes.ErrorMessage,
                                string.Format("{0}: Ziel ist keine Variable. Der Wert '{1}' konnte nicht zugeordnet werden.",
                                (loValueAction.ActionTargetPath + "|" + loValueAction.Item.Name).Trim('|'),
                                ((BaseClassVariableItem)(loValueAction.Item)).ValueDisplayString(null)
                                ));

                            loResult.NotFoundActions.Add(loValueAction);
                        }
                    }
                    else
                    {

                        // The branch was found but has no child with this name.
                        loValueAction.SetMessage(global::AuditData.Merge.Actions.BaseAction.MessageTypes.ErrorMessage,
                                string.Format("{0}: Variable mit dem Wert '{1}' konnte nicht zugeordnet werden.",
                                (loValueAction.ActionTargetPath + "|" + loValueAction.Item.Name).Trim('|'),
                                ((BaseClassVariableItem)(loValueAction.Item)).ValueDisplayString(null)
                                ));
                        loResult.NotFoundActions.Add(loValueAction);
                    }
                }
                else
                {

                    // The path does not resolve to a branch below the target; the message text is
                    // the same as for a missing child.
                    loValueAction.SetMessage(global::AuditData.Merge.Actions.BaseAction.MessageTypes.ErrorMessage,
                                string.Format("{0}: Variable mit dem Wert '{1}' konnte nicht zugeordnet werden.",
                                (loValueAction.ActionTargetPath + "|" + loValueAction.Item.Name).Trim('|'),
                                ((BaseClassVariableItem)(loValueAction.Item)).ValueDisplayString(null)
                                ));

                    loResult.NotFoundActions.Add(loValueAction);
                }
            }

            return loResult;
        }

    }
}
