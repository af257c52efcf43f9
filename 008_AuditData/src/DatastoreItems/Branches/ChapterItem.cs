/*
 * Represents a chapter in the item tree. It pairs with ChapterNode as its tree node type, stores a
 * style name, and falls back to a fixed chapter label when unnamed.
 */
using System;
using NLog;
using ValbeTo;
using AuditData.CustomAttributes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;

namespace AuditData.DatastoreItems.Branches
{
    [Serializable]
    public sealed class ChapterItem : BaseItem
    {
        /// <summary>
        /// One static NLog logger per class, named after the class by GetCurrentClassLogger and
        /// returned through the moLogger override.
        /// </summary>
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        private string _StyleName = "";

        public ChapterItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(ChapterNode);
        }

        /// <summary>
        /// Creates a ChapterNode and hands it, with new Guid(), to the inherited InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new ChapterNode(), new Guid());
        }

        /// <summary>
        /// Returns "%Kapitel" when Name is null, empty or whitespace, or when pbDisplayItemType is
        /// true; otherwise it returns Name. For example, Name "Intro" gives "Intro" with false and
        /// "%Kapitel" with true.
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Kapitel";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }

        public string StyleName
        {
            get
            {
                return this._StyleName;
            }
            set
            {
                this._StyleName = value;
            }
        }
    }
}
