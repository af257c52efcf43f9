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
    /// DatasetTransaction for merging the permissions. In comparison to SynchronizeAction this one is on the frontliner level.
    /// </summary>
    public sealed class PermissionAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            /// <summary>
            /// No options; piMergeOptions is ignored by this action.
            /// </summary>
            None = 0,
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
                    // Casts are only reached for BaseClassVariableNode targets; the source clone
                    // must also be a BaseClassVariableItem or this throws.
                    BaseClassVariableItem oSourceItem = (BaseClassVariableItem)this.Item;
                    BaseClassVariableItem oTargetItem = (BaseClassVariableItem)poTargetADNode.Item;

                    // only overwrite permissions
                    oTargetItem.Permissions = oSourceItem.Permissions;

                    // A name match on a non-variable node falls through: false is returned and the
                    // action lands in no result list.
                    bSuccess = true;
                    prResult.UpdatedActions.Add(this);
                    prResult.UpdatedItems.Add(oTargetItem);
                } // if Types match
            }
            else
            {
                // Only name mismatches are reported as not found.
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
            // Clears everything except permissions so the exported item carries only what this
            // action merges.
            oItem.Assignment = null;
            // default(DateTime) is DateTime.MinValue, the earliest possible timestamp.
            oItem.CommentModifyDateTime = new DateTime();
            oItem.CommentModifyWinLogin = "";
            oItem.ExternalReferencesModifyDateTime = new DateTime();
            oItem.ExternalReferencesModifyWinLogin = "";
            oItem.NoteModifyDateTime = new DateTime();
            oItem.NoteModifyWinLogin = "";
            oItem.ValueModifyDateTime = new DateTime();
            oItem.ValueModifyWinLogin = "";
            // Zeroed along with the other fields; only Permissions is read in MergeTo.
            oItem.PredictedEffortHours = 0;
            oItem.Description = "";
        } // InitNodeAndItem()
    } // PermissionAction
} // AuditData.Merge.Actions
