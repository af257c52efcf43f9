#region NAMESPACES
using System;

using ValbeTo;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using ExpressionEvaluator.Variables;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// DatasetTransaction for merging the values. In comparison to SynchronizeAction, this one is on the frontliner level.
    /// </summary>
    public sealed class ValueAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            None = 0,
            /// <summary>
            /// Bit flags; unlike the other actions, 8 and 64 are also defined here.
            /// </summary>
            IgnoreAllTimeStamps = 1, // Overwrite Target Some Value, no matter of time stamps
            SetMergeTimeAsTimeStamps = 2, // Set DateTime to DateTime.Now
            SkipEmptySourceAssigments = 4, // Do not execute when Action Item has no assignment value
            DontMergeSourceImportFlag = 8, // Do not Merge Source Import Flag
            SetMergeUserAsReporter = 16, // Set exporter user
            IgnoreTargetItemName = 32, // IgnoreTargetItemName
            /// <summary>
            /// Setting this bit turns the sign inversion off; by default inversion is applied.
            /// </summary>
            IgnoreInvertImportValue = 64, // Do not apply on numeric variable nodes where the invertimportvalue flag is set
        } // MergeOptions

        /// <summary>
        /// Merge Values using piOptions for def. of merge-commando.
        /// </summary>
        /// <param name="poTargetADNode"></param>
        /// <param name="psMergeWinUser"></param>
        /// <param name="piMergeOptions"></param>
        /// <param name="prResult"></param>
        public override bool MergeTo(BaseNode poTargetADNode, string psMergeWinUser, Int32 piMergeOptions, MergeResult prResult)
        {
            bool bSuccess = false;
            bSuccess = false;

            // Both casts run before any check, so a non-variable item throws here before any
            // message is set.
            BaseClassVariableItem oSourceItem = (BaseClassVariableItem)this.Item;
            BaseClassVariableItem oTargetItem = (BaseClassVariableItem)poTargetADNode.Item;

            // compare the actual target item name for equality with the source item name or if IgnoreTargetItemName merge option is set
            if (((piMergeOptions & (int)MergeOptions.IgnoreTargetItemName) == (int)MergeOptions.IgnoreTargetItemName) |
                (poTargetADNode.Item.Name.ToUpper().Equals(this.Item.Name.ToUpper())))
            {
                // Counted only after the name check passes, unlike the other actions, so name
                // mismatches are not in the total.
                prResult.TotalActionCount++;
                // Check if target node type is equal with source node type
                if (poTargetADNode.GetType().Equals(this.Node.GetType()))
                {
                    // Same type but not a variable node: no copy, no result list entry, yet true
                    // is returned.
                    if (Node is BaseClassVariableNode)
                    {
                        // Skip by default; a rule below must clear it explicitly.
                        bool bIgnoreThisAction = true; // canceling sentence until ignoring criteria is made. this valid for every sub section in merge step due to overwrite possiblility
                                                       // Overwrite all value action
                        if (((piMergeOptions & (int)MergeOptions.IgnoreAllTimeStamps)) == (int)MergeOptions.IgnoreAllTimeStamps)
                        {
                            bIgnoreThisAction = false;
                        }
                        // Normal time check (applys when overwrite flag not set)
                        else
                        {
                            // Strictly newer source only; equal timestamps keep the target value.
                            if (oTargetItem.ValueModifyDateTime < oSourceItem.ValueModifyDateTime)
                            {
                                bIgnoreThisAction = false;
                            }
                            else
                            {
                                this.MergeMessage = "Der Zeitstempel der Quelle ist nicht neuer.";
                            }
                        }

                        // Skip empty value assignment
                        if ((piMergeOptions & (int)MergeOptions.SkipEmptySourceAssigments) == (int)MergeOptions.SkipEmptySourceAssigments && oSourceItem.Assignment == null)
                        {
                            // Overrides the timestamp rule; a null source assignment would
                            // otherwise clear the target value.
                            bIgnoreThisAction = true;
                            this.MergeMessage = "In der Quelle wurde der Wert entfernt.";
                        }
                        if (bIgnoreThisAction == false)
                        {
                            // set timestamps depending on options set
                            DateTime olUpdateTime = oSourceItem.ValueModifyDateTime;
                            // Kept as the source timestamp unless merge time is requested.
                            if (((piMergeOptions & (int)MergeOptions.SetMergeTimeAsTimeStamps) == (int)MergeOptions.SetMergeTimeAsTimeStamps))
                                olUpdateTime = System.DateTime.Now;

                            // apply items assignment
                            oTargetItem.Assignment = oSourceItem.Assignment;
                            // Target and source share the same assignment object after the
                            // previous line, so the target gets its own copy before the sign
                            // change below.
                            if (((piMergeOptions & (int)MergeOptions.IgnoreInvertImportValue) != (int)MergeOptions.IgnoreInvertImportValue)
                                && (oTargetItem != null) && (oTargetItem.Assignment != null)
                                && (oTargetItem is NumericVariableItem) && ((NumericVariableItem)oTargetItem).InvertImportValue)
                            {
                                // Example: imported 150 becomes -150. The value must convert to
                                // decimal, otherwise Convert throws.
                                oTargetItem.Assignment = (ClassVariableAssignment)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(oSourceItem.Assignment), oSourceItem.Assignment.GetType());
                                oTargetItem.Assignment.Value = Convert.ToDecimal(oTargetItem.Assignment.Value) * (-1);
                            }
                            // Import flag and info
                            if (((piMergeOptions & (int)MergeOptions.DontMergeSourceImportFlag) == (int)MergeOptions.DontMergeSourceImportFlag))
                            {
                                // With this flag the target is always marked import-assigned,
                                // whatever the source said.
                                oTargetItem.IsImportAssigned = true;
                                oTargetItem.ImportInfo = oSourceItem.ImportInfo;
                            }
                            else
                            {
                                oTargetItem.IsImportAssigned = oSourceItem.IsImportAssigned;
                                oTargetItem.ImportInfo = oSourceItem.ImportInfo;
                            }
                            // Import source fields keep the source's original user and time even
                            // when the merge time or merge user is set below.
                            oTargetItem.ImportSourceWinLogin = oSourceItem.ValueModifyWinLogin;
                            oTargetItem.ImportSourceModifyDate = oSourceItem.ValueModifyDateTime;
                            oTargetItem.ValueModifyDateTime = olUpdateTime;
                            // use Export User from file then
                            if (((piMergeOptions & (int)MergeOptions.SetMergeUserAsReporter) == (int)MergeOptions.SetMergeUserAsReporter))
                            {
                                oTargetItem.ValueModifyWinLogin = psMergeWinUser;
                            }
                            else
                            {
                                oTargetItem.ValueModifyWinLogin = oSourceItem.ValueModifyWinLogin;
                            }

                            prResult.UpdatedItems.Add(oTargetItem);
                            prResult.UpdatedActions.Add(this);
                        }
                        else
                            prResult.SkippedActions.Add(this);
                    }// if target node is basclassvariablenode
                    bSuccess = true;
                }
                else
                {
                    // Path trimmed of '|' so an empty ActionTargetPath gives just the item name.
                    // The second path needs a declaration node whose root is a ClassTreeRootNode.
                    SetMessage(MessageTypes.ErrorMessage, string.Format("{0}: Ziel-Datentyp für Variable '{1}' stimmt nicht überein. Der Wert '{2}' wurde aus dem Datenset nicht übernommen.", (this.ActionTargetPath + "|" + this.Item.Name).Trim('|'),
                        ((ClassTreeRootNode)oTargetItem.DeclarationNode.RootNode).GetClassPath(oTargetItem, false) + "|" + poTargetADNode.Item.Name, ((BaseClassVariableItem)Item).ValueDisplayString(null)));
                    prResult.NotFoundActions.Add(this);
                }
            }
            else
            {
                // Same message layout as the type mismatch, to report both cases the same way.
                SetMessage(MessageTypes.ErrorMessage, string.Format("{0}: Ziel-Variablenname '{1}' stimmt nicht überein. Der Wert '{2}' wurde aus dem Datenset nicht übernommen.", (this.ActionTargetPath + "|" + this.Item.Name).Trim('|'),
                    ((ClassTreeRootNode)oTargetItem.DeclarationNode.RootNode).GetClassPath(oTargetItem, false) + "|" + poTargetADNode.Item.Name, ((BaseClassVariableItem)Item).ValueDisplayString(null)));
                prResult.NotFoundActions.Add(this);
            }
            return bSuccess;
        } // MergeTo()

        /// <summary>
        /// Clone and init node and items within this action's member fields for later merge step
        /// </summary>
        /// <param name="poADNode"></param>
        public override void InitNodeAndItem(BaseNode poADNode)
        {
            // Clone node
            Node = (BaseNode)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode), poADNode.GetType());
            // Clone Item and reset permissons avoiding large data set
            Item = (BaseItem)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode.Item), poADNode.Item.GetType());
            // Permissions are dropped so the clone does not carry large permission data into the
            // dataset.
            Item.Permissions = null;
        } // InitNodeAndItem()

        /// <summary>
        /// Clone and init node and items within this action's member fields for later merge step using a function.
        /// </summary>
        /// <param name="poADNode"></param>
        public void InitNodeAndItemFromFunction(BaseClassFunctionNode poADNode, string psExportWinUser, DateTime pdExportDateTime)
        {
            // Convert Function item to plain variable item
            BaseClassFunctionItem oAbstractItem = (BaseClassFunctionItem)poADNode.Item;
            // The result may be null; the value is then stored as null rather than defaulted.
            AbstractVariable oResult = oAbstractItem.GetMethodResult();
            if (poADNode is NumericFunctionNode)
            {
                // The node only fixes the type for the type check in MergeTo; its contents are
                // unused.
                Node = new NumericVariableNode(); // dummy
                Item = new NumericVariableItem();
                Item.Name = oAbstractItem.Name;
                ((NumericVariableItem)Item).Assignment = new ClassVariableAssignment();
                ((NumericVariableItem)Item).Assignment.Value = (oResult != null) ? oResult.Value : null;// 0 is in fact a value
                ((NumericVariableItem)Item).ValueModifyDateTime = pdExportDateTime;
                ((NumericVariableItem)Item).ValueModifyWinLogin = psExportWinUser;
            } // Numeric
            else if (poADNode is StringFunctionNode)
            {
                Node = new StringVariableNode(); // dummy
                Item = new StringVariableItem();
                Item.Name = oAbstractItem.Name;
                ((StringVariableItem)Item).Assignment = new ClassVariableAssignment();
                ((StringVariableItem)Item).Assignment.Value = (oResult != null) ? oResult.Value : null;// 0 is in fact a value
                ((StringVariableItem)Item).ValueModifyDateTime = pdExportDateTime;
                ((StringVariableItem)Item).ValueModifyWinLogin = psExportWinUser;
            } // String
            else if (poADNode is BooleanFunctionNode)
            {
                Node = new BooleanVariableNode(); // dummy
                Item = new BooleanVariableItem();
                Item.Name = oAbstractItem.Name;
                ((BooleanVariableItem)Item).Assignment = new ClassVariableAssignment();
                ((BooleanVariableItem)Item).Assignment.Value = (oResult != null) ? oResult.Value : null;// 0 is in fact a value
                ((BooleanVariableItem)Item).ValueModifyDateTime = pdExportDateTime;
                ((BooleanVariableItem)Item).ValueModifyWinLogin = psExportWinUser;
            } // Boolean
            else if (poADNode is DateTimeFunctionNode)
            {
                Node = new DateTimeVariableNode(); // dummy
                Item = new DateTimeVariableItem();
                Item.Name = oAbstractItem.Name;
                ((DateTimeVariableItem)Item).Assignment = new ClassVariableAssignment();
                ((DateTimeVariableItem)Item).Assignment.Value = (oResult != null) ? oResult.Value : null;// 0 is in fact a value
                ((DateTimeVariableItem)Item).ValueModifyDateTime = pdExportDateTime;
                ((DateTimeVariableItem)Item).ValueModifyWinLogin = psExportWinUser;
            } // Datetime
            else
            {
                // Export everything else as string
                Node = new StringVariableNode(); // dummy
                // Function kinds not matched above are exported as string variables.
                Item = new StringVariableItem();
                Item.Name = oAbstractItem.Name;
                ((StringVariableItem)Item).Assignment = new ClassVariableAssignment();
                ((StringVariableItem)Item).Assignment.Value = (oResult != null) ? oResult.Value : null;// 0 is in fact a value
                ((StringVariableItem)Item).ValueModifyDateTime = pdExportDateTime;
                ((StringVariableItem)Item).ValueModifyWinLogin = psExportWinUser;
            } // all other functions
            // Timestamp and user come from the export, not from when the function value last
            // changed.
            Item.Description = "Umgewandeltes Funktionsergebnis in eine Variable. Zeitstempel und Benutzername wurden auf den Exportierenden gesetzt.";
            Item.Permissions = null;
        } // InitNodeAndItemFromFunction()
    } // ValueAction
} // AuditData.Merge.Actions
