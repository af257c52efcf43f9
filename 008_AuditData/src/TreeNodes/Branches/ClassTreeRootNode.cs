/*
 * Root of the class tree, which accepts only class and annotation nodes directly and refuses to
 * build document output. It also offers two path helpers. FindBranchNodeByNamePath walks down from
 * a start node along a pipe-separated name path, one level per name. GetClassPath walks up from
 * the nodes that reference an item, through nested ClassNode parents, and builds either a
 * pipe-separated name path or a dotted evaluator name.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.Handler;
using AuditData.TreeNodes.ClassElements;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using lanneTec.Document.Renderers;
using NLog;
using AuditData.TreeNodes.Contents;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class ClassTreeRootNode : BaseTreeRootNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        public ClassTreeRootNode() : base()
        {
        }

        public ClassTreeRootNode(BaseTree poTree) : base(poTree)
        {
        }

        /// <summary>
        /// Always throws, so a document build must not descend into the class tree.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // Nothing
            throw new System.Exception("Kein DOM-Element!");
        }


        public override Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.ClassRootItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<DatastoreItems.Branches.ClassRootItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Types are compared for exact equality, so a subclass of ClassNode or AnnotationNode is
        /// refused unless it is listed. When GetRealTreeParentNode resolves to another node, that
        /// node's rules decide instead.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(ClassNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(AnnotationNode))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }


        /// <summary>
        /// Consumes one name per level and recurses into the matched branch. A null path throws on
        /// Split.
        /// </summary>
        public BaseBranchNode FindBranchNodeByNamePath(BaseBranchNode poStartNode, string psNamePath)
        {
            // Teilaufteilung 
            // bei 
            // a|b|c  
            // -> a
            // 
            // bei
            // b|c (wenn vorher a bereits gefunden)
            // -> b
            // 
            // bei
            // c (wenn vorher b bereits gefunden)
            // -> c
            string lsPropertyName = psNamePath.Split('|')[0];
            // Only the first direct branch child whose item name matches is followed, with no
            // backtracking. If no child matches at any level, the result is null.
            foreach (var loOneNode in poStartNode.Nodes)
            {
                if (loOneNode.Item.Name.Equals(lsPropertyName) && loOneNode is BaseBranchNode)
                {
                    // erstes Element der Liste entfernen, da bereits gefunden
                    string lsNamePath = psNamePath.Substring(lsPropertyName.Length).Trim(new char[] { '|' });
                    // Example: matching "a" in "a|b|c" leaves "b|c" once the name is cut off and
                    // the pipes are trimmed. An empty remainder means the last name has matched,
                    // so that node is returned.
                    if (string.IsNullOrEmpty(lsNamePath))
                    {
                        return (BaseBranchNode)loOneNode;
                    }
                    return FindBranchNodeByNamePath((BaseBranchNode)loOneNode, lsNamePath);
                }
            }

            return null;
        }


        /// <summary>
        /// Returns an empty string when the item is null or when none of its referencing nodes has
        /// a ClassNode ancestor.
        /// </summary>
        public string GetClassPath(BaseItem poADItem, Boolean pbEvaluatorNames = false)
        {
            string lsPath = null;

            ValbeTo.Logging.TraceEnterMethods();
            // Knotenpunkt der Eigenschaft auf dem Tree finden
            lsPath = string.Empty;
            if (poADItem != null)
            {
                // Only the first referencing node that has a ClassNode ancestor is used; the break
                // further down ends the search.
                foreach (var loOneNode in poADItem.NodesRefHandler.References.Values)
                {
                    // Parent Klassenknoten finden um Name zu bauen
                    var loParentNode = loOneNode.FindParentTypeNode(typeof(ClassNode));

                    if (loParentNode != null)
                    {
                        if (pbEvaluatorNames)
                        {
                            lsPath = ((ClassNode)loParentNode).Item.GetEvaluatorClassName();
                        }
                        else
                        {
                            lsPath = ((ClassNode)loParentNode).Item.Name;
                        }

                        // Restparent bis Root-Knoten
                        while (loParentNode.ParentNode is ClassNode)
                        {
                            // Each pass moves one class outward and prepends it for as long as the
                            // parent is still a ClassNode. Name mode joins with "|" and evaluator
                            // mode with ".", so nested classes A, B and C give "A|B|C", or their
                            // evaluator class names joined by dots.
                            loParentNode = loParentNode.ParentNode;
                            if (pbEvaluatorNames)
                            {
                                lsPath = ((ClassNode)loParentNode).Item.GetEvaluatorClassName() + "." + lsPath;
                            }
                            else
                            {
                                lsPath = ((ClassNode)loParentNode).Item.Name + "|" + lsPath;
                            }
                        }

                        // Klasse gefunden, keine weitere Suche nötig
                        break;
                    }
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();
            // Bsp: Massnahmen|NichtNeuBewertenMassnahme|NichtNeuBewertenMassnahmeNachfass|NichtNeuBewertenMassnahmeNachfassKontrollAuswahl
            return lsPath;
        }


        /// <summary>
        /// Hides the base Item with the typed root item. The cast throws if a different item type
        /// is stored.
        /// </summary>
        public new DatastoreItems.Branches.ClassRootItem Item
        {
            get { return (ClassRootItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
