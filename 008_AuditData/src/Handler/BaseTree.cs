using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using NLog;

namespace AuditData.Handler
{
    /// <summary>
    /// XmlInclude lists the concrete tree types so that XmlSerializer can write and read them when
    /// they are declared as BaseTree; a new tree type also has to be added here.
    /// </summary>
    [Serializable]
    [XmlInclude(typeof(ClassTree))]
    [XmlInclude(typeof(DocumentTree))]
    [XmlInclude(typeof(DialogTree))]
    [XmlInclude(typeof(ResultTree))]
    [XmlInclude(typeof(ParameterTree))]
    public abstract class BaseTree
    {
        /// <summary>
        /// Each concrete tree supplies its own static class logger; ResolveItemReference uses it to
        /// trace a failed resolution before it throws.
        /// </summary>
        protected abstract Logger moLogger { get; }
        [NonSerialized]
        protected Datastore moDatastorehandler;
        public BaseTreeRootNode RootNode;
        /// <summary>
        /// For a parameter tree, reference restoration sets this to the owning function item; the
        /// public restore path sets it to null.
        /// </summary>
        protected BaseItem _TreeHolder;
        public abstract Type RootItemType();
        public abstract Type RootNodeType();
        public BaseItem TreeHolder { get { return _TreeHolder; } }


        public void SetTreeHolder(BaseItem poTreeHolder)
        {
            _TreeHolder = poTreeHolder;
        }
        protected BaseTree() { }



        public Datastore GetDatastoreHandler()
        {
            return moDatastorehandler;
        }
        private void SetDatastoreHandler(Datastore poDatastoreHandler)
        {
            moDatastorehandler = poDatastoreHandler;
        }
        public void ClearTree()
        {
            RootNode.ClearItemRefHandlerRec();
        }


        /// <summary>
        /// T needs a public parameterless constructor because Activator creates it; poDatastore is
        /// dereferenced, so it must not be null.
        /// </summary>
        public static T CreateTree<T>(Datastore poDatastore, BaseItem poTreeHolderItem = null) where T : BaseTree
        {
            T oTree = null;
            oTree = (T)Activator.CreateInstance(typeof(T));
            oTree.SetDatastoreHandler(poDatastore);
            oTree.SetTreeHolder(poTreeHolderItem);

            // The root item gets a fresh key and is registered in the datastore before the root
            // node points at it, so SetItemReferenceHandler can find it by key.
            BaseItem oItem = (BaseItem)Activator.CreateInstance(oTree.RootItemType());
            oItem.Key = Guid.NewGuid();
            oItem.Datastore = poDatastore;
            poDatastore.AddItem(oItem);

            // The root node type is built through a constructor that takes the owning tree as its
            // only argument.
            oTree.RootNode = (BaseTreeRootNode)Activator.CreateInstance(oTree.RootNodeType(), new object[] { oTree });
            oTree.RootNode.Key = Guid.NewGuid();
            // The root node refers to itself as its own root, which is the same link
            // ResolveReferencesRec gives every node after a load.
            oTree.RootNode.RootNode = oTree.RootNode;

            oTree.RootNode.SetItemReferenceHandler(oItem.Key, poDatastore, true);

            // The root node is the declaration node of the root item, so RemoveChildsNode keeps it
            // while other nodes still reference that item.
            oItem.DeclarationNode = oTree.RootNode;

            return oTree;
        }


        public static T RestoreTreeFromStream<T>(StreamReader poStream, Datastore poDataStoreHandler) where T : BaseTree
        {
            T oTree = null;
            oTree = null;

            oTree = (T)XMLFunctions.StreamToObject(poStream, typeof(T));

            oTree.SetDatastoreHandler(poDataStoreHandler);

            // With a null datastore the tree is returned with unresolved item references and no
            // parent or root links on its nodes.
            if (poDataStoreHandler != null)
                oTree.RestoreReferencesAfterLoad(poDataStoreHandler, oTree);

            return oTree;
        }


        public static T RestoreTreeFromObject<T>(T poObj, Datastore poDataStoreHandler) where T : BaseTree
        {
            poObj.SetDatastoreHandler(poDataStoreHandler);

            if (poDataStoreHandler != null)
                poObj.RestoreReferencesAfterLoad(poDataStoreHandler, poObj);

            return poObj;
        }

		public static T RestoreTreeFromXML<T>(ref string psrXmlContent, Datastore poDataStoreHandler) where T : BaseTree
        {
            T oTree = null;
            oTree = null;

            Stopwatch oStopWatch = Stopwatch.StartNew();
            oStopWatch.Start();

            // Unlike the stream and object variants, references are always restored here, so
            // poDataStoreHandler must not be null.
            oTree = (T)XMLFunctions.StringToObject(psrXmlContent, typeof(T));

            oTree.SetDatastoreHandler(poDataStoreHandler);
            //da der Item-Stream unbedingt benötigt wird zum wiederherstellen des tree
            oTree.RestoreReferencesAfterLoad(poDataStoreHandler, oTree);

            oStopWatch.Stop();

            return oTree;
        }


        /// <summary>
        /// Depth-first, pre-order search that returns the first node whose key matches; it descends
        /// only into BaseBranchNode children and yields null when nothing matches.
        /// </summary>
        BaseNode GetNodeByKeyRec(BaseNode poCheckADNode, Guid poKey)
        {
            BaseNode oRet = null;

            oRet = null;

            if (poCheckADNode.Key.Equals(poKey))
            {
                oRet = poCheckADNode;
            }
            else
            {
                if (poCheckADNode is BaseBranchNode)
                {
                    foreach (BaseNode oCheckNode in ((BaseBranchNode)poCheckADNode).Nodes)
                    {
                        oRet = GetNodeByKeyRec(oCheckNode, poKey);

                        if (oRet != null)
                        {
                            return oRet;
                        }
                    }
                }
            }

            return oRet;
        }


        public BaseNode GetNodeByKey(Guid poKey)
        {
            return GetNodeByKeyRec(this.RootNode, poKey);
        }


        /// <summary>
        /// The lists are filled by the walk and not cleared first, so the result is true only when
        /// the not-removed list is empty after the walk.
        /// </summary>
        public bool RemoveNode(BaseNode poRemoveADNode, List<BaseNode> roListOfRemovedNodes, List<BaseNode> roListOfNotRemovedNodes)
        {
            if (poRemoveADNode is BaseTreeRootNode)
            {
                //Tree hat kein Parent, daher nichts zu tun
                return false;
            }

            RemoveChildsNode(poRemoveADNode, roListOfRemovedNodes, roListOfNotRemovedNodes);

            if (roListOfNotRemovedNodes.Count > 0)
            {
                return false;
            }
            else
            {
                return true;
            }
        }


        /// <summary>
        /// Post-order removal: the children go first, so a branch is detached only after all of its
        /// children are gone.
        /// </summary>
        bool RemoveChildsNode(BaseNode poRemoveADNode, List<BaseNode> roListOfRemovedNodes, List<BaseNode> roListOfNotRemovedNodes)
        {
            if (poRemoveADNode is BaseBranchNode)
            {
                BaseBranchNode oRemoveBranchNode = (BaseBranchNode)poRemoveADNode;

                // Children are visited from the last index down because each successful removal
                // takes the child out of this same Nodes list, which would otherwise shift the
                // unvisited entries.
                for (int lnChildCounter = oRemoveBranchNode.Nodes.Count - 1; lnChildCounter >= 0; lnChildCounter--)
                {
                    RemoveChildsNode(oRemoveBranchNode.Nodes[lnChildCounter], roListOfRemovedNodes, roListOfNotRemovedNodes);
                }
            }

            // A branch that still has children after the walk (one of them was kept) stays in
            // place and is reported as not removed.
            if (poRemoveADNode is BaseBranchNode && ((BaseBranchNode)poRemoveADNode).Nodes.Count > 0)
            {
                roListOfNotRemovedNodes.Add(poRemoveADNode);
                return false;
            }
            else
            {
                BaseItem oRemoveItem = poRemoveADNode.ItemRefHandler.Reference.Value;

                // Example: an item referenced by its declaration node and one other node has a
                // count of 2; removing the declaration node first keeps it, but once the other
                // node is removed the count is 1 and the declaration node can go.
                if (oRemoveItem.NodesRefCount > 1 && oRemoveItem.DeclarationNode.Equals(poRemoveADNode))
                {
                    //Declaration-Node und die Referenz, die dieser Knoten ist selber löschen wir nicht automatisch
                    roListOfNotRemovedNodes.Add(poRemoveADNode);
                    return false;
                }

                oRemoveItem.NodesRefHandler.References.Remove(poRemoveADNode.Key);

                /* wenn kein weiterer DS-Referenz-Knoten hängt, dann ParameterTreeHandler vom Node löschen. */
                if (oRemoveItem.NodesRefCount == 0)
                {
                    // A function item whose last node is gone also takes its parameter tree with
                    // it: each parameter node drops its item reference and the parameter root item
                    // leaves the datastore.
                    if (oRemoveItem is BaseClassFunctionItem)
                    {
                        BaseClassFunctionItem oFunctionItem = (BaseClassFunctionItem)oRemoveItem;

                        if (oFunctionItem.ParameterTreeHandler != null)
                        {
                            foreach (BaseNode oParamNode in oFunctionItem.ParameterTreeHandler.RootNode.Nodes)
                            {
                                if (oParamNode.Item != null)
                                    oParamNode.Item.NodesRefHandler.References.Remove(oParamNode.Key);

                                oParamNode.RemoveItemRefHandler();
                            }

                            oFunctionItem.ParameterTreeHandler.RootNode.Item.NodesRefHandler.References.Remove(oFunctionItem.ParameterTreeHandler.RootNode.Key);
                            moDatastorehandler.RemoveItemByKey(oFunctionItem.ParameterTreeHandler.RootNode.ItemKey);
                        }
                    }

                    moDatastorehandler.RemoveItemByKey(poRemoveADNode.ItemKey);
                }

                /* RootItemRef löschen, dadurch wird im Tree recursive der reference Handler von allen Nodes die unter der Root-Node hängen up die Referenz gelöscht.
                 * dies sind entweder der Rootnode x des Trees oder der Referenznode x im Tree */
                poRemoveADNode.RemoveItemRefHandler();

                /* Noderemove aus Tree */
                poRemoveADNode.ParentNode.Nodes.Remove(poRemoveADNode);
                // The caller receives the detached node objects in the order they were removed,
                // children before their parents.
                roListOfRemovedNodes.Add(poRemoveADNode);

                return true;
            }
        }


        #region recalcOrders      

        /// <summary>
        /// The public overload passes no tree holder, so a top-level tree's holder is reset to
        /// null.
        /// </summary>
        public void RestoreReferencesAfterLoad(Datastore poDatastoreHandler, BaseTree poTree)
        {
            RestoreReferencesAfterLoad(poDatastoreHandler, poTree, null);
        }

        /// <summary>
        /// When called for a parameter tree, poTree is that tree while this stays the outer tree;
        /// resolution runs on this instance, so both get the same datastore handler.
        /// </summary>
        void RestoreReferencesAfterLoad(Datastore poDatastoreHandler, BaseTree poTree, BaseClassFunctionItem poTreeHolderItem)
        {
            // Referenzauflösung nach restore(deserialize) aus dem udo.XML
            poTree._TreeHolder = poTreeHolderItem;
            moDatastorehandler = poDatastoreHandler;
            poTree.moDatastorehandler = poDatastoreHandler;
            // The root node is given its tree here because the tree reference is not part of the
            // stored XML.
            poTree.RootNode.SetTreeReference(poTree);

            ResolveReferencesRec(poTree.RootNode, poTree.RootNode);
        }

        /// <summary>
        /// Assigns FlatTreeOrder in pre-order from the shared counter; for a root with children A
        /// (which holds A1) and B, the values are root 0, A 1, A1 2, B 3.
        /// </summary>
        void RecalcOrdersRec(BaseNode poNode, ref long riCounter)
        {
            poNode.FlatTreeOrder = riCounter++;

            if (poNode is BaseBranchNode)
            {
                foreach (BaseNode oChild in ((BaseBranchNode)poNode).Nodes)
                {
                    RecalcOrdersRec(oChild, ref riCounter);
                }
            }
        }

        public void RecalcOrders()
        {
            long liCounter = 0;
            RecalcOrdersRec(RootNode, ref liCounter);
        }

        #endregion

        #region ResolveReferences		
        /// <summary>
        /// Each branch resolves its own item first and then sets the root link and shared parent
        /// handler on every direct child, recursing into child branches.
        /// </summary>
        void ResolveReferencesRec(BaseTreeRootNode poRootNode, BaseBranchNode poBranchNode)
        {
            ResolveItemReference(poBranchNode);

            poBranchNode.RootNode = poRootNode;

            // One handler instance is shared by all direct children of this branch, since they
            // have the same parent.
            AuditData.Serializer.ParentNodeRefHandler oParentNodeHandler = new AuditData.Serializer.ParentNodeRefHandler();
            oParentNodeHandler.Reference = new KeyValuePair<Guid, BaseBranchNode>(poBranchNode.Key, poBranchNode);

            foreach (BaseNode oBaseNode in poBranchNode.Nodes)
            {
                oBaseNode.ParentNodeRefHandler = oParentNodeHandler;
                oBaseNode.RootNode = poRootNode;

                if (oBaseNode is BaseBranchNode)
                    ResolveReferencesRec(poRootNode, (BaseBranchNode)oBaseNode);
                else
                    ResolveItemReference(oBaseNode);
            }
        }

        /// <summary>
        /// Replaces the stored key-only item reference with the live item from the datastore and
        /// registers the node with that item; a missing reference, an empty key or an unknown key
        /// aborts the whole restore with an exception.
        /// </summary>
        void ResolveItemReference(BaseNode poNode)
        {
            if (poNode.ItemRefHandler == null || poNode.ItemRefHandler.Reference.Key == Guid.Empty)
            {
                poNode.ItemRefHandler = null;
                moLogger.Trace("Node hat kein Item: " + poNode.Key.ToString());
                throw new Exception("Node hat kein Item: " + poNode.Key.ToString());
            }

            BaseItem oItem = null;
            oItem = null;

            Serializer.ItemRefHandler oItemRefHandler = poNode.ItemRefHandler;

            if (moDatastorehandler.ItemsCollection.TryGetValue(oItemRefHandler.Reference.Key, out oItem))
            {
                //Referenz setzen auf real vorhanden Item
                oItem.Key = oItemRefHandler.Reference.Key;

                if (oItem.DeclarationNodeKey.Equals(Guid.Empty))
                {
                    throw new Exception("Kein Declaration-Node-Key gesetzt!");
                }
                else if (oItem.DeclarationNodeKey.Equals(poNode.Key))
                {
                    oItem.DeclarationNode = poNode;
                }

                oItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>(oItemRefHandler.Reference.Key, oItem);
                oItemRefHandler.Reference.Value.AddNodeReference(poNode, false);

                // A function item's parameter tree is restored recursively with the function item
                // as its holder, so nested trees get their links in the same pass.
                if (oItem is BaseClassFunctionItem)
                {
                    BaseClassFunctionItem oFunctionItem = (BaseClassFunctionItem)oItem;
                    if (oFunctionItem.ParameterTreeHandler != null)
                    {
                        /* Referenzen re-setzen */
                        RestoreReferencesAfterLoad(moDatastorehandler, oFunctionItem.ParameterTreeHandler, (BaseClassFunctionItem)oItem);
                    }
                }
            }
            else
            {
                moLogger.Trace("Item: " + oItemRefHandler.Reference.Key.ToString() + " NICHT im DS gefunden");
                throw new Exception("Item: " + oItemRefHandler.Reference.Key.ToString() + " NICHT im DS gefunden");
            }
        }
        #endregion

    }

    [Serializable]
    public sealed class ParameterTree : BaseTree
    {
        private const double dXMLVERSION = 1;
        /// <summary>
        /// Nothing in the shown code assigns this field, so ParentItem returns null unless it is
        /// set elsewhere.
        /// </summary>
        private BaseItem moParentItem;
        protected override Logger moLogger { get { return _moLogger; } }
        [NonSerialized]
        static Logger _moLogger = LogManager.GetCurrentClassLogger();

        public ParameterTree() { }

        public BaseItem ParentItem
        {
            get { return moParentItem; }
        }

        /// <summary>
        /// CreateTree uses this pair of types to build the root item and root node of a new
        /// parameter tree.
        /// </summary>
        public override Type RootItemType()
        {
            return typeof(ParameterRootItem);
        }

        public override Type RootNodeType()
        {
            return typeof(ParameterTreeRootNode);
        }
    }

    [Serializable]
    public sealed class ClassTree : BaseTree
    {
        private const double dXMLVERSION = 1;
        protected override Logger moLogger { get { return _moLogger; } }
        [NonSerialized]
        static Logger _moLogger = LogManager.GetCurrentClassLogger();

        public ClassTree() { }

        /// <summary>
        /// CreateTree uses this pair of types to build the root item and root node of a new class
        /// tree.
        /// </summary>
        public override Type RootItemType()
        {
            return typeof(ClassRootItem);
        }

        public override Type RootNodeType()
        {
            return typeof(ClassTreeRootNode);
        }
    }
}
