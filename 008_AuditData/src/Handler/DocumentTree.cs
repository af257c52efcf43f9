/*
 * Three sealed BaseTree subclasses each name the item type and node type used for their root, and
 * each hands BaseTree a logger through the moLogger override. The logger fields are static, so all
 * instances of a class share one logger, named after that class by GetCurrentClassLogger.
 * DocumentTree also reports where the first root child that is not a deleted adaption paragraph
 * sits.
 */
using System;
using AuditData;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.Handler;
using AuditData.Exceptions;
using NLog;
using AuditData.DatastoreItems.Branches;
using ExpressionEvaluator;
using AuditData.TreeNodes.Branches;
using AuditData.Permissions;
using System.Xml.Serialization;
using auditDAO;
using ValbeTo;
using auditDAO.Records;

namespace AuditData.Handler
{
    [Serializable()]
    public sealed class DialogTree : BaseTree
    {

        #region "Constructors"
        public DialogTree()
        { }
        #endregion

        #region "Constants"
        private const double dXMLVERSION = 1.0d;
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        #endregion

        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        public override Type RootItemType()
        {
            return typeof(DialogRootItem);
        }

        public override Type RootNodeType()
        {
            return typeof(DialogTreeRootNode);
        }
    }

    [Serializable()]
    public sealed class ResultTree : BaseTree
    {

      [NonSerialized()]
      private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

      #region "Constructors"
      public ResultTree()
      { }
      #endregion

      protected override NLog.Logger moLogger
      {
        get
        {
          return _moLogger;
        }
      }

      public override Type RootItemType()
      {
        return typeof(ResultRootItem);
      }

      public override Type RootNodeType()
      {
        return typeof(ResultTreeRootNode);
      }
    }

    [Serializable()]
    public sealed class DocumentTree : BaseTree
    {

        #region "Constructors"
        public DocumentTree()
        { }
        #endregion

        #region "Constants"
        private const double dXMLVERSION = 1.0d;
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        #endregion

        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        public override Type RootItemType()
        {
            return typeof(DocumentRootItem);
        }

        public override Type RootNodeType()
        {
            return typeof(DocumentTreeRootNode);
        }

        /// <summary>
        /// Counts the leading run of root children that are AdaptionParagraphNodes in deleted
        /// state, which is the index of the first other child. The loop stops at the first child
        /// that is either not an adaption paragraph or not deleted, so deleted nodes further down
        /// are ignored. Example: children [deleted adaption, deleted adaption, ordinary node,
        /// deleted adaption] give 2. No children give 0, and a root whose children are all deleted
        /// adaptions gives the child count.
        /// </summary>
        public int GetFirstPositionIndexWithouDeletedNodes()
        {
            int FirstValidNodeIndex = 0;
            FirstValidNodeIndex = 0;
            foreach (BaseNode child in RootNode.Nodes)
            {
                if (!(child is AdaptionParagraphNode))
                    break;
                if (!((AdaptionParagraphNode)child).Item.DeletedState)
                    break;
            
                    FirstValidNodeIndex++;
            }

            return FirstValidNodeIndex;
        }
    }
}
