/*
 * Branch node holding text that can mix plain text nodes with variable and function references. It
 * writes nothing during a normal document build. Instead, GetFullOverloadText renders its children
 * into a fresh DOM and returns the resulting plain text.
 */
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Contents;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Generators.Attributes;
using lanneTec.Document.Renderers;
using lanneTec.Document.Elements;
using System;
using System.Collections.Generic;
using AuditData.TreeNodes.ClassElements;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class PropertyOverloadTextNode : BaseBranchNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        internal PropertyOverloadTextNode()
        {
        }

        /// <summary>
        /// The body is empty, so in a normal document build neither this node nor its children
        /// contribute anything. Its text is produced by GetFullOverloadText instead.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
        }

        /// <summary>
        /// Liefert den gesamten Text ausgehend von diesem Knoten
        /// Dabei werden alle untergeordneten Textknoten verschmolzen.
        /// </summary>
        /// <returns>String mit Text</returns>
        public string GetFullOverloadText(string psTempPath, String psExcelChartSystemTemplatesPath, String psExcelChartCustomTemplatesPath)
        {
            // A new DOM is built on each call, with a plain-text renderer and a null renderer. The
            // temp path fills two of its path arguments and "preview_" is passed as the prefix
            // argument.
            lanneTec.Document.DOM oDOM = new lanneTec.Document.DOM(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, psTempPath, "preview_", new PlainTextRenderer(), new obmeNex.Renderers.NullRenderer());
            // All children write into this one container and into the single paragraph block added
            // to it below, so their output ends up in one paragraph.
            StructureContainer oParentStructureContainer = new lanneTec.Document.Containers.StructureContainer();
            lanneTec.Document.Blocks.ParagraphBlock oBlock = new lanneTec.Document.Blocks.ParagraphBlock();
            // Für RTF-Erstellung nötig, sonst doppelter Zeilenabstand
            oBlock.AutoSpacing = Item.AutomaticSpacing;
            oParentStructureContainer.AddBlock(oBlock);
            // Branch children build with switches not ignored, class elements not as text
            // references and no markup list. Content children write straight into the same block.
            // Any other node kind is skipped.
            foreach (var loOneNode in Nodes)
            {
                if (loOneNode is BaseBranchNode)
                {
                    // Direkten Eigenschaften
                    ((BaseBranchNode)loOneNode).BuildDOM(false, oDOM, oParentStructureContainer, oBlock, false, null);
                }
                else if (loOneNode is BaseContentNode)
                {
                    ((BaseContentNode)loOneNode).BuildDOM(oDOM, oBlock, false, null);
                }
                else
                {
                    continue;
                }
            }


            // The result is the container's plain text after every branch and content child has
            // written into it.
            return oParentStructureContainer.GetPlainText();
        }

        public override Type GetItemType()
        {
            return typeof(PropertyOverloadTextItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<PropertyOverloadTextItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Direct children may be annotations, text nodes and the listed variable and function node
        /// types, compared by exact type. Otherwise the result of GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(AnnotationNode))
                    return true;
                if (poNodeType == typeof(BaseClassVariableNode))
                    return true;
                if (poNodeType == typeof(BaseClassFunctionNode))
                    return true;
                if (poNodeType == typeof(StringVariableNode))
                    return true;
                if (poNodeType == typeof(NumericVariableNode))
                    return true;
                if (poNodeType == typeof(DateTimeVariableNode))
                    return true;
                if (poNodeType == typeof(BooleanVariableNode))
                    return true;
                if (poNodeType == typeof(StringFunctionNode))
                    return true;
                if (poNodeType == typeof(DateTimeFunctionNode))
                    return true;
                if (poNodeType == typeof(BooleanFunctionNode))
                    return true;
                if (poNodeType == typeof(NumericFunctionNode))
                    return true;
                if (poNodeType == typeof(TextNode))
                    return true;
                return false;
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }

        /// <summary>
        /// Typed view of the base item; the cast throws if a different item type is stored.
        /// </summary>
        public new PropertyOverloadTextItem Item
        {
            get { return (PropertyOverloadTextItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
