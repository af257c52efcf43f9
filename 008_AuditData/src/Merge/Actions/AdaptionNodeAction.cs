/*
 * Holds a detached copy of one adaption paragraph node and its item, together with the key of its
 * source parent and its position there, so the paragraph can be recreated in or merged into a
 * target document tree. InitNodeAndItem fills Node and Item first; CreateAsNewNode and MergeTo
 * read both, so it has to run before either of them. CreateAsNewNode always builds a new item and
 * node, while MergeTo changes an existing target node only when the timestamp rules allow it. Both
 * copy modify date, login, deleted state and adaptions from the source item, place the node under
 * ParentKey at IndexPosition (or at root index 0 if that parent is not usable), and record the
 * outcome in the shared MergeResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

using ValbeTo;
using AuditData;
using AuditData.Handler;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;


using auditDAO;
using auditDAO.Records;

namespace AuditData.Merge.Actions
{
    [Serializable]
    public sealed class AdaptionNodeAction : BaseAction
    {
        /// <summary>
        /// Bit flags that callers pass as the int piMergeOptions and that are tested with a bitwise
        /// AND; for example, 3 sets both IgnoreAllTimeStamps and SetMergeTimeAsTimeStamps.
        /// </summary>
        [Flags]
        public enum MergeOptions
        {
            None = 0,
            IgnoreAllTimeStamps = 1,
            SetMergeTimeAsTimeStamps = 2
        }

        /// <summary>
        /// Key of the node that was the parent in the source tree; it is compared with the target
        /// parent's key to decide between moving the node and only reordering it.
        /// </summary>
        public Guid ParentKey;
        /// <summary>
        /// Wanted child position under the parent; when reordering inside the same parent it is
        /// capped at the child count.
        /// </summary>
        public int IndexPosition;

        /// <summary>
        /// Creates the paragraph in the target datastore and document tree and always returns true;
        /// the outcome is recorded in CreatedActions and UpdatedItems.
        /// </summary>
        public bool CreateAsNewNode(Datastore poDatastoreHandler, DocumentTree poDocumentTreeHandler,
            string psMergeWinUser, int piMergeOptions, MergeResult prResult)
        {
            // Counted before anything else, so every call adds one to the total.
            prResult.TotalActionCount++;

            DatastoreItems.BaseItem loTargetItem = null;

            //Anlage im Bericht immer mit identischem Schlüssel einfügen!!
            loTargetItem = poDatastoreHandler.CreateNewItem(typeof(AdaptionParagraphItem), this.Item.Key);

            loTargetItem.Name = this.Item.Name;
            loTargetItem.Text = this.Item.Text;


            TreeNodes.BaseNode loTargetNode = new AdaptionParagraphNode();
            loTargetNode.Key = this.Node.Key;
            // The node returned by CreateNewDeclarationNodeWith replaces the local one, and all
            // later steps work on that returned node.
            loTargetNode = loTargetItem.CreateNewDeclarationNodeWith(loTargetNode);

            //Kopiere Itemreferenze aus ProxyNode in den neuen Item
            loTargetNode.ItemRefHandler = new ItemRefHandler();
            loTargetNode.ItemRefHandler.Reference = new KeyValuePair<Guid, DatastoreItems.BaseItem>(loTargetItem.Key,loTargetItem);

            // The node is first appended to the root; the steps below then move it to its real
            // place.
            poDocumentTreeHandler.RootNode.AddNode(loTargetNode);

            // Both casts throw if either item is not an AdaptionParagraphItem.
            AdaptionParagraphItem loNewItem = ((AdaptionParagraphItem)loTargetNode.Item);
            AdaptionParagraphItem loSrcItem = ((AdaptionParagraphItem)this.Item);



            DateTime dtModifyDate = loSrcItem.ModifyDate;
            // Options 2 or 3 stamp the new item with the current time; options 0 or 1 keep the
            // source date.
            if ((piMergeOptions & (int)AdaptionNodeAction.MergeOptions.SetMergeTimeAsTimeStamps) == (int)AdaptionNodeAction.MergeOptions.SetMergeTimeAsTimeStamps)
            {
                dtModifyDate = DateTime.Now;
            }

            loNewItem.ModifyDate = dtModifyDate;
            loNewItem.ModifyWinLogin = loSrcItem.ModifyWinLogin;
            loNewItem.DeletedState = loSrcItem.DeletedState;
            loNewItem.Adaptions = loSrcItem.Adaptions;

            //Ziel Eltern ist nicht gleich Quelle Eltern
            Guid loTestParentKey = loNewItem.DeclarationNode.ParentNode.Key;
            // Right after AddNode the parent is the root, so this branch runs whenever ParentKey
            // is not the root's key.
            if (!loTestParentKey.Equals(this.ParentKey))
            {
                TreeNodes.BaseNode loParentNode = loTargetNode.RootNode.Tree.GetNodeByKey(this.ParentKey);

                //Quelle gefunden ?
                if ((loParentNode != null) && (loParentNode is BaseBranchNode) && loParentNode.AppendAllowed(typeof(AdaptionParagraphNode)))
                {
                    loNewItem.DeclarationNode.MoveNode((BaseBranchNode)loParentNode, 
                        this.IndexPosition //Achtung: Braucht den Index, da NewAppendNode einen fixen index braucht.
                        ); 
                }
                else
                {
                    //Quelle nicht gefunden, dann beim RootNode anfügen.
                    loNewItem.DeclarationNode.MoveNode(loTargetNode.RootNode, 0); //Achtung: Braucht den Index, da NewAppendNode einen fixen index braucht.
                }
            }
            else
            {
                // The node is removed before the index is capped, so the count is one less.
                // Example: three children, node at 0, IndexPosition 5: after removal the count is
                // 2, 5 > 2, so it is inserted at 2, the end.
                if (loNewItem.DeclarationNode.ParentNode.Nodes.IndexOf(loNewItem.DeclarationNode) != this.IndexPosition)
                {
                    loNewItem.DeclarationNode.ParentNode.Nodes.Remove(loNewItem.DeclarationNode);
                    int liIndex = this.IndexPosition;
                    if (this.IndexPosition > loNewItem.DeclarationNode.ParentNode.Nodes.Count)
                    {
                         liIndex = loNewItem.DeclarationNode.ParentNode.Nodes.Count;
                    }
                    loNewItem.DeclarationNode.ParentNode.Nodes.Insert(liIndex, loNewItem.DeclarationNode);
                }
            }

            this.MergeMessage = "Abschnitt im Ziel angelegt.";

            // Both the item and this action are reported; the action goes to CreatedActions, not
            // UpdatedActions.
            prResult.UpdatedItems.Add(loNewItem);
            prResult.CreatedActions.Add(this);

            return true;
        }

        /// <summary>
        /// Updates the existing paragraph at poTargetADNode. It returns true whether the paragraph
        /// is updated (UpdatedActions) or skipped (SkippedActions).
        /// </summary>
        public override bool MergeTo(TreeNodes.BaseNode poTargetADNode, string psMergeWinUser, int piMergeOptions, MergeResult prResult)
        {
            bool lbResult = false;
            lbResult = false;

            prResult.TotalActionCount++;

            AdaptionParagraphItem loCurrentItem = (AdaptionParagraphItem)poTargetADNode.Item;
            AdaptionParagraphItem loSrcItem = (AdaptionParagraphItem)this.Item;


            bool lbUpdate = false;

            // IgnoreAllTimeStamps forces the update; otherwise the source must be strictly newer,
            // so equal dates are skipped with a message.
            if ((piMergeOptions & (int)AdaptionNodeAction.MergeOptions.IgnoreAllTimeStamps) == (int)AdaptionNodeAction.MergeOptions.IgnoreAllTimeStamps)
            {
                lbUpdate = true;
            }
            else
            {
                if (loCurrentItem.ModifyDate < loSrcItem.ModifyDate)
                {
                    lbUpdate = true;
                }
                else
                {
                    this.MergeMessage = "Der Zeitstempel in der Quelle ist nicht neuer.";
                }
            }

            if (lbUpdate)
            {
                DateTime dtModifyDate = loSrcItem.ModifyDate;
                // Same timestamp rule as in CreateAsNewNode: the merge time replaces the source
                // date only when bit 2 is set.
                if ((piMergeOptions & (int)AdaptionNodeAction.MergeOptions.SetMergeTimeAsTimeStamps) == (int)AdaptionNodeAction.MergeOptions.SetMergeTimeAsTimeStamps)
                {
                    dtModifyDate = DateTime.Now;
                }

                loCurrentItem.ModifyDate = dtModifyDate;
                loCurrentItem.ModifyWinLogin = loSrcItem.ModifyWinLogin;
                loCurrentItem.DeletedState = loSrcItem.DeletedState;
                loCurrentItem.Adaptions = loSrcItem.Adaptions;

                //Ziel Eltern ist nicht gleich Quelle Eltern
                if (!loCurrentItem.DeclarationNode.ParentNode.Key.Equals(this.ParentKey))
                {
                    TreeNodes.BaseNode loParentNode = poTargetADNode.RootNode.Tree.GetNodeByKey(this.ParentKey);

                    //Quelle gefunden ?
                    if ((loParentNode != null) && (loParentNode is BaseBranchNode))
                    {
                        loCurrentItem.DeclarationNode.MoveNode((BaseBranchNode)loParentNode, 
                            this.IndexPosition //Achtung: Braucht den Index, da NewAppendNode einen fixen index braucht.
                            ); 
                    }
                    else
                    {
                        //Quelle nicht gefunden, dann beim RootNode anfügen.
                        loCurrentItem.DeclarationNode.MoveNode(poTargetADNode.RootNode, 0); //Achtung: Braucht den Index, da NewAppendNode einen fixen index braucht.
                    }
                }
                else
                {
                    // Same remove, cap and insert sequence as in CreateAsNewNode, so the cap is
                    // checked against the count without this node.
                    if (loCurrentItem.DeclarationNode.ParentNode.Nodes.IndexOf(loCurrentItem.DeclarationNode) != this.IndexPosition)
                    {
                        loCurrentItem.DeclarationNode.ParentNode.Nodes.Remove(loCurrentItem.DeclarationNode);
                        int liIndex = this.IndexPosition;
                        if (this.IndexPosition > loCurrentItem.DeclarationNode.ParentNode.Nodes.Count)
                        {
                            liIndex = loCurrentItem.DeclarationNode.ParentNode.Nodes.Count;
                        }
                        loCurrentItem.DeclarationNode.ParentNode.Nodes.Insert(liIndex, loCurrentItem.DeclarationNode);
                    }
                }

  
                this.MergeMessage = "Abschnitt im Ziel aktualisiert.";

                prResult.UpdatedItems.Add(loCurrentItem);
                prResult.UpdatedActions.Add(this);
                lbResult = true;

            }
            else
            {
                // A skipped update still counts as a handled action and returns true.
                prResult.SkippedActions.Add(this);
                lbResult = true;
            }


            return lbResult;


        }




        /// <summary>
        /// Round-trips the node and its item separately through XMLFunctions string form, each with
        /// its runtime type, so that the action holds its own objects rather than the tree's.
        /// </summary>
        public override void InitNodeAndItem(TreeNodes.BaseNode poADNode)
        {
            this.Node = (TreeNodes.BaseNode)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode), poADNode.GetType());
            this.Item = (DatastoreItems.BaseItem)XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poADNode.Item), poADNode.Item.GetType());
            //need remove AccessRule Permissions prop. this anonymousType not support by XMLFunctions.StringToObject anymore
            this.Item.Permissions = null;
        }



    }
}
