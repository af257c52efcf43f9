/*
 * Abstract root of a node tree that keeps a back-reference to the BaseTree it belongs to. The
 * document, class, dialog, result and parameter roots all derive from it.
 */
using System;
using System.Xml.Serialization;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using AuditData.DatastoreItems;
using AuditData.TreeNodes.ClassElements;
using AuditData.Handler;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// The XmlInclude list lets XML serialization, when declared against this base type, write and
    /// read each of the five listed root types.
    /// </summary>
    [Serializable()]
    [XmlInclude(typeof(DocumentTreeRootNode))]
    [XmlInclude(typeof(ClassTreeRootNode))]
    [XmlInclude(typeof(DialogTreeRootNode))]
    [XmlInclude(typeof(ResultTreeRootNode))]
    [XmlInclude(typeof(ParameterTreeRootNode))]
    public abstract class BaseTreeRootNode : BaseBranchNode
    {
        private BaseTree _Tree;

        public BaseTree Tree
        {
            get { return _Tree; }
        }

        /// <summary>
        /// Leaves the tree reference null, so a root built this way needs SetTreeReference before
        /// Tree returns anything.
        /// </summary>
        protected BaseTreeRootNode() : base()
        {
        }

        internal BaseTreeRootNode(BaseTree poTree)
        {
            _Tree = poTree;
        }

        /// <summary>
        /// Für den Fall, dass der Root nach einem Serialisieren neue Tree-Referenz bekommt
        /// </summary>
        /// <param name="poTree"></param>
        internal void SetTreeReference(BaseTree poTree)
        {
            _Tree = poTree;
        }
    }
}
