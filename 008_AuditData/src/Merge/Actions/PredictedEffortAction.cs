#region NAMESPACES
using System;

using ValbeTo;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// DatasetTransaction for merging the predicted effort. In comparison to SynchronizeAction this one is on the frontliner level.
    /// </summary>
    public sealed class PredictedEffortAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            None = 0,
            /// <summary>
            /// Without this bit a nonzero target effort is never replaced.
            /// </summary>
            OverwriteExistingEfforts = 1, // Overwrite existing efforts
            /// <summary>
            /// Without this bit a zero source effort is never imported.
            /// </summary>
            ImportZeroEfforts = 2, // Import zero efforts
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
            // Counted before the name check, so mismatches count too.
            prResult.TotalActionCount++;

            // compare name
            if (poTargetADNode.Item.Name.ToUpper().Equals(this.Item.Name.ToUpper()))
            {
                // check if target node is a variable node
                if ((poTargetADNode is BaseClassVariableNode))
                {
                    BaseClassVariableItem oSourceItem = (BaseClassVariableItem)this.Item;
                    BaseClassVariableItem oTargetItem = (BaseClassVariableItem)poTargetADNode.Item;

                    // Both rules below can only set the skip, never clear it; either one alone is
                    // enough to skip.
                    bool bSkip = false;

                    // Ignores the source predicted efforts if the already existing predicted efforts (in the target node) are not equal to zero.
                    if ((piMergeOptions & (int)MergeOptions.OverwriteExistingEfforts) != (int)MergeOptions.OverwriteExistingEfforts && oTargetItem.PredictedEffortHours != 0)
                    {
                        // Example: target 4 h, source 6 h, no options set: skipped, target stays 4
                        // h.
                        bSkip = true;
                    }

                    // Ignores the source predicted efforts if the source predicted efforts are equal to zero, overwrites with import otherwise.
                    if ((piMergeOptions & (int)MergeOptions.ImportZeroEfforts) != (int)MergeOptions.ImportZeroEfforts && oSourceItem.PredictedEffortHours == 0)
                    {
                        // Example: target 0 h, source 0 h, no options set: skipped; with
                        // ImportZeroEfforts the 0 is written.
                        bSkip = true;
                    }

                    if (!bSkip)
                    {
                        // No timestamp or user is recorded for effort changes.
                        oTargetItem.PredictedEffortHours = oSourceItem.PredictedEffortHours;

                        prResult.UpdatedActions.Add(this);
                        prResult.UpdatedItems.Add(oTargetItem);
                    }
                    else
                    {
                        prResult.SkippedActions.Add(this);
                    }

                    // A name match on a non-variable node returns false and is in no result list.
                    bSuccess = true;
                } // if Types match
            }
            else
            {
                prResult.NotFoundActions.Add(this);
                this.MergeMessage = "Zielelement nicht gefunden.";
            }
            return bSuccess;
        } // MergeTo()

        /// <summary>
        /// Clone and reset node field.
        /// </summary>
        /// <param name="poADNode"></param>
        public override void InitNodeAndItem(BaseNode poADNode)
        {
            // Ignore Node and Path. This action type only exports items.
            // Clone Item
            this.Item = (BaseItem)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode.Item), poADNode.Item.GetType());
            // Removing Assignment
            BaseClassVariableItem oItem = (BaseClassVariableItem)this.Item;
            // Unlike PermissionAction, permissions are dropped here and PredictedEffortHours is
            // kept, the only data MergeTo reads.
            oItem.Permissions = null;
            oItem.Assignment = null;
            oItem.CommentModifyDateTime = new DateTime();
            oItem.CommentModifyWinLogin = "";
            oItem.ExternalReferencesModifyDateTime = new DateTime();
            oItem.ExternalReferencesModifyWinLogin = "";
            oItem.NoteModifyDateTime = new DateTime();
            oItem.NoteModifyWinLogin = "";
            oItem.ValueModifyDateTime = new DateTime();
            oItem.ValueModifyWinLogin = "";
            oItem.Description = "";
            oItem.NullButtonCaption = "";
        } // InitNodeAndItem()
    } // PredictedEffortAction
} // AuditData.Merge.Actions
