/*
 * Node for a class in the tree; it holds nested classes, variables, functions and annotations. It
 * cannot be rendered, because BuildDOM always throws. Instead it serves as a structure for lookups
 * that walk the parent chain: finding the enclosing matrix input class, building a dotted ordinal
 * number and building the evaluator class path. Recursive helpers total the predicted effort hours
 * and count the variables in its subtree.
 */
using System;
using System.Collections.Generic;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Contents;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using System.Xml.Serialization;
using AuditData.TreeNodes.ClassElements;
using AuditData.Handler;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type Class
    /// </summary>
#pragma warning disable CS1591
    [Serializable()]
    public class ClassNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        static private Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Backing field of MatrixTitleHighlight, which is read and written through that property
        /// only.
        /// </summary>
        private MatrixHighlightTypes _MatrixTitleHighlight;

        /// <summary>
        /// Class nodes are not document elements, so any traversal that builds the DOM must not
        /// call this on them.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            throw new System.Exception("Kein DOM-Element!");
        }

        #region Declarations

        /// <summary>
        /// Starts as an empty string, never null, unless the property is set to null.
        /// </summary>
        private string _MatrixBeginGroup = "";

        #endregion

        // Konstruktoren
        // -------------
        internal ClassNode()
            : base()
        { }

        // Methoden
        // --------

        public ClassNode GetMatrixInputClass()
        {
            // Climbs through directly nested ClassNode parents until one is a matrix input; the
            // first parent that is not a ClassNode ends the search with null.
            if (this.IsMatrixInputNode())
            { return this; }
            else
            {
                if (this.ParentNode is ClassNode)
                {
                    return ((ClassNode)this.ParentNode).GetMatrixInputClass();
                }
                else
                {
                    return null;
                }
            }
        }

        public bool IsMatrixInputNode()
        {
            bool lbReturn = false;

            lbReturn = false;
            // Both the matrix group and the value set must be non-empty after trimming;
            // whitespace-only values count as missing.
            if (this.Item != null && Item.MatrixGroup != null && string.IsNullOrEmpty(Item.MatrixGroup.Trim()) == false && Item.MatrixValueSet != null && string.IsNullOrEmpty(Item.MatrixValueSet.Trim()) == false)
            {
                return true;
            }

            return lbReturn;
        }

        /// <summary>
        /// Liefert die OrdinalNumber des Knotens einschließlich der übergeordneten Klassenknoten.
        /// </summary>
        /// <returns>(OrdinalNumber des Knotens, Ebenen durch Punkte getrennt)</returns>
        public string GetOrdinalNumber(string psPostfix)
        {
            // The result is built inside out: the postfix grows by one level per recursive call.
            string lsReturn = null;

            // Höhere Ordinalnumber ggf auflösen
            BaseBranchNode loParentClassNode = (BaseBranchNode)this.FindParentTypeNode(typeof(ClassNode));
            // A top-level class is counted among the classes directly below the root node.
            if (loParentClassNode == null) { loParentClassNode = this.RootNode; }

            // Eigenen Index im Baum sicher auflösen:
            int li = 1;
            // Position is 1-based in the order returned by the lookup; if this node is not found,
            // li ends as the count plus one.
            foreach (ClassNode loClassNode in loParentClassNode.GetFirstChildNodesByTypeRecursivly<ClassNode>(false))
            {
                if (loClassNode.Equals(this)) { break; }
                // Counts each sibling class that comes before this node.
                li++;
            }

            // Signalisierung für mögliches Ende:
            lsReturn = li.ToString() + (string.IsNullOrEmpty(psPostfix) ? "" : ".") + psPostfix;

            // ParentNode ggf muss nachzentriert werden:
            ClassNode loPN = ParentNode.GetParentByType<ClassNode>();
            // The parent call puts its own index in front, so the third class inside the second
            // top-level class gives "3" here and then "2.3".
            if (loPN != null) { lsReturn = loPN.GetOrdinalNumber(lsReturn); }

            // Fertig:
            return lsReturn;
        }

        // Implementierung für MustOverride von Basisklasse
        public override System.Type GetItemType()
        { return typeof(DatastoreItems.Branches.ClassItem); }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.ClassItem>(poItemKey, poDS, bAddNodeReference); }

        /// <summary>
        /// Joins the evaluator class names from the outermost directly nested class down to this
        /// one with dots, for example "A.B.C"; the chain stops at the first parent that is not a
        /// ClassNode.
        /// </summary>
        public string BuildEvaluatorClassPath()
        {
            if (this.ParentNode is ClassNode)
            { return ((ClassNode)this.ParentNode).BuildEvaluatorClassPath() + "."  + Item.GetEvaluatorClassName(); }
            else
            { return Item.GetEvaluatorClassName(); }
        }

        // Implementierung für MustOverride von Basisklasse
        public override bool AppendAllowed(Type poNodeType)
        {
            // Fixed list of accepted child types; unlike other nodes, the class node does not pass
            // the decision on to a parent.
            bool lbReturn = false;
            // Das Verhalten wird auf die einzelnen Nodes verschoben; Sonst ist OverLoad nicht mehr möglich
            lbReturn = false;

            if (poNodeType == typeof(ClassNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BaseClassVariableNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BaseClassFunctionNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.StringVariableNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.NumericVariableNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.DateTimeVariableNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BooleanVariableNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.StringFunctionNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.DateTimeFunctionNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.BooleanFunctionNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.ClassElements.NumericFunctionNode))
            { return true; }
            if (poNodeType == typeof(AuditData.TreeNodes.Contents.AnnotationNode))
            { return true; }


            // Any type not listed above is refused.
            return lbReturn;
        }

        /// <summary>
        /// Depth-first sum of PredictedEffortHours for every variable node in the subtree, this
        /// node included; only branch nodes are descended into.
        /// </summary>
        private double CalcPredictedEffortRec(BaseNode poNode)
        {
            double ldblReturn = 0;
            if (poNode is TreeNodes.ClassElements.BaseClassVariableNode)
            { ldblReturn = ldblReturn + ((DatastoreItems.ClassElements.BaseClassVariableItem)poNode.Item).PredictedEffortHours; }

            if (poNode is TreeNodes.Branches.BaseBranchNode)
            {

                foreach (BaseNode loNode in ((TreeNodes.Branches.BaseBranchNode)poNode).Nodes)
                { ldblReturn = ldblReturn + CalcPredictedEffortRec(loNode); }
            }
            return ldblReturn;            
        }

        /// <summary>
        /// Total predicted effort hours of all variables below this class, nested classes included.
        /// </summary>
        public double CalcPredictedEffort()
        {
            return CalcPredictedEffortRec(this);
        }

        /// <summary>
        /// Same traversal as the effort sum, adding one for each variable node instead of its
        /// hours.
        /// </summary>
        private long CalcVariableCountRec(BaseNode poNode)
        {
            long llReturn = 0;

            if (poNode is TreeNodes.ClassElements.BaseClassVariableNode)
            { llReturn = llReturn + 1; }

            if (poNode is TreeNodes.Branches.BaseBranchNode)
            {
                foreach (BaseNode loNode in ((TreeNodes.Branches.BaseBranchNode)poNode).Nodes)
                { llReturn = llReturn + CalcVariableCountRec(loNode); }
            }
            return llReturn;
        }

        /// <summary>
        /// Number of variable nodes in this class's subtree, nested classes included.
        /// </summary>
        public long CalcVariableCount()
        {
             return CalcVariableCountRec(this);
        }


        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.ClassItem Item
        { get { return (DatastoreItems.Branches.ClassItem)base.Item; } }

        /// <summary>
        /// Hands the class-wide logger to the base class.
        /// </summary>
        protected override Logger moLogger
        {
            get { return _moLogger; }
        }

        /// <summary>
        /// Value of the matrix begin group, stored with the node itself rather than its item.
        /// </summary>
        public string MatrixBeginGroup { get => _MatrixBeginGroup; set => _MatrixBeginGroup = value; }
        /// <summary>
        /// Highlight type for the matrix title, stored with the node.
        /// </summary>
        public MatrixHighlightTypes MatrixTitleHighlight { get => _MatrixTitleHighlight; set => _MatrixTitleHighlight = value; }

#pragma warning restore CS1591
    }
}
