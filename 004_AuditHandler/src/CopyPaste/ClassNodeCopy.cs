using System;
using System.Collections.Generic;
using AuditData;
using AuditData.Handler;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using ValbeTo;

namespace AuditHandler.CopyPaste
{
    /// <summary>
    /// Copies a class node branch from one tree and pastes it under a branch of another tree,
    /// merging children by item name and integrating the copied items into the target datastore.
    /// </summary>
    public class ClassNodeCopy : BaseNodeCopy
    {
        private int miCopyNodePosition = -1;     //Index at COPYING source node
        private ClassNode ClassNodeCopyField;    //XML Copy of COPYINGNode
        private List<BaseItem> ItemCopies = new List<BaseItem>();
        public enum MergeModes                   //MergeMode at Node Level NodeCOPY == NodeTARGET
        {
            NoSet,                               //In case this mode ist set, we check the item name at node level (Replace: if name never found, Create: if name always found)
            Replace,                             //Replace TARGET-Node with COPY (Highest Priority)
            Create                               //Create Copy New in TARGET with new insert Key... All child nodes and subnodes are concerned by this setting.
        }

        /// <summary>
        /// A round trip through XML gives a detached deep copy, so pasted nodes and items share no
        /// references with the source.
        /// </summary>
        private object CreateInstanceCopyViaXML(object poObjectToCopy)
        {
            return XMLFunctions.StringToObject(XMLFunctions.ObjectToString(poObjectToCopy), poObjectToCopy.GetType());
        }

        //Constructor. Get the copies of the nodes in source tree
        public ClassNodeCopy(ClassNode poNodeToCopy)
        {
            // The source index is reused as the insert position on paste, clamped to the target's
            // child count, so the copy lands near its old place.
            miCopyNodePosition = poNodeToCopy.ParentNode.Nodes.IndexOf(poNodeToCopy);                      //Remember position of the source node
            // Item copies are taken from the live source before pasting, so later edits to the
            // source tree do not change what gets pasted.
            CreateItemCopiesRec(poNodeToCopy);
            ClassNodeCopyField = (ClassNode)CreateInstanceCopyViaXML(poNodeToCopy);                       //First node, class node, ist not a recursion -> explicit call
        }

        //Create all Items copies from all nodes of the branch to copy. This happens because we need a "filter" when the item exists on target while pasting...
        private void CreateItemCopiesRec(BaseNode poNode)
        {
            // Every node in the branch contributes its item, so GetItemCopyByKey can resolve any
            // node key found in the copied tree.
            ItemCopies.Add((BaseItem)CreateInstanceCopyViaXML(poNode.Item));                              //Create Item Copy

            if (poNode is BaseBranchNode)                                                                 //If the node is a branch node, we need to call the copy routine for all child nodes....
            {
                foreach (BaseNode child_node in ((BaseBranchNode)poNode).Nodes)
                {
                    CreateItemCopiesRec(child_node);
                }
            }
        }

        /// <summary>
        /// Linear search over all copied items; returns null for an unknown key, and the caller
        /// would then serialize null.
        /// </summary>
        private BaseItem GetItemCopyByKey(Guid poKey)      //Returns the item with item key provided from item copies list
        {
            foreach (BaseItem theItem in ItemCopies)
            {
                if (theItem.Key.Equals(poKey))              //Returns Item, if item was found
                {
                    return theItem;
                }
            }
            return null;                                    //At end we returning null...
        }

        /// <summary>
        /// Names are compared ordinal and case-insensitive, so "Var" and "var" count as the same
        /// child.
        /// </summary>
        private bool BranchContainsChildByName(BaseBranchNode poBranchToCheck, string psNameToCheck)
        {
            foreach (var childNode in poBranchToCheck.Nodes)
            {
                if (childNode.Item.Name.Equals(psNameToCheck, StringComparison.OrdinalIgnoreCase))     //NAme already exists in the collection....
                {
                    return true;
                }
            }
            return false;                                                                               //We didnt find any existing node in the explicit branch
        }

        /// <summary>
        /// Returns the first child whose name matches case-insensitively, or null if none does.
        /// </summary>
        private BaseNode GetChildByName(BaseBranchNode poBranchToCheck, string psNameToCheck)
        {
            foreach (var childNode in poBranchToCheck.Nodes)
            {
                if (childNode.Item.Name.Equals(psNameToCheck, StringComparison.OrdinalIgnoreCase))     //NAme already exists in the collection....
                {
                    return childNode;
                }
            }
            return null;                                                                               //We didnt find any existing node in the explicit branch
        }

        /// <summary>
        /// Pastes one copied node under the target parent, then recurses into its children with the
        /// merge mode reset to NoSet. Replace reuses the existing item key; Create integrates a new
        /// item and inserts a new node.
        /// </summary>
        private void ReplaceRec(Datastore poTargetDatastore, BaseBranchNode poParentForInsert, BaseNode poxNodeToInsert, MergeModes peDefaultMergeMode, int piOldNodePosition)
        {
            BaseItem TargetInsertItem = null;

            // Each pasted node is a fresh XML copy, so pasting the same ClassNodeCopy twice never
            // shares node instances.
            BaseNode CopyNode = (BaseNode)CreateInstanceCopyViaXML(poxNodeToInsert);                                       //Insert node is also (recreated as XML) to avoid problems

            BaseItem CopyItem = (BaseItem)CreateInstanceCopyViaXML(GetItemCopyByKey(CopyNode.ItemKey));                //Recreate item as XML to avoid reference errors

            // Children recurse under this node: the parent for variables, the new or replaced node
            // for other elements.
            BaseNode ChildThisNode = poParentForInsert;                                                   //When creating covnention nodes, we will know ist

            MergeModes NodeMergMode = peDefaultMergeMode;

            if (CopyNode is BaseClassElementNode)
            {
                // Only variable nodes are merged here; any other class element node is neither
                // inserted nor replaced, yet its children still recurse under the parent.
                if (CopyNode is BaseClassVariableNode)      //In datastore, name does not matter -->check if there is a REPLACE-OLD or CREATE-New for variables only (class root = false)
                {
                    BaseNode FoundNodeByName = GetChildByName(poParentForInsert, CopyItem.Name);                           //Get already existing node if aviable with same name

                    if (FoundNodeByName != null)
                    {
                        // Same name but different node type cannot be replaced, so the copy is
                        // renamed with a postfix and forced to Create.
                        if (!FoundNodeByName.GetType().Equals(CopyNode.GetType()))                                        //Unable to REPLACE, because both have the same name but different type....
                        {
                            CopyItem.Name += poParentForInsert.GetElementChildNamePostfix(CopyItem.Name);                 //Build a name. Only if this method returns any value....
                            NodeMergMode = MergeModes.Create;                                                          //As decission was made that this item can not inserted as replace -> Overrule all sub node decissions...
                        }
                        else if (NodeMergMode == MergeModes.NoSet)
                        {
                            NodeMergMode = MergeModes.Replace;                                                      //This item should be replaced (old one were deleted and replaced with copy)
                        }
                    }
                    else                                                                   //No node found -> Create must be used.
                    {
                        NodeMergMode = MergeModes.Create;
                    }


                    // A key already present in the target gets a fresh Guid so the new item cannot
                    // collide with an existing one.
                    if (NodeMergMode == MergeModes.Create)   //In case the node was identified as source -> Create new Instance by insert to destignation datastore
                    {
                        if (poTargetDatastore.KeyExists(CopyNode.ItemKey))
                        {
                            CopyItem.Key = Guid.NewGuid();
                        }
                        TargetInsertItem = poTargetDatastore.IntegrateNewItem(CopyItem);                //Create new item in datastore

                        // Insert position is clamped, e.g. old position 5 with 3 existing children
                        // inserts at index 3.
                        poParentForInsert.AddNode(TargetInsertItem.CreateNewDeclarationNodeWith(CopyNode, new Guid()), Math.Min(poParentForInsert.Nodes.Count, piOldNodePosition));              //Add new Node to NodeTree (Insert in tree before the convention node if convention node is not set...
                    }
                    else                                                                   //In case that the node was identified as destignation -> Replace existing...
                    {
                        // Taking the existing node's key makes ReplaceExistingItem overwrite that
                        // item in place, keeping the nodes that reference it.
                        CopyItem.Key = GetChildByName(poParentForInsert, CopyItem.Name).ItemKey;                    //Set Key to source (editability...) -->Replace in Replace item!

                        TargetInsertItem = poTargetDatastore.ReplaceExistingItem(CopyItem);      //Replace item image in datastore

                        //No insert of new declaratio node to class tree !!
                    }
                }
            }
            else
            {
                // A matching name under NoSet means Replace; a caller-set mode (Create or Replace)
                // is kept as is.
                if (BranchContainsChildByName(poParentForInsert, CopyItem.Name))     //Most convention nodes can exist more than one times: Name can be the same....
                {
                    if (NodeMergMode == MergeModes.NoSet)
                    {
                        NodeMergMode = MergeModes.Replace;                                                          //This item should be replaced (old one were deleted and replaced with copy)
                    }
                }
                else                                                                     //If we didnt find any child with same name, we have to set NEW explicit because...We cant create any duplicates...
                {
                    NodeMergMode = MergeModes.Create;
                }

                if (NodeMergMode == MergeModes.Create)  //In case the node has no valid insert name (already exists) -> Create new Instance by insert to destignation datastore
                {
                    if (poTargetDatastore.KeyExists(CopyNode.ItemKey))
                    {
                        CopyItem.Key = Guid.NewGuid();
                    }
                    TargetInsertItem = poTargetDatastore.IntegrateNewItem(CopyItem);                //Create new item in datastore

                    BaseNode comvNode = TargetInsertItem.CreateNewDeclarationNodeWith(CopyNode, new Guid());

                    ChildThisNode = poParentForInsert.AddNode(comvNode, Math.Min(poParentForInsert.Nodes.Count, piOldNodePosition));              //Add new Node to NodeTree (Insert in tree before the convention node if convention node is not set...
                }
                else                                                                   //In case the node has no valid insert name (already exists) -> Replace existing...
                {
                    CopyItem.Key = GetChildByName(poParentForInsert, CopyItem.Name).ItemKey;                    //Set Key to source (editability...) -->Replace in Replace item!
                    TargetInsertItem = poTargetDatastore.ReplaceExistingItem(CopyItem);      //Replace item image in datastore
                    // The replaced item's declaration node becomes the parent for the copied
                    // children, so they merge into the existing subtree.
                    ChildThisNode = TargetInsertItem.DeclarationNode;                       //Set this node to new "this" for children (Name is already true if convention node with inherit name)
                }
            }

            //Recursion
            if (CopyNode is BaseBranchNode)                                                                 //If the node is a branch node, we need to call the copy routine for all child nodes....
            {                                                                                               //Explicit casting requiered...
                // The cast is needed because only branch nodes expose Nodes.
                BaseBranchNode myBranchNode = (BaseBranchNode)CopyNode;                                     //Without casting "using System.Linq" will be neccessary, but it needs framework extension

                int iChildPos = 0;

                foreach (BaseNode child_node in myBranchNode.Nodes)
                {
                    // Each child starts in NoSet so it decides Replace or Create by its own name;
                    // iChildPos keeps the source order as insert position.
                    ReplaceRec(poTargetDatastore, (BaseBranchNode)ChildThisNode, child_node, MergeModes.NoSet, iChildPos);
                    iChildPos++;
                }
            }
            //End of recursions
        }

        //First call from outside: User has pressed CTRL+V
        public void Paste(BaseTree poTargetTree, Datastore poTargetDatastore, BaseBranchNode poTargetNodeForInserts, bool pbReplace)
        {
            // Starts at the copied class node with NoSet and the remembered source position;
            // pbReplace and poTargetTree are not read here.
            ReplaceRec(poTargetDatastore, poTargetNodeForInserts, ClassNodeCopyField, MergeModes.NoSet, miCopyNodePosition);         //Keep everything, if name already exists then overwrite, if not create new...
        }
    }
}
