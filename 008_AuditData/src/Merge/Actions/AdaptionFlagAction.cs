#region NAMESPACES
using System;

using ValbeTo;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// DatasetTransaction for merging the adaption flags. In comparison to SynchronizeAction this one is on the frontliner level.
    /// </summary>
    public sealed class AdaptionFlagAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            None = 0,
            /// <summary>
            /// Same bit layout as the other actions' options; bit 8 is left free.
            /// </summary>
            IgnoreAllTimeStamps = 1, // Overwrite Target Some Value, no matter of time stamps
            SetMergeTimeAsTimeStamps = 2, // Set DateTime to DateTime.Now
            SkipEmptySourceAssigments = 4, // Do not execute when Action Item has no assignment value
            SetMergeUserAsReporter = 16, // Set exporter user
            IgnoreTargetItemName = 32, // Ignore Item Name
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
            // Incremented before the name check, so mismatches count toward the total too.
            prResult.TotalActionCount++;

            // cache the source node item
            BaseItem oSourceItem = this.Item;
            // Used without a null check; a target node with no item throws here or in the name
            // comparison.
            BaseItem oTargetItem = poTargetADNode.Item;

            // compare the actual target item name for equality with the source item name or if IgnoreTargetItemName merge option is set
            if (((piMergeOptions & (int)MergeOptions.IgnoreTargetItemName) == (int)MergeOptions.IgnoreTargetItemName) |
                (poTargetADNode.Item.Name.ToUpper().Equals(this.Item.Name.ToUpper())))
            {
                {
                    // Default is skip; the timestamp rule or the ignore flag must clear it
                    // explicitly.
                    bool bIgnoreThisAction = true; // cancel assuming this action will be ignored (overwrite judgement possible at every level)
                                                   // DateTime overwrite rule
                    if (((piMergeOptions & (int)MergeOptions.IgnoreAllTimeStamps) == (int)MergeOptions.IgnoreAllTimeStamps))
                    {
                        bIgnoreThisAction = false;
                    }
                    // normal rule (Target: Dated before Source)
                    else
                    {
                        // Equal timestamps count as not newer, so the target keeps its flags.
                        if (oTargetItem.AdaptionFlagsModifyDateTime < oSourceItem.AdaptionFlagsModifyDateTime)
                        {
                            bIgnoreThisAction = false;
                        }
                        else
                        {
                            // Set Information
                            this.MergeMessage = "Der Zeitstempel in der Quelle ist nicht neuer.";
                        }
                    }

                    // Skip empty value assignment
                    if ((piMergeOptions & (int)MergeOptions.SkipEmptySourceAssigments) == (int)MergeOptions.SkipEmptySourceAssigments && !oSourceItem.HasAdaptionFlags())
                    {
                        // Overrides the timestamp outcome, including when IgnoreAllTimeStamps
                        // cleared the skip.
                        bIgnoreThisAction = true;
                        this.MergeMessage = "Flags in der Quelle nicht gesetzt.";
                    }

                    if (bIgnoreThisAction == false)
                    {
                        // overwrite target timestamp?
                        DateTime olUpdateTime = oSourceItem.AdaptionFlagsModifyDateTime;
                        // Otherwise the source timestamp is carried over unchanged.
                        if (((piMergeOptions & (int)MergeOptions.SetMergeTimeAsTimeStamps) == (int)MergeOptions.SetMergeTimeAsTimeStamps))
                            olUpdateTime = DateTime.Now;

                        // Assigns the source value directly; this action's Item is a serialized
                        // clone made in InitNodeAndItem.
                        oTargetItem.AdaptionFlags = oSourceItem.AdaptionFlags;
                        oTargetItem.AdaptionFlagsModifyDateTime = olUpdateTime;
                        // use Export User from file then
                        if (((piMergeOptions & (int)MergeOptions.SetMergeUserAsReporter) == (int)MergeOptions.SetMergeUserAsReporter))
                        {
                            oTargetItem.AdaptionFlagsModifyWinLogin = psMergeWinUser;
                        }
                        else
                        {
                            oTargetItem.AdaptionFlagsModifyWinLogin = oSourceItem.AdaptionFlagsModifyWinLogin;
                        }

                        prResult.UpdatedActions.Add(this);
                        prResult.UpdatedItems.Add(oTargetItem);
                    }
                    else
                    {
                        prResult.SkippedActions.Add(this);
                    }
                    // Skipped actions also return true; only a name mismatch returns false.
                    bSuccess = true;
                }
            }
            else
            {
                // Formats the node type, not the item name, into the message.
                SetMessage(MessageTypes.ErrorMessage, string.Format("Zielelementname '{0}' für Abschnitt stimmt nicht überein. Der Abschnitt wurde aus dem Datenset nicht übernommen.",
                    poTargetADNode.GetType().ToString()));
                prResult.NotFoundActions.Add(this);
            }
            return bSuccess;
        } // MergeTo()

        /// <summary>
        /// Clone and reset node field.
        /// </summary>
        /// <param name="poADNode"></param>
        public override void InitNodeAndItem(BaseNode poADNode)
        {
            // Clone node
            this.Node = (BaseNode)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode), poADNode.GetType());
            // Clone Item
            this.Item = (BaseItem)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode.Item), poADNode.Item.GetType());
            // Erzeugt nur unnötige Daten
            this.Item.Permissions = null;
        } // InitNodeAndItem()
    } // AdaptionFlagAction
} // AuditData.Merge.Actions
