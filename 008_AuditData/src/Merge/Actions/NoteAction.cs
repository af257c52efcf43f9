#region NAMESPACES
using System;

using ValbeTo;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
#endregion // NAMESPACES

namespace AuditData.Merge.Actions
{
    /// <summary>
    /// DatasetTransaction for merging the note. In comparison to SynchronizeAction this one is on the frontliner level.
    /// </summary>
    public sealed class NoteAction : BaseAction
    {
        /// <summary>
        /// Options within MergeOption field for Merge Action.
        /// </summary>
        public enum MergeOptions
        {
            None = 0,
            /// <summary>
            /// Options are bit flags and may be OR-combined; 8 is unused in this action.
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
            // Every call is counted, including those that fail the name check.
            prResult.TotalActionCount++;

            // cache the source node item
            BaseItem oSourceItem = this.Item;
            // Target item is dereferenced below without a null check.
            BaseItem oTargetItem = poTargetADNode.Item;

            // compare the actual target item name for equality with the source item name or if IgnoreTargetItemName merge option is set
            if (((piMergeOptions & (int)MergeOptions.IgnoreTargetItemName) == (int)MergeOptions.IgnoreTargetItemName) |
                (poTargetADNode.Item.Name.ToUpper().Equals(this.Item.Name.ToUpper())))
            {
                {
                    // Skip is the default until a rule below clears it.
                    bool bIgnoreThisAction = true; // cancel assuming this action will be ignored (overwrite judgement possible at every level)
                                                   // DateTime overwrite rule
                    if (((piMergeOptions & (int)MergeOptions.IgnoreAllTimeStamps) == (int)MergeOptions.IgnoreAllTimeStamps))
                    {
                        bIgnoreThisAction = false;
                    }
                    // normal rule (Target: Dated before Source)
                    else
                    {
                        // Only a strictly newer source note replaces the target; equal times keep
                        // the target.
                        if (oTargetItem.NoteModifyDateTime < oSourceItem.NoteModifyDateTime)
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
                    if ((piMergeOptions & (int)MergeOptions.SkipEmptySourceAssigments) == (int)MergeOptions.SkipEmptySourceAssigments && !oSourceItem.HasNote())
                    {
                        // Checked last so it wins over both timestamp outcomes.
                        bIgnoreThisAction = true;
                        this.MergeMessage = "Notiz in der Quelle nicht vorhanden.";
                    }

                    if (bIgnoreThisAction == false)
                    {
                        // overwrite target timestamp?
                        DateTime olUpdateTime = oSourceItem.NoteModifyDateTime;
                        // Keeps the source timestamp unless the merge time is requested.
                        if (((piMergeOptions & (int)MergeOptions.SetMergeTimeAsTimeStamps) == (int)MergeOptions.SetMergeTimeAsTimeStamps))
                            olUpdateTime = DateTime.Now;

                        oTargetItem.Note = oSourceItem.Note;
                        // Note and timestamp are set together so the next merge compares against
                        // the imported time.
                        oTargetItem.NoteModifyDateTime = olUpdateTime;
                        // use Export User from file then
                        if (((piMergeOptions & (int)MergeOptions.SetMergeUserAsReporter) == (int)MergeOptions.SetMergeUserAsReporter))
                        {
                            oTargetItem.NoteModifyWinLogin = psMergeWinUser;
                        }
                        else
                        {
                            oTargetItem.NoteModifyWinLogin = oSourceItem.NoteModifyWinLogin;
                        }

                        prResult.UpdatedActions.Add(this);
                        prResult.UpdatedItems.Add(oTargetItem);
                    }
                    else
                    {
                        prResult.SkippedActions.Add(this);
                    }
                    // Reached for both update and skip, so false means only name mismatch.
                    bSuccess = true;
                }
            }
            else
            {
                // Unlike the other actions, no type or name is included in this message.
                SetMessage(MessageTypes.ErrorMessage, "Zielelementname für Notiz stimmt nicht überein. Die Notiz wurde aus dem Datenset nicht übernommen.");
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
    } // NoteAction
} // AuditData.Merge.Actions
