/*
 * Inline content nodes of the document tree and how each writes itself into a paragraph block.
 * BaseContentNode fixes the BuildDOM contract. Text, footnote, tab, line break and page break
 * nodes add elements to the block and throw when none is given, while annotation,
 * individualization reference and table column nodes add nothing. ImageNode sits on the branch
 * hierarchy instead and also builds nothing here. Each node ties itself to one item type through
 * GetItemType, SetItemReferenceHandler and a typed Item, and AppendAllowed either answers for the
 * node or defers to its real tree parent.
 */
using System;
using System.Linq;
using lanneTec;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using lanneTec.Elements;
using System.Xml.Serialization;
using AuditData.TreeNodes.Branches;
using System.Collections.Generic;
using AuditData.TreeNodes.ClassElements;
using NLog;
using AuditData.DatastoreItems.Contents;
using AuditData.Handler;

namespace AuditData.TreeNodes.Contents
{
	/// <summary>
	/// XmlInclude lists the subtypes XmlSerializer must know when a member is typed as
	/// BaseContentNode, including the class element nodes from the ClassElements namespace.
	/// </summary>
	[XmlInclude(typeof(BaseClassElementNode))]
	[XmlInclude(typeof(ListNode))]
	[XmlInclude(typeof(PagebreakNode))]
	[XmlInclude(typeof(TabulatorNode))]
	[XmlInclude(typeof(TextNode))]
	[XmlInclude(typeof(FootnoteNode))]
    [XmlInclude(typeof(LinebreakNode))]
    [XmlInclude(typeof(TableColumnNode))]
    [XmlInclude(typeof(IndividualizationRefNode))]
    [Serializable()]
	public abstract class BaseContentNode : BaseNode
	{

		/// <summary>
		/// Implementations receive the target block, the flag that chooses reference text over
		/// display text for class elements, and the nodes to paint in the markup colour. Of the
		/// nodes shown, only BaseClassFunctionNode reads the flag and the markup list.
		/// </summary>
		public abstract void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes);
		protected BaseContentNode()
		{
		}
	}

	/// <summary>
	/// Derives from BaseBranchNode, not BaseContentNode, so it overrides the branch form of
	/// BuildDOM, which takes switches, a parent structure container and a stop type. That override
	/// is empty, so an image node adds nothing to the DOM from here.
	/// </summary>
	[Serializable()]
	public sealed class ImageNode : Branches.BaseBranchNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal ImageNode() : base()
		{
		}

		public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
		{

		}

		public override Type GetItemType()
		{
			return typeof(ImageItem);
		}

		/// <summary>
		/// Binds to ImageItem, the type GetItemType reports.
		/// </summary>
		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<ImageItem>(poItemKey, poDS, bAddNodeReference);
		}

        /// <summary>
        /// When it decides for itself, an image node accepts annotations and the If, Else and
        /// BlockLabel nodes, so conditional and labelled content can hang under it; any other type
        /// is refused. If the real tree parent is another node, the decision is handed to it, and
        /// that parent must not be null.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this)) 
            {

                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                if (poNodeType == typeof(IfNode))
                {
                    return true;
                }
                if (poNodeType == typeof(ElseNode))
                {
                    return true;
                }
                if (poNodeType == typeof(BlockLabelNode))
                {
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }

		/// <summary>
		/// Typed view on the base item; the cast throws if the item is not an ImageItem.
		/// </summary>
		public new  ImageItem  Item
		{
			get
			{
				return (ImageItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }


	}


	/// <summary>
	/// Leaf node: BuildDOM writes nothing, and AppendAllowed refuses every type without consulting
	/// any parent.
	/// </summary>
	[Serializable()]
	public sealed class AnnotationNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal AnnotationNode() : base()
		{
		}

		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

		}

		public override Type GetItemType()
		{
			return typeof(AnnotationItem);
		}

		/// <summary>
		/// Binds to AnnotationItem, matching GetItemType.
		/// </summary>
		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<AnnotationItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            return false;
        }


		public new  AnnotationItem  Item
		{
			get
			{
				return (AnnotationItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }


	}



    /// <summary>
    /// Places a footnote reference in running text. Children are limited to annotations when the
    /// node decides for itself.
    /// </summary>
    [Serializable()]
	public sealed class FootnoteNode : BaseContentNode
	{
		private lanneTec.Elements.TextPart.LeadingSpaceTypes _LeadingSpaceInOutput;

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal FootnoteNode() : base()
		{
		}

		public override Type GetItemType()
		{
			return typeof(FootnoteItem);
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<FootnoteItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this)) 
            {

                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }

		/// <summary>
		/// A null block throws, and any block that is not a ParagraphBlock fails on the cast with
		/// InvalidCastException. The reference is built from the item's Text and is followed by a
		/// one-space text part, so the next element does not run into the footnote mark.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{
			if (poBlock == null)
            {
				throw new Exception("DOM: Fußnotenreferenz kann nicht ohne Blockelement eingefügt werden!");
            }

			ParagraphBlock oBlock = (ParagraphBlock) poBlock;

			oBlock.AddElement(new FootnoteReference(Item.Text, false));

			oBlock.AddElement(new TextPart(" ", false));

		}


		public new  FootnoteItem  Item
		{
			get
			{
				return (FootnoteItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }


		public lanneTec.Elements.TextPart.LeadingSpaceTypes LeadingSpaceInOutput
		{
			get
			{
				return _LeadingSpaceInOutput;
			}
			set
			{
				_LeadingSpaceInOutput = value;
			}
		}

	}


    /// <summary>
    /// Unlike most nodes here, this class is not sealed. It writes nothing in BuildDOM and accepts
    /// no children.
    /// </summary>
    [Serializable()]
	public class IndividualizationRefNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal IndividualizationRefNode() : base()
		{
		}

		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

		}

		public override Type GetItemType()
		{
			return typeof(IndividualizationRefItem);
		}

		/// <summary>
		/// Binds to IndividualizationRefItem, matching GetItemType.
		/// </summary>
		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<IndividualizationRefItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            return false;
        }


		public new  IndividualizationRefItem  Item
		{
			get
			{
				return (IndividualizationRefItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }


	}

    /// <summary>
    /// Writes nothing and accepts no children; it only links a TableColumnItem into the tree.
    /// </summary>
    [Serializable()]
	public sealed class TableColumnNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal TableColumnNode() : base()
		{
		}

		public override Type GetItemType()
		{
			return typeof(TableColumnItem);
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<TableColumnItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            return false;
        }

		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{
		}

		public new  TableColumnItem  Item
		{
			get
			{
				return (TableColumnItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

    /// <summary>
    /// Plain text content whose item text is written line by line, using this node's leading space
    /// and character style on each part.
    /// </summary>
    [Serializable()]
	public sealed class TextNode : BaseContentNode
	{
		/// <summary>
		/// Empty string by default, so a text part receives a non-null style name unless null is
		/// set explicitly.
		/// </summary>
		private string _CharacterStyleName = "";
		private lanneTec.Elements.TextPart.LeadingSpaceTypes _LeadingSpaceInOutput;

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
 

		internal TextNode() : base()
		{
		}

		public override Type GetItemType()
		{
			return typeof(TextItem);
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<TextItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this)) 
            {

                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }

		/// <summary>
		/// A null block throws, and a non-paragraph block fails the cast. Example: item text
		/// "Line1\r\n\r\nLine3" becomes "Line1\r\rLine3" and splits into "Line1", "" and "Line3",
		/// which yields text, line feed, line feed, text, so the blank line is kept. A null Text
		/// throws on Replace.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

			if (poBlock == null)
            {
				throw new Exception("DOM: Text kann nicht ohne Blockelement eingefügt werden!");
            }

			ParagraphBlock oBlock = (ParagraphBlock) poBlock;

			// CRLF must be replaced before lone LF. In the other order, "\r\n" would become "\r\r"
			// and add an empty line.
			var lines = Item.Text.Replace("\r\n", "\r").Replace("\n", "\r").Split(Convert.ToChar("\r"));

			var i = 0;

			foreach (string lsLine in lines)
			{
				// An empty entry adds no text part but still gets its line feed below.
				if (string.IsNullOrEmpty(lsLine) == false)
				{
					oBlock.AddElement(new TextPart(lsLine, false)
                    {
                        LeadingSpace = LeadingSpaceInOutput,
                        CharacterStyleName = CharacterStyleName
                    });
				}
				//fuegt nach jeder Zeile einen Zeilenumbruch ein - sofern es nicht die letzte Zeile ist
				if (i < (lines.Count() - 1))  
				{
					oBlock.AddElement(new LineFeed());						
				}
				i++;
			}                  

		}

        public new TextItem Item
		{
			get
			{
				return (TextItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }


		public lanneTec.Elements.TextPart.LeadingSpaceTypes LeadingSpaceInOutput
		{
			get
			{
				return _LeadingSpaceInOutput;
			}
			set
			{
				_LeadingSpaceInOutput = value;
			}
		}

		public string CharacterStyleName
		{
			get
			{
				return _CharacterStyleName;
			}
			set
			{
				_CharacterStyleName = value;
			}
		}

	}


    /// <summary>
    /// Inserts a tab stop element; not sealed.
    /// </summary>
    [Serializable()]
	public class TabulatorNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal TabulatorNode() : base()
		{
		}

		/// <summary>
		/// A null block throws, but a non-null block that is not a ParagraphBlock is ignored
		/// silently, unlike the text and break nodes, which cast without checking.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

			if (poBlock == null)
				throw new Exception("DOM: Tabulator kann nicht ohne Blockelement eingefügt werden!");

			// The Tab is created before the type check, so it is simply dropped when the block is
			// of another kind.
			Tab oTab = new Tab();

			if (poBlock is ParagraphBlock)
			{
				((ParagraphBlock)poBlock).AddElement(oTab); 
			}
		}

		public override Type GetItemType()
		{
			return typeof(TabulatorItem);
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<TabulatorItem>(poItemKey, poDS, bAddNodeReference);

		}

        /// <summary>
        /// Same rule as the other inline nodes: annotations only when deciding alone, otherwise the
        /// real tree parent decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this)) 
            {
                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }


		/// <summary>
		/// Typed view; the cast throws if the stored item is not a TabulatorItem.
		/// </summary>
		public new  TabulatorItem  Item
		{
			get
			{
				return (TabulatorItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

    /// <summary>
    /// Forces a line break inside the current paragraph, without starting a new block.
    /// </summary>
    [Serializable()]
    public sealed class LinebreakNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal LinebreakNode() : base()
		{
		}

		/// <summary>
		/// Adds exactly one LineFeed. A null block throws, and a non-paragraph block fails on the
		/// cast.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

			if (poBlock == null)
            {
				throw new Exception("DOM: Pagebreak kann nicht ohne Blockelement eingefügt werden!");
            }

			((ParagraphBlock)poBlock).AddElement(new LineFeed()); 

		}

		public override Type GetItemType()
		{
			return typeof(LinebreakItem);
		}

		/// <summary>
		/// Binds to LinebreakItem, matching GetItemType.
		/// </summary>
		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<LinebreakItem>(poItemKey, poDS, bAddNodeReference);
		}

        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this)) 
            {

                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }


		public new  LinebreakItem  Item
		{
			get
			{
				return (LinebreakItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

    /// <summary>
    /// Places a page break element inside the given paragraph block rather than as a block of its
    /// own.
    /// </summary>
    [Serializable()]
	public sealed class PagebreakNode : BaseContentNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal PagebreakNode() : base()
		{
		}

		/// <summary>
		/// A null block throws, and any non-paragraph block fails on the cast with
		/// InvalidCastException.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{

			if (poBlock == null)
            {
				throw new Exception("DOM: Pagebreak kann nicht ohne Blockelement eingefügt werden!");
            }

			((ParagraphBlock)poBlock).AddElement(new PageBreak()); 

		}

		public override Type GetItemType()
		{
			return typeof(PagebreakItem);
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<PagebreakItem>(poItemKey, poDS, bAddNodeReference);
		}

        /// <summary>
        /// Accepts annotations when deciding alone; otherwise the real tree parent decides and must
        /// not be null.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this))
            {
                //falls notwendig...erweiterbar...
                if (poNodeType == typeof(AnnotationNode))
                {
                    //fügt der Item AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                    //speziell zum Anwendungsgebiet der Fußnoten gedacht
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }

        /// <summary>
        /// Typed view; the cast throws if the stored item is not a PagebreakItem.
        /// </summary>
        public new PagebreakItem Item
		{
			get
			{
				return (PagebreakItem) base.Item;
			}
		}


		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

}
