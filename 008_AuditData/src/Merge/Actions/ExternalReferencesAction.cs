#region NAMESPACES
using System;

using ValbeTo;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// DatasetTransaction for merging the external references. In comparison to SynchronizeAction this one is on the frontliner level.
    /// </summary>
    public sealed class ExternalReferencesAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            /// <summary>
            /// Flag values combine bitwise; 8 is not used here but is taken by ValueAction for the
            /// same option set, so masks stay comparable across actions.
            /// </summary>
            None = 0,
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
            // Counted before any check, so every call adds to the total whether it updates, skips
            // or fails on name or access.
            prResult.TotalActionCount++;

            // cache the source node item
            BaseItem oSourceItem = this.Item;
            // Target item is read without a null check; the name comparison below also
            // dereferences both names.
            BaseItem oTargetItem = poTargetADNode.Item;

            // compare the actual target item name for equality with the source item name or if IgnoreTargetItemName merge option is set
            if (((piMergeOptions & (int)MergeOptions.IgnoreTargetItemName) == (int)MergeOptions.IgnoreTargetItemName) |
                (poTargetADNode.Item.Name.ToUpper().Equals(this.Item.Name.ToUpper())))
            {
                // check node access right
                if (poTargetADNode.Item.CanAddExternalReferences())
                {
                    // Starts as ignored so that only an explicit rule below can enable the copy.
                    bool bIgnoreThisAction = true; // cancel assuming this action will be ignored (overwrite judgement possible at every level)
                                                   // DateTime overwrite rule
                    if (((piMergeOptions & (int)MergeOptions.IgnoreAllTimeStamps) == (int)MergeOptions.IgnoreAllTimeStamps))
                    {
                        bIgnoreThisAction = false;
                    }
                    // normal rule (Target: Dated before Source)
                    else
                    {
                        // Strictly older only: equal timestamps leave the target untouched, so
                        // re-running the same merge is a no-op.
                        if (oTargetItem.GetExternalReferencesModifyDate() < oSourceItem.GetExternalReferencesModifyDate())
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
                    if ((piMergeOptions & (int)MergeOptions.SkipEmptySourceAssigments) == (int)MergeOptions.SkipEmptySourceAssigments && !oSourceItem.HasExternalReferences())
                    {
                        // Runs after the timestamp rule and overrides it, so an empty source is
                        // skipped even when IgnoreAllTimeStamps is set.
                        bIgnoreThisAction = true;
                        this.MergeMessage = "Externe Referenzen in der Quelle nicht gesetzt.";
                    }

                    if (bIgnoreThisAction == false)
                    {
                        // overwrite target timestamp?
                        DateTime olUpdateTime = oSourceItem.GetExternalReferencesModifyDate();
                        // Without this flag the target gets the source's own timestamp, keeping
                        // later timestamp comparisons consistent across datasets.
                        if (((piMergeOptions & (int)MergeOptions.SetMergeTimeAsTimeStamps) == (int)MergeOptions.SetMergeTimeAsTimeStamps))
                            olUpdateTime = DateTime.Now;

                        oTargetItem.SetExternalReferences(oSourceItem.GetExternalReferences());
                        // Timestamp is written after the references so both describe the same
                        // update.
                        oTargetItem.SetExternalReferencesModifyDate(olUpdateTime);
                        // use Export User from file then
                        if (((piMergeOptions & (int)MergeOptions.SetMergeUserAsReporter) == (int)MergeOptions.SetMergeUserAsReporter))
                        {
                            oTargetItem.SetExternalReferencesWinLogin(psMergeWinUser);
                        }
                        else
                        {
                            oTargetItem.SetExternalReferencesWinLogin(oSourceItem.GetExternalReferencesWinLogin());
                        }

                        prResult.UpdatedActions.Add(this);
                        prResult.UpdatedItems.Add(oTargetItem);
                    }
                    else
                    {
                        // A skip still counts as success; false is returned only when name or
                        // access checks fail.
                        prResult.SkippedActions.Add(this);
                    }
                    bSuccess = true;
                }
                else
                {
                    // The message shows the node type name, not the item name.
                    SetMessage(MessageTypes.ErrorMessage, string.Format("Zielelementtyp '{0}' für externe Referenzen ist nicht erlaubt. Die  externen Referenzen wurde aus dem Datenset nicht übernommen.",
                        poTargetADNode.GetType().ToString()));
                    prResult.NotFoundActions.Add(this);
                }
            }
            else
            {
                SetMessage(MessageTypes.ErrorMessage, string.Format("Zielelementname '{0}' für  externe Referenzen stimmt nicht überein. Die externen Referenzen wurde aus dem Datenset nicht übernommen.",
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
    } // ExternalReferencesAction
} // AuditData.Merge.Actions
